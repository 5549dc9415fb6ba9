' Builds the main window at startup, handles its keyboard shortcuts and saves its state when it
' closes. The constructor runs a fixed sequence: database, language, saved window geometry,
' license, start form, a three-second dispatcher timer, module setup, side panels and menu wiring.
' Each risky step has its own Try, so a failure shows a message box and startup goes on. After
' Loaded, colours are applied and the left database panel is created, and its events lead into
' CloseMainHoroskop. Closing saves geometry to the settings and, unless DatabaseCleanupPending is
' set, commits the data stores.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class Window1
    Inherits System.Windows.Window

    ''' <summary>
    ''' These two fields are declared without an As clause, so they are typed Object, not Integer.
    ''' </summary>
    Private _AspektariumHeight = 400 ' hö0e der ganzen Aspektspalte (jeden Eintrag um 12 Aspekte verkleinern
    Private _textWindowHeight = 200
    ''' <summary>
    ''' Help context that HelpCall receives when F1 is pressed.
    ''' </summary>
    Private _HelpContext As String = "90000"
    ''' <summary>
    ''' When True, Window1_Closing still saves the settings but skips every database flush and
    ''' commit.
    ''' </summary>
    Dim DatabaseCleanupPending As Boolean = False

    'Multiview Funktionalitäten
    Private maxTKGrafik As Integer = 3
    Private _Multiview As Integer = 0
    ''' <summary>
    ''' VB arrays are sized by their upper bound, so with maxTKGrafik = 3 each array has four slots,
    ''' indices 0 to 3.
    ''' </summary>
    Private _TKGrafik(maxTKGrafik) As UCHoroskopGrafik
    Private _multiHoroskop(maxTKGrafik) As clHoroskop

    ''' <summary>
    ''' Each initialisation step either runs or reports its error. Later steps still run, so the
    ''' window can open only partly initialised.
    ''' </summary>
    Public Sub New()
        '"Anzeige" = Deutsch
        InitializeComponent()

        LogFile("Window1\New", "================================ Start ===============================", My.Application.eLogLevel.Detail)
        'Initialisierung des Programmes
        'Datenbankanbindung herstellen
        Try
            LogFile("Window1\New", "Call InitDatabase", My.Application.eLogLevel.Interpretaion)
            ' If this throws, only a message is shown, and language, license and module setup
            ' still follow.
            InitDatabase()
        Catch ex As Exception
            MessageBox.Show("Error during initialization of database: " & ex.Message)
        End Try

        'DataBase, Programmeinstellungen abfragen
        InitLanguage()



        Try
            ' Saved geometry is applied only when both width and height are positive. On a first
            ' start with zero settings, the window keeps its XAML size.
            If My.Settings.WindowHeight > 0 And My.Settings.WindowWidth > 0 Then
                Width = My.Settings.WindowWidth
                Height = My.Settings.WindowHeight
                Left = My.Settings.WindowLocationX
                Top = My.Settings.WindowLocationY
            End If

            ' WindowState is saved as the numeric string of the enum. Normal is "0", and any other
            ' stored value, such as "2" for Maximized, opens the window maximized.
            If My.Settings.WindowState = "0" Then
                WindowState = Windows.WindowState.Normal
                ' A stored width of exactly 1500 is cut to 800. A negative left edge, for example
                ' -8, is moved to 10.
                If Width = 1500 Then Width = 800
                If Left < 0 Then Left = 10
            Else
                WindowState = Windows.WindowState.Maximized
            End If
        Catch ex As Exception
            MessageBox.Show("Error starting Aquarius: " & ex.Message)
        End Try


        Try
            LogFile("Window1\New", "Call Init License ", My.Application.eLogLevel.Interpretaion)
            ' The development toolbar check and the serial-number menu check below both run after
            ' license initialisation.
            InitLicense(False)
        Catch ex As Exception
            MessageBox.Show("Error during initialization of license: " & ex.Message)
        End Try
        If isDevelopmentVersion = False Then ToolBarDevelopment.Visibility = Visibility.Hidden
        If LicenseType = eLicense.FullVersionText Then MenTexteSeriennummer.IsEnabled = False

        Try
            LogFile("Window1\New", "Call Startform", My.Application.eLogLevel.Interpretaion)
            ' The start form is kept in _StartForm so that FormLoaded can bring it to the front
            ' again.
            _StartForm = New AquariusStart
            _StartForm.Show()
        Catch ex As Exception
            MessageBox.Show("Error calling startform: " & ex.Message)
        End Try

        Try
            ' Processes pending window messages so the start form can render before the slower
            ' initialisation below.
            System.Windows.Forms.Application.DoEvents()
            ' TimeSpan(0, 0, 3) is hours, minutes, seconds, so StartTimer_Tick is raised every
            ' three seconds while the timer runs.
            Dim StartTimer = New Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 3)}
            AddHandler StartTimer.Tick, AddressOf StartTimer_Tick
            StartTimer.Start()
        Catch ex As Exception
            MessageBox.Show("Fehler beim Initialisieren der Timer: " & ex.Message)
        End Try

        ' Runs outside any Try, so an exception here is not handled by this constructor.
        mOrte.Initialize()
        Try
            _DateTime = New clDateTime
            mTexts.Initialize()
            mAspekte.Initialize()
            mGrafikConf.Initialize()

        Catch ex As Exception
            MessageBox.Show("Fehler beim Initialisieren der Module: " & ex.Message)
        End Try

        Try
            ' The orbis slider value is set before UpdateElemente runs.
            _SliderHSOrbisValue = 50
            UpdateElemente()
            HideRightArea()
            ' Auto mode is switched on after the right area is first hidden. From then on,
            ' CloseMainHoroskop hides the area again when a chart is closed.
            _RightWindowAuto = True
        Catch ex As Exception
            MessageBox.Show("Fehler beim Initialisieren der Horoskopdatenbank: " & ex.Message)
        End Try
        ' The selection flag is cleared before the birthday list is filled, and then the combo box
        ' is hidden.
        _GeburtstagListeSelectionAktiv = False
        UpdateGeburtstage()
        ComboBoxGeburtstage.Visibility = Visibility.Hidden

        Try
            ' Menu items reuse the toolbar handlers, so each menu command does the same thing as
            ' its toolbar button.
            AddHandler MenDruckenHauptgrafik.Click, AddressOf TBPrint_Click
            AddHandler MenEinstellungenAllgemeine.Click, AddressOf TBConfigSettings_Click
            AddHandler MenEinstellungenGrafikLayout.Click, AddressOf TBConfigGrafik_Click
            AddHandler MenEinstellungenHoroskopMappen.Click, AddressOf TBMappe_Click
            AddHandler MenEinstellungenPlanetenAspekte.Click, AddressOf TBConfPlaneten_Click
            AddHandler MenHoroskopeNeuesCombin.Click, AddressOf TBCombin_MouseDown
            AddHandler MenHoroskopeNeuesDirektion.Click, AddressOf TBDirektion_MouseDown
            AddHandler MenHoroskopeNeuesKomposit.Click, AddressOf TBKomposit_MouseDown
            AddHandler MenHoroskopeNeuesLunar.Click, AddressOf TBLunar_MouseDown
            AddHandler MenHoroskopeNeuesProgression.Click, AddressOf TBProgression_MouseDown
            AddHandler MenHoroskopeNeuesRadix.Click, AddressOf TBDatainput_Click
            AddHandler MenHoroskopeNeuesSolar.Click, AddressOf TBSolar_MouseDown
            AddHandler MenHoroskopeNeuesSynastrie.Click, AddressOf TBSynastrie_MouseDown
            AddHandler MenHoroskopeNeuesTransite.Click, AddressOf TBTransit_MouseDown
            AddHandler MenHoroskopeZeitraumDirektion.Click, AddressOf TBPeriodDirektion_MouseDown
            AddHandler MenHoroskopeZeitraumProgression.Click, AddressOf TBPeriodProgression_MouseDown
            AddHandler MenHoroskopeZeitraumTransit.Click, AddressOf TBPeriodTransite_MouseDown
            AddHandler MenOrteVerwalten.Click, AddressOf TBOrteDB_Click
            AddHandler MenAnsichtFullscreen.Click, AddressOf comFullScreen_Click
            AddHandler MenAnsichtMultiview1.Click, AddressOf comMultiview1_Click
            AddHandler MenAnsichtMultiview3.Click, AddressOf comMultiview3_Click
            AddHandler MenAnsichtMultiview4.Click, AddressOf comMultiview4_Click
            AddHandler MenSonderberechnungenGeo.Click, AddressOf TBGeo_Click
            AddHandler MenSonderberechnungenHorizontsystem.Click, AddressOf TBHorizont_Click
            AddHandler MenAnsichtErweiterteSuche.Click, AddressOf MenAnsichtErweiterteSuche_click
            AddHandler MenHoroskopPlanetenuhrZeitraum.Click, AddressOf MenHoroskopPlanetenuhrZeitraum_click
            AddHandler MenHoroskopNeueRelokation.Click, AddressOf TBHoroskopNeueRelokation_MouseDown
            AddHandler MenHoroskopPlanetenuhr.Click, AddressOf TBAstroclock_Click
            AddHandler MenHoroskopHarmonic.Click, AddressOf TBHarmonic_MouseDown

        Catch ex As Exception
            MessageBox.Show("Fehler beim Initialisieren der Events: " & ex.Message)
        End Try
        fillTextSetCombo(MenTexteSetCombo, False)
        mOrte.Initialize()
        LogFile("Window1\New", "---- Exit", My.Application.eLogLevel.Interpretaion)
    End Sub
    ''' <summary>
    ''' Settings are saved before any database work, so window geometry is kept even if a later
    ''' commit throws.
    ''' </summary>
    Private Sub Window1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        LogFile("Window1_Closing", "write settings", My.Application.eLogLevel.Interpretaion)

        My.Settings.WindowWidth = Width
        My.Settings.WindowHeight = Height
        My.Settings.WindowLocationX = Left
        My.Settings.WindowLocationY = Top
        ' CStr of the WindowState enum gives its number, e.g. Maximized becomes "2", which the
        ' constructor compares with "0".
        My.Settings.WindowState = CStr(WindowState)
        My.Settings.Save()
        If DatabaseCleanupPending = False Then
            LogFile("Window1_Closing", "write databases", My.Application.eLogLevel.Interpretaion)
            ' Commit order: pending horoscope data, notes, the horoscope service, relations, then
            ' weightings.
            Flush2DB(True)
            LogFile("Window1_Closing", "              Note", My.Application.eLogLevel.Interpretaion)
            noteFlush2DB()
            LogFile("Window1_Closing", "              Horoskop", My.Application.eLogLevel.Interpretaion)
            mDBServiceHoroskop.commit()
            LogFile("Window1_Closing", "              Relation", My.Application.eLogLevel.Interpretaion)
            mPPRelation.commit()
            LogFile("Window1_Closing", "              Gewichtung", My.Application.eLogLevel.Interpretaion)
            mGewichtung.Commit(True)
        End If

        LogFile("Window1_Closing", "finish", My.Application.eLogLevel.Interpretaion)
    End Sub

    ''' <summary>
    ''' Escape only leaves fullscreen, while F4 toggles it. Keypad minus and plus step the toolbox
    ''' time correction, and with Shift they change its unit instead.
    ''' </summary>
    Private Sub Window1_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        Dim info As String = ""
        Select Case e.Key
            Case System.Windows.Input.Key.Escape
                If _FullScreen Then Fullscreen(False)
            Case System.Windows.Input.Key.F4
                Fullscreen(Not _FullScreen)
            Case System.Windows.Input.Key.F5
                ' The extended aspect handler is called directly with Nothing as its event args.
                TBAspektExt_Click(TBAspektExt, Nothing)
            Case System.Windows.Input.Key.F1
                HelpCall(_HelpContext)
            Case Input.Key.Subtract
                If _MainToolbox IsNot Nothing Then
                    ' The comparison needs Shift alone. Ctrl+Shift+Subtract gives Control Or
                    ' Shift, which is not equal to Shift, so it does a plain step of -1.
                    If e.KeyboardDevice.Modifiers = ModifierKeys.Shift Then
                        info = _MainToolbox.ZeitKorrekturChangeEinheit(False)
                    Else
                        info = _MainToolbox.ZeitKorrektur(-1)
                    End If
                End If
            Case Input.Key.Add
                If _MainToolbox IsNot Nothing Then
                    If e.KeyboardDevice.Modifiers = ModifierKeys.Shift Then
                        info = _MainToolbox.ZeitKorrekturChangeEinheit(True)
                    Else
                        info = _MainToolbox.ZeitKorrektur(1)
                    End If
                End If

        End Select

        ' Only toolbox keys fill info. Other keys leave it empty, and the status bar keeps its old
        ' text.
        If info.Length > 0 Then StatusBarItemRight.Content = info

    End Sub


    ''' <summary>
    ''' At Loaded the layout has run, so the grid sizes that ShowLeftDBArea reads are available.
    ''' </summary>
    Private Sub FormLoaded() Handles Me.Loaded
        LogFile("Window1\FormLoaded", "---- Start", My.Application.eLogLevel.Interpretaion)

        If _StartForm IsNot Nothing Then
            _StartForm.Focus()
        End If

        ' An expired beta license shows a notice and then closes the window.
        If LicenseType = eLicense.BetaExpired Then
            MessageBox.Show("Die Beta Testperiode für dieses Programm ist beendet und es kann nicht mehr verwendet werden" & vbCrLf & "Bitte besuchen Sie http://www.sternsoftware.example für weitere Informationen", "Betatestphase ist beendet", MessageBoxButton.OK)
            Me.Close()

        End If
        ' Colours from the configured palette are applied as new brushes. Sidebar areas get the
        ' sidebar colour, and the centre areas get the main background.
        OuterGrid.Background = New SolidColorBrush(ColorBackgroundSidebar)
        MainMenu.Foreground = New SolidColorBrush(ColorMainForeground)
        ToolbarTray.Background = New SolidColorBrush(ColorBackgroundSidebar)
        HeaderGrid.Background = New SolidColorBrush(ColorBackgroundSidebar)
        LeftBlockGrid.Background = New SolidColorBrush(ColorBackgroundSidebar)
        RightGrid.Background = New SolidColorBrush(ColorBackgroundSidebar)
        MiddleGrid.Background = New SolidColorBrush(ColorMainBackground)
        MainGrid.Background = New SolidColorBrush(ColorMainBackground)
        TabCtrlRight.Background = New SolidColorBrush(ColorBackgroundSidebar)
        TabCtrlAspektarium.Background = New SolidColorBrush(ColorMainBackground)
        ShowLeftDBArea()
    End Sub
    ''' <summary>
    ''' The panel is created and wired only once. Later calls only reload its data.
    ''' </summary>
    Private Sub ShowLeftDBArea()
        If _LeftDBpanel Is Nothing Then
            _LeftDBpanel = New UCDBPanel(True, True)
            LeftBlockGrid.Children.Add(_LeftDBpanel)
            ' Sized from the host grid's current actual size.
            _LeftDBpanel.SetSize(LeftBlockGrid.ActualWidth, LeftBlockGrid.ActualHeight)
            AddHandler _LeftDBpanel.HoroskopClick, New UCDBPanel.HoroskopClickEventHandler(AddressOf EventLoadNewHoroskop)
            AddHandler _LeftDBpanel.HoroskopRemove, New UCDBPanel.HoroskopRemoveEventHandler(AddressOf EventRemoveHoroskop)

        End If
        _LeftDBpanel.LoadData(False)
    End Sub

    Private Sub CloseHoroscopeMain(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CloseMainHoroskop()
    End Sub
    ''' <summary>
    ''' Any removal reported by the left panel closes the main chart.
    ''' </summary>
    Private Sub EventRemoveHoroskop(pPersonID As Integer)
        CloseMainHoroskop()
    End Sub

    ''' <summary>
    ''' Detaches each existing panel from its container and clears the three detail stack panels.
    ''' Element and 7-rhythm displays are refreshed after myHoroskop is already Nothing. Then the
    ''' main graphic, aspect and toolbox references are released.
    ''' </summary>
    Private Sub CloseMainHoroskop()
        myHoroskop = Nothing
        If _MainTKGrafik IsNot Nothing Then
            MiddleGrid.Children.Remove(_MainTKGrafik)
        End If
        If _MainAspektarium IsNot Nothing Then
            TabCtrlAspektarium.Children.Remove(_MainAspektarium)
        End If
        If _7Rhythm IsNot Nothing Then
            TabCtrl7Rhythm.Children.Remove(_7Rhythm)
        End If
        If _mainTimePeriode IsNot Nothing Then
            MiddleGrid.Children.Remove(_mainTimePeriode)
        End If
        If _UCGrafik IsNot Nothing Then
            LeftBlockGrid.Children.Remove(_UCGrafik)
        End If
        If _AspekteExt IsNot Nothing Then
            MiddleGrid.Children.Remove(_AspekteExt)
        End If
        StackPanelHalbsummen.Children.Clear()
        StackPanelBeziehungen.Children.Clear()
        StackPanelDaten.Children.Clear()
        UpdateElemente()
        Update7erRhythmus()
        _MainTKGrafik = Nothing
        _MainAspektarium = Nothing
        _AspekteExt = Nothing
        ' Fullscreen is left before the toolbox is removed from the right grid.
        If _FullScreen Then Fullscreen(False)
        If _MainToolbox IsNot Nothing Then RightGrid.Children.Remove(_MainToolbox)
        _MainToolbox = Nothing
        ' The right area is hidden only when it is in auto mode.
        If _RightWindowAuto Then HideRightArea()
    End Sub
    Private Sub TBSymbol_Click(sender As Object, e As RoutedEventArgs) Handles TBSymbol.Click
        ' Places symbols 25 to 32 in one row and 100 to 109 in a second row 100 pixels lower,
        ' spaced 120 pixels apart. Symbol 28, for example, gets a left margin of (28 - 25) * 120 =
        ' 360.
        For i As Integer = 25 To 32

            Dim Symbol = New UCSymbol(i, 40, 40, 3, "", "Planet", 0.9, Brushes.White, Brushes.Black)
            Symbol.Margin = New Thickness((i - 25) * 120, 0, 0, 0)
            MiddleGrid.Children.Add(Symbol)
            ' Clicking a symbol removes it from the grid again.
            AddHandler Symbol.MouseLeftButtonDown, AddressOf CloseSymbol
        Next
        For i As Integer = 100 To 109
            Dim Symbol = New UCSymbol(i, 40, 40, 3, "", "Planet", 0.9, Brushes.White, Brushes.Black)
            Symbol.Margin = New Thickness((i - 100) * 120, 100, 0, 0)
            MiddleGrid.Children.Add(Symbol)
            AddHandler Symbol.MouseLeftButtonDown, AddressOf CloseSymbol

        Next
    End Sub
    Private Sub CloseSymbol(sender As Object, e As RoutedEventArgs)
        ' sender is converted implicitly to UCSymbol.
        Dim CloseButtom As UCSymbol = sender
        MiddleGrid.Children.Remove(CloseButtom)
    End Sub
    Private Sub TBDesigner_Click(sender As Object, e As RoutedEventArgs) Handles TBDesigner.Click
        Dim Dialog As New DiaDesigner
        Dialog.ShowDialog()
    End Sub

    Private Sub TBToolsIntern_Click(sender As Object, e As RoutedEventArgs) Handles TBToolsIntern.Click
        ' The internal tools dialog is shown modally, and any exception from it is shown as a
        ' message.
        Dim Dialog As New diaToolsIntern
        Try
            Dialog.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Any displayed chart is closed first, and a new Radix horoscope is filled through a modal
    ''' dialog.
    ''' </summary>
    Private Sub TBDatainput_Click(sender As Object, e As RoutedEventArgs) Handles TBDatainput.Click
        Dim Dialog As DiaDatainput
        If myHoroskop IsNot Nothing Then
            CloseMainHoroskop()
        End If
        myHoroskop = New clHoroskop(clHoroskop.eHoroskopType.Radix)
        Dialog = New DiaDatainput(myHoroskop)
        Dialog.ShowDialog()
        If Dialog.ResultOK Then
            ' On OK the chart is calculated before it is drawn. It is stored after the drawing,
            ' and the left list is reloaded afterwards so it includes the stored horoscope.
            myHoroskop.Calculate(False)
            DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
            DrawMainAspektarium()
            myHoroskop.StoreToDB(False)
            UpdateToolbox()
            _LeftDBpanel.LoadData(False)
        Else
            ' On cancel nothing is shown, because the previous chart was already closed above.
            myHoroskop = Nothing
        End If
    End Sub




End Class
