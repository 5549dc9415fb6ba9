' Draws a period diagram for one horoscope: a dated header scale and, below it, one row per planet
' that expands into sign, house, direction and aspect spans. The control holds the period as a
' start Julian day, a length in days and a drawing width in pixels. DrawHeader turns these into
' calendar blocks and fills VertikalScalaList, which every expanded row reads, so the header is
' always drawn before any row. Checking a row's box makes its clTransitElement calculate its lists
' and draw them on the same scale. Redraw rebuilds header and rows after zoom, shift, date or
' direction changes and re-expands rows that were open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Control for one period diagram. Either constructor must run InitLanguage and set the size before
''' DrawHeader, because the drawing width is taken from Me.Width.
''' </summary>
Public Class UCTimePeriod

  'Konstructur  
  'pWidth : Gesamtbreite inklusive Periodenanzeige und Beschriftung 
  'pBackground : Background mit langer (1st)/ kurzer (2nd) Version 
  'pTextDescriptions : Horoskoptyp Text , Datumstext und Lilith Kreis 
  Public Sub New(ByVal pHoroskop As clhoroskop, ByVal pHeight As Single, ByVal pWidth As Single, ByVal pBackgroundColor As System.Windows.Media.Color, ByVal pTextDescriptions As Boolean, Optional ByVal pRichtung As Integer = 1)

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()
    ' Sets the static label texts; DrawHeader overwrites LabType again for screen use.
    InitLanguage()

    ' Height and width are set here, before _NettoDrawLength is derived from Me.Width further
    ' down.
    Me.Height = pHeight ' DIAGRAMMGROESSEN
    Me.Width = pWidth

    'ProgressionsRichtung setzen 
    If pHoroskop.HoroskopType = clhoroskop.eHoroskopType.ProgressionZeitraum Or pHoroskop.HoroskopType = clhoroskop.eHoroskopType.DirektionZeitraum Then
      'Set Defaultfor Check Boxes
      RadioButtonDirekt.IsChecked = (pRichtung >= 0)
      ' Setting IsChecked on either button raises its Checked handler while _Horoskop is still
      ' Nothing; those handlers test for Nothing and return, so the direction reaches the date
      ' objects only through the assignments below.
      RadioButtonRegressiv.IsChecked = (pRichtung < 0)
    Else
      ' For every other horoscope type the direction choice is hidden and forced to forward (1),
      ' so the date objects below always get 1.
      RadioButtonDirekt.Visibility = Windows.Visibility.Hidden
      RadioButtonRegressiv.Visibility = Windows.Visibility.Hidden
      pRichtung = 1
    End If

    ' clhoroskop is a reference type, so _Horoskop is the caller's own object; the direction
    ' written into its DateTime below is seen by the caller as well.
    _Horoskop = pHoroskop
    ' A missing DateTime is created because ProgressionRichtung is written into it a few lines
    ' later.
    If _Horoskop.DateTime Is Nothing Then
      _Horoskop.DateTime = New clDateTime
    End If
    _BackgroundColor = pBackgroundColor
    _PrinterMode = False
    _TextDescriptions = pTextDescriptions
    ' The shared planet and aspect modules are switched to this horoscope type before any position
    ' or aspect is looked up; each element calculation repeats this.
    mPlaneten.SetHoroskopTyp(pHoroskop.HoroskopType)
    mAspekte.AspekteSetHoroskoptyp(pHoroskop.HoroskopType)

    ' The stored default period in days is read back, 365 if none is stored. A value at or below 0
    ' or above 36500 days falls back to 365; 36500 is also the cap that comZoomMinus_Click
    ' enforces.
    _Periode = mParameter.ParameterHorGetFloat(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ZtrDefaultPeriode, 365)
    If _Periode <= 0 Then
      _Periode = 365
    End If
    If _Periode > 365 * 100 Then
      _Periode = 365
    End If

    ' The stored start Julian day is used as it is, without a range check; comClose_Click writes
    ' both values back.
    _PeriodeStart = mParameter.ParameterHorGetFloat(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ZtrDefaultStart, 2455198.0)

    ' _tmpDat only turns the start Julian day into the text of TextBoxDate; Redraw repeats the
    ' same conversion at its end.
    _tmpDat.JD = _PeriodeStart
    _tmpDat.ProgressionRichtung = pRichtung 'NEU  Datum erhält Richtung 
    _DateTime.ProgressionRichtung = pRichtung 'Objekt erhält Richtung 
    _Horoskop.DateTime.ProgressionRichtung = pRichtung 'HoroDatum erhält Richtung 
    _tmpDat.CalcCaldat()
    TextBoxDate.Text = _tmpDat.StrDate(True, False)

    ' Drawing width is the control width minus 80 pixels for the fixed left, right and scale
    ' columns. A width of 1000 gives 920 pixels, the value used in the examples below.
    _NettoDrawLength = Me.Width - FixedColumnLeft - FixedColumnRight - FixedScalaOffset
    Grid1.Background = New SolidColorBrush(_BackgroundColor)
    ' The header must be drawn before any row is added, since it refills VertikalScalaList, which
    ' each expanded row reads.
    DrawHeader()

    Dim i As Integer

    'Zusaetzlich Planeten
    For i = 1 To mObjects.objID_PointOfFortune - 1 'Bis einschließlich PoF
      ' Only available objects get a row; AddPlanetElement itself skips AC, MC, IC and DC.
      If mObjects.isObjectAvailable(i) Then
        AddPlanetElement(i)
      End If
    Next
    ' The eclipse row is always added; the distance row is added only for the star clock period
    ' type.
    AddPlanetElement(mObjects.objID_Eclipse)
    If _Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
      AddPlanetElement(mObjects.objID_Entfernung)
    End If
    ' Focus starts in the date box, so a new start date can be typed and confirmed with Enter.
    TextBoxDate.Focus()
  End Sub
  ''' <summary>
  ''' Print variant. It takes period, start and direction from the caller instead of the stored
  ''' parameters, and it expands exactly the rows whose id is True in pActivePlanet. That array is
  ''' indexed by object id, so it must cover objID_Eclipse and, for the star clock type,
  ''' objID_Entfernung.
  ''' </summary>
  Public Sub New(ByVal pHoroskop As clhoroskop, ByVal pHeight As Single, ByVal pWidth As Single, ByVal pBackgroundColor As System.Windows.Media.Color, ByVal pTextDescriptions As Boolean, ByVal pActivePlanet() As Boolean, ByVal pPeriode As Double, ByVal pPeriodeStart As Double, Optional ByVal pRichtung As Integer = 1)
    ' For Print With Zero Border Thickness

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()
    InitLanguage()

    Me.Height = pHeight ' DIAGRAMMGROESSEN
    Me.Width = pWidth
    ' The border is removed for printing; _PrinterMode below makes DrawHeader hide the interactive
    ' header controls.
    MainBorder.BorderThickness = New Thickness(0)

    'ProgressionsRichtung setzen 
    If pHoroskop.HoroskopType = clhoroskop.eHoroskopType.ProgressionZeitraum Or pHoroskop.HoroskopType = clhoroskop.eHoroskopType.DirektionZeitraum Then
      'Set Defaultfor Check Boxes
      RadioButtonDirekt.IsChecked = (pRichtung >= 0)
      RadioButtonRegressiv.IsChecked = (pRichtung < 0)
    Else
      RadioButtonDirekt.Visibility = Windows.Visibility.Hidden
      RadioButtonRegressiv.Visibility = Windows.Visibility.Hidden
      pRichtung = 1
    End If

    _Horoskop = pHoroskop
    If _Horoskop.DateTime Is Nothing Then
      _Horoskop.DateTime = New clDateTime
    End If
    _BackgroundColor = pBackgroundColor
    _PrinterMode = True
    _TextDescriptions = pTextDescriptions
    _DateTime.ProgressionRichtung = pRichtung 'Objekt erhält Richtung 
    _tmpDat.ProgressionRichtung = pRichtung 'NEU  Datum erhält Richtung 
    _Horoskop.DateTime.ProgressionRichtung = pRichtung 'HoroDatum erhält Richtung 
    mPlaneten.SetHoroskopTyp(pHoroskop.HoroskopType)
    mAspekte.AspekteSetHoroskoptyp(pHoroskop.HoroskopType)

    ' Period and start come straight from the caller; unlike the screen constructor, no default
    ' and no range check is applied.
    _Periode = pPeriode
    _PeriodeStart = pPeriodeStart

    _NettoDrawLength = Me.Width - FixedColumnLeft - FixedColumnRight - FixedScalaOffset
    Grid1.Background = New SolidColorBrush(_BackgroundColor)
    DrawHeader()

    Dim i As Integer
    ' tmpGrid and tmpCheckbox receive the row and check box created by each AddPlanetElement call
    ' through its ByRef parameters.
    Dim tmpGrid As New Grid
    Dim tmpCheckbox As New CheckBox
    For i = 1 To mObjects.objID_PointOfFortune - 1 'Bis einschließlich PoF
      If mObjects.isObjectAvailable(i) AndAlso pActivePlanet(i) Then
        AddPlanetElement(i, tmpGrid, tmpCheckbox)
        ' Checking the box after its handlers are attached raises Checked, which runs the transit
        ' calculation and draws the row at once.
        tmpCheckbox.IsChecked = True
      End If
    Next
    If pActivePlanet(mObjects.objID_Eclipse) Then
      AddPlanetElement(mObjects.objID_Eclipse, tmpGrid, tmpCheckbox)
      tmpCheckbox.IsChecked = True
    End If
    If _Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum And pActivePlanet(mObjects.objID_Entfernung) Then
      AddPlanetElement(mObjects.objID_Entfernung, tmpGrid, tmpCheckbox)
      tmpCheckbox.IsChecked = True
    End If

    ' By now each DrawTransites call has added its height to _TotalHeight. If the total is larger
    ' than the control height minus Grid1's first two row heights, ExceedsPrintArea tells the
    ' caller that the rows do not fit.
    If _TotalHeight > pHeight - Grid1.RowDefinitions(0).Height.Value - Grid1.RowDefinitions(1).Height.Value Then
      ExceedsPrintArea = True
    Else
      ExceedsPrintArea = False
    End If
    TextBoxDate.Focus()
  End Sub

#Region "HEADER DRAWING"
  ''' <summary>
  ''' These three widths are subtracted from the control width to give _NettoDrawLength. Header
  ''' blocks and transit bars are shifted right by 20, the FixedScalaOffset value, which is also
  ''' written literally in many places.
  ''' </summary>
  Private Const FixedColumnLeft As Integer = 40
  Private Const FixedScalaOffset As Integer = 20
  Private Const FixedColumnRight As Integer = 20

  ''' <summary>
  ''' Stays False until the Loaded event, and Redraw returns at once while it is False.
  ''' </summary>
  Private _FormLoaded As Boolean = False

  Private _BackgroundColor As Color
  Friend _Horoskop As clhoroskop
  ''' <summary>
  ''' _Periode is the displayed span in days and _PeriodeStart its first Julian day. Every x
  ''' position is (JD - _PeriodeStart) * _NettoDrawLength / _Periode, plus the 20-pixel offset.
  ''' </summary>
  Friend _Periode As Double 'IN TAGEN 
  Friend _PeriodeStart As Double
  Friend _NettoDrawLength As Single
  ''' <summary>
  ''' Scratch date shared by the header scale routines. Each routine first resets its JD to
  ''' _PeriodeStart, so the order in which they run does not matter.
  ''' </summary>
  Friend _DateTime As New clDateTime
  ''' <summary>
  ''' Height of one header row; the year, month and week or day blocks sit at y = 0, 15 and 30.
  ''' </summary>
  Friend _HeaderBoxHeight As Single = 15

  '====================================================
  'Zeichnet den Kopf ueber den Transit/ Progressions-
  'diagrammen. Dazu werden die speziellen Funktionen:
  'DrawHeaderBox => Zeichnen einer Standardbox
  'DrawHeaderScala... => Zeichnen der Scala entweder
  'DrawHeaderScalaYear => Zeichnet die einzelnen Bloeke
  'DrawHeaderScalaMonth => dito
  'DrawHeaderScalaWeek => dito
  'DrawHeaderScalaDay => dito
  'Jahr- Monat- Wochen- und Tagbloecke  
  Private Sub DrawHeader()
    '======================
    Dim PixelsPerDay As Single
    ' DrawHeader chooses the header resolution from pixels per day and draws the row frames and
    ' scale blocks into CanvasHeader. It also rebuilds VertikalScalaList and sets which zoom
    ' buttons are enabled. CanvasHeader is expected to be empty; Redraw clears it before each
    ' call.
    Dim NoBoxes As Single
    Dim SkalaPath As New Path 'Path für die einzelnen Blöcke

    'Printer
    If _PrinterMode Then
      ' In print mode every interactive header control and the scroll bar are hidden and the
      ' backgrounds are made transparent; the diagram geometry itself is drawn the same way.
      CanvasHeader.Background = Brushes.Transparent

      LabYear.Visibility = Windows.Visibility.Hidden
      TextBoxDate.Visibility = Windows.Visibility.Hidden
      TextBoxActDate.Visibility = Windows.Visibility.Hidden
      LabType.Visibility = Windows.Visibility.Hidden
      comZoomMinus.Visibility = Windows.Visibility.Hidden
      comZoomPlus.Visibility = Windows.Visibility.Hidden
      comPeriodShiftLeft.Visibility = Windows.Visibility.Hidden
      comPeriodShiftRight.Visibility = Windows.Visibility.Hidden
      comClose.Visibility = Windows.Visibility.Hidden
      LeftScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden

      grdHeader.Background = Brushes.Transparent
      grdHeader1.Background = Brushes.Transparent

    End If

    If (Not _PrinterMode) And _Horoskop.HoroskopType <> clhoroskop.eHoroskopType.SternenUhrZeitraum Then
      ' Screen title: the text for the period type, a newline, and the first three characters of
      ' the type text of RefHoroskopList(0). For a harmonic reference an H and the harmonic factor
      ' follow, then the reference name with any # removed.
      LabType.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType) & ControlChars.NewLine & mTexts.STxt(mTexts.eTxt.HoroskopType, CInt(_Horoskop.RefHoroskopList(0).RefHoroskop.HoroskopType)).ToString.Substring(0, 3)
      If _Horoskop.RefHoroskopList(0).RefHoroskop.HoroskopType = clhoroskop.eHoroskopType.Harmonic Then
        LabType.Content += "H" & _Horoskop.RefHoroskopList(0).RefHoroskop.HarmonicsFactor
      End If
      LabType.Content += ": " + _Horoskop.RefHoroskopList(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(0).RefHoroskop.LastName.Replace("#", "")
    ElseIf _Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
      ' For the star clock type only the type text is shown, and RefHoroskopList is not read.
      LabType.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType)
    End If

    'Sideric 
    LabSideric.Content = ""
    If _Horoskop.Zodiac <> mTierkreis.eZodiac.Tropical And Not _PrinterMode Then
      LabSideric.Content = mTexts.Txt(mTexts.eTxt.DiaZodiacSideral) & ControlChars.NewLine & mTexts.STxt(mTexts.eTxt.ArrZodiacType, _Horoskop.Zodiac)
    End If


    '=> Hier Tage pro Pixel statt Pixel pro Tag ausnutzen 

    PixelsPerDay = _NettoDrawLength / _Periode

    VertikalScalaList.Clear()

    ' Resolution by pixels per day. At 480 or more, and at 20 or more, the header shows year,
    ' month and day rows. At 20/7 or more it shows year, month and week rows; at 2/3 or more, year
    ' and month rows. From 0.0821917808219178 only a year row is drawn, and below that no scale
    ' block at all. With 920 pixels and 365 days, about 2.52 pixels per day lies below 20/7 (about
    ' 2.86) and above 2/3, so years and months are shown.
    If PixelsPerDay >= 480 Then
      CanvasHeader.Height = 3 * _HeaderBoxHeight
      For i As Integer = 0 To 2 'Zusammengesetzt 3 Boxen (15 Höhe | 2 Linien ) 
        ' One closed rectangle frame (pOnlyLeftLine False) per header row, spanning the drawing
        ' width minus 2; in print mode rows 0 and 2 are filled light grey.
        SkalaPath = DrawHeaderBox(_NettoDrawLength - 2, _HeaderBoxHeight, False)
        SkalaPath.Margin = New Thickness(20.5, (i * _HeaderBoxHeight) + 0.5, 0, 0)
        If _PrinterMode And Not i = 1 Then
          SkalaPath.Fill = Brushes.LightGray
        End If
        CanvasHeader.Children.Add(SkalaPath)
      Next

      ' NoBoxes is the period in years with a floor of 1, passed to DrawHeaderScalaYear.
      NoBoxes = _Periode / 365.25
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaYear(NoBoxes)

      NoBoxes = _Periode / 30
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      ' In this branch and the next two, month boundaries are added to VertikalScalaList.
      DrawHeaderScalaMonth(True)
      NoBoxes = _Periode
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaDay()

      ' At 480 pixels per day or more, three more grey-filled frames are inserted at index 0 of
      ' the canvas children. They therefore render beneath every block and label already drawn.
      For i As Integer = 0 To 2 'Zusammengesetzt 3 Boxen 
        SkalaPath = DrawHeaderBox(_NettoDrawLength - 2, _HeaderBoxHeight, False)
        SkalaPath.Margin = New Thickness(20.5, (i * _HeaderBoxHeight) + 0.5, 0, 0)
        SkalaPath.Fill = Brushes.LightGray
        CanvasHeader.Children.Insert(0, SkalaPath)
      Next i
    ElseIf PixelsPerDay >= 20 Then
      ' Same layout as the branch above, without the extra grey frames underneath.
      CanvasHeader.Height = 3 * _HeaderBoxHeight
      For i As Integer = 0 To 2 'Zusammengesetzt 3 Boxen ( 15 Höhe | 2 Linien ) 
        SkalaPath = DrawHeaderBox(_NettoDrawLength - 2, _HeaderBoxHeight, False)
        SkalaPath.Margin = New Thickness(20.5, (i * _HeaderBoxHeight) + 0.5, 0, 0)
        If _PrinterMode And Not i = 1 Then
          SkalaPath.Fill = Brushes.LightGray
        End If
        CanvasHeader.Children.Add(SkalaPath)
      Next i

      NoBoxes = _Periode / 365.25
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaYear(NoBoxes)

      NoBoxes = _Periode / 30
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaMonth(True)

      NoBoxes = _Periode
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaDay()

    ElseIf PixelsPerDay >= (20 / 7) Then
      CanvasHeader.Height = 3 * _HeaderBoxHeight

      For i As Integer = 0 To 2 'Zusammengesetzt 3 Boxen ( 15 Höhe | 2 Linien ) 
        SkalaPath = DrawHeaderBox(_NettoDrawLength - 2, _HeaderBoxHeight, False)
        SkalaPath.Margin = New Thickness(20.5, (i * _HeaderBoxHeight) + 0.5, 0, 0)
        If _PrinterMode And Not i = 1 Then
          SkalaPath.Fill = Brushes.LightGray
        End If
        CanvasHeader.Children.Add(SkalaPath)
      Next i

      NoBoxes = _Periode / 365.25
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaYear(NoBoxes)

      NoBoxes = _Periode / 30
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaMonth(True)

      NoBoxes = _Periode / 7
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      ' Week blocks replace day blocks when a day is narrower than 20 pixels but a week still
      ' spans at least 20.
      DrawHeaderScalaWeek()

    ElseIf PixelsPerDay >= (2 / 3) Then
      ' Two rows: year blocks whose boundaries feed VertikalScalaList, and month blocks whose
      ' boundaries do not.
      CanvasHeader.Height = 2 * _HeaderBoxHeight
      For i As Integer = 0 To 1 'Zusammengesetzt 2 Boxen ( 15 Höhe | 2 Linien ) 
        SkalaPath = DrawHeaderBox(_NettoDrawLength - 2, _HeaderBoxHeight, False)
        SkalaPath.Margin = New Thickness(20.5, (i * _HeaderBoxHeight) + 0.5, 0, 0)
        If _PrinterMode And i = 0 Then
          SkalaPath.Fill = Brushes.LightGray
        End If
        CanvasHeader.Children.Add(SkalaPath)
      Next i

      NoBoxes = _Periode / 365.25
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaYear(NoBoxes, True)

      NoBoxes = _Periode / 30
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaMonth()

    ElseIf PixelsPerDay >= 0.0821917808219178 Then
      ' A single year row, whose frame is one row of 15 pixels high.
      CanvasHeader.Height = 1 * _HeaderBoxHeight 'Height = 15   
      SkalaPath = DrawHeaderBox(_NettoDrawLength - 2, _HeaderBoxHeight, False)
      SkalaPath.Margin = New Thickness(20.5, 0.5, 0, 0)
      If _PrinterMode Then SkalaPath.Fill = Brushes.LightGray
      CanvasHeader.Children.Add(SkalaPath)

      NoBoxes = _Periode / 365.25
      If NoBoxes < 1 Then
        NoBoxes = 1
      End If
      DrawHeaderScalaYear(NoBoxes, True)
    End If


    ' Zoom out is disabled below 0.1643835616438356 pixels per day and zoom in above 240. With 920
    ' pixels this means a period longer than about 5597 days or shorter than about 3.83 days.
    If PixelsPerDay < 0.1643835616438356 Then
      comZoomMinus.IsEnabled = False
    Else
      comZoomMinus.IsEnabled = True
    End If
    If PixelsPerDay > 240 Then
      comZoomPlus.IsEnabled = False
    Else
      comZoomPlus.IsEnabled = True
    End If
    'Zoom
    '=============
    If _Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum And PixelsPerDay < 0.0821917808219178 Then
      ' For the star clock type, zoom in is also disabled below 0.0821917808219178 pixels per day,
      ' where no scale block is drawn at all.
      comZoomPlus.IsEnabled = False
    End If

    If Not _PrinterMode Then
      ' On screen, a 20-pixel frame covers the left scale column for the full header height.
      SkalaPath = DrawHeaderBox(20, CanvasHeader.Height, False)
      SkalaPath.Margin = New Thickness(0.5, 0.5, 0, 0)
      CanvasHeader.Children.Add(SkalaPath)
    End If

    ' Position 20, the left edge of the drawing area, is added last, so every expanded row gets a
    ' vertical line at its start.
    VertikalScalaList.Add(20)

    ' The date under the mouse is cleared; CanvasHeader_MouseMove fills it again.
    TextBoxActDate.Text = ""
  End Sub
  ''' <summary>
  ''' Draws the year row at y = 0. For up to one year it draws a single block labelled with the
  ''' start year. Otherwise blocks start at January 1, 12:00 of the start year, shifted left by how
  ''' far the period start lies after that moment, and are clipped to the drawing area. When
  ''' pVertikalSkala is True, year boundaries after the first go to VertikalScalaList.
  ''' </summary>
  Private Sub DrawHeaderScalaYear(ByVal pNoBoxes As Single, Optional ByVal pVertikalSkala As Boolean = False)
    '=============================================================================
    'Hier wird der Jahr - Block in beiden Varianten entweder Oben oder Unten. 
    Dim StartOffset As Single
    Dim SkalaPath As New Path
    Dim SkalaYear As Single
    Dim SkalaDistance As Single

    _DateTime.JD = _PeriodeStart
    _DateTime.CalcCaldat()
    ' pNoBoxes of 1 or less: one block covers the whole width, whatever calendar years it crosses.
    If pNoBoxes <= 1 Then  '1 Gesamter Block   Einstellige oben/ unten 
      SkalaPath = DrawHeaderBox(_NettoDrawLength, _HeaderBoxHeight, True)
      SkalaPath.Margin = New Thickness(20.5, 0, 0, 0)
      CanvasHeader.Children.Add(SkalaPath)
      Dim tmpLable As New Label
      tmpLable.Foreground = Brushes.Black
      tmpLable.Content = CStr(_DateTime.Year)
      tmpLable.Margin = New Thickness(22.5, -4, 0, 0)
      CanvasHeader.Children.Add(tmpLable)
    Else ' mehr als 1 Jahr
      ' From here _DateTime is moved back to January 1, 12:00 of the start year. Its JD is the
      ' reference for StartOffset, and its Year is the base for every label.
      _DateTime.Month = 1 'ab jetzt  2003 2005... 
      _DateTime.Day = 1
      'Startzeit erst ab 12 Uhr 
      _DateTime.Hour = 12
      _DateTime.Minute = 0
      _DateTime.Second = 0
      _DateTime.CalcJD()

      'Pixel pro Einheit und erster Startpunkt 
      SkalaDistance = _NettoDrawLength / pNoBoxes
      'Anfangsstartverschiebung 
      StartOffset = (_PeriodeStart - _DateTime.JD) / 365.25 * SkalaDistance


      ' Step i places a block of SkalaDistance pixels at Int(i * SkalaDistance - StartOffset) +
      ' 0.5. Example: 730 days on 920 pixels give pNoBoxes about 2.0 and SkalaDistance about
      ' 460.3. A start about 181.5 days after January 1 noon gives StartOffset about 228.7. For i
      ' = 0 the start is Int(-228.7) + 0.5 = -228.5, which is clipped to 0.5 with a width of about
      ' 231.8; for i = 1 the start is 231.5.
      For i As Double = 0 To Math.Floor(pNoBoxes)
        ' zuerst Start Offset dann schiebung nach Rechts
        SkalaDistance = _NettoDrawLength / pNoBoxes
        SkalaYear = Int(i * SkalaDistance - StartOffset) + 0.5
        ' A block that reaches past the right edge is cut to end at _NettoDrawLength.
        If SkalaYear + SkalaDistance > _NettoDrawLength Then
          SkalaDistance = _NettoDrawLength - SkalaYear
        End If
        ' A block that starts left of the drawing area loses the hidden part and is pinned at 0.5.
        If SkalaYear < 0 Then
          SkalaDistance = SkalaDistance - Math.Abs(SkalaYear)
          SkalaYear = 0.5
        End If
        If SkalaYear < _NettoDrawLength Then
          SkalaPath = DrawHeaderBox(SkalaDistance, _HeaderBoxHeight, True)
          SkalaPath.Margin = New Thickness(SkalaYear + 20, 0, 0, 0)
          CanvasHeader.Children.Add(SkalaPath)
          ' Blocks narrower than 20 pixels get no label; labels show the base year plus i.
          If SkalaDistance >= 20 Then
            Dim tmpLable As New Label
            tmpLable.Foreground = Brushes.Black
            tmpLable.Content = CStr(_DateTime.Year + i)
            tmpLable.Margin = New Thickness(SkalaYear + 2 + 20, -4, 0, 0)
            CanvasHeader.Children.Add(tmpLable)
          End If
        End If


        If i <> 0 And pVertikalSkala Then
          VertikalScalaList.Add(SkalaYear + 20)
        End If

      Next
      ' Letzte  Blocklänge 
      '==================

      ' Letzen Block aufbauen
      If SkalaYear + SkalaDistance < _NettoDrawLength Then 'Restblock (Jahre aufzählen)
        ' After the loop, SkalaYear and SkalaDistance describe the last block. If it ends before
        ' the right edge, the rest gets one more block labelled base year + Floor(pNoBoxes) + 1.
        ' In the example this is base year + 2, running from about 691.8 to 920.
        SkalaPath = DrawHeaderBox(_NettoDrawLength - SkalaYear - SkalaDistance, _HeaderBoxHeight, True) 'Falls Ganzzahl dann nur rechte Linie 
        SkalaPath.Margin = New Thickness(SkalaYear + SkalaDistance + 20, 0, 0, 0)
        CanvasHeader.Children.Add(SkalaPath)
        ' Only a remainder wider than 20 pixels gets a label and, when requested, a vertical line.
        If _NettoDrawLength - SkalaYear - SkalaDistance > 20 Then 'Float berücksichtigung 
          Dim tmpLable As New Label
          tmpLable.Foreground = Brushes.Black
          tmpLable.Content = CStr(_DateTime.Year + Math.Floor(pNoBoxes) + 1)
          tmpLable.Margin = New Thickness(SkalaYear + SkalaDistance + 2 + 20, -4, 0, 0)
          CanvasHeader.Children.Add(tmpLable)
          If pVertikalSkala Then
            VertikalScalaList.Add(SkalaYear + SkalaDistance + 20)
          End If
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Draws month blocks in the second row by sampling the calendar every quarter day from
  ''' _PeriodeStart to the period end. When the sample's month differs from ActMonth, a block ends
  ''' at that sample. Blocks draw only their left line, so each month is closed by the next block's
  ''' line.
  ''' </summary>
  Private Sub DrawHeaderScalaMonth(Optional ByVal pVertikalSkala As Boolean = False)
    '============================================================================= 

    Dim MonthEndPos As Single
    Dim SkalaPath As New Path
    Dim SkalaMonth As Double
    Dim ActMonth As Integer
    Dim ShowMonthAbbreviation As Boolean
    Dim StartPos As Single = 0.5

    _DateTime.JD = _PeriodeStart
    _DateTime.CalcCaldat()

    ActMonth = _DateTime.Month

    For SkalaMonth = _PeriodeStart To _PeriodeStart + _Periode Step (1 / 4)
      _DateTime.JD = SkalaMonth
      _DateTime.CalcCaldat()
      If ActMonth <> _DateTime.Month Then
        ' The block ends at the sample's pixel position; with 920 pixels for 365 days, a 31-day
        ' month ends about 78 pixels after it began.
        MonthEndPos = (SkalaMonth - _PeriodeStart) * _NettoDrawLength / _Periode
        SkalaPath = DrawHeaderBox(MonthEndPos - StartPos, _HeaderBoxHeight, True)
        SkalaPath.Margin = New Thickness(StartPos + 20, _HeaderBoxHeight, 0, 0)
        CanvasHeader.Children.Add(SkalaPath)
        ' Blocks of 10 pixels or less stay unlabelled. Blocks up to 60 pixels get the abbreviated
        ' month name and wider ones the full name, so at 2.52 pixels per day even February, about
        ' 70 pixels, is written out.
        If MonthEndPos - StartPos > 10 Then
          If MonthEndPos - StartPos > 60 Then
            ShowMonthAbbreviation = False
          Else
            ShowMonthAbbreviation = True
          End If
          Dim tmpLable As New Label
          tmpLable.Foreground = Brushes.Black
          ' The label names ActMonth, the month that just ended, not the month of the current
          ' sample; the Mod keeps the value within 1 to 12.
          tmpLable.Content = _DateTime.GetMonthname(((ActMonth - 1) Mod 12) + 1, ShowMonthAbbreviation)
          tmpLable.Margin = New Thickness(StartPos + 2 + 20, _HeaderBoxHeight - 4, 0, 0)
          CanvasHeader.Children.Add(tmpLable)
        End If
        ' The next block starts at the truncated end plus 0.5, which puts its 1-pixel line on a
        ' pixel centre. The dropped fractions are why a remainder block is drawn after the loop.
        StartPos = Int(MonthEndPos) + 0.5
        ActMonth = _DateTime.Month
        If SkalaMonth > _PeriodeStart And pVertikalSkala Then
          VertikalScalaList.Add(StartPos + 2 + 20)
        End If
      End If
    Next
    ' The last month runs from the last boundary to the right edge and is named after _DateTime's
    ' month at the last sample. Here the full name needs more than 50 pixels instead of 60.
    If StartPos < _NettoDrawLength Then 'Restblock   Int() verursacht Rest-Pixel 
      SkalaPath = DrawHeaderBox(_NettoDrawLength - StartPos, _HeaderBoxHeight, True) 'Falls Ganzzahl dann nur rechte Linie 
      SkalaPath.Margin = New Thickness(StartPos + 20, _HeaderBoxHeight, 0, 0)
      CanvasHeader.Children.Add(SkalaPath)
      If _NettoDrawLength - StartPos > 10 Then
        If _NettoDrawLength - StartPos > 50 Then
          ShowMonthAbbreviation = False
        Else
          ShowMonthAbbreviation = True
        End If
        Dim tmpLable As New Label
        tmpLable.Foreground = Brushes.Black
        tmpLable.Content = _DateTime.GetMonthname(((_DateTime.Month - 1) Mod 12) + 1, ShowMonthAbbreviation)
        tmpLable.Margin = New Thickness(StartPos + 2 + 20, _HeaderBoxHeight - 4, 0, 0)
        CanvasHeader.Children.Add(tmpLable)
        If pVertikalSkala Then
          VertikalScalaList.Add(StartPos + 2 + 20)
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Draws week blocks in the third row, sampling every half day from half a day after the start. A
  ''' boundary is a step where the previous sample fell on a Sunday and the current one on a Monday.
  ''' Each block is labelled with the day of month on which it began: the start date for the first
  ''' block, then the Monday of each boundary.
  ''' </summary>
  Private Sub DrawHeaderScalaWeek(Optional ByVal pVertikalSkala As Boolean = False)
    '============================================================================= 

    Dim WeekEndPos As Single
    Dim SkalaPath As New Path
    Dim SkalaWeek As Double
    Dim ActDayOfWeek As DayOfWeek
    Dim ActDay As Integer
    Dim StartPos As Single = 0.5

    _DateTime.JD = _PeriodeStart
    _DateTime.CalcCaldat()

    ActDayOfWeek = _DateTime.DayOfWeek
    ActDay = _DateTime.Day


    For SkalaWeek = _PeriodeStart + 0.5 To _PeriodeStart + _Periode Step 0.5
      _DateTime.JD = SkalaWeek
      _DateTime.CalcCaldat()
      If ActDayOfWeek = DayOfWeek.Sunday And _DateTime.DayOfWeek = DayOfWeek.Monday Then
        WeekEndPos = (SkalaWeek - _PeriodeStart) * _NettoDrawLength / _Periode
        SkalaPath = DrawHeaderBox(WeekEndPos - StartPos, _HeaderBoxHeight, True)
        SkalaPath.Margin = New Thickness(StartPos + 20, _HeaderBoxHeight * 2, 0, 0)
        CanvasHeader.Children.Add(SkalaPath)
        ' A label needs more than 15 pixels.
        If WeekEndPos - StartPos > 15 Then
          Dim tmpLable As New Label
          tmpLable.Foreground = Brushes.Black
          tmpLable.Content = CStr(ActDay)
          tmpLable.Margin = New Thickness(StartPos + 2 + 20, _HeaderBoxHeight * 2 - 4, 0, 0)
          CanvasHeader.Children.Add(tmpLable)
        End If
        StartPos = Int(WeekEndPos) + 0.5
        ActDay = _DateTime.Day
        If SkalaWeek > _PeriodeStart + 0.5 And pVertikalSkala Then
          VertikalScalaList.Add(StartPos + 2 + 20)
        End If
      End If
      ' The weekday is updated on every sample, so the Sunday test above compares consecutive
      ' half-day samples.
      ActDayOfWeek = _DateTime.DayOfWeek
    Next
    If StartPos < _NettoDrawLength Then 'Restblock 
      SkalaPath = DrawHeaderBox(_NettoDrawLength - StartPos, _HeaderBoxHeight, True) 'Falls Ganzzahl dann nur rechte Linie 
      SkalaPath.Margin = New Thickness(StartPos + 20, _HeaderBoxHeight * 2, 0, 0)
      CanvasHeader.Children.Add(SkalaPath)
      If _NettoDrawLength - StartPos > 15 Then
        Dim tmpLable As New Label
        tmpLable.Foreground = Brushes.Black
        tmpLable.Content = CStr(ActDay)
        tmpLable.Margin = New Thickness(StartPos + 2 + 20, _HeaderBoxHeight * 2 - 4, 0, 0)
        CanvasHeader.Children.Add(tmpLable)
        If pVertikalSkala Then
          VertikalScalaList.Add(StartPos + 2 + 20)
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Draws day blocks in the third row by sampling every quarter day and closing a block when the
  ''' day of month changes. The closed day's number is written in red when the sample that ends it
  ''' falls on a Monday, which marks Sundays.
  ''' </summary>
  Private Sub DrawHeaderScalaDay(Optional ByVal pVertikalSkala As Boolean = False)
    '============================================================================
    Dim DayEndPos As Single
    Dim SkalaPath As New Path
    Dim SkaDay As Double
    Dim ActDay As Integer
    Dim StartPos As Single = 0.5

    _DateTime.JD = _PeriodeStart
    _DateTime.CalcCaldat()

    ActDay = _DateTime.Day

    For SkaDay = _PeriodeStart + (1 / 4) To _PeriodeStart + _Periode Step (1 / 4)
      _DateTime.JD = SkaDay
      _DateTime.CalcCaldat()
      If ActDay <> _DateTime.Day Then
        DayEndPos = (SkaDay - _PeriodeStart) * _NettoDrawLength / _Periode
        SkalaPath = DrawHeaderBox(DayEndPos - StartPos, _HeaderBoxHeight, True)
        SkalaPath.Margin = New Thickness(StartPos + 20, _HeaderBoxHeight * 2, 0, 0)
        CanvasHeader.Children.Add(SkalaPath)
        If DayEndPos - StartPos > 15 Then
          Dim tmpLable As New Label
          tmpLable.Foreground = Brushes.Black
          If _DateTime.DayOfWeek = DayOfWeek.Monday Then
            tmpLable.Foreground = Brushes.Red
          End If
          tmpLable.Content = CStr(ActDay)
          tmpLable.Margin = New Thickness(StartPos + 2 + 20, _HeaderBoxHeight * 2 - 4, 0, 0)
          CanvasHeader.Children.Add(tmpLable)
        End If
        ' The next day starts at the truncated end plus 0.5, as in the month routine.
        StartPos = Int(DayEndPos) + 0.5
        If SkaDay > _PeriodeStart + (1 / 4) And pVertikalSkala Then
          VertikalScalaList.Add(StartPos + 2 + 20)
        End If
      End If
      ActDay = _DateTime.Day
    Next
    ' Remainder after the last day change. Here ActDay already holds the last sample's day, so
    ' that day is labelled, in red if it is itself a Monday.
    If StartPos < _NettoDrawLength Then 'Restblock 
      SkalaPath = DrawHeaderBox(_NettoDrawLength - StartPos, _HeaderBoxHeight, True) 'Falls Ganzzahl dann nur rechte Linie 
      SkalaPath.Margin = New Thickness(StartPos + 20, _HeaderBoxHeight * 2, 0, 0)
      CanvasHeader.Children.Add(SkalaPath)
      If _NettoDrawLength - StartPos > 15 Then
        Dim tmpLable As New Label
        tmpLable.Foreground = Brushes.Black
        If _DateTime.DayOfWeek = DayOfWeek.Monday Then
          tmpLable.Foreground = Brushes.Red
        End If
        tmpLable.Content = CStr(ActDay)
        tmpLable.Margin = New Thickness(StartPos + 2 + 20, _HeaderBoxHeight * 2 - 4, 0, 0)
        CanvasHeader.Children.Add(tmpLable)
        If pVertikalSkala Then
          VertikalScalaList.Add(StartPos + 2 + 20)
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Returns a black 1-pixel Path with its origin at the top left, to be positioned by Margin. With
  ''' pOnlyLeftLine True it is only the vertical left edge from (0,0) to (0,pHeight), and pWidth has
  ''' no effect. With False it is a closed rectangle of pWidth by pHeight that a caller can fill.
  ''' </summary>
  Private Function DrawHeaderBox(ByVal pWidth As Single, ByVal pHeight As Single, Optional ByVal pOnlyLeftLine As Boolean = True) As System.Windows.Shapes.Path
    '===============================================================
    'Standardverfahren für einen Block 90% from  DrawScala Jahr/ Monat/ Tag/ Woche 
    Dim reDrawBox As System.Windows.Shapes.Path
    Dim FigureList As New PathFigureCollection 'Geamtgeometrie 
    Dim tmpPath As New PathFigure             'Einzelementgeometrie
    Dim tmpSegRightTop As New LineSegment
    Dim tmpSegRightBottom As New LineSegment
    Dim tmpSegLeftBottom As New LineSegment
    Dim tmpSegLeftTop As New LineSegment
    Dim GeometryList As New PathSegmentCollection
    Dim tmpGeometry As New PathGeometry
    Dim myPath As New System.Windows.Shapes.Path
    'Startposition setzen 
    tmpPath.StartPoint = New Point(0, 0) 'hier Drawn Startposition hin  
    tmpSegLeftBottom.Point = New Point(0, pHeight)
    If Not pOnlyLeftLine Then 'With RightLine
      tmpSegRightTop.Point = New Point(pWidth, 0)
      tmpSegRightBottom.Point = New Point(pWidth, pHeight)
      GeometryList.Add(tmpSegRightTop) 'Rechte obere Kante 
      GeometryList.Add(tmpSegRightBottom) 'Rechte untere Kante 
      tmpPath.IsClosed = True
    End If
    GeometryList.Add(tmpSegLeftBottom) 'Linke obere Kante 
    tmpPath.Segments = GeometryList 'Inhaltsadd 
    FigureList.Add(tmpPath) 'Inhalt des Einzelpath's an Gesamtpath angeben 
    tmpGeometry.Figures = FigureList 'Übertragung als Eigenschaft 
    myPath.Stroke = Brushes.Black
    myPath.StrokeThickness = 1
    myPath.Data = tmpGeometry
    reDrawBox = myPath
    Return reDrawBox
  End Function
#End Region

#Region "PLANET ELEMENT AND TRANSITLIST REFRESH HANDLER"
  ''' <summary>
  ''' Overload for callers that do not need the created row or check box.
  ''' </summary>
  Private Sub AddPlanetElement(ByVal pPlanetID As Integer)
    Dim ResultGrid As New Grid
    Dim ResultCheckBox As New CheckBox

    AddPlanetElement(pPlanetID, ResultGrid, ResultCheckBox)
  End Sub
  ''' <summary>
  ''' Adds one row to StackPanel for pPlanetID: a grid with a 40-pixel column holding the check box
  ''' and planet symbol, and a star column that later holds the drawn clTransitElement. The check
  ''' box Tag carries the element, and the grid Tag holds the expanded planet id (0 while
  ''' collapsed). For AC, MC, IC and DC nothing is added, and pResultGrid and pResultCheckBox keep
  ''' whatever the caller passed in.
  ''' </summary>
  Private Sub AddPlanetElement(ByVal pPlanetID As Integer, ByRef pResultGrid As Grid, ByRef pResultCheckBox As CheckBox)
    'pResultCheckbox Options Normal Click   /   Reset Click  
    Dim TransitGrid As New Grid
    Dim PlanetCol As New ColumnDefinition()
    Dim ElementCol As New ColumnDefinition()
    Dim TransitCheckBox As New CheckBox
    Dim TraElem As clTransitElement

    ' The element is created unexpanded; no calculation runs until its check box is checked.
    TraElem = New clTransitElement(pPlanetID, Me)

    'AC..DC verhindern /Planetenlistet aufbauen 
    If Not (pPlanetID = mObjects.objID_AC Or pPlanetID = mObjects.objID_MC Or pPlanetID = mObjects.objID_IC Or pPlanetID = mObjects.objID_DC) Then
      PlanetCol.Width = New GridLength(40)
      ElementCol.Width = New GridLength(20, GridUnitType.Star)
      TransitGrid.ColumnDefinitions.Add(PlanetCol)
      TransitGrid.ColumnDefinitions.Add(ElementCol)
      TransitCheckBox.Margin = New System.Windows.Thickness(0, 5, 0, 0)
      TransitGrid.Children.Add(TransitCheckBox)
      System.Windows.Controls.Grid.SetColumn(TransitCheckBox, 0)
      Dim PlanetSymbol As New UCSymbol(mObjects.Ext2GraphicID(pPlanetID), 20, 20, 1.5, "", mObjects.getName(pPlanetID), 1, New SolidColorBrush(_BackgroundColor), New SolidColorBrush(mGrafikConf.ColorPlanets))
      PlanetSymbol.Margin = New System.Windows.Thickness(15, 0, 0, 0)
      TransitCheckBox.Tag = TraElem
      ' Grid Tag 0 means collapsed; Redraw and IsPlanetExpanded read this value.
      TransitGrid.Tag = 0
      TransitGrid.Children.Add(PlanetSymbol)
      System.Windows.Controls.Grid.SetColumn(PlanetSymbol, 0)

      If _PrinterMode Then TransitCheckBox.Visibility = Windows.Visibility.Hidden
      ' The eclipse row cannot be checked when 28 days span fewer than 40 pixels. With 920 pixels,
      ' a 700-day period gives 920 / 25 = 36.8 and disables it, while 365 days give about 70.6 and
      ' leave it enabled.
      If pPlanetID = mObjects.objID_Eclipse And _NettoDrawLength / (_Periode / 28) < 40 Then
        TransitCheckBox.IsEnabled = False
      End If

      ' For the star clock type, the moon row can only be checked for periods of at most 31 days.
      If _Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum And pPlanetID = mObjects.objID_Mond Then
        If _Periode > 31 Then
          TransitCheckBox.IsEnabled = False
        End If
      End If

      StackPanel.Children.Add(TransitGrid)
      pResultGrid = TransitGrid
      pResultCheckBox = TransitCheckBox
      ' The handlers are attached last, so a caller's later IsChecked = True runs
      ' SelectPlanetTransites and expands the row.
      AddHandler TransitCheckBox.Checked, AddressOf SelectPlanetTransites
      AddHandler TransitCheckBox.Unchecked, AddressOf SelectPlanetTransites
    End If

  End Sub
  ''' <summary>
  ''' Collapses or expands a row when its check box changes. Unchecking removes the element from the
  ''' grid but keeps it in the check box Tag for the next expansion. It also resets the grid Tag to
  ''' 0, so Redraw treats the row as collapsed.
  ''' </summary>
  Private Sub SelectPlanetTransites(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    If Not sender Is Nothing Then
      Dim clickedPlanet As CheckBox = sender
      Dim tmpGrid As Grid = clickedPlanet.Parent
      Dim tmpTransitElement As clTransitElement
      If clickedPlanet.IsChecked = Not True Then
        If Not clickedPlanet.Tag Is Nothing Then
          tmpTransitElement = clickedPlanet.Tag
          tmpGrid.Children.Remove(tmpTransitElement)
          clickedPlanet.Margin = New Thickness(0, 3, 0, 0)
        End If
        tmpGrid.Tag = 0
      Else
        ' Checking always recalculates and redraws the element, so the current period and
        ' direction are used even for an element that was shown before.
        CalculateAndExpandPlanet(tmpGrid, clickedPlanet)
      End If
    End If
  End Sub
  ''' <summary>
  ''' Runs the calculation that matches the period type, then sizes and draws the element. It puts
  ''' the element into column 1 of the row grid and records its planet id in the grid Tag.
  ''' </summary>
  Private Sub CalculateAndExpandPlanet(ByVal Grd As Grid, ByVal chkPlanet As CheckBox)
    Dim PlanetElement As clTransitElement
    If chkPlanet.Tag Is Nothing Then
      MessageBox.Show("PlanetElement not defined", "Fehler in CalculateAndExpandPlanet")
      Exit Sub
    Else
      PlanetElement = chkPlanet.Tag
    End If

    Me.Cursor = Cursors.Wait
    If _Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
      PlanetElement.CalcPeriodSternenuhr(PlanetElement.PlanetID)
    Else
      PlanetElement.CalcPeriodTransites(PlanetElement.PlanetID)
    End If
    Me.Cursor = Cursors.Arrow

    ' The width is the drawing width plus the 20-pixel scale offset, because every x position
    ' drawn inside the element is shifted by 20.
    PlanetElement.Width = _NettoDrawLength + FixedScalaOffset

    ' DrawTransites sets the element's Height from the row count the calculation produced, so it
    ' must run after the calculation.
    PlanetElement.DrawTransites()
    PlanetElement.HorizontalAlignment = HorizontalAlignment.Left

    Grd.Tag = PlanetElement.PlanetID
    Grd.Children.Add(PlanetElement)
    System.Windows.Controls.Grid.SetColumn(PlanetElement, 1)
    ' The check box is moved to the vertical middle of the element. With two aspect rows the
    ' height is 30 + 2 * 25 + 15 = 95 and the top margin is 42.5.
    chkPlanet.Margin = New Thickness(0, (PlanetElement.Height / 2) - 5, 0, 0)
  End Sub
#End Region

#Region "HEADER BUTTONS"
  ''' <summary>
  ''' Zoom in shortens the period to two thirds, keeps the start date and never goes below one day;
  ''' 365 days become about 243.3.
  ''' </summary>
  Private Sub comZoomPlus_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comZoomPlus.Click
    '=============================================================================
    _Periode /= 1.5
    If _Periode < 1 Then
      _Periode = 1 '1 Tage 
    End If
    Redraw()
  End Sub
  ''' <summary>
  ''' Zoom out lengthens the period by half, capped at 36500 days.
  ''' </summary>
  Private Sub comZoomMinus_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comZoomMinus.Click
    '=============================================================================
    _Periode *= 1.5
    If _Periode > (365 * 100) Then
      _Periode = (365 * 100)
    End If
    Redraw()
  End Sub
  ''' <summary>
  ''' Shifts the start by half a period and keeps the length; the right shift below mirrors it.
  ''' </summary>
  Private Sub comPeriodShiftLeft_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comPeriodShiftLeft.Click
    '=============================================================================
    _PeriodeStart -= _Periode / 2
    Redraw()
  End Sub
  Private Sub comPeriodShiftRight_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comPeriodShiftRight.Click
    '=============================================================================
    _PeriodeStart += _Periode / 2
    Redraw()
  End Sub
  ''' <summary>
  ''' Rebuilds the view for the current period: it clears the header, records expanded rows from
  ''' their grid Tags, removes all rows, recomputes the drawing width, redraws the header and
  ''' re-adds the rows. Expanded rows are checked again, which recalculates them. If such a row's
  ''' box is now disabled, its grid Tag keeps the planet id and a tooltip explains why, so a later
  ''' redraw that enables it re-expands it.
  ''' </summary>
  Private Sub Redraw()
    '========================================================
    Dim tmpGrid As New Grid
    Dim tmpCheckBox As New CheckBox
    ' Indexed by object id up to maxObjectExtended, the range of ids stored in grid Tags.
    Dim tmpChecked(mObjects.maxObjectExtended) As Boolean 'Vorheriger Zustand merken und Elemente löschen

    ' Before Loaded, zoom, shift, date and direction changes rebuild nothing.
    If Not _FormLoaded Then Exit Sub
    While CanvasHeader.Children.Count > 0
      CanvasHeader.Children.Remove(CanvasHeader.Children(0))
    End While
    While StackPanel.Children.Count > 0
      ' Each StackPanel child is a row grid from AddPlanetElement; a Tag above 0 is the id of an
      ' expanded or remembered planet.
      tmpGrid = StackPanel.Children(0)
      If tmpGrid.Tag > 0 Then tmpChecked(tmpGrid.Tag) = True
      StackPanel.Children.Remove(StackPanel.Children(0))
    End While

    _NettoDrawLength = Me.Width - FixedColumnLeft - FixedColumnRight - FixedScalaOffset
    DrawHeader()

    Dim i As Integer
    For i = 1 To mObjects.objID_PointOfFortune - 1 'Bis einschließlich PoF
      If mObjects.isObjectAvailable(i) Then
        ' The ByRef arguments return the new row. For AC, MC, IC and DC they still hold the
        ' previous row, but no grid Tag ever carries those ids, so tmpChecked is never set for
        ' them.
        AddPlanetElement(i, tmpGrid, tmpCheckBox)
        If tmpChecked(i) Then
          If tmpCheckBox.IsEnabled Then
            tmpCheckBox.IsChecked = True
          Else
            tmpGrid.Tag = i
            tmpCheckBox.ToolTip = mTexts.Txt(mTexts.eTxt.MsgPeriodTooLong)
          End If
        End If
      End If
    Next
    i = mObjects.objID_Eclipse
    AddPlanetElement(i, tmpGrid, tmpCheckBox)
    If tmpChecked(i) Then
      If tmpCheckBox.IsEnabled Then
        tmpCheckBox.IsChecked = True
      Else
        tmpGrid.Tag = i
        tmpCheckBox.ToolTip = mTexts.Txt(mTexts.eTxt.MsgPeriodTooLong)
      End If
    End If

    'Letzter Element Sternenuhr 
    If _Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
      AddPlanetElement(mObjects.objID_Entfernung, tmpGrid, tmpCheckBox)
      If tmpChecked(mObjects.objID_Entfernung) Then
        If tmpCheckBox.IsEnabled Then
          tmpCheckBox.IsChecked = True
        Else
          tmpGrid.Tag = mObjects.objID_Entfernung
          tmpCheckBox.ToolTip = mTexts.Txt(mTexts.eTxt.MsgPeriodTooLong)
        End If
      End If
    End If

    ' The date box is refreshed to the start, which may have been shifted.
    _tmpDat.JD = _PeriodeStart
    _tmpDat.CalcCaldat()
    TextBoxDate.Text = _tmpDat.StrDate(True, False)
  End Sub
  ''' <summary>
  ''' Redraws at the current size.
  ''' </summary>
  Friend Sub RedrawPeriodGrafik()
    Redraw()
  End Sub
  ''' <summary>
  ''' Takes the new size first, so _NettoDrawLength in Redraw follows it.
  ''' </summary>
  Friend Sub RedrawPeriodGrafik(ByVal pWidth As Single, ByVal pHeight As Single)
    '=============================================================================
    Me.Height = pHeight
    Me.Width = pWidth
    Redraw()
  End Sub
#End Region

#Region "HEADER MOUSE CURSOR ON HEADER"
  ''' <summary>
  ''' The date line is shown only while the mouse is over the header, and only on screen.
  ''' </summary>
  Private Sub CanvasHeader_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasHeader.MouseEnter
    If Not _PrinterMode Then
      CanvasHeader.Children.Add(_SkalaLine)
    End If
  End Sub
  Private Sub CanvasHeader_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasHeader.MouseLeave
    If Not _PrinterMode Then
      CanvasHeader.Children.Remove(_SkalaLine)
    End If
  End Sub
  Friend _PrinterMode As Boolean
  Friend _tmpDat As New clDateTime
  ''' <summary>
  ''' The single violet line that follows the mouse; it is added and removed rather than recreated.
  ''' </summary>
  Friend _SkalaLine As New Line 'ActDatum (Date) Position auf Skale Sichtbar machen 
  Friend _TextDescriptions As Boolean
  ''' <summary>
  ''' Accumulates the Height of every drawn element; the print constructor compares it with the
  ''' available height.
  ''' </summary>
  Friend _TotalHeight As Single
  Friend ExceedsPrintArea As Boolean
  ''' <summary>
  ''' X positions inside an element, already including the 20-pixel offset, where DrawTransites
  ''' draws grey vertical lines; DrawHeader clears and refills the list.
  ''' </summary>
  Friend VertikalScalaList As New List(Of Single)
  Private Sub CanvasHeader_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasHeader.MouseMove
    '=============================================================================
    If Not _PrinterMode Then
      Dim Position As Point
      Position = Mouse.GetPosition(CanvasHeader)
      ' The mouse x is converted back to a Julian day with the inverse of the drawing formula.
      ' With 920 pixels and 365 days, x = 480 gives (480 - 20) * 365 / 920 = 182.5 days after the
      ' start.
      _tmpDat.JD = _PeriodeStart + ((Position.X - 20) * _Periode / _NettoDrawLength)
      _tmpDat.CalcCaldat()
      TextBoxActDate.Text = _tmpDat.StrDate(True, False)
      _SkalaLine.X1 = Position.X
      _SkalaLine.Y1 = 1
      _SkalaLine.X2 = Position.X
      _SkalaLine.Y2 = Me.Height
      _SkalaLine.Stroke = Brushes.Violet
      _SkalaLine.StrokeThickness = 1
    End If
  End Sub
#End Region

#Region "GET CHECKED NODE STATUS"
  ''' <summary>
  ''' Returns True when any row grid's Tag equals pPlanetID, meaning that planet's row is expanded
  ''' or kept for re-expansion by Redraw. A match ends the loop by pushing i past the count.
  ''' </summary>
  Public Function IsPlanetExpanded(ByRef pPlanetID As Integer) As Boolean
    '=============================================================================
    Dim i As Integer
    Dim blnIsExpaded As Boolean = False
    While i < StackPanel.Children.Count
      If CType(StackPanel.Children(i), Grid).Tag = pPlanetID Then
        blnIsExpaded = True
        i = StackPanel.Children.Count + 1
      Else
        i += 1
      End If
    End While
    Return blnIsExpaded
  End Function
#End Region

#Region "CLOSE BUTTON"
  ''' <summary>
  ''' Stores the current period length and start as the defaults the screen constructor reads next
  ''' time.
  ''' </summary>
  Private Sub comClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comClose.Click
    '=============================================================================
    mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ZtrDefaultPeriode, _Periode, False)
    mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ZtrDefaultStart, _PeriodeStart, True)
  End Sub
#End Region

#Region "Key EVENT AND RADIO BUTTONS"
  Private Sub TextBoxDate_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxDate.KeyDown
    '==========================================================
    Dim clsDatum As clDateTime
    ' Enter applies the typed date as the new start; an unreadable date only shows a message and
    ' leaves the period unchanged.
    If e.Key = Key.Enter Then 'Return
      clsDatum = New clDateTime
      If Not clsDatum.DateTimeIsDateString(TextBoxDate.Text) Then
        MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidDateFormat), mTexts.Txt(mTexts.eTxt.Head_Datainput))
        Exit Sub
      End If
      ' The start becomes clsDatum's Julian day after CalcJD; the period length is kept.
      clsDatum.CalcJD()
      _PeriodeStart = clsDatum.JD
      Redraw()
    End If
  End Sub

  ''' <summary>
  ''' Sets forward direction on the scale date, the mouse date and the horoscope date, then
  ''' rebuilds. Through Redraw, expanded rows are recalculated with the new direction.
  ''' </summary>
  Private Sub RadioButtonDirekt_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonDirekt.Checked
    '=============================================================================
    If Not _Horoskop Is Nothing Then
      _DateTime.ProgressionRichtung = 1 'Darstellungsrichtung 
      _tmpDat.ProgressionRichtung = 1 'Berechnungsrichtung 
      _Horoskop.DateTime.ProgressionRichtung = 1
      Redraw()
    End If
  End Sub
  ''' <summary>
  ''' Same as the forward handler, with direction -1.
  ''' </summary>
  Private Sub RadioButtonRegressiv_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonRegressiv.Checked
    '=============================================================================
    If Not _Horoskop Is Nothing Then
      _DateTime.ProgressionRichtung = -1
      _tmpDat.ProgressionRichtung = -1
      _Horoskop.DateTime.ProgressionRichtung = -1
      Redraw()
    End If
  End Sub
#End Region

#Region "HELP SYSTEM"
  ''' <summary>
  ''' Marks the control as loaded, which enables Redraw.
  ''' </summary>
  Private Sub UCTimePeriod_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    '==========================================================
    _FormLoaded = True
  End Sub
  ''' <summary>
  ''' F1 opens help topic 11000.
  ''' </summary>
  Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
    '=======================================================================
    If e.Key = Key.F1 Then
      mHelpProvider.HelpCall("11000")
    End If
  End Sub
#End Region

#Region "TRANSIT ELEMENT"
  'The class that stores the Transit Element information
  'So the TR can be drawed 
  Friend Class clTransitElement
    Inherits Canvas

    ''' <summary>
    ''' One entry in a transit list. For signs, houses and aspects, JDBegin and JDEnd bound the
    ''' span, and ValueID is the sign number, house number or aspect id. For direction changes only
    ''' ValueID (1 or -1) and JDExact are set. An aspect's JDExact is its interpolated exact time, 0
    ''' while none has been found. Eclipse entries have JDBegin 0 and carry a value from the eclipse
    ''' search in JDEnd.
    ''' </summary>
    Private Structure ListElement
      Public PlanetID As Integer
      Public ValueID As Integer         'Aspektnummer
      Public ValueIDPrev As Integer     'Aspektnummer vor vorherigen Aspekt
      Public JDBegin As Double
      Public JDEnd As Double
      Public JDExact As Double
    End Structure
    ''' <summary>
    ''' Vertical spacing of the aspect rows inside the element, in pixels.
    ''' </summary>
    Private Const TransitPlanetHeight As Integer = 25
    ''' <summary>
    ''' The four lists are cleared and filled by CalcPeriodTransites or CalcPeriodSternenuhr and
    ''' read by DrawTransites.
    ''' </summary>
    Private TraListRichtung As New List(Of ListElement)
    Private TraListZeichen As New List(Of ListElement)
    Private TraListHaus As New List(Of ListElement)
    Private TraListAspekt As New List(Of ListElement)
    Friend PlanetID As Integer
    ''' <summary>
    ''' Supplies the period, drawing width, horoscope and VertikalScalaList. The element reads them
    ''' when it calculates and draws, so it must be recalculated and redrawn after they change.
    ''' </summary>
    Private _Parent As UCTimePeriod
    ''' <summary>
    ''' Number of aspect rows; DrawTransites sizes the element as 30 + rows * 25 + 15.
    ''' </summary>
    Private _AnzPlanetenAspekte As Integer 'Bezug zu aPlaAspektY, lfd. Nummer
    ''' <summary>
    ''' Row number per object id (0 means no row); an aspect with that object is drawn at y = row *
    ''' 25 + 30.
    ''' </summary>
    Private _aPlaAspektY(mObjects.maxObjectExtended) As Integer 'Höhenstaffelung um Planeten zu zählen 

    ''' <summary>
    ''' Stores only the id and the parent; the lists stay empty until a Calc method runs.
    ''' </summary>
    Friend Sub New(ByVal pPlanetID As Integer, ByVal pParent As UCTimePeriod)
      MyBase.New()
      PlanetID = pPlanetID
      _Parent = pParent
    End Sub

#Region "DRAW TRANSITES"
    ''' <summary>
    ''' Draws the element from the lists of the last calculation. It draws the frame and the
    ''' vertical lines from the header, then signs at y 5, houses at y 15, direction changes at y
    ''' 25, and one line per aspect object from y 55. X positions use the header's formula plus 20.
    ''' Every call adds the element's Height to the parent's _TotalHeight.
    ''' </summary>
    Friend Sub DrawTransites()
      '=========================
      Dim myPath As Path
      Dim tmpTraXBegin As Single
      Dim tmpTraXEnd As Single
      Dim tmpTraY As Single
      Dim tmpLE As ListElement
      Dim tmpDate As New clDateTime
      Dim tmpUCS As UCSymbol
      Dim tmpLab As Label
      Dim tmpStr As String
      Dim pHoroskop As clhoroskop
      Dim LastPlanetGroupID As Integer
      Dim PlanetGroupLineAnz As Integer 'Anzahl Linien Gruppiert 

      Me.Children.Clear()
      ' Nothing is drawn for a horoscope that fails CheckHoroskop; the children have already been
      ' cleared.
      If Not _Parent._Horoskop.CheckHoroskop("UCTimePeriod.DrawTransites") Then Exit Sub
      ' Houses and eclipse house numbers refer to the reference horoscope, except for the star
      ' clock type, which uses its own.
      If _Parent._Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
        pHoroskop = _Parent._Horoskop
      Else
        pHoroskop = _Parent._Horoskop.RefHoroskopList(0).RefHoroskop
      End If
      If Me.PlanetID = mObjects.objID_Entfernung Then
        ' The distance diagram has a fixed height of 220.
        Me.Height = 220
      Else
        Me.Height = 30 + (_AnzPlanetenAspekte * TransitPlanetHeight) + 15
      End If
      'BOX AND LINE SHIFTING 5 PIXEL UP
      myPath = DrawBox(Me.Width, Me.Height - 5, Brushes.Black, Brushes.Transparent, 2)
      ' The frame starts 5 pixels down, leaving room above the first row.
      myPath.Margin = New Thickness(0, 5, 0, 0)
      Me.Children.Add(myPath)

      'Zeilensprung unten
      For i As Integer = 0 To _Parent.VertikalScalaList.Count - 1
        ' A zero-width box is a vertical line: one per header boundary, from y 10 to 2 pixels
        ' above the bottom.
        myPath = DrawBox(0, Me.Height - 12, Brushes.LightGray, Brushes.Gray, 1)
        myPath.Margin = New Thickness(_Parent.VertikalScalaList(i), 10, 0, 0)
        Me.Children.Add(myPath)
      Next
      ' _TotalHeight grows on every call, including for the distance diagram.
      _Parent._TotalHeight += Me.Height


      If PlanetID = mObjects.objID_Entfernung Then
        Call DrawEntfernung() 'Vector Height/ Distance 
        Exit Sub
      End If

      'Zeichenliste der Zeichen
      '============================
      For i As Integer = 0 To TraListZeichen.Count - 1
        ' Sign blocks take their x from the JDs and their fill from the sign number. Each gets a
        ' sign symbol whose id counts up from symbolID_TKWidder for sign 1.
        tmpLE = TraListZeichen.Item(i)
        tmpTraXBegin = (tmpLE.JDBegin - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
        tmpTraXEnd = (tmpLE.JDEnd - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
        myPath = DrawBox(tmpTraXEnd - tmpTraXBegin, 10, Brushes.Black, mGrafikConf.ZoFillColor(tmpLE.ValueID))
        myPath.Margin = New Thickness(tmpTraXBegin + 20, 5, 0, 0)
        myPath.ToolTip = mTierkreis.TkzName(tmpLE.ValueID)
        Me.Children.Add(myPath)
        Dim tmpImg As New UCSymbol(tmpLE.ValueID + UCSymbol.symbolID_TKWidder - 1, 10, 10, 1, "", myPath.ToolTip, 0, Brushes.Transparent, Brushes.Black)
        tmpImg.Margin = New Thickness(tmpTraXBegin + 20 + 2, 5, 0, 0)
        Me.Children.Add(tmpImg)
        ' Date labels are written only when text descriptions are on, for every block but the
        ' first (which begins at the period start), and only for blocks wider than 40 pixels.
        If _Parent._TextDescriptions And i > 0 And (tmpTraXEnd - tmpTraXBegin) > 40 Then
          Me.Children.Add(DateLabel(tmpTraXBegin + 20 + 2 + 14, 4, tmpLE.JDBegin))
        End If
        tmpTraXBegin = tmpTraXEnd
      Next

      'Zeichenliste der Häuser
      '=========================  
      If pHoroskop.HouseSystem >= 0 And Not pHoroskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
        ' The house row is drawn only when the horoscope has a house system (HouseSystem >= 0) and
        ' the type is not star clock.
        For i As Integer = 0 To TraListHaus.Count - 1
          tmpLE = TraListHaus.Item(i)
          tmpTraXBegin = (tmpLE.JDBegin - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
          tmpTraXEnd = (tmpLE.JDEnd - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
          myPath = DrawBox(tmpTraXEnd - tmpTraXBegin, 10, Brushes.Black, Brushes.Transparent, 1)
          myPath.Margin = New Thickness(tmpTraXBegin + 20, 15, 0, 0)
          Me.Children.Add(myPath)
          If tmpTraXEnd - tmpTraXBegin >= 20 Then
            Dim tmpH As New Label
            tmpH.Content = String.Concat("H", tmpLE.ValueID)
            tmpH.FontSize = 10
            tmpH.Padding = New Thickness(0)
            tmpH.Margin = New Thickness(tmpTraXBegin + 20 + 2, 14, 0, 0)
            Me.Children.Add(tmpH)
            If _Parent._TextDescriptions And i > 0 And (tmpTraXEnd - tmpTraXBegin) > 60 Then
              Me.Children.Add(DateLabel(tmpTraXBegin + (20) + (20), 14.5, tmpLE.JDBegin))
            End If
          End If
        Next
      End If

      'Zeichenliste der Richtung
      '===========================
      For i As Integer = 0 To TraListRichtung.Count - 1
        tmpLE = TraListRichtung.Item(i)
        Dim tmpImgIdx As Integer
        ' The direction symbol is 81 for forward (ValueID 1) and 80 otherwise. It is placed at the
        ' change time with that date as tooltip; the first entry always lies at the period start.
        If tmpLE.ValueID = 1 Then
          tmpImgIdx = 81
        Else
          tmpImgIdx = 80
        End If
        tmpDate.JD = tmpLE.JDExact
        tmpDate.CalcCaldat()
        tmpStr = tmpDate.StrDate(True, False)
        tmpTraXBegin = (tmpLE.JDExact - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
        tmpUCS = New UCSymbol(tmpImgIdx, 12.5, 12.5, 1, "", tmpStr, 1, Brushes.Transparent, Brushes.Black)
        tmpUCS.Margin = New Thickness(tmpTraXBegin + 20, 25, 0, 0)
        Me.Children.Add(tmpUCS)
        ' A date label needs 60 pixels up to the right edge and is skipped for the first entry.
        If _Parent._TextDescriptions And i > 0 And (Me.Width - tmpTraXBegin) > 60 Then
          Me.Children.Add(DateLabel(tmpTraXBegin + 20 + 16, 25, tmpLE.JDExact))
        End If
      Next

      'Liste der Aspekte 
      '==================
      For i As Integer = 0 To TraListAspekt.Count - 1
        ' tmpLE is a copy of the structure in the list, so extending an open aspect (JDEnd 0) to
        ' the period end affects only this drawing.
        tmpLE = TraListAspekt.Item(i)
        If tmpLE.JDBegin > 0 And tmpLE.JDEnd = 0 Then tmpLE.JDEnd = _Parent._PeriodeStart + _Parent._Periode
        'Zeillenwechsel erkennen 
        If Not tmpLE.PlanetID = LastPlanetGroupID Then
          PlanetGroupLineAnz += 1
          LastPlanetGroupID = tmpLE.PlanetID
        End If

        'Verwendung als HintText und Position für letzen Aspekt
        If tmpLE.JDExact <> 0 Then
          tmpDate.JD = tmpLE.JDExact
          tmpDate.CalcCaldat()
          tmpStr = mAspekte.AspektName(tmpLE.ValueID) & " " & mObjects.getName(tmpLE.PlanetID) & "; " & tmpDate.StrDate(True, False)
        Else
          tmpStr = mAspekte.AspektName(tmpLE.ValueID) & " " & mObjects.getName(tmpLE.PlanetID)
        End If

        ' The row y comes from the aspect object's row number, so all aspects with the same object
        ' share one row.
        tmpTraY = (_aPlaAspektY(tmpLE.PlanetID) * TransitPlanetHeight) + 30
        ' Only entries with both ends get a 1-pixel bar in the aspect colour; eclipse entries
        ' (JDBegin 0) are placed by their exact time alone.
        If tmpLE.JDBegin > 0 And tmpLE.JDEnd > 0 Then 'Nicht Maximum und Minimum ausserhalb von TransitList
          'Strichliste
          tmpTraXBegin = (tmpLE.JDBegin - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
          tmpTraXEnd = (tmpLE.JDEnd - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
          myPath = DrawBox(tmpTraXEnd - tmpTraXBegin, 1, New SolidColorBrush(mGrafikConf.ColorAspekt(tmpLE.ValueID)), Brushes.Black)
          myPath.Margin = New Thickness(tmpTraXBegin + 20, tmpTraY, 0, 0)
          myPath.ToolTip = tmpStr
          Me.Children.Add(myPath)
        Else
          tmpTraXBegin = (tmpLE.JDExact - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
          tmpTraXEnd = tmpTraXBegin
        End If

        'Strichliste Aspektwert
        Dim tmpBrush As Brush
        ' ValueIDs -32 and -31 get a grey symbol; all others get the aspect colour.
        If Not (tmpLE.ValueID = -32 Or tmpLE.ValueID = -31) Then
          tmpBrush = New SolidColorBrush(mGrafikConf.ColorAspekt(tmpLE.ValueID))
        Else
          tmpBrush = Brushes.Gray
        End If
        ' The aspect symbol id is ValueID + 50.
        tmpUCS = New UCSymbol(tmpLE.ValueID + 50, 12.5, 12.5, 1, "", tmpStr, 1, Brushes.Transparent, tmpBrush)
        ' The symbol is centred over the bar, or over the exact time when there is one. An exact
        ' time at 100 pixels gives a left edge of 100 + 20 - 6.25 = 113.75.
        Dim tmpLeft As Single = tmpTraXBegin + FixedScalaOffset + ((tmpTraXEnd - tmpTraXBegin) / 2) - (12.5 / 2)
        If tmpLE.JDExact > 0 Then tmpLeft = (tmpLE.JDExact - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode + 20 - 6.25
        tmpUCS.Margin = New Thickness(tmpLeft, tmpTraY - (12.5), 0, 0)
        Me.Children.Add(tmpUCS)

        'Planetenliste
        If tmpLE.JDExact > 0 Then
          ' A 2 by 5 black tick marks the exact time on the bar.
          tmpTraXBegin = (tmpLE.JDExact - _Parent._PeriodeStart) * _Parent._NettoDrawLength / _Parent._Periode
          myPath = DrawBox(2, 5, Brushes.Black, Brushes.Black)
          myPath.Margin = New Thickness(tmpTraXBegin - 2 + 20, tmpTraY, 0, 0)
          myPath.ToolTip = tmpStr
          Me.Children.Add(myPath)
        End If

        'Zeichen Eclipse Ende Position
        If tmpLE.ValueID = -32 Or tmpLE.ValueID = -31 Then
          ' For entries -32 and -31, JDEnd is converted to Single and passed where the
          ' calculations pass planet longitudes. The resulting sign symbol sits above the row, and
          ' outside the star clock type a house label sits below it.
          Dim tmpHausNummer As Integer = mHouse.InHouse(pHoroskop, Me.PlanetID, CType(tmpLE.JDEnd, Single), True) 'PlanetHouse 
          Dim tmpZeichenNummer As Integer = mTierkreis.GradToTKZeichenNumber(CType(tmpLE.JDEnd, Single))
          Dim tmpZeichen As New UCSymbol(tmpZeichenNummer + UCSymbol.symbolID_TKWidder - 1, 12, 12, 1, "", mTierkreis.TkzName(tmpZeichenNummer), 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.ColorPlanetsTransit))
          If pHoroskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
            tmpZeichen.Margin = New Thickness(tmpTraXBegin - 5 + 20, tmpTraY - 25, 0, 0)
            Me.Children.Add(tmpZeichen)
          Else
            tmpZeichen.Margin = New Thickness(tmpTraXBegin - 5 + 20, tmpTraY - 30, 0, 0)
            Me.Children.Add(tmpZeichen)
            'House Number 
            tmpLab = New Label
            tmpLab.Padding = New Thickness(0)
            tmpLab.Content = "H" & Format(tmpHausNummer, "0")
            tmpLab.FontSize = 8
            tmpLab.Foreground = New SolidColorBrush(mGrafikConf.ColorPlanetsTransit)
            tmpLab.Margin = New Thickness(tmpTraXBegin - 6 + 20, tmpTraY - 20, 0, 0)
            Me.Children.Add(tmpLab)
          End If
        End If
        'DateLabel Print
        If _Parent._TextDescriptions And (Me.Width - tmpLeft) > 60 And tmpLE.JDExact > 0 Then
          ' Exact dates are labelled only when text descriptions are on and 60 pixels remain to
          ' the right of the symbol.
          Me.Children.Add(DateLabel(tmpLeft + 16, tmpTraY - 12.5, tmpLE.JDExact))
        End If

        'Symbollabel
        Dim tmpUCSmbl As UCSymbol = New UCSymbol(mObjects.Ext2GraphicID(tmpLE.PlanetID), 18.75, 18.75, 1, "", mObjects.getName(tmpLE.PlanetID), 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.ColorPlanetsTransit))
        ' The aspect object's symbol is drawn at the left edge of its row, once per list entry.
        tmpUCSmbl.Margin = New Thickness(2, tmpTraY - 8.333333333333334, 0, 0)
        Me.Children.Add(tmpUCSmbl)
      Next

    End Sub
#End Region

#Region "DRAW LINIE DIAGRAMM DISTANCE PER DAY"
    ''' <summary>
    ''' Draws one coloured curve per object id from objID_Merkur to objID_Pluto. For each day of the
    ''' period, the distance returned by CalculateOnePlanet is scaled between that id's DisMax and
    ''' DisMin entries onto the element height. DisMax, DisMin and PColorArr are indexed by object
    ''' id and have 11 entries, so the ids must stay within 0 to 10.
    ''' </summary>
    Private Sub DrawEntfernung()
      '=========================
      Dim DisMax() As Double = {0, 0, 0, _
                                0.5491, _
                                0.264, _
                                0.373, _
                                3.9488, _
                                7.9934, _
                                17.2879, _
                                28.8075, _
                                28.6873}
      Dim DisMin() As Double = {0, 0, 0, _
                                1.4515, _
                                1.7363, _
                                2.6762, _
                                6.4558, _
                                11.0929, _
                                21.0917, _
                                31.3234, _
                                50.2971}
      Dim PColorArr() As SolidColorBrush = {Brushes.Black, _
                                            Brushes.Black, _
                                            Brushes.Black, _
                                            Brushes.Black, _
                                            Brushes.Blue, _
                                            Brushes.Red, _
                                            Brushes.Green, _
                                            Brushes.Violet, _
                                            Brushes.DarkOrange, _
                                            Brushes.DarkMagenta, _
                                            Brushes.Goldenrod}
      Dim tmpVekt As Double
      Dim tmpDist As Double
      Dim tmpPicX As Single
      Dim tmpPicY As Single
      Dim tmpPicXOld As Single
      Dim tmpPicYOld As Single
      Dim tmpSym As Single
      Dim UCSmbl As UCSymbol
      ' A Radix horoscope with the control's zodiac serves only as the context for
      ' CalculateOnePlanet.
      Dim HoroRadix As New clhoroskop(clhoroskop.eHoroskopType.Radix)
      Dim tmpLab As Label

      HoroRadix.Zodiac = _Parent._Horoskop.Zodiac

      For tmpPlanetID As Integer = mObjects.objID_Merkur To mObjects.objID_Pluto
        ' Steps one day at a time; the loop value is a Julian day.
        For tmpJD As Double = _Parent._PeriodeStart To _Parent._PeriodeStart + _Parent._Periode
          mPlaneten.CalculateOnePlanet(tmpPlanetID, tmpJD, HoroRadix, tmpVekt, tmpDist)
          ' x runs from 21 at the period start to Width - 2 at its end.
          tmpPicX = CType((tmpJD - _Parent._PeriodeStart) / _Parent._Periode * (Me.Width - FixedScalaOffset - 3) + FixedScalaOffset + 1, Single)
          ' The distance is mapped linearly and then flipped by the next line, so a value equal to
          ' DisMax ends at y = Height - 4 and DisMin at y = 4.
          tmpPicY = CType((Me.Height - 8) * ((tmpDist - DisMax(tmpPlanetID)) / (DisMin(tmpPlanetID) - DisMax(tmpPlanetID))) + 4 + 0, Single)
          tmpPicY = Me.Height - tmpPicY
          ' The first day of each planet only sets the previous point, so no segment joins two
          ' planets' curves.
          If tmpJD > _Parent._PeriodeStart Then
            Dim myLiniePlanDist As New Line
            'Achse +
            myLiniePlanDist.X1 = tmpPicXOld
            myLiniePlanDist.Y1 = tmpPicYOld
            myLiniePlanDist.X2 = tmpPicX
            myLiniePlanDist.Y2 = tmpPicY
            myLiniePlanDist.Stroke = PColorArr(tmpPlanetID)
            myLiniePlanDist.StrokeThickness = 2
            myLiniePlanDist.ToolTip = String.Concat(mObjects.getName(tmpPlanetID), ": ", Format(tmpDist, "#.#####"))
            Me.Children.Add(myLiniePlanDist)
            ' Each planet gets one symbol, at the first point whose x exceeds 25 * (id - 2).
            ' Setting tmpSym to Me.Width then blocks further symbols until it is reset for the
            ' next planet, which staggers the symbols by id.
            If tmpPicX - tmpSym > (TransitPlanetHeight * (tmpPlanetID - 2)) Then

              UCSmbl = New UCSymbol(mObjects.Ext2GraphicID(tmpPlanetID), 22.5, 22.5, 1, "", mObjects.getName(tmpPlanetID), 1, Brushes.Transparent, PColorArr(tmpPlanetID))
              UCSmbl.Margin = New Thickness(tmpPicX + 2.5, Math.Max(tmpPicY - (12), 2), 0, 0)
              Me.Children.Add(UCSmbl)
              tmpSym = Me.Width
            End If
          End If
          tmpPicYOld = tmpPicY
          tmpPicXOld = tmpPicX
        Next
        tmpSym = 0
      Next tmpPlanetID

      ' Axis captions: the max text at the top left, the min text at the bottom left.
      tmpLab = New Label
      tmpLab.FontSize = 10
      tmpLab.Padding = New Thickness(0)
      tmpLab.Content = mTexts.Txt(mTexts.eTxt.DiaDistanceMaxShort)
      tmpLab.HorizontalAlignment = Windows.HorizontalAlignment.Left
      tmpLab.Margin = New Thickness(2, 4, 0, 0)
      Me.Children.Add(tmpLab)

      tmpLab = New Label
      tmpLab.FontSize = 10
      tmpLab.Padding = New Thickness(0)
      tmpLab.Content = mTexts.Txt(mTexts.eTxt.DiaDistanceMinShort)
      tmpLab.HorizontalAlignment = Windows.HorizontalAlignment.Left
      tmpLab.Margin = New Thickness(2, Me.Height - 18, 0, 0)
      Me.Children.Add(tmpLab)
    End Sub
#End Region

#Region "DRAW HELPER BOX AND DATE LABLE"
    ''' <summary>
    ''' Returns a closed, filled rectangle of pWidth by pHeight with its top left at the origin, to
    ''' be placed by Margin; a zero width gives the vertical lines used for the scale.
    ''' </summary>
    Private Function DrawBox(ByVal pWidth As Single, ByVal pHeight As Single, _
                             ByVal pStrokeColor As System.Windows.Media.Brush, _
                             ByVal pFillBrush As System.Windows.Media.Brush, _
                             Optional ByVal pThickness As Single = 1) As System.Windows.Shapes.Path
      '================================================================================================================
      'Strichliste hinzufügen 
      Dim reDrawBox As System.Windows.Shapes.Path
      Dim FigureList As New PathFigureCollection 'Geamtgeometrie 
      Dim tmpPath As New PathFigure             'Einzelementgeometrie
      Dim tmpSegRightTop As New LineSegment
      Dim tmpSegRightBottom As New LineSegment
      Dim tmpSegLeftBottom As New LineSegment
      Dim GeometryList As New PathSegmentCollection
      Dim tmpGeometry As New PathGeometry
      Dim myPath As New System.Windows.Shapes.Path
      'Startposition setzen 
      tmpPath.StartPoint = New Point(0, 0) 'hier Drawn Startposition hin  
      tmpSegRightTop.Point = New Point(pWidth, 0)
      tmpSegRightBottom.Point = New Point(pWidth, pHeight)
      tmpSegLeftBottom.Point = New Point(0, pHeight)
      GeometryList.Add(tmpSegRightTop) 'Rechte obere Kante 
      GeometryList.Add(tmpSegRightBottom) 'Rechte untere Kante 
      GeometryList.Add(tmpSegLeftBottom) 'Linke untere Kante 
      tmpPath.Segments = GeometryList 'Inhaltsadd 
      tmpPath.IsClosed = True 'Geschlossen Fill 
      tmpPath.IsFilled = True 'Geschlossen Draw 
      FigureList.Add(tmpPath) 'Inhalt des Einzelpath's an Gesamtpath angeben 
      tmpGeometry.Figures = FigureList 'Übertragung als Eigenschaft 
      myPath.Stroke = pStrokeColor 'Outline 
      myPath.Fill = pFillBrush 'Fill 
      myPath.StrokeThickness = pThickness 'For an exact Pixel 
      myPath.Data = tmpGeometry
      reDrawBox = myPath
      Return reDrawBox
    End Function
    ''' <summary>
    ''' Small date label at (x, y) for a Julian day, formatted by StrDate(False, False).
    ''' </summary>
    Private Function DateLabel(ByVal x As Single, ByVal y As Single, ByVal JD As Double) As Label
      '=======================================================================
      Dim Label As New Label
      Dim tmpClsDatum As New clDateTime
      tmpClsDatum.JD = JD
      tmpClsDatum.CalcCaldat()
      Label.Padding = New Thickness(0)
      Label.FontSize = 9
      Label.Content = tmpClsDatum.StrDate(False, False)
      Label.Foreground = Brushes.Black
      Label.Margin = New Thickness(x, y, 0, 0)
      Label.HorizontalAlignment = Windows.HorizontalAlignment.Left
      Label.VerticalAlignment = Windows.VerticalAlignment.Top
      Return Label
    End Function
#End Region

#Region "TRANSIT CALC"
    ''' <summary>
    ''' Fills the four lists for one moving point, pPlanetID, against the fixed positions of
    ''' pHoroskop. It samples the point's position every LimStep days to find direction changes,
    ''' sign changes and house changes. For each active object it also finds the spans in which an
    ''' active aspect holds, with interpolated exact times. The eclipse id takes a separate path
    ''' that lists only full and new moons.
    ''' </summary>
    Friend Sub CalcPeriodTransites(ByVal pPlanetID As Integer)
      '============================================
      ' For each Spalette von pPlanetID

      Dim Richtung As Integer 'Direct Spalette Location
      Dim LimBeginn As Double
      Dim LimEnd As Double
      Dim LimJD As Double
      Dim LimStep As Single 'Speziell zum Zeichnen der Zeichen 
      Dim tmpLELimBeginn As ListElement
      Dim tmpLELimEnd As ListElement
      Dim tmpLEZei As ListElement
      Dim tmpLEHaus As ListElement
      Dim tmpLEHausBeginn As ListElement
      Dim CheckPlanID As Integer
      Dim pHoroskop As clhoroskop
      Dim LimStart As Double
      Dim LimAktPlanObis As Single
      Dim LimDeviation As Single
      Dim LimDeviationOld As Single
      Dim PrecisionOrbis As Single
      Dim Precision As Single
      Dim tmpAspID As Integer
      Dim tmpLB As ListElement
      Dim Aspectsfound As Boolean

      ' The shared modules are switched to this period's type before any lookup, as in the
      ' constructors.
      mAspekte.AspekteSetHoroskoptyp(_Parent._Horoskop.HoroskopType)
      mPlaneten.SetHoroskopTyp(_Parent._Horoskop.HoroskopType)

      If Not _Parent._Horoskop.CheckHoroskop("UCTimePeriod.CalcPeriodTransites") Then Exit Sub
      ' Fixed positions and aspects come from the reference horoscope, or from this horoscope for
      ' the star clock type.
      If _Parent._Horoskop.HoroskopType = clhoroskop.eHoroskopType.SternenUhrZeitraum Then
        pHoroskop = _Parent._Horoskop
      Else
        pHoroskop = _Parent._Horoskop.RefHoroskopList(0).RefHoroskop
      End If

      TraListRichtung.Clear()
      TraListHaus.Clear()
      TraListZeichen.Clear()
      TraListAspekt.Clear()
      ' Rows are numbered again from 1 on every calculation.
      _AnzPlanetenAspekte = 0

      ' Sampling step in days: 0.5 by default, 2 from objID_Mars upward and 20 from objID_Uranus
      ' upward, which relies on that id order. Direction and progression periods use 100, except 1
      ' for the moon in progressions.
      LimStep = 0.5 'Default  

      If pPlanetID >= mObjects.objID_Mars Then
        LimStep = 2
      End If

      If pPlanetID >= mObjects.objID_Uranus Then
        LimStep = 20
      End If

      If _Parent._Horoskop.HoroskopType = clhoroskop.eHoroskopType.DirektionZeitraum Then
        LimStep = 100
      ElseIf _Parent._Horoskop.HoroskopType = clhoroskop.eHoroskopType.ProgressionZeitraum Then
        LimStep = 100
        'Moon nur einen Tag 
        If PlanetID = mObjects.objID_Mond Then
          LimStep = 1
        End If
      End If

      'Eclipse: Full/ NewMoon  
      '==========================
      If pPlanetID = mObjects.objID_Eclipse Then
        Dim tmpOpposition As Boolean = False
        Dim EclipseBegin As Double = 0
        Dim ActEclipse As Double
        ' The full and new moon rows are reset; they get row numbers in the order they first
        ' occur.
        _aPlaAspektY(mObjects.objID_Vollmond) = 0
        _aPlaAspektY(mObjects.objID_Neumond) = 0
        ' CalcMoonEclipse returns the first full or new moon more than 12 days on, so the search
        ' starts 12 days before the period.
        ActEclipse = _Parent._PeriodeStart - 12
        ' Each CalcMoonEclipse call continues from the previous result. tmpOpposition selects full
        ' or new moon, and EclipseBegin receives the value stored in JDEnd.
        Do While ActEclipse < _Parent._PeriodeStart + _Parent._Periode
          ActEclipse = mPlaneten.CalcMoonEclipse(ActEclipse, 1, True, True, _Parent._Horoskop.Zodiac, tmpOpposition, EclipseBegin)
          ' A result outside the period ends the loop by moving ActEclipse past the end.
          If ActEclipse > _Parent._PeriodeStart And ActEclipse < _Parent._PeriodeStart + _Parent._Periode Then 'Eclipse in Periode 
            Dim ClossestPlanetID As Integer
            If tmpOpposition Then
              ClossestPlanetID = mObjects.objID_Vollmond
            Else
              ClossestPlanetID = mObjects.objID_Neumond
            End If

            tmpLELimEnd = Nothing
            tmpLELimEnd.PlanetID = ClossestPlanetID
            ' With JDBegin 0 the entry gets no bar; DrawTransites places it by JDExact alone.
            tmpLELimEnd.ValueID = ClossestPlanetID - mObjects.objID_Vollmond + 18 - 50
            tmpLELimEnd.JDBegin = 0
            tmpLELimEnd.JDEnd = EclipseBegin
            tmpLELimEnd.JDExact = ActEclipse

            TraListAspekt.Add(tmpLELimEnd)
            If _aPlaAspektY(ClossestPlanetID) = 0 Then
              _AnzPlanetenAspekte += 1
              _aPlaAspektY(ClossestPlanetID) = _AnzPlanetenAspekte
            End If
          Else
            ActEclipse = _Parent._PeriodeStart + _Parent._Periode + 1 'Stop Do While
          End If
        Loop
        ' The eclipse element has no sign, house or direction entries.
        Exit Sub 'Nur Eclipse 
      End If

      'Datenpunkte Planetposition auslesen Richtung Berechnen 
      LimBeginn = mPlaneten.CalculateOnePlanet(pPlanetID, _Parent._PeriodeStart, _Parent._Horoskop)
      LimEnd = mPlaneten.CalculateOnePlanet(pPlanetID, _Parent._PeriodeStart + LimStep, _Parent._Horoskop)
      'Initialisierungsvariablen für Transit und Haussystem vorbereiten 

      tmpLELimEnd = Nothing
      ' The first direction entry is always dated at the period start: forward when CalcSpeed of
      ' the first two samples is 0 or more, backward otherwise.
      If mPlaneten.CalcSpeed(LimEnd, LimBeginn) >= 0 Then
        Richtung = 1
        tmpLELimEnd.ValueID = 1
        tmpLELimEnd.JDExact = _Parent._PeriodeStart
      Else
        Richtung = -1
        tmpLELimEnd.ValueID = -1
        tmpLELimEnd.JDExact = _Parent._PeriodeStart
      End If
      TraListRichtung.Add(tmpLELimEnd)

      tmpLEZei = Nothing
      ' The sign number is Fix(longitude / 30) + 1, so 10 degrees is sign 1 and 45 degrees is sign
      ' 2.
      tmpLEZei.ValueID = CInt(Fix(LimBeginn / 30) + 1)
      tmpLEZei.JDBegin = _Parent._PeriodeStart
      tmpLELimBeginn = tmpLEZei

      tmpLEHaus = Nothing
      ' The house at the start comes from the fixed horoscope's houses for the current longitude.
      tmpLEHaus.ValueID = mHouse.InHouse(pHoroskop, pPlanetID, CType(LimBeginn, Single), True)
      tmpLEHaus.JDBegin = _Parent._PeriodeStart
      tmpLEHausBeginn = tmpLEHaus

      'START => NextPos Calc -Limit 
      For LimJD = _Parent._PeriodeStart + LimStep To _Parent._PeriodeStart + _Parent._Periode Step LimStep
        'Werte Next Position einlesen 
        LimEnd = mPlaneten.CalculateOnePlanet(pPlanetID, LimJD, _Parent._Horoskop)
        ' Each step compares the new sample with the previous one. A change in the sign of
        ' CalcSpeed adds a direction entry dated at the sample where the change is first seen.
        If mPlaneten.CalcSpeed(LimEnd, LimBeginn) >= 0 Then
          If Richtung <= 0 Then
            Richtung = 1
            tmpLELimEnd = Nothing
            tmpLELimEnd.ValueID = 1
            tmpLELimEnd.JDExact = LimJD
            TraListRichtung.Add(tmpLELimEnd)
          End If
        Else
          If Richtung >= 0 Then
            Richtung = -1
            tmpLELimEnd = Nothing
            tmpLELimEnd.ValueID = -1
            tmpLELimEnd.JDExact = LimJD
            TraListRichtung.Add(tmpLELimEnd)
          End If
        End If

        'Zeichenende 
        If Fix(LimBeginn / 30) <> Fix(LimEnd / 30) Then
          ' A new 30-degree block ends the running sign span at this sample and starts the next
          ' one; going from 29.8 to 30.3 degrees closes sign 1 and opens sign 2. The change is
          ' dated up to one step late.
          tmpLEZei = Nothing
          tmpLEZei.ValueID = CInt(Fix(LimEnd / 30) + 1)
          tmpLEZei.JDBegin = LimJD
          tmpLELimBeginn.JDEnd = LimJD
          TraListZeichen.Add(tmpLELimBeginn)
          tmpLELimBeginn = tmpLEZei
        End If

        'JDEnd setzen, FrameBoxList hinzufügen und Bezugsvariablen zurückticken 
        If _Parent._Horoskop.HouseSystem >= 0 Then
          ' House spans are tracked the same way, but only when the horoscope has a house system.
          If mHouse.InHouse(pHoroskop, pPlanetID, CType(LimBeginn, Single), True) <> mHouse.InHouse(pHoroskop, pPlanetID, CType(LimEnd, Single), True) Then
            tmpLEHaus = Nothing 'Haus 
            tmpLEHaus.ValueID = mHouse.InHouse(pHoroskop, pPlanetID, CType(LimEnd, Single), True)
            tmpLEHaus.JDBegin = LimJD
            tmpLEHausBeginn.JDEnd = LimJD
            TraListHaus.Add(tmpLEHausBeginn)
            tmpLEHausBeginn = tmpLEHaus
          End If
        End If

        ' The current sample becomes the previous one for the next step.
        LimBeginn = LimEnd
      Next LimJD

      'LIMENDE: Ende der Periode
      '=============================================
      tmpLELimBeginn.JDEnd = _Parent._PeriodeStart + _Parent._Periode
      ' The open sign span is closed at the period end, and so is the last house span.
      TraListZeichen.Add(tmpLELimBeginn)
      If _Parent._Horoskop.HouseSystem >= 0 Then
        tmpLEHaus.JDEnd = _Parent._PeriodeStart + _Parent._Periode
        TraListHaus.Add(tmpLEHaus)
      End If

      'Für alle Planeten durchrechnen sind Aspekte Vorhanden 
      '=====================================================
      For CheckPlanID = 1 To mObjects.objID_House1 - 1 'Planeten + PoF
        ' Aspect scan: each active object below objID_House1 is compared with the sampled
        ' positions of pPlanetID, while its own position in pHoroskop stays fixed.
        If mPlaneten.IsActive(CheckPlanID) Then
          'Vorbereitungsphase Aufsetzen  
          '==============================
          _aPlaAspektY(CheckPlanID) = 0
          LimBeginn = mPlaneten.CalculateOnePlanet(pPlanetID, _Parent._PeriodeStart, _Parent._Horoskop)
          ' A previous deviation of 100 keeps the first sample from counting as a zero crossing,
          ' unless the orb is 100 degrees or more.
          LimDeviationOld = 100 'Default Orbis 
          ' Aspect id of the open span, 0 while none is open.
          Dim tmpAspPrevID As Integer = 0 ' Vorheriger Aspekt 

          For LimStart = _Parent._PeriodeStart To _Parent._PeriodeStart + _Parent._Periode Step LimStep
            LimEnd = mPlaneten.CalculateOnePlanet(pPlanetID, LimStart, _Parent._Horoskop)
            ' Angular distance between the sampled point and the fixed object. Values above 195
            ' are replaced by 360 minus the value, so 350 becomes 10.
            LimAktPlanObis = CType(Math.Abs(LimEnd - pHoroskop.Planets(CheckPlanID).Length), Single)
            If LimAktPlanObis > 195 Then
              LimAktPlanObis = 360 - LimAktPlanObis
            End If
            Aspectsfound = False
            tmpAspID = 1
            ' The first active aspect id whose angle lies within the orb wins. The orb is the mean
            ' of both objects' orbs times the aspect's percentage. Orbs 10 and 8 at 50 percent
            ' give 4.5, so a distance of 93 matches a 90-degree aspect with deviation 3.
            Do While Not Aspectsfound And tmpAspID <= mAspekte.MaxAspektID
              If mAspekte.AspekteHoroskoptypActive(tmpAspID) Then
                LimDeviation = CType(LimAktPlanObis - (mAspekte.AspekteHoroskoptypWinkel(tmpAspID)), Single)
                PrecisionOrbis = CType((mPlaneten.GetPlanetOrbis(CheckPlanID) + mPlaneten.GetPlanetOrbis(PlanetID)) / 2 * mAspekte.AspekteHoroskoptypOrbisPercent(tmpAspID) / 100, Single)
                If Math.Abs(LimDeviation) <= Math.Abs(PrecisionOrbis) Then Aspectsfound = True
              End If
              If Not Aspectsfound Then
                tmpAspID += 1
              End If
            Loop

            'Aspekt im Horoskop aktiviert und nicht wiederholt
            '=========================
            Dim AspKat As clhoroskop.eAspKat = clhoroskop.eAspKat.Normal
            ' The found aspect is checked against the aspect between the two objects in pHoroskop.
            ' That aspect's type is cleared when its orb exceeds the computed limit or when an
            ' object or the type is inactive. CheckAspektWiederholung then decides from both ids
            ' whether the found aspect is kept.
            If tmpAspID <> 0 Then
              Dim tmpOrbis As Single
              Dim tmpAspType As Integer
              If pHoroskop.Aspects(CheckPlanID, PlanetID, AspKat).AspectType <> 0 Then
                tmpOrbis = pHoroskop.Aspects(CheckPlanID, pPlanetID, AspKat).Orbis
                tmpAspType = pHoroskop.Aspects(CheckPlanID, pPlanetID, AspKat).AspectType
              Else
                tmpOrbis = pHoroskop.Aspects(pPlanetID, CheckPlanID, AspKat).Orbis
                tmpAspType = pHoroskop.Aspects(pPlanetID, CheckPlanID, AspKat).AspectType
              End If
              If CType((mPlaneten.GetPlanetOrbis(pPlanetID, pHoroskop.HoroskopType) + mPlaneten.GetPlanetOrbis(CheckPlanID, pHoroskop.HoroskopType)) / 2 * (mAspekte.AspekteHoroskoptypOrbisPercent(tmpAspType, pHoroskop.HoroskopType) / 100), Single) < tmpOrbis Then
                tmpAspType = 0 'Aspekt nicht aktiviert, aber generell im Horoskop vorhanden
              End If
              If Not mPlaneten.IsActive(PlanetID) Or Not mPlaneten.IsActive(CheckPlanID) Or Not mAspekte.AspekteHoroskoptypActive(tmpAspType) Then
                tmpAspType = 0 'Planetaspekt oder Aspekt in HoroskopTyp nicht aktiviert
              End If
              If Not mAspekte.CheckAspektWiederholung(tmpAspID, tmpAspType, True) Then
                tmpAspID = 0
                Aspectsfound = False
              End If
            End If

            'Zeichnen Liste Aspekte
            '=========================
            If Aspectsfound Then
              ' An aspect id different from the open span's closes that span at this sample and
              ' opens a new one; the object gets a row number with its first aspect.
              If tmpAspID <> tmpAspPrevID Then
                'Start einlesen 
                If tmpAspPrevID <> 0 Then
                  tmpLB.JDEnd = LimStart
                  TraListAspekt.Add(tmpLB)
                End If
                tmpLB = Nothing
                tmpLB.PlanetID = CheckPlanID
                tmpLB.ValueID = tmpAspID
                tmpLB.JDBegin = LimStart
                tmpLB.JDEnd = 0 'vorläufig keinen Ort bekannt 
                tmpLB.JDExact = 0 'Ist noch kein Wert bekannt 
                If _aPlaAspektY(CheckPlanID) = 0 Then
                  _AnzPlanetenAspekte += 1
                  _aPlaAspektY(CheckPlanID) = _AnzPlanetenAspekte
                End If
                tmpAspPrevID = tmpAspID
              End If

              ' For a conjunction, the deviation is replaced by the signed difference of the two
              ' longitudes, wrapped into -195 to 195, so its sign shows on which side of the
              ' object the point lies.
              If tmpAspID = eAspektIDs.Konjunktion Then
                LimDeviation = CType(LimEnd - pHoroskop.Planets(CheckPlanID).Length, Single)
                If LimDeviation > 195 Then
                  LimDeviation -= 360
                End If
                If LimDeviation < -195 Then
                  LimDeviation += 360
                End If
              End If

              ' A sign change between the previous and current deviation, with the previous one
              ' inside the orb, is an exact hit between the two samples. A second hit in the same
              ' span closes it here and opens a new one, so each bar carries at most one exact
              ' time.
              If ((LimDeviationOld >= 0 And LimDeviation < 0) Or (LimDeviationOld <= 0 And LimDeviation > 0)) And Math.Abs(LimDeviationOld) <= PrecisionOrbis Then 'nulldurchgangstest im Orbisbereich
                If tmpLB.JDExact <> 0 Then  ' Not First Search 
                  tmpLB.JDEnd = LimStart
                  TraListAspekt.Add(tmpLB)
                  tmpLB = Nothing
                  tmpLB.PlanetID = CheckPlanID
                  tmpLB.ValueID = tmpAspID
                  tmpLB.JDBegin = LimStart
                  tmpLB.JDEnd = 0 'vorläufig keinen Ort bekannt 
                End If
                ' Linear interpolation: with step 2, a previous deviation of 0.6 and a current one
                ' of -0.2, Precision = 2 / 0.8 * 0.6 = 1.5, so the exact time lies 0.5 days before
                ' this sample.
                Precision = LimStep / (Math.Abs(LimDeviation) + Math.Abs(LimDeviationOld)) * Math.Abs(LimDeviationOld)
                tmpLB.JDExact = LimStart - LimStep + Precision
              End If
            Else
              ' When a sample has no aspect, any open span is closed at that sample.
              If tmpAspPrevID <> 0 Then
                tmpLB.JDEnd = LimStart
                TraListAspekt.Add(tmpLB)
                tmpLB = Nothing
                tmpAspPrevID = 0
              End If
            End If

            'Actuelle Positionen Update
            LimDeviationOld = LimDeviation
            LimBeginn = LimEnd
          Next LimStart
        End If
        ' A span still open after the last sample is closed at the period end.
        If tmpLB.JDEnd = 0 And tmpLB.PlanetID > 0 Then
          tmpLB.JDEnd = _Parent._PeriodeStart + _Parent._Periode
          TraListAspekt.Add(tmpLB)
          tmpLB = Nothing
        End If
      Next CheckPlanID
    End Sub
    ''' <summary>
    ''' Star clock variant. Direction and sign changes are found as in CalcPeriodTransites, with a
    ''' fixed half-day step and no houses, but aspects are between moving positions. At each step
    ''' the control's own horoscope is recalculated for that date, and pPlanetID is compared with
    ''' every other active object. Each object keeps its own open span and previous deviation. The
    ''' distance id needs no calculation, and the eclipse id is handed to CalcPeriodTransites.
    ''' </summary>
    Friend Sub CalcPeriodSternenuhr(ByVal pPlanetID As Integer)
      '==========================================
      ' For each Spalette von pPlanetID

      Dim Richtung As Integer 'Direct Spalette Location
      Dim LimBeginn As Double
      Dim LimEnd As Double
      Dim LimJD As Double
      Dim LimStep As Single 'Speziell zum Zeichnen der Zeichen 
      Dim tmpLELimBeginn As ListElement
      Dim tmpLELimEnd As ListElement
      Dim tmpLEZei As ListElement
      Dim pHoroskop As clhoroskop
      Dim CheckPlanID As Integer
      Dim tmpLineNo As Integer

      If pPlanetID = mObjects.objID_Entfernung Then
        Exit Sub
      End If

      mAspekte.AspekteSetHoroskoptyp(_Parent._Horoskop.HoroskopType)
      mPlaneten.SetHoroskopTyp(_Parent._Horoskop.HoroskopType)

      ' If CheckHoroskop fails, nothing is calculated and the lists keep their previous content.
      If _Parent._Horoskop.CheckHoroskop("UCTimePeriod.CalcPeriodTransites") Then
        pHoroskop = _Parent._Horoskop

        TraListRichtung.Clear()
        TraListHaus.Clear()
        TraListZeichen.Clear()
        TraListAspekt.Clear()
        _AnzPlanetenAspekte = 0

        LimStep = 0.5 'Default  
        If pPlanetID = mObjects.objID_Eclipse Then
          Call CalcPeriodTransites(pPlanetID)
          Exit Sub
        End If

        'Datenpunkte Planetposition auslesen Richtung Berechnen 
        LimBeginn = mPlaneten.CalculateOnePlanet(pPlanetID, _Parent._PeriodeStart, _Parent._Horoskop)
        LimEnd = mPlaneten.CalculateOnePlanet(pPlanetID, _Parent._PeriodeStart + LimStep, _Parent._Horoskop)
        'Initialisierungsvariablen für Transit vorbereiten 

        tmpLELimEnd = Nothing
        If mPlaneten.CalcSpeed(LimEnd, LimBeginn) >= 0 Then
          Richtung = 1
          tmpLELimEnd.ValueID = 1
          tmpLELimEnd.JDExact = _Parent._PeriodeStart
        Else
          Richtung = -1
          tmpLELimEnd.ValueID = -1
          tmpLELimEnd.JDExact = _Parent._PeriodeStart
        End If
        TraListRichtung.Add(tmpLELimEnd)

        tmpLEZei = Nothing
        tmpLEZei.ValueID = CInt(Fix(LimBeginn / 30) + 1)
        tmpLEZei.JDBegin = _Parent._PeriodeStart
        tmpLELimBeginn = tmpLEZei


        'START => NextPos Calc -Limit 
        For LimJD = _Parent._PeriodeStart + LimStep To _Parent._PeriodeStart + _Parent._Periode Step LimStep
          'Werte Next Position einlesen 
          LimEnd = mPlaneten.CalculateOnePlanet(pPlanetID, LimJD, _Parent._Horoskop)

          If mPlaneten.CalcSpeed(LimEnd, LimBeginn) >= 0 Then
            If Richtung <= 0 Then
              Richtung = 1
              tmpLELimEnd = Nothing
              tmpLELimEnd.ValueID = 1
              tmpLELimEnd.JDExact = LimJD
              TraListRichtung.Add(tmpLELimEnd)
            End If
          Else
            If Richtung >= 0 Then
              Richtung = -1
              tmpLELimEnd = Nothing
              tmpLELimEnd.ValueID = -1
              tmpLELimEnd.JDExact = LimJD
              TraListRichtung.Add(tmpLELimEnd)
            End If
          End If

          'Zeichenende 
          If Fix(LimBeginn / 30) <> Fix(LimEnd / 30) Then
            tmpLEZei = Nothing
            tmpLEZei.ValueID = CInt(Fix(LimEnd / 30) + 1)
            tmpLEZei.JDBegin = LimJD
            tmpLELimBeginn.JDEnd = LimJD
            TraListZeichen.Add(tmpLELimBeginn)
            tmpLELimBeginn = tmpLEZei
          End If
          LimBeginn = LimEnd

        Next LimJD
        'LIMENDE: Ende der Periode
        '=============================================
        tmpLELimBeginn.JDEnd = _Parent._PeriodeStart + _Parent._Periode
        TraListZeichen.Add(tmpLELimBeginn)

        Dim HoroPlaHouse As clhoroskop

        ' HoroPlaHouse is the control's own horoscope object, not a copy, so the house system -1
        ' and the dates set below stay on it after this method.
        HoroPlaHouse = _Parent._Horoskop

        HoroPlaHouse.HouseSystem = -1       'Deactivated  
        HoroPlaHouse.DateTime.JD = _Parent._PeriodeStart
        HoroPlaHouse.DateTime.CalcCaldat()
        HoroPlaHouse.Calculate(False)

        Dim PlaArr(mObjects.objID_House1) As Long
        Dim GradArr(mObjects.objID_House1) As Single
        Dim AspektArr(mObjects.objID_House1) As Integer
        Dim tmpAspektArray(mObjects.objID_House1) As ListElement

        'Für alle Planeten durchrechnen sind Aspekte Vorhanden 
        '=========================
        For CheckPlanID = 1 To mObjects.objID_House1 - 1
          'Initialisierung des ersten Durchlaufes 
          PlaArr(CheckPlanID) = 0
        Next CheckPlanID

        ' Per-object state: GradArr holds the previous deviation (100, so the first sample is no
        ' crossing), AspektArr the aspect id of the open span (0 for none), and tmpAspektArray the
        ' open span itself.
        For CheckPlanID = 1 To mObjects.objID_House1 - 1 'Initialisierung des ersten Durchlaufes 
          _aPlaAspektY(CheckPlanID) = 0
          GradArr(CheckPlanID) = 100 'Default Orbis 
          AspektArr(CheckPlanID) = 0
        Next CheckPlanID

        'Vorbereitungsphase Aufsetzen  
        '==============================
        Dim LimDeviation As Single
        Dim LimStart As Double
        Dim Aspectsfound As Boolean
        Dim LimAktPlanObis As Single
        Dim Precision As Single
        Dim PrecisionOrbis As Single
        Dim CalcThis As Boolean
        Dim tmpAspCount As Integer
        ' Sampling starts one step after the period start, and every step recalculates all
        ' positions in the horoscope for that date.
        For LimStart = _Parent._PeriodeStart + LimStep To _Parent._PeriodeStart + _Parent._Periode Step LimStep
          HoroPlaHouse.DateTime.JD = LimStart
          HoroPlaHouse.DateTime.CalcCaldat()
          HoroPlaHouse.Calculate(False)
          'Check Aktive Planeten
          For CheckPlanID = 1 To mObjects.objID_House1 - 1
            CalcThis = mPlaneten.IsActive(CheckPlanID)
            'PLaneten die schon gerechnet sind ausschliesen
            If CheckPlanID = pPlanetID Then CalcThis = False
            ' The point itself is skipped and, for either moon node, so is the opposite node.
            If pPlanetID = mObjects.objID_AscendingMoonnode And CheckPlanID = mObjects.objID_DescendingMoonnode Then CalcThis = False
            If pPlanetID = mObjects.objID_DescendingMoonnode And CheckPlanID = mObjects.objID_AscendingMoonnode Then CalcThis = False

            If CalcThis Then
              LimAktPlanObis = Math.Abs(HoroPlaHouse.Planets(pPlanetID).Length - HoroPlaHouse.Planets(CheckPlanID).Length)
              If LimAktPlanObis > 195 Then
                LimAktPlanObis = 360 - LimAktPlanObis
              End If
              Aspectsfound = False
              tmpAspCount = 1
              Do While Not Aspectsfound And tmpAspCount <= mAspekte.MaxAspektID
                If mAspekte.AspekteHoroskoptypActive(tmpAspCount) Then
                  LimDeviation = CType(LimAktPlanObis - (mAspekte.AspekteHoroskoptypWinkel(tmpAspCount)), Single)
                  PrecisionOrbis = CType((mPlaneten.GetPlanetOrbis(CheckPlanID) + mPlaneten.GetPlanetOrbis(PlanetID)) / 2 * mAspekte.AspekteHoroskoptypOrbisPercent(tmpAspCount) / 100, Single)
                  If Math.Abs(LimDeviation) <= Math.Abs(PrecisionOrbis) Then Aspectsfound = True
                End If
                If Not Aspectsfound Then
                  tmpAspCount += 1
                End If
              Loop
              If Aspectsfound Then
                'Abdeckungsliste für indexversätze Öfffnen Aspect 
                If tmpAspCount <> AspektArr(CheckPlanID) Then
                  If AspektArr(CheckPlanID) <> 0 Then
                    tmpAspektArray(CheckPlanID).JDEnd = LimStart
                    TraListAspekt.Add(tmpAspektArray(CheckPlanID))
                  End If
                  tmpAspektArray(CheckPlanID) = Nothing
                  tmpAspektArray(CheckPlanID).PlanetID = CheckPlanID
                  tmpAspektArray(CheckPlanID).ValueID = tmpAspCount
                  tmpAspektArray(CheckPlanID).JDBegin = LimStart
                  tmpAspektArray(CheckPlanID).JDEnd = 0
                  tmpAspektArray(CheckPlanID).JDExact = 0
                  ' _aPlaAspektY is set only to 1 here, as a marker; the real row numbers are
                  ' assigned after the scan.
                  If _aPlaAspektY(CheckPlanID) = 0 Then
                    _AnzPlanetenAspekte += 1
                    _aPlaAspektY(CheckPlanID) = 1
                  End If
                  AspektArr(CheckPlanID) = tmpAspCount
                End If
                ' Aspect id 1 gets a signed, wrapped deviation, as the conjunction does in
                ' CalcPeriodTransites.
                If tmpAspCount = 1 Then
                  LimDeviation = CType(HoroPlaHouse.Planets(pPlanetID).Length - HoroPlaHouse.Planets(CheckPlanID).Length, Single)
                  If LimDeviation > 195 Then
                    LimDeviation -= 360
                  End If
                  If LimDeviation < -195 Then
                    LimDeviation += 360
                  End If
                End If

                ' Same zero-crossing test and interpolation as in CalcPeriodTransites, done per
                ' object with GradArr as the previous deviation.
                If ((GradArr(CheckPlanID) >= 0 And LimDeviation < 0) Or (GradArr(CheckPlanID) <= 0 And LimDeviation > 0)) And Math.Abs(GradArr(CheckPlanID)) <= PrecisionOrbis Then
                  If tmpAspektArray(CheckPlanID).JDExact <> 0 Then
                    tmpAspektArray(CheckPlanID).JDEnd = LimStart
                    TraListAspekt.Add(tmpAspektArray(CheckPlanID))
                    tmpAspektArray(CheckPlanID) = Nothing
                    tmpAspektArray(CheckPlanID).PlanetID = CheckPlanID
                    tmpAspektArray(CheckPlanID).ValueID = tmpAspCount
                    tmpAspektArray(CheckPlanID).JDBegin = LimStart
                    tmpAspektArray(CheckPlanID).JDEnd = 0
                  End If
                  'Relation der "Werte/ Strecke Schnitt 
                  Precision = LimStep / (Math.Abs(LimDeviation) + Math.Abs(GradArr(CheckPlanID))) * Math.Abs(GradArr(CheckPlanID))
                  'On The JD Exact Position 
                  tmpAspektArray(CheckPlanID).JDExact = LimStart - LimStep + Precision
                End If
              Else
                If AspektArr(CheckPlanID) <> 0 Then
                  tmpAspektArray(CheckPlanID).JDEnd = LimStart
                  TraListAspekt.Add(tmpAspektArray(CheckPlanID))
                  tmpAspektArray(CheckPlanID) = Nothing
                  AspektArr(CheckPlanID) = 0
                End If
              End If
              ' The deviation is stored even when no aspect was found, so the next crossing test
              ' compares with the last sample.
              GradArr(CheckPlanID) = LimDeviation
              LimBeginn = LimEnd
            End If 'ende aktive Planeten
          Next CheckPlanID
        Next LimStart

        ' Spans still open (JDBegin not 0) are added with JDEnd 0, which DrawTransites extends to
        ' the period end. Each marked object then gets a row number 1, 2 and so on in object id
        ' order.
        For CheckPlanID = 1 To mObjects.objID_House1 - 1
          If Not tmpAspektArray(CheckPlanID).JDBegin = 0 Then
            TraListAspekt.Add(tmpAspektArray(CheckPlanID))
            tmpAspektArray(CheckPlanID) = Nothing
          End If
          If Not _aPlaAspektY(CheckPlanID) = 0 Then
            tmpLineNo += 1
            _aPlaAspektY(CheckPlanID) = tmpLineNo
          End If
        Next

      End If
    End Sub
#End Region

  End Class
#End Region

#Region "Init Language"
  ''' <summary>
  ''' Sets the fixed label and radio button texts from mTexts; both constructors call it right after
  ''' InitializeComponent.
  ''' </summary>
  Friend Sub InitLanguage()
    LabYear.Content = mTexts.Txt(mTexts.eTxt.DiaStart)
    LabType.Content = mTexts.Txt(mTexts.eTxt.DiaHoroskopType)
    RadioButtonDirekt.Content = mTexts.Txt(mTexts.eTxt.DirectionDirect)
    RadioButtonRegressiv.Content = mTexts.Txt(mTexts.eTxt.DirectionReverse)

  End Sub
#End Region

End Class
