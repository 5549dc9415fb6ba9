' Draws an astrological chart wheel, or only its header line, as WPF shapes, labels and UCSymbol
' controls on the control's Canvas, and raises events when the user points at, clicks or drops
' onto it. The constructor and TKGrafikRedraw choose the drawing path from _Mode: DrawHeaderOnly,
' DrawFull for the zodiac wheel, or DrawHorozontGraphic for the azimuth view. DrawFull picks an
' inner ring and an optional outer ring from the chart type. It then draws, in order, the zodiac
' ring, the axes and house cusps, the aspect lines and the planet symbols.
' PositionPlanetInner/Outer place the planets, and SymbolPlaceIsFree is tried on each candidate
' spot while the symbol scale shrinks on failure. Drawn symbols and aspect paths are stored back
' in the chart objects, where highlighting and removePlanets find them. Every angle is a longitude
' minus _TKStart, drawn at X = CenterX - r·cos·sc and Y = CenterY + r·sin·sc, so 0° lies left of
' the centre and growing angles run counterclockwise on screen.
Imports System.Windows
Imports System.Windows.Media

Public Class UCHoroskopGrafik

#Region "Declarations"
    ''' <summary>
    ''' Chart this control was built with or that LoadNewHoroskop loaded; header texts, aspect data,
    ''' event IDs and button logic read it, while the rings themselves are drawn from _InnerHoroskop
    ''' and _OuterHoroskop, which may be other charts.
    ''' </summary>
    Friend _Horoskop As clHoroskop
    Private _BackgroundColor As Windows.Media.Color
    ''' <summary>
    ''' Set by DrawFull or DrawHorozontGraphic; its house 1 cusp becomes _TKStart and its planets go
    ''' on the inner ring, so every other position on the wheel is rotated relative to this chart.
    ''' </summary>
    Dim _InnerHoroskop As clHoroskop 'Innener Ring (Radix)
    ''' <summary>
    ''' Nothing whenever only one ring is drawn; DrawPlanets(False) reads it without a check, so
    ''' every caller tests IsNot Nothing first.
    ''' </summary>
    Dim _OuterHoroskop As clHoroskop 'Äusserer Ring (Transit, Direktion...)
    ''' <summary>
    ''' At most one half-sum line is kept on the canvas, because DrawHalbsumme calls RemoveHalbsumme
    ''' before it creates a new path here.
    ''' </summary>
    Dim _HalbsummenPath As System.Windows.Shapes.Path
    Dim _HalbsummePlanet1 As Integer
    Dim _HalbsummePlanet2 As Integer
    ''' <summary>
    ''' Subtracted from every longitude before drawing, so the longitude equal to _TKStart lands
    ''' straight left of the centre; e.g. with _TKStart 15, 0° lies at angle -15, slightly above the
    ''' left point.
    ''' </summary>
    Dim _TKStart As Single  'Gibt an, bei welchen Grad der Tierkreis beginnt
    ''' <summary>
    ''' Border width in pixels: the canvas is made 4 of these smaller than the control in each
    ''' direction, and the minimum control height adds 2 of them to the header height.
    ''' </summary>
    Dim _BorderThickness = 1
    ''' <summary>
    ''' Degree-to-radian factor, about 0.01745, multiplied into every Math.Cos and Math.Sin argument
    ''' in this class.
    ''' </summary>
    Dim _DegRad As Single = Math.PI / 180
    ''' <summary>
    ''' Decides which drawing path the constructor and TKGrafikRedraw take, and which modes get a
    ''' red hover border in HoroscopeOn.
    ''' </summary>
    Dim _Mode As eHorMode
    ''' <summary>
    ''' Minigrafik switches off hover and click handlers on symbols and aspects and shortens the
    ''' header; DrawHorozontGraphic overwrites this field with Horizont for the rest of the
    ''' control's life.
    ''' </summary>
    Friend _Presentation As mGrafikConf.ePresentations
    ''' <summary>
    ''' Passed to mGrafikConf.ConfigLoad; in DrawFull only the Screen device gets the yellow wedge
    ''' for the highlighted house.
    ''' </summary>
    Dim _Device As mGrafikConf.eDevices

    ''' <summary>
    ''' Set at the start of DrawFull and DrawHorozontGraphic; DrawHalbsumme and every placement
    ''' routine reuse them, so they are only valid after one of those draws has run.
    ''' </summary>
    Dim CenterX As Single 'Kreismittelpunkt und Radius der Tierkreiszeichen-Unterteilungen
    Dim CenterY As Single

    ''' <summary>
    ''' GrafikOnly and Print draw the same wheel without header text, as do HorizontSystem and
    ''' PrintHorizontSystem; they differ only in HoroscopeOn, where GrafikOnly and HeaderOnly get a
    ''' red border on hover.
    ''' </summary>
    Public Enum eHorMode
        Full                    'Vollständiges Horoskop
        GrafikOnly              'Rad ohne Text (Eigenschaften etc.)
        HeaderOnly              'Text ohne Rad
        Print                   'Drucken/Kopieren ins Clipboard
        HorizontSystem          'Darstellung des Horizonts, Azimut
        PrintHorizontSystem     'Druck für Darstellung des Horizonts, Azimut
    End Enum

    ''' <summary>
    ''' Planet IDs in these events come from UCSymbol.SubInt1 and may carry a +100 offset that marks
    ''' a symbol of the other ring; PlanetHighlight decodes that offset.
    ''' </summary>
    Public Event HighlightPlanet(ByVal pPlanetID As Integer, ByVal pOn As Boolean)
    Public Event HighlightAspekt(ByVal pPlanetID1 As Integer, ByVal pPlanetID2 As Integer, ByVal pOn As Boolean)
    Public Event ModifyData(ByVal pPersonID As Integer)
    ''' <summary>
    ''' The person ID comes from a label Tag, the control's own Tag, dropped text, or the chart
    ''' whose synastry partners were just exchanged.
    ''' </summary>
    Public Event ReloadHoroskop(ByVal pPersonID As Integer)
    Public Event ClickPlanet(ByVal pPlanetID As Integer)
    Public Event ClickAspekt(ByVal pPlanetID1 As Integer, ByVal pPlanetID2 As Integer)
    Public Event DeleteHoroskop(ByVal pHoroskopID As Integer)

    ''' <summary>
    ''' Raised on every mouse-down on the canvas, in addition to any symbol or label handler that
    ''' fires.
    ''' </summary>
    Public Event ClickOnCanvas(ByVal pCanvas As System.Windows.Controls.Canvas)

    ''' <summary>
    ''' When False, HoroscopeOn and HoroscopeOff leave the border brush untouched.
    ''' </summary>
    Friend doHighlight As Boolean = True
    ''' <summary>
    ''' Decides whether a drop raises ReloadHoroskop or loads the chart here directly, whether
    ''' header labels turn red on hover, and whether synastry charts get the exchange label.
    ''' </summary>
    Friend isMainGraphic As Boolean = True

    ''' <summary>
    ''' Pixels per chart unit: one hundredth of the smaller canvas side, so a radius of 50 reaches
    ''' the nearer edge; e.g. a 600 × 400 canvas gives 4.
    ''' </summary>
    Private Function sc() As Single 'Faktor um Canvas-Koordinaten zu berechnen
        If Canvas.Width > Canvas.Height Then
            sc = Canvas.Height / 100
        Else
            sc = Canvas.Width / 100
        End If
    End Function
#End Region

    ''' <summary>
    ''' Sizes the control and its canvas, loads the drawing configuration and draws the chart in the
    ''' requested mode; with no chart it shows an empty drop target instead.
    ''' </summary>
    Friend Sub New(ByVal pHoroskop As clHoroskop, ByVal Mode As eHorMode, pDevice As mGrafikConf.eDevices, _
            pPresentation As mGrafikConf.ePresentations, ByVal pWidth As Single, pHeight As Single, pBackgroundColor As Windows.Media.Color, _
            Optional ByVal pCloseButton As Boolean = True)
        ' This call is required by the designer.
        InitializeComponent()
        ' Runs before the early exit for an empty chart, so button and header tooltips are set in
        ' every case.
        InitLanguage()
        mDebug.Logfile("UCHoroskopGrafik\New", "----- Start", 2)
        Dim dummy As String = "linie" & CStr(Height)

        _Horoskop = pHoroskop
        _Mode = Mode
        _Device = pDevice
        _Presentation = pPresentation
        _BackgroundColor = pBackgroundColor
        Canvas.Background = New Windows.Media.SolidColorBrush(_BackgroundColor)
        ' Width is kept at 10 or more; e.g. a request of 4 becomes 10.
        If pWidth > 10 Then
            Width = pWidth
        Else
            Width = 10
        End If
        ' Height is kept at header height plus two borders or more; e.g. header 30 and border 1
        ' give a minimum of 32.
        If pHeight > TextBlockHeader.Height + 2 * _BorderThickness Then
            Height = pHeight
        Else
            Height = TextBlockHeader.Height + 2 * _BorderThickness
        End If
        BorderThickness = New Windows.Thickness(_BorderThickness)
        'Keine Mindestwerte vorgeben
        Canvas.Width = Width - 4 * _BorderThickness
        Canvas.Height = Height - 4 * _BorderThickness

        ' Without a chart only the drop hint shows; the method returns before ConfigLoad and
        ' before Tag is set, so Tag keeps whatever it had.
        If _Horoskop Is Nothing Then
            LabHeader1.Content = ""
            LabHeader2.Content = ""
            TextBlockHeader.Text = mTexts.Txt(mTexts.eTxt.DiaDropChartHere)
            comEigenschaften.Visibility = Windows.Visibility.Hidden
            comDelete.Visibility = Windows.Visibility.Hidden
            comSave.Visibility = Windows.Visibility.Hidden
            Exit Sub
        Else
            ' Runs before any Draw call, and LoadNewHoroskop repeats it when the chart changes, so
            ' drawing always follows a ConfigLoad for the current chart type, device and
            ' presentation.
            mGrafikConf.ConfigLoad(_Horoskop.HoroskopType, _Device, _Presentation)

            ' HeaderOnly skips the wheel and the button setup below; every wheel mode then applies
            ' the pCloseButton choice.
            If (_Mode = eHorMode.HeaderOnly) Then
                DrawHeaderOnly()
            Else
                If (_Mode = eHorMode.Full) Then
                    DrawFull(True)
                ElseIf _Mode = eHorMode.GrafikOnly Or _Mode = eHorMode.Print Then
                    DrawFull(False)
                ElseIf _Mode = eHorMode.HorizontSystem Or _Mode = eHorMode.PrintHorizontSystem Then
                    DrawHorozontGraphic()
                Else
                    ' Unknown mode: the message shows and the constructor returns before buttons
                    ' and Tag are set.
                    MessageBox.Show("Unknown graphicmode: " & CStr(Mode), "UCHoroskopGrafik.New")
                    Exit Sub
                End If

                ' With a close button, properties and delete are shown as well; without it, save
                ' is shown instead, although the chart-type check below decides save again.
                If pCloseButton Then
                    comClose.Visibility = Windows.Visibility.Visible
                    comEigenschaften.Visibility = Windows.Visibility.Visible
                    comDelete.Visibility = Windows.Visibility.Visible
                Else
                    comClose.Visibility = Windows.Visibility.Hidden
                    comEigenschaften.Visibility = Windows.Visibility.Hidden
                    comDelete.Visibility = Windows.Visibility.Hidden
                    comSave.Visibility = Windows.Visibility.Visible
                End If
            End If
            ' Runs for every mode: star-clock charts always show save and hide properties and
            ' delete, and all other types always hide save, whatever pCloseButton chose.
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Then
                comEigenschaften.Visibility = Windows.Visibility.Hidden
                comDelete.Visibility = Windows.Visibility.Hidden
                comSave.Visibility = Windows.Visibility.Visible
            Else
                comSave.Visibility = Windows.Visibility.Hidden
            End If
            ' MeMousedown passes the control itself to ReloadHoroskop_Click, which raises
            ' ReloadHoroskop with sender.Tag, so this person ID is what a click on a mini graphic
            ' reports.
            Tag = _Horoskop.PersonID

        End If
    End Sub

#Region "Graphic Accessory Functions"
    ''' <summary>
    ''' Turns the control back into an empty drop target; only the header, the two labels and the
    ''' close button are put back, so properties, delete and save stay off the canvas.
    ''' </summary>
    Friend Sub TKGrafikEmpty()
        ' Always removes index 0, since each removal shifts the remaining children down, until the
        ' canvas is empty.
        While Canvas.Children.Count > 0
            Canvas.Children.Remove(Canvas.Children(0))
        End While
        Canvas.Children.Add(TextBlockHeader)
        Canvas.Children.Add(LabHeader1)
        Canvas.Children.Add(LabHeader2)
        Canvas.Children.Add(comClose)
        LabHeader1.Content = ""
        LabHeader2.Content = ""
        TextBlockHeader.Text = mTexts.Txt(mTexts.eTxt.DiaDropChartHere)
        comEigenschaften.Visibility = Windows.Visibility.Hidden
        comDelete.Visibility = Windows.Visibility.Hidden
        comSave.Visibility = Windows.Visibility.Hidden
    End Sub


    ''' <summary>
    ''' Clears the canvas, puts back the seven fixed controls, recalculates the chart and draws it
    ''' again in the current mode; it does not call ConfigLoad again.
    ''' </summary>
    Public Sub TKGrafikRedraw()
        mDebug.Logfile("UCHoroskopGrafik\TKGrafikRedraw", "----- Start", 2)
        While Canvas.Children.Count > 0
            Canvas.Children.Remove(Canvas.Children(0))
        End While
        'gespeichert sollte Canvas.children = 0 sein, aus irgend einem Grund funktioniert das jedoch nicht.
        'Deshalb die Sicherheitschecks
        Canvas.Children.Add(TextBlockHeader)
        Canvas.Children.Add(LabHeader1)
        Canvas.Children.Add(LabHeader2)
        Canvas.Children.Add(comClose)
        Canvas.Children.Add(comEigenschaften)
        Canvas.Children.Add(comDelete)
        Canvas.Children.Add(comSave)

        ' With no chart only the fixed controls stay on the canvas.
        If _Horoskop IsNot Nothing Then
            ' The chart is recalculated before drawing, so the positions shown are those the
            ' recalculation produced.
            _Horoskop.Calculate(False)
            If (_Mode = eHorMode.HeaderOnly) Then
                DrawHeaderOnly()
            Else
                If (_Mode = eHorMode.Full) Then
                    DrawFull(True)
                ElseIf _Mode = eHorMode.GrafikOnly Or _Mode = eHorMode.Print Then
                    DrawFull(False)
                ElseIf _Mode = eHorMode.HorizontSystem Or _Mode = eHorMode.PrintHorizontSystem Then
                    DrawHorozontGraphic()
                Else
                    MessageBox.Show("Unknown graphicmode: " & CStr(_Mode), "UCHoroskopGrafik.New")
                    Exit Sub
                End If
            End If
            mDebug.Logfile("UCHoroskopGrafik\TKGrafikRedraw", "----- Exit", 2)
        End If
    End Sub

    ''' <summary>
    ''' Switches the mode first, so the redraw below takes the new path.
    ''' </summary>
    Public Sub TKGrafikRedraw(ByVal pMode As eHorMode)
        _Mode = pMode
        TKGrafikRedraw()
    End Sub

    ''' <summary>
    ''' Header-only layout: the header text gets the width left after two close-button widths, the
    ''' properties button and the delete button, at least 10; e.g. 400 - 2·20 - 60 - 20 = 280.
    ''' </summary>
    Private Sub DrawHeaderOnly()
        mDebug.Logfile("UCHoroskopGrafik\DrawHeaderOnly", "----- Start", 2)
        TextBlockHeader.Width = Math.Max(Width - comClose.Width * 2 - comEigenschaften.Width - comDelete.Width, 10)
        ' The control shrinks to the header height, and the canvas follows at 4 borders less.
        Me.Height = TextBlockHeader.Height
        Canvas.Height = Height - 4 * _BorderThickness
        ' "#" characters are removed from the last name before it is shown, as in the other header
        ' texts.
        TextBlockHeader.Text = _Horoskop.HoroskopTypeStr & ": " & _Horoskop.FirstName & " " & _Horoskop.LastName.Replace("#", "")
        LabHeader1.Content = ""
        LabHeader2.Content = ""
        comClose.Visibility = Windows.Visibility.Hidden
        mDebug.Logfile("----- Exit", 2)
    End Sub

    ''' <summary>
    ''' Zeichnen eines vollständigen Horoskops
    ''' </summary>
    ''' <param name="pHeader">Anzeigen der Texte im Grafikkopf</param>
    ''' <remarks></remarks>
    Private Sub DrawFull(ByVal pHeader As Boolean)
        ' Steps run in a fixed order: ring selection, header, centre, zodiac ring, axes and
        ' houses, aspects, planets. The axis symbols take their size from mysymbSize of the zodiac
        ' loop, and planet placement must come last so that SymbolPlaceIsFree and removePlanets
        ' only deal with symbols.
        mDebug.Logfile("UCHoroskopGrafik\DrawfULL", "----- Start", 2)
        ' Default for single-ring types; the Select below overrides it for two-ring types when
        ' their reference charts exist.
        _InnerHoroskop = _Horoskop 'Standardannahme - innerer ist einziger Horoskop, für die meisten Typen so
        _OuterHoroskop = Nothing   'äusserer Horoskop für Vergleichshoroskope
        Select Case _Horoskop.HoroskopType
            ' Transit: the radix from reference 0 is drawn inside and the transit chart outside;
            ' with no reference the transit chart alone fills the inner ring.
            Case clHoroskop.eHoroskopType.Transit
                'innerer: Radix
                'Aüsserer: Transit
                If _Horoskop.RefHoroskopList.Count > 0 Then
                    Dim myRef As clHoroskop.sRefHoroskopItem = _Horoskop.RefHoroskopList(0)
                    _InnerHoroskop = myRef.RefHoroskop
                    _OuterHoroskop = _Horoskop
                End If
            Case clHoroskop.eHoroskopType.Progression, clHoroskop.eHoroskopType.Direktion
                ' With the simple-progression parameter on, the progressed chart is drawn alone on
                ' the inner ring and aspects are taken within it.
                If mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ProgressionSimple, False) Then
                    _InnerHoroskop = _Horoskop
                    _OuterHoroskop = Nothing
                Else
                    'innerer: Radix
                    'Aüsserer: Transit
                    If _Horoskop.RefHoroskopList.Count > 0 Then
                        Dim myRef As clHoroskop.sRefHoroskopItem = _Horoskop.RefHoroskopList(0)
                        _InnerHoroskop = myRef.RefHoroskop
                        _OuterHoroskop = _Horoskop
                    End If
                End If
            Case clHoroskop.eHoroskopType.Synastrie
                ' Synastry needs two references, [0] inside and [1] outside; with fewer, the
                ' synastry chart alone is drawn.
                If _Horoskop.RefHoroskopList.Count > 1 Then
                    'Vordefinierte Reihenfolge
                    'innerer: [0], äusserer: [1]
                    Dim myRef As clHoroskop.sRefHoroskopItem = _Horoskop.RefHoroskopList(0)
                    _InnerHoroskop = myRef.RefHoroskop
                    myRef = _Horoskop.RefHoroskopList(1)
                    _OuterHoroskop = myRef.RefHoroskop
                End If
            ' Combin and Komposit keep the single-ring default.
            Case clHoroskop.eHoroskopType.Combin
            Case clHoroskop.eHoroskopType.Komposit
            ' Unlike Transit, these types keep _Horoskop on the inner ring and put reference 0
            ' outside.
            Case clHoroskop.eHoroskopType.Solar, clHoroskop.eHoroskopType.Lunar, clHoroskop.eHoroskopType.Harmonic
                If _Horoskop.RefHoroskopList.Count > 0 Then
                    'Bei Harmonic Horoskopen enthält die RefHoroskopList neben dem Radix -horoskop auch
                    'die Harmonic-Horoskope. Das Radixhoroskop ist immer das erste
                    Dim myRef As clHoroskop.sRefHoroskopItem = _Horoskop.RefHoroskopList(0)
                    _OuterHoroskop = myRef.RefHoroskop
                End If
        End Select
        ' Without a house system the AC, MC and house 1 cusp are set to 0, so _TKStart becomes 0
        ' and 0° sits at the left instead of the wheel being turned by a stale cusp.
        If _InnerHoroskop.HouseSystem < 0 Then 'Keine Berechnung möglich
            _InnerHoroskop.Planets(mObjects.objID_AC).Length = 0
            _InnerHoroskop.Planets(mObjects.objID_MC).Length = 0
            _InnerHoroskop.Houses(1) = 0
        End If
        If _OuterHoroskop IsNot Nothing Then
            If _OuterHoroskop.HouseSystem < 0 Then 'Keine Berechnung möglich
                _OuterHoroskop.Planets(mObjects.objID_AC).Length = 0
                _OuterHoroskop.Planets(mObjects.objID_MC).Length = 0
                _OuterHoroskop.Houses(1) = 0
            End If
        End If
        ' _Horoskop gets the same reset, since for Transit or Synastry it may not be the inner
        ' chart while the header and aspect code still read it.
        If _Horoskop.HouseSystem < 0 Then
            _Horoskop.Planets(mObjects.objID_AC).Length = 0
            _Horoskop.Planets(mObjects.objID_MC).Length = 0
            _Horoskop.Houses(1) = 0
        End If

        'Horoskoptyp / Name des Horoskops
        TextBlockHeader.Text = ""
        LabHeader1.Content = ""
        LabHeader1.Tag = 1
        LabHeader2.Tag = 1
        LabHeader2.Content = ""
        If pHeader Then
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Then
                TextBlockHeader.Text = _Horoskop.HoroskopTypeStr
            Else
                TextBlockHeader.Text = _Horoskop.HoroskopTypeStr & ": " & _Horoskop.FirstName & " " & _Horoskop.LastName.Replace("#", "")
            End If

            ' Mini graphic: only the type and name line, at full width, with 80% of the font size
            ' and normal weight; e.g. 15 pt becomes 12 pt.
            If _Presentation = mGrafikConf.ePresentations.Minigrafik Then
                TextBlockHeader.Width = Width
                TextBlockHeader.FontSize = TextBlockHeader.FontSize * 0.8
                TextBlockHeader.FontWeight = Windows.FontWeights.Normal
            Else
                'Geburtsdaten des Horoskops
                'Ort und Land
                Try
                    ' Synastry shows both partners as clickable labels; with fewer than two
                    ' references the index throws and the Catch below only logs it.
                    If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                        Dim myRef As clHoroskop.sRefHoroskopItem
                        myRef = _Horoskop.RefHoroskopList(0)
                        LabHeader1.Content = myRef.RefHoroskop.HoroskopTypeStr & ": " & myRef.RefHoroskop.FirstName & " " & myRef.RefHoroskop.LastName & " (" & mTexts.Txt(mTexts.eTxt.DiaInnerChart) & ")"
                        LabHeader1.Tag = myRef.RefHoroskop.PersonID
                        myRef = _Horoskop.RefHoroskopList(1)
                        LabHeader2.Content = myRef.RefHoroskop.HoroskopTypeStr & ": " & myRef.RefHoroskop.FirstName & " " & myRef.RefHoroskop.LastName
                        LabHeader2.Tag = myRef.RefHoroskop.PersonID
                        ' Each handler is removed before it is added, so repeated DrawFull calls
                        ' do not stack duplicate handlers; RemoveHandler on a handler that is not
                        ' attached does nothing.
                        RemoveHandler LabHeader1.MouseEnter, AddressOf TextBlockHeader_MouseEnter
                        RemoveHandler LabHeader1.MouseLeave, AddressOf TextBlockHeader_MouseLeave
                        RemoveHandler LabHeader1.MouseDown, AddressOf ReloadHoroskop_Click
                        RemoveHandler LabHeader2.MouseEnter, AddressOf TextBlockHeader_MouseEnter
                        RemoveHandler LabHeader2.MouseLeave, AddressOf TextBlockHeader_MouseLeave
                        RemoveHandler LabHeader2.MouseDown, AddressOf ReloadHoroskop_Click
                        AddHandler LabHeader1.MouseEnter, AddressOf TextBlockHeader_MouseEnter
                        AddHandler LabHeader1.MouseLeave, AddressOf TextBlockHeader_MouseLeave
                        AddHandler LabHeader1.MouseDown, AddressOf ReloadHoroskop_Click
                        AddHandler LabHeader2.MouseEnter, AddressOf TextBlockHeader_MouseEnter
                        AddHandler LabHeader2.MouseLeave, AddressOf TextBlockHeader_MouseLeave
                        AddHandler LabHeader2.MouseDown, AddressOf ReloadHoroskop_Click
                    Else
                        ' With OrtID 0 no date or place is written, and both labels stay empty.
                        If _Horoskop.OrtItem.OrtID <> 0 Then
                            Dim myLand As New mCountry.LandItem
                            Dim myOrt As New mLocation.OrtItem
                            Dim myTimeZoneItem As New mTimezone.TimeZoneItem
                            myOrt = _Horoskop.OrtItem
                            ' Fills myTimeZoneItem from the place's time-zone offset for its short
                            ' name, and myLand from the country code for the place line.
                            mTimezone.TimezoneGetOffset(myOrt.TimezoneOffset, myTimeZoneItem)
                            mCountry.CountryGetCode(myOrt.CountryCode, myLand)

                            ' Komposit charts get a fixed text instead of a birth date and time.
                            If Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then
                                LabHeader1.Content = _Horoskop.DateTime.StrDate(True, mGrafikConf.DateWeekday)
                                ' Harmonic charts show the date of their radix reference, while
                                ' the time appended below still comes from _Horoskop.
                                If (_Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic) Then
                                    LabHeader1.Content = _Horoskop.RefHoroskopList(0).RefHoroskop.DateTime.StrDate(True, mGrafikConf.DateWeekday)
                                End If

                                If _Horoskop.DateTime.vorChr Then LabHeader1.Content &= " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                                ' Hour unpadded, minutes and seconds with two digits, then the
                                ' zone name; e.g. 9 h 5 min 7 s gives "9:05:07" followed by the
                                ' short name.
                                LabHeader1.Content &= "  " & Format(_Horoskop.DateTime.Hour, "#0") & ":" & Format(_Horoskop.DateTime.Minute, "00") & _
                                            ":" & Format(_Horoskop.DateTime.Second, "00") & " " & myTimeZoneItem.ShortName
                                ' Daylight saving is marked only when Sommerzeit is greater than
                                ' 0.
                                If _Horoskop.DateTime.Sommerzeit > 0 Then LabHeader1.Content &= " " & mTexts.Txt(mTexts.eTxt.DiaDaylightSavingShort)
                            Else
                                LabHeader1.Content = mTexts.Txt(mTexts.eTxt.DiaLocationAscCalc)
                            End If
                            ' Other types show "Country; Place", where the country part needs a
                            ' non-empty name; a Nothing country name leaves the place out too.
                            If Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Combin Then
                                If myLand.Name IsNot Nothing Then
                                    If myLand.Name.Length > 0 Then
                                        LabHeader2.Content = myLand.Name & "; "
                                    End If
                                    LabHeader2.Content &= myOrt.Name
                                End If
                            Else
                                ' Combin charts show coordinates instead of a place name: a
                                ' negative Laenge gets the east text, any other the west text; a
                                ' positive Breite gets north, 0 or negative south.
                                Dim Temp As String
                                Temp = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
                                If myOrt.Laenge < 0 Then
                                    Temp &= " " & mTexts.Txt(mTexts.eTxt.DiaOst)
                                Else
                                    Temp &= " " & mTexts.Txt(mTexts.eTxt.DiaWest)
                                End If
                                Temp &= "; " & mOrte.GradMinuteString(Math.Abs(myOrt.Breite))
                                If myOrt.Breite > 0 Then
                                    Temp &= " " & mTexts.Txt(mTexts.eTxt.DiaNorth)
                                Else
                                    Temp &= " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
                                End If
                                LabHeader2.Content = Temp
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure while reading place, country or references is only logged, so
                    ' the labels keep whatever was written before the error and drawing continues.
                    mDebug.Logfile("UCHoroskopGrafik\DrawfULL", "Read Ort/Land exception " & ex.Message, 1)
                End Try

                'Anpassung Grösse des TextBlockHeaders und der beiden Label
                TextBlockHeader.Width = Math.Max(Width - comClose.Width * 2 - comEigenschaften.Width - comDelete.Width, 10)
                ' Each date/place label takes half the control width.
                LabHeader1.Width = Width / 2
                LabHeader2.Width = Width / 2
                ' For charts built on a base chart, reference 0 is named at the bottom left; a
                ' click on that name reloads it through ReloadHoroskop_Click.
                If (_Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                    _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Or _
                    _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                    _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _
                    _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _
                    _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Or _
                    _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic) AndAlso _Horoskop.RefHoroskopList.Count > 0 Then
                    'Mehrteilige Horoskop, mit Basishoroskop (Konstante)

                    'Datum und Ort der Konstanten Ausgeben
                    Dim mylabel As New Windows.Controls.Label
                    Dim mydatum As New Windows.Controls.Label
                    Dim myort As New Windows.Controls.Label
                    Dim myhoroskop As clHoroskop
                    myhoroskop = _Horoskop.RefHoroskopList(0).RefHoroskop
                    ' Takes the first three characters of the type name, which therefore needs at
                    ' least three; Harmonic then appends "H" and the factor, e.g. factor 5 adds
                    ' "H5".
                    mylabel.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, myhoroskop.HoroskopType).ToString.Substring(0, 3)
                    If (myhoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic) Then
                        mylabel.Content &= "H" & myhoroskop.HarmonicsFactor
                    End If
                    mylabel.Content &= ": " & myhoroskop.FirstName & " " & myhoroskop.LastName.Replace("#", "")
                    ' The person ID in Tag is what ReloadHoroskop_Click raises; as a non-Nothing
                    ' Tag it also keeps the label out of removePlanets.
                    mylabel.Tag = myhoroskop.PersonID
                    mylabel.Height = 15
                    AddHandler mylabel.MouseEnter, AddressOf TextBlockHeader_MouseEnter
                    AddHandler mylabel.MouseLeave, AddressOf TextBlockHeader_MouseLeave
                    AddHandler mylabel.MouseDown, AddressOf ReloadHoroskop_Click
                    mylabel.FontSize = 10
                    mydatum.FontSize = 9
                    myort.FontSize = 9
                    mylabel.Padding = New Windows.Thickness(1)
                    mydatum.Padding = New Windows.Thickness(1)
                    myort.Padding = New Windows.Thickness(1)
                    ' A radix reference gets three stacked lines, with tops 30, 17 and 5 pixels
                    ' above the canvas bottom: name, date and time, place.
                    If (myhoroskop.HoroskopType = clHoroskop.eHoroskopType.Radix) Then
                        Dim myLand As New mCountry.LandItem
                        Dim myOrtItem As New mLocation.OrtItem
                        ' The place is looked up again by its ID, so the country code and name
                        ' come from that lookup rather than from the chart's own place item.
                        mOrte.OrtGetID(myhoroskop.OrtItem.OrtID, myOrtItem)
                        mCountry.CountryGetCode(myOrtItem.CountryCode, myLand)
                        mydatum.Content = myhoroskop.DateTime.StrDate(True, mGrafikConf.DateWeekday) & "  " & Format(myhoroskop.DateTime.Hour, "#0") & ":" & Format(myhoroskop.DateTime.Minute, "00") & _
                        ":" & Format(myhoroskop.DateTime.Second, "00")
                        mydatum.Height = 15
                        If myLand.Name.Length > 0 Then myort.Content = myLand.Name & "; "
                        myort.Content &= myOrtItem.Name
                        mylabel.Margin = New Windows.Thickness(2, Canvas.Height - 30, 0, 0)
                        mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                        mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        mydatum.Margin = New Windows.Thickness(2, Canvas.Height - 17, 0, 0)
                        mydatum.VerticalAlignment = Windows.VerticalAlignment.Top
                        mydatum.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        myort.Margin = New Windows.Thickness(2, Canvas.Height - 5, 0, 0)
                        myort.VerticalAlignment = Windows.VerticalAlignment.Top
                        myort.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        myort.Height = 15
                        ' Tag 1 keeps these labels from removePlanets; there is no reload handler
                        ' on them.
                        myort.Tag = 1 'Kein reload für label
                        mydatum.Tag = 1
                        Canvas.Children.Add(mydatum)
                        Canvas.Children.Add(myort)
                    Else
                        ' Other reference types get only the name line, 17 pixels above the
                        ' bottom.
                        mylabel.Margin = New Windows.Thickness(2, Canvas.Height - 17, 0, 0)
                        mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                        mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    End If
                    Canvas.Children.Add(mylabel)


                ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie And isMainGraphic Then

                    ' Exchange label for the main synastry graphic; a click swaps inner and outer
                    ' partner through ExchangeSynastry_Click.
                    Dim mylabel As New Windows.Controls.Label
                    mylabel.Content = mTexts.Txt(mTexts.eTxt.DiaExchangeInnerOuter)

                    mylabel.Height = 15
                    mylabel.ToolTip = mTexts.Txt(mTexts.eTxt.TooltipExchangeInnerOuter)
                    AddHandler mylabel.MouseEnter, AddressOf TextBlockHeader_MouseEnter
                    AddHandler mylabel.MouseLeave, AddressOf TextBlockHeader_MouseLeave
                    AddHandler mylabel.MouseDown, AddressOf ExchangeSynastry_Click
                    mylabel.FontSize = 11
                    mylabel.Padding = New Windows.Thickness(1)
                    mylabel.Margin = New Windows.Thickness(2, Canvas.Height - 15, 0, 0)
                    mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                    mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    Canvas.Children.Add(mylabel)

                End If

                ' Non-tropical zodiacs get a note at the bottom right naming the zodiac type.
                If _Horoskop.Zodiac <> mTierkreis.eZodiac.Tropical Then
                    Dim mylabel As New Windows.Controls.Label
                    mylabel.Content = mTexts.Txt(mTexts.eTxt.DiaSiderisch) & " " & mTexts.STxt(mTexts.eTxt.ArrZodiacType, _Horoskop.Zodiac)
                    mylabel.Height = 15
                    mylabel.FontSize = 11
                    mylabel.Padding = New Windows.Thickness(1)
                    ' Measuring with unlimited space gives the text width before layout; the left
                    ' edge then sits that width plus 20 px from the right; e.g. 396 - 80 - 20 =
                    ' 296.
                    mylabel.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
                    Dim mysize As New Windows.Size
                    mysize = mylabel.DesiredSize
                    mylabel.Margin = New Windows.Thickness(Canvas.Width - mysize.Width - 20, Canvas.Height - 15, 0, 0)
                    mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                    Canvas.Children.Add(mylabel)
                End If
            End If
        Else
            ' Without header text all three header controls are emptied.
            TextBlockHeader.Text = ""
            LabHeader1.Content = ""
            LabHeader2.Content = ""
        End If

        ' The centre sits in the middle of the canvas area below the header; e.g. canvas height
        ' 400 and header 30 give CenterY = 185 + 30 = 215.
        CenterX = Canvas.Width / 2
        CenterY = (Canvas.Height - TextBlockHeader.Height) / 2 + TextBlockHeader.Height

        ' The inner chart's house 1 cusp is put at the left; Harmonic charts keep 0° there
        ' instead.
        _TKStart = _InnerHoroskop.Houses(1)
        If _InnerHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            _TKStart = 0
        End If
        Dim mysymbSize As Single
        Dim tkPos As Integer
        ' One 30° ring sector per sign; e.g. with _TKStart 15, sign 1 runs from angle -15 to 15
        ' and sign 2 from 15 to 45.
        For tkPos = 1 To 12
            Dim TKBegin As Single 'Beginn eines TK-Viertels
            TKBegin = (tkPos - 1) * 30 - _TKStart
            Dim TKEnde As Single 'Ende eines TK-Viertels
            TKEnde = TKBegin + 30
            Dim A As Point 'Beginn des inneren Rings (zweiter Ring von aussen)
            ' A and B lie on radius ZoCircle1, C and D on ZoCircle2, at the start and end angle of
            ' the sign; all are scaled to pixels by sc.
            A = New Point(CenterX - ZoCircle1 * Math.Cos(TKBegin * _DegRad) * sc, _
                          CenterY + ZoCircle1 * Math.Sin(TKBegin * _DegRad) * sc)
            Dim B As Point 'Ende des inneren Rings
            B = New Point(CenterX - ZoCircle1 * Math.Cos(TKEnde * _DegRad) * sc, _
                          CenterY + ZoCircle1 * Math.Sin(TKEnde * _DegRad) * sc)
            Dim C As Point 'Beginn des äusseren Rings (erster Ring von aussen)
            C = New Point(CenterX - ZoCircle2 * Math.Cos(TKBegin * _DegRad) * sc, _
                          CenterY + ZoCircle2 * Math.Sin(TKBegin * _DegRad) * sc)
            Dim D As Point 'Ende des äusseren Rings
            D = New Point(CenterX - ZoCircle2 * Math.Cos(TKEnde * _DegRad) * sc, _
                          CenterY + ZoCircle2 * Math.Sin(TKEnde * _DegRad) * sc)

            ' The closed figure runs A to C (line), C to D (arc), D to B (line) and B back to A
            ' (arc), which outlines one ring sector.
            Dim myPathFigure As New Windows.Media.PathFigure
            myPathFigure.StartPoint = A
            Dim LineSegmentAC As New Windows.Media.LineSegment
            LineSegmentAC.Point = C 'Gerade von A nach C
            Dim ArcSegmentCD As New Windows.Media.ArcSegment
            With ArcSegmentCD 'Bogen von C nach D
                .Point = D
                ' Each arc's size is its circle radius in pixels; IsLargeArc False fits because a
                ' sector spans only 30°.
                .Size = New Size(ZoCircle2 * sc, ZoCircle2 * sc)
                .RotationAngle = 0
                .IsLargeArc = False
                .IsStroked = True
                ' The outer arc sweeps counterclockwise from the start angle to the end angle, and
                ' the inner arc returns clockwise, so both follow the same circle direction as the
                ' angles.
                .SweepDirection = Windows.Media.SweepDirection.Counterclockwise
            End With
            Dim LineSegmentDB As New Windows.Media.LineSegment
            LineSegmentDB.Point = B 'Gerade von D nach B
            Dim ArcSegmentBA As New Windows.Media.ArcSegment
            With ArcSegmentBA
                .Point = A 'Bogen von B nach A
                .Size = New Size(ZoCircle1 * sc, ZoCircle1 * sc)
                .RotationAngle = 0
                .IsLargeArc = False
                .IsStroked = True
                .SweepDirection = Windows.Media.SweepDirection.Clockwise
            End With

            Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
            myPathSegmentCollection.Add(LineSegmentAC)
            myPathSegmentCollection.Add(ArcSegmentCD)
            myPathSegmentCollection.Add(LineSegmentDB)
            myPathSegmentCollection.Add(ArcSegmentBA)
            myPathFigure.IsFilled = True
            myPathFigure.IsClosed = True
            myPathFigure.Segments = myPathSegmentCollection
            Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
            myPathFigureCollection.Add(myPathFigure)
            Dim myPathGeometry As New Windows.Media.PathGeometry
            myPathGeometry.Figures = myPathFigureCollection
            Dim myPath As New System.Windows.Shapes.Path
            myPath.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
            myPath.StrokeThickness = ZoStrokeThicknessMain
            myPath.Data = myPathGeometry
            ' The fill comes per sign from ZoFillColor, indexed 1 to 12.
            myPath.Fill = ZoFillColor(tkPos)
            Canvas.Children.Add(myPath)

            'Zeichen des Tierkreises
            Dim myTKZeichenRadius As Single
            ' Sign symbols sit midway between ZoCircleUnit and ZoCircle1, at the centre angle of
            ' each sign (start + 15°).
            myTKZeichenRadius = (ZoCircle1 - ZoCircleUnit) / 2 + ZoCircleUnit
            TKBegin = tkPos * 30 - 15 - _TKStart
            ' Symbol size is 70% of the band width in pixels and at least 1; the last value
            ' computed here is reused for the size of the axis symbols below.
            mysymbSize = (ZoCircle1 - ZoCircleUnit) * sc * 0.7
            mysymbSize = Math.Max(mysymbSize, 1)
            Dim mysymbx As Single = CenterX - myTKZeichenRadius * Math.Cos(TKBegin * _DegRad) * sc - mysymbSize / 2
            Dim mysymbY As Single = CenterY + myTKZeichenRadius * Math.Sin(TKBegin * _DegRad) * sc - mysymbSize / 2
            ' Sign symbol IDs follow each other from symbolID_TKWidder, so sign n uses
            ' symbolID_TKWidder + n - 1; the sign name from TkzName becomes its tooltip.
            Dim x As New UCSymbol(tkPos + UCSymbol.symbolID_TKWidder - 1, mysymbSize, mysymbSize, _
                                             ZoStrokeThicknessTKZeichen, "", mTierkreis.TkzName(tkPos), 0, _
                                             New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                             New Windows.Media.SolidColorBrush(ColorZOZeichen))
            ' Canvas children here get no Canvas.Left/Top, so Margin.Left/Top is their top-left
            ' position; SymbolPlaceIsFree relies on this to find symbol centres.
            x.Margin = New Windows.Thickness(mysymbx, mysymbY, 0, 0)
            Canvas.Children.Add(x)
        Next

        ' Circle at ZoCircleUnit, the inner start of the degree ticks.
        Dim myCircle As New System.Windows.Shapes.Path
        Dim myEllipse As New Windows.Media.EllipseGeometry
        myEllipse.Center = New Windows.Point(CenterX, CenterY)
        myEllipse.RadiusX = ZoCircleUnit * sc
        myEllipse.RadiusY = ZoCircleUnit * sc
        myCircle.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
        myCircle.StrokeThickness = ZoStrokeThicknessUnit
        myCircle.Data = myEllipse
        Canvas.Children.Add(myCircle)

        'Zeichnen Einteilung Tierkreisring
        Dim myPathFigureCollection2 As New Windows.Media.PathFigureCollection
        ' 360 one-degree ticks run from ZoCircleUnit, or from ZoCircleUnit10 at every tenth
        ' degree, out to ZoCircle2; they are collected into one geometry, so all of them form a
        ' single Path.
        Dim tkStep As Integer = 0
        Dim tkPosition As Single
        Do While tkStep <= 359
            tkPosition = tkStep - _TKStart
            Dim X As Point
            Dim Y As Point
            If (tkStep Mod 10 = 0) Then
                X = New Point(CenterX - ZoCircleUnit10 * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircleUnit10 * Math.Sin(tkPosition * _DegRad) * sc)
            Else
                X = New Point(CenterX - ZoCircleUnit * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircleUnit * Math.Sin(tkPosition * _DegRad) * sc)
            End If
            Y = New Point(CenterX - ZoCircle2 * Math.Cos((tkPosition) * _DegRad) * sc, CenterY + ZoCircle2 * Math.Sin((tkPosition) * _DegRad) * sc)
            Dim myPathFigure As New Windows.Media.PathFigure
            myPathFigure.StartPoint = X
            Dim myLineSegment As New Windows.Media.LineSegment
            myLineSegment.Point = Y
            Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
            myPathSegmentCollection.Add(myLineSegment)
            myPathFigure.Segments = myPathSegmentCollection
            myPathFigureCollection2.Add(myPathFigure.Clone)
            tkStep += 1
        Loop
        Dim myPathGeometry2 As New Windows.Media.PathGeometry
        myPathGeometry2.Figures = myPathFigureCollection2
        Dim myPath2 As New System.Windows.Shapes.Path
        myPath2.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
        myPath2.StrokeThickness = ZoStrokeThicknessUnit
        myPath2.Data = myPathGeometry2
        Canvas.Children.Add(myPath2)

        ' The constellation ring is drawn only when the Sternzeichenkreis setting is on.
        If Sternzeichenkreis Then
            drawSternzeichen()
        End If

        'Zeichnen der Achsen für Aszendent/Deszendent - Oben/Unten (Himmel/Erde) 
        If _InnerHoroskop.HouseSystem >= 0 And _InnerHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Harmonic Then
            Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
            Dim Symbol As New Point(CenterX - ZoCircleAxis * sc, CenterY)
            ' mGrafikConf.drawACMCAxis decides per house system whether the AC and MC lines and
            ' symbols are drawn.
            If mGrafikConf.drawACMCAxis(_InnerHoroskop.HouseSystem) Then
                Dim P1 As Point 'Aszendent
                Dim P2 As Point 'Medium Coeli
                Dim myPathFigure As New Windows.Media.PathFigure
                Dim myLineSegment As New Windows.Media.LineSegment
                Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
                ' The AC line runs through the centre from the AC angle to the point 180° further,
                ' at radius ZoCircleAxis.
                tkPosition = _InnerHoroskop.Planets(mObjects.objID_AC).Length - _TKStart
                P1 = New Point(CenterX - ZoCircleAxis * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircleAxis * Math.Sin(tkPosition * _DegRad) * sc)
                myPathFigure.StartPoint = P1
                tkPosition += 180
                myLineSegment.Point = New Point(CenterX - ZoCircleAxis * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircleAxis * Math.Sin(tkPosition * _DegRad) * sc)
                myPathSegmentCollection.Add(myLineSegment)
                myPathFigure.Segments = myPathSegmentCollection
                ' The AC figure is cloned before myPathFigure is reused for the MC line, so
                ' changing StartPoint and the segment afterwards does not move the AC line.
                myPathFigureCollection.Add(myPathFigure.Clone())
                tkPosition = _InnerHoroskop.Planets(mObjects.objID_MC).Length - _TKStart
                P2 = New Point(CenterX - ZoCircleAxis * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircleAxis * Math.Sin(tkPosition * _DegRad) * sc)
                myPathFigure.StartPoint = P2
                tkPosition += 180
                myLineSegment.Point = New Point(CenterX - ZoCircleAxis * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircleAxis * Math.Sin(tkPosition * _DegRad) * sc)
                myPathSegmentCollection.Add(myLineSegment)
                myPathFigure.Segments = myPathSegmentCollection
                myPathFigureCollection.Add(myPathFigure)

                Dim myPathGeometry As New Windows.Media.PathGeometry
                myPathGeometry.Figures = myPathFigureCollection
                Dim myPath As New System.Windows.Shapes.Path
                myPath.StrokeThickness = ZoStrokeThicknessMain
                myPath.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
                myPath.Data = myPathGeometry
                myPath.IsHitTestVisible = False ' Mouse-Klicks gehen durch die Linie hindurch, so werden Planpositionen nicht verdeckt
                Canvas.Children.Add(myPath)

                'Achsenpunkte AC/MC/DC/IC
                Dim myTKZeichenRadius As Single
                ' Axis symbols are 0.7 of the sign symbol size from the zodiac loop above.
                myTKZeichenRadius = mysymbSize * 0.7

                Dim mysymbName As String
                Dim mySymbol As UCSymbol

                ' Each axis point is drawn only when the chart marks it active.
                If _InnerHoroskop.HoroskopPlanetActive(mObjects.getObjectID("H_AC")) Then
                    mysymbName = mObjects.getName(mObjects.objID_AC) & " in " & _
                                 mTierkreis.GradToTKZeichen(_InnerHoroskop.Planets(mObjects.objID_AC).Length) & " " & _
                                 mTierkreis.GradToGMS(_InnerHoroskop.Planets(mObjects.objID_AC).Length Mod 30, False, False, False)

                    mySymbol = New UCSymbol(mObjects.Ext2GraphicID(mObjects.objID_AC), myTKZeichenRadius, myTKZeichenRadius, _
                                                           ZoStrokeThicknessMain / 2, "", mysymbName, 0, _
                                                           New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                                           New Windows.Media.SolidColorBrush(ColorPlanets))
                    ' The AC symbol sits at the AC axis end, shifted up by 1.8 symbol sizes.
                    mySymbol.Margin = New Windows.Thickness((P1.X), (P1.Y - myTKZeichenRadius * 1.8), 0, 0)

                    If GradeEinzeichnen Then 'Eingrade ausgeben
                        Dim mylabel As New Windows.Controls.Label
                        mylabel.Padding = New Windows.Thickness(0)
                        mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                        ' The label height is at least 2 px and the font size at least 1, so tiny
                        ' charts still get valid values.
                        mylabel.Height = Math.Max(myTKZeichenRadius / 1.8, 2)
                        mylabel.Content = mTierkreis.GradToGMS(_InnerHoroskop.Planets(mObjects.objID_AC).Length Mod 30, False, False, False)
                        mylabel.FontSize = Math.Max(Int(myTKZeichenRadius * 0.5), 1)
                        mylabel.Margin = New Windows.Thickness(P1.X - myTKZeichenRadius / 6, P1.Y - myTKZeichenRadius * 0.8, 0, 0)
                        mylabel.Tag = 1
                        Canvas.Children.Add(mylabel)
                    End If
                    Canvas.Children.Add(mySymbol)
                    AddHandler mySymbol.MouseDown, AddressOf _PlanetClick
                    ' Storing the symbol lets PlanetHighlight find it; removePlanets only deletes
                    ' axis symbols when includeACMC is True.
                    _InnerHoroskop.Planets(mObjects.objID_AC).SymbObject = mySymbol
                    'Auslösung von Ereignissen
                    If _Presentation <> mGrafikConf.ePresentations.Minigrafik Then
                        ' For the two-ring types the ID gets +100 in SubInt1; PlanetHighlight and
                        ' _PlanetClick read that offset, and _PlanetClick ignores IDs of 100 or
                        ' more.
                        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _
                          _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                           _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                           _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                            mySymbol.SubInt1 = CInt(mObjects.objID_AC + 100)
                        Else
                            mySymbol.SubInt1 = mObjects.objID_AC
                        End If
                        AddHandler mySymbol.MouseEnter, AddressOf _planetHighlightOn
                        AddHandler mySymbol.MouseLeave, AddressOf _PlanetHighlightOff
                    End If
                End If

                If _InnerHoroskop.HoroskopPlanetActive(mObjects.getObjectID("H_MC")) Then
                    ' On the right half of the wheel the MC symbol moves down by half a symbol
                    ' size.
                    If P2.X > CenterX Then
                        P2.Y += 0.5 * myTKZeichenRadius
                    End If
                    mysymbName = mObjects.getName(mObjects.objID_MC) & " in " & _
                                 mTierkreis.GradToTKZeichen(_InnerHoroskop.Planets(mObjects.objID_MC).Length) & " " & _
                                 mTierkreis.GradToGMS(_InnerHoroskop.Planets(mObjects.objID_MC).Length Mod 30, False, False, False)

                    mySymbol = New UCSymbol(mObjects.Ext2GraphicID(mObjects.objID_MC), myTKZeichenRadius, myTKZeichenRadius, _
                                                           ZoStrokeThicknessMain / 2, "", mysymbName, 0, _
                                                           New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                                           New Windows.Media.SolidColorBrush(ColorPlanets))
                    mySymbol.Margin = New Windows.Thickness((P2.X) + myTKZeichenRadius * 0.5, P2.Y, 0, 0)

                    If GradeEinzeichnen Then 'Eingrade ausgeben
                        Dim mylabel As New Windows.Controls.Label
                        mylabel.Padding = New Windows.Thickness(0)
                        mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                        mylabel.Height = myTKZeichenRadius / 1.8
                        mylabel.Content = mTierkreis.GradToGMS(_InnerHoroskop.Planets(mObjects.objID_MC).Length Mod 30, False, False, False)
                        mylabel.FontSize = Math.Max(Int(myTKZeichenRadius * 0.5), 1)
                        mylabel.Margin = New Windows.Thickness(P2.X + myTKZeichenRadius * 0.5, P2.Y - myTKZeichenRadius / 2, 0, 0)
                        mylabel.Tag = 1
                        Canvas.Children.Add(mylabel)
                    End If
                    Canvas.Children.Add(mySymbol)
                    AddHandler mySymbol.MouseDown, AddressOf _PlanetClick
                    _InnerHoroskop.Planets(mObjects.objID_MC).SymbObject = mySymbol
                    'Auslösung von Ereignissen
                    If _Presentation <> mGrafikConf.ePresentations.Minigrafik Then
                        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _
                         _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                          _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                            mySymbol.SubInt1 = CInt(mObjects.objID_MC + 100)
                        Else
                            mySymbol.SubInt1 = mObjects.objID_MC
                        End If

                        AddHandler mySymbol.MouseEnter, AddressOf _planetHighlightOn
                        AddHandler mySymbol.MouseLeave, AddressOf _PlanetHighlightOff

                    End If
                End If

                If _InnerHoroskop.HoroskopPlanetActive(mObjects.getObjectID("H_DC")) Then
                    Dim La As Double
                    ' DC longitude = AC + 180, wrapped below 360; e.g. AC 200 gives DC 20.
                    La = _InnerHoroskop.Planets(mObjects.objID_AC).Length + 180
                    If La >= 360 Then La -= 360
                    ' The DC symbol sits at the right end of the horizontal axis rather than at a
                    ' computed angle; that spot is 180° from the angle of house 1, which lies at
                    ' the left here.
                    P2 = New Point(CenterX + ZoCircleAxis * sc - myTKZeichenRadius, CenterY)
                    mysymbName = mObjects.getName(mObjects.objID_DC) & " in " & _
                                 mTierkreis.GradToTKZeichen(CSng(La)) & " " & _
                                 mTierkreis.GradToGMS(CSng(La Mod 30), False, False, False)

                    mySymbol = New UCSymbol(mObjects.Ext2GraphicID(mObjects.objID_DC), myTKZeichenRadius, myTKZeichenRadius, _
                                                           ZoStrokeThicknessMain / 2, "", mysymbName, 0, _
                                                           New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                                           New Windows.Media.SolidColorBrush(ColorPlanets))
                    mySymbol.Margin = New Windows.Thickness((P2.X), (P2.Y) + myTKZeichenRadius / 6, 0, 0)
                    Canvas.Children.Add(mySymbol)
                    If GradeEinzeichnen Then 'Eingrade ausgeben
                        Dim mylabel As New Windows.Controls.Label
                        mylabel.Padding = New Windows.Thickness(0)
                        mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                        mylabel.Height = Math.Max(myTKZeichenRadius / 1.8, 2)
                        mylabel.Content = mTierkreis.GradToGMS(CSng(La Mod 30), False, False, False)
                        mylabel.FontSize = Math.Max(Int(myTKZeichenRadius * 0.5), 1)
                        mylabel.Margin = New Windows.Thickness(P2.X, P2.Y - myTKZeichenRadius * 0.8, 0, 0)
                        mylabel.Tag = 1
                        Canvas.Children.Add(mylabel)
                    End If

                    'Auslösung Ereignisse
                    AddHandler mySymbol.MouseDown, AddressOf _PlanetClick
                    _InnerHoroskop.Planets(mObjects.objID_DC).SymbObject = mySymbol
                    'Auslösung von Ereignissen
                    If _Presentation <> mGrafikConf.ePresentations.Minigrafik Then
                        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _
                         _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                          _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                            mySymbol.SubInt1 = CInt(mObjects.objID_DC + 100)
                        Else
                            mySymbol.SubInt1 = mObjects.objID_DC
                        End If

                        AddHandler mySymbol.MouseEnter, AddressOf _planetHighlightOn
                        AddHandler mySymbol.MouseLeave, AddressOf _PlanetHighlightOff
                    End If
                End If


                If _InnerHoroskop.HoroskopPlanetActive(mObjects.getObjectID("H_IC")) Then
                    Dim La As Double
                    ' IC longitude = MC + 180, wrapped like the DC; unlike the DC its place is
                    ' computed from the angle, and on the left half it moves up by half a symbol
                    ' size.
                    La = _InnerHoroskop.Planets(mObjects.objID_MC).Length + 180
                    If La >= 360 Then La -= 360
                    tkPosition = CSng(La - _TKStart)
                    P2 = New Point(CenterX - ZoCircleAxis * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircleAxis * Math.Sin(tkPosition * _DegRad) * sc)
                    If P2.X < CenterX Then P2.Y -= 0.5 * myTKZeichenRadius
                    mysymbName = mObjects.getName(mObjects.objID_IC) & " in " & _
                                 mTierkreis.GradToTKZeichen(CSng(La)) & " " & _
                                 mTierkreis.GradToGMS(CSng(La Mod 30), False, False, False)

                    mySymbol = New UCSymbol(mObjects.Ext2GraphicID(mObjects.objID_IC), myTKZeichenRadius, myTKZeichenRadius, _
                                                           ZoStrokeThicknessMain / 2, "", mysymbName, 0, _
                                                           New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                                           New Windows.Media.SolidColorBrush(ColorPlanets))
                    ' The IC symbol and its label are placed two symbol sizes left of the axis
                    ' point.
                    mySymbol.Margin = New Windows.Thickness(P2.X - 2 * myTKZeichenRadius, (P2.Y - myTKZeichenRadius), 0, 0)
                    Canvas.Children.Add(mySymbol)
                    If GradeEinzeichnen Then 'Eingrade ausgeben
                        Dim mylabel As New Windows.Controls.Label
                        mylabel.Padding = New Windows.Thickness(0)
                        mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                        mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                        mylabel.Height = myTKZeichenRadius / 1.8
                        mylabel.Content = mTierkreis.GradToGMS(CSng(La Mod 30), False, False, False)
                        mylabel.FontSize = Math.Max(Int(myTKZeichenRadius * 0.5), 1)
                        mylabel.Margin = New Windows.Thickness(P2.X - 2 * myTKZeichenRadius, P2.Y - myTKZeichenRadius / 6, 0, 0)
                        mylabel.Tag = 1
                        Canvas.Children.Add(mylabel)
                    End If
                    'Auslösung Ereignisse
                    AddHandler mySymbol.MouseDown, AddressOf _PlanetClick
                    _InnerHoroskop.Planets(mObjects.objID_IC).SymbObject = mySymbol
                    'Auslösung von Ereignissen
                    If _Presentation <> mGrafikConf.ePresentations.Minigrafik Then
                        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _
                            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                            mySymbol.SubInt1 = CInt(mObjects.objID_IC + 100)
                        Else
                            mySymbol.SubInt1 = mObjects.objID_IC
                        End If
                        AddHandler mySymbol.MouseEnter, AddressOf _planetHighlightOn
                        AddHandler mySymbol.MouseLeave, AddressOf _PlanetHighlightOff
                    End If
                End If

            End If

            'Zeichnen der Strahlen für Häuser
            Dim myPathFigureCollection3 As New Windows.Media.PathFigureCollection
            ' Each of the six lines runs from cusp n through the centre to the point 180° away, so
            ' cusps 7 to 12 are drawn only as the far ends of cusps 1 to 6.
            Dim tkHouse As Integer
            For tkHouse = 1 To 6
                tkPosition = _InnerHoroskop.Houses(tkHouse) - _TKStart
                Dim P1 As Point
                Dim P2 As Point
                P1 = New Point(CenterX - ZoCircle2 * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircle2 * Math.Sin(tkPosition * _DegRad) * sc)
                tkPosition += 180
                P2 = New Point(CenterX - ZoCircle2 * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircle2 * Math.Sin(tkPosition * _DegRad) * sc)
                Dim myPathFigure As New Windows.Media.PathFigure
                Dim myLineSegment As New Windows.Media.LineSegment
                Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
                myPathFigure.StartPoint = P1
                myLineSegment.Point = P2
                myPathSegmentCollection.Add(myLineSegment)
                myPathFigure.Segments = myPathSegmentCollection
                myPathFigureCollection3.Add(myPathFigure)
            Next
            Dim myPathGeometry3 As New Windows.Media.PathGeometry
            myPathGeometry3.Figures = myPathFigureCollection3
            Dim myPath3 As New System.Windows.Shapes.Path
            myPath3.StrokeThickness = ZoStrokeThicknessUnit
            myPath3.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
            myPath3.Data = myPathGeometry3
            myPath3.IsHitTestVisible = False ' Mouse-Klicks gehen durch die Linie hindurch, so werden Planpositionen nicht verdeckt
            Canvas.Children.Add(myPath3)

            'Markieren Haus (Vollfarbe)
            If _Device = mGrafikConf.eDevices.Screen And _InnerHoroskop.HighlightHouse > 0 And _InnerHoroskop.HighlightHouse <= 12 Then
                tkPosition = _InnerHoroskop.Houses(_InnerHoroskop.HighlightHouse) - _TKStart
                Dim P1 As Point
                Dim P2 As Point
                P1 = New Point(CenterX - ZoCircle2 * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircle2 * Math.Sin(tkPosition * _DegRad) * sc)
                ' The wedge ends at the next cusp; for house 12 it ends at angle 0, which is house
                ' 1 because _TKStart is house 1 in this block.
                If _InnerHoroskop.HighlightHouse <= 11 Then
                    tkPosition = _InnerHoroskop.Houses(_InnerHoroskop.HighlightHouse + 1) - _TKStart
                Else
                    tkPosition = 0
                End If
                P2 = New Point(CenterX - ZoCircle2 * Math.Cos(tkPosition * _DegRad) * sc, CenterY + ZoCircle2 * Math.Sin(tkPosition * _DegRad) * sc)
                ' Zeichnen Tortenstück
                Dim myPathFigure As New Windows.Media.PathFigure
                Dim PC As New Point(CenterX, CenterY)
                myPathFigure.StartPoint = PC
                Dim LineSegmentPCtoP1 As New Windows.Media.LineSegment
                LineSegmentPCtoP1.Point = P1
                Dim ArcSegmentP1ToP2 As New Windows.Media.ArcSegment
                With ArcSegmentP1ToP2
                    .Point = P2
                    .Size = New Size(ZoCircle2 * sc, ZoCircle2 * sc)
                    .RotationAngle = 0
                    ' IsLargeArc False makes the wedge take the shorter arc between the two cusps.
                    .IsLargeArc = False
                    .IsStroked = True
                    .SweepDirection = Windows.Media.SweepDirection.Counterclockwise
                End With
                Dim LineSegmentP2toPC As New Windows.Media.LineSegment
                LineSegmentP2toPC.Point = PC
                Dim PathSegmentCollection As New Windows.Media.PathSegmentCollection
                PathSegmentCollection.Add(LineSegmentPCtoP1)
                PathSegmentCollection.Add(ArcSegmentP1ToP2)
                PathSegmentCollection.Add(LineSegmentP2toPC)
                myPathFigure.IsFilled = True
                myPathFigure.IsClosed = True
                myPathFigure.Segments = PathSegmentCollection
                Dim PathFigureCollection As New Windows.Media.PathFigureCollection
                PathFigureCollection.Add(myPathFigure)
                Dim myPathGeometry As New Windows.Media.PathGeometry
                myPathGeometry.Figures = PathFigureCollection
                Dim myPath As New System.Windows.Shapes.Path
                myPath.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
                myPath.StrokeThickness = ZoStrokeThicknessMain
                myPath.Data = myPathGeometry
                myPath.Fill = Windows.Media.Brushes.Yellow
                Canvas.Children.Add(myPath)
            End If

            'Zeichnen Nummern der Häuser
            Dim tkI As Integer = 1
            Dim TKMitte As Single
            Dim TKEnd As Single
            ' House numbers sit at the middle of each house; an end cusp below the start is lifted
            ' by 360, e.g. house 12 at 350 and house 1 at 20 give a middle of (380 - 350)/2 + 350
            ' = 365.
            Do While tkI <= 12
                If tkI < 12 Then
                    TKEnd = _InnerHoroskop.Houses(tkI + 1)
                Else
                    TKEnd = _InnerHoroskop.Houses(1)
                End If
                If TKEnd < _InnerHoroskop.Houses(tkI) Then
                    TKEnd += 360
                End If

                Dim myNummerRadius As Single
                ' The numbers sit midway between ZoCircleInner and ZoCircleInnerHouse, at 70% of
                ' that band width and at least 20 px.
                myNummerRadius = (ZoCircleInnerHouse - ZoCircleInner) / 2 + ZoCircleInner
                TKMitte = (TKEnd - _InnerHoroskop.Houses(tkI)) / 2 + _InnerHoroskop.Houses(tkI) - _TKStart
                mysymbSize = (ZoCircleInnerHouse - ZoCircleInner) * sc * 0.7
                mysymbSize = Math.Max(mysymbSize, 20)

                Dim mysymbx As Single = CenterX - myNummerRadius * Math.Cos(TKMitte * _DegRad) * sc - mysymbSize / 2
                Dim mysymbY As Single = CenterY + myNummerRadius * Math.Sin(TKMitte * _DegRad) * sc - mysymbSize / 2
                Dim mysymbName As String
                ' Single-digit numbers get a leading space so every number has two characters,
                ' e.g. "3" becomes " 3".
                Dim mystring2 As String = tkI
                If tkI < 10 Then mystring2 = " " & mystring2
                mysymbName = mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & tkI & ": " & mTierkreis.GradToGMS(_InnerHoroskop.Houses(tkI) Mod 30, False, False, False)
                Dim x As New UCSymbol(45, mysymbSize, _
                                                 mysymbSize, 1, mystring2, mysymbName, 0, _
                                                 New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                                 New Windows.Media.SolidColorBrush(ColorPlanets))
                x.Margin = New Windows.Thickness(mysymbx, mysymbY, 0, 0)
                Canvas.Children.Add(x)
                ' Cusp degrees are written only for houses 2, 3, 5 and 6.
                If GradeEinzeichnen And ((tkI = 2) Or (tkI = 3) Or (tkI = 5) Or (tkI = 6)) Then
                    'Ein Grad ausgeben
                    Dim mylabel As New Windows.Controls.Label
                    mylabel.Padding = New Windows.Thickness(0)
                    mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                    mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                    mylabel.Height = mysymbSize / 1.8
                    mylabel.Content = "(" & mTierkreis.GradToGMS(_InnerHoroskop.Houses(tkI) Mod 30, False, False, False) & ")"
                    mylabel.FontSize = Math.Max(Int(mysymbSize * 0.4), 1)
                    mylabel.Margin = New Windows.Thickness(mysymbx, mysymbY + mysymbSize * 0.8, 0, 0)
                    mylabel.Tag = 1
                    Canvas.Children.Add(mylabel)
                End If
                tkI += 1
            Loop
        End If

        ' Drawn before the aspects when they run through the inner circle, so the aspect lines lie
        ' on top of the filled circle.
        If ZoAspectThroughInnerCircle Then DrawInnerCircle()

        'Aspekte zwischen den Planeten
        Select Case _Horoskop.HoroskopType
            ' Transit and Synastry take the first planet's angle from the inner chart and the
            ' second from the outer one; the aspect data still comes from _Horoskop.
            Case clHoroskop.eHoroskopType.Transit, clHoroskop.eHoroskopType.Synastrie
                'Transit: Inner Radix, Outer Transit
                'Synastrie: Inner Radix Partner1 (1. erzeugtes Horoskop), Outer Radix Partner2
                DrawAspects(_InnerHoroskop, _OuterHoroskop)
            Case clHoroskop.eHoroskopType.Direktion, clHoroskop.eHoroskopType.Progression
                If mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ProgressionSimple, False) Then
                    DrawAspects(_InnerHoroskop, _InnerHoroskop)
                Else
                    'Inner: Radix, Outer: Progression oder Direktion
                    DrawAspects(_InnerHoroskop, _OuterHoroskop)
                End If
            Case Else
                'Fall: Radix, Combin, ...
                'Inner: Radix
                'Outer: Radix
                DrawAspects(_Horoskop, _Horoskop)
        End Select

        ' Drawn after the aspects otherwise, so its background fill covers the aspect lines inside
        ' its radius.
        If ZoAspectThroughInnerCircle = False Then DrawInnerCircle()

        'Innerster / äusserer Kreis
        DrawPlanets(True) 'Inner
        ' An outer ring is drawn only when an outer chart exists; Solar, Lunar and Harmonic also
        ' need the RadixPlanetenAußen setting.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _
            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Or _
            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            If (_OuterHoroskop IsNot Nothing) AndAlso mGrafikConf.RadixPlanetenAußen Then
                DrawPlanets(False)
            End If
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _
            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            If _OuterHoroskop IsNot Nothing Then
                DrawPlanets(False)
            End If
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            If _OuterHoroskop IsNot Nothing Then
                DrawPlanets(False)
                'Synastrieaspekte
                For tkI As Integer = 1 To mObjects.maxObjectExtended - 1
                    _Horoskop.Planets(tkI).SymbObject = _OuterHoroskop.Planets(tkI).SymbObject
                    _Horoskop.Planets(tkI).SymbUnitline = _OuterHoroskop.Planets(tkI).SymbUnitline
                Next
            End If
        End If
        mDebug.Logfile("UCHoroskopGrafik\DrawfULL", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' The background-coloured disk hides whatever was drawn earlier inside ZoCircleInner.
    ''' </summary>
    Private Sub DrawInnerCircle()
        'Innerer Kreis mit Hintergrundfarbe gefüllt, damit innerhalb kein Aspektrad angezeigt wird
        Dim myInnerCircle As New System.Windows.Shapes.Path
        Dim myEllipse3 As New Windows.Media.EllipseGeometry
        myEllipse3.Center = New Windows.Point(CenterX, CenterY)
        myEllipse3.RadiusX = ZoCircleInner * sc
        myEllipse3.RadiusY = ZoCircleInner * sc
        myInnerCircle.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
        myInnerCircle.StrokeThickness = ZoStrokeThicknessMain
        myInnerCircle.Data = myEllipse3

        myInnerCircle.Fill = New Windows.Media.SolidColorBrush(_BackgroundColor)

        Canvas.Children.Add(myInnerCircle)
    End Sub

    ''' <summary>
    ''' Erstellen der Planetsymbole innerer oder äusserer Horoskop
    ''' </summary>
    ''' <param name="pInnerPosition">Planetensymbole für inneren (TRUE) /äusseren (FALSE) Radius einzeichnen</param>
    ''' <remarks></remarks>
    Private Sub DrawPlanets(ByVal pInnerPosition As Boolean)
        ' Places every active planet of one ring. When a planet finds no free spot, all symbols of
        ' that ring are removed and the pass restarts at ID 1 with a scale 0.8 times smaller.
        mDebug.Logfile("UCHoroskopGrafik\DrawPlanets", "----- Start", 2)
        Dim myHor As clHoroskop
        Dim myPlan As Integer
        Dim doAll As Boolean = False
        If pInnerPosition Then
            myHor = _InnerHoroskop
            ' Harmonic charts with a house system, and house systems 9, 5 and 6, also place AC,
            ' MC, DC and IC as ordinary planets, since DrawFull draws no axis symbols for them.
            If _InnerHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic And _InnerHoroskop.HouseSystem >= 0 Then doAll = True
            If (_InnerHoroskop.HouseSystem = 9) _
                Or (_InnerHoroskop.HouseSystem = 5) _
                Or (_InnerHoroskop.HouseSystem = 6) Then 'Bei diesen Systemen ist keine AC-MC - Achse vorhanden
                doAll = True
            End If
        Else 'Aussenster Ring
            myHor = _OuterHoroskop
            ' The outer ring includes the axis points whenever the outer chart has a house system.
            If _OuterHoroskop.HouseSystem >= 0 Then doAll = True
        End If

        'Zeichnen Planeten
        Dim myPlanetenSkalierung As Single = 1

        ' Runs until every ID up to objID_PointOfFortune is placed or the scale has dropped too
        ' far.
        Dim iterateFailed As Boolean = False
        Dim myVersuch As Integer = 1
        Do Until myVersuch > mObjects.objID_PointOfFortune Or iterateFailed
            myPlan = myVersuch
            ' And binds tighter than Or, so the first part reads "not an axis point, or doAll";
            ' the planet must also be active and have a longitude of 0 or more.
            If (myPlan <> mObjects.objID_AC And myPlan <> mObjects.objID_MC And myPlan <> mObjects.objID_DC And myPlan <> mObjects.objID_IC Or doAll) AndAlso _
                (myHor.HoroskopPlanetActive(myPlan) And myHor.Planets(myPlan).Length >= 0) Then
                ' PositionPlanet returns 1 or 0, which the If treats as True or False; the layout
                ' pass runs after each placed symbol.
                If PositionPlanet(myHor, myPlan, myPlanetenSkalierung, pInnerPosition) Then
                    Canvas.UpdateLayout()
                Else
                    ' Scales tried: 1, 0.8, 0.64 and so on down to 0.8⁷ ≈ 0.21; the next, 0.8⁸ ≈
                    ' 0.17, is below 0.2 and ends the attempt. myVersuch = 0 becomes 1 at the loop
                    ' end, so the pass restarts with the first planet.
                    myPlanetenSkalierung *= 0.8
                    myVersuch = 0
                    If myPlanetenSkalierung < 0.2 Then
                        mDebug.Logfile("UCHoroskopGrafik\DrawPlanets", "Planet positioning failed", 1)
                        MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_SymbPositionNotPossible), mTexts.Txt(mTexts.eTxt.Head_DrawHoroscope))
                        iterateFailed = True
                    Else
                        ' For the inner ring the axis symbols drawn by DrawFull are kept, while
                        ' for the outer ring they are removed with the rest.
                        removePlanets(myHor, Not pInnerPosition)
                    End If
                End If

            End If
            myVersuch += 1
        Loop
        ' Tells mPlaneten the type of the displayed chart again after placement.
        mPlaneten.SetHoroskopTyp(_Horoskop.HoroskopType)
        mDebug.Logfile("UCHoroskopGrafik\DrawPlanets", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' Removes one chart's planet symbols and unit lines, optionally with the axis points, and also
    ''' every Label whose Tag is Nothing, which covers the degree labels made during placement.
    ''' </summary>
    Private Sub removePlanets(ByVal myHor As clHoroskop, ByVal includeACMC As Boolean)
        'All Symbols/Symbols Lines from myHor
        ' Delete Label Content
        Dim mypl As Integer
        Dim ctlI As Integer
        For mypl = 0 To mObjects.maxObjectExtended
            ' Not binds tighter than And, so axis IDs are skipped unless includeACMC is True.
            If includeACMC Or Not mypl = mObjects.objID_AC And Not mypl = mObjects.objID_MC And Not mypl = mObjects.objID_DC And Not mypl = mObjects.objID_IC Then
                If myHor.Planets(mypl).SymbObject IsNot Nothing Then Canvas.Children.Remove(myHor.Planets(mypl).SymbObject)
                If myHor.Planets(mypl).SymbUnitline IsNot Nothing Then Canvas.Children.Remove(myHor.Planets(mypl).SymbUnitline)
            End If
        Next
        ' The loop runs backwards because each removal shifts the later children down.
        For ctlI = Canvas.Children.Count - 1 To 0 Step -1
            If TypeOf Canvas.Children(ctlI) Is Windows.Controls.Label Then
                If CType(Canvas.Children(ctlI), Windows.Controls.Label).Tag Is Nothing Then
                    Canvas.Children.Remove(Canvas.Children(ctlI)) 'Canvas.Children.Count will update automatic
                End If
            End If

        Next
        Canvas.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Takes the symbols of pHoroskop off the canvas and places the inner ring again;
    ''' DrawPlanets(True) draws from _InnerHoroskop, the chart chosen by the last DrawFull or
    ''' DrawHorozontGraphic.
    ''' </summary>
    Public Sub RedrawPlanets(ByVal pHoroskop As clHoroskop)
        mDebug.Logfile("UCHoroskopGrafik\RedrawPlanets", "----- Start", 2)
        For i2 As Integer = 0 To mObjects.maxObjectExtended
            Canvas.Children.Remove(pHoroskop.Planets(i2).SymbObject)
            Canvas.Children.Remove(pHoroskop.Planets(i2).SymbUnitline)
        Next
        _Horoskop = pHoroskop
        DrawPlanets(True)
        mDebug.Logfile("UCHoroskopGrafik\RedrawPlanets", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' Returns 1 when a spot was found and the symbol added, otherwise 0.
    ''' </summary>
    Private Function PositionPlanet(ByVal pHoroskop As clHoroskop, ByVal pPlan As Integer, ByVal pSymbScale As Single, ByVal pInnerPosition As Boolean) As Integer
        If pInnerPosition Then
            PositionPlanet = PositionPlanetInner(pHoroskop, pPlan, pSymbScale)
        Else
            PositionPlanet = PositionPlanetOuter(pHoroskop, pPlan, pSymbScale)
        End If
    End Function


    ''' <summary>
    ''' Searches the inner ring: for each angle offset it steps the radius inward until
    ''' SymbolPlaceIsFree succeeds. It then adds the symbol, an optional degree label and a unit
    ''' line back to the zodiac ring.
    ''' </summary>
    Private Function PositionPlanetInner(ByVal pHoroskop As clHoroskop, ByVal pPlan As Integer, ByVal pSymbScale As Single) As Integer
        Dim myPlanPos As Single
        Dim myPlanPosOrg As Double
        Dim myVariation As Single
        Dim myRadius As Single
        Dim myPlanFound As Boolean = False

        Dim myPlaSymbolSizeScaled As Single
        Dim myPlanetenKreis As Single
        Dim X, Y As Single
        Dim X2, Y2 As Single
        Dim mySymbol As UCSymbol
        Dim myPdR As Single
        Dim maxVariantionGrad As Single = 6

        ' The planet band has the width of the tick ring (ZoCircleUnit - ZoCircle2), doubled when
        ' degree labels are drawn.
        myPlanetenKreis = ZoCircleUnit - ZoCircle2
        If GradeEinzeichnen = True Then
            myPlanetenKreis = myPlanetenKreis * 2
        End If

        myPlaSymbolSizeScaled = PlaSymbolSize * pSymbScale

        Dim mySpeed As Double
        Dim myAzi As Double
        With pHoroskop.Planets(pPlan)
            myPlanPosOrg = .Length
            mySpeed = .Speed
            myAzi = .Azimut
        End With
        myPlanPos = myPlanPosOrg - _TKStart
        myVariation = 0

        ' Offsets are tried up to 6° on either side of the true angle.
        Do While Math.Abs(myVariation) <= maxVariantionGrad And Not myPlanFound
            myRadius = ZoCircle2 - myPlanetenKreis - myPlaSymbolSizeScaled / 2
            ' The radius starts half a symbol inside the band and steps inward by a quarter symbol
            ' while it stays above ZoCircleInnerHouse plus one symbol size.
            Do While myRadius > ZoCircleInnerHouse + PlaSymbolSize * pSymbScale And Not myPlanFound
                X = CenterX - myRadius * Math.Cos((myPlanPos + myVariation) * _DegRad) * sc
                Y = CenterY + myRadius * Math.Sin((myPlanPos + myVariation) * _DegRad) * sc

                ' X and Y are the candidate centre in pixels, while the size is passed in chart
                ' units; SymbolPlaceIsFree applies sc itself.
                myPlanFound = SymbolPlaceIsFree(pHoroskop, pPlan, X, Y, PlaSymbolSize * pSymbScale)
                If Not myPlanFound Then myRadius -= PlaSymbolSize * pSymbScale / 4
            Loop
            If Not myPlanFound Then
                'Abwechselnd auf beiden Seiten der Originalposition probieren, mit zunehmendem Abstand
                If myVariation > 0 Then
                    myVariation = -myVariation
                Else
                    myVariation = -myVariation + 2
                End If

            End If
        Loop

        If myPlanFound Then
            'Position gefunden, OK
            PositionPlanetInner = 1
            ' The tooltip names the planet, its sign and degrees within the sign, plus a
            ' retrograde note when Speed is negative.
            Dim mySymbName As String
            mySymbName = mObjects.getName(pPlan) & " " & mTexts.Txt(mTexts.eTxt.DiaIn) & " " & _
                         mTierkreis.GradToTKZeichen(myPlanPosOrg) & " " & _
                         mTierkreis.GradToGMS(myPlanPosOrg Mod 30, False, False, False)
            If mySpeed < 0 Then mySymbName &= " " & mTexts.Txt(mTexts.eTxt.TxRetrograd)

            mySymbol = New UCSymbol(mObjects.Ext2GraphicID(pPlan), myPlaSymbolSizeScaled * sc, myPlaSymbolSizeScaled * sc, _
                                     PlaSymbolStroke * pSymbScale, "", mySymbName, 0.9, _
                                     New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                     New Windows.Media.SolidColorBrush(ColorPlanets))
            ' The same centre is turned into a top-left Margin by subtracting half the symbol size
            ' in pixels.
            X = CenterX - myRadius * Math.Cos((myPlanPos + myVariation) * _DegRad) * sc - myPlaSymbolSizeScaled / 2 * sc
            Y = CenterY + myRadius * Math.Sin((myPlanPos + myVariation) * _DegRad) * sc - myPlaSymbolSizeScaled / 2 * sc
            mySymbol.Margin = New Windows.Thickness(X, Y, 0, 0)
            Canvas.Children.Add(mySymbol)

            If GradeEinzeichnen Then 'Eingrade ausgeben
                Dim mylabel As New Windows.Controls.Label
                mylabel.Padding = New Windows.Thickness(0)
                mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                mylabel.Height = myPlaSymbolSizeScaled * sc / 2.2
                ' In the horizon modes the label shows Azimut - 90 instead of degrees within the
                ' sign.
                If _Mode = eHorMode.HorizontSystem Or _Mode = eHorMode.PrintHorizontSystem Then
                    mylabel.Content = mTierkreis.GradToGMS(myAzi - 90, False, False, False)
                Else
                    mylabel.Content = mTierkreis.GradToGMS(myPlanPosOrg Mod 30, False, False, False)
                End If
                If mySpeed < 0 Then mylabel.Content &= "R"
                ' Font size is 30% of the symbol size in pixels, cut to whole units by Int, and at
                ' least 0.2.
                mylabel.FontSize = Math.Max(Int(myPlaSymbolSizeScaled * sc * 0.3), 0.2)
                mylabel.Margin = New Windows.Thickness(X, Y + myPlaSymbolSizeScaled * sc * 0.9, 0, 0)
                Canvas.Children.Add(mylabel)
            End If

            'Visuelle Unterstützung
            myPlanPos = myPlanPosOrg - _TKStart
            ' The unit line runs from ZoCircle2 at the true longitude inward by one tick-ring
            ' width to myPdR.
            myPdR = ZoCircle2 - (ZoCircleUnit - ZoCircle2)

            X = CenterX - ZoCircle2 * Math.Cos(myPlanPos * _DegRad) * sc
            Y = CenterY + ZoCircle2 * Math.Sin(myPlanPos * _DegRad) * sc
            ' The offset is scaled down for the line end; e.g. offset 4, myRadius equal to
            ' ZoCircle2 and myPdR 10% below ZoCircle2 give 4 · 1 · 0.1 = 0.4°.
            myVariation = myVariation * (myRadius / ZoCircle2) * (ZoCircle2 - myPdR) / ZoCircle2

            X2 = CenterX - myPdR * Math.Cos((myPlanPos - myVariation) * _DegRad) * sc
            Y2 = CenterY + myPdR * Math.Sin((myPlanPos - myVariation) * _DegRad) * sc
            Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
            Dim myPathFigure As New Windows.Media.PathFigure
            Dim myLinesegment As New Windows.Media.LineSegment
            Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
            myPathFigure.StartPoint = New Point(X, Y)
            myLinesegment.Point = New Point(X2, Y2)
            myPathSegmentCollection.Add(myLinesegment)
            myPathFigure.Segments = myPathSegmentCollection
            myPathFigureCollection.Add(myPathFigure.Clone)
            Dim myPathGeometry As New Windows.Media.PathGeometry
            myPathGeometry.Figures = myPathFigureCollection
            Dim myPathCenter As New System.Windows.Shapes.Path
            myPathCenter.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
            myPathCenter.StrokeThickness = ZoStrokeThicknessUnit
            myPathCenter.Data = myPathGeometry
            Canvas.Children.Add(myPathCenter)

            ' Inner symbols of the two-ring types carry +100 in SubInt1; other types keep the
            ' plain ID.
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _
                     _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                      _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                        _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                mySymbol.SubInt1 = CInt(pPlan + 100)
            Else
                mySymbol.SubInt1 = pPlan
            End If
            'Planetensymbol im Horoskopobjekt vermerken
            pHoroskop.Planets(pPlan).SymbObject = mySymbol
            ' Later placements read these references in SymbolPlaceIsFree, removePlanets takes
            ' them off the canvas, and PlanetHighlight finds the symbol through them.
            pHoroskop.Planets(pPlan).SymbUnitline = myPathCenter


            'Auslösung von Ereignissen
            If _Presentation <> mGrafikConf.ePresentations.Minigrafik Then
                ' Mini graphics get no handlers at all on planet symbols, click included, unlike
                ' the axis symbols in DrawFull.
                AddHandler mySymbol.MouseEnter, AddressOf _planetHighlightOn
                AddHandler mySymbol.MouseLeave, AddressOf _PlanetHighlightOff
                AddHandler mySymbol.MouseDown, AddressOf _PlanetClick
            End If
        Else
            '------ not found
            PositionPlanetInner = 0
            ' Only logged here; DrawPlanets reacts to the 0 by shrinking the scale.
            mDebug.Logfile("UCHoroskopGrafik\PositionPlanetInner", "Planetenpositonierung nicht möglich", 1)
        End If


    End Function

    ''' <summary>
    ''' Searches the outer ring: for each angle offset the radius grows outward from just beyond
    ''' ZoCircle1 until SymbolPlaceIsFree succeeds or the symbol would leave the canvas.
    ''' </summary>
    Private Function PositionPlanetOuter(ByVal pHoroskop As clHoroskop, ByVal pPlan As Integer, ByVal pSymbScale As Single) As Integer
        Dim myPlanPos As Single
        Dim myPlanPosOrg As Double
        Dim myVariation As Single
        Dim myRadius As Single
        Dim myPlanFound As Boolean = False
        Dim myOutsideCanvas As Boolean = False
        Dim myPdR As Single
        Dim myPlaSymbolSizeScaled As Single
        Dim X, Y As Single
        Dim X2, Y2 As Single
        Dim mySymbol As UCSymbol
        Dim myMaxVariantion As Single
        myMaxVariantion = 15

        myPlaSymbolSizeScaled = PlaSymbolSize * pSymbScale

        Dim mySpeed As Double
        Dim myAzi As Double
        With pHoroskop.Planets(pPlan)
            myPlanPosOrg = .Length
            mySpeed = .Speed
            myAzi = .Azimut
        End With
        myPlanPos = myPlanPosOrg - _TKStart
        myVariation = 0

        Do While Math.Abs(myVariation) <= myMaxVariantion And Not myPlanFound
            ' Start radius: ZoCircle1 plus one tick-ring width plus half a symbol.
            myRadius = ZoCircle1 + (ZoCircleUnit - ZoCircle2) + myPlaSymbolSizeScaled / 2
            If GradeEinzeichnen = True Then
                ' With degree labels the radius grows by half its distance beyond ZoCircle1; e.g.
                ' 10 units beyond becomes 15.
                myRadius = myRadius + ((myRadius - ZoCircle1) / 2)
            End If
            myOutsideCanvas = False
            Do While Not myPlanFound And Not myOutsideCanvas
                X = CenterX - myRadius * Math.Cos((myPlanPos + myVariation) * _DegRad) * sc
                Y = CenterY + myRadius * Math.Sin((myPlanPos + myVariation) * _DegRad) * sc
                myPdR = myPlaSymbolSizeScaled * sc 'Grösse des Planetensymbols
                ' A centre closer than half a symbol to any canvas edge ends the outward search
                ' for this angle.
                If X < myPdR / 2 Or X > (Canvas.Width - myPdR / 2) _
                    Or Y < myPdR / 2 Or Y > (Canvas.Height - myPdR / 2) Then
                    myOutsideCanvas = True
                Else
                    myPlanFound = SymbolPlaceIsFree(pHoroskop, pPlan, X, Y, PlaSymbolSize * pSymbScale)
                End If

                ' Each failed radius moves a quarter symbol further out.
                If Not myPlanFound And Not myOutsideCanvas Then myRadius += PlaSymbolSize * pSymbScale / 4
            Loop
            If Not myPlanFound Then
                If myVariation > 0 Then
                    myVariation = -myVariation
                Else
                    ' Offsets alternate in 5° steps: 0, 5, -5, 10, -10, 15, -15; the next value,
                    ' 20, ends the loop.
                    myVariation = -myVariation + 5
                End If

            End If
        Loop

        If myPlanFound Then
            'Position gefunden, OK
            PositionPlanetOuter = 1
            Dim mySymbName As String
            mySymbName = mObjects.getName(pPlan) & " " & mTexts.Txt(mTexts.eTxt.DiaIn) & " " & _
                         mTierkreis.GradToTKZeichen(myPlanPosOrg) & " " & _
                         mTierkreis.GradToGMS(myPlanPosOrg Mod 30, False, False, False)
            If mySpeed < 0 Then mySymbName &= " " & mTexts.Txt(mTexts.eTxt.TxRetrograd)


            ' Outer symbols use ColorPlanetsTransit, so the two rings differ in colour.
            mySymbol = New UCSymbol(mObjects.Ext2GraphicID(pPlan), myPlaSymbolSizeScaled * sc, _
                                    myPlaSymbolSizeScaled * sc, PlaSymbolStroke * pSymbScale, _
                                    "", mySymbName, 0.9, _
                                    New Windows.Media.SolidColorBrush(_BackgroundColor), _
                                    New Windows.Media.SolidColorBrush(ColorPlanetsTransit))
            X = CenterX - myRadius * Math.Cos((myPlanPos + myVariation) * _DegRad) * sc - myPlaSymbolSizeScaled / 2 * sc
            Y = CenterY + myRadius * Math.Sin((myPlanPos + myVariation) * _DegRad) * sc - myPlaSymbolSizeScaled / 2 * sc
            mySymbol.Margin = New Windows.Thickness(X, Y, 0, 0)
            Canvas.Children.Add(mySymbol)
            If GradeEinzeichnen Then 'Eingrade ausgeben
                Dim mylabel As New Windows.Controls.Label
                mylabel.Padding = New Windows.Thickness(0)
                mylabel.HorizontalAlignment = Windows.HorizontalAlignment.Left
                mylabel.VerticalAlignment = Windows.VerticalAlignment.Top
                mylabel.Height = myPlaSymbolSizeScaled * sc / 2.2
                If _Mode = eHorMode.HorizontSystem Or _Mode = eHorMode.PrintHorizontSystem Then
                    mylabel.Content = mTierkreis.GradToGMS(myAzi - 90, False, False, False)
                Else
                    mylabel.Content = mTierkreis.GradToGMS(myPlanPosOrg Mod 30, False, False, False)
                End If
                If mySpeed < 0 Then mylabel.Content &= "R"
                mylabel.FontSize = Math.Max(Int(myPlaSymbolSizeScaled * sc * 0.3), 0.2)
                mylabel.Margin = New Windows.Thickness(X, Y + myPlaSymbolSizeScaled * sc * 0.9, 0, 0)
                Canvas.Children.Add(mylabel)
            End If


            'Visuelle Unterstützung 
            myPlanPos = myPlanPosOrg - _TKStart
            ' The outer unit line runs from ZoCircle1 outward by one tick-ring width.
            myPdR = ZoCircle1 + (ZoCircleUnit - ZoCircle2)
            X = CenterX - ZoCircle1 * Math.Cos(myPlanPos * _DegRad) * sc
            Y = CenterY + ZoCircle1 * Math.Sin(myPlanPos * _DegRad) * sc
            myVariation = myVariation * (myRadius / ZoCircle2) * (ZoCircle2 - myPdR) / ZoCircle2
            X2 = CenterX - myPdR * Math.Cos((myPlanPos - myVariation) * _DegRad) * sc
            Y2 = CenterY + myPdR * Math.Sin((myPlanPos - myVariation) * _DegRad) * sc
            Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
            Dim myPathFigure As New Windows.Media.PathFigure
            Dim myLinesegment As New Windows.Media.LineSegment
            Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
            myPathFigure.StartPoint = New Point(X, Y)
            myLinesegment.Point = New Point(X2, Y2)
            myPathSegmentCollection.Add(myLinesegment)
            myPathFigure.Segments = myPathSegmentCollection
            myPathFigureCollection.Add(myPathFigure.Clone)
            Dim myPathGeometry As New Windows.Media.PathGeometry
            myPathGeometry.Figures = myPathFigureCollection
            Dim myPathCenter As New System.Windows.Shapes.Path
            myPathCenter.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
            myPathCenter.StrokeThickness = ZoStrokeThicknessUnit
            myPathCenter.Data = myPathGeometry
            Canvas.Children.Add(myPathCenter)

            ' References are stored only for IDs within the Planets array.
            If pPlan < pHoroskop.Planets.Length Then
                pHoroskop.Planets(pPlan).SymbObject = mySymbol
                pHoroskop.Planets(pPlan).SymbUnitline = myPathCenter

            End If
            ' Only Solar and Lunar outer symbols get +100; pPlan is ByVal, so the change stays
            ' inside this function.
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
                pPlan += 100
            End If
            mySymbol.SubInt1 = pPlan
            If _Presentation <> mGrafikConf.ePresentations.Minigrafik Then
                'Auslösung von Ereignissen
                AddHandler mySymbol.MouseEnter, AddressOf _planetHighlightOn
                AddHandler mySymbol.MouseLeave, AddressOf _PlanetHighlightOff
                AddHandler mySymbol.MouseDown, AddressOf _PlanetClick
            End If
        Else
            '------ not found
            PositionPlanetOuter = 0
            mDebug.Logfile("UCHoroskopGrafik\PositionPlanetsOuter", "Fehler bei Planetenpositionierung", 1)
        End If


    End Function

    ''' <summary>
    ''' A spot is free unless an already drawn symbol with a lower ID overlaps the candidate circle
    ''' or, with degree labels on, the candidate's label. Returns the default False on any hit.
    ''' </summary>
    Private Function SymbolPlaceIsFree(ByVal pHoroskop As clHoroskop, ByVal pPlanet As Integer, ByVal CX As Single, ByVal CY As Single, ByVal pSymbSize As Single) As Boolean
        'Return True, wenn kein bereits gezeichnetes Planetensymbol den übergebenen Symbol-Kreis überschneidet
        Dim otherHeight, otherCenterX, otherWidth As Single
        Dim otherCenterY, distance As Single
        'Treffer mit schon vorhandenen Planetensymbolen überprüfen
        For i7 As Integer = 1 To pPlanet - 1
            If mPlaneten.IsActive(i7) And pHoroskop.Planets(i7).Length >= 0 And Not (pHoroskop.Planets(i7).SymbObject Is Nothing) Then

                ' With degree labels the occupied area grows by 15% in width and 25% in height;
                ' e.g. 20 × 20 becomes 23 × 25.
                otherWidth = pHoroskop.Planets(i7).SymbObject.Width
                otherHeight = pHoroskop.Planets(i7).SymbObject.Height
                If GradeEinzeichnen Then 'Wenn Grade eingezeichnet werden, dann grössere Fläche
                    otherHeight = otherHeight * 1.25
                    otherWidth = otherWidth * 1.15
                End If
                ' Centre of the existing symbol is its Margin (top-left) plus half its size.
                otherCenterX = pHoroskop.Planets(i7).SymbObject.Margin.Left + otherWidth / 2
                otherCenterY = pHoroskop.Planets(i7).SymbObject.Margin.Top + otherHeight / 2
                distance = Math.Sqrt(((otherCenterX - CX) ^ 2) + ((otherCenterY - CY) ^ 2))
                ' Circles overlap when the centre distance is below the other symbol's half height
                ' plus half the new size; e.g. 10 + 5·4/2 = 20 px, so a centre 18 px away counts
                ' as taken.
                If distance < otherHeight / 2 + (pSymbSize * sc / 2) Then
                    Exit Function
                End If
                If GradeEinzeichnen Then
                    'Grad-Beschriftung ebenfalls prüfen, sonst sehr unübersichtlich
                    Dim mylabel As New Windows.Controls.Label
                    ' A sample label "99.9" is measured at half the size, at least 4 pt, to
                    ' estimate the width of a degree label.
                    mylabel.FontSize = Math.Max(Int(pSymbSize * 0.5), 4)
                    mylabel.Content = "99.9"
                    mylabel.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
                    Dim mysize2 As New Windows.Size
                    mysize2 = mylabel.DesiredSize
                    Dim px As Single
                    px = CX - mysize2.Width / 2
                    Dim px2 As Single
                    px2 = CX + mysize2.Width / 2
                    Dim py As Single
                    ' Both bottom corners of the new degree label are tested against the other
                    ' symbol's circle, with the label row set pSymbSize below the candidate
                    ' centre.
                    py = CY + pSymbSize
                    'Testen, ob ein Punkt mit einem Grad-Label verschnitten wird
                    If Math.Sqrt(((otherCenterX - px) ^ 2) + ((otherCenterY - py) ^ 2)) < otherHeight / 2 + (pSymbSize * sc / 2) OrElse _
                       Math.Sqrt(((otherCenterX - px2) ^ 2) + ((otherCenterY - py) ^ 2)) < otherHeight / 2 + (pSymbSize * sc / 2) Then
                        Exit Function
                    End If
                End If
            End If
        Next
        SymbolPlaceIsFree = True

    End Function

    ''' <summary>
    ''' Draws one line per active aspect between planet pairs, skipping pairs outside their orb,
    ''' with an inactive planet or aspect, or filtered out by the reference-chart check. Each path
    ''' is stored in _Horoskop.Aspects for later highlighting.
    ''' </summary>
    Private Sub DrawAspects(ByVal pHoroskop1 As clHoroskop, ByVal pHoroskop2 As clHoroskop)
        mDebug.Logfile("UCHoroskopGrafik\DrawAspects", "----- Start", 2)

        ' Both modules are told the chart type before the orb and activity lookups below.
        mAspekte.AspekteSetHoroskoptyp(_Horoskop.HoroskopType)
        mPlaneten.SetHoroskopTyp(_Horoskop.HoroskopType)

        'pHoroskop1: Positionen des ersten Planeten, pHoroskop2: Positionen des zweiten Planeten
        Dim myPlanet1, myPlanet2 As Integer

        Dim myTKOa As Single, myTKOb As Single, myKreis As Single
        Dim xa, ya As Single
        Dim xb, yb As Single
        Dim mytooltip As String

        ' Every ordered pair of IDs below objID_House1 is checked, so (a, b) and (b, a) are
        ' separate entries.
        For myPlanet1 = 1 To mObjects.objID_House1 - 1
            For myPlanet2 = 1 To mObjects.objID_House1 - 1
                'Aspekt zwischen beiden Planeten vorhanden ? (und aktiv)
                Dim myAspektTypeKomplett As Integer = _Horoskop.Aspects(myPlanet1, myPlanet2, 0).AspectType
                If myAspektTypeKomplett Then
                    'Orbis prüfen
                    If (mPlaneten.GetPlanetOrbis(myPlanet1) + mPlaneten.GetPlanetOrbis(myPlanet2)) / 2 * (mAspekte.AspekteHoroskoptypOrbisPercent(myAspektTypeKomplett) / 100) < _Horoskop.Aspects(myPlanet1, myPlanet2, 0).Orbis Then
                        myAspektTypeKomplett = 0
                    End If
                End If

                If myAspektTypeKomplett Then
                    If Not mPlaneten.IsActive(myPlanet1) Or Not mPlaneten.IsActive(myPlanet2) Or Not mAspekte.AspekteHoroskoptypActive(myAspektTypeKomplett) Or _Horoskop.Planets(myPlanet1).Length < 0 Or _Horoskop.Planets(myPlanet2).Length < 0 Then
                        myAspektTypeKomplett = 0
                    End If
                End If

                ' This check also runs when the type is already 0, and the result then stays 0.
                If Not mAspekte.AspekteHoroskoptypActiveZo(myAspektTypeKomplett) Then
                    myAspektTypeKomplett = 0
                End If

                If myAspektTypeKomplett Then
                    ' With references, the same aspect in the reference chart, looked up in either
                    ' planet order, passes the same orb and activity filters, and
                    ' CheckAspektWiederholung then decides whether the line stays.
                    If _Horoskop.RefHoroskopList.Count > 0 Then
                        Dim x As clHoroskop.sRefHoroskopItem = _Horoskop.RefHoroskopList(_Horoskop.RefHoroskopIndexForAspektwiederholung)
                        Dim saveOrb As Single = x.RefHoroskop.Aspects(myPlanet1, myPlanet2, 0).Orbis
                        Dim saveAspektTypeKomplett As Integer = x.RefHoroskop.Aspects(myPlanet1, myPlanet2, 0).AspectType
                        If saveAspektTypeKomplett = 0 Then
                            saveOrb = x.RefHoroskop.Aspects(myPlanet2, myPlanet1, 0).Orbis
                            saveAspektTypeKomplett = x.RefHoroskop.Aspects(myPlanet2, myPlanet1, 0).AspectType
                        End If
                        If (mPlaneten.GetPlanetOrbis(myPlanet1, x.RefHoroskopType) + mPlaneten.GetPlanetOrbis(myPlanet2, x.RefHoroskopType)) / 2 * (mAspekte.AspekteHoroskoptypOrbisPercent(saveAspektTypeKomplett, x.RefHoroskopType) / 100) < saveOrb Then
                            saveAspektTypeKomplett = 0
                        End If
                        If Not mPlaneten.IsActive(myPlanet1) Or Not mPlaneten.IsActive(myPlanet2) Or _
                            Not mAspekte.AspekteHoroskoptypActive(saveAspektTypeKomplett) Or _
                            x.RefHoroskop.Planets(myPlanet1).Length < 0 Or _
                            x.RefHoroskop.Planets(myPlanet2).Length < 0 Then
                            saveAspektTypeKomplett = 0
                        End If
                        If Not mAspekte.CheckAspektWiederholung(myAspektTypeKomplett, saveAspektTypeKomplett, True) Then myAspektTypeKomplett = 0
                    End If
                End If

                'Neuen Aspekt ins Diagram zeichnen
                If myAspektTypeKomplett Then
                    ' The line ends lie on ZoCircleAspects at the first planet's angle in
                    ' pHoroskop1 and the second planet's angle in pHoroskop2.
                    myTKOa = pHoroskop1.Planets(myPlanet1).Length - _TKStart
                    myTKOb = pHoroskop2.Planets(myPlanet2).Length - _TKStart
                    myKreis = ZoCircleAspects
                    xa = CenterX - myKreis * Math.Cos(myTKOa * _DegRad) * sc
                    ya = CenterY + myKreis * Math.Sin(myTKOa * _DegRad) * sc
                    xb = CenterX - myKreis * Math.Cos(myTKOb * _DegRad) * sc
                    yb = CenterY + myKreis * Math.Sin(myTKOb * _DegRad) * sc

                    Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
                    Dim myPathFigure As New Windows.Media.PathFigure
                    myPathFigure.StartPoint = New Windows.Point(xa, ya)
                    Dim myLinesegment As New Windows.Media.LineSegment
                    myLinesegment.Point = New Windows.Point(xb, yb)
                    Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
                    myPathSegmentCollection.Add(myLinesegment)
                    myPathFigure.Segments = myPathSegmentCollection
                    myPathFigureCollection.Add(myPathFigure.Clone())
                    Dim myPathGeometry As New Windows.Media.PathGeometry
                    myPathGeometry.Figures = myPathFigureCollection
                    Dim myPath As New System.Windows.Shapes.Path
                    ' The colour depends on the aspect type; the thin unit stroke is what the
                    ' highlight methods multiply by 4.
                    myPath.Stroke = New Windows.Media.SolidColorBrush(ColorAspekt(myAspektTypeKomplett))

                    myPath.StrokeThickness = ZoStrokeThicknessUnit

                    myPath.Data = myPathGeometry
                    ' The tooltip reads aspect name, both planet names and the orb, with an
                    ' applying note when set.
                    mytooltip = mAspekte.AspektName(myAspektTypeKomplett) _
                                               & " " & mObjects.getName(myPlanet1) _
                                               & " " & mObjects.getName(myPlanet2) _
                                               & " (" & mAspekte.OrbisGrad2String(_Horoskop.Aspects(myPlanet1, myPlanet2, 0).Orbis, False) & ")"
                    If _Horoskop.Aspects(myPlanet1, myPlanet2, 0).Applikativ Then
                        mytooltip = mytooltip & "; " & mTexts.Txt(mTexts.eTxt.Applicative)
                    End If
                    myPath.ToolTip = mytooltip
                    Dim sAspTag As AspTag
                    With sAspTag
                        .PlanetID1 = myPlanet1
                        .PlanetID2 = myPlanet2
                    End With
                    ' The AspTag structure is boxed into Tag and unboxed by the aspect hover and
                    ' click handlers.
                    myPath.Tag = sAspTag

                    Canvas.Children.Add(myPath)
                    'Aspektdaten im Horoskopobjekt vermerken
                    _Horoskop.Aspects(myPlanet1, myPlanet2, 0).GraphicObject = myPath
                    ' GraphicObject lets PlanetHighlight and AspektHighlight find this path later
                    ' and change its stroke.
                    _Horoskop.Aspects(myPlanet1, myPlanet2, 0).GraphicObject = myPath
                    If _Presentation <> mGrafikConf.ePresentations.Minigrafik Then
                        AddHandler myPath.MouseEnter, AddressOf _AspektHighlightOn
                        AddHandler myPath.MouseLeave, AddressOf _AspektHighlightOff
                        AddHandler myPath.MouseDown, AddressOf _AspektClick
                    End If
                End If
            Next
        Next

        ' A circle outlines the aspect area only when it is smaller than ZoCircle2.
        If ZoCircleAspects < ZoCircle2 Then
            'Kreis um das Aspektrad
            Dim myCircle As New System.Windows.Shapes.Path
            Dim myEllipse2 As New Windows.Media.EllipseGeometry
            Dim myKreis2 As Single
            myKreis2 = ZoCircleAspects
            myEllipse2.Center = New Windows.Point(CenterX, CenterY)
            myEllipse2.RadiusX = myKreis2 * sc
            myEllipse2.RadiusY = myKreis2 * sc
            myCircle.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
            myCircle.StrokeThickness = ZoStrokeThicknessUnit
            myCircle.Data = myEllipse2
            Canvas.Children.Add(myCircle)
        End If
        mDebug.Logfile("UCHoroskopGrafik\DrawAspects", "----- Exit", 2)

    End Sub

    ''' <summary>
    ''' And binds tighter than Or: GrafikOnly and HeaderOnly get a red border, and so does every
    ''' Minigrafik whatever its mode.
    ''' </summary>
    Private Sub HoroscopeOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.MouseEnter
        If Not doHighlight Then Exit Sub
        If (Not _Mode = eHorMode.Full) And Not _Mode = eHorMode.HorizontSystem _
            And Not _Mode = eHorMode.Print And Not _Mode = eHorMode.PrintHorizontSystem Or _Presentation = mGrafikConf.ePresentations.Minigrafik Then
            BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Red)
        End If
    End Sub

    ''' <summary>
    ''' Leaving always resets the border to transparent, whatever the mode.
    ''' </summary>
    Private Sub HoroscopeOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.MouseLeave
        If Not doHighlight Then Exit Sub
        BorderBrush = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Transparent)
    End Sub

    ''' <summary>
    ''' A SubInt1 of 0 or less means the ID was never set on the symbol, which the handler reports
    ''' instead of raising the event.
    ''' </summary>
    Private Sub _PlanetHighlightOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim myUCSymbol As UCSymbol = CType(sender, UCSymbol)
        If myUCSymbol.SubInt1 <= 0 Then
            MessageBox.Show("Error, planetID in SubInt1 not found", "UCHoroskopGrafik._PlanetHighlightOff")
            Exit Sub
        Else
            RaiseEvent HighlightPlanet(myUCSymbol.SubInt1, False)
        End If
    End Sub

    Private Sub _planetHighlightOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim myUCSymbol As UCSymbol = CType(sender, UCSymbol)
        If myUCSymbol.SubInt1 <= 0 Then
            MessageBox.Show("Error, planetID in SubInt1 not found", "UCHoroskopGrafik._PlanetHighlightOff")
            Exit Sub
        Else
            RaiseEvent HighlightPlanet(myUCSymbol.SubInt1, True)
        End If

    End Sub

    ''' <summary>
    ''' Thickens or restores, by a factor of 4, the aspect lines of one planet and toggles the
    ''' highlight on its symbol. IDs above 100 come from symbols marked as the other ring.
    ''' </summary>
    Public Sub PlanetHighlight(ByVal pPlanetId As Integer, ByVal pHighlightOn As Boolean)
        Dim myAspektPath As New System.Windows.Shapes.Path
        Dim myStroke As Double
        Dim myAspektPlanetCheck1 As Integer = pPlanetId
        'Wenn Umkehraspekte oder Normalaspekte- bei symmetrischenn = Normalaspekt
        Dim myAspektPlanetCheck2 As Integer = pPlanetId
        ' For the two-ring types row matches are switched off, so only aspects whose second index
        ' is the planet change; these are the ones whose second end DrawAspects took from the
        ' outer chart.
        If _
            _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit _
            Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion _
            Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression _
            Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie _
            Then
            myAspektPlanetCheck1 = 0
            'Outer kann den Planeten1 nicht als Auslöser eines Aspekts haben, weil es von innerem passiv gesteuert wird
        End If

        ' Offset IDs are ignored for Solar, Lunar, Synastry and Transit; for the remaining types
        ' the 100 is removed and only the second index is matched.
        If pPlanetId > 100 Then
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar _
                Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar _
                Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie _
                Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit _
                Then Exit Sub
            'Outer kann bei diesen Horoskoptypen den Planeten2 nicht als Auslöser eines Aspekts haben, weil es von innerem passiv gesteuert wird

            myAspektPlanetCheck1 = 0
            myAspektPlanetCheck2 = pPlanetId - 100
            pPlanetId = pPlanetId - 100
        End If

        ' Does nothing without a chart or when this ID has no symbol in _Horoskop.
        If _Horoskop IsNot Nothing AndAlso _Horoskop.Planets(pPlanetId).SymbObject IsNot Nothing Then
            If pHighlightOn Then
                myStroke = ZoStrokeThicknessUnit * 4
            Else
                myStroke = ZoStrokeThicknessUnit
            End If
            _Horoskop.Planets(pPlanetId).SymbObject.Highlight(pHighlightOn)
            For i1 As Integer = 1 To mObjects.maxObjectExtended
                For i2 As Integer = 1 To mObjects.maxObjectExtended
                    If Not _Horoskop.Aspects(i1, i2, 0).GraphicObject Is Nothing Then
                        'Zu untersuchende Planeten ist Gast / Host
                        If myAspektPlanetCheck1 = i1 Or myAspektPlanetCheck2 = i2 Then
                            _Horoskop.Aspects(i1, i2, 0).GraphicObject.StrokeThickness = myStroke
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Value stored in an aspect path's Tag so the handlers know both planet IDs.
    ''' </summary>
    Private Structure AspTag
        Dim PlanetID1 As Integer
        Dim PlanetID2 As Integer
    End Structure

    ''' <summary>
    ''' Paths without a Tag raise nothing.
    ''' </summary>
    Private Sub _AspektHighlightOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mySymbTag As New AspTag
        Dim myPath As System.Windows.Shapes.Path = CType(sender, System.Windows.Shapes.Path)
        If myPath.Tag IsNot Nothing Then
            mySymbTag = myPath.Tag
            RaiseEvent HighlightAspekt(mySymbTag.PlanetID1, mySymbTag.PlanetID2, False)
        End If
    End Sub

    Private Sub _AspektHighlightOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mySymbTag As New AspTag
        Dim myPath As System.Windows.Shapes.Path = CType(sender, System.Windows.Shapes.Path)
        If myPath.Tag IsNot Nothing Then
            mySymbTag = myPath.Tag
            RaiseEvent HighlightAspekt(mySymbTag.PlanetID1, mySymbTag.PlanetID2, True)
        End If
    End Sub

    ''' <summary>
    ''' Changes only the path stored under (pPlanet1, pPlanet2), in that order.
    ''' </summary>
    Public Sub AspektHighlight(ByVal pPlanet1 As Integer, ByVal pPlanet2 As Integer, ByVal pHighlightOn As Boolean)
        Dim myStroke As Double
        If pHighlightOn Then
            myStroke = ZoStrokeThicknessUnit * 4
        Else
            myStroke = ZoStrokeThicknessUnit
        End If

        If Not _Horoskop.Aspects(pPlanet1, pPlanet2, 0).GraphicObject Is Nothing Then

            _Horoskop.Aspects(pPlanet1, pPlanet2, 0).GraphicObject.StrokeThickness = myStroke
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when no chart is loaded.
    ''' </summary>
    Public Function GetPersonID() As Integer
        If _Horoskop IsNot Nothing Then
            GetPersonID = _Horoskop.PersonID
        Else
            GetPersonID = -1
        End If
    End Function


    ''' <summary>
    ''' Draws planets by azimuth around a horizon circle. For each planet it fakes a longitude from
    ''' the azimuth, places it with the outer-ring search, then restores the longitude and
    ''' ZoCircle1.
    ''' </summary>
    Private Sub DrawHorozontGraphic()
        mDebug.Logfile("UCHoroskopGrafik\DrawHorizontGraphic", "----- Start", 2)
        ' Only Radix, Combin and Relokation charts are drawn this way; others get a message and
        ' nothing is drawn.
        If Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix And _
            Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Combin And _
            Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation _
            Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgHorizonNotAllowed) & _Horoskop.HoroskopType.ToString, "UCHoroskopGrafik.DrawHorizontGrafik")

            Exit Sub
        End If
        ' The one chart serves as both rings, so PositionPlanet(False) and removePlanets work on
        ' it.
        _OuterHoroskop = _Horoskop
        _InnerHoroskop = _Horoskop
        ' The presentation stays Horizont after this, which is not Minigrafik, so symbol handlers
        ' are attached.
        _Presentation = mGrafikConf.ePresentations.Horizont
        CenterX = Canvas.Width / 2
        CenterY = (Canvas.Height - TextBlockHeader.Height) / 2 + TextBlockHeader.Height

        'Horizontkreis
        Dim myHorizontPath As New System.Windows.Shapes.Path
        Dim myHorizontEllipse As New Windows.Media.EllipseGeometry
        Dim myHorizontZoCircle As Single
        ' The horizon circle lies midway between ZoCircle1 and ZoCircle2; e.g. 46 and 40 give 43.
        myHorizontZoCircle = (ZoCircle1 + ZoCircle2) / 2
        myHorizontEllipse.Center = New Windows.Point(CenterX, CenterY)
        myHorizontEllipse.RadiusX = myHorizontZoCircle * sc
        myHorizontEllipse.RadiusY = myHorizontZoCircle * sc
        myHorizontPath.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
        myHorizontPath.StrokeThickness = ZoStrokeThicknessMain
        myHorizontPath.Data = myHorizontEllipse
        Canvas.Children.Add(myHorizontPath)

        'Mittelkreis
        myHorizontPath = New System.Windows.Shapes.Path
        myHorizontEllipse = New Windows.Media.EllipseGeometry
        myHorizontEllipse.Center = New Windows.Point(CenterX, CenterY)
        myHorizontEllipse.RadiusX = ZoCircleInner * sc
        myHorizontEllipse.RadiusY = ZoCircleInner * sc
        myHorizontPath.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
        myHorizontPath.StrokeThickness = ZoStrokeThicknessMain
        myHorizontPath.Data = myHorizontEllipse
        Canvas.Children.Add(myHorizontPath)

        'Labels Nord Süd Ost West
        Dim mylabel As New Windows.Controls.Label

        ' N sits above the centre, W left, O right and S below, just inside ZoCircleInner; the
        ' pixel offsets roughly centre the letters.
        mylabel.Content = "N"
        mylabel.FontSize = 12
        mylabel.Margin = New Windows.Thickness(CenterX - 10, CenterY - ZoCircleInner * sc, 0, 0)
        Canvas.Children.Add(mylabel)


        mylabel = New Windows.Controls.Label
        mylabel.Content = "W"
        mylabel.FontSize = 12
        mylabel.Margin = New Windows.Thickness(CenterX - ZoCircleInner * sc, CenterY - 12, 0, 0)
        Canvas.Children.Add(mylabel)

        mylabel = New Windows.Controls.Label
        mylabel.Content = "O"
        mylabel.FontSize = 12
        mylabel.Margin = New Windows.Thickness(CenterX + ZoCircleInner * sc - 20, CenterY - 15, 0, 0)
        Canvas.Children.Add(mylabel)

        mylabel = New Windows.Controls.Label
        mylabel.Content = "S"
        mylabel.FontSize = 12
        mylabel.Margin = New Windows.Thickness(CenterX - 9, CenterY + ZoCircleInner * sc - 25, 0, 0)
        Canvas.Children.Add(mylabel)

        'Draw Planets
        Dim Lc As Double
        Dim iterateFailed As Boolean = False
        Dim myVersuch As Integer = 1
        Dim myPlanetenSkalierung As Single = 1
        Dim ZoCircle1org As Double
        Dim LenOrg As Double
        Dim LenACOrg As Double
        ' All IDs up to maxObjectExtended with an azimuth of 0 or more are placed.
        Do Until myVersuch > mObjects.maxObjectExtended Or iterateFailed
            If mPlaneten.IsActive(myVersuch) And _Horoskop.Planets(myVersuch).Length >= 0 And _Horoskop.Planets(myVersuch).Azimut >= 0 Then
                Dim myPlanIndex As Integer = myVersuch
                LenOrg = _Horoskop.Planets(myVersuch).Length
                LenACOrg = _Horoskop.Planets(mObjects.objID_AC).Length
                ZoCircle1org = ZoCircle1

                ' Fake longitude = 450 - azimuth; e.g. azimuth 0 gives 450, i.e. 90°, at the
                ' bottom beside S, and azimuth 90 gives 360, at the left beside W.
                _Horoskop.Planets(myVersuch).Length = 360 - _Horoskop.Planets(myVersuch).Azimut + 90
                _TKStart = 0
                ' ZoCircle1 is set to the horizon radius so the outer-ring search starts just
                ' outside that circle; it is restored below for every planet.
                ZoCircle1 = myHorizontZoCircle
                If PositionPlanet(_Horoskop, myVersuch, myPlanetenSkalierung, False) Then
                    ' The tooltip is replaced by the azimuth text, shown as Azimut - 90 like the
                    ' degree labels.
                    _Horoskop.Planets(myVersuch).SymbObject.ToolTip = mObjects.getName(myVersuch) & " Azimut " & mTierkreis.GradToGMS(_Horoskop.Planets(myVersuch).Azimut - 90, False, False, False)
                    Canvas.UpdateLayout()
                    'Position gefunden, OK
                    Lc = 360 - _Horoskop.Planets(myVersuch).Azimut + 90
                    Dim myZoom As Double
                    myZoom = ZoCircle1
                    Dim X1 As Double
                    Dim Y1 As Double
                    Dim X2 As Double
                    Dim Y2 As Double
                    X1 = CenterX - ZoCircle1 * Math.Cos(Lc * _DegRad) * sc
                    Y1 = CenterY + ZoCircle1 * Math.Sin(Lc * _DegRad) * sc

                    myZoom = ZoCircleInner
                    X2 = CenterX - myZoom * Math.Cos(Lc * _DegRad) * sc
                    Y2 = CenterY + myZoom * Math.Sin(Lc * _DegRad) * sc

                    'Visuelle Unterstützung 
                    Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
                    Dim myPathFigure As New Windows.Media.PathFigure
                    Dim myLinesegment As New Windows.Media.LineSegment
                    Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
                    myPathFigure.StartPoint = New Point(X1, Y1)
                    myLinesegment.Point = New Point(X2, Y2)
                    myPathSegmentCollection.Add(myLinesegment)
                    myPathFigure.Segments = myPathSegmentCollection
                    myPathFigureCollection.Add(myPathFigure.Clone)
                    Dim myPathGeometry As New Windows.Media.PathGeometry
                    myPathGeometry.Figures = myPathFigureCollection
                    Dim myPathCenter As New System.Windows.Shapes.Path
                    myPathCenter.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
                    myPathCenter.StrokeThickness = ZoStrokeThicknessUnit

                    myPathCenter.Data = myPathGeometry
                    Canvas.Children.Add(myPathCenter)
                Else
                    ' On failure the scale shrinks by 0.8 and the loop restarts at ID 1; the limit
                    ' here is 0.1, so 0.8¹⁰ ≈ 0.107 is the last scale tried.
                    myPlanetenSkalierung *= 0.8
                    myVersuch = 0
                    If myPlanetenSkalierung < 0.1 Then
                        MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_SymbPositionNotPossible), mTexts.Txt(mTexts.eTxt.Head_DrawHoroscope))
                        iterateFailed = True
                    Else
                        removePlanets(_Horoskop, True)
                    End If
                End If
                ' Runs on success and on failure, so the chart keeps its real longitudes and later
                ' drawings keep the normal ZoCircle1.
                _Horoskop.Planets(myPlanIndex).Length = LenOrg
                _Horoskop.Planets(mObjects.objID_AC).Length = LenACOrg
                ZoCircle1 = ZoCircle1org

            End If

            myVersuch += 1
        Loop
        mDebug.Logfile("UCHoroskopGrafik\DrawHorizontGraphic", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' Draws a red diameter at the angle that mPlaneten.WinkelSymetrale returns for the two
    ''' planets' on-screen angles, and remembers the pair.
    ''' </summary>
    Public Sub DrawHalbsumme(ByVal pPlanet1 As Integer, ByVal pPlanet2 As Integer)
        Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
        Dim myPathFigure As New Windows.Media.PathFigure
        Dim myLinesegment As New Windows.Media.LineSegment
        Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
        Dim myPathGeometry As New Windows.Media.PathGeometry
        Dim TKWinkel As Single
        Dim XOUT As Point
        Dim XIN As Point
        RemoveHalbsumme()
        _HalbsummenPath = New System.Windows.Shapes.Path
        TKWinkel = mPlaneten.WinkelSymetrale(_Horoskop.Planets(pPlanet1).Length - _TKStart, _
                _Horoskop.Planets(pPlanet2).Length - _TKStart)
        XOUT = New Point(CenterX - ZoCircleAxis * Math.Cos(TKWinkel * _DegRad) * sc, _
                        CenterY + ZoCircleAxis * Math.Sin(TKWinkel * _DegRad) * sc)
        myPathFigure.StartPoint = XOUT
        ' Negated cosine and sine give the point 180° away, so the line is a full diameter of
        ' radius ZoCircleAxis.
        XIN = New Point(CenterX + ZoCircleAxis * Math.Cos(TKWinkel * _DegRad) * sc, _
                        CenterY - ZoCircleAxis * Math.Sin(TKWinkel * _DegRad) * sc)
        myLinesegment.Point = XIN
        myPathSegmentCollection.Add(myLinesegment)
        myPathFigure.Segments = myPathSegmentCollection
        myPathFigureCollection.Add(myPathFigure.Clone)

        myPathGeometry.Figures = myPathFigureCollection
        _HalbsummenPath.StrokeThickness = ZoStrokeThicknessMain
        _HalbsummenPath.Stroke = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Red)
        _HalbsummenPath.Data = myPathGeometry

        Canvas.Children.Add(_HalbsummenPath)
        _HalbsummePlanet1 = pPlanet1
        _HalbsummePlanet2 = pPlanet2
    End Sub

    ''' <summary>
    ''' Does nothing when no half-sum line exists.
    ''' </summary>
    Public Sub RemoveHalbsumme()
        If (Not _HalbsummenPath Is Nothing) Then
            Canvas.Children.Remove(_HalbsummenPath)
            _HalbsummenPath = Nothing
        End If
    End Sub

#End Region

#Region "Events Header and Label"
    ''' <summary>
    ''' A click on the header asks the host to edit this chart's person.
    ''' </summary>
    Private Sub TextBlockHeader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles TextBlockHeader.MouseDown
        RaiseEvent ModifyData(_Horoskop.PersonID)

    End Sub

    Private Sub TextBlockHeader_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles TextBlockHeader.MouseEnter
        ' sender is Object, so Foreground is resolved at run time; this works for the TextBlock
        ' and for the Labels that share the handler.
        If _Presentation <> mGrafikConf.ePresentations.Minigrafik And isMainGraphic Then sender.foreground = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Red)
    End Sub

    Private Sub TextBlockHeader_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles TextBlockHeader.MouseLeave
        sender.foreground = New Windows.Media.SolidColorBrush(Windows.Media.Colors.Black)
    End Sub

    ''' <summary>
    ''' Raises the person ID held in the sender's Tag, such as a label or the control itself.
    ''' </summary>
    Private Sub ReloadHoroskop_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        RaiseEvent ReloadHoroskop(sender.Tag)
    End Sub

    ''' <summary>
    ''' Swaps synastry references 0 and 1, which decide inner and outer ring in DrawFull, stores the
    ''' chart, then asks the host to reload it.
    ''' </summary>
    Private Sub ExchangeSynastry_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            Dim x As clHoroskop.sRefHoroskopItem = _Horoskop.RefHoroskopList(1)
            _Horoskop.RefHoroskopList(1) = _Horoskop.RefHoroskopList(0)
            _Horoskop.RefHoroskopList(0) = x
            _Horoskop.StoreToDB(True)
            RaiseEvent ReloadHoroskop(_Horoskop.PersonID)
        End If
    End Sub


#End Region

#Region "Planet and Aspect Interaction"

    ''' <summary>
    ''' Returns the current eHorMode boxed as Object.
    ''' </summary>
    ReadOnly Property Mode() As Object
        Get
            Mode = _Mode
        End Get
    End Property


    ''' <summary>
    ''' Only IDs below 100 raise ClickPlanet, so clicks on +100 symbols do nothing.
    ''' </summary>
    Private Sub _PlanetClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim myUCSymbol As UCSymbol = CType(sender, UCSymbol)
        If myUCSymbol.SubInt1 <= 0 Then
            MessageBox.Show("Error, planetID in SubInt1 not found", "UCHoroskopGrafik._PlanetClick")
            Exit Sub
        Else 'Planeten
            If myUCSymbol.SubInt1 < 100 Then RaiseEvent ClickPlanet(myUCSymbol.SubInt1)
        End If

    End Sub

    Private Sub _AspektClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mySymbTag As New AspTag
        Dim myPath As System.Windows.Shapes.Path = CType(sender, System.Windows.Shapes.Path)
        If myPath.Tag IsNot Nothing Then
            mySymbTag = myPath.Tag
            RaiseEvent ClickAspekt(mySymbTag.PlanetID1, mySymbTag.PlanetID2)
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Opens the properties dialog for this chart modally.
    ''' </summary>
    Private Sub comEigenschaften_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comEigenschaften.Click
        Dim myDiaEigenschaften As New DiaStichworte(_Horoskop)
        myDiaEigenschaften.ShowDialog()
    End Sub

    Private Sub comDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comDelete.Click
        RaiseEvent DeleteHoroskop(_Horoskop.PersonID)
    End Sub

    ''' <summary>
    ''' In mini graphics a click anywhere on the control reloads the chart whose person ID is in the
    ''' control's Tag.
    ''' </summary>
    Private Sub MeMousedown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.MouseDown
        If _Presentation = mGrafikConf.ePresentations.Minigrafik Then
            ReloadHoroskop_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Saves a star clock as a Radix chart whose last name is the star-clock text, the date and the
    ''' time, then asks the host to show it.
    ''' </summary>
    Private Sub comSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comSave.Click
        _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix
        _Horoskop.LastName = mTexts.Txt(mTexts.eTxt.Sternenuhr) & _Horoskop.DateTime.StrDate(True, mGrafikConf.DateWeekday) & " " & _Horoskop.DateTime.StrTime(True)
        _Horoskop.StoreToDB(False)
        RaiseEvent ModifyData(_Horoskop.PersonID)
    End Sub

    ''' <summary>
    ''' Called at the start of the constructor, before any drawing, so the texts already show on an
    ''' empty drop target.
    ''' </summary>
    Friend Sub InitLanguage()
        comSave.ToolTip = mTexts.Txt(mTexts.eTxt.DiaSaveChart_Tooltip)
        comDelete.ToolTip = mTexts.Txt(mTexts.eTxt.DiaDeleteChart_Tooltip)
        comEigenschaften.Content = mTexts.Txt(mTexts.eTxt.DiaEigenschaften)
        comClose.ToolTip = mTexts.Txt(mTexts.eTxt.DiaCloseGraphic_Tooltip)
        TextBlockHeader.ToolTip = mTexts.Txt(mTexts.eTxt.ClickToChange_Tooltip)
    End Sub

    ''' <summary>
    ''' Accepts only text that parses as an integer person ID, e.g. "123"; anything else shows a
    ''' message and leaves the drop unhandled.
    ''' </summary>
    Private Sub Canvas_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Canvas.Drop
        'Drop on canvas or Linecontrol
        Dim myDataobject As System.Windows.DataObject
        Dim PersonID As Integer
        myDataobject = e.Data
        If myDataobject.GetDataPresent(Windows.DataFormats.Text) Then
            Dim myString As String
            myString = myDataobject.GetData(Windows.DataFormats.Text)
            Try
                PersonID = Integer.Parse(myString)
            Catch ex As Exception
                MessageBox.Show("MidGrid Drop - unknown data format, integer conversion")
                Exit Sub
            End Try

        Else
            MessageBox.Show("UCHoroskopGrafik Canvas Drop - unknown data format")
            Exit Sub
        End If


        ' The main graphic lets its host reload the chart, while other graphics load it
        ' themselves.
        If isMainGraphic Then
            RaiseEvent ReloadHoroskop(PersonID)
        Else
            LoadNewHoroskop(PersonID)
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Replaces the chart with the one stored for PersonID and redraws in the current mode.
    ''' </summary>
    Friend Sub LoadNewHoroskop(PersonID As Integer)
        _Horoskop = Nothing
        _Horoskop = New clHoroskop(clHoroskop.eHoroskopType.unknown)
        ' On failure _Horoskop stays the new unknown-type object and the canvas is not redrawn;
        ' the message shows only in development builds.
        If Not _Horoskop.LoadFromDB(PersonID, False) Then
            If mLicense.isDevelopmentVersion Then
                MessageBox.Show("Canvas_Drop/LoadNewHoroskop, Horoscope not found, ID: " & PersonID.ToString)

            End If
        Else
            mGrafikConf.ConfigLoad(_Horoskop.HoroskopType, _Device, _Presentation)

            Tag = PersonID
            TKGrafikRedraw()
        End If
    End Sub

    Private Sub Canvas_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Canvas.MouseDown
        RaiseEvent ClickOnCanvas(sender)
    End Sub

    ''' <summary>
    ''' Draws the constellation ring between SternzeichenkreisInnen and SternzeichenkreisAussen from
    ''' the mTierkreis.arrSt table, with optional degree ticks and rotated name labels.
    ''' </summary>
    Private Sub drawSternzeichen()

        Dim myCircleOutsideTop As New System.Windows.Shapes.Path
        Dim myEllipseOutsideTop As New Windows.Media.EllipseGeometry
        myEllipseOutsideTop.Center = New Windows.Point(CenterX, CenterY)
        myEllipseOutsideTop.RadiusX = SternzeichenkreisInnen * sc
        myEllipseOutsideTop.RadiusY = SternzeichenkreisInnen * sc
        myCircleOutsideTop.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
        myCircleOutsideTop.StrokeThickness = ZoStrokeThicknessMain
        myCircleOutsideTop.Data = myEllipseOutsideTop

        Canvas.Children.Add(myCircleOutsideTop)

        myCircleOutsideTop = New System.Windows.Shapes.Path
        myEllipseOutsideTop = New Windows.Media.EllipseGeometry
        myEllipseOutsideTop.Center = New Windows.Point(CenterX, CenterY)
        myEllipseOutsideTop.RadiusX = SternzeichenkreisAussen * sc
        myEllipseOutsideTop.RadiusY = SternzeichenkreisAussen * sc
        myCircleOutsideTop.Stroke = New Windows.Media.SolidColorBrush(ColorZoStroke)
        myCircleOutsideTop.StrokeThickness = ZoStrokeThicknessMain
        myCircleOutsideTop.Data = myEllipseOutsideTop

        Canvas.Children.Add(myCircleOutsideTop)

        Dim zoFromVal As Single
        Dim zoToVal As Single
        Dim zoLabRadius As Single
        Dim TKPos As Single 'TK-Absolute Position
        ' Bands are placed relative to TKPos; for tropical charts _TKStart is first converted by
        ' mTierkreis.getSideric for the chart's JD using the SideralFaganBradly zodiac.
        TKPos = _TKStart
        'Tropisch: auf siderische Position umrechnen
        If _Horoskop.Zodiac = mTierkreis.eZodiac.Tropical Then
            TKPos = mTierkreis.getSideric(TKPos, _Horoskop.DateTime.JD, mTierkreis.eZodiac.SideralFaganBradly)
        End If

        For i1 As Integer = 0 To mTierkreis.arrSt.Length - 1
            ' innerCircle and outerCircle are fractions of the band width; e.g. a band from 40 to
            ' 46 with fraction 0.5 gives radius 43.
            zoFromVal = (SternzeichenkreisAussen - SternzeichenkreisInnen) * mTierkreis.arrSt(i1).innerCircle + SternzeichenkreisInnen
            zoToVal = (SternzeichenkreisAussen - SternzeichenkreisInnen) * mTierkreis.arrSt(i1).outerCircle + SternzeichenkreisInnen

            Dim A As Point
            ' A and B lie on the outer radius zoToVal and C and D on zoFromVal, at the start and
            ' at start + arc of each entry.
            A = New Point(CenterX - zoToVal * Math.Cos((mTierkreis.arrSt(i1).start - TKPos) * _DegRad) * sc, CenterY + zoToVal * Math.Sin((mTierkreis.arrSt(i1).start - TKPos) * _DegRad) * sc)
            Dim B As Point
            B = New Point(CenterX - zoToVal * Math.Cos((mTierkreis.arrSt(i1).start - TKPos + mTierkreis.arrSt(i1).arc) * _DegRad) * sc, CenterY + zoToVal * Math.Sin((mTierkreis.arrSt(i1).start - TKPos + mTierkreis.arrSt(i1).arc) * _DegRad) * sc)
            Dim C As Point
            C = New Point(CenterX - zoFromVal * Math.Cos((mTierkreis.arrSt(i1).start - TKPos) * _DegRad) * sc, CenterY + zoFromVal * Math.Sin((mTierkreis.arrSt(i1).start - TKPos) * _DegRad) * sc)
            Dim D As Point
            D = New Point(CenterX - zoFromVal * Math.Cos((mTierkreis.arrSt(i1).start - TKPos + mTierkreis.arrSt(i1).arc) * _DegRad) * sc, CenterY + zoFromVal * Math.Sin((mTierkreis.arrSt(i1).start - TKPos + mTierkreis.arrSt(i1).arc) * _DegRad) * sc)

            Dim myPathFigure As New Windows.Media.PathFigure
            myPathFigure.StartPoint = A
            Dim ALineSegment As New Windows.Media.LineSegment
            ALineSegment.Point = C
            'ArcSegment
            Dim ArcSegmentCD As New Windows.Media.ArcSegment
            With ArcSegmentCD
                .Point = D
                .Size = New Size(zoFromVal * sc, zoFromVal * sc)
                .RotationAngle = 0
                .IsLargeArc = False
                .IsStroked = True
                .SweepDirection = Windows.Media.SweepDirection.Counterclockwise
            End With
            Dim BLineSegment As New Windows.Media.LineSegment
            BLineSegment.Point = B
            Dim ArcSegmentBA As New Windows.Media.ArcSegment
            With ArcSegmentBA
                .Point = A
                .Size = New Size(zoToVal * sc, zoToVal * sc)
                .RotationAngle = 0
                .IsLargeArc = False
                .IsStroked = True
                .SweepDirection = Windows.Media.SweepDirection.Clockwise
            End With
            Dim myPathSegmentCollection As New Windows.Media.PathSegmentCollection
            myPathSegmentCollection.Add(ALineSegment)
            myPathSegmentCollection.Add(ArcSegmentCD)
            myPathSegmentCollection.Add(BLineSegment)
            myPathSegmentCollection.Add(ArcSegmentBA)
            myPathFigure.IsClosed = True
            ' The figure is filled only when SternzeichenkreisFill is set.
            If SternzeichenkreisFill Then myPathFigure.IsFilled = True
            myPathFigure.Segments = myPathSegmentCollection
            Dim myPathFigureCollection As New Windows.Media.PathFigureCollection
            myPathFigureCollection.Add(myPathFigure)
            Dim myPathGeometry As New Windows.Media.PathGeometry
            myPathGeometry.Figures = myPathFigureCollection

            Dim myPath As New System.Windows.Shapes.Path
            myPath.Stroke = New Windows.Media.SolidColorBrush(mTierkreis.arrSt(i1).fillColor)
            myPath.StrokeThickness = ZoStrokeThicknessUnit
            myPath.Data = myPathGeometry
            ' Filled bands use their own colour at 25% opacity, and unfilled bands get a black
            ' outline.
            If SternzeichenkreisFill Then
                myPath.Stroke = New Windows.Media.SolidColorBrush(mTierkreis.arrSt(i1).fillColor)

                myPath.Fill = New Windows.Media.SolidColorBrush(mTierkreis.arrSt(i1).fillColor)
                myPath.Opacity = 0.25
            Else
                myPath.Stroke = New Windows.Media.SolidColorBrush(Colors.Black)
            End If
            Canvas.Children.Add(myPath)
        Next i1

        'Gradeinteilung einfügen
        If SternzeichenkreisGrade Then
            ' Ticks point inward from SternzeichenkreisInnen: 1.1 units long every 30°, 0.8 every
            ' other 10°, and 0.5 otherwise.
            Dim gradRadius As Single = SternzeichenkreisInnen
            Dim gradRadius1 As Single = SternzeichenkreisInnen - 0.5
            Dim gradRadius5 As Single = SternzeichenkreisInnen - 0.8
            Dim gradRadius10 As Single = SternzeichenkreisInnen - 1.1
            Dim gradTemp As Single
            For i1 As Integer = 0 To 359
                Dim mypath As New System.Windows.Shapes.Path
                Dim myLineGeometry As New Windows.Media.LineGeometry
                ' Ticks use _TKStart, the same offset as the zodiac ring, while the bands use
                ' TKPos.
                gradTemp = (i1 - _TKStart) * _DegRad

                Dim pFrom As New Point(CenterX - gradRadius * Math.Cos(gradTemp) * sc, CenterY + gradRadius * Math.Sin(gradTemp) * sc)
                Dim pTo As Point
                If i1 Mod 30 = 0 Then
                    pTo = New Point(CenterX - gradRadius10 * Math.Cos(gradTemp) * sc, CenterY + gradRadius10 * Math.Sin(gradTemp) * sc)
                ElseIf i1 Mod 10 = 0 Then
                    pTo = New Point(CenterX - gradRadius5 * Math.Cos(gradTemp) * sc, CenterY + gradRadius5 * Math.Sin(gradTemp) * sc)
                Else
                    pTo = New Point(CenterX - gradRadius1 * Math.Cos(gradTemp) * sc, CenterY + gradRadius1 * Math.Sin(gradTemp) * sc)
                End If
                myLineGeometry.StartPoint = pFrom
                myLineGeometry.EndPoint = pTo
                mypath.Data = myLineGeometry
                mypath.Stroke = New Windows.Media.SolidColorBrush(Colors.Black)
                mypath.StrokeThickness = 1
                Canvas.Children.Add(mypath)
            Next i1
        End If

        'Namen der Sternbilder einfügen

        Dim myBreite As Single = (SternzeichenkreisAussen - SternzeichenkreisInnen) * sc

        Dim ZoTextSize As Single
        ' Label size is 16 pt per 80 px of band width, kept from 8 to 15; e.g. 40 px gives 8, and
        ' 100 px gives 20, cut to 15.
        ZoTextSize = 16 * myBreite / 80

        If ZoTextSize < 8 Then ZoTextSize = 8
        If ZoTextSize > 15 Then ZoTextSize = 15

        For i1 As Integer = 0 To mTierkreis.arrSt.Length - 1
            zoFromVal = (SternzeichenkreisAussen - SternzeichenkreisInnen) * mTierkreis.arrSt(i1).innerCircle + SternzeichenkreisInnen
            zoToVal = (SternzeichenkreisAussen - SternzeichenkreisInnen) * mTierkreis.arrSt(i1).outerCircle + SternzeichenkreisInnen

            Dim B As Point
            B = New Point(CenterX - zoToVal * Math.Cos((mTierkreis.arrSt(i1).start - TKPos) * _DegRad) * sc, CenterY + zoToVal * Math.Sin((mTierkreis.arrSt(i1).start - TKPos) * _DegRad) * sc)

            ' The label radius is the band's outer radius plus the entry's offsetTextY, and its
            ' angle is the band end minus offsettextX.
            zoLabRadius = zoToVal + mTierkreis.arrSt(i1).offsetTextY

            Dim mydiv As Windows.Controls.Label = New Windows.Controls.Label
            Dim myPoint As Point
            myPoint = New Point(CenterX - zoLabRadius * Math.Cos((mTierkreis.arrSt(i1).start - TKPos + mTierkreis.arrSt(i1).arc - mTierkreis.arrSt(i1).offsettextX) * _DegRad) * sc, CenterY + zoLabRadius * Math.Sin((mTierkreis.arrSt(i1).start - TKPos + mTierkreis.arrSt(i1).arc - mTierkreis.arrSt(i1).offsettextX) * _DegRad) * sc)
            mydiv.Content = mTierkreis.arrSt(i1).text
            mydiv.Margin = New Windows.Thickness(myPoint.X, myPoint.Y, 0, 0)
            mydiv.HorizontalAlignment = Windows.HorizontalAlignment.Left
            mydiv.VerticalAlignment = Windows.VerticalAlignment.Top
            mydiv.FontSize = ZoTextSize
            Dim myRotateTransform As New Windows.Media.RotateTransform
            ' The rotation turns the text along the ring at the band end, corrected by
            ' offsetTextArc.
            myRotateTransform.Angle = -(mTierkreis.arrSt(i1).start - TKPos + mTierkreis.arrSt(i1).arc) - 90 + mTierkreis.arrSt(i1).offsetTextArc
            mydiv.RenderTransform = myRotateTransform
            ' Tag 1 keeps these labels from removePlanets.
            mydiv.Tag = 1 'Kein Reload
            Canvas.Children.Add(mydiv)
        Next

    End Sub

End Class
