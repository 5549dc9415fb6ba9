' A WPF user control that collects the input for a partner chart of type Synastrie, Komposit or
' Combin: a name, an optional house system, a location for Komposit, and a list of base charts.
' The constructor fills the controls from the passed clHoroskop and adds one row per
' RefHoroskopList entry through AddBasishoroskop. Each row is a Grid whose Tag holds the person
' ID; it contains a label and a remove button wired to RemoveSelection_Click. comOK_Click checks
' the name, uniqueness and row count, then loads each tagged chart, attaches it with
' AddSubHoroskop and sets ResultOK. The passed object is stored in _Horoskop and changed in place.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class UCPartnerHoroskop
    Dim _Horoskop As clHoroskop
    ''' <summary>
    ''' True when the passed chart has no positive PersonID; only then does comOK_Click run the
    ''' duplicate-name check.
    ''' </summary>
    Dim _NewHoroskop As Boolean
    ''' <summary>
    ''' Set False in the constructor and True only when comOK_Click passes every check and attaches
    ''' all base charts.
    ''' </summary>
    Public ResultOK As Boolean

    Sub New(pHoroskop As clHoroskop)
        Me.InitializeComponent()
        InitLanguage()
        _Horoskop = pHoroskop

        Me.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)
        StackPanelSelection.Background = New SolidColorBrush(mGrafikConf.ColorMainBackground)
        ' A wrong type only shows a message; construction still continues.
        If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Synastrie And
           pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Komposit And
           pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Combin Then
            MessageBox.Show("Partnerchart type has to be supplied", "DiaPartner.New")
        End If
        LabHoroskopType.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, pHoroskop.HoroskopType)
        mHouse.HousesFillCombo(ComboBoxHouseSystem, (pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Komposit), CType(pHoroskop.HouseSystem, mHouse.eHouseSystem))

        ' A negative HouseSystem means no houses, matching the -1 that comOK_Click stores when the
        ' box is unchecked.
        If pHoroskop.HouseSystem < 0 Then
            CheckBoxHouse.IsChecked = False
        Else
            CheckBoxHouse.IsChecked = True
        End If
        ' The handler is called directly to sync the combo's enabled state and the location
        ' controls; for Synastrie it also forces the box off.
        CheckBoxHouse_Click(Me, Nothing)
        If pHoroskop.PersonID > 0 Then
            ' Update Existing Horoscope.
            _NewHoroskop = False
            TextBoxName.Text = pHoroskop.LastName
        Else
            ' Write New Horoscope.
            _NewHoroskop = True
            TextBoxName.Text = ""
        End If

        _Horoskop = pHoroskop
        ResultOK = False
        TextBoxName.Focus()
        StackPanelSelection.Children.Clear()
        With _Horoskop
            ' AddBasishoroskop may skip an entry (duplicate, over the Synastrie limit, not
            ' loadable or of a wrong type), so there can be fewer rows than list entries.
            For index As Integer = 0 To .RefHoroskopList.Count - 1
                Dim pHskp = CType(.RefHoroskopList(index), clHoroskop.sRefHoroskopItem)
                AddBasishoroskop(pHskp.RefHoroskop.PersonID)
            Next
        End With
    End Sub

    Private Sub TextBoxName_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxName.GotFocus
        TextBoxName.SelectionStart = 0
        TextBoxName.SelectionLength = TextBoxName.Text.Length
    End Sub


    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        If CBool(TextBoxName.Text.Length <= 0) Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_NameLeer), mTexts.Txt(mTexts.eTxt.DiaHeadDatainput))
            TextBoxName.Focus()
            Return
        End If

        Dim pID As Integer
        ' Only new charts are checked for duplicates, using the chart type, its current first name
        ' and the typed last name.
        If CBool(_NewHoroskop) AndAlso
              mDBServiceHoroskop.PersonCheckUnique(_Horoskop.HoroskopType, _Horoskop.FirstName, TextBoxName.Text, pID, False) = mDBServiceHoroskop.DBServiceResult.Duplicate Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_DuplicateName), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            TextBoxName.Focus()
            Return
        End If

        ' Synastrie needs exactly two rows, the other types at least two; for example three rows
        ' pass for Komposit but are rejected for Synastrie.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            If StackPanelSelection.Children.Count <> 2 Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_Exact2Horoscopes), mTexts.Txt(mTexts.eTxt.Head_Datainput))
                Return
            End If
        ElseIf StackPanelSelection.Children.Count < 2 Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_Min2Horoscopes), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            Return
        End If
        ' These fields are written before the base charts are loaded, so an early return further
        ' down leaves them changed while ResultOK stays False.
        _Horoskop.LastName = TextBoxName.Text
        _Horoskop.FirstName = ""

        If CheckBoxHouse.IsChecked Then
            ' The house system comes from the TAG of the selected combo item, read late-bound.
            _Horoskop.HouseSystem = ComboBoxHouseSystem.SelectedItem.TAG
        Else
            _Horoskop.HouseSystem = -1
        End If

        ' Row order decides sub-chart order; only the first row passes True as the second argument
        ' of AddSubHoroskop.
        For index As Integer = 0 To StackPanelSelection.Children.Count - 1
            Dim pHoroskop As New clHoroskop(clHoroskop.eHoroskopType.unknown)
            Dim pGrid As Grid = StackPanelSelection.Children(index)
            If CBool(Not pHoroskop.LoadFromDB(CInt(pGrid.Tag), True)) Then
                MessageBox.Show("Horoscope not found; ID=" & pGrid.Tag, "DiaPartner.comOK_Click")
                Return
            End If
            ' The same type filter as in AddBasishoroskop, applied again to the freshly loaded
            ' chart.
            If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Radix And
               pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Combin And
               pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Solar And
               pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Lunar Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_OnlyRadix), mTexts.Txt(mTexts.eTxt.Head_Datainput))
                Return
            End If

            _Horoskop.AddSubHoroskop(pHoroskop, index = 0)
        Next
        ' Empty location, country and time objects are put in place of Nothing so the result never
        ' carries null parts.
        If _Horoskop.OrtItem Is Nothing Then _Horoskop.OrtItem = New mLocation.OrtItem
        If _Horoskop.LandItem Is Nothing Then _Horoskop.LandItem = New mCountry.LandItem
        If _Horoskop.DateTime Is Nothing Then _Horoskop.DateTime = New clDateTime


        ResultOK = True
    End Sub

    ''' <summary>
    ''' Adds one selection row for a person ID, after rejecting duplicates, a third Synastrie chart,
    ''' charts that cannot be loaded and types other than Radix, Combin, Solar or Lunar.
    ''' </summary>
    Sub AddBasishoroskop(ByVal pPersonID As Integer)
        Dim pGrid As Grid
        For index As Integer = 0 To StackPanelSelection.Children.Count - 1
            pGrid = StackPanelSelection.Children(index)
            ' The ID compares against the Object Tag late-bound; an ID already shown ends the call
            ' without a message.
            If pPersonID = pGrid.Tag Then Return
        Next
        ' Count > 1 means two rows already exist, so Synastrie stops at two.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie AndAlso
           StackPanelSelection.Children.Count > 1 Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_Only2Horoscopes), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            Return
        End If

        Dim pPerson As New mDBServiceHoroskop.DBHoroskopPersonItem
        ' A load failure is only logged, not shown to the user.
        If mDBServiceHoroskop.serviceLoadHoroscope(pPersonID, pPerson) = False Then
            mDebug.Logfile("UCPartnerHoroskop\AddBasishoroskop", "Horoskop not found; pID=" & pPersonID, 1)
            Return
        End If
        If pPerson.HoroscopeType <> clHoroskop.eHoroskopType.Radix And
           pPerson.HoroscopeType <> clHoroskop.eHoroskopType.Combin And
           pPerson.HoroscopeType <> clHoroskop.eHoroskopType.Solar And
           pPerson.HoroscopeType <> clHoroskop.eHoroskopType.Lunar Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_OnlyRadix), mTexts.Txt(mTexts.eTxt.SelectionPartnerchart))
            Return
        End If

        Dim pLabel As New Label
        Dim pButton As New Button
        pGrid = New Grid
        Dim pImage As New Image

        ' The trash icon is loaded from a path relative to the application.
        Dim btmi = New System.Windows.Media.Imaging.BitmapImage()
        btmi.BeginInit()
        btmi.UriSource = New Uri("Images\Trash.gif", UriKind.Relative)
        btmi.EndInit()
        pImage.Source = btmi

        pButton.Content = pImage
        pButton.Name = "RemoveSelection"
        pButton.HorizontalAlignment = Windows.HorizontalAlignment.Right
        pButton.VerticalAlignment = Windows.VerticalAlignment.Top
        pButton.ToolTip = mTexts.Txt(mTexts.eTxt.MsgRemoveBaseChart)
        pButton.Width = 22
        pButton.Height = 22

        pLabel.Content = mDBServiceHoroskop.PersonItemString(pPerson, False)
        pLabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
        pGrid.Children.Add(pLabel)
        pGrid.Children.Add(pButton)
        pGrid.Tag = pPersonID
        StackPanelSelection.Children.Add(pGrid)
        ' Every row's button shares one handler, which finds its row through the button's parent.
        AddHandler pButton.Click, AddressOf RemoveSelection_Click

        ' Empfehlung : Hausprojektion nur, wenn alle Basishoroskope die selbe Geburtszeit haben.
        ' Das ist aber in der GUI nicht realisierbar; da plötzlich in der GUI aus Plazeholder - Daten fehlen können.
        '     = Daher: GBZ des ersten Basishoroskops übernehmen und den Rest ignorieren.
        '     = Das aber nur, wenn auch alles Data in der Planet-Tabelle vorhanden sind.
        If pPerson.HouseSystem < 0 Then
            ' Any base chart without houses turns houses off for the whole partner chart; adding a
            ' chart never turns them back on.
            CheckBoxHouse.IsChecked = False
            CheckBoxHouse_Click(CheckBoxHouse, Nothing)
        End If

        ' Only the first Komposit row supplies the location, and only when none is set yet; a
        ' location chosen earlier or kept from the passed chart stays.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit And StackPanelSelection.Children.Count = 1 Then
            If _Horoskop.OrtItem Is Nothing Then
                ' Load time and Location from Database
                Dim pHoroskop As New clHoroskop(clHoroskop.eHoroskopType.unknown)
                pHoroskop.LoadFromDB(pPerson.PersonId, False)
                _Horoskop.LandItem = pHoroskop.LandItem
                _Horoskop.OrtItem = pHoroskop.OrtItem
            End If
            ' Reads the names directly, so both LandItem and OrtItem must be set by this point.
            TextBoxLocation.Text = _Horoskop.LandItem.Name & "; " & _Horoskop.OrtItem.Name
        End If
    End Sub

    ''' <summary>
    ''' Removes the clicked button's Grid; once no row is left, the location is cleared so the next
    ''' first Komposit row loads it again.
    ''' </summary>
    Private Sub RemoveSelection_Click(sender As Object, e As RoutedEventArgs)
        StackPanelSelection.Children.Remove(sender.parent)
        If StackPanelSelection.Children.Count = 0 Then
            _Horoskop.OrtItem = Nothing
            _Horoskop.LandItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The assistant button runs exactly the same validation and assembly as OK.
    ''' </summary>
    Private Sub comPAssistent_Click(sender As Object, e As RoutedEventArgs) Handles comPAssistent.Click
        comOK_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Called from the constructor before _Horoskop is assigned, so it touches only the label and
    ''' button texts.
    ''' </summary>
    Friend Sub InitLanguage()
        labName.Content = mTexts.Txt(mTexts.eTxt.DiaName)
        labSelectedBasehoroscopes.Content = mTexts.Txt(mTexts.eTxt.DiaSelectedBasehoroscopes)
        comOK.Content = mTexts.Txt(mTexts.eTxt.ShowChart)
        comPAssistent.Content = mTexts.Txt(mTexts.eTxt.PartnerassistentStart)
        labHouses.Content = mTexts.Txt(mTexts.eTxt.DiaHouses)
        comOrtEdit.ToolTip = mTexts.Txt(mTexts.eTxt.DiaLocationFind_Tooltip)
    End Sub

    Private Sub CheckBoxHouse_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxHouse.Click
        ' Synastrie never keeps the box checked, whatever the user clicks.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            ' For Synastrie the house System is ommitted for basic; but used fot the partnerhoroscope
            CheckBoxHouse.IsChecked = False
        End If
        ComboBoxHouseSystem.IsEnabled = CheckBoxHouse.IsChecked
        ' Location controls appear only for Komposit with houses enabled; in every other case they
        ' are hidden but keep their space.
        If CheckBoxHouse.IsChecked AndAlso _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then
            TextBoxLocation.Visibility = Windows.Visibility.Visible
            comOrtEdit.Visibility = Windows.Visibility.Visible
        Else
            TextBoxLocation.Visibility = Windows.Visibility.Hidden
            comOrtEdit.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub comOrtEdit_Click(sender As Object, e As RoutedEventArgs) Handles comOrtEdit.Click
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then
            ' The dialog opens at the current country and location, or at empty ones when
            ' none is set yet.
            Dim pDia As New DiaOrteDatenbank(If(_Horoskop.LandItem, New mCountry.LandItem).CountryCode, If(_Horoskop.OrtItem, New mLocation.OrtItem).OrtID)
            pDia.ShowDialog()
            ' After a change both items are replaced; if the place or country lookup fails the
            ' text stays empty while the blank or partly filled items are still stored.
            If pDia.Changes Then
                Dim pOrtItem As New mLocation.OrtItem
                Dim pLandItem As New mCountry.LandItem
                TextBoxLocation.Text = ""
                If mLocation.locationGetID(pDia.SelectedOrtID, pOrtItem) > 0 AndAlso
                   mCountry.CountryGetCode(pOrtItem.CountryCode, pLandItem) = True Then
                    TextBoxLocation.Text = pLandItem.Name + "; " + pOrtItem.Name
                End If
                _Horoskop.OrtItem = pOrtItem
                _Horoskop.LandItem = pLandItem
            End If
        End If
    End Sub
End Class
