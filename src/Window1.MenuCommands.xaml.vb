' Handles the main window's menu, toolbar, splitter and status-bar commands: printing, the
' on-screen text panel, serial printing, database backup and reset, the birthday list, and
' building derived charts (relocation, harmonic, astro clock, time period). Several commands first
' ask mLicense.LicenseIsAllowed for a feature and show DiaLiteMsg when it is refused, then check
' that myHoroskop and the view they need exist. Shared window fields (myHoroskop, _MainTKGrafik,
' _mainTimePeriode, _AspekteExt, _GeoGrafik, _MainTexte, _SeriendruckEingabe) decide which dialog
' or panel is used. Panels are added to or removed from MiddleGrid and set to Nothing when closed.
' Relocation and harmonic charts wrap the current chart and restore it on cancel, while the astro
' clock recalculates the chart from a five-second DispatcherTimer.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives

#End Region

Partial Public Class Window1
    Inherits System.Windows.Window

#Region "Instances, Declarations"

    'Data

    'controls

    'Database update

    Private _SternenuhrTimer As DispatcherTimer

#End Region

#Region "Commands"

    Private Sub TBPrint_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBPrint.Click
        ' Printing needs a chart plus either the main chart graphic or an open time-period view;
        ' with neither, only the message is shown.
        If myHoroskop Is Nothing Or (_MainTKGrafik Is Nothing And _mainTimePeriode Is Nothing) Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgChartNeeded), mTexts.Txt(eTxt.MsgSelectChart_Head))
            Exit Sub
        End If

        Dim DiaLogPrint As DiaPrint
        ' The branches are checked in order: an open time-period view wins, then the extended
        ' aspectarium window, then the geo graphic, then the plain chart. For example, with both
        ' _AspekteExt and _GeoGrafik open, the extended aspectarium is printed.
        If _mainTimePeriode IsNot Nothing Then
            ' A star-clock period chart is always printed in the Horizont presentation; other
            ' period charts take the presentation of the main chart graphic.
            If myHoroskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhrZeitraum Then
                DiaLogPrint = New DiaPrint(_mainTimePeriode._Horoskop, ePresentations.Horizont, _mainTimePeriode, _GeoGrafik)
            Else
                DiaLogPrint = New DiaPrint(_mainTimePeriode._Horoskop, _MainTKGrafik._Presentation, _mainTimePeriode, _GeoGrafik)
            End If
        ElseIf _AspekteExt IsNot Nothing Then
            'Print with options from AspekteExt window
            Dim diaParameter As New DiaPrint.clPrintOtherParameter
            ' Each checkbox state of the extended aspectarium window is copied into the print
            ' parameters, so the printout matches what the window shows.
            diaParameter.AspExtHouses = _AspekteExt.chkHouses.IsChecked
            diaParameter.AspExtHousesTra = _AspekteExt.chkHousesTra.IsChecked
            diaParameter.AspExtArabPoints = _AspekteExt.chkArabic.IsChecked
            diaParameter.AspExtGalacticCenter = _AspekteExt.chkGalacticCenter.IsChecked
            diaParameter.AspExtGrade = _AspekteExt.chkShowNumbers.IsChecked
            diaParameter.AspExtMirrorpoints = _AspekteExt.RadioButtonMirror.IsChecked
            diaParameter.AspExtPlanetoids = _AspekteExt.chkPlanetoids.IsChecked
            diaParameter.AspExtKompakt = _AspekteExt.aspectariumCompact

            DiaLogPrint = New DiaPrint(myHoroskop, DiaPrint.eOtherPrintType.AspektariumExtended, diaParameter)
        ElseIf _GeoGrafik IsNot Nothing Then
            DiaLogPrint = New DiaPrint(myHoroskop, ePresentations.Geo, _mainTimePeriode, _GeoGrafik)
        Else
            DiaLogPrint = New DiaPrint(myHoroskop, _MainTKGrafik._Presentation, _mainTimePeriode, _GeoGrafik)
        End If
        ' Modal, so the command returns only after the print dialog closes.
        DiaLogPrint.ShowDialog()
    End Sub

    'close time period
    Private Sub CloseTimePeriod(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Removes the period view from the grid and clears the field, so later print and text
        ' commands no longer see a time period.
        If _mainTimePeriode IsNot Nothing Then
            MiddleGrid.Children.Remove(_mainTimePeriode)
        End If
        _mainTimePeriode = Nothing
    End Sub

    'UPDATE HOROSKOP-DB
    Private Sub MenDateiUpdateHoroskopDB_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenDateiUpdateHoroskopDB.Click
        ShowLeftDBArea()
    End Sub

    'Start Form
    Private Sub StartTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Stops the one-shot start timer before closing the start form; any error, for example
            ' when the form is already gone, is ignored.
            sender.Stop()
            _StartForm.Close()
            _StartForm = Nothing
        Catch ex As Exception
        End Try
    End Sub

    'UPDATE CHECK
    Private Sub MenHelpCheckUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenHelpCheckUpdate.Click
        Dim Dia As New DiaUpdate
        Dia.ShowDialog()
    End Sub

    'Print 7er
    Private Sub comPrint7er_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comPrint7er.Click
        If myHoroskop Is Nothing Then Exit Sub
        ' The license is checked only after a chart is known to exist, so without a chart nothing
        ' happens at all.
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.Print7er) Then
            Dim Dia As New DiaLiteMsg(False)
            Dia.ShowDialog()
            Exit Sub
        End If


        ' The 7-rhythm print uses the settings of the open _7Rhythm panel; when that panel is not
        ' open the click does nothing.
        If _7Rhythm IsNot Nothing Then
            Dim diaParameter As New DiaPrint.clPrintOtherParameter
            ' The period combo is zero-based while the print parameter is one-based: index 0
            ' becomes period 1, index 2 becomes period 3.
            diaParameter.Rh7Periode = _7Rhythm.ComboBoxInterval.SelectedIndex + 1
            diaParameter.Rh7Sekundaer = _7Rhythm.CheckBoxSekundaer.IsChecked
            diaParameter.Rh7Alter = _7Rhythm.ComboBoxAlter.SelectedIndex
            diaParameter.Rh7Direkt = _7Rhythm.RBDirekt.IsChecked

            Dim DiaLogPrint As New DiaPrint(myHoroskop, DiaPrint.eOtherPrintType.Rhythmus7er, diaParameter)
            ' Shown non-modally, unlike the chart print dialog.
            DiaLogPrint.Show()
        End If
    End Sub

    'PRINT ENERGIEBEZIEHUNG
    Private Sub comPrintEnergiebeziehung_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comPrintEnergiebeziehung.Click
        If myHoroskop Is Nothing Then Exit Sub
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.PrintEnergiebeziehung) Then
            Dim Dia As New DiaLiteMsg(False)
            Dia.ShowDialog()
            Exit Sub
        End If

        Dim diaParameter As New DiaPrint.clPrintOtherParameter
        ' The raw combo index is passed on, so it is -1 when no system is selected.
        diaParameter.EnergieBeziehungSystem = ComboBoxBeziehungSystem.SelectedIndex
        Dim DiaLogPrint As New DiaPrint(myHoroskop, DiaPrint.eOtherPrintType.Energiebeziehung, diaParameter)
        DiaLogPrint.Show()

    End Sub

    'Print Halbsummen
    Private Sub comPrintHalbsummen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comPrintHalbsummen.Click
        If myHoroskop Is Nothing Then Exit Sub

        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.PrintHalbsummen) Then
            Dim Dia As New DiaLiteMsg(False)
            Dia.ShowDialog()
            Exit Sub
        End If

        Dim diaParameter As New DiaPrint.clPrintOtherParameter
        diaParameter.HSAllAspekts = CheckBoxHSAlleAsp.IsChecked
        ' The slider's current value is read directly here, whereas GetHSSettingSliderOrbis
        ' returns the stored _SliderHSOrbisValue field.
        diaParameter.HSSliderValue = SliderHSOrbis.Value
        Dim DiaLogPrint As New DiaPrint(myHoroskop, DiaPrint.eOtherPrintType.Halbsummen, diaParameter)
        DiaLogPrint.Show()
    End Sub

    'gibt verwendeten Orbiswert "Alle Aspekte" zurueck:
    Friend Function GetHSSettingSliderOrbis() As Single
        ' Returns the orb value kept in the window field rather than reading the slider control.
        Dim ret As Single = _SliderHSOrbisValue
        Return ret
    End Function
    Public Function GetHSSettingAlleAspekte() As Boolean
        ' IsChecked is a nullable Boolean and is converted to Boolean on assignment.
        Dim ret As Boolean = CheckBoxHSAlleAsp.IsChecked
        Return ret
    End Function

    'HELP
    Private Sub MenHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenHelp.Click
        ' Opens the help system at the topic id passed as a string.
        mHelpProvider.HelpCall("90000")
    End Sub

    'POSITION
    Private Sub TBGMap_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBGMap.Click
        Dim DiaMap As New DiaGMap
        ' Any exception raised while the map dialog runs is shown to the user instead of
        ' propagating.
        Try
            DiaMap.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

#End Region

#Region "Sizers and Splitter"

    Private Sub GridSplitter1_PreviewMouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GridSplitter1.PreviewMouseLeftButtonDown
        ' Marks a splitter drag as started; Me_PreviewMouseUp checks the flags when the button is
        ' released.
        _GridSplitter1MouseDown = True
    End Sub

    Private Sub GridSplitter2_PreviewMouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GridSplitter2.PreviewMouseLeftButtonDown
        _GridSplitter1MouseDown = True
        ' Dragging the right splitter switches off automatic sizing of the right area.
        _RightWindowAuto = False
    End Sub

    'HIDE LEFT AREA
    Private Sub GridSplitter1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GridSplitter1.MouseDoubleClick
        ' A left column at or below 20 pixels counts as hidden: at 15 pixels a double-click
        ' unhides it, at 200 pixels it hides it.
        If MainGrid.ColumnDefinitions(0).ActualWidth > 20 Then
            HideLeftArea()
        Else
            UnhideLeftArea()
        End If
    End Sub
    'HIDE Right AREA
    Private Sub GridSplitter2_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles GridSplitter2.MouseDoubleClick
        ' A manual hide or unhide of the right area also turns off its automatic sizing.
        _RightWindowAuto = False
        If MainGrid.ColumnDefinitions(2).ActualWidth > 20 Then
            HideRightArea()
        Else
            UnhideRightArea()
        End If
    End Sub
    'CHECK LAYOUT SIZER CHANGED
    Private Sub Me_PreviewMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseUp
        ' Runs on every mouse-up in the window, but only after a splitter press does it clear both
        ' flags and relayout the middle grid once.
        If _GridSplitter1MouseDown Or _GridSplitter2MouseDown Then
            _GridSplitter1MouseDown = False
            _GridSplitter2MouseDown = False
            ' Called directly with no event args, so the size-changed handler must not depend on
            ' e.
            MiddleGrid_SizeChanged(MiddleGrid, Nothing)
        End If
    End Sub

#End Region

#Region "Texte"

    'SHOW MAIN TEXTE SCREEN
    Private Sub MenTexteScreen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenTexteScreen.Click
        ' Acts as a toggle: when the text panel is already open, the same command closes it and
        ' redraws the chart at full size.
        If _MainTexte IsNot Nothing Then
            TexteCloseEvent()
            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
            Exit Sub
        End If

        ' Log entry at level 2 marking the start of opening the text panel.
        Call mDebug.Logfile("Window1\MenTexteScreen_Click", "------- Start ---------", 2)
        'check conditions
        If myHoroskop Is Nothing Or _MainTKGrafik Is Nothing Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_NoHoroskopSelected))
            Exit Sub
        End If

        ' Transit charts get texts only when the classical text set is active, not the
        ' psychological one.
        If myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Transit And mDBTexte.isPsychologicalTextSet Then
            MessageBox.Show(mTexts.Txt(eTxt.TxTransitesOnlyClassical), mTexts.Txt(eTxt.Textanalysis))
            Exit Sub
        End If

        ' Period charts have no text analysis, so they are refused with the no-chart message.
        If myHoroskop.isZeitraumHoroskop Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_NoHoroskopSelected))
            Exit Sub
        End If

        ' Width is the main grid width minus 16, matching the 8-pixel left and right margins set
        ' below; for example, a grid of 1000 gives a panel of 984.
        _MainTexte = New UCTexte(myHoroskop, MainGrid.Width - 16, _textWindowHeight)

        ' The panel's own close and maximize events are routed to the window handlers below.
        AddHandler _MainTexte.Close, AddressOf TexteCloseEvent
        AddHandler _MainTexte.Maximize, AddressOf TexteMaximize
        _MainTexte.Margin = New Thickness(8, 0, 8, 1)
        _MainTexte.VerticalAlignment = Windows.VerticalAlignment.Bottom

        ' Redraws the chart at full mode after the text panel has been created.
        DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
    End Sub
    'close Main-Textes
    Private Sub TexteCloseEvent()
        ' Safe to call repeatedly: after the first call _MainTexte is Nothing and nothing more
        ' happens. A failed removal is only logged, and the field is cleared anyway.
        If _MainTexte IsNot Nothing Then
            Try
                MiddleGrid.Children.Remove(_MainTexte)
            Catch ex As Exception
                Call mDebug.Logfile("Window1\TexteCloseEvent", "Close Exception: " & ex.Message, 1)
            End Try
            _MainTexte = Nothing
            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
        End If
    End Sub
    Private Sub TexteMaximize(ByVal pMaximized As Boolean)
        If _MainTexte IsNot Nothing Then
            ' Maximized fills the middle grid's current height; otherwise the panel returns to the
            ' configured text-window height.
            If pMaximized Then
                _MainTexte.Height = MiddleGrid.ActualHeight
            Else
                _MainTexte.Height = _textWindowHeight
            End If
        End If
    End Sub


    Private Sub TBTextetool_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBTextetool.Click
        Dim diaT As New diaTextetool
        diaT.ShowDialog()
    End Sub

    Private Sub TBDBtool_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBDBtool.Click
        Dim diaT As New diaToolDBIntern
        diaT.ShowDialog()
    End Sub

    'UPDATE CLICKED TEXT
    Private Sub PlanetClick(ByVal pPlanetID As Integer)
        ' Clicks on planets or aspects in the chart update the text panel only while it is open
        ' and the chart is not a period chart.
        If _MainTexte IsNot Nothing Then
            If myHoroskop.isZeitraumHoroskop Then Exit Sub
            _MainTexte.ShowText(pPlanetID)
        End If
    End Sub
    Private Sub AspektClick(ByVal pPlanetID1 As Integer, ByVal pPlanetID2 As Integer)
        If _MainTexte IsNot Nothing Then
            If myHoroskop.isZeitraumHoroskop Then Exit Sub
            _MainTexte.ShowTextAspekt(pPlanetID1, pPlanetID2)
        End If
    End Sub

    Private Sub HoroskopLoeschenClick(ByVal pHoroskopID As Integer)
        ' Deletion is left to the left database panel and is skipped when that panel does not
        ' exist.
        If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.HoroskopDBLoeschen(pHoroskopID)
    End Sub

    'PRINT TEXT 
    Private Sub MenTextePrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenTextePrint.Click
        ' Same guard as screen texts: a chart and the main chart graphic are both required.
        If myHoroskop Is Nothing Or _MainTKGrafik Is Nothing Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgChartNeeded), mTexts.Txt(eTxt.MsgSelectChart_Head))
            Exit Sub
        End If
        If myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Transit And mDBTexte.isPsychologicalTextSet Then
            MessageBox.Show(mTexts.Txt(eTxt.TxTransitesOnlyClassical), mTexts.Txt(eTxt.Textanalysis), MessageBoxButton.OK)
            Exit Sub
        End If

        Dim diaTextePrint As New DiaPrintTexte(myHoroskop, False)
        ' Exceptions from the text print dialog are shown as a message.
        Try
            diaTextePrint.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    '------------- PRINT YEARLY TEXTE OVERVIEW -------------
    Private Sub MenTextePrintJahresvorschau_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenTextePrintJahresvorschau.Click
        ' The license is checked before the chart, so an unlicensed user sees the lite message
        ' even with no chart loaded.
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.TextJahresvorschau) Then
            Dim Dia As New DiaLiteMsg(False)
            Dia.ShowDialog()
            Exit Sub
        End If

        If myHoroskop Is Nothing Or _MainTKGrafik Is Nothing Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgChartNeeded), mTexts.Txt(eTxt.MsgSelectChart_Head))
            Exit Sub
        End If
        ' The yearly preview accepts only radix charts.
        If myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Radix Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgRadixNeeded), mTexts.Txt(eTxt.MsgSelectChart_Head))
            Exit Sub
        End If
        ' Refused whenever the psychological text set is active, whatever the chart type.
        If mDBTexte.isPsychologicalTextSet Then
            MessageBox.Show(mTexts.Txt(eTxt.TxTransitesOnlyClassical), mTexts.Txt(eTxt.Textanalysis), MessageBoxButton.OK)
            Exit Sub
        End If

        ' Same dialog as plain text printing, but created with True instead of False.
        Dim DiaTextePrintDailyGood As New DiaPrintTexte(myHoroskop, True)
        Try
            DiaTextePrintDailyGood.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    'TEXTE SERIENNUMMER
    Private Sub menTexteSeriennummer_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenTexteSeriennummer.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.EnterTextSerialnumber) Then
            Dim Dia As New DiaLiteMsg(False)
            Dia.ShowDialog()
            Exit Sub
        End If

        ' Opens the license-number dialog for the text serial number.
        Dim Dia2 As New DiaLicenseNo(True)
        Dia2.ShowDialog()
    End Sub

#End Region

#Region "Seriendruck"

    'SEriendruck
    Private Sub MenDruckenSeriendruck_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenDruckenSeriendruck.Click
        ' Shows the left database area, where charts for serial printing are picked.
        Me.UnhideLeftArea()
        ' Preselects the current chart's person id, or 0 when no chart is loaded.
        Dim pHoroID As Integer = 0
        If myHoroskop IsNot Nothing Then pHoroID = myHoroskop.PersonID
        ' Any earlier serial-print panel is removed first, so only one is in MiddleGrid.
        If _SeriendruckEingabe IsNot Nothing Then MiddleGrid.Children.Remove(_SeriendruckEingabe)
        _SeriendruckEingabe = New UCSeriendruck(pHoroID)
        _SeriendruckEingabe.Margin = New Thickness(0)
        _SeriendruckEingabe.HorizontalAlignment = Windows.HorizontalAlignment.Left
        _SeriendruckEingabe.VerticalAlignment = Windows.VerticalAlignment.Top
        MiddleGrid.Children.Add(_SeriendruckEingabe)

        ' The panel's close and OK buttons are wired to the two handlers below.
        AddHandler _SeriendruckEingabe.comClose.Click, AddressOf SeriendruckEingabeClose
        AddHandler _SeriendruckEingabe.comOK.Click, AddressOf SeriendruckEingabeOK
    End Sub

    Private Sub SeriendruckEingabeClose(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _SeriendruckEingabe IsNot Nothing Then
            MiddleGrid.Children.Remove(_SeriendruckEingabe)
            _SeriendruckEingabe = Nothing
        End If
    End Sub

    Private Sub SeriendruckEingabeOK(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _SeriendruckEingabe IsNot Nothing Then
            ' Printing starts only when the panel reports a valid selection; otherwise the click
            ' does nothing.
            If _SeriendruckEingabe.ResultOK Then
                Dim DiaLogPrint As New DiaPrint(_SeriendruckEingabe.StackPanelSelection)
                DiaLogPrint.ShowDialog()
                ' When the print dialog is cancelled, the panel stays open so the selection can be
                ' changed and printed again.
                If Not DiaLogPrint.Cancel Then
                    MiddleGrid.Children.Remove(_SeriendruckEingabe)
                    _SeriendruckEingabe = Nothing
                End If
            End If
        End If
    End Sub

#End Region

#Region "DB Backup/Restore"

    'DATABASE Backup/Restore
    Private Sub MenDateiDBBackup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenDateiDBBackup.Click
        Dim Dia As New DiaDBBackup
        Dia.ShowDialog()
        ' When the backup dialog asks for a restart, a cleanup flag is set, a new instance is
        ' started through Windows Forms and the current WPF application is shut down.
        If Dia.RestartMe Then
            DatabaseCleanupPending = True
            System.Windows.Forms.Application.Restart()
            Application.Current.Shutdown()
        End If
        ' Refreshes the left database area after the dialog.
        ShowLeftDBArea()
    End Sub

#End Region

    Private Sub MenSonderberechnungenMondkalender_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenSonderberechnungenMondkalender.Click
        ' License check first; the moon calendar needs no loaded chart.
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.Mondkalender) Then
            Dim Dia As New DiaLiteMsg(False)
            Dia.ShowDialog()
            Exit Sub
        End If

        Dim Dia2 As New DiaMondkalender
        Dia2.ShowDialog()
    End Sub


    Private Sub TBTexte_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBTexte.Click
        ' Toolbar shortcut to the menu command, so it toggles the text panel the same way.
        MenTexteScreen_Click(sender, Nothing)
    End Sub
    Private Sub TBMondkalender_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBMondkalender.Click
        MenSonderberechnungenMondkalender_Click(sender, Nothing)
    End Sub

    Private Sub MenEinstellungenStichworte_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenEinstellungenStichworte.Click
        Dim Dia As New DiaStichworte(Nothing)
        Dia.ShowDialog()
        ' The keyword combo in the left panel is refilled after the keyword dialog closes, so it
        ' shows edits made there.
        If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.FillStichworteCombo()
    End Sub

    Private Sub MenAnsichtErweiterteSuche_click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Opens the extended search of the left database panel.
        _LeftDBpanel.ExtendedSearchOpenClose(True)
    End Sub

    Private Sub MenHelpReleaseInfo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenHelpReleaseInfo.Click
        Dim Dia As New DiaInfoReleaseInfo
        Dia.ShowDialog()
    End Sub

    Private Sub MenHoroskopPlanetenuhrZeitraum_click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.SternenuhrZeitraum) Then
            Dim Dia As New DiaLiteMsg(False)
            Dia.ShowDialog()
            Exit Sub
        End If

        ' An open chart is closed before the new period chart replaces it.
        If myHoroskop IsNot Nothing Then
            CloseMainHoroskop()
        End If

        ' The new star-clock period chart becomes the main chart before its view is built.
        myHoroskop = New clHoroskop(clHoroskop.eHoroskopType.SternenUhrZeitraum)
        If _mainTimePeriode IsNot Nothing Then
            MiddleGrid.Children.Remove(_mainTimePeriode)
            _mainTimePeriode = Nothing
        End If
        ' The period view is sized to the middle grid less 10 pixels in height and 15 in width;
        ' for example, 800 by 1200 gives 790 by 1185.
        _mainTimePeriode = New UCTimePeriod(myHoroskop, MiddleGrid.ActualHeight - 10, MiddleGrid.ActualWidth - 15, mGrafikConf.ColorMainBackground, False, 1)
        _mainTimePeriode.Margin = New Thickness(5, -5, 0, 0)
        ' Its close button goes to CloseTimePeriod, which removes the view and clears the field.
        AddHandler _mainTimePeriode.comClose.Click, AddressOf CloseTimePeriod
        MiddleGrid.Children.Add(_mainTimePeriode)
    End Sub

    'GEBURTSTAGE
    Private Sub UpdateGeburtstage()
        ' Rebuilds the birthday list from scratch on each call.
        ComboBoxGeburtstage.Items.Clear()

        Dim newGeburtstage As Label
        Dim myItem As mDBServiceHoroskop.DBHoroskopGeburtstagItem

        Dim GeburtstagColl As New Collection
        ' Fills the collection with birthday items read through the horoscope database service.
        mDBServiceHoroskop.PersonFindGeburtstag(GeburtstagColl)


        ' The title is reset to normal black first and turns bold red only if a birthday falls on
        ' today.
        StatusBarItemGeburtstageTitel.FontWeight = FontWeights.Normal
        StatusBarItemGeburtstageTitel.Foreground = Brushes.Black

        ' A VB Collection is one-based, so the loop runs from 1 to Count.
        For i = 1 To GeburtstagColl.Count
            myItem = GeburtstagColl(i)
            ' Only horoscopes of type 1 whose per-person setting allows the birthday calendar are
            ' listed; that setting defaults to True.
            If myItem.HoroscopeType = 1 Then
                If mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, myItem.PersonId, 0, mParameter.eParameterID.ParIDHor_InGeburtstagskalenderAufnehmen, True) Then
                    newGeburtstage = New Label
                    newGeburtstage.Padding = New Thickness(0)
                    ' Only birthdays within the next 30 days are listed; 31 days away is skipped.
                    If myItem.NextBirthdayInDays <= 30 Then
                        ' A birthday today is shown in bold and also marks the status-bar title.
                        If myItem.NextBirthdayInDays = 0 Then
                            newGeburtstage.FontWeight = FontWeights.Bold
                            StatusBarItemGeburtstageTitel.FontWeight = FontWeights.Bold
                            StatusBarItemGeburtstageTitel.Foreground = Brushes.Red
                            newGeburtstage.Content = mTexts.Txt(eTxt.DiaBirthdayToday) & ": "
                        Else
                            ' For example, 12 days away gives the in-days text, 12, the days text
                            ' and a colon, followed by the name and the date.
                            newGeburtstage.Content = mTexts.Txt(eTxt.DiaBirthdayInDays) & " " & myItem.NextBirthdayInDays.ToString & " " & mTexts.Txt(eTxt.DiaDays) & ": "
                        End If
                        newGeburtstage.Content += myItem.FirstName & " " & myItem.LastName & " (" & myItem.Day.ToString & "." & myItem.Month.ToString & ".)"
                        ' The person id stored in Tag is what the selection handler loads.
                        newGeburtstage.Tag = myItem.PersonId
                        ComboBoxGeburtstage.Items.Add(newGeburtstage)
                    End If
                End If
            End If
        Next

        ' Selects the first entry; this does not load a chart because the selection flag is set
        ' only after this method returns.
        ComboBoxGeburtstage.SelectedIndex = 0
    End Sub
    Private Sub StatusBarItemGeburtstageTitel_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles StatusBarItemGeburtstageTitel.MouseDown
        ' Toggles the birthday combo. The list is rebuilt before it is shown, and selection
        ' handling is active only while it is visible.
        If ComboBoxGeburtstage.Visibility = Windows.Visibility.Hidden Then
            UpdateGeburtstage()
            _GeburtstagListeSelectionAktiv = True
            ComboBoxGeburtstage.Visibility = Windows.Visibility.Visible
        Else
            _GeburtstagListeSelectionAktiv = False
            ComboBoxGeburtstage.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    Private Sub StatusBarItemGeburtstageTitel_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles StatusBarItemGeburtstageTitel.MouseEnter
        ' Highlights the status-bar title while the mouse is over it.
        sender.Background = Brushes.Wheat
    End Sub
    Private Sub StatusBarItemGeburtstageTitel_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles StatusBarItemGeburtstageTitel.MouseLeave
        sender.Background = Brushes.Transparent
    End Sub

    Private Sub ComboBoxGeburtstage_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxGeburtstage.SelectionChanged
        ' Selections made while the list is being filled or hidden are ignored.
        If _GeburtstagListeSelectionAktiv Then
            Dim mycombo As Label = sender.selecteditem
            If mycombo Is Nothing Then
                'nichts
            Else
                ' Loads the chart of the person whose id was stored in the label's Tag.
                EventLoadNewHoroskop(mycombo.Tag)
            End If
        End If
    End Sub

    Public Function GetMainHoroskopID() As Integer
        ' With no chart loaded, the function falls through and returns the Integer default 0.
        If myHoroskop IsNot Nothing Then Return myHoroskop.PersonID
    End Function

    'database RESET
    Private Sub MenDateiDBReset_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenDateiDBReset.Click
        Dim Dia As New DiaDBReset
        Dia.ShowDialog()
        ' Same restart sequence as the backup command: the cleanup flag is set, a new instance is
        ' started and the current one is shut down.
        If Dia.RestartMe Then
            DatabaseCleanupPending = True
            System.Windows.Forms.Application.Restart()
            Application.Current.Shutdown()
        End If
    End Sub

    Private Sub TBHoroskopNeueRelokation_MouseDown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBRelokation.MouseDown, TBRelocate.Click
        ' Relocation is offered only for a radix chart.
        If myHoroskop Is Nothing OrElse myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Radix Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_NoRadix), mTexts.Txt(eTxt.Head_Datainput))
            Exit Sub
        End If

        ' The current radix is kept so it can be restored, and it is attached as the sub-horoscope
        ' of the new relocation chart.
        Dim oldHoroskop As clHoroskop = myHoroskop
        myHoroskop = New clHoroskop(clHoroskop.eHoroskopType.Relokation)
        myHoroskop.AddSubHoroskop(oldHoroskop, False)
        ' The relocation dialog edits the new chart before it is calculated.
        Dim dia As New DiaRelokation(myHoroskop)
        dia.ShowDialog()
        ' On OK the chart is calculated, drawn with its aspectarium, stored, the left list
        ' reloaded and the toolbox updated; on cancel the original chart becomes current again.
        If dia.ResultOK Then
            myHoroskop.Calculate(False)
            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
            DrawMainAspektarium()

            myHoroskop.StoreToDB(False)
            _LeftDBpanel.LoadData(False)
            UpdateToolbox()
        Else
            myHoroskop = oldHoroskop
        End If
    End Sub

    Private Sub TimerSternenuhr_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The timer is stopped during recalculation so ticks do not pile up; any error from
            ' Stop is ignored.
            sender.Stop()
        Catch ex As Exception
        End Try
        ' Restarts only while the current chart is still a star-clock chart, so switching to
        ' another chart leaves the timer stopped.
        If myHoroskop IsNot Nothing AndAlso myHoroskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Then
            ' Sets the chart time to the current local date and time in the AD era, then
            ' recomputes the Julian day before calculating.
            myHoroskop.DateTime.vorChr = False
            myHoroskop.DateTime.Year = Date.Now.Year
            myHoroskop.DateTime.Month = Date.Now.Month
            myHoroskop.DateTime.Day = Date.Now.Day
            myHoroskop.DateTime.Hour = Date.Now.Hour
            myHoroskop.DateTime.Minute = Date.Now.Minute
            myHoroskop.DateTime.Second = Date.Now.Second
            myHoroskop.DateTime.CalcJD()
            myHoroskop.Calculate(False)
            ' Redraws every view with the recalculated positions.
            EventRedrawAll()

            sender.Start()
        End If
    End Sub

    Private Sub TBAstroclock_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBAstroclock.Click
        ' The astro clock needs its own license feature.
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.Sternenuhr) Then
            Dim Dia2 As New DiaLiteMsg(False)
            Dia2.ShowDialog()
            Exit Sub
        End If

        ' Any open chart is closed before the astro clock replaces it.
        If myHoroskop IsNot Nothing Then
            CloseMainHoroskop()
        End If

        ' Stops a running clock timer so two timers never update the chart at once.
        If _SternenuhrTimer IsNot Nothing Then _SternenuhrTimer.Stop()
        myHoroskop = New clHoroskop(clHoroskop.eHoroskopType.SternenUhr)
        ' The data-input dialog fills the new star-clock chart before the first calculation.
        Dim dia As New DiaDatainput(myHoroskop)
        dia.ShowDialog()

        If dia.ResultOK Then
            myHoroskop.Calculate(False)
            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
            DrawMainAspektarium()
            UpdateToolbox()
            'timer start: sternenuhr einstellen!!
            Dim myTimer As New System.Windows.Threading.DispatcherTimer() With {.Interval = New System.TimeSpan(0, 0, 5)}
            AddHandler myTimer.Tick, AddressOf TimerSternenuhr_Tick
            _SternenuhrTimer = myTimer
            myTimer.Start()
        Else
            ' On cancel no chart stays loaded, because the previous one was already closed above.
            myHoroskop = Nothing
        End If
    End Sub

    Private Sub TBHarmonic_MouseDown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBHarmonic.MouseDown
        ' Checks the Sternenuhr license feature before building a harmonic chart.
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.Sternenuhr) Then
            Dim Dia2 As New DiaLiteMsg(False)
            Dia2.ShowDialog()
            Exit Sub
        End If

        ' Harmonic charts can be built only from radix, combin, solar or lunar charts; anything
        ' else, or no chart, shows the no-radix message.
        If myHoroskop Is Nothing OrElse (myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Radix And myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Combin And myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Solar And myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Lunar) Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_NoRadix), mTexts.Txt(eTxt.Head_Datainput))
            Exit Sub
        End If

        ' As with relocation, the current chart becomes the sub-horoscope of a new harmonic chart
        ' and is restored if the dialog is cancelled.
        Dim oldHoroskop As clHoroskop = myHoroskop
        myHoroskop = New clHoroskop(clHoroskop.eHoroskopType.Harmonic)
        myHoroskop.AddSubHoroskop(oldHoroskop, False)
        Dim dia As New DiaHarmonicdaten(myHoroskop)
        dia.ShowDialog()
        ' On OK the harmonic chart is calculated, drawn, stored and the left list and toolbox
        ' refreshed.
        If dia.ResultOK Then
            myHoroskop.Calculate(False)
            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
            DrawMainAspektarium()

            myHoroskop.StoreToDB(False)
            _LeftDBpanel.LoadData(False)
            UpdateToolbox()
        Else
            myHoroskop = oldHoroskop
        End If
    End Sub

End Class
