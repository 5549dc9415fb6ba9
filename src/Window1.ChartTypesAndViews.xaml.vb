' Builds new chart types from the current chart (solar/lunar, transit, direction, progression and
' partner charts), switches fullscreen on and off, and opens the graphic settings, places, horizon
' and geo views and the energy-relation and half-sum lists. To make a chart, the current chart
' (myHoroskop) is wrapped as a sub-chart of a new clHoroskop, which then becomes current while a
' dialog or input panel collects its data. On success the chart is calculated, the chart and
' aspectarium are redrawn, it is stored to the database and the left DB panel is reloaded. Panels
' go into MiddleGrid or LeftBlockGrid and are held in fields that are reset to Nothing on removal,
' so later commands can tell whether a panel is open. Many commands exit early without a current
' chart or main chart graphic (_MainTKGrafik), and some are gated by license features.
Imports Aquarius3.mObjects
Imports Aquarius3.clHoroskop
Imports Aquarius3.mTools
Imports System.IO.Packaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Drawing


Partial Public Class Window1
    Inherits System.Windows.Window


#Region "MainMenü"

    ''' <summary>
    ''' A click opens the button's context menu, which holds the sub-chart entries.
    ''' </summary>
    Private Sub TBSubHoroskop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBSubHoroskop.Click
        TBSubHoroskop.ContextMenu.IsEnabled = True
        TBSubHoroskop.ContextMenu.IsOpen = True
    End Sub

    Private Sub TBSolar_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBSolar.MouseDown
        NewSolarLunar(eHoroskopType.Solar)
    End Sub

    Private Sub TBLunar_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBLunar.MouseDown
        NewSolarLunar(eHoroskopType.Lunar)
    End Sub

    ''' <summary>
    ''' Only a Radix or Combin chart can serve as the base. The new chart is made current before the
    ''' dialog opens, and the old reference is kept so that a cancel can restore it.
    ''' </summary>
    Private Sub NewSolarLunar(ByVal pHoroskopType As eHoroskopType)
        If myHoroskop Is Nothing OrElse (myHoroskop.HoroskopType <> eHoroskopType.Radix And myHoroskop.HoroskopType <> eHoroskopType.Combin) Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_NoRadix), mTexts.Txt(mTexts.eTxt.Head_Datainput))
        Else
            Dim NewHoroskop As clHoroskop

            Dim OldHoroskop As clHoroskop = _
                    myHoroskop

            NewHoroskop = New clHoroskop(pHoroskopType)
            ' The base chart becomes the sub-chart of the new solar or lunar chart.
            NewHoroskop.AddSubHoroskop(OldHoroskop, False)
            myHoroskop = NewHoroskop

            Dim DiaSolar As New DiaSolardaten(NewHoroskop)
            DiaSolar.ShowDialog()
            ' After OK the order is calculate, draw, aspectarium, store, then reload the DB list,
            ' so the reloaded list can include the newly stored chart.
            If DiaSolar.ResultOK Then

                NewHoroskop.Calculate(False)
                DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)

                DrawMainAspektarium()

                NewHoroskop.StoreToDB(False)

                _LeftDBpanel.LoadData(False)

                UpdateToolbox()

            Else
                ' On cancel the previous chart object is made current again and the unused new
                ' chart is dropped.
                myHoroskop = _
                    OldHoroskop
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens the partner chart menu in the same way as the sub-chart button.
    ''' </summary>
    Private Sub TBPartner_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBPartner.Click
        TBPartner.ContextMenu.IsEnabled = True
        TBPartner.ContextMenu.IsOpen = True
    End Sub

    Private Sub comFullScreen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comFullScreen.Click
        Fullscreen(Not _FullScreen)
    End Sub

    ''' <summary>
    ''' Holds the main top row height across a fullscreen switch. It starts as Auto, so restoring
    ''' before fullscreen was ever switched on gives an Auto row.
    ''' </summary>
    Private _SavMainTopRowHeight As GridLength = New GridLength(1, GridUnitType.Auto)

    ''' <summary>
    ''' Switching on saves the actual widths of the side columns 0 and 2 and the main top row
    ''' height, then sets them and outer row 1 to zero. Switching off puts back the saved column
    ''' widths and row height, but sets outer rows 0, 1 and 3 to fixed heights of 22, 70 and 20
    ''' instead of saved values.
    ''' </summary>
    Private Sub Fullscreen(ByVal pOn As Boolean)
        If pOn Then
            _SavLeftgridWidth = CType(MainGrid.ColumnDefinitions(0).ActualWidth, Single)
            _SavRightgridWidth = CType(MainGrid.ColumnDefinitions(2).ActualWidth, Single)

            MainGrid.ColumnDefinitions(0).Width = New GridLength(0)
            MainGrid.ColumnDefinitions(2).Width = New GridLength(0)
            _SavMainTopRowHeight = MainGrid.RowDefinitions(0).Height
            MainGrid.RowDefinitions(0).Height = New GridLength(0)

            OuterGrid.Background = New SolidColorBrush(mGrafikConf.ColorMainBackground)

            OuterGrid.RowDefinitions(1).Height = New GridLength(0)
            _FullScreen = True
        Else
            MainGrid.ColumnDefinitions(0).Width = New GridLength(_SavLeftgridWidth)
            MainGrid.ColumnDefinitions(2).Width = New GridLength(_SavRightgridWidth)
            MainGrid.RowDefinitions(0).Height = _SavMainTopRowHeight
            OuterGrid.RowDefinitions(0).Height = New GridLength(22)
            OuterGrid.RowDefinitions(1).Height = New GridLength(70)
            OuterGrid.RowDefinitions(3).Height = New GridLength(20)

            MainMenu.Visibility = Visibility.Visible

            _FullScreen = False
        End If

        ' Pending messages run before MiddleGrid_SizeChanged is called by hand, so that its
        ' contents are laid out for the new free space.
        System.Windows.Forms.Application.DoEvents()
        MiddleGrid_SizeChanged(MiddleGrid, Nothing)

    End Sub

#End Region

#Region "SubHoroskope"

    Private Sub TBTransit_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBTransit.MouseDown
        NewSubHoroskop(eHoroskopType.Transit)
    End Sub

    Private Sub TBDirektion_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBDirektion.MouseDown
        NewSubHoroskop(eHoroskopType.Direktion)
    End Sub

    Private Sub TBProgression_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBProgression.MouseDown
        NewSubHoroskop(eHoroskopType.Progression)
    End Sub

    ''' <summary>
    ''' Like NewSolarLunar, but a Harmonic chart is also accepted as the base, and birth date, place
    ''' and names are copied so the transit-style dialog starts from the base chart's data.
    ''' </summary>
    Private Sub NewSubHoroskop(ByVal pHoroskopType As eHoroskopType)
        Dim i As Integer
        ' And and Or do not short-circuit here, so both license lookups run on every call. Transit
        ' needs no license feature and always passes this check.
        If (pHoroskopType = eHoroskopType.Direktion And Not mLicense.LicenseIsAllowed(mLicense.eFeature.HoroskopTypeDirektion)) Or _
            (pHoroskopType = eHoroskopType.Progression And Not mLicense.LicenseIsAllowed(mLicense.eFeature.HoroskopTypeProgression)) Then

            Dim DiaLite As New DiaLiteMsg(False)
            DiaLite.ShowDialog()

            Exit Sub
        End If

        If myHoroskop Is Nothing OrElse (myHoroskop.HoroskopType <> eHoroskopType.Radix And myHoroskop.HoroskopType <> eHoroskopType.Combin And myHoroskop.HoroskopType <> eHoroskopType.Harmonic) Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_NoRadix), mTexts.Txt(mTexts.eTxt.Head_Datainput))
        Else
            Dim NewHoroskop As clHoroskop
            Dim OldHoroskop As clHoroskop

            ' The person ID is saved before the swap because the cancel path reloads by this ID.
            i = myHoroskop.PersonID
            OldHoroskop = myHoroskop

            NewHoroskop = New clHoroskop(pHoroskopType)
            NewHoroskop.AddSubHoroskop(OldHoroskop, False)

            'Herkunftsdaten übernehmen
            NewHoroskop.DateTime = OldHoroskop.DateTime
            NewHoroskop.LandItem = OldHoroskop.LandItem
            NewHoroskop.OrtItem = OldHoroskop.OrtItem
            NewHoroskop.FirstName = OldHoroskop.FirstName
            NewHoroskop.LastName = OldHoroskop.LastName

            myHoroskop = NewHoroskop

            Dim DiaTransit As New DiaTransitdaten(NewHoroskop)
            DiaTransit.ShowDialog()
            If DiaTransit.ResultOK Then

                NewHoroskop.Calculate(False)
                DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)

                DrawMainAspektarium()

                NewHoroskop.StoreToDB(False)

                _LeftDBpanel.LoadData(False)

                UpdateToolbox()

            Else
                ' On cancel myHoroskop still refers to the new chart, so this reloads the saved
                ' person's data from the database into that object. The old object is not put
                ' back.
                myHoroskop.LoadFromDB(i, False)
            End If
        End If

    End Sub

#End Region

#Region "Partnerhoroskope "

    Private Sub TBSynastrie_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBSynastrie.MouseDown
        NewPartnerhoroskop(eHoroskopType.Synastrie, False)
    End Sub

    Private Sub TBCombin_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBCombin.MouseDown
        NewPartnerhoroskop(eHoroskopType.Combin, False)
    End Sub

    Private Sub TBKomposit_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBKomposit.MouseDown
        NewPartnerhoroskop(eHoroskopType.Komposit, False)
    End Sub

    ''' <summary>
    ''' With pExistingHoroskop False (every caller shown), a new chart of the given type is made and
    ''' the current chart is attached as its sub-chart only if it is Radix or Combin; otherwise the
    ''' new chart starts with no sub-chart. With True, the current chart is edited in place.
    ''' </summary>
    Private Sub NewPartnerhoroskop(ByVal pHoroskopTyp As eHoroskopType, ByVal pExistingHoroskop As Boolean)
        If (pHoroskopTyp = eHoroskopType.Combin And Not mLicense.LicenseIsAllowed(mLicense.eFeature.HoroskopTypeCombin)) Or _
                (pHoroskopTyp = eHoroskopType.Komposit And Not mLicense.LicenseIsAllowed(mLicense.eFeature.HoroskopTypeKomposit)) Then

            Dim DiaLite As New DiaLiteMsg(False)
            DiaLite.ShowDialog()

            Exit Sub
        End If

        Dim NewHoroskop As clHoroskop
        If Not pExistingHoroskop Then
            NewHoroskop = New clHoroskop(pHoroskopTyp)

            'zu bestehendem Horoskop hinzufügen
            'Combin: Radix + Partner
            If Not myHoroskop Is Nothing AndAlso (myHoroskop.HoroskopType = eHoroskopType.Radix Or myHoroskop.HoroskopType = eHoroskopType.Combin) Then
                NewHoroskop.AddSubHoroskop(myHoroskop, False)
            End If

        Else
            'bestehendes Horoskop benutzen
            NewHoroskop = myHoroskop

        End If

        ' Any input panel still open is removed first, so MiddleGrid holds one partner input panel
        ' at a time.
        If Not _PartnerHoroskopEingabe Is Nothing Then MiddleGrid.Children.Remove(_PartnerHoroskopEingabe)
        _PartnerHoroskopEingabe = Nothing

        UnhideLeftArea()

        _PartnerHoroskopEingabe = New UCPartnerHoroskop(NewHoroskop)
        _PartnerHoroskopEingabe.Margin = New Thickness(0, 0, 0, 0)
        _PartnerHoroskopEingabe.HorizontalAlignment = Windows.HorizontalAlignment.Left
        _PartnerHoroskopEingabe.VerticalAlignment = Windows.VerticalAlignment.Top

        ' The panel is sized once to the current height of MiddleGrid. It does not follow later
        ' resizes.
        _PartnerHoroskopEingabe.Height = MiddleGrid.ActualHeight
        MiddleGrid.Children.Add(_PartnerHoroskopEingabe)

        ' The new chart is made current while the panel is still open. Close and OK read
        ' myHoroskop and the panel field afterwards.
        myHoroskop = NewHoroskop

        ' Handlers are wired to each new panel instance. A replaced panel is only removed from the
        ' grid.
        AddHandler _PartnerHoroskopEingabe.comClose.Click, AddressOf PartnerHoroskopDateneingabeClose
        AddHandler _PartnerHoroskopEingabe.comOK.Click, AddressOf PartnerHoroskopDateneingabeOK
        AddHandler _PartnerHoroskopEingabe.comPAssistent.Click, AddressOf PartnerHoroskopPartnerAssistent

    End Sub

    ''' <summary>
    ''' The panel is removed and the DB area is shown again. A main chart graphic that is still open
    ''' is then closed as well.
    ''' </summary>
    Private Sub PartnerHoroskopDateneingabeClose(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'Datenerfassung abbrechen
        If Not _PartnerHoroskopEingabe Is Nothing Then
            MiddleGrid.Children.Remove(_PartnerHoroskopEingabe)
            _PartnerHoroskopEingabe = Nothing
            ShowLeftDBArea()
        End If

        If Not _MainTKGrafik Is Nothing Then _
            CloseMainHoroskop()

    End Sub

    ''' <summary>
    ''' Nothing happens unless the panel reports ResultOK, so an incomplete input keeps the panel
    ''' open. Here the chart is stored before the aspectarium is drawn, which is the reverse of the
    ''' dialog-based paths.
    ''' </summary>
    Private Sub PartnerHoroskopDateneingabeOK(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If Not _PartnerHoroskopEingabe Is Nothing AndAlso _PartnerHoroskopEingabe.ResultOK Then

            MiddleGrid.Children.Remove(_PartnerHoroskopEingabe)
            _PartnerHoroskopEingabe = Nothing

            myHoroskop.Calculate(False)

            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)

            myHoroskop.StoreToDB(False)

            DrawMainAspektarium()

            UpdateToolbox()

            _LeftDBpanel.LoadData(False)

        End If

    End Sub

    ''' <summary>
    ''' Leaves the input panel for the partner assistant, and only when the input is ResultOK. The
    ''' chart is calculated and stored before the assistant is built, so the assistant receives a
    ''' chart that has already been calculated.
    ''' </summary>
    Private Sub PartnerHoroskopPartnerAssistent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not _PartnerHoroskopEingabe Is Nothing AndAlso _PartnerHoroskopEingabe.ResultOK Then

            ' Sets the multiview mode field to 1 while the assistant is open.
            _Multiview = 1

            Cursor = Input.Cursors.Wait
            MiddleGrid.Children.Remove(_PartnerHoroskopEingabe)
            _PartnerHoroskopEingabe = Nothing

            myHoroskop.Calculate(False)
            myHoroskop.StoreToDB(False) 'Daten zwischenspeichern

            _PartnerAssistent = New UCPartnerAssistent(myHoroskop)

            _PartnerAssistent.Margin = New Thickness(0, 0, 0, 0)
            _PartnerAssistent.HorizontalAlignment = Windows.HorizontalAlignment.Left
            _PartnerAssistent.VerticalAlignment = Windows.VerticalAlignment.Top

            _PartnerAssistent.Height = MiddleGrid.ActualHeight

            ' The DB panel is taken out of the left area but kept, so chart jobs can still update
            ' it. PartnerAssistentClose puts it back.
            LeftBlockGrid.Children.Clear()
            LeftBlockGrid.Children.Add(_PartnerAssistent)
            ' The assistant takes the left area's current actual size, so the area must already be
            ' laid out.
            _PartnerAssistent.SetSize(LeftBlockGrid.ActualWidth, LeftBlockGrid.ActualHeight)


            AddHandler _PartnerAssistent.comClose.Click, AddressOf PartnerAssistentClose
            ' Choosing a chart in the assistant loads it through the same path as the DB panel.
            AddHandler _PartnerAssistent.HoroskopClick, AddressOf EventLoadNewHoroskop

            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)

            DrawMainAspektarium()

            UpdateToolbox()

            Cursor = Input.Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' CleanUp can veto the close. When it returns False the assistant stays and the DB panel is
    ''' not put back.
    ''' </summary>
    Private Sub PartnerAssistentClose(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not _PartnerAssistent Is Nothing Then
            If _PartnerAssistent.CleanUp() Then
                LeftBlockGrid.Children.Remove(_PartnerAssistent)
                ' The DB panel taken out when the assistant opened is put back into the left area.
                LeftBlockGrid.Children.Add(_LeftDBpanel)
                ' Pending messages are processed between removing the assistant and reloading the
                ' DB panel.
                System.Windows.Forms.Application.DoEvents()
                _PartnerAssistent = Nothing
                ShowLeftDBArea()
                System.Windows.Forms.Application.DoEvents()
            Else
                Exit Sub
            End If
        End If

    End Sub

#End Region

#Region "Toolbox und Menü-Klicks"

#Region "View: Grafik"

    ''' <summary>
    ''' Acts as a toggle: a second click while the settings panel is open closes it. The license
    ''' check and the chart check come first, so neither state can open the panel.
    ''' </summary>
    Private Sub TBConfigGrafik_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBConfigGrafik.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.GraphicSettings) Then

            Dim DiaLite As New DiaLiteMsg(False)
            DiaLite.ShowDialog()

            Exit Sub
        End If

        'Config Grafik Dialog aufrufen

        If _MainTKGrafik Is Nothing Then
            System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgChartNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
            Exit Sub
        End If

        If Not _UCGrafik Is Nothing Then
            'Bereits geöffnet: close!

            LeftBlockGrid.Children.Remove(_UCGrafik)
            _UCGrafik = Nothing

            Exit Sub
        End If

        ' When the geo view is open the settings use the Geo presentation; otherwise they use the
        ' presentation of the main chart graphic.
        If Not _GeoGrafik Is Nothing Then
            _UCGrafik = New UCGrafikConf(mGrafikConf.eDevices.Screen, True, myHoroskop.HoroskopType, mGrafikConf.ePresentations.Geo)
        Else
            _UCGrafik = New UCGrafikConf(mGrafikConf.eDevices.Screen, True, myHoroskop.HoroskopType, _MainTKGrafik._Presentation)
        End If

        ' The left column is widened to its maximum so the settings panel gets the most room.
        MainGrid.ColumnDefinitions(0).Width = New GridLength(MainGrid.ColumnDefinitions(0).MaxWidth)

        ' Pending messages run after the width change and before LeftBlockGrid's ActualWidth and
        ' ActualHeight are read to size the panel.
        System.Windows.Forms.Application.DoEvents()

        _UCGrafik.Width = LeftBlockGrid.ActualWidth
        _UCGrafik.Height = LeftBlockGrid.ActualHeight

        LeftBlockGrid.Children.Add(_UCGrafik)

        AddHandler _UCGrafik.ComClose.Click, AddressOf ConfigGrafikClose
        AddHandler _UCGrafik.RedrawAll, AddressOf EventRedrawAll
        ' The settings panel can ask for a full redraw or a DB list reload through these events.
        AddHandler _UCGrafik.ReloadDBPanel, AddressOf EventReloadDBListe

    End Sub

    ''' <summary>
    ''' Has no parameters, yet serves as the Close click handler through relaxed delegate binding.
    ''' It does nothing when the panel is already gone.
    ''' </summary>
    Private Sub ConfigGrafikClose()
        If Not _UCGrafik Is Nothing Then
            LeftBlockGrid.Children.Remove(_UCGrafik)
            _UCGrafik = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Opens the settings dialog modally, with no license or chart check.
    ''' </summary>
    Private Sub TBConfigSettings_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBConfigSettings.Click

        'Settings Dialog aufrufen

        Dim DiaSet As New DiaSettings
        DiaSet.ShowDialog()

    End Sub

    Private Sub TBOrteDB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBOrteDB.Click

        ' The default country code is stored as a string parameter (DiaSettings); AT when none is stored.
        Dim DiaSet As New DiaOrteDatenbank(mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 0, _
                                    mParameter.eParameterID.ParIDHor_OrtDefaultCountryCode, "AT"), 0)
        ' The second constructor argument is passed as 0.
        DiaSet.ShowDialog()

    End Sub

    ''' <summary>
    ''' Redraws the existing main chart in horizon mode and needs an open chart graphic.
    ''' </summary>
    Private Sub TBHorizont_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBHorizont.Click
        If _MainTKGrafik Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgChartNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
            Exit Sub
        End If
        _MainTKGrafik.TKGrafikRedraw(UCHoroskopGrafik.eHorMode.HorizontSystem)
    End Sub

    ''' <summary>
    ''' Needs a current Radix or Combin chart. Any open geo view is replaced by a new one sized from
    ''' MiddleGrid.
    ''' </summary>
    Private Sub TBGeo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBGeo.Click

        If myHoroskop Is Nothing OrElse (myHoroskop.HoroskopType <> eHoroskopType.Radix And myHoroskop.HoroskopType <> eHoroskopType.Combin) Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_NoRadix), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            Exit Sub
        End If

        Cursor = Input.Cursors.Wait
        If Not _GeoGrafik Is Nothing Then MiddleGrid.Children.Remove(_GeoGrafik)
        _GeoGrafik = Nothing
        ' The geo view leaves a margin: for a MiddleGrid of 800 by 600 it is created at 780 by
        ' 590.
        _GeoGrafik = New UCGeo(myHoroskop, CType(MiddleGrid.ActualWidth - 20, Single), _
                               CType(MiddleGrid.ActualHeight - 10, Single), mGrafikConf.eDevices.Screen)
        _GeoGrafik.Margin = New System.Windows.Thickness(5, 0, 0, 0)
        _GeoGrafik.VerticalAlignment = Windows.VerticalAlignment.Top
        MiddleGrid.Children.Add(_GeoGrafik)

        AddHandler _GeoGrafik.comClose.Click, AddressOf CloseGeo

        Cursor = Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' After the geo view is removed, the current person's chart is reloaded through
    ''' EventLoadNewHoroskop, so the main view is rebuilt.
    ''' </summary>
    Private Sub CloseGeo(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not _GeoGrafik Is Nothing Then
            MiddleGrid.Children.Remove(_GeoGrafik)
            _GeoGrafik = Nothing
        End If

        If Not myHoroskop Is Nothing Then EventLoadNewHoroskop(myHoroskop.PersonID)

    End Sub

#End Region

#Region "View: Beziehungen"

#Region "Energiebeziehung"

    ''' <summary>
    ''' Rebuilds the energy-relation list each time: it needs a chart, a main chart graphic and the
    ''' list panel, clears the list, computes the relations for the selected system and then adds
    ''' one five-column row per relation.
    ''' </summary>
    Private Sub ComboBoxBeziehungSystem_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxBeziehungSystem.SelectionChanged
        If myHoroskop Is Nothing Then Exit Sub
        If _MainTKGrafik Is Nothing Then Exit Sub
        If StackPanelBeziehungen Is Nothing Then Exit Sub

        Dim EnergieID1 As Integer
        Dim EnergieID2 As Integer
        Dim Balance As Integer

        ' The rows use 95% of the tab width, for example 380 for a tab width of 400.
        Dim Width As Single = CType(TabCtrlEnergieBez.Width * 0.95, Single)
        StackPanelBeziehungen.Children.Clear()

        If Not myHoroskop Is Nothing Then

            Cursor = Input.Cursors.Wait

            ' The combo box index selects the relation system. The return value is the number of
            ' items that GetEnergieBeziehungItem can then read by index.
            Dim iMax As Integer = _
                mEnergieBeziehung.EnergieBezCalculate(myHoroskop, ComboBoxBeziehungSystem.SelectedIndex)

            Cursor = Input.Cursors.Arrow

            For i As Integer = 0 To (iMax - 1)

                Dim mwGrid As New Grid
                Dim mwColumnDef1 As New ColumnDefinition
                Dim mwColumnDef2 As New ColumnDefinition
                Dim mwColumnDef3 As New ColumnDefinition
                Dim mwColumnDef4 As New ColumnDefinition
                Dim mwColumnDef5 As New ColumnDefinition

                ' The three symbol columns get a fifteenth of the width each and the number column
                ' a fifth, so with the star text column at three fifths the row adds up to the
                ' full width. For 380 that is about 25.3 three times, 76 and 228.
                mwColumnDef1.Width = New GridLength(Width / 5 / 3)
                mwColumnDef2.Width = mwColumnDef1.Width
                mwColumnDef3.Width = mwColumnDef1.Width
                mwColumnDef4.Width = New GridLength(Width / 5)
                mwColumnDef5.Width = New GridLength(Width * 3 / 5, GridUnitType.Star)

                mwGrid.ColumnDefinitions.Add(mwColumnDef1)
                mwGrid.ColumnDefinitions.Add(mwColumnDef2)
                mwGrid.ColumnDefinitions.Add(mwColumnDef3)
                mwGrid.ColumnDefinitions.Add(mwColumnDef4)
                mwGrid.ColumnDefinitions.Add(mwColumnDef5)

                ' On a read failure the error is logged and the method exits; rows already added
                ' stay in the list.
                If Not mEnergieBeziehung.GetEnergieBeziehungItem(i, EnergieID1, EnergieID2, Balance) Then
                    mDebug.Logfile("Window1\ComboBoxBeziehungSystem_SelectionChanged", "error bei GetEnergieBeziehung mit index: " & i, 1)
                    Exit Sub
                End If


                Dim Label_PunktPunkt As New Label
                Label_PunktPunkt.Width = 15
                Label_PunktPunkt.Content = "-"
                Label_PunktPunkt.HorizontalAlignment = Windows.HorizontalAlignment.Center
                Label_PunktPunkt.VerticalAlignment = Windows.VerticalAlignment.Center

                ' Energy IDs start at 1, so ID 1 maps to symbolID_TKWidder and the next IDs follow
                ' in order.
                Dim mwEnergieKoerper1 As New UCSymbol(EnergieID1 + UCSymbol.symbolID_TKWidder - 1, 15, 15, 1, "", "Energie 1", 0, Windows.Media.Brushes.Transparent, Windows.Media.Brushes.Black)
                Dim mwEnergieKoerper2 As New UCSymbol(EnergieID2 + UCSymbol.symbolID_TKWidder - 1, 15, 15, 1, "", "Energie 2", 0, Windows.Media.Brushes.Transparent, Windows.Media.Brushes.Black)

                mwGrid.Children.Add(mwEnergieKoerper1)
                mwGrid.Children.Add(Label_PunktPunkt)
                mwGrid.Children.Add(mwEnergieKoerper2)
                Grid.SetColumn(mwEnergieKoerper1, 0)
                Grid.SetColumn(Label_PunktPunkt, 1)
                Grid.SetColumn(mwEnergieKoerper2, 2)

                Dim Label_Differenz As New Label
                Label_Differenz.Width = CType(Width / 5, Single)
                ' The balance value is shown as plain integer text, right-aligned within the
                ' fifth-width column.
                Label_Differenz.Content = CType(Balance, String)
                Label_Differenz.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Label_Differenz.HorizontalContentAlignment = Windows.HorizontalAlignment.Right
                Label_Differenz.VerticalAlignment = Windows.VerticalAlignment.Center
                Label_Differenz.Padding = New Thickness(1, 1, 20, 1)

                mwGrid.Children.Add(Label_Differenz)
                Grid.SetColumn(Label_Differenz, 3)

                Dim Text As New Label
                Text.Width = CType(Width * 3 / 5, Single)
                Text.Content = mEnergieBeziehung.GetEnergieBeziehungItemText(i)
                Text.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Text.Padding = New Thickness(1, 1, 1, 1)
                Text.Margin = New Thickness(Label_PunktPunkt.ActualWidth, 0, 0, 0)

                mwGrid.Children.Add(Text)
                Grid.SetColumn(Text, 4)

                StackPanelBeziehungen.Children.Add(mwGrid)

                ' Each row gets hover handlers that tint its background while the mouse is over
                ' it.
                AddHandler mwGrid.MouseEnter, AddressOf BeziehungHighlightOn
                AddHandler mwGrid.MouseLeave, AddressOf BeziehungHighlightOff

            Next

        End If

    End Sub

    Private Sub BeziehungHighlightOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, Grid).Background = Windows.Media.Brushes.Wheat
    End Sub

    Private Sub BeziehungHighlightOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, Grid).Background = Windows.Media.Brushes.Transparent
    End Sub

    ''' <summary>
    ''' The list is recomputed every time the tab gets focus, with the combo box passed as sender.
    ''' </summary>
    Private Sub TabCtrlRightEngergieBez_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TabCtrlRightEngergieBez.GotFocus

        ComboBoxBeziehungSystem_SelectionChanged(ComboBoxBeziehungSystem, Nothing)

    End Sub

#End Region

#Region "Halbsummen"

    ''' <summary>
    ''' Fills the half-sum list. Items returned by AspekteHalbsummenCalculate are grouped into rows
    ''' by planet pair, and each row shows the pair's two symbols and then wraps aspect, base planet
    ''' and orb entries across its fourth column.
    ''' </summary>
    Private Sub HalbsummenUpdate()
        Dim iMax As Integer      'Anzahl Aspekte im Horoskop
        Dim UseAsp() As Boolean
        Dim i, iJMax As Integer

        Dim AspektGrid As Grid
        Dim GridCol1 As ColumnDefinition
        Dim GridCol2 As ColumnDefinition
        Dim GridCol3 As ColumnDefinition
        Dim GridCol4 As ColumnDefinition

        Dim Width As Single
        Dim lastPlanID As Integer
        Dim lastEPlanID As Integer

        Dim PlanetG_ID1 As Integer
        Dim PlanetG_ID2 As Integer
        Dim AspektID As Integer
        Dim BasisPlanetID As Integer
        Dim Zeilenhoehe As Single
        Dim Orbis_Dezimal As Single

        If myHoroskop Is Nothing Then Exit Sub

        ' Index 0 is left unused; the loops below fill indexes 1 to MaxAspektID.
        ReDim UseAsp(mAspekte.MaxAspektID)

        SliderHSOrbis.Value = _SliderHSOrbisValue

        If myHoroskop Is Nothing Then Exit Sub
        If _MainTKGrafik Is Nothing Then Exit Sub

        StackPanelHalbsummen.Children.Clear()
        Width = CType(TabCtrlHalbsummen.Width * 0.95, Single)

        'Array für aktive Aspekte aufbauen
        If CheckBoxHSAlleAsp.IsChecked Then
            For i = 1 To mAspekte.MaxAspektID
                UseAsp(i) = mAspekte.AspekteHoroskoptypActive(i)
            Next
        Else
            For i = 1 To mAspekte.MaxAspektID
                UseAsp(i) = False
            Next

            UseAsp(eAspekte.Konjunktion) = True
            UseAsp(eAspekte.Opposition) = True
        End If

        Cursor = Input.Cursors.Wait
        ' The stored slider value is divided by 100 before it is used as the orb, so 150 becomes
        ' 1.5.
        iMax = AspekteHalbsummenCalculate(myHoroskop, _SliderHSOrbisValue / 100, UseAsp)

        ' Zero means no row is started yet, so the first item always opens a row and the empty
        ' grid made before the loop is never added while items remain.
        lastPlanID = 0
        lastEPlanID = 0

        AspektGrid = New Grid
        GridCol1 = New ColumnDefinition
        GridCol2 = New ColumnDefinition
        GridCol3 = New ColumnDefinition
        GridCol4 = New ColumnDefinition

        For i = 0 To iMax - 1

            If Not AspekteHalbsummeGetItem(i, PlanetG_ID1, PlanetG_ID2, AspektID, BasisPlanetID, Orbis_Dezimal) Then
                MessageBox.Show("error bei AspekteHalbsummeGetItem mit index: " & i, "Window1.HalbsummenUpdate")
                Cursor = Input.Cursors.Arrow
                Exit Sub
            End If

            ' A new row starts whenever the pair differs from the previous item's pair, so one
            ' pair shares a row only when its items come one after another.
            If PlanetG_ID1 <> lastPlanID Or PlanetG_ID2 <> lastEPlanID Then

                ' The row being built is finished and added only when the next pair starts; the
                ' last row is added after the loop.
                If lastPlanID <> 0 Then
                    AspektGrid.Width = GridCol1.Width.Value + GridCol2.Width.Value _
                    + GridCol3.Width.Value + GridCol4.Width.Value
                    AspektGrid.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    StackPanelHalbsummen.Children.Add(AspektGrid)
                    AddHandler AspektGrid.MouseEnter, AddressOf HalbsummenHighlightOn
                    AddHandler AspektGrid.MouseLeave, AddressOf HalbsummenHighlightOff
                End If

                AspektGrid = New Grid
                GridCol1 = New ColumnDefinition
                GridCol2 = New ColumnDefinition
                GridCol3 = New ColumnDefinition
                GridCol4 = New ColumnDefinition

                ' The column shares are 8, 3, 12 and 77 percent of the width. For a width of 500
                ' the fourth column is 385.
                GridCol1.Width = New GridLength(Width * 0.08)
                GridCol2.Width = New GridLength(Width * 0.03)
                GridCol3.Width = New GridLength(Width * 0.12)
                GridCol4.Width = New GridLength(Width * 0.77, GridUnitType.Star)

                AspektGrid.ColumnDefinitions.Add(GridCol1)
                AspektGrid.ColumnDefinitions.Add(GridCol2)
                AspektGrid.ColumnDefinitions.Add(GridCol3)
                AspektGrid.ColumnDefinitions.Add(GridCol4)

                ' The pair is packed into the tag, so IDs 3 and 7 give 307.
                AspektGrid.Tag = CType((PlanetG_ID1 * 100) + PlanetG_ID2, Integer)

                Dim Col2_Diese As New Label
                Col2_Diese.Width = 15
                Col2_Diese.FontWeight = FontWeights.Bold
                Col2_Diese.Content = "|"
                Col2_Diese.FontSize = 12
                Col2_Diese.Foreground = System.Windows.Media.Brushes.Blue
                Col2_Diese.HorizontalAlignment = Windows.HorizontalAlignment.Center
                Col2_Diese.VerticalAlignment = Windows.VerticalAlignment.Top
                Col2_Diese.Padding = New Thickness(4, 6, 4, 4)
                Dim Col1_GrafikID1 As New UCSymbol(Ext2GraphicID(PlanetG_ID1), 17, 17, 1, "", getName(PlanetG_ID1), 0, Windows.Media.Brushes.Transparent, Windows.Media.Brushes.Blue)
                Dim Col3_GrafikID2 As New UCSymbol(Ext2GraphicID(PlanetG_ID2), 17, 17, 1, "", getName(PlanetG_ID2), 0, Windows.Media.Brushes.Transparent, Windows.Media.Brushes.Blue)
                Col1_GrafikID1.HorizontalAlignment = Windows.HorizontalAlignment.Right
                Col1_GrafikID1.VerticalAlignment = Windows.VerticalAlignment.Top
                Col1_GrafikID1.Margin = New Thickness(2, 6, 2, 4)
                Col3_GrafikID2.HorizontalAlignment = Windows.HorizontalAlignment.Left
                Col3_GrafikID2.VerticalAlignment = Windows.VerticalAlignment.Top
                Col3_GrafikID2.Margin = New Thickness(2, 6, 2, 4)

                AspektGrid.Children.Add(Col1_GrafikID1)
                AspektGrid.Children.Add(Col2_Diese)
                AspektGrid.Children.Add(Col3_GrafikID2)
                Grid.SetColumn(Col1_GrafikID1, 0)
                Grid.SetColumn(Col2_Diese, 1)
                Grid.SetColumn(Col3_GrafikID2, 2)

                lastPlanID = PlanetG_ID1
                lastEPlanID = PlanetG_ID2

                iJMax = 0
                ' Entries are placed by margin inside the fourth column. Zeilenhoehe times 20
                ' gives the top offset, 6 for the first line and 26 for the next.
                Zeilenhoehe = 0.3

            End If

            Dim SymbBreite As Integer = 70


            ' The aspect symbol ID is the aspect ID plus 50.
            Dim SymbAspekt As New UCSymbol(AspektID + 50, 15, 15, 1, "", mAspekte.AspektName(AspektID), 0, Windows.Media.Brushes.Transparent, Windows.Media.Brushes.Black)
            Dim SymbPlanet As New UCSymbol(Ext2GraphicID(BasisPlanetID), 15, 15, 1, "", getName(BasisPlanetID), 0, Windows.Media.Brushes.Transparent, Windows.Media.Brushes.Black)
            Dim Col4_MinutenLabel As New Label

            SymbAspekt.HorizontalAlignment = Windows.HorizontalAlignment.Left
            SymbAspekt.VerticalAlignment = Windows.VerticalAlignment.Top
            ' Each entry takes 70 units across: the aspect symbol at the slot start, the planet
            ' symbol 15 further on and the orb label 28 further on.
            SymbAspekt.Margin = New Thickness(iJMax * SymbBreite, Zeilenhoehe * 20, 0, 4)

            SymbPlanet.HorizontalAlignment = Windows.HorizontalAlignment.Left
            SymbPlanet.VerticalAlignment = Windows.VerticalAlignment.Top
            SymbPlanet.Margin = New Thickness(iJMax * SymbBreite + 15, Zeilenhoehe * 20, 0, 4)

            Col4_MinutenLabel.FontSize = 10
            ' The label shows the orb with one decimal and the tooltip with up to two.
            Col4_MinutenLabel.Content = Format(Orbis_Dezimal, "0.0") & "°"
            Col4_MinutenLabel.ToolTip = "Orbis " & Format(Orbis_Dezimal, "0.0#") & " Grad"
            Col4_MinutenLabel.Margin = New Thickness(iJMax * SymbBreite + 28, Zeilenhoehe * 20 - 4, 0, 4)

            AspektGrid.Children.Add(SymbAspekt)
            AspektGrid.Children.Add(SymbPlanet)
            AspektGrid.Children.Add(Col4_MinutenLabel)
            Grid.SetColumn(SymbAspekt, 3)
            Grid.SetColumn(SymbPlanet, 3)
            Grid.SetColumn(Col4_MinutenLabel, 3)

            iJMax += 1
            ' Wraps when the next slot would run past the fourth column. With 385 the slots at 0,
            ' 70, 140, 210 and 280 are used, then the check at iJMax 5 gives 420, greater than
            ' 385, and a new line starts.
            If iJMax * SymbBreite + SymbBreite > GridCol4.Width.Value Then
                iJMax = 0
                Zeilenhoehe += 1
            End If
        Next

        ' Adds the last row. If iMax is 0 the loop is skipped, and this adds the empty grid made
        ' before the loop.
        AspektGrid.Width = GridCol1.Width.Value + GridCol2.Width.Value _
        + GridCol3.Width.Value + GridCol4.Width.Value
        AspektGrid.HorizontalAlignment = Windows.HorizontalAlignment.Left
        StackPanelHalbsummen.Children.Add(AspektGrid)
        AddHandler AspektGrid.MouseEnter, AddressOf HalbsummenHighlightOn
        AddHandler AspektGrid.MouseLeave, AddressOf HalbsummenHighlightOff

        Cursor = Input.Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Half-sums are recomputed every time the tab gets focus.
    ''' </summary>
    Private Sub TabCtrlRightHalbsummen_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TabCtrlRightHalbsummen.GotFocus
        HalbsummenUpdate()
    End Sub

#End Region

#End Region

#End Region

End Class
