' Builds a print preview as a WPF FixedDocument of A4 pages and prints it through the
' DocumentViewer. Each constructor picks a mode. One prints a secondary chart view: half sums,
' seven-year rhythm, energy relations or extended aspectarium. One prints the main chart, which is
' a wheel, a time-period chart or a geographic map. One prints two saved charts side by side. The
' Loaded event builds the first document, and every later change runs through RedrawPrintGrafik,
' which rebuilds it from scratch. All Draw methods add children to the shared _PageHoroskop inside
' a horizontal slot given by _PageHoroskopMyWidth and _PageHoroskopOffsetX. Border and position
' settings are global in mGrafikConf and are scaled by sc(), so NewPage must run before any
' drawing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media


Public Class DiaPrint

    ''' <summary>
    ''' Selects which secondary print the first constructor sets up. DiaPrint_Loaded and
    ''' RedrawPrintGrafik both dispatch on it, and each of them maps all four values to a drawing
    ''' method.
    ''' </summary>
    Friend Enum eOtherPrintType
        Halbsummen
        Rhythmus7er
        Energiebeziehung
        AspektariumExtended
    End Enum

    ''' <summary>
    ''' Option bag handed in by the caller of the secondary-print constructor. The HS fields feed
    ''' the half-sum print, EnergieBeziehungSystem the energy-relation print and the Rh7 fields the
    ''' seven-year print. The whole object is passed unchanged to UCAspekteExt for the extended
    ''' aspectarium.
    ''' </summary>
    Friend Class clPrintOtherParameter
        ''' <summary>
        ''' Divided by 100 before it is passed to AspekteHalbsummenCalculate, so a value of 150
        ''' reaches the calculation as 1.5.
        ''' </summary>
        Friend HSSliderValue As Single
        ''' <summary>
        ''' Only the initial state of the "all aspects" check box. HalbsummenUpdate reads the check
        ''' box, not this field.
        ''' </summary>
        Friend HSAllAspekts As Boolean
        ''' <summary>
        ''' Zero selects the System123 heading text. Any other value selects SystemAkron. The value
        ''' is also passed to EnergieBezCalculate.
        ''' </summary>
        Friend EnergieBeziehungSystem As Integer
        ''' <summary>
        ''' Length of one age period in years. The period combo items and panel headings are
        ''' multiples of it, e.g. 7 gives "0 .. 7", "7 .. 14".
        ''' </summary>
        Friend Rh7Periode As Integer
        ''' <summary>
        ''' Index of the age period selected in both the "from" and "to" combos when the window
        ''' opens.
        ''' </summary>
        Friend Rh7Alter As Integer
        ''' <summary>
        ''' Sets the initial check state and the "including secondary" suffix of the page heading.
        ''' RH7Update reads the check box instead.
        ''' </summary>
        Friend Rh7Sekundaer As Boolean
        ''' <summary>
        ''' True marks the direct radio button in the rhythm table and prints the direct label.
        ''' False selects the retrograde variants.
        ''' </summary>
        Friend Rh7Direkt As Boolean
        Friend AspExtGrade As Boolean
        Friend AspExtHouses As Boolean
        Friend AspExtHousesTra As Boolean
        Friend AspExtPlanetoids As Boolean
        Friend AspExtArabPoints As Boolean
        Friend AspExtGalacticCenter As Boolean
        Friend AspExtMirrorpoints As Boolean
        Friend AspExtKompakt As Boolean
    End Class

    ''' <summary>
    ''' The two page sizes NewPage knows. Landscape only swaps width and height.
    ''' </summary>
    Private Enum ePageFormat
        A4Portrait
        A4Landscape
    End Enum


    ''' <summary>
    ''' Chart being printed. In the two-chart print, the Loaded loop replaces it per person, so
    ''' afterwards it holds the second chart.
    ''' </summary>
    Private _Horoskop As clHoroskop

    ''' <summary>
    ''' Printer configuration panel. It is created only when the license allows graphic settings,
    ''' and its RedrawAll event triggers RedrawPrintGrafik.
    ''' </summary>
    Private _UCGrafikConf As UCGrafikConf
    ''' <summary>
    ''' Document shown in the viewer. Every redraw replaces it and appends fresh pages.
    ''' </summary>
    Private _Document As FixedDocument
    ''' <summary>
    ''' Presentation variant used for config lookup and for the wheel. It is forced to Standard for
    ''' secondary prints and left at its default in the two-chart print.
    ''' </summary>
    Private _Presentation As mGrafikConf.ePresentations
    ''' <summary>
    ''' Source of the expanded planets, period and start for time-period prints. Only the
    ''' main-graphic constructor sets it, and DrawTimePeriod refuses to draw without it.
    ''' </summary>
    Private _TimePeriodClass As UCTimePeriod
    ''' <summary>
    ''' When not Nothing, the main print becomes a landscape geographic map instead of a wheel.
    ''' </summary>
    Private _GeoGraphic As UCGeo
    ''' <summary>
    ''' True for the main and two-chart constructors, False for secondary prints. Loaded and
    ''' RedrawPrintGrafik branch on it.
    ''' </summary>
    Private _IsMainGrafic As Boolean

    Private _OtherType As eOtherPrintType
    Private _OtherParameter As clPrintOtherParameter


    ''' <summary>
    ''' Page under construction. Every Draw method adds its elements here, and NewPage replaces it
    ''' with an empty page.
    ''' </summary>
    Private _PageHoroskop As FixedPage

    ''' <summary>
    ''' Gate for the change handlers. It becomes True only at the end of Loaded, so events raised
    ''' while the window is being filled do not trigger redraws.
    ''' </summary>
    Private _isLoaded As Boolean
    Private _ActualConfigID As Integer

    ''' <summary>
    ''' Dirty flag set by TextChanged and by the check box clicks. SettingsChanged does nothing
    ''' while it is False.
    ''' </summary>
    Private _Changes As Boolean
    ''' <summary>
    ''' Two-chart mode. It switches to a landscape page, half-width slots, smaller fonts and a
    ''' separate border store.
    ''' </summary>
    Private _Serienduck As Boolean

    ''' <summary>
    ''' Becomes True only through the Cancel button, so the caller can tell after the window closes
    ''' whether it was cancelled.
    ''' </summary>
    Friend Cancel As Boolean
    ''' <summary>
    ''' Person IDs read from the Tag of the two grids handed to the two-chart constructor. Loaded
    ''' uses entries 0 and 1.
    ''' </summary>
    Private _PersonIDList As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Width of the horizontal slot one chart may use. NewPage sets it to the full page width and
    ''' the two-chart print halves it. sc() derives its scale from it.
    ''' </summary>
    Private _PageHoroskopMyWidth As Single
    ''' <summary>
    ''' Left shift of the current slot, added to every x position. It is 0 for the left chart and
    ''' half the page for the right one.
    ''' </summary>
    Private _PageHoroskopOffsetX As Single

    ''' <summary>
    ''' Multiplies most font sizes and several x offsets. It stays 1 except in the two-chart print,
    ''' where it is 0.75.
    ''' </summary>
    Private _FontSizeFactor As Single = 1
    ''' <summary>
    ''' Chart wheel control. It is kept across redraws and redrawn in place, except in the two-chart
    ''' print where it is rebuilt per chart.
    ''' </summary>
    Private _HG As UCHoroskopGrafik


    ''' <summary>
    ''' Secondary-print constructor. It shows only the option group for the chosen type and locks
    ''' the printer configuration combo.
    ''' </summary>
    Friend Sub New(ByVal pHoroskop As clHoroskop, ByVal pOtherTyp As eOtherPrintType, ByRef pParameter As clPrintOtherParameter)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        mDebug.Logfile("DiaPrint/New-Other; ", "------ Start " & pOtherTyp.ToString, 2)

        _IsMainGrafic = False
        _Serienduck = False

        _OtherType = pOtherTyp
        _Horoskop = pHoroskop
        _OtherParameter = pParameter
        _Presentation = mGrafikConf.ePresentations.Standard

        GroupPrintHauptgrafik.Visibility = Windows.Visibility.Hidden


        ' Relocation charts share the radix printer configuration. The same mapping is applied
        ' before every config lookup or store in this class.
        Dim typ As clHoroskop.eHoroskopType = _Horoskop.HoroskopType
        If typ = clHoroskop.eHoroskopType.Relokation Then typ = clHoroskop.eHoroskopType.Radix

        _ActualConfigID = mGrafikConf.getDeviceConfigID(typ, _
                mGrafikConf.eDevices.Printer, _
                _Presentation)

        mGrafikConf.ConfigFillCombo(ComboBoxSetting, _
                mGrafikConf.eDevices.Printer, _
                _Presentation, _ActualConfigID)


        ' The combo is filled so the current configuration is visible, but it is disabled so the
        ' secondary print cannot switch it.
        ComboBoxSetting.IsEnabled = False


        ' Each branch hides the groups unrelated to the type and moves the relevant one to a top
        ' margin of 240, so it fills the space of the hidden main-graphic group.
        If _OtherType = eOtherPrintType.Rhythmus7er Then

            GroupHalbsummen.Visibility = Windows.Visibility.Hidden
            GroupEnergiebeziehung.Visibility = Windows.Visibility.Hidden
            Group7er.Visibility = Windows.Visibility.Visible
            Group7er.Margin = New Thickness(5, 240, 5, 0)


            ' Adds 21 entries for period indexes 0 to 20, the same list in both combos. With a
            ' period of 7, index 3 reads "21 .. 28". RH7Update relies on the index times the
            ' period being the start age.
            For i As Integer = 0 To 20
                Dim älter As String = CStr((_OtherParameter.Rh7Periode * i)) & " .. " & CStr(((_OtherParameter.Rh7Periode * i) + _OtherParameter.Rh7Periode))
                ComboBox7erPeriodeVon.Items.Add(älter)
                ComboBox7erPeriodeBis.Items.Add(älter)
            Next i

            ' Both combos start on the same index, so the first print shows a single period.
            ComboBox7erPeriodeVon.SelectedIndex = _OtherParameter.Rh7Alter
            ComboBox7erPeriodeBis.SelectedIndex = _OtherParameter.Rh7Alter

            CheckBox7erSekundaer.IsChecked = _OtherParameter.Rh7Sekundaer

        ElseIf _OtherType = eOtherPrintType.Halbsummen Then

            Group7er.Visibility = Windows.Visibility.Hidden
            GroupEnergiebeziehung.Visibility = Windows.Visibility.Hidden
            GroupHalbsummen.Margin = New Thickness(5, 240, 5, 0)
            CheckBoxHSAlleAspekte.IsChecked = _OtherParameter.HSAllAspekts


        ElseIf _OtherType = eOtherPrintType.Energiebeziehung Then

            Group7er.Visibility = Windows.Visibility.Hidden
            GroupHalbsummen.Visibility = Windows.Visibility.Hidden
            GroupEnergiebeziehung.Margin = New Thickness(5, 240, 5, 0)

        Else

            ' The extended aspectarium has no options of its own here, so all three option groups
            ' are hidden.
            Group7er.Visibility = Windows.Visibility.Hidden
            GroupHalbsummen.Visibility = Windows.Visibility.Hidden
            GroupEnergiebeziehung.Visibility = Windows.Visibility.Hidden

        End If


        DocumentViewerPrint.FitToHeight()

        mDebug.Logfile("DiaPrint/New-Other; ", "------ Exit", 2)

    End Sub


    ''' <summary>
    ''' Main-graphic constructor. It sizes the window from the screen, enables configuration
    ''' switching and records the time-period or geographic source that decides the page type.
    ''' </summary>
    Friend Sub New(ByVal pHoroskop As clHoroskop, ByVal pPresentation As mGrafikConf.ePresentations, _
                   ByVal pTimePeriod As UCTimePeriod, ByVal pGeoGraphic As UCGeo)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        mDebug.Logfile("DiaPrint/New", "------ Start ", 2)

        ' The window is made 90 percent of the primary screen height and two thirds of that wide,
        ' e.g. 1080 gives 972 by 648. Loaded later resets the width to the actual height.
        Me.Height = SystemParameters.PrimaryScreenHeight * 0.9
        Me.Width = Me.Height / 1.5

        _Horoskop = pHoroskop
        _Presentation = pPresentation
        _TimePeriodClass = pTimePeriod
        _GeoGraphic = pGeoGraphic
        _IsMainGrafic = True

        GroupHalbsummen.Visibility = Windows.Visibility.Hidden
        GroupEnergiebeziehung.Visibility = Windows.Visibility.Hidden
        Group7er.Visibility = Windows.Visibility.Hidden

        ' Time-period charts and geographic maps draw no wheel, so the wheel options are hidden
        ' for them.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.DirektionZeitraum _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.ProgressionZeitraum _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.TransiteZeitraum _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhrZeitraum _
               Or Not _GeoGraphic Is Nothing _
        Then
            GroupPrintHauptgrafik.Visibility = Windows.Visibility.Hidden
        End If

        ''''  Print Config laden, Config auswählen

        Dim typ As clHoroskop.eHoroskopType = _Horoskop.HoroskopType
        If typ = clHoroskop.eHoroskopType.Relokation Then typ = clHoroskop.eHoroskopType.Radix

        ' Unlike the other constructors, this one leaves the combo usable, so a different printer
        ' configuration can be chosen and triggers a redraw.
        ComboBoxSetting.IsEnabled = True

        _ActualConfigID = mGrafikConf.getDeviceConfigID(typ, _
                mGrafikConf.eDevices.Printer, _
                _Presentation)

        mGrafikConf.ConfigFillCombo(ComboBoxSetting, _
                mGrafikConf.eDevices.Printer, _
                _Presentation, _ActualConfigID)

        ComboBoxSetting.Focus()

        DocumentViewerPrint.FitToHeight()

        mDebug.Logfile("DiaPrint/New", "------ Exit ", 2)

    End Sub

    ''' <summary>
    ''' Two-chart constructor. It only collects the two person IDs; the charts are loaded and drawn
    ''' in DiaPrint_Loaded.
    ''' </summary>
    Friend Sub New(ByVal pStackPanelHoroskoplist As StackPanel)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        mDebug.Logfile("DiaPrint/New-multiprint; ", "--------- Start ", 2)

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        _Serienduck = True
        _IsMainGrafic = True

        GroupHalbsummen.Visibility = Windows.Visibility.Hidden
        GroupEnergiebeziehung.Visibility = Windows.Visibility.Hidden
        Group7er.Visibility = Windows.Visibility.Hidden

        GroupPrintHauptgrafik.Visibility = Windows.Visibility.Hidden

        If Not pStackPanelHoroskoplist Is Nothing Then
            ' Exactly two entries are required. Otherwise a message is shown and the constructor
            ' returns with the ID list still empty.
            If Not pStackPanelHoroskoplist.Children.Count = 2 Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTwoCharts), "DiaPrint/New-multiprint; ")
                Exit Sub
            End If

            For i As Integer = 0 To 1
                ' Each child must be a Grid whose Tag holds the person ID, converted with CInt.
                Dim G As Grid = pStackPanelHoroskoplist.Children(i)
                _PersonIDList.Add(CInt(G.Tag))
            Next i


            DocumentViewerPrint.FitToHeight()

            mDebug.Logfile("DiaPrint/New-multiprint; ", "------ exit", 2)

        End If

    End Sub

    ''' <summary>
    ''' Pressing Enter moves focus to the config combo. That takes focus away from a border text box
    ''' and fires its LostFocus handler, which commits the entered value.
    ''' </summary>
    Private Sub DiaPrint_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            ComboBoxSetting.Focus()

        End If
    End Sub


    ''' <summary>
    ''' Builds the first document for the mode chosen by the constructor. RedrawPrintGrafik calls it
    ''' again in two-chart mode.
    ''' </summary>
    Private Sub DiaPrint_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        mDebug.Logfile("DiaPrint/DiaPrint_Loaded", "------- Start", 2)

        ' The text box handlers are attached in code. GotFocus selects all text. LostFocus commits
        ' through SettingsChanged. TextChanged only sets the dirty flag, so typing does not redraw
        ' on every keystroke.
        AddHandler TextBoxPrnBorderBottom.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderLeft.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderRight.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderTop.GotFocus, AddressOf TextBoxGotFocus

        AddHandler TextBoxPrnBorderBottom.LostFocus, Sub() SettingsChanged()
        AddHandler TextBoxPrnBorderLeft.LostFocus, Sub() SettingsChanged()
        AddHandler TextBoxPrnBorderRight.LostFocus, Sub() SettingsChanged()
        AddHandler TextBoxPrnBorderTop.LostFocus, Sub() SettingsChanged()

        AddHandler TextBoxPrnBorderBottom.TextChanged, Sub() SetChanged()
        AddHandler TextBoxPrnBorderLeft.TextChanged, Sub() SetChanged()
        AddHandler TextBoxPrnBorderRight.TextChanged, Sub() SetChanged()
        AddHandler TextBoxPrnBorderTop.TextChanged, Sub() SetChanged()

        ' Makes the window square, based on the height given by the constructor or layout.
        Me.Width = Me.ActualHeight

        _Document = New FixedDocument


        If _Serienduck Then

            ' Two-chart layout: one landscape page split into two slots, each 1122.56 / 2 = 561.28
            ' wide, so sc() becomes 5.6128, with fonts shrunk to three quarters.
            NewPage(ePageFormat.A4Landscape)
            _PageHoroskopMyWidth = _PageHoroskop.Width / 2
            _FontSizeFactor = 0.75

            For i As Integer = 0 To 1
                ' Each chart is created as radix and filled from the database by person ID. Its
                ' type is then read back for the config lookup.
                _Horoskop = New clHoroskop(clHoroskop.eHoroskopType.Radix)
                _Horoskop.LoadFromDB(_PersonIDList(i), True)

                Dim typ As clHoroskop.eHoroskopType = _Horoskop.HoroskopType
                If typ = clHoroskop.eHoroskopType.Relokation Then typ = clHoroskop.eHoroskopType.Radix

                ComboBoxSetting.IsEnabled = False

                _ActualConfigID = mGrafikConf.getDeviceConfigID(typ, _
                        mGrafikConf.eDevices.Printer, _
                        _Presentation)

                mGrafikConf.ConfigFillCombo(ComboBoxSetting, _
                        mGrafikConf.eDevices.Printer, _
                        _Presentation, _ActualConfigID)

                ' The left chart is drawn first with offset 0 and without completing the page. The
                ' right chart then gets an offset of half the page and completes it, so both land
                ' on one page.
                If i = 1 Then
                    _PageHoroskopOffsetX = _PageHoroskopMyWidth
                    DrawGraphic(False, True)
                Else
                    _PageHoroskopOffsetX = 0
                    DrawGraphic(False, False)
                End If

            Next i


            ' Returning here skips the main and secondary branches below. The load flag is still
            ' set, so later changes can redraw.
            _isLoaded = True
            Exit Sub
        End If


        If _IsMainGrafic Then

            ' With the graphic-settings feature, the full configuration panel replaces the general
            ' and wheel option groups in the left column. Its RedrawAll event rebuilds the
            ' preview.
            If mLicense.isDevelopmentVersion Or mLicense.LicenseIsAllowed(mLicense.eFeature.GraphicSettings) Then
                GroupPrintAllgemein.Visibility = Windows.Visibility.Hidden
                GroupPrintHauptgrafik.Visibility = Windows.Visibility.Hidden


                _UCGrafikConf = New UCGrafikConf(mGrafikConf.eDevices.Printer, False, _Horoskop.HoroskopType, _Presentation)
                _UCGrafikConf.VerticalAlignment = Windows.VerticalAlignment.Top

                LeftGrid.Children.Add(_UCGrafikConf)
                Grid.SetColumn(_UCGrafikConf, 0)
                AddHandler _UCGrafikConf.RedrawAll, AddressOf RedrawPrintGrafik

            End If

            ' Same dispatch as in RedrawPrintGrafik: time-period charts on portrait pages,
            ' geographic maps on landscape, everything else as a wheel on a single portrait page.
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.TransiteZeitraum _
                   Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.DirektionZeitraum _
                   Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.ProgressionZeitraum _
                   Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhrZeitraum _
            Then

                NewPage(ePageFormat.A4Portrait)
                DrawTimePeriod()

            ElseIf Not _GeoGraphic Is Nothing Then

                NewPage(ePageFormat.A4Landscape)
                DrawGeoGraphic()

            Else

                NewPage(ePageFormat.A4Portrait)

                ''' Normales Horoskopbild

                DrawGraphic(False, True)


            End If

        Else  ' Print Other


            ' Each secondary print method resets the document and creates its own pages, so no
            ' NewPage is needed here.
            Select Case _OtherType
                Case eOtherPrintType.Halbsummen
                    OtherGrafikDrawHalbsummen()
                Case eOtherPrintType.Energiebeziehung
                    OtherGrafikDrawEnergiebeziehung()
                Case eOtherPrintType.Rhythmus7er
                    OtherGrafikDraw7er()
                Case Else
                    OtherGrafikAspektariumExt()
            End Select

        End If


        _isLoaded = True

        mDebug.Logfile("DiaPrint/DiaPrint_Loaded", "------- Exit", 2)
    End Sub


    ''' <summary>
    ''' One hundredth of the slot width. The border and position settings in mGrafikConf are
    ''' percentages of this width, vertical ones included. On a portrait page sc() is 7.9376, so a
    ''' border of 4 becomes about 31.75 units.
    ''' </summary>
    Private Function sc() As Single

        Dim value As Single

        value = _PageHoroskopMyWidth / 100

        Return value
    End Function

    ''' <summary>
    ''' Starts an empty page sized to A4 in WPF units of 1/96 inch: 210 mm is 793.76 and 297 mm is
    ''' 1122.56. It resets the slot width to the full page, so callers that split the page must
    ''' halve it afterwards.
    ''' </summary>
    Private Sub NewPage(pOrientation As ePageFormat)

        _PageHoroskop = New FixedPage

        If pOrientation = ePageFormat.A4Landscape Then

            _PageHoroskop.Height = 793.76
            _PageHoroskop.Width = 1122.56

        Else

            _PageHoroskop.Width = 793.76
            _PageHoroskop.Height = 1122.56
        End If

        _PageHoroskopMyWidth = _PageHoroskop.Width
    End Sub

    Private Sub comCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCancel.Click

        Cancel = True

        Me.Close()

    End Sub

    ''' <summary>
    ''' Draws one chart into the current slot: wheel, title, aspectarium, planet table and either a
    ''' business card with element distribution or a second planet table. pPageCompleted decides
    ''' whether the page is then closed and added to the document.
    ''' </summary>
    Private Sub DrawGraphic(Optional ByVal pRedraw As Boolean = False, Optional ByVal pPageCompleted As Boolean = True)

        mDebug.Logfile("DiaPrint/DrawGraphic", "------ Start " & pRedraw.ToString, 2)

        ' Usable area inside the borders. On a portrait page with left and right borders of 4 the
        ' width is 793.76 - 8 * 7.9376 = 730.26. The height uses the page height but the same
        ' width-based scale.
        Dim GrafikWidth As Single = _PageHoroskopMyWidth - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
        Dim GrafikHeight As Single = _PageHoroskop.Height - ((mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc())

        mDebug.Logfile("DiaPrint/DrawGraphic", "Maingraphic", 2)
        ''' Hauptgrafik 

        Dim w As Single = GrafikWidth
        Dim h As Single = GrafikHeight

        ' In two-chart mode every call starts a new wheel, because the previous one belongs to the
        ' other chart.
        If _Serienduck Then _HG = Nothing

        If _HG Is Nothing Then

            ' The wheel is created square with the usable width as both sides, so its height does
            ' not depend on the page height.
            _HG = New UCHoroskopGrafik(_Horoskop, UCHoroskopGrafik.eHorMode.Print, _
                    mGrafikConf.eDevices.Printer, _Presentation, w, w, Colors.White, False)

            ' In two-chart mode this reloads the stored two-chart borders into the global config
            ' before the wheel margin below is computed.
            SeriendruckSetBorders()

            If _Presentation = mGrafikConf.ePresentations.Horizont Then _HG.TKGrafikRedraw(UCHoroskopGrafik.eHorMode.PrintHorizontSystem)

            ' Left edge is the left border plus the slot offset. Top comes from the configured
            ' main-graphic Y, also as a percentage of the slot width.
            _HG.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + _PageHoroskopOffsetX, mGrafikConf.ZoPrintMainY * sc(), 0, 0)

            _PageHoroskop.Children.Add(_HG)

        Else

            ' Reuse path. RedrawPrintGrafik has already cleared the old page's children, which
            ' detaches the wheel, so it can be redrawn with the new settings and added to the
            ' fresh page.
            _HG.TKGrafikRedraw()
            _HG.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + _PageHoroskopOffsetX, mGrafikConf.ZoPrintMainY * sc(), 0, 0)

            _PageHoroskop.Children.Add(_HG)

        End If


        DrawTitle()

        Dim _AspWidthHeight As Single

        ' The aspectarium is a 300-unit square, or 300 / 1.4, about 214.3, in two-chart mode. The
        ' side tables take their height from this value too.
        _AspWidthHeight = 300
        If _Serienduck Then _AspWidthHeight = _AspWidthHeight / 1.4


        ' Stores the aspectarium top as a percentage so its bottom sits half a percent above the
        ' bottom border. Portrait with bottom border 4: 1122.56 / 7.9376 - 4 - 300 / 7.9376 - 0.5
        ' = 99.12, about 786.8 units. DrawPlanetenDaten and DrawElementverteilung read this global
        ' value, so it must be set before they run.
        mGrafikConf.ZoPrintAspY = (_PageHoroskop.Height / sc()) - mGrafikConf.ZoPrintBorderBottom - (_AspWidthHeight / sc()) - 0.5

        If mGrafikConf.PrnAspektarium Then
            Dim uc As New UCAspektarium(_Horoskop, _AspWidthHeight, _AspWidthHeight, True)
            ' Centred horizontally in the usable width: the left border plus half the space left
            ' over beside the aspectarium, plus the slot offset.
            uc.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + (GrafikWidth - _AspWidthHeight) / 2 + _PageHoroskopOffsetX, mGrafikConf.ZoPrintAspY * sc(), 0, 0)
            _PageHoroskop.Children.Add(uc)
        End If

        ' A synastry shows one planet table per partner, to the left and right of the aspectarium.
        ' Each is (GrafikWidth - 300) / 2 - 10 wide, e.g. (730.26 - 300) / 2 - 10 = 205.13.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            If mGrafikConf.PrnPlanetendaten Then

                DrawPlanetenDaten(mGrafikConf.ZoPrintBorderLeft * sc(), ((GrafikWidth - _AspWidthHeight) / 2) - 10, _AspWidthHeight, _
                                  _Horoskop.RefHoroskopList(0).RefHoroskop)

                DrawPlanetenDaten(((GrafikWidth + _AspWidthHeight) / 2) + 10 + mGrafikConf.ZoPrintBorderLeft * sc(), ((GrafikWidth - _AspWidthHeight) / 2) - 10, _AspWidthHeight, _
                                 _Horoskop.RefHoroskopList(1).RefHoroskop)
            End If


        Else

            ' Single charts get the planet table on the left and, on the right, the business card
            ' at the bottom with the element distribution stacked above it.
            If mGrafikConf.PrnPlanetendaten Then
                DrawPlanetenDaten(mGrafikConf.ZoPrintBorderLeft * sc(), ((GrafikWidth - _AspWidthHeight) / 2) - 10, _AspWidthHeight, _Horoskop)
            End If

            ' Business card height is 70, or 50 in two-chart mode.
            Dim _VisitHeight As Single = 70
            If _Serienduck Then _VisitHeight = _VisitHeight / 1.4

            If mGrafikConf.PrnVisitenkarte Then

                ' The card's top is chosen so its bottom lines up with the aspectarium's bottom:
                ' aspectarium top plus 300 minus 70.
                DrawVisitenkarte(((GrafikWidth - _AspWidthHeight) / 2) - 10, _VisitHeight, _
                                 ((GrafikWidth + _AspWidthHeight) / 2) + 10 + mGrafikConf.ZoPrintBorderLeft * sc(), _
                                 mGrafikConf.ZoPrintAspY * sc() + _AspWidthHeight - _VisitHeight)

            End If

            If mGrafikConf.PrnElementverteilung Then

                ' The element table fills the rest of the right column above the card, leaving a
                ' 5-unit gap, e.g. 300 - 70 - 5 = 225, starting at the aspectarium top.
                DrawElementverteilung(((GrafikWidth - _AspWidthHeight) / 2) - 10, _AspWidthHeight - _VisitHeight - 5, _
                                      ((GrafikWidth + _AspWidthHeight) / 2) + 10 + mGrafikConf.ZoPrintBorderLeft * sc())
            End If


        End If

        DrawCopyright(GrafikWidth, GrafikHeight)

        ' Closing the page wraps it in a PageContent through IAddChild, appends it to the document
        ' and reassigns the document, so the viewer shows the new pages.
        If pPageCompleted Then

            Dim currentContent As PageContent = New PageContent()
            Dim currentPageSize As New System.Drawing.Printing.PaperSize
            DirectCast(currentContent, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)

            _Document.Pages.Add(currentContent)

            DocumentViewerPrint.Document = _Document

        End If

        mDebug.Logfile("DiaPrint/DrawGraphic", "------- Exit", 2)

    End Sub

    ''' <summary>
    ''' Rebuilds the whole preview after a setting changed. Before Loaded has finished it does
    ''' nothing, so events raised while the window is being filled are ignored.
    ''' </summary>
    Private Sub RedrawPrintGrafik()

        mDebug.Logfile("DiaPrint/RedrawPrintGrafik", "------ Start", 2)

        If _isLoaded Then

            ' Clearing the old page detaches controls that are reused on the new page, such as the
            ' wheel in _HG. WPF would refuse to add an element that still has a parent.
            _PageHoroskop.Children.Clear()
            _PageHoroskop = Nothing
            _Document = Nothing

            _Document = New FixedDocument

            If _Serienduck Then
                ' Two-chart mode rebuilds by re-running the full Loaded routine, which reloads
                ' both charts and draws both slots.
                DiaPrint_Loaded(Me, Nothing)
                Exit Sub
            End If

            If _IsMainGrafic Then

                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.TransiteZeitraum _
                      Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.DirektionZeitraum _
                      Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.ProgressionZeitraum _
                      Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhrZeitraum _
                   Then

                    NewPage(ePageFormat.A4Portrait)
                    DrawTimePeriod()

                ElseIf Not _GeoGraphic Is Nothing Then

                    NewPage(ePageFormat.A4Landscape)
                    DrawGeoGraphic()

                Else

                    NewPage(ePageFormat.A4Portrait)
                    DrawGraphic(False, True)


                End If

            Else  ' Print Other

                Select Case _OtherType
                    Case eOtherPrintType.Halbsummen
                        OtherGrafikDrawHalbsummen()
                    Case eOtherPrintType.Rhythmus7er
                        OtherGrafikDraw7er()
                    Case eOtherPrintType.AspektariumExtended
                        OtherGrafikAspektariumExt()
                    Case Else
                        OtherGrafikDrawEnergiebeziehung()
                End Select

            End If

            mDebug.Logfile("DiaPrint/RedrawPrintGrafik", "------ Exit", 2)

        End If

    End Sub


    ''' <summary>
    ''' Writes the title block into the current slot. The left side holds the person's name, date,
    ''' time and place. The right side, right-aligned, holds the chart type, the secondary date or
    ''' relocation place, the house system and the sidereal zodiac. Returns the top border plus a
    ''' fixed 50 units as the Y where content may start, e.g. 31.75 + 50 = 81.75 on portrait.
    ''' </summary>
    Private Function DrawTitle() As Single
        mDebug.Logfile("DiaPrint/DrawTitle", "----- Start", 2)


        Dim TextBlock1 As New TextBlock
        Dim TextBlock2 As New TextBlock
        Dim TextBlock3 As New TextBlock
        Dim TextBlock5 As New TextBlock
        Dim TextBlock6 As New TextBlock
        Dim TextBlock7 As New TextBlock
        Dim TextBlock8 As New TextBlock
        Dim txt As String
        Dim nextY As Single
        Dim _Horoskop1 As clHoroskop

        ''''' Datum/Ort/UT

        Dim _Ort As String = ""
        Dim _Orte As New mLocation.OrtItem
        Dim _Laenge As String
        Dim _TimeZone As New mTimezone.TimeZoneItem
        Dim _Land As New mCountry.LandItem

        ' For derived chart types the person's data come from the first reference chart, while the
        ' type name on the right still comes from the printed chart.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.DirektionZeitraum Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.ProgressionZeitraum _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.TransiteZeitraum _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit _
               Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Then
            _Horoskop1 = _Horoskop.RefHoroskopList(0).RefHoroskop
        Else
            _Horoskop1 = _Horoskop
        End If

        ' _Ort is empty here, so the line is first name, a space and the last name without '#'
        ' characters, trimmed in case either part is empty.
        TextBlock1.Text = _Ort & _Horoskop1.FirstName & " " & _Horoskop1.LastName.Replace("#", "")
        TextBlock1.Text = TextBlock1.Text.Trim
        TextBlock1.FontWeight = FontWeights.Bold

        ' Place, time-zone and country lookups run inside this block. An exception is logged at
        ' level 1, and the title keeps whatever lines were filled before it.
        Try

            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then

                TextBlock2.Text = _Horoskop.RefHoroskopList(0).RefHoroskop.HoroskopTypeStr & ": " & _Horoskop.RefHoroskopList(0).RefHoroskop.FirstName & " " & _
                                _Horoskop.RefHoroskopList(0).RefHoroskop.LastName

                TextBlock3.Text = _Horoskop.RefHoroskopList(1).RefHoroskop.HoroskopTypeStr & ": " & _Horoskop.RefHoroskopList(1).RefHoroskop.FirstName & " " & _
                                _Horoskop.RefHoroskopList(1).RefHoroskop.LastName

            ElseIf Not _Horoskop1.HoroskopType = clHoroskop.eHoroskopType.Komposit And _Horoskop1.OrtItem.OrtID <> 0 Then


                mOrte.OrtGetID(_Horoskop1.OrtItem.OrtID, _Orte)
                ' Combin charts use their own location item instead of the one looked up by ID.
                If _Horoskop1.HoroskopType = clHoroskop.eHoroskopType.Combin Then _Orte = _Horoskop1.OrtItem
                mTimezone.TimezoneGetOffset(_Orte.TimezoneOffset, _TimeZone)
                mCountry.CountryGetCode(_Orte.CountryCode, _Land)

                TextBlock2.Text = _Horoskop1.DateTime.StrDate(True, mGrafikConf.DateWeekday)

                If _Horoskop1.DateTime.vorChr Then TextBlock2.Text = TextBlock2.Text & " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                ' Time is written as H:MM:SS with the time-zone short name, e.g. 9:05:07 followed
                ' by the zone.
                TextBlock2.Text = TextBlock2.Text & " " & Format(_Horoskop1.DateTime.Hour, "#0") & ":" & Format(_Horoskop1.DateTime.Minute, "00") & ":" & Format(_Horoskop1.DateTime.Second, "00") & " " & _TimeZone.ShortName

                If _Horoskop1.DateTime.Sommerzeit > 0 Then TextBlock2.Text = TextBlock2.Text & " " & mTexts.Txt(mTexts.eTxt.DiaDaylightSavingShort)


                ' A negative longitude is labelled east and a positive latitude north, so the
                ' stored longitude counts west as positive.
                _Laenge = mOrte.GradMinuteString(Math.Abs(_Orte.Laenge))
                If _Orte.Laenge < 0 Then _Laenge = _Laenge & " " & mTexts.Txt(mTexts.eTxt.DiaOst) _
                                 Else _Laenge = _Laenge & " " & mTexts.Txt(mTexts.eTxt.DiaWest)

                _Laenge = _Laenge & "; " & mOrte.GradMinuteString(Math.Abs(_Orte.Breite))
                If _Orte.Breite > 0 Then _Laenge = _Laenge & " " & mTexts.Txt(mTexts.eTxt.DiaNorth) _
                                 Else _Laenge = _Laenge & " " & mTexts.Txt(mTexts.eTxt.DiaSouth)


                If _Horoskop1.HoroskopType <> clHoroskop.eHoroskopType.Combin Then

                    If _Land.Name.Length > 0 Then TextBlock3.Text = _Land.Name & "; "
                    TextBlock3.Text = TextBlock3.Text & _Orte.Name
                    TextBlock5.Text = _Laenge

                Else
                    TextBlock3.Text = _Laenge
                End If


            End If

        Catch ex As Exception
            mDebug.Logfile("DiaPrint/DrawTitle", "ExceptionA " & ex.Message, 1)
        End Try

        ' The left lines sit 0, 20, 35 and 50 units below the top border, times the font factor,
        ' with the slot offset added to x.
        TextBlock1.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + _PageHoroskopOffsetX, mGrafikConf.ZoPrintBorderTop * sc(), mGrafikConf.ZoPrintBorderRight * sc(), 0)
        TextBlock1.VerticalAlignment = Windows.VerticalAlignment.Top
        TextBlock1.FontSize = Int(15 * _FontSizeFactor)

        TextBlock2.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + _PageHoroskopOffsetX, mGrafikConf.ZoPrintBorderTop * sc() + 20 * _FontSizeFactor, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        TextBlock2.VerticalAlignment = Windows.VerticalAlignment.Top
        TextBlock2.FontSize = Int(11 * _FontSizeFactor)

        TextBlock3.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + _PageHoroskopOffsetX, mGrafikConf.ZoPrintBorderTop * sc() + 35 * _FontSizeFactor, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        TextBlock3.VerticalAlignment = Windows.VerticalAlignment.Top
        TextBlock3.FontSize = Int(11 * _FontSizeFactor)

        TextBlock5.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + _PageHoroskopOffsetX, mGrafikConf.ZoPrintBorderTop * sc() + 50 * _FontSizeFactor, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        TextBlock5.VerticalAlignment = Windows.VerticalAlignment.Top
        TextBlock5.FontSize = Int(11 * _FontSizeFactor)

        ' The returned content start is fixed at border plus 50 and is not scaled by the font
        ' factor.
        DrawTitle = mGrafikConf.ZoPrintBorderTop * sc() + 20 + 15 + 15
        nextY = mGrafikConf.ZoPrintBorderTop * sc()

        ''''  Horoskoptyp Name

        txt = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType)
        ' Harmonic charts add the factor to the type name, e.g. " H5".
        If _Horoskop1.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then txt = txt & " H" & _Horoskop1.HarmonicsFactor

        TextBlock6.Text = txt
        TextBlock6.FontSize = Int(15 * _FontSizeFactor)
        TextBlock6.FontWeight = FontWeights.Bold

        ' Measuring with unlimited space yields the natural text size. The left margin is then the
        ' right border minus that width, which right-aligns the text within the slot, and nextY
        ' stacks each following line by its measured height.
        TextBlock6.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))

        Dim _TextSize As New Windows.Size
        _TextSize = TextBlock6.DesiredSize

        TextBlock6.HorizontalAlignment = Windows.HorizontalAlignment.Left
        TextBlock6.VerticalAlignment = Windows.VerticalAlignment.Top
        TextBlock6.Margin = New Thickness(_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderRight * sc()) - _TextSize.Width + _PageHoroskopOffsetX, nextY, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        nextY = nextY + _TextSize.Height

        ' For direction, progression and transit, the chart's own moment appears under the type
        ' name, while the left block shows the reference person's birth data.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then

            mOrte.OrtGetID(_Horoskop.OrtItem.OrtID, _Orte)
            mTimezone.TimezoneGetOffset(_Orte.TimezoneOffset, _TimeZone)
            mCountry.CountryGetCode(_Orte.CountryCode, _Land)
            TextBlock7.Text = _Horoskop.DateTime.StrDate(True, mGrafikConf.DateWeekday)

            If _Horoskop.DateTime.vorChr Then TextBlock7.Text = TextBlock7.Text & " " & mTexts.Txt(mTexts.eTxt.DiaBC)
            TextBlock7.Text = TextBlock7.Text & " " & Format(_Horoskop.DateTime.Hour, "#0") & ":" & _
                     Format(_Horoskop.DateTime.Minute, "00") & ":" & Format(_Horoskop.DateTime.Second, "00") & " " & _TimeZone.ShortName

            If _Horoskop.DateTime.Sommerzeit > 0 Then TextBlock7.Text = TextBlock7.Text & " " & mTexts.Txt(mTexts.eTxt.DiaDaylightSavingShort)

            TextBlock7.FontSize = Int(11 * _FontSizeFactor)

            TextBlock7.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            _TextSize = TextBlock7.DesiredSize

            TextBlock7.Margin = New Thickness(_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderRight * sc()) - _TextSize.Width + _PageHoroskopOffsetX, nextY, mGrafikConf.ZoPrintBorderRight * sc(), 0)

            nextY = nextY + _TextSize.Height
        End If

        '''' Relocationort
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Then

            mOrte.OrtGetID(_Horoskop.OrtItem.OrtID, _Orte)
            mTimezone.TimezoneGetOffset(_Orte.TimezoneOffset, _TimeZone)
            mCountry.CountryGetCode(_Orte.CountryCode, _Land)

            If _Land.Name.Length > 0 Then TextBlock7.Text = _Land.Name & "; "
            TextBlock7.Text = TextBlock7.Text & _Orte.Name

            TextBlock7.FontSize = Int(11 * _FontSizeFactor)

            TextBlock7.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            _TextSize = TextBlock7.DesiredSize

            TextBlock7.Margin = New Thickness(_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderRight * sc()) - _TextSize.Width + _PageHoroskopOffsetX, nextY, mGrafikConf.ZoPrintBorderRight * sc(), 0)

            nextY = nextY + _TextSize.Height

        End If


        ' A negative house system means the chart has no houses, so no house-system line is
        ' printed then, whatever the option says.
        If (_Horoskop1.HouseSystem >= 0) And mGrafikConf.PrnHaussystemInDruck Then

            TextBlock8.Text = mTexts.Txt(mTexts.eTxt.DiaHouses) & ": " & mHouse.houseSystemName(_Horoskop1.HouseSystem)

            TextBlock8.FontSize = Int(11 * _FontSizeFactor)

            TextBlock8.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            _TextSize = TextBlock8.DesiredSize

            TextBlock8.HorizontalAlignment = Windows.HorizontalAlignment.Left
            TextBlock8.VerticalAlignment = Windows.VerticalAlignment.Top
            TextBlock8.Margin = New Thickness(_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderRight * sc()) - _TextSize.Width + _PageHoroskopOffsetX, nextY, mGrafikConf.ZoPrintBorderRight * sc(), 0)

            nextY = nextY + _TextSize.Height
        End If


        Dim TextBlock9 As New TextBlock

        ' Any nonzero zodiac value counts as True and prints the sidereal label followed by the
        ' zodiac name indexed by that value.
        If _Horoskop.Zodiac Then

            TextBlock9.Text = mTexts.Txt(mTexts.eTxt.DiaSiderisch) & " " & _
                              mTexts.STxt(mTexts.eTxt.ArrZodiacType, _Horoskop.Zodiac)

            TextBlock9.FontSize = Int(11 * _FontSizeFactor)

            TextBlock9.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            _TextSize = TextBlock9.DesiredSize

            TextBlock9.VerticalAlignment = Windows.VerticalAlignment.Top
            TextBlock9.Margin = New Thickness(_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderRight * sc()) - _TextSize.Width + _PageHoroskopOffsetX, nextY, mGrafikConf.ZoPrintBorderRight * sc(), 0)

            nextY = nextY + _TextSize.Height
        End If


        ' All eight blocks are added even when empty; unused ones have no text and take no visible
        ' space.
        _PageHoroskop.Children.Add(TextBlock1)
        _PageHoroskop.Children.Add(TextBlock2)
        _PageHoroskop.Children.Add(TextBlock3)
        _PageHoroskop.Children.Add(TextBlock5)
        _PageHoroskop.Children.Add(TextBlock6)
        _PageHoroskop.Children.Add(TextBlock7)
        _PageHoroskop.Children.Add(TextBlock8)
        _PageHoroskop.Children.Add(TextBlock9)

        mDebug.Logfile("DiaPrint/DrawTitle", "------ Exit", 2)

        Return DrawTitle
    End Function

    Private Sub DrawCopyright(ByVal x As Single, ByVal y As Single)

        mDebug.Logfile("DiaPrint/DrawCopyright", "----- Start", 2)

        Dim ca As New Label

        ' The wording depends on the license type, and only the full version includes the serial
        ' number.
        If mLicense.LicenseType = mLicense.eLicense.LiteVersion Then
            ca.Content = "Aquarius 3 Lite! - Copyright 2010-2021 by Peter Sample - www.horoscope-software.example"
        Else
            ca.Content = "Aquarius 3 - Copyright 2010-2021 by p.sample - Ser. " & mLicense.Seriennummer & " - www.horoscope-software.example"

        End If

        ca.FontSize = Int(8 * _FontSizeFactor)
        ca.Padding = New Thickness(0)
        ' A width below 1 is raised to 1, so a degenerate usable width still gives a positive
        ' element width.
        ca.Width = Math.Max(x, 1)
        ca.Height = 10
        ca.HorizontalAlignment = Windows.HorizontalAlignment.Center
        ca.VerticalAlignment = Windows.VerticalAlignment.Top

        ca.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + _PageHoroskopOffsetX, y + mGrafikConf.ZoPrintBorderTop * sc(), 0, 0)

        _PageHoroskop.Children.Add(ca)

    End Sub

    Private Sub DrawPageNumber(x As Single, y As Single, page As Integer)

        mDebug.Logfile("DiaPrint/DrawPageNumber", "----- Start", 2)

        Dim ca As New Label

        ca.Content = mTexts.Txt(mTexts.eTxt.Page) & " " & page.ToString

        ca.FontSize = Int(8 * _FontSizeFactor)
        ca.Height = 10
        ca.HorizontalAlignment = Windows.HorizontalAlignment.Left
        ca.VerticalAlignment = Windows.VerticalAlignment.Top

        Dim _LabSize As New Windows.Size

        ' The label is measured before its padding is cleared, so the width used for right
        ' alignment includes the default label padding.
        ca.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        _LabSize = ca.DesiredSize

        ca.Padding = New Thickness(0)

        ca.Margin = New Thickness(_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderRight * sc()) _
                                   - _LabSize.Width + _PageHoroskopOffsetX, y + mGrafikConf.ZoPrintBorderTop * sc(), mGrafikConf.ZoPrintBorderRight * sc(), 0)

        _PageHoroskop.Children.Add(ca)

    End Sub


    ''' <summary>
    ''' Builds a bordered table of planet positions, divided into 21 rows of pHeight / 21, e.g. 300
    ''' / 21 = 14.29. Each active planet takes one row with name, degree, sign symbol and retrograde
    ''' or void-of-course mark. House cusps follow from row 14.5. The table is placed at pLeft plus
    ''' the slot offset, at the aspectarium top.
    ''' </summary>
    Private Sub DrawPlanetenDaten(pLeft As Single, pWidth As Single, pHeight As Single, pHoroskop As clHoroskop)

        mDebug.Logfile("DiaPrint/DrawPlanetenDaten", "----- Start", 2)

        Dim tb As Label
        Dim tg As Grid
        Dim _Grad As Single
        Dim i, j As Integer
        Dim wh As Single '' width = height
        Dim text As String
        Dim top As Single
        Const _W = 82  ' width 60 fixed
        Const w1 = 40
        Dim _red As String

        wh = pHeight / 21

        tg = New Grid
        tg.Width = Math.Max(pWidth, 1)
        tg.Height = pHeight
        top = wh / 2

        ''' Border um Tabelle

        Dim rc As New Shapes.Rectangle
        rc.StrokeThickness = 1
        rc.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        tg.Children.Add(rc)

        ' Walks the first 14 objects by their old numbering, converted to current object IDs
        ' through old2ExtID. Only active ones get a row, so inactive ones leave no gap.
        For i = 1 To 14

            j = i

            If pHoroskop.HoroskopPlanetActive(CInt(mObjects.old2ExtID(j))) Then

                text = mObjects.getName(CInt(mObjects.old2ExtID(j)))
                ' Sign symbols are drawn at 80 percent of the row height. The house block below
                ' reuses this value.
                _Grad = CSng(wh * 0.8)

                ''' Planetenname
                Dim left As Single = 0

                tb = New Label
                tb.Content = text
                tb.Height = wh
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.Padding = New Thickness(1, 0, 1, 0)
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.Margin = New Thickness(5 + left, top, 0, 0)

                tg.Children.Add(tb)

                ''' Grad, Minute
                tb = New Label

                tb.Content = mTierkreis.GradToGMS(pHoroskop.Planets(mObjects.old2ExtID(j)).Length, False, True, True)
                tb.Height = wh
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.Padding = New Thickness(1, 0, 1, 0)
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                ' Column x positions, scaled by the font factor: name at 5, degree at 5 + 82 + 10
                ' = 97, sign at 97 + 40 = 137, and the status text a further 1.5 symbol widths to
                ' the right.
                tb.Margin = New Thickness((5 + left + _W + 10) * _FontSizeFactor, top, 0, 0)

                tg.Children.Add(tb)


                ''' Zeichen

                tb = New Label
                tb.Content = mTierkreis.GradToTKZeichen(pHoroskop.Planets(mObjects.old2ExtID(j)).Length)
                tb.Height = wh
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.Padding = New Thickness(1, 0, 1, 0)
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.Margin = New Thickness((5 + left + _W + w1 + 10) * _FontSizeFactor, top, 0, 0)

                Dim w2 As Single = 40
                Dim tzn As Integer = mTierkreis.GradToTKZeichenNumber(pHoroskop.Planets(mObjects.old2ExtID(j)).Length)
                ' Sign numbers run 1 to 12 and are offset onto the symbol ID of Aries. Sign 3
                ' therefore gives the Aries symbol ID plus 2.
                Dim ucTK As New UCSymbol(tzn + UCSymbol.symbolID_TKWidder - 1, _Grad, _Grad, _
                                         mGrafikConf.AspektariumStrokeThickness, "", text, 1, _
                                         Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))

                ucTK.Margin = New Thickness((5 + left + _W + w1 + 10) * _FontSizeFactor, top + _Grad / 10, 0, 0)
                ucTK.VerticalAlignment = Windows.VerticalAlignment.Top
                ucTK.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tg.Children.Add(ucTK)

                w2 = _Grad * 1.5


                ''' Rückläufig
                tb = New Label

                tb.Content = ""


                ' The Moon row, matched by its old number, shows the void-of-course text when
                ' isMoonVOC says so. Every other planet shows the retrograde text when its speed
                ' is negative.
                If i = CInt((mObjects.ExtID2old(mObjects.objID_Mond))) Then
                    ''' v/c 
                    If mPlaneten.isMoonVOC(pHoroskop) Then
                        tb.Content = mTexts.Txt(mTexts.eTxt.VOC)
                    End If
                Else

                    If pHoroskop.Planets(mObjects.old2ExtID(j)).Speed < 0 Then
                        tb.Content = mTexts.Txt(mTexts.eTxt.TxRetrograd)
                    End If

                End If

                tb.Height = wh
                tb.Padding = New Thickness(1, 0, 1, 0)
                tb.FontSize = Int(9 * _FontSizeFactor)
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                ' The status text uses a smaller font and is pushed down 2 units to sit near the
                ' baseline of the larger row text.
                tb.Margin = New Thickness((5 + left + _W + w1 + w2 + 10) * _FontSizeFactor, top + 2, 0, 0)

                tg.Children.Add(tb)

                top = top + wh

            End If


        Next i

        ' The house block always starts at 14.5 rows, however many planet rows were printed. Its
        ' six rows are AC, MC, then houses 2, 3, 5 and 6; harmonic charts show only AC and MC.
        Dim _anz As Integer = 6
        top = CSng(wh * 14.5)

        If pHoroskop.HouseSystem >= 0 Then

            If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then _anz = 2

            For i = 1 To _anz

                ' AC and MC take their degree from the object positions but their sign symbol from
                ' cusps 1 and 10 below. The other rows use cusp j for both.
                If i = 1 Then
                    j = 1
                    text = mTexts.Txt(mTexts.eTxt.AC)
                    _red = mTierkreis.GradToGMS(pHoroskop.Planets(mObjects.objID_AC).Length, False, True, True)
                ElseIf i = 2 Then
                    j = 10
                    text = mTexts.Txt(mTexts.eTxt.MC)
                    _red = mTierkreis.GradToGMS(pHoroskop.Planets(mObjects.objID_MC).Length, False, True, True)
                ElseIf i = 3 Or i = 4 Then
                    j = i - 1
                    text = mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & CStr(j)
                    _red = mTierkreis.GradToGMS(pHoroskop.Houses(j), False, True, True)
                Else
                    j = i
                    text = mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & CStr(j)
                    _red = mTierkreis.GradToGMS(pHoroskop.Houses(j), False, True, True)
                End If


                ''' Planetenname

                tb = New Label
                tb.Height = wh
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.Padding = New Thickness(1, 0, 1, 0)
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.Margin = New Thickness(5, top, 0, 0)

                tb.Content = text

                tg.Children.Add(tb)

                ''' Grad, Minute
                tb = New Label

                tb.Content = _red
                tb.Height = wh
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.Padding = New Thickness(1, 0, 1, 0)
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.Margin = New Thickness((5 + _W + 10) * _FontSizeFactor, top, 0, 0)

                tg.Children.Add(tb)

                ''' Zeichen

                Dim tzn As Integer = mTierkreis.GradToTKZeichenNumber(pHoroskop.Houses(j))
                Dim ucTK As New UCSymbol(tzn + UCSymbol.symbolID_TKWidder - 1, _Grad, _Grad, _
                                         mGrafikConf.AspektariumStrokeThickness, "", "", 1, _
                                         Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))

                ucTK.Margin = New Thickness((5 + _W + w1 + 10) * _FontSizeFactor, top, 0, 0)
                ucTK.VerticalAlignment = Windows.VerticalAlignment.Top
                ucTK.HorizontalAlignment = Windows.HorizontalAlignment.Left
                tg.Children.Add(ucTK)


                top = top + wh

            Next i

        End If

        ' Depends on ZoPrintAspY having been set by DrawGraphic for the current page.
        tg.Margin = New Thickness(pLeft + _PageHoroskopOffsetX, mGrafikConf.ZoPrintAspY * sc(), 0, 0)

        _PageHoroskop.Children.Add(tg)

        mDebug.Logfile("DiaPrint/DrawPlanetenDaten", "------ Exit", 2)

    End Sub


    ''' <summary>
    ''' Draws the bordered bar table of element, cross, polarity and quadrant weights to the right
    ''' of the aspectarium. Rows are pHeight / 16.8 high, e.g. 225 / 16.8 = 13.39. There is one bar
    ''' column for signs, or three columns for signs, houses and their sum when house distribution
    ''' is enabled and the chart has houses.
    ''' </summary>
    Private Sub DrawElementverteilung(pWidth As Single, pHeight As Single, X As Single)

        mDebug.Logfile("DiaPrint/DrawElementverteilung", "----- Start", 2)

        Dim tg As New Grid
        Dim w As Single
        Const dist = 10


        Dim h As Single = pHeight / 16.8

        Dim _GP, _Left As Single
        Dim maxGrup As Integer = 1

        If mGrafikConf.VerteilungPlanetImHaus And _Horoskop.HouseSystem >= 0 Then maxGrup = 3

        ' Brush arrays are indexed from 1 and slot 0 is unused. Crosses reuse the fire, earth and
        ' air fills, and polarity the fire and water fills.
        Dim PP(4), PK(3), PPol(2) As SolidColorBrush

        PP(1) = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        PP(2) = New SolidColorBrush(mGrafikConf.ColorZOFillErde)
        PP(3) = New SolidColorBrush(mGrafikConf.ColorZOFillLuft)
        PP(4) = New SolidColorBrush(mGrafikConf.ColorZOFillWasser)

        PK(1) = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        PK(2) = New SolidColorBrush(mGrafikConf.ColorZOFillErde)
        PK(3) = New SolidColorBrush(mGrafikConf.ColorZOFillLuft)

        PPol(1) = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        PPol(2) = New SolidColorBrush(mGrafikConf.ColorZOFillWasser)

        ' Space for one full-length (100 percent) bar in each column group after 70 units for the
        ' row labels, e.g. (205.13 - 70) / 3 = 45.04.
        _GP = (pWidth - 70) / 3

        tg.Width = Math.Max(pWidth, 1)
        tg.Height = pHeight

        ''' Border um Tabelle

        Dim rc As New Shapes.Rectangle
        rc.StrokeThickness = 1
        rc.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        tg.Children.Add(rc)

        ''''''''  Titel

        Dim title As New Label
        title.Padding = New Thickness(0)
        title.Height = h
        title.FontSize = Int(11 * _FontSizeFactor)
        title.VerticalAlignment = Windows.VerticalAlignment.Top
        title.HorizontalAlignment = Windows.HorizontalAlignment.Left
        ' The column titles are fixed strings, while the row labels come from mTexts.
        title.Content = "Zeichen"
        title.Margin = New Thickness(55 * _FontSizeFactor, 5, 0, 0)
        tg.Children.Add(title)

        ''''''''  Titel
        If maxGrup > 1 Then
            Dim title2 As New Label
            title2.Padding = New Thickness(0)
            title2.Height = h
            title2.FontSize = Int(11 * _FontSizeFactor)
            title2.VerticalAlignment = Windows.VerticalAlignment.Top
            title2.HorizontalAlignment = Windows.HorizontalAlignment.Left
            title2.Content = "Haus"
            title2.Margin = New Thickness(65 * _FontSizeFactor + _GP, 5, 0, 0)
            tg.Children.Add(title2)

            Dim title3 As New Label
            title3.Padding = New Thickness(0)
            title3.Height = h
            title3.FontSize = Int(11 * _FontSizeFactor)
            title3.VerticalAlignment = Windows.VerticalAlignment.Top
            title3.HorizontalAlignment = Windows.HorizontalAlignment.Left
            title3.Content = "Summe"
            title3.Margin = New Thickness(60 * _FontSizeFactor + _GP * 2, 5, 0, 0)
            tg.Children.Add(title3)
        End If

        ''''     Elemente
        For mp = 1 To maxGrup

            For i = 1 To 4
                Dim tb As New Label
                tb.Padding = New Thickness(0)
                tb.Height = h
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left

                tb.Content = mTexts.STxt(mTexts.eTxt.Elemente, i)
                tb.Margin = New Thickness(5, i * h + dist, 0, 0)

                tg.Children.Add(tb)

                ''''''''  Balken
                If mp = 1 Then
                    ' Index 0 of each weight array holds the total, so w is a percentage: a weight
                    ' of 4 out of 10 gives 40, a bar of 45.04 * 0.4 * 0.9 = 16.2 units.
                    w = _Horoskop.GewZeichenElemente(i) / _Horoskop.GewZeichenElemente(0) * 100
                    _Left = 70 * _FontSizeFactor
                ElseIf mp = 2 Then
                    w = _Horoskop.GewHausElemente(i) / _Horoskop.GewHausElemente(0) * 100
                    _Left = 70 * _FontSizeFactor + _GP
                Else
                    ' The sum column divides the combined sign and house weights by the combined
                    ' totals, not the average of the two percentages.
                    w = (_Horoskop.GewZeichenElemente(i) + _Horoskop.GewHausElemente(i)) / (_Horoskop.GewZeichenElemente(0) + _Horoskop.GewHausElemente(0)) * 100
                    _Left = 70 * _FontSizeFactor + _GP * 2
                End If


                tg.Children.Add(EleRectangle(_GP, w, h, PP(i), _Left, i * h + dist))
            Next i
        Next mp

        ''''''' kreuze

        For mp = 1 To maxGrup

            For i = 1 To 3
                Dim tb As New Label
                tb.Padding = New Thickness(0)
                tb.Height = h
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left

                tb.Content = mTexts.STxt(mTexts.eTxt.Kreuze, i)
                ' Section offsets in rows: elements 1 to 4, crosses 5.5 to 7.5, polarity 9 and 10,
                ' quadrants 11.5 to 14.5, each plus the fixed 10-unit gap. Everything fits within
                ' the 16.8 rows.
                tb.Margin = New Thickness(5, h * 4.5 + i * h + dist, 0, 0)

                tg.Children.Add(tb)

                ''''''''  Balken
                If mp = 1 Then
                    w = _Horoskop.GewZeichenKreuze(i) / _Horoskop.GewZeichenKreuze(0) * 100
                    _Left = 70 * _FontSizeFactor
                ElseIf mp = 2 Then
                    w = _Horoskop.GewHausKreuze(i) / _Horoskop.GewHausKreuze(0) * 100
                    _Left = 70 * _FontSizeFactor + _GP
                Else
                    w = (_Horoskop.GewZeichenKreuze(i) + _Horoskop.GewHausKreuze(i)) / (_Horoskop.GewZeichenKreuze(0) + _Horoskop.GewHausKreuze(0)) * 100
                    _Left = 70 * _FontSizeFactor + _GP * 2
                End If

                tg.Children.Add(EleRectangle(_GP, w, h, PK(i), _Left, h * 4.5 + i * h + dist))
            Next i
        Next mp

        '''''' Polarität

        For mp = 1 To maxGrup

            For i = 1 To 2
                Dim tb As New Label
                tb.Padding = New Thickness(0)
                tb.Height = h
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left
                If i = 1 Then tb.Content = mTexts.Txt(mTexts.eTxt.Yang) Else tb.Content = mTexts.Txt(mTexts.eTxt.Yin)

                tb.Margin = New Thickness(5, h * 8 + i * h + dist, 0, 0)

                tg.Children.Add(tb)

                ''''''''  Balken
                If mp = 1 Then
                    w = _Horoskop.GewZeichenPolaritaeten(i) / _Horoskop.GewZeichenPolaritaeten(0) * 100
                    _Left = 70 * _FontSizeFactor
                ElseIf mp = 2 Then
                    w = _Horoskop.GewHausPolaritaeten(i) / _Horoskop.GewHausPolaritaeten(0) * 100
                    _Left = 70 * _FontSizeFactor + _GP
                Else
                    w = (_Horoskop.GewZeichenPolaritaeten(i) + _Horoskop.GewHausPolaritaeten(i)) / (_Horoskop.GewZeichenPolaritaeten(0) + _Horoskop.GewHausPolaritaeten(0)) * 100
                    _Left = 70 * _FontSizeFactor + _GP * 2
                End If


                tg.Children.Add(EleRectangle(_GP, w, h, PPol(i), _Left, h * 8 + i * h + dist))
            Next i
        Next mp

        ''''''' Quadranten

        Dim hs As Integer

        ' Quadrants need houses. For direction, progression and transit, the house system of the
        ' reference chart decides whether they are shown.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion _
          Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression _
          Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit _
          Then
            hs = _Horoskop.RefHoroskopList(0).RefHoroskop.HouseSystem

        Else : hs = _Horoskop.HouseSystem

        End If

        If hs >= 0 Then
            For i = 1 To 4
                Dim tb As New Label
                tb.Padding = New Thickness(0)
                tb.Height = h
                tb.FontSize = Int(11 * _FontSizeFactor)
                tb.VerticalAlignment = Windows.VerticalAlignment.Top
                tb.HorizontalAlignment = Windows.HorizontalAlignment.Left

                tb.Content = mTexts.Txt(mTexts.eTxt.Quadrant) & " " & CStr(i)
                tb.Margin = New Thickness(5, h * 10.5 + i * h + dist, 0, 0)

                tg.Children.Add(tb)

                ''''''''  Balken

                w = _Horoskop.GewZeichenQuadranten(i) / _Horoskop.GewZeichenQuadranten(0) * 100
                _Left = 70 * _FontSizeFactor

                tg.Children.Add(EleRectangle(_GP, w, h, PP(3), _Left, h * 10.5 + i * h + dist))
            Next i
        End If


        tg.Margin = New Thickness(X + _PageHoroskopOffsetX, mGrafikConf.ZoPrintAspY * sc(), 0, 0)

        _PageHoroskop.Children.Add(tg)

        mDebug.Logfile("DiaPrint/DrawElementverteilung", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' Prints a five-line business card from the stored parameter set: two name lines, then three
    ''' address lines. Rows are pHeight / 4.8, e.g. 70 / 4.8 = 14.58. The address lines are spaced
    ''' only 0.75 rows apart to suit their smaller font.
    ''' </summary>
    Private Sub DrawVisitenkarte(pWidth As Single, pHeight As Single, X As Single, Y As Single)

        mDebug.Logfile("DiaPrint/DrawVisitenkarte", "----- Start", 2)

        Dim tg As New Grid
        Dim h As Single = pHeight / 4.8

        tg.Width = Math.Max(pWidth, 1)
        tg.Height = pHeight

        ''' Border um Tabelle

        Dim rc As New Shapes.Rectangle
        rc.StrokeThickness = 1
        rc.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        tg.Children.Add(rc)

        Dim tit As New Label

        tit.Padding = New Thickness(0)
        tit.Height = h
        tit.FontSize = Int(12 * _FontSizeFactor)
        tit.VerticalAlignment = Windows.VerticalAlignment.Top
        tit.HorizontalAlignment = Windows.HorizontalAlignment.Left
        tit.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIDSet_Name, "")
        tit.FontWeight = FontWeights.Bold
        tit.Margin = New Thickness(5, 3, 0, 0)
        tg.Children.Add(tit)

        tit = New Label
        tit.Padding = New Thickness(0)
        tit.Height = h
        tit.FontSize = Int(12 * _FontSizeFactor)
        tit.VerticalAlignment = Windows.VerticalAlignment.Top
        tit.HorizontalAlignment = Windows.HorizontalAlignment.Left
        tit.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIDSet_Name, "")
        tit.Margin = New Thickness(5, h + 3, 0, 0)
        tg.Children.Add(tit)

        ' The unscaled name size 12 times 0.9, scaled once by the font factor. At 1.0 this gives
        ' 10; at 0.75, Int(8.1) = 8.
        Dim addressFontSize As Double = Int(12 * 0.9 * _FontSizeFactor)

        tit = New Label
        tit.Padding = New Thickness(0)
        tit.Height = h
        tit.FontSize = addressFontSize
        tit.VerticalAlignment = Windows.VerticalAlignment.Top
        tit.HorizontalAlignment = Windows.HorizontalAlignment.Left
        tit.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIdSet_Address, "")
        tit.Margin = New Thickness(5, h * 2 + 3, 0, 0)
        tg.Children.Add(tit)

        tit = New Label
        tit.Padding = New Thickness(0)
        tit.Height = h
        tit.FontSize = addressFontSize
        tit.VerticalAlignment = Windows.VerticalAlignment.Top
        tit.HorizontalAlignment = Windows.HorizontalAlignment.Left
        tit.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIdSet_Address, "")
        tit.Margin = New Thickness(5, h * 2.75 + 3, 0, 0)
        tg.Children.Add(tit)

        tit = New Label
        tit.Padding = New Thickness(0)
        tit.Height = h
        tit.FontSize = addressFontSize
        tit.VerticalAlignment = Windows.VerticalAlignment.Top
        tit.HorizontalAlignment = Windows.HorizontalAlignment.Left
        tit.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 3, mParameter.eParameterID.ParIdSet_Address, "")
        tit.Margin = New Thickness(5, h * 3.5 + 3, 0, 0)
        tg.Children.Add(tit)

        tg.Margin = New Thickness(X + _PageHoroskopOffsetX, Y, 0, 0)

        _PageHoroskop.Children.Add(tg)

        mDebug.Logfile("DiaPrint/DrawVisitenkarte", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' Bar for EleRectangle callers: pLen100 is the full 100 percent length and pValue the
    ''' percentage. Bars are cut to 90 percent so a full bar stays clear of the next column, e.g.
    ''' 45.04 at 100 gives 40.5. The width is kept at least 1.
    ''' </summary>
    Private Function EleRectangle(pLen100 As Single, pValue As Single, pHeight As Single, pFill As SolidColorBrush, pX As Single, pY As Single) As Shapes.Rectangle

        Dim ret As New Shapes.Rectangle
        ret.Width = Math.Max((pLen100 * pValue / 100) * 0.9, 1)
        ret.Height = pHeight
        ret.StrokeThickness = 1
        ret.Stroke = Brushes.Black
        ret.Fill = pFill
        ret.HorizontalAlignment = Windows.HorizontalAlignment.Left
        ret.VerticalAlignment = Windows.VerticalAlignment.Top
        ret.Margin = New Thickness(pX, pY, 0, 0)

        Return ret

    End Function


    ''' <summary>
    ''' Splits a time-period chart over as many portrait pages as needed. It tries the current set
    ''' of planet rows and, while the control reports it does not fit, drops the last enabled row.
    ''' Once a page fits it is closed. If rows were dropped, a new page starts with exactly those
    ''' rows. With rows 1 to 10 enabled and room for 8, page one shows 1 to 8 and page two shows 9
    ''' and 10.
    ''' </summary>
    Private Sub DrawTimePeriod()
        Dim NewPageNeeded As Boolean
        Dim tp() As Boolean
        Dim TimeperiodEnabled() As Boolean
        Dim UCtp As UCTimePeriod
        Dim CurrentContent As PageContent

        mDebug.Logfile("DiaPrint/DrawTimePeriod", "----- Start", 2)

        If _TimePeriodClass Is Nothing Then

            MessageBox.Show("Timeperiod graphic called without data class, technical error", "DiaPrint.DrawTimePeriod")
            mDebug.Logfile("DiaPrint/DrawTimePeriod", "Timeperiod graphic called without data class, technical error", 0)
            Exit Sub

        Else

            Dim GrafikWidth As Single = _PageHoroskopMyWidth - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
            Dim GrafikHeight As Single = _PageHoroskop.Height - ((mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc())

            Dim OverallTitleHeigh As Single = DrawTitle()

            Dim _maxPlanet As Integer = mObjects.maxObjectExtended
            ' Both arrays run from 0 to the highest extended object ID. Entry 0 is never filled
            ' and stays False.
            ReDim tp(_maxPlanet)
            ReDim TimeperiodEnabled(_maxPlanet)

            NewPageNeeded = False

            For i As Integer = 1 To _maxPlanet
                tp(i) = _TimePeriodClass.IsPlanetExpanded(i)
                TimeperiodEnabled(i) = tp(i)
            Next i

            Dim _NextTimeperiodEntry As Integer = _maxPlanet

            While Not NewPageNeeded
                ' Each attempt builds a fresh control sized to the usable height below the title,
                ' with the enabled flags of this attempt.
                UCtp = New UCTimePeriod(_Horoskop, GrafikHeight - OverallTitleHeigh, GrafikWidth, Colors.White, True, TimeperiodEnabled, _TimePeriodClass._Periode, _TimePeriodClass._PeriodeStart, 1)

                If UCtp.ExceedsPrintArea Then
                    UCtp = Nothing
                    ' Disables the highest enabled row and records the entry below it as the last
                    ' row of this page. Setting i to 0 ends the loop after that single change.
                    For i As Integer = _maxPlanet To 1 Step -1  ' disable last populated timeperiod entry
                        If TimeperiodEnabled(i) = True Then
                            TimeperiodEnabled(i) = False
                            _NextTimeperiodEntry = i - 1
                            i = 0
                        End If
                    Next i

                Else

                    UCtp.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), OverallTitleHeigh, 0, 0)
                    _PageHoroskop.Children.Add(UCtp)

                    CurrentContent = New PageContent()

                    DirectCast(CurrentContent, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)
                    _Document.Pages.Add(CurrentContent)

                    DrawCopyright(GrafikWidth, GrafikHeight)

                    If _NextTimeperiodEntry < _maxPlanet Then
                        NewPage(ePageFormat.A4Portrait)

                        'enable again all timeperiod entriys which are visible 

                        For i As Integer = 0 To _maxPlanet
                            If i <= _NextTimeperiodEntry Then TimeperiodEnabled(i) = False Else TimeperiodEnabled(i) = tp(i)
                        Next i

                        _NextTimeperiodEntry = _maxPlanet

                        OverallTitleHeigh = DrawTitle()

                    Else
                        NewPageNeeded = True
                    End If

                End If

            End While

            DocumentViewerPrint.Document = _Document

        End If

        mDebug.Logfile("DiaPrint/DrawTimePeriod", "------ Exit", 2)
    End Sub

    ''' <summary>
    ''' Prints the geographic map on the current landscape page. It builds a new printer-mode map
    ''' with the zoom, centre and AC/MC/DC/IC line switches copied from the on-screen map, placed
    ''' below the title.
    ''' </summary>
    Private Sub DrawGeoGraphic()

        mDebug.Logfile("DiaPrint/DrawGeoGraphic", "----- Start", 2)

        Dim GrafikWidth As Single = _PageHoroskopMyWidth - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
        Dim GrafikHeight As Single = _PageHoroskop.Height - ((mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc())

        Dim OverallTitleHeigh As Single = DrawTitle()

        Dim UCGeoGraph As UCGeo = New UCGeo(_Horoskop, GrafikWidth, GrafikHeight - OverallTitleHeigh, _GeoGraphic._Zoom, _GeoGraphic._MidX, _
                _GeoGraphic._MidY, True, mGrafikConf.eDevices.Printer)

        UCGeoGraph.CheckBoxAC.IsChecked = _GeoGraphic.CheckBoxAC.IsChecked
        UCGeoGraph.CheckBoxMC.IsChecked = _GeoGraphic.CheckBoxMC.IsChecked
        UCGeoGraph.CheckBoxDC.IsChecked = _GeoGraphic.CheckBoxDC.IsChecked
        UCGeoGraph.CheckBoxIC.IsChecked = _GeoGraphic.CheckBoxIC.IsChecked

        UCGeoGraph.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), OverallTitleHeigh, 0, 0)

        _PageHoroskop.Children.Add(UCGeoGraph)

        Dim currentContent As PageContent = New PageContent()

        DirectCast(currentContent, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)
        _Document.Pages.Add(currentContent)

        DrawCopyright(GrafikWidth, GrafikHeight)

        DocumentViewerPrint.Document = _Document


        mDebug.Logfile("DiaPrint/DrawGeoGraphic", "------ Exit", 2)

    End Sub


    ''' <summary>
    ''' Builds a single portrait page for the seven-year rhythm: title, underlined heading,
    ''' direction subheading and the period panels from RH7Update. The document is replaced, so the
    ''' period combos can call this directly.
    ''' </summary>
    Private Sub OtherGrafikDraw7er()

        mDebug.Logfile("DiaPrint/OtherGrafikDraw7er", "----- Start", 2)

        _Document = Nothing
        _Document = New FixedDocument

        NewPage(ePageFormat.A4Portrait)

        Dim GrafikWidth As Single = _PageHoroskopMyWidth - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
        Dim GrafikHeight As Single = _PageHoroskop.Height - ((mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc())

        DrawTitle()

        Dim Lab7yRh As New Label
        Lab7yRh.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Lab7yRh.VerticalAlignment = Windows.VerticalAlignment.Top
        ' The heading is the period length followed by the translated rhythm text without its
        ' first character, so the number takes the place of that character.
        Lab7yRh.Content = CStr(_OtherParameter.Rh7Periode) & mTexts.Txt(mTexts.eTxt.Dia7yearRh).Substring(1)
        Lab7yRh.FontSize = 16
        Lab7yRh.FontWeight = FontWeights.Bold
        Lab7yRh.FontFamily = New FontFamily("Verdana")

        Dim _TextSize As New Windows.Size

        Lab7yRh.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        _TextSize = Lab7yRh.DesiredSize

        Lab7yRh.Margin = New Thickness((_PageHoroskopMyWidth - _TextSize.Width) / 2, mGrafikConf.ZoPrintBorderTop * sc() + 40, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        _PageHoroskop.Children.Add(Lab7yRh)

        ' Underline drawn from the heading's left margin over its measured width, at its bottom
        ' edge.
        Dim line As New Shapes.Line
        line.X1 = Lab7yRh.Margin.Left
        line.Y1 = Lab7yRh.Margin.Top + _TextSize.Height
        line.X2 = line.X1 + _TextSize.Width
        line.Y2 = line.Y1
        line.StrokeThickness = 3
        line.Stroke = Brushes.Black
        _PageHoroskop.Children.Add(line)

        Dim Lab7yRhDirekt As New Label
        Lab7yRhDirekt.HorizontalAlignment = Windows.HorizontalAlignment.Center
        Lab7yRhDirekt.VerticalAlignment = Windows.VerticalAlignment.Top

        If _OtherParameter.Rh7Direkt Then
            Lab7yRhDirekt.Content = mTexts.Txt(mTexts.eTxt.TxDirect)
        Else
            Lab7yRhDirekt.Content = mTexts.Txt(mTexts.eTxt.TxRetrograd)
        End If

        ' Label content is an Object, so & concatenates its string form with the secondary suffix.
        If _OtherParameter.Rh7Sekundaer Then Lab7yRhDirekt.Content = Lab7yRhDirekt.Content & " - " & mTexts.Txt(mTexts.eTxt.TxIncludingSecondary)

        Lab7yRhDirekt.FontSize = 12
        Lab7yRhDirekt.FontFamily = New FontFamily("Verdana")

        Lab7yRhDirekt.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        _TextSize = Lab7yRhDirekt.DesiredSize

        Lab7yRhDirekt.Margin = New Thickness((_PageHoroskopMyWidth - _TextSize.Width) / 2, Lab7yRh.Margin.Top + 30, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        _PageHoroskop.Children.Add(Lab7yRhDirekt)

        RH7Update()

        DrawCopyright(GrafikWidth, GrafikHeight)

        Dim currentContent As PageContent = New PageContent()

        DirectCast(currentContent, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)

        _Document.Pages.Add(currentContent)

        DocumentViewerPrint.Document = _Document

        mDebug.Logfile("DiaPrint/OtherGrafikDraw7er", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' Adds one framed panel per age period, from the "from" index to the "to" index. Panels are
    ''' stacked in two columns meeting at the page centre, starting 125 units below the top border
    ''' (31.75 + 125 = 156.75 on portrait). Periods that no longer fit once the second column is
    ''' full are not printed.
    ''' </summary>
    Private Sub RH7Update()

        mDebug.Logfile("DiaPrint/RH7Update", "----- Start", 2)

        Dim tabelle As UC7Rhythm
        Dim _NextColumnY As Single
        Dim _VertikalLimit As Single
        Dim _HorLeft As Single
        Dim _NextColumn As Integer

        ' One rhythm table control is reused: for each period its controls are set and
        ' DrawPanelOnly fills a new stack panel, so only the produced panels reach the page.
        tabelle = New UC7Rhythm(_Horoskop)

        Dim _YStart As Single = mGrafikConf.ZoPrintBorderTop * sc() + 20 + 15 + 15 + 25 + 50
        _NextColumnY = _YStart
        _VertikalLimit = _PageHoroskop.Height - (mGrafikConf.ZoPrintBorderBottom * sc()) - 20
        _NextColumn = 1

        ' A "to" period below the "from" period is lifted to it. Setting the index raises
        ' SelectionChanged; _isLoaded is held off meanwhile, so that handler does not start a
        ' second redraw inside this one.
        If ComboBox7erPeriodeBis.SelectedIndex < ComboBox7erPeriodeVon.SelectedIndex Then
            Dim wasLoaded As Boolean = _isLoaded
            _isLoaded = False
            ComboBox7erPeriodeBis.SelectedIndex = ComboBox7erPeriodeVon.SelectedIndex
            _isLoaded = wasLoaded
        End If


        For alterAb As Integer = ComboBox7erPeriodeVon.SelectedIndex To ComboBox7erPeriodeBis.SelectedIndex


            Dim sp As StackPanel = New StackPanel
            Dim alterLabel As Label = New Label
            Dim strText As String
            Dim panelGrid As Grid
            Dim frame As Border
            Dim l As Label

            tabelle.ComboBoxAlter.SelectedIndex = alterAb
            tabelle._Periode = _OtherParameter.Rh7Periode
            tabelle.RBDirekt.IsChecked = _OtherParameter.Rh7Direkt
            tabelle.RBRueck.IsChecked = Not _OtherParameter.Rh7Direkt
            ' The secondary option comes from this window's check box, so toggling it redraws with
            ' the new state.
            tabelle.CheckBoxSekundaer.IsChecked = CheckBox7erSekundaer.IsChecked

            tabelle.DrawPanelOnly(sp, alterLabel)


            sp.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim _TextSize As Windows.Size
            _TextSize = sp.DesiredSize

            panelGrid = New Grid
            ' The outer grid is 10 units wider and 40 taller than the content, leaving room for
            ' the frame and the heading line at y = 20.
            panelGrid.Width = _TextSize.Width + 10
            panelGrid.Height = _TextSize.Height + 40

            frame = New Border
            frame.BorderThickness = New Thickness(2)
            frame.BorderBrush = Brushes.Black
            frame.CornerRadius = New CornerRadius(5)
            frame.Margin = New Thickness(0)
            panelGrid.Children.Add(frame)

            ' Heading for the period, e.g. index 3 with period 7 gives "21 .. 28", followed by the
            ' house that the table reports.
            strText = CStr(alterAb * _OtherParameter.Rh7Periode) & " .. " & CStr((alterAb * _OtherParameter.Rh7Periode) + _OtherParameter.Rh7Periode)

            l = New Label
            l.Content = mTexts.Txt(mTexts.eTxt.AgePeriod) & " " & strText & "  -  " & mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & CStr(tabelle.Haus)
            l.HorizontalAlignment = Windows.HorizontalAlignment.Center
            l.VerticalAlignment = Windows.VerticalAlignment.Top
            l.Height = 24
            panelGrid.Children.Add(l)

            Dim line As New Shapes.Line
            line.X1 = 5
            line.Y1 = 20
            line.X2 = panelGrid.Width - 5
            line.Y2 = 20
            line.Stroke = Brushes.Black
            line.StrokeThickness = 2
            panelGrid.Children.Add(line)

            sp.Margin = New Thickness(5, 30, 5, 5)

            panelGrid.Children.Add(sp)

            panelGrid.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            ' Placement uses the content panel's measured size, not the outer grid's.
            _TextSize = sp.DesiredSize

            ' When a panel would cross the limit of page height minus bottom border minus 20, the
            ' first column moves to the second. In the second column the method stops.
            If _NextColumnY + _TextSize.Height > _VertikalLimit Then
                If _NextColumn > 1 Then Exit Sub
                _NextColumnY = _YStart
                _NextColumn = _NextColumn + 1
            End If

            If _NextColumn = 1 Then
                ' The first column is right-aligned 20 units left of the page centre and the
                ' second starts 20 units right of it. A 300-wide panel on portrait lands at 396.88
                ' - 300 - 20 = 76.88 or at 416.88.
                _HorLeft = (_PageHoroskopMyWidth / 2) - _TextSize.Width - 20
            Else
                _HorLeft = (_PageHoroskopMyWidth / 2) + 20
            End If

            panelGrid.Margin = New Thickness(_HorLeft, _NextColumnY, 0, 0)

            _PageHoroskop.Children.Add(panelGrid)


            _NextColumnY = _NextColumnY + _TextSize.Height + 20

        Next alterAb

        mDebug.Logfile("DiaPrint/RH7Update", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' Builds a single portrait page for the energy relations: title, underlined heading, the
    ''' system name and the relation list from EnergieBeziehungUpdate.
    ''' </summary>
    Private Sub OtherGrafikDrawEnergiebeziehung()

        mDebug.Logfile("DiaPrint/OtherGrafikDrawEnergiebeziehung", "----- Start", 2)

        _Document = Nothing
        _Document = New FixedDocument

        NewPage(ePageFormat.A4Portrait)

        Dim GrafikWidth As Single = _PageHoroskopMyWidth - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
        Dim GrafikHeight As Single = _PageHoroskop.Height - ((mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc())

        DrawTitle()

        Dim LabEnergyrel As New Label
        LabEnergyrel.HorizontalAlignment = Windows.HorizontalAlignment.Center
        LabEnergyrel.VerticalAlignment = Windows.VerticalAlignment.Top
        LabEnergyrel.Content = mTexts.Txt(mTexts.eTxt.DiaGraphEnergyrelations)
        LabEnergyrel.FontSize = 16
        LabEnergyrel.FontWeight = FontWeights.Bold
        LabEnergyrel.FontFamily = New FontFamily("Verdana")

        Dim _TextSize As New Windows.Size

        LabEnergyrel.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        _TextSize = LabEnergyrel.DesiredSize

        LabEnergyrel.Margin = New Thickness((_PageHoroskopMyWidth - _TextSize.Width) / 2, mGrafikConf.ZoPrintBorderTop * sc() + 40, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        _PageHoroskop.Children.Add(LabEnergyrel)

        Dim line As New Shapes.Line
        line.X1 = LabEnergyrel.Margin.Left
        line.Y1 = LabEnergyrel.Margin.Top + _TextSize.Height
        line.X2 = line.X1 + _TextSize.Width
        line.Y2 = line.Y1
        line.StrokeThickness = 3
        line.Stroke = Brushes.Black
        _PageHoroskop.Children.Add(line)


        Dim LabEnergybezSystem As New Label
        LabEnergybezSystem.HorizontalAlignment = Windows.HorizontalAlignment.Center
        LabEnergybezSystem.VerticalAlignment = Windows.VerticalAlignment.Top

        ' System 0 prints the System123 name, and every other value prints SystemAkron.
        If _OtherParameter.EnergieBeziehungSystem = 0 _
            Then LabEnergybezSystem.Content = mTexts.Txt(mTexts.eTxt.System123) Else LabEnergybezSystem.Content = mTexts.Txt(mTexts.eTxt.SystemAkron)

        LabEnergybezSystem.FontSize = 14
        LabEnergybezSystem.FontFamily = New FontFamily("Verdana")

        Dim _TextSizeEB As New Windows.Size

        LabEnergybezSystem.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        _TextSizeEB = LabEnergybezSystem.DesiredSize

        LabEnergybezSystem.Margin = New Thickness((_PageHoroskopMyWidth - _TextSizeEB.Width) / 2, LabEnergyrel.Margin.Top + _TextSize.Height, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        _PageHoroskop.Children.Add(LabEnergybezSystem)

        EnergieBeziehungUpdate()

        DrawCopyright(GrafikWidth, GrafikHeight)

        Dim currentContent As PageContent = New PageContent()

        DirectCast(currentContent, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)

        _Document.Pages.Add(currentContent)

        DocumentViewerPrint.Document = _Document

        mDebug.Logfile("DiaPrint/OtherGrafikDrawEnergiebeziehung", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' Calculates the relations for the chosen system and lists them in up to two half-page columns
    ''' starting 135 units below the top border. Each row has two sign symbols, the relation value
    ''' and its text. Rows that do not fit once the second column is full are skipped.
    ''' </summary>
    Private Sub EnergieBeziehungUpdate()

        mDebug.Logfile("DiaPrint/EnergiebeziehungUpdate", "----- Start", 2)

        Dim NextY As Single
        Dim HorColumn As Integer
        Dim HorColumnWidth As Single

        HorColumn = 1
        NextY = 0
        Dim PosA, PosB, EnergieBez As Integer

        ' Returns the number of relation items, fetched by index 0 to count - 1 below. A count of
        ' 0 adds an empty column.
        Dim EnergyRelMax As Integer = mEnergieBeziehung.EnergieBezCalculate(_Horoskop, _OtherParameter.EnergieBeziehungSystem)

        ' Hauptstackpanel
        Dim _MySP As New StackPanel

        Dim _YStart As Single = mGrafikConf.ZoPrintBorderTop * sc() + 20 + 15 + 15 + 25 + 60
        _MySP.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _YStart, mGrafikConf.ZoPrintBorderRight * sc(), mGrafikConf.ZoPrintBorderBottom * sc() + 40)
        _MySP.Width = (_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc()) / 2
        _MySP.Height = _PageHoroskop.Height - _YStart - (mGrafikConf.ZoPrintBorderBottom * sc()) - 20

        HorColumnWidth = _MySP.Width

        ' End Hauptstackpanel

        Dim IsFertig As Boolean = False

        For a = 0 To EnergyRelMax - 1 Step 1

            If Not IsFertig Then

                Dim g As New Grid

                Dim c1 As New ColumnDefinition
                Dim c2 As New ColumnDefinition
                Dim c3 As New ColumnDefinition
                Dim c4 As New ColumnDefinition
                Dim c5 As New ColumnDefinition

                ' Column widths: three narrow columns of a fifteenth each for symbol, dash and
                ' symbol, a fifth for the value, and the rest as star width for the text. A column
                ' width of 365 gives about 24.3 and 73.0.
                c1.Width = New GridLength(HorColumnWidth / 5 / 3)
                c2.Width = c1.Width
                c3.Width = c1.Width

                c4.Width = New GridLength(HorColumnWidth / 5)
                c5.Width = New GridLength(HorColumnWidth * 3 / 5, GridUnitType.Star)

                g.ColumnDefinitions.Add(c1)
                g.ColumnDefinitions.Add(c2)
                g.ColumnDefinitions.Add(c3)
                g.ColumnDefinitions.Add(c4)
                g.ColumnDefinitions.Add(c5)

                ' A failed fetch shows a message and returns at once, without adding the current
                ' column to the page.
                If mEnergieBeziehung.GetEnergieBeziehungItem(a, PosA, PosB, EnergieBez) = False Then
                    MessageBox.Show("error at GetEnergieBeziehung with index: " & a, "Window1.ComboBoxBeziehungSystem")
                    Exit Sub
                End If


                '''  Grafik berechnen

                Dim rc As New Shapes.Line
                rc.X1 = 5
                rc.Y1 = -2
                rc.X2 = _MySP.Width - 10
                rc.Y2 = rc.Y1
                rc.Stroke = Brushes.Black
                rc.StrokeThickness = 2

                _MySP.Children.Add(rc)

                Dim labMinus As New Label

                labMinus.Width = 15
                labMinus.Content = "-"
                labMinus.HorizontalAlignment = Windows.HorizontalAlignment.Center
                labMinus.VerticalAlignment = Windows.VerticalAlignment.Center

                '''  Symbole erstellen

                Dim sym1 = New UCSymbol(PosA + UCSymbol.symbolID_TKWidder - 1, 15, 15, 1, "", mTexts.Txt(mTexts.eTxt.Energy) & " 1", 0, Brushes.Transparent, Brushes.Black)
                Dim sym2 = New UCSymbol(PosB + UCSymbol.symbolID_TKWidder - 1, 15, 15, 1, "", mTexts.Txt(mTexts.eTxt.Energy) & " 2", 0, Brushes.Transparent, Brushes.Black)

                g.Children.Add(sym1)
                g.Children.Add(labMinus)
                g.Children.Add(sym2)

                Grid.SetColumn(sym1, 0)
                Grid.SetColumn(labMinus, 1)
                Grid.SetColumn(sym2, 2)

                Dim labeld As New Label

                labeld.Width = HorColumnWidth / 5
                labeld.Content = CStr(EnergieBez)
                labeld.HorizontalAlignment = Windows.HorizontalAlignment.Left
                labeld.HorizontalContentAlignment = Windows.HorizontalAlignment.Right
                labeld.VerticalAlignment = Windows.VerticalAlignment.Center
                labeld.Padding = New Thickness(1, 1, 20, 1)

                g.Children.Add(labeld)
                Grid.SetColumn(labeld, 3)

                Dim sp1 As New Label
                sp1.Width = HorColumnWidth * 3 / 5
                sp1.Content = mEnergieBeziehung.GetEnergieBeziehungItemText(a) & vbCrLf
                sp1.HorizontalAlignment = Windows.HorizontalAlignment.Left
                sp1.Padding = New Thickness(1, 1, 1, 1)
                sp1.Margin = New Thickness(labMinus.ActualWidth, 0, 0, 0)

                g.Children.Add(sp1)
                Grid.SetColumn(sp1, 4)

                g.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))

                Dim _TextSize As New Windows.Size

                _TextSize = g.DesiredSize

                ' The row is measured after it is built. If it would overflow the column height,
                ' the first column is placed on the page and a new one starts at the page centre
                ' holding this row. In the second column, IsFertig blocks all further rows.
                If NextY + _TextSize.Height > _MySP.Height Then

                    If HorColumn = 1 Then
                        HorColumn = 2
                        NextY = 0

                        _PageHoroskop.Children.Add(_MySP)

                        _MySP = New StackPanel
                        _MySP.Margin = New Thickness(_PageHoroskopMyWidth / 2, _YStart, mGrafikConf.ZoPrintBorderRight * sc(), mGrafikConf.ZoPrintBorderBottom * sc() + 40)
                        _MySP.Width = (_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc()) / 2
                        _MySP.Height = _PageHoroskop.Height - _YStart - (mGrafikConf.ZoPrintBorderBottom * sc()) - 20

                        HorColumnWidth = _MySP.Width
                        _MySP.Children.Add(g)

                    Else
                        IsFertig = True
                    End If

                Else
                    _MySP.Children.Add(g)

                End If

                NextY = NextY + _TextSize.Height

            End If
        Next a

        _PageHoroskop.Children.Add(_MySP)

        mDebug.Logfile("DiaPrint/EnergiebeziehungUpdate", "------ Exit", 2)

    End Sub


    Private Sub OtherGrafikDrawHalbsummen()

        mDebug.Logfile("DiaPrint/OtherGrafikDrawHalbsummen", "----- Start", 2)

        Dim _Break As Boolean = False
        Dim _PageCount As Integer = 1
        Dim _NextHalbsummenIndex As Integer = 0

        _Document = Nothing
        _Document = New FixedDocument


        While Not _Break

            NewPage(ePageFormat.A4Portrait)

            Dim GrafikWidth As Single = _PageHoroskopMyWidth - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
            Dim GrafikHeight As Single = _PageHoroskop.Height - ((mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc())

            DrawTitle()

            Dim Labhalbsummen As New Label
            Labhalbsummen.HorizontalAlignment = Windows.HorizontalAlignment.Center
            Labhalbsummen.VerticalAlignment = Windows.VerticalAlignment.Top
            Labhalbsummen.Content = mTexts.Txt(mTexts.eTxt.DiaHalbsummen)
            Labhalbsummen.FontSize = 16
            Labhalbsummen.FontWeight = FontWeights.Bold
            Labhalbsummen.FontFamily = New FontFamily("Verdana")

            Dim _TextSize As New Windows.Size

            Labhalbsummen.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            _TextSize = Labhalbsummen.DesiredSize

            Labhalbsummen.Margin = New Thickness((_PageHoroskopMyWidth - _TextSize.Width) / 2, mGrafikConf.ZoPrintBorderTop * sc() + 40, mGrafikConf.ZoPrintBorderRight * sc(), 0)

            _PageHoroskop.Children.Add(Labhalbsummen)

            Dim line As New Shapes.Line
            line.X1 = Labhalbsummen.Margin.Left
            line.Y1 = Labhalbsummen.Margin.Top + _TextSize.Height
            line.X2 = line.X1 + _TextSize.Width
            line.Y2 = line.Y1
            line.StrokeThickness = 3
            line.Stroke = Brushes.Black
            _PageHoroskop.Children.Add(line)


            _NextHalbsummenIndex = HalbsummenUpdate(_NextHalbsummenIndex)

            If _NextHalbsummenIndex = -1 Then _Break = True

            DrawCopyright(GrafikWidth, GrafikHeight)
            DrawPageNumber(_PageHoroskopMyWidth, GrafikHeight, _PageCount)

            Dim currentContent As PageContent = New PageContent()

            DirectCast(currentContent, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)

            _Document.Pages.Add(currentContent)

            _PageCount = _PageCount + 1

        End While


        DocumentViewerPrint.Document = _Document


        mDebug.Logfile("DiaPrint/OtherGrafikDrawHalbsummen", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' Fills the current page with half-sum groups in two columns, starting at item nextIndex.
    ''' Consecutive items with the same object pair form one group: the pair symbols, then aspect,
    ''' target object and orb entries that wrap within the text column. Returns the index of the
    ''' first item that did not fit, or -1 when all were placed.
    ''' </summary>
    Private Function HalbsummenUpdate(nextIndex As Integer) As Integer
        Dim useAspekt(mAspekte.MaxAspektID) As Boolean
        Dim i As Integer
        Dim FaktorBahn As Single
        Dim sp1 As Integer
        Dim sp2 As Integer
        Dim asp As Integer
        Dim TagElement As Integer
        Dim aspGrad As Single
        Const _MaxSpalten As Integer = 2

        Dim g As Grid
        Dim c1, c2, c3, c4 As ColumnDefinition
        Dim firstHs1, firstHs2 As Integer

        Dim mycolumstackpanel As StackPanel
        Dim mycolumnwidth As Single

        Dim firstrun As Integer
        Dim nextcolumnTop As Single

        mDebug.Logfile("DiaPrint/HalbsummenUpdate", "----- Start", 2)

        firstrun = 1

        mycolumstackpanel = New StackPanel

        Dim nextcolumnY As Single

        nextcolumnY = mGrafikConf.ZoPrintBorderTop * sc() + 20 + 15 + 15 + 25 + 50

        ' Each column gets half of the usable width, e.g. 730.26 / 2 = 365.13 on portrait.
        mycolumnwidth = (_PageHoroskopMyWidth - (mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc()) / _MaxSpalten

        mycolumstackpanel.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), nextcolumnY, mGrafikConf.ZoPrintBorderRight * sc(), mGrafikConf.ZoPrintBorderBottom * sc() + 40)
        mycolumstackpanel.Width = mycolumnwidth
        mycolumstackpanel.Height = _PageHoroskop.Height - nextcolumnY - (mGrafikConf.ZoPrintBorderBottom * sc()) - 20

        g = New Grid

        c1 = New ColumnDefinition
        c2 = New ColumnDefinition
        c3 = New ColumnDefinition
        c4 = New ColumnDefinition

        ' Only the first page computes the half sums. Later pages reuse the result and continue by
        ' index.
        If nextIndex = 0 Then

            ' With the check box set, every aspect active for the chart type is used. Otherwise
            ' only conjunction and opposition are used.
            If CheckBoxHSAlleAspekte.IsChecked Then

                For i = 1 To mAspekte.MaxAspektID
                    useAspekt(i) = mAspekte.AspekteHoroskoptypActive(i)
                Next i

            Else
                For i = 1 To mAspekte.MaxAspektID : useAspekt(i) = False : Next i

                useAspekt(mAspekte.eAspekte.Conjunction) = True
                useAspekt(mAspekte.eAspekte.Opposition) = True

            End If

            ' The slider value becomes a fraction, e.g. 150 is passed as 1.5.
            mAspekte.AspekteHalbsummenCalculate(_Horoskop, _OtherParameter.HSSliderValue / 100, useAspekt)

            firstHs1 = 0
            firstHs2 = 0

        End If


        While mAspekte.AspekteHalbsummeGetItem(nextIndex, _
                                    sp1, sp2, asp, TagElement, aspGrad)


            Const ColumnTextOffset = 55
            Dim voc As Integer
            Dim symbol1, symbol2 As UCSymbol
            Dim labv As Label

            ' A change of either object starts a new group. The pair trackers start at 0 on every
            ' call, so the first item of each page always opens a group.
            If firstHs1 <> sp1 Or firstHs2 <> sp2 Then

                Dim labPipe As Label

                ' A nonzero tracker means a group is open. It is closed, added to the column and
                ' measured before the new one starts.
                If firstHs1 <> 0 Then

                    ' Group width is the sum of its columns, 0.08 + 0.02 + 0.08 + 0.77 = 0.95 of
                    ' the column width, e.g. 346.9 of 365.13.
                    g.Width = c1.Width.Value + c2.Width.Value + c3.Width.Value + c4.Width.Value
                    g.HorizontalAlignment = Windows.HorizontalAlignment.Left

                    mycolumstackpanel.Children.Add(g)

                    g.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                    Dim _TextSize As New Windows.Size
                    _TextSize = g.DesiredSize

                    nextcolumnTop = nextcolumnTop + _TextSize.Height

                    ' A column counts as full when twice the height of the last group no longer
                    ' fits below it, which reserves room for a group of similar size.
                    If nextcolumnTop + (_TextSize.Height * 2) > mycolumstackpanel.Height Then

                        _PageHoroskop.Children.Add(mycolumstackpanel)

                        ' In the second column the method returns the index of the item that
                        ' opened the new group. That item has not been drawn yet, so the next page
                        ' starts with it; the group just closed is already on the page.
                        If firstrun >= _MaxSpalten Then
                            mDebug.Logfile("DiaPrint/HalbsummenUpdate", "------ Exit; new page to come", 2)
                            Return nextIndex
                        End If

                        firstrun = firstrun + 1
                        mycolumstackpanel = New StackPanel
                        ' The second column's left margin is one column width plus 20, e.g.
                        ' 385.13, and does not include the left border.
                        mycolumstackpanel.Margin = New Thickness((mycolumnwidth + 20) * (firstrun - 1), nextcolumnY, mGrafikConf.ZoPrintBorderRight * sc(), mGrafikConf.ZoPrintBorderBottom * sc() + 40)
                        mycolumstackpanel.Width = mycolumnwidth
                        mycolumstackpanel.Height = _PageHoroskop.Height - nextcolumnY - (mGrafikConf.ZoPrintBorderBottom * sc()) - 20
                        nextcolumnTop = 0

                    End If

                End If


                g = New Grid

                c1 = New ColumnDefinition
                c2 = New ColumnDefinition
                c3 = New ColumnDefinition
                c4 = New ColumnDefinition

                ' The column widths are fractions of the column width: symbol, pipe and symbol at
                ' 8, 2 and 8 percent, and the entry area at 77 percent.
                c1.Width = New GridLength(mycolumnwidth * 0.08)
                c2.Width = New GridLength(mycolumnwidth * 0.02)
                c3.Width = New GridLength(mycolumnwidth * 0.08)

                c4.Width = New GridLength(mycolumnwidth * 0.77, GridUnitType.Star)

                g.ColumnDefinitions.Add(c1)
                g.ColumnDefinitions.Add(c2)
                g.ColumnDefinitions.Add(c3)
                g.ColumnDefinitions.Add(c4)

                labPipe = New Label
                labPipe.Width = 10
                labPipe.FontWeight = FontWeights.Bold
                labPipe.Content = "|"
                labPipe.FontSize = 12
                labPipe.Foreground = Brushes.Blue
                labPipe.HorizontalAlignment = Windows.HorizontalAlignment.Center
                labPipe.VerticalAlignment = Windows.VerticalAlignment.Top
                labPipe.Padding = New Thickness(2, 4, 2, 4)

                symbol1 = New UCSymbol(mObjects.Ext2GraphicID(sp1), 14, 14, 1, "", mObjects.getName(sp1), 0, Brushes.Transparent, Brushes.Blue)
                symbol2 = New UCSymbol(mObjects.Ext2GraphicID(sp2), 14, 14, 1, "", mObjects.getName(sp2), 0, Brushes.Transparent, Brushes.Blue)

                symbol1.HorizontalAlignment = Windows.HorizontalAlignment.Right
                symbol1.VerticalAlignment = Windows.VerticalAlignment.Top
                symbol1.Margin = New Thickness(2, 4, 2, 4)

                symbol2.HorizontalAlignment = Windows.HorizontalAlignment.Left
                symbol2.VerticalAlignment = Windows.VerticalAlignment.Top
                symbol2.Margin = New Thickness(2, 4, 2, 4)


                g.Children.Add(symbol1)
                g.Children.Add(labPipe)
                g.Children.Add(symbol2)

                Grid.SetColumn(symbol1, 0)
                Grid.SetColumn(labPipe, 1)
                Grid.SetColumn(symbol2, 2)

                firstHs1 = sp1
                firstHs2 = sp2

                voc = 0
                FaktorBahn = 0.3

            End If

            ' Aspect symbols are looked up as the aspect ID plus 50. The target object uses its
            ' graphic ID, and the orb is shown with one decimal followed by a degree sign.
            symbol1 = New UCSymbol(asp + 50, 12, 12, 1, "", mAspekte.AspektName(asp), 0, Brushes.Transparent, Brushes.Black)
            symbol2 = New UCSymbol(mObjects.Ext2GraphicID(TagElement), 13, 13, 1, "", mObjects.getName(TagElement), 0, Brushes.Transparent, Brushes.Black)

            labv = New Label

            symbol1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            symbol1.VerticalAlignment = Windows.VerticalAlignment.Top
            ' Entry position inside the text column: slot voc is 55 units wide, and row FaktorBahn
            ' starts at 0.3. Slot 2 in row 1.3 puts the symbols at x 120 and 130 and the orb at
            ' 140, with a symbol top of 19.5.
            symbol1.Margin = New Thickness(voc * ColumnTextOffset + 10, FaktorBahn * 15, 0, 4)
            symbol2.HorizontalAlignment = Windows.HorizontalAlignment.Left
            symbol2.VerticalAlignment = Windows.VerticalAlignment.Top
            symbol2.Margin = New Thickness(voc * ColumnTextOffset + 20, FaktorBahn * 15, 0, 4)

            labv.FontSize = 10

            labv.Content = Format(aspGrad, "0.0") & "°"
            labv.Margin = New Thickness(voc * ColumnTextOffset + 30, FaktorBahn * 20 - 4 - 2, 0, 4)


            g.Children.Add(symbol1)
            g.Children.Add(symbol2)
            g.Children.Add(labv)

            Grid.SetColumn(symbol1, 3)
            Grid.SetColumn(symbol2, 3)
            Grid.SetColumn(labv, 3)

            voc = voc + 1

            ' Wraps to the next row when the next slot would run past the text column. A width of
            ' 281 allows slots 0 to 4, since the sixth slot would end at 330.
            If voc * ColumnTextOffset + ColumnTextOffset > c4.Width.Value Then
                voc = 0
                FaktorBahn = FaktorBahn + 1
            End If

            nextIndex = nextIndex + 1

        End While

        ' The fetch loop ends when no item is left. The open group and the column are added and
        ' the method reports completion with -1, even if no item was found and the group is empty.
        g.Width = c1.Width.Value + c2.Width.Value + c3.Width.Value + c4.Width.Value
        g.HorizontalAlignment = Windows.HorizontalAlignment.Left
        mycolumstackpanel.Children.Add(g)

        _PageHoroskop.Children.Add(mycolumstackpanel)

        mDebug.Logfile("DiaPrint/HalbsummenUpdate", "------ Exit; page finished", 2)

        HalbsummenUpdate = -1

    End Function


    ''' <summary>
    ''' Builds a single portrait page with title, underlined heading and the extended aspectarium.
    ''' The heading sits at the content start returned by DrawTitle.
    ''' </summary>
    Private Sub OtherGrafikAspektariumExt()

        mDebug.Logfile("DiaPrint/OtherGrafikAspektariumExt", "----- Start", 2)

        _Document = Nothing
        _Document = New FixedDocument

        NewPage(ePageFormat.A4Portrait)

        Dim GrafikWidth As Single = _PageHoroskopMyWidth - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
        Dim GrafikHeight As Single = _PageHoroskop.Height - ((mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc())

        Dim OverallTitleHeigh As Single = DrawTitle()

        Dim LabAspektariumExt As New Label
        LabAspektariumExt.HorizontalAlignment = Windows.HorizontalAlignment.Center
        LabAspektariumExt.VerticalAlignment = Windows.VerticalAlignment.Top
        LabAspektariumExt.Content = mTexts.Txt(mTexts.eTxt.Aspectarium)
        LabAspektariumExt.FontSize = 16
        LabAspektariumExt.FontWeight = FontWeights.Bold
        LabAspektariumExt.FontFamily = New FontFamily("Verdana")

        Dim _TextSize As New Windows.Size

        LabAspektariumExt.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        _TextSize = LabAspektariumExt.DesiredSize

        LabAspektariumExt.Margin = New Thickness((_PageHoroskopMyWidth - _TextSize.Width) / 2, OverallTitleHeigh, mGrafikConf.ZoPrintBorderRight * sc(), 0)
        _PageHoroskop.Children.Add(LabAspektariumExt)

        Dim line As New Shapes.Line
        line.X1 = LabAspektariumExt.Margin.Left
        line.Y1 = LabAspektariumExt.Margin.Top + _TextSize.Height
        line.X2 = line.X1 + _TextSize.Width
        line.Y2 = line.Y1
        line.StrokeThickness = 3
        line.Stroke = Brushes.Black
        _PageHoroskop.Children.Add(line)

        OtherGrafikAspektariumExtUpdate(LabAspektariumExt.Margin.Top)

        DrawCopyright(GrafikWidth, GrafikHeight)

        Dim currentContent As PageContent = New PageContent()

        DirectCast(currentContent, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)

        _Document.Pages.Add(currentContent)

        DocumentViewerPrint.Document = _Document


        mDebug.Logfile("DiaPrint/OtherGrafikAspektariumExt", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' The extended aspectarium is a square as wide as the page minus both borders, placed at the
    ''' left border and at the given top.
    ''' </summary>
    Private Sub OtherGrafikAspektariumExtUpdate(top As Single)

        Dim GrafikWidth As Single = _PageHoroskop.Width - ((mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc())
        Dim UcAspExt As New UCAspekteExt(_Horoskop, GrafikWidth, GrafikWidth, _OtherParameter)

        UcAspExt.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), top, 0, 0)
        _PageHoroskop.Children.Add(UcAspExt)

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''' Start Sub collection ''''''''''''''''''''''''''''''''''''''''''''


    Private Sub comPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comPrint.Click
        ' DocumentViewer.Print opens the system print dialog for the current document.
        DocumentViewerPrint.Print()
    End Sub

    ''' <summary>
    ''' Rebuilds the half-sum pages right away so the new aspect selection is recomputed from item
    ''' 0.
    ''' </summary>
    Private Sub CheckBoxHSAlleAspekte_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxHSAlleAspekte.Click

        OtherGrafikDrawHalbsummen()

    End Sub

    Private Sub ComboBox7erPeriodeVon_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles ComboBox7erPeriodeVon.SelectionChanged

        ' Guarded by the load flag so selections made while filling the window, or made by
        ' RH7Update, do not start a redraw.
        If _isLoaded Then OtherGrafikDraw7er()

    End Sub


    Private Sub ComboBox7erPeriodebis_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles ComboBox7erPeriodeBis.SelectionChanged

        If _isLoaded Then OtherGrafikDraw7er()

    End Sub

    Private Sub CheckBox7erSekundaer_Click(sender As Object, e As RoutedEventArgs) Handles CheckBox7erSekundaer.Click
        If _isLoaded Then OtherGrafikDraw7er()

    End Sub

    ''' <summary>
    ''' sender is used late-bound, so this handler works only for controls that have SelectionStart,
    ''' SelectionLength and Text, as the four border text boxes do.
    ''' </summary>
    Private Sub TextBoxGotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ''''' Select Textbox content

        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length

    End Sub

    ''' <summary>
    ''' The combo holds Labels whose Tag is a configuration ID. The chosen configuration is loaded
    ''' globally. In two-chart mode the stored two-chart borders are then put back and nothing else
    ''' happens. Otherwise the choice is remembered per chart type and device, the border boxes and
    ''' check boxes show the new values, and the preview is rebuilt.
    ''' </summary>
    Private Sub ComboBoxSetting_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxSetting.SelectionChanged
        Dim item As Windows.Controls.Label

        item = ComboBoxSetting.SelectedItem

        If Not item Is Nothing Then

            mGrafikConf.ConfigLoad(CInt(item.Tag))

            If _Serienduck Then

                SeriendruckSetBorders()
                Exit Sub

            Else

                Dim typ As clHoroskop.eHoroskopType = _Horoskop.HoroskopType
                If typ = clHoroskop.eHoroskopType.Relokation Then typ = clHoroskop.eHoroskopType.Radix

                mGrafikConf.setDeviceConfigID(typ, _
                        mGrafikConf.eDevices.Printer, _
                        _Presentation, _
                        CInt(item.Tag))


                TextBoxPrnBorderLeft.Text = Format(mGrafikConf.ZoPrintBorderLeft, "##0.#")
                TextBoxPrnBorderTop.Text = Format(mGrafikConf.ZoPrintBorderTop, "##0.#")
                TextBoxPrnBorderRight.Text = Format(mGrafikConf.ZoPrintBorderRight, "##0.#")
                TextBoxPrnBorderBottom.Text = Format(mGrafikConf.ZoPrintBorderBottom, "##0.#")

                CheckBoxElementeHaus.IsChecked = mGrafikConf.VerteilungPlanetImHaus
                CheckBoxElementeHaus.IsEnabled = True

                CheckBoxGrade.IsChecked = mGrafikConf.GradeEinzeichnen

                CheckBoxAspectsThroughInnerCircle.IsChecked = mGrafikConf.ZoAspectThroughInnerCircle

                ' Harmonic charts cannot show house distribution, so the option is cleared and
                ' locked for them.
                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
                    CheckBoxElementeHaus.IsChecked = False
                    CheckBoxElementeHaus.IsEnabled = False
                End If


            End If

            RedrawPrintGrafik()

            ' Writing the border boxes above raised TextChanged and set the dirty flag. Clearing
            ' it keeps the next LostFocus from saving values that only came from the
            ' configuration.
            _Changes = False

        End If


    End Sub

    ''' <summary>
    ''' Commits the border fields and check boxes when something changed. The fields are checked in
    ''' the order bottom, left, right, top. The first invalid one gets focus and the method returns
    ''' with the dirty flag still set, so the next LostFocus retries. Valid values go to the global
    ''' config and are saved: the chart-type configuration, or the two-chart border store under
    ''' indexes 1 to 4 for left, top, right, bottom, the same indexes SeriendruckSetBorders reads.
    ''' </summary>
    Private Sub SettingsChanged()
        Dim p1, p2, p3, p4 As Single

        If Not _isLoaded Then Exit Sub
        If Not _Changes Then Exit Sub

        If Not CheckNumberField(TextBoxPrnBorderBottom, p4, 0, 100) Then
            TextBoxPrnBorderBottom.Focus()
            Exit Sub
        End If

        If Not CheckNumberField(TextBoxPrnBorderLeft, p1, 0, 100) Then
            TextBoxPrnBorderLeft.Focus()
            Exit Sub
        End If

        If Not CheckNumberField(TextBoxPrnBorderRight, p3, 0, 100) Then
            TextBoxPrnBorderRight.Focus()
            Exit Sub
        End If

        If Not CheckNumberField(TextBoxPrnBorderTop, p2, 0, 100) Then
            TextBoxPrnBorderTop.Focus()
            Exit Sub
        End If

        mGrafikConf.ZoPrintBorderLeft = p1
        mGrafikConf.ZoPrintBorderRight = p3
        mGrafikConf.ZoPrintBorderTop = p2
        mGrafikConf.ZoPrintBorderBottom = p4

        If Not _Serienduck Then

            mGrafikConf.ZoAspectThroughInnerCircle = CheckBoxAspectsThroughInnerCircle.IsChecked
            mGrafikConf.VerteilungPlanetImHaus = CheckBoxElementeHaus.IsChecked
            mGrafikConf.GradeEinzeichnen = CheckBoxGrade.IsChecked

            Dim typ As clHoroskop.eHoroskopType = _Horoskop.HoroskopType
            If typ = clHoroskop.eHoroskopType.Relokation Then typ = clHoroskop.eHoroskopType.Radix

            mGrafikConf.ConfigWrite(0, typ)

        Else

            'Seriendruck
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 1, _
                            mParameter.eParameterID.ParIDPrint_SeriendruckBorder, p1, False)
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 2, _
                            mParameter.eParameterID.ParIDPrint_SeriendruckBorder, p2, False)
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 3, _
                            mParameter.eParameterID.ParIDPrint_SeriendruckBorder, p3, False)
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 4, _
                            mParameter.eParameterID.ParIDPrint_SeriendruckBorder, p4, True)

        End If

        _Changes = False

        RedrawPrintGrafik()


    End Sub

    ''' <summary>
    ''' Parses a text box as a number within minValue to maxValue and shows a message naming the
    ''' range when it fails. An empty box counts as valid with result 0. A failed parse also leaves
    ''' 0 in pResult. With range 0 to 100, "120" is rejected.
    ''' </summary>
    Private Function CheckNumberField(TxtBox As TextBox, ByRef pResult As Double, Optional minValue As Single = -999999, Optional maxValue As Single = 9999999.0) As Boolean

        Dim retok As Boolean = True
        Dim myVal As Double


        If TxtBox.Text.Length > 0 Then

            Try
                ' CDbl follows the current culture, so the decimal separator must match it.
                myVal = CDbl(TxtBox.Text)
            Catch ex As Exception
                retok = False
            End Try

            If myVal < minValue Or myVal > maxValue Then retok = False

            If retok = False Then MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidNumberField) & minValue & " ... " & maxValue, mTexts.Txt(mTexts.eTxt.DiaHeadGrafikConf))

        End If

        pResult = myVal

        Return retok
    End Function

    ''' <summary>
    ''' Check box clicks mark the settings as changed and commit at once, so the preview follows
    ''' each click.
    ''' </summary>
    Private Sub CheckBoxAspectsThroughInnerCircle_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxAspectsThroughInnerCircle.Click
        SetChanged()
        SettingsChanged()
    End Sub

    Private Sub CheckBoxElementeHaus_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxElementeHaus.Click
        SetChanged()
        SettingsChanged()
    End Sub

    Private Sub CheckBoxGrade_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxGrade.Click
        SetChanged()
        SettingsChanged()
    End Sub


    Private Sub SetChanged()
        _Changes = True
    End Sub

    Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.F1 Then mHelpProvider.HelpCall("70000")
    End Sub


    ''' <summary>
    ''' In two-chart mode, reads the four stored borders (default 4, indexes 1 to 4 for left, top,
    ''' right, bottom) into the global config and shows them in the text boxes.
    ''' </summary>
    Private Sub SeriendruckSetBorders()

        If _Serienduck Then

            mGrafikConf.ZoPrintBorderLeft = CSng(mParameter.ParameterHorGetFloat(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIDPrint_SeriendruckBorder, 4))
            mGrafikConf.ZoPrintBorderTop = CSng(mParameter.ParameterHorGetFloat(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIDPrint_SeriendruckBorder, 4))
            mGrafikConf.ZoPrintBorderRight = CSng(mParameter.ParameterHorGetFloat(mParameter.eParameterType.Unspecified, 0, 3, mParameter.eParameterID.ParIDPrint_SeriendruckBorder, 4))
            mGrafikConf.ZoPrintBorderBottom = CSng(mParameter.ParameterHorGetFloat(mParameter.eParameterType.Unspecified, 0, 4, mParameter.eParameterID.ParIDPrint_SeriendruckBorder, 4))

            TextBoxPrnBorderLeft.Text = Format(mGrafikConf.ZoPrintBorderLeft, "##0.#")
            TextBoxPrnBorderTop.Text = Format(mGrafikConf.ZoPrintBorderTop, "##0.#")
            TextBoxPrnBorderRight.Text = Format(mGrafikConf.ZoPrintBorderRight, "##0.#")
            TextBoxPrnBorderBottom.Text = Format(mGrafikConf.ZoPrintBorderBottom, "##0.#")

        End If

    End Sub

    ''' <summary>
    ''' Sets the translated captions. It runs in each constructor right after InitializeComponent,
    ''' because the controls exist only from then on.
    ''' </summary>
    Private Sub InitLanguage()

        ''''  Übersetzung der Controls

        Title = mTexts.Txt(mTexts.eTxt.Head_Print)

        comPrint.Content = mTexts.Txt(mTexts.eTxt.DiaPrint)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)

        labPageBorders.Content = mTexts.Txt(mTexts.eTxt.DiaPageBorders)
        labTop.Content = mTexts.Txt(mTexts.eTxt.DiaTop)
        labBottom.Content = mTexts.Txt(mTexts.eTxt.DiaBottom)
        labLeft.Content = mTexts.Txt(mTexts.eTxt.DiaLeft)
        labRight.Content = mTexts.Txt(mTexts.eTxt.DiaRight)

        labMaingraphic.Content = mTexts.Txt(mTexts.eTxt.DiaMaingraphic)
        CheckBoxElementeHaus.Content = mTexts.Txt(mTexts.eTxt.DiaGraphicElementdistributionHouse)
        CheckBoxGrade.Content = mTexts.Txt(mTexts.eTxt.DiaGraphicGradeBeschriften)
        CheckBoxAspectsThroughInnerCircle.Content = mTexts.Txt(mTexts.eTxt.DiaGraphicAspectsInnerCircle)

        labEnergyrelations.Content = mTexts.Txt(mTexts.eTxt.DiaGraphEnergyrelations)

        ''''' Halbsummen
        labHalbsumen.Content = mTexts.Txt(mTexts.eTxt.DiaHalbsummen)

        CheckBoxHSAlleAspekte.Content = mTexts.Txt(mTexts.eTxt.DiaAllAspects)

        ''' 7 yahre rhytmus
        lab7YearRh.Content = mTexts.Txt(mTexts.eTxt.Dia7yearRh)
        labFromPeriod.Content = mTexts.Txt(mTexts.eTxt.Dia7yearFromPeriod)
        labToPeriod.Content = mTexts.Txt(mTexts.eTxt.Dia7yearToPeriod)
        CheckBox7erSekundaer.Content = mTexts.Txt(mTexts.eTxt.Dia7yearSecondary)

    End Sub


End Class
