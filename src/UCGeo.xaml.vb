' Draws a zoomable, draggable world map on a canvas and overlays, for each active planet of a
' horoscope, the places where that planet falls on house cusps 1, 10, 7 and 4. Construction stores
' the horoscope and view settings and fills the header. The Loaded event, zoom buttons, mouse
' drag, check boxes and Redraw all lead into DrawGeoGraphic, which rebuilds every canvas child
' from scratch. DrawGeoGraphic fills country outlines, then place markers, then asks DrawPlanet
' for up to four lines per planet; DrawPlanet finds longitudes with GetPlanetLength and turns them
' into pixels with LatLonToXY. _Zoom, _MidX and _MidY are the view state shared by all of these,
' and LatLonToXY refreshes _Scale and the canvas size on each call.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Input


Public Class UCGeo
    Inherits UserControl
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' Border width in pixels; it is counted twice, for top and bottom, when the control's minimum
    ''' height is worked out from the header label.
    ''' </summary>
    Private _BorderThickness = 1
    ''' <summary>
    ''' Magnification applied on top of _Scale; the zoom buttons multiply or divide it by 1.5, and
    ''' it is never allowed below 0.5.
    ''' </summary>
    Friend _Zoom As Single = 1
    ''' <summary>
    ''' Pan offsets in canvas pixels, added unscaled to the projected position in LatLonToXY, so
    ''' increasing _MidX moves the whole map right and increasing _MidY moves it down.
    ''' </summary>
    Friend _MidX As Single = 0
    Friend _MidY As Single = 0
    ''' <summary>
    ''' Requested control size after the minimums are applied; _CVWidth and _CVHeight start with the
    ''' requested size, but LatLonToXY replaces them with the canvas's laid-out size as soon as that
    ''' is known.
    ''' </summary>
    Private _Width, _Height As Single
    Private _CVWidth, _CVHeight As Single
    ''' <summary>
    ''' True while the left button is held on the canvas; DrawGeoGraphic then draws only the country
    ''' outlines.
    ''' </summary>
    Private _MouseDown As Boolean = False
    ''' <summary>
    ''' Last mouse position seen during a drag; each move adds only the movement since this point to
    ''' the pan offsets.
    ''' </summary>
    Private _StartPoint As New Point
    ''' <summary>
    ''' Pixels per degree at zoom 1, chosen so the full 360 by 180 degree range fits the canvas; it
    ''' stays 0 until LatLonToXY first runs.
    ''' </summary>
    Private _Scale As Single
    ''' <summary>
    ''' Print mode hides all buttons, check boxes and header labels and makes the backgrounds
    ''' transparent.
    ''' </summary>
    Private _Print As Boolean

    ''' <summary>
    ''' Line colours per cusp type: type 1 uses the AC brush, 2 MC, 3 DC and 4 IC.
    ''' </summary>
    Private _BrushPlanetAC As Media.Brush = Media.Brushes.Red
    Private _BrushPlanetMC As Media.Brush = Media.Brushes.Black
    Private _BrushPlanetDC As Media.Brush = Media.Brushes.Blue
    Private _BrushPlanetIC As Media.Brush = Media.Brushes.Green
    Private _StrokeThicknessPlanet As Single = 1.5
    Private _BrushHighlight As Media.Brush = Media.Brushes.Red
    ''' <summary>
    ''' Output device whose graphics configuration DrawGeoGraphic loads whenever a different
    ''' device's configuration is active.
    ''' </summary>
    Private _Device As mGrafikConf.eDevices = Nothing

    ''' <summary>
    ''' Carried in a place label's Tag so OrtName_Click can open that place in the location dialog.
    ''' </summary>
    Private Class clOrtLand
        Public OrtID As Integer
        Public CountryCode As String
    End Class


    ''' <summary>
    ''' Default view with zoom 1, no pan and screen mode; unlike the other constructor it also sets
    ''' the localized check box captions.
    ''' </summary>
    Friend Sub New(ByVal pHoroskop As clHoroskop, _
                   ByVal pWidth As Single, _
                   ByVal pHeight As Single, _
                   ByVal pDevice As mGrafikConf.eDevices)
        InitializeComponent()

        InitLanguage()
        _Device = pDevice

        InitNew(pHoroskop,
                pWidth,
                pHeight,
                1,
                0,
                0,
                False)
    End Sub


    ''' <summary>
    ''' Lets the caller restore a given zoom and pan and choose print mode.
    ''' </summary>
    Friend Sub New(ByVal pHoroskop As clHoroskop, _
                   ByVal pWidth As Single, _
                   ByVal pHeight As Single, _
                   ByVal pZoom As Single, _
                   ByVal pMidX As Single, _
                   ByVal pMidY As Single, _
                   ByVal pPrint As Boolean, _
                   ByVal pDevice As mGrafikConf.eDevices)
        InitializeComponent()

        _Device = pDevice

        InitNew(pHoroskop,
                pWidth,
                pHeight,
                pZoom,
                pMidX,
                pMidY,
                pPrint)
    End Sub


    Private Sub InitNew(ByVal pHoroskop As clHoroskop, _
                        ByVal pWidth As Single, _
                        ByVal pHeight As Single, _
                        ByVal pZoom As Single, _
                        ByVal pMidX As Single, _
                        ByVal pMidY As Single, _
                        ByVal pPrint As Boolean)

        _Horoskop = pHoroskop
        ' A negative house system is replaced by 0 before any house calculation runs on this
        ' horoscope; GetPlanetLength recalculates houses many times.
        If _Horoskop.HouseSystem < 0 Then _Horoskop.HouseSystem = 0
        _Width = pWidth
        _CVWidth = pWidth
        _Height = pHeight
        _CVHeight = pHeight
        _Zoom = pZoom
        _MidX = pMidX
        _MidY = pMidY
        _Print = pPrint

        ' Width is held at 10 pixels or more, and height at least the header label plus top and
        ' bottom border, so the header always fits; Redraw(pWidth, pHeight) applies the same
        ' limits.
        If pWidth > 10 Then
            Me.Width = pWidth
        Else
            Me.Width = 10
            _Width = 10
        End If

        If pHeight > LabHeader.Height + 2 * _BorderThickness Then
            Me.Height = pHeight
        Else
            Me.Height = LabHeader.Height + 2 * _BorderThickness
            _Height = LabHeader.Height + 2 * _BorderThickness
        End If
        Me.BorderThickness = New Thickness(_BorderThickness)

        If _Print Then
            comClose.Visibility = Windows.Visibility.Hidden
            comZoomIn.Visibility = Windows.Visibility.Hidden
            comZoomOut.Visibility = Windows.Visibility.Hidden

            CheckBoxAC.Visibility = Windows.Visibility.Hidden
            CheckBoxMC.Visibility = Windows.Visibility.Hidden
            CheckBoxDC.Visibility = Windows.Visibility.Hidden
            CheckBoxIC.Visibility = Windows.Visibility.Hidden
            CheckBoxSymbol.Visibility = Windows.Visibility.Hidden

            GridHeader.Background = Media.Brushes.Transparent
            UCGeoMainGrid.Background = Media.Brushes.Transparent
            LabHeader.Visibility = Windows.Visibility.Hidden
            LabHeader1.Visibility = Windows.Visibility.Hidden
        Else
            UCGeoMainGrid.Background = New Media.SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)

            LabHeader.Content = _Horoskop.FirstName & " " & _Horoskop.LastName
            ' Day without a leading zero, two-digit month and four-digit year, joined by dots: day
            ' 5 and month 3 give "5.03." followed by the year. The BC text is appended before the
            ' time when vorChr is set.
            LabHeader1.Content = Format(_Horoskop.DateTime.Day, "#0") & "." _
                                    & Format(_Horoskop.DateTime.Month, "00") & "." _
                                    & Format(_Horoskop.DateTime.Year, "0000")
            If _Horoskop.DateTime.vorChr Then
                LabHeader1.Content += mTexts.Txt(mTexts.eTxt.DiaBC)
            End If
            ' Time as the hour without a leading zero plus two-digit minutes and seconds, e.g.
            ' 9:05:00.
            LabHeader1.Content += " " _
                                  & Format(_Horoskop.DateTime.Hour, "#0") & ":" _
                                  & Format(_Horoskop.DateTime.Minute, "00") & ":" _
                                  & Format(_Horoskop.DateTime.Second, "00")
        End If
    End Sub


    ''' <summary>
    ''' The first full drawing waits for Loaded, so the canvas already has a laid-out size for
    ''' LatLonToXY to use.
    ''' </summary>
    Private Sub UCGeo_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DrawGeoGraphic()
    End Sub

    Private Sub DrawGeoGraphic()
        Dim i1 As Integer
        Dim i2 As Integer
        Dim ibTmp As Integer
        Dim CollBorder As New ObjectModel.Collection(Of mBorder.borderItem)
        Dim iLand As Integer

        Dim path1 As New Windows.Shapes.Path
        Dim geometry1 As New System.Windows.Media.PathGeometry
        Dim figures1 As New Windows.Media.PathFigureCollection
        Dim pathFigure1 As New Windows.Media.PathFigure
        Dim segments1 As New System.Windows.Media.PathSegmentCollection
        Dim lineSegment1 As System.Windows.Media.LineSegment
        Dim myPoint As New Point
        Dim ellipseGeometry1 As New EllipseGeometry


        ' The graphics configuration is global and supplies ColorGeoWater, ColorGeoLand and the
        ' other colours, so it is reloaded only when another device's settings are active.
        If mGrafikConf.ActualConfigDevice <> _Device Then
            mGrafikConf.ConfigLoad(_Horoskop.HoroskopType, _Device, mGrafikConf.ePresentations.Geo)
        End If


        ' Every redraw discards all previous shapes, labels and their handlers, then builds the
        ' map again from the current view state.
        CanvasMain.Children.Clear()
        CanvasMain.Background = New Media.SolidColorBrush(mGrafikConf.ColorGeoWater)

        ' borderGetAll fills CollBorder and returns the number of items, so the loop runs one step
        ' past the last item; that extra step uses the sentinel 9999 to close the final country.
        ibTmp = mBorder.borderGetAll(CollBorder)
        i1 = 0
        i2 = 0
        ' Consecutive border points with the same Land value form one filled Path. A change of
        ' Land closes the open figure and starts a new one at the current point; i2 holds the Land
        ' being built and is 0 while none is open. Points of one country must therefore be
        ' adjacent, and points with Land 0 are never added to the canvas.
        For x = 0 To ibTmp
            If x < ibTmp Then
                iLand = CollBorder(x).Land
            Else
                iLand = 9999
            End If
            If iLand <> i2 Then
                If i2 > 0 Then
                    pathFigure1.Segments = segments1
                    figures1.Add(pathFigure1)
                    geometry1.Figures = figures1
                    path1.Data = geometry1
                    path1.Stroke = Media.Brushes.DarkGray
                    path1.StrokeThickness = 2
                    path1.Fill = New Media.SolidColorBrush(mGrafikConf.ColorGeoLand)
                    CanvasMain.Children.Add(path1)
                    ' Releasing the button over a country ends a drag the same way as releasing it
                    ' on the bare canvas.
                    AddHandler path1.MouseUp, AddressOf Country_MouseUp
                End If
                If iLand < 9999 Then
                    Dim Point1 As New Point
                    path1 = New Windows.Shapes.Path
                    geometry1 = New System.Windows.Media.PathGeometry
                    figures1 = New Windows.Media.PathFigureCollection
                    segments1 = New System.Windows.Media.PathSegmentCollection
                    pathFigure1 = New Windows.Media.PathFigure
                    ' LatLonToXY's return value is ignored here: points off the canvas are clamped
                    ' to its edge, so a partly visible country is still drawn, flattened along the
                    ' border.
                    LatLonToXY(CollBorder(x).Breite, CollBorder(x).Laenge, Point1)
                    pathFigure1.StartPoint = Point1
                    i2 = iLand
                End If
            Else
                If iLand < 9999 Then
                    lineSegment1 = New System.Windows.Media.LineSegment
                    myPoint = New Point
                    LatLonToXY(CollBorder(x).Breite, CollBorder(x).Laenge, myPoint)
                    lineSegment1.Point = myPoint
                    segments1.Add(lineSegment1)
                End If
            End If
        Next

        ' Places and planet lines are skipped during a drag; the redraw in CanvasMain_MouseUp
        ' draws them.
        If Not _MouseDown Then

            ' Testen, ob Lizenz GeoGrafik unterstützt
            If Not mLicense.LicenseIsAllowed(mLicense.eFeature.GraphicGeo) Then
                ' Without the licence feature only the outlines are drawn, and this modal message
                ' appears on every full redraw.
                Dim dia As New DiaLiteMsg(False)
                dia.ShowDialog()
                Exit Sub
            End If

            Dim CollOrts As New ObjectModel.Collection(Of mLocation.OrtItem)
            Dim OrtPoint As Point

            ' Guards the division below for the case where no border point was projected and
            ' _Scale was never set.
            If _Scale = 0 Then _Scale = 1

            ' The level passed to locationGetPriority shrinks as the map is zoomed in. With _Scale
            ' 1.667 and zoom 1, 150 / 1.667 = 90, and its root 9.49 gives 9; at zoom 4, 150 / 6.67
            ' = 22.5 gives 4; the level never goes below 1. The call fills CollOrts and returns
            ' the count, hence the - 1.
            For x = 0 To mLocation.locationGetPriority(Math.Max(Int(Math.Sqrt(150 / (_Scale * _Zoom))), 1), CollOrts) - 1
                path1 = New Windows.Shapes.Path
                ellipseGeometry1 = New EllipseGeometry
                OrtPoint = New Point

                ' Places outside the visible canvas get neither a marker nor a label.
                If LatLonToXY(CollOrts(x).Breite, CollOrts(x).Laenge, OrtPoint) Then

                    ellipseGeometry1.Center = OrtPoint
                    ellipseGeometry1.RadiusX = 2
                    ellipseGeometry1.RadiusY = 2
                    path1.Data = ellipseGeometry1
                    path1.Stroke = Media.Brushes.Black
                    path1.StrokeThickness = 1
                    CanvasMain.Children.Add(path1)

                    Dim HoroskopName As New Label
                    HoroskopName.Content = CollOrts(x).Name
                    HoroskopName.FontSize = 10
                    HoroskopName.Height = 14
                    HoroskopName.Padding = New Thickness(0, 0, 0, 0)
                    ' The label's left edge sits 5 pixels right of the dot and 6 pixels above it,
                    ' roughly centring the 14-pixel-high text on the dot.
                    HoroskopName.Margin = New Thickness(OrtPoint.X + 5, OrtPoint.Y - 6, 0, 0)
                    HoroskopName.ClipToBounds = True

                    Dim ol As New clOrtLand
                    ol.CountryCode = CollOrts(x).CountryCode
                    ol.OrtID = CollOrts(x).OrtID
                    HoroskopName.Tag = ol

                    AddHandler HoroskopName.MouseDown, AddressOf OrtName_Click
                    CanvasMain.Children.Add(HoroskopName)
                End If
            Next


            ' The horoscope's own place is drawn last, in purple and one point larger, so it sits
            ' above the other place labels.
            path1 = New Windows.Shapes.Path
            ellipseGeometry1 = New EllipseGeometry
            OrtPoint = New Point

            If LatLonToXY(_Horoskop.OrtItem.Breite, _Horoskop.OrtItem.Laenge, OrtPoint) Then

                ellipseGeometry1.Center = OrtPoint
                ellipseGeometry1.RadiusX = 2
                ellipseGeometry1.RadiusY = 2
                path1.Data = ellipseGeometry1
                path1.Stroke = Media.Brushes.Black
                path1.StrokeThickness = 1
                CanvasMain.Children.Add(path1)

                Dim HoroskopName As New Label
                HoroskopName.Content = _Horoskop.OrtItem.Name
                HoroskopName.FontSize = 11
                HoroskopName.Height = 14
                HoroskopName.Foreground = Media.Brushes.Purple
                HoroskopName.Padding = New Thickness(0, 0, 0, 0)
                HoroskopName.Margin = New Thickness(OrtPoint.X + 5, OrtPoint.Y - 6, 0, 0)
                HoroskopName.ClipToBounds = True

                Dim ol As New clOrtLand
                ol.CountryCode = _Horoskop.OrtItem.CountryCode
                ol.OrtID = _Horoskop.OrtItem.OrtID
                HoroskopName.Tag = ol

                AddHandler HoroskopName.MouseDown, AddressOf OrtName_Click
                CanvasMain.Children.Add(HoroskopName)
            End If


            If _Horoskop IsNot Nothing Then
                ' Every active object up to Chiron gets up to four lines, except the four cusp
                ' objects themselves; DrawPlanet decides from the check boxes which lines appear.
                For PlaID = 1 To mObjects.objID_Chiron
                    If mPlaneten.IsActive(PlaID) And _
                       PlaID <> mObjects.objID_AC And _
                       PlaID <> mObjects.objID_MC And _
                       PlaID <> mObjects.objID_DC And _
                       PlaID <> mObjects.objID_IC Then
                        For p = 1 To 4
                            DrawPlanet(PlaID, p)
                            ' Pumps the Windows message queue after each line so the window keeps
                            ' painting while the lines, each needing repeated house calculations,
                            ' are computed.
                            System.Windows.Forms.Application.DoEvents()
                        Next
                    End If
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Projects latitude and longitude linearly: X = canvas width / 2 - _Scale * _Zoom * longitude
    ''' + _MidX, and Y = canvas height / 2 - _Scale * _Zoom * latitude + _MidY. With a 720 by 300
    ''' canvas, _Scale = min(300/180, 720/360) = 1.667, so latitude 30 and longitude 0 at zoom 1
    ''' with no pan give (360, 100). Points past an edge are clamped to it, and the function then
    ''' returns False.
    ''' </summary>
    Private Function LatLonToXY(ByVal pLat As Single, _
                                ByVal pLong As Single, _
                                ByRef pPoint As Point) As Boolean
        Dim tmp1, tmp2 As Object
        Dim result As Boolean = True

        ' Before layout ActualHeight is 0, so the size given to the constructor is kept until the
        ' canvas has been measured.
        If CanvasMain.ActualHeight > 0 Then
            _CVHeight = CanvasMain.ActualHeight
            _CVWidth = CanvasMain.ActualWidth
        End If

        _Scale = _CVHeight / 2 / 90
        If (_CVWidth / 2 / 180 < _Scale) Then _Scale = _CVWidth / 2 / 180

        tmp1 = _Scale * pLat * _Zoom - _MidY
        tmp2 = _Scale * pLong * _Zoom - _MidX
        pPoint.Y = _CVHeight / 2 - tmp1
        pPoint.X = _CVWidth / 2 - tmp2

        If pPoint.X < 0 Then
            pPoint.X = 0
            result = False
        End If
        If pPoint.X > _CVWidth Then
            pPoint.X = _CVWidth
            result = False
        End If

        If pPoint.Y < 0 Then
            pPoint.Y = 0
            result = False
        End If
        If pPoint.Y > _CVHeight Then
            pPoint.Y = _CVHeight
            result = False
        End If

        Return result
    End Function


    ''' <summary>
    ''' Scaling the pan offsets by the same factor as _Zoom keeps the point at the canvas centre in
    ''' place: that point lies where _Scale * _Zoom * longitude equals _MidX, and both sides grow by
    ''' 1.5.
    ''' </summary>
    Private Sub comZoomIn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comZoomIn.Click
        _Zoom *= 1.5
        _MidY *= 1.5
        _MidX *= 1.5
        DrawGeoGraphic()
    End Sub

    Private Sub comZoomOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comZoomOut.Click
        _Zoom = _Zoom / 1.5
        ' Once _Zoom is held at 0.5, further clicks still shrink the offsets, moving the view back
        ' toward the centre.
        If _Zoom < 0.5 Then _Zoom = 0.5
        _MidY = _MidY / 1.5
        _MidX = _MidX / 1.5
        DrawGeoGraphic()
    End Sub


    Private Sub CanvasMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasMain.MouseDown
        ' Only the left button starts a drag, but the start point is recorded for any button.
        If e.LeftButton = MouseButtonState.Pressed Then _MouseDown = True
        _StartPoint = e.GetPosition(CanvasMain)
    End Sub

    Private Sub CanvasMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasMain.MouseMove
        ' A release outside the canvas raises no MouseUp here, so the button state is also checked
        ' on each move.
        If e.LeftButton = MouseButtonState.Released Then _MouseDown = False
        If _MouseDown Then
            Dim tmpPoint As New Point
            tmpPoint = e.GetPosition(CanvasMain)
            ' Adding the mouse delta to the offsets moves the map by exactly that many pixels,
            ' because LatLonToXY adds the offsets unscaled.
            _MidX += (tmpPoint.X - _StartPoint.X)
            _MidY += (tmpPoint.Y - _StartPoint.Y)

            DrawGeoGraphic()

            ' Restarting from the current position makes each move apply only its own delta.
            _StartPoint = e.GetPosition(CanvasMain)
        End If
    End Sub

    Private Sub CanvasMain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasMain.MouseUp
        _MouseDown = False

        ' Ends the drag with a full redraw, which also adds the places and planet lines skipped
        ' while dragging.
        DrawGeoGraphic()
    End Sub

    Private Sub Country_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        _MouseDown = False
        DrawGeoGraphic()
    End Sub


    ''' <summary>
    ''' pType 1 to 4 selects cusp 1, 10, 7 or 4, with pType - 1 as the index into pfh and pf; types
    ''' 2 and 4 give a single meridian, types 1 and 3 a curve sampled over latitude. Each call adds
    ''' one Path and, when symbols are enabled and the anchor point lies inside, a planet symbol and
    ''' a cusp label.
    ''' </summary>
    Private Sub DrawPlanet(ByVal pPlanetID As Integer, _
                           ByVal pType As Integer)

        Dim xStart As Single
        Dim tmpStart, tmpLenNorth, tmpLenSouth, iBreite, tmpLen, tmpLineSegmentAutoNorth, tmpLineSegmentAutoSouth As Single
        Dim i As Integer

        Dim pfh As String() = New String() {mTexts.Txt(mTexts.eTxt.DiaAscShort), mTexts.Txt(mTexts.eTxt.DiaMedcoShort), mTexts.Txt(mTexts.eTxt.DiaDescShort), mTexts.Txt(mTexts.eTxt.DiaImmcoShort)}
        Dim lastpoint1 As New Point
        Dim path1 As New Windows.Shapes.Path
        Dim geometry1 As New System.Windows.Media.PathGeometry
        Dim figures1 As New Windows.Media.PathFigureCollection
        Dim pathFigure1 As New Windows.Media.PathFigure
        Dim segments1 As New System.Windows.Media.PathSegmentCollection
        Dim pathFigure2 As New Windows.Media.PathFigure
        Dim segments2 As New System.Windows.Media.PathSegmentCollection
        Dim lineSegment2 As New System.Windows.Media.LineSegment



        Dim pf() As String = New String() {mTexts.Txt(mTexts.eTxt.DiaAscShort), mTexts.Txt(mTexts.eTxt.DiaMedcoShort), mTexts.Txt(mTexts.eTxt.DiaDescShort), mTexts.Txt(mTexts.eTxt.DiaImmcoShort)}
        Select Case pType
            Case 1
                If CheckBoxAC.IsChecked = False Then Exit Sub
            Case 2
                If CheckBoxMC.IsChecked = False Then Exit Sub
            Case 3
                If CheckBoxDC.IsChecked = False Then Exit Sub
            Case Else
                If CheckBoxIC.IsChecked = False Then Exit Sub
        End Select

        ' Only the cusp-10 longitude at latitude 0 is searched. Type 4 uses the opposite meridian,
        ' wrapped back into the -180..180 range: 100 becomes 280 and then -80. The line runs from
        ' latitude -60 to 80.
        If pType = 2 Or pType = 4 Then
            iBreite = GetPlanetLength(pPlanetID, 2, 0)

            If pType = 4 Then
                iBreite += 180
                If iBreite > 180 Then iBreite -= 360
            End If

            LatLonToXY(-60, iBreite, lastpoint1)
            pathFigure2.StartPoint = lastpoint1

            ' After this call lastpoint1 is the upper end of the line, which anchors the symbol
            ' below.
            LatLonToXY(80, iBreite, lastpoint1)
            lineSegment2.Point = lastpoint1
            segments2.Add(lineSegment2)

            pathFigure2.Segments = segments2
            figures1.Add(pathFigure2)

            geometry1.Figures = figures1
            path1.Data = geometry1

            If pType = 2 Then
                path1.Stroke = _BrushPlanetMC
            Else
                path1.Stroke = _BrushPlanetIC
            End If

            path1.StrokeThickness = _StrokeThicknessPlanet

            CanvasMain.Children.Add(path1)
            path1.ToolTip = mObjects.getName(pPlanetID) & " - " & pfh(pType - 1)
            AddHandler path1.MouseEnter, AddressOf lineHighlightOn
            AddHandler path1.MouseLeave, AddressOf lineHighlightOff

            ' Grafik Ecken anzeigen

            If CheckBoxSymbol.IsChecked And lastpoint1.X > 0 And lastpoint1.X < _CVWidth - 10 Then
                ' A clamped end point has X equal to 0 or the canvas width, so lines off the
                ' visible map get no symbol; the test also leaves 10 pixels free at the right
                ' edge.
                Dim graphicHeightWidth As Single = 15
                Dim txtElement As New UCSymbol(mObjects.Ext2GraphicID(pPlanetID), graphicHeightWidth, graphicHeightWidth, _StrokeThicknessPlanet, "", path1.ToolTip, 0, Media.Brushes.Transparent, path1.Stroke)
                ' Each symbol is pushed down by 8 pixels per planet id, so id 3 sits 24 pixels
                ' below the line's top and symbols on nearby meridians are staggered.
                txtElement.Margin = New Thickness(lastpoint1.X + 2, lastpoint1.Y + pPlanetID * 8, 0, 0)
                CanvasMain.Children.Add(txtElement)
                ' The line and its symbol reference each other through Tag, so hovering over the
                ' symbol can thicken the line.
                path1.Tag = txtElement
                txtElement.Tag = path1
                AddHandler txtElement.MouseEnter, AddressOf planetHighlightOn
                AddHandler txtElement.MouseLeave, AddressOf planetHighlightOff


                'ECKE
                Dim myLabel1 As New Label
                myLabel1.Content = pf(pType - 1)
                myLabel1.Margin = New Thickness(lastpoint1.X + 4, lastpoint1.Y + pPlanetID * 8 + graphicHeightWidth, 0, 0)
                myLabel1.Padding = New Thickness(0)
                myLabel1.HorizontalAlignment = Windows.HorizontalAlignment.Left
                myLabel1.FontSize = 8
                myLabel1.Foreground = path1.Stroke
                CanvasMain.Children.Add(myLabel1)
            End If

            Exit Sub
        End If

        ' For types 1 and 3, tmpStart is the longitude found at the equator; it is the mirror axis
        ' for the southern half and the previous longitude for the first jump test.
        xStart = 0 'ACLon
        iBreite = 0
        tmpStart = GetPlanetLength(pPlanetID, pType, xStart)
        tmpLenSouth = tmpStart
        tmpLenNorth = tmpStart
        tmpLineSegmentAutoNorth = tmpStart
        tmpLineSegmentAutoSouth = tmpStart

        path1 = New Windows.Shapes.Path
        geometry1 = New System.Windows.Media.PathGeometry
        pathFigure1 = Nothing
        segments1 = Nothing
        pathFigure2 = Nothing
        segments2 = Nothing

        i = 0
        ' Latitude advances in steps of 5 degrees up to 50, then 2 up to 58, one step to 60, then
        ' 0.5 up to 65, so high latitudes are sampled more densely; the last sample is 65.
        While xStart <= 65
            Dim lineSegment1 As New System.Windows.Media.LineSegment
            lineSegment2 = New System.Windows.Media.LineSegment
            Dim Point1 As New Point
            Dim Point2 As New Point

            tmpLen = GetPlanetLength(pPlanetID, pType, xStart)
            ' A northern point joins the current figure only if it is on the canvas and its
            ' longitude differs from the previous sample's by less than 180 degrees. Otherwise the
            ' figure is closed into figures1, so a curve crossing the ±180 seam or leaving the
            ' view is split instead of drawn across the map.
            If LatLonToXY(xStart, tmpLen, Point1) And Math.Abs(tmpLen - tmpLineSegmentAutoNorth) < 180 Then
                If pathFigure1 Is Nothing Then
                    pathFigure1 = New Windows.Media.PathFigure
                    pathFigure1.StartPoint = Point1
                    segments1 = New System.Windows.Media.PathSegmentCollection
                    lastpoint1 = Point1
                Else
                    lineSegment1.Point = Point1
                    segments1.Add(lineSegment1)
                    ' The symbol anchor lastpoint1 keeps whichever value was set last: the start
                    ' of a newly begun figure, or the northern point at sample index pPlanetID.
                    ' Using the planet id as the index staggers the symbols of different planets
                    ' along the curve.
                    If i = pPlanetID Then lastpoint1 = Point1
                End If
            Else
                If Not pathFigure1 Is Nothing Then
                    pathFigure1.Segments = segments1
                    figures1.Add(pathFigure1)
                    pathFigure1 = Nothing
                    segments1 = Nothing
                End If
            End If

            ' The southern half is mirrored, not searched: its longitude is tmpLen reflected about
            ' tmpStart and drawn at latitude -xStart. With tmpStart 20 and 35 found at 30 degrees
            ' north, the southern point is 5 at 30 degrees south.
            tmpLenSouth = tmpStart - (tmpLen - tmpStart)
            If LatLonToXY(-xStart, tmpLenSouth, Point2) And Math.Abs(tmpLenSouth - tmpLineSegmentAutoSouth) < 180 Then
                If pathFigure2 Is Nothing Then
                    pathFigure2 = New Windows.Media.PathFigure
                    pathFigure2.StartPoint = Point2
                    segments2 = New System.Windows.Media.PathSegmentCollection
                    lastpoint1 = Point2
                Else
                    lineSegment2.Point = Point2
                    segments2.Add(lineSegment2)
                End If
            Else
                If Not pathFigure2 Is Nothing Then
                    pathFigure2.Segments = segments2
                    figures1.Add(pathFigure2)
                    pathFigure2 = Nothing
                    segments2 = Nothing
                End If
            End If

            If Math.Abs(xStart) > 58 Then
                xStart = xStart + 0.5
            ElseIf Math.Abs(xStart) > 45 Then
                xStart = xStart + 2
            Else
                xStart = xStart + 5
            End If
            ' These previous-sample longitudes drive the 180-degree jump test on the next pass.
            tmpLineSegmentAutoNorth = tmpLen
            tmpLineSegmentAutoSouth = tmpLenSouth

            i += 1
        End While

        ' Figures still open after the last sample are closed here so the ends of both halves are
        ' drawn.
        If Not pathFigure1 Is Nothing Then
            pathFigure1.Segments = segments1
            figures1.Add(pathFigure1)
        End If
        If Not pathFigure2 Is Nothing Then
            pathFigure2.Segments = segments2
            figures1.Add(pathFigure2)
        End If

        geometry1.Figures = figures1
        path1.Data = geometry1
        ' Type 3 falls to the else branch and gets the DC brush.
        If pType = 1 Then
            path1.Stroke = _BrushPlanetAC
        Else
            path1.Stroke = _BrushPlanetDC
        End If

        path1.StrokeThickness = 2
        CanvasMain.Children.Add(path1)
        path1.ToolTip = mObjects.getName(pPlanetID) & " - " & pfh(pType - 1)
        AddHandler path1.MouseEnter, AddressOf lineHighlightOn
        AddHandler path1.MouseLeave, AddressOf lineHighlightOff

        ' Grafik Ecken anzeigen

        If CheckBoxSymbol.IsChecked And lastpoint1.X > 0 And lastpoint1.X < _CVWidth - 10 Then
            ' Same symbol and label as for the meridians, but placed 14 pixels above the anchor
            ' point with no per-planet offset.
            Dim graphicHeightWidth As Single = 15
            Dim txtElement As New UCSymbol(mObjects.Ext2GraphicID(pPlanetID), graphicHeightWidth, graphicHeightWidth, _StrokeThicknessPlanet, "", path1.ToolTip, 0, Media.Brushes.Transparent, path1.Stroke)
            txtElement.Margin = New Thickness(lastpoint1.X + 2, lastpoint1.Y - 14, 0, 0)
            CanvasMain.Children.Add(txtElement)
            path1.Tag = txtElement
            txtElement.Tag = path1
            AddHandler txtElement.MouseEnter, AddressOf planetHighlightOn
            AddHandler txtElement.MouseLeave, AddressOf planetHighlightOff

            'ECKE
            Dim myLabel1 As New Label
            myLabel1.Content = pf(pType - 1)
            myLabel1.Margin = New Thickness(lastpoint1.X + 4, lastpoint1.Y - 14 + graphicHeightWidth, 0, 0)
            myLabel1.Padding = New Thickness(0)
            myLabel1.HorizontalAlignment = Windows.HorizontalAlignment.Left
            myLabel1.FontSize = 8
            myLabel1.Foreground = path1.Stroke
            CanvasMain.Children.Add(myLabel1)
        End If
    End Sub

    ''' <summary>
    ''' Late-bound: the sender's Tag is the line Path set in DrawPlanet. Doubling here and halving
    ''' in planetHighlightOff return the original width as long as Enter and Leave come in pairs.
    ''' </summary>
    Private Sub planetHighlightOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        With sender.tag
            .strokethickness = .strokethickness * 2
        End With
    End Sub

    Private Sub planetHighlightOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        With sender.tag
            .strokethickness = .strokethickness / 2
        End With
    End Sub


    ''' <summary>
    ''' The sender is the line itself, with the same doubling and halving as the symbol handlers.
    ''' </summary>
    Private Sub lineHighlightOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        With sender
            .strokethickness = .strokethickness * 2
        End With
    End Sub

    Private Sub lineHighlightOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        With sender
            .strokethickness = .strokethickness / 2
        End With
    End Sub


    ''' <summary>
    ''' Searches, at latitude pBreite, for the longitude where house cusp 1, 10, 7 or 4 (pType 1 to
    ''' 4) equals the planet's position, by moving the horoscope's place and recalculating houses.
    ''' The horoscope's own latitude and longitude are overwritten during the search and restored
    ''' afterwards, and houses are recalculated once more so _Horoskop.Houses again belong to the
    ''' real place.
    ''' </summary>
    Private Function GetPlanetLength(ByVal pPlanetId As Integer, _
                                     ByVal pType As Integer, _
                                     ByVal pBreite As Double) As Double
        Dim ret As Double = -1
        Dim tmpLen As Double
        Dim tmpLenStart As Double = 0
        Dim breiteTmp As Double
        Dim laengeTmp As Double
        Dim found As Boolean = False
        Dim PlanetZone As Double
        Dim loopGuard As Integer = 0 'Immer mit einem zusätzlichen Schutz versehen, damit Abstürze vermieden werden!!
        Dim stepSmallest As Double = 999
        Dim stepLen As Double

        ' The planet's position is computed once; only the houses change with each trial place.
        PlanetZone = mPlaneten.CalculateOnePlanet(pPlanetId, _Horoskop.DateTime.JD, _Horoskop)

        laengeTmp = _Horoskop.OrtItem.Laenge
        breiteTmp = _Horoskop.OrtItem.Breite

        _Horoskop.OrtItem.Breite = pBreite

        'Den Ort berechnen, an dem die Sonne auf dem MC ist 
        While found = False

            ' tmpLen starts at 0, so every search begins at longitude 0.
            _Horoskop.OrtItem.Laenge = tmpLen
            mHouse.CalculateHouses(_Horoskop)

            Select Case pType
                Case 1 'AC
                    tmpLenStart = _Horoskop.Houses(1) - PlanetZone
                Case 2 'MC
                    tmpLenStart = _Horoskop.Houses(10) - PlanetZone
                Case 3 'DC
                    tmpLenStart = _Horoskop.Houses(7) - PlanetZone
                Case 4 'IC
                    tmpLenStart = _Horoskop.Houses(4) - PlanetZone
                Case Else
                    MessageBox.Show("Unknown pType: " & pType, "UCGeo.GetPlanetLength")
                    found = True
            End Select

            ' Keeps the trial longitude with the smallest remaining difference, for use if the
            ' search gives up.
            If Math.Abs(tmpLenStart) < Math.Abs(stepSmallest) Then
                stepSmallest = tmpLenStart
                stepLen = tmpLen
            End If

            ' The search has converged when cusp and planet are within 0.1 degree.
            If Math.Abs(tmpLenStart) < 0.1 Then
                found = True
            Else

                loopGuard += 1
                ' After 500 trials the best longitude seen so far is returned instead.
                If loopGuard > 500 Then
                    tmpLen = stepLen
                    found = True
                    Exit While
                End If

                ' The remaining difference in degrees is used as the longitude step, damped away
                ' from the equator: divided by 10 above 40 or below -40 degrees latitude, and by
                ' 50 above 60. A difference of 30 gives a step of 30 at the equator, 3 at 50
                ' degrees and 0.6 at 62.
                If pBreite > 40 Then tmpLenStart = tmpLenStart / 10
                If pBreite > 60 Then tmpLenStart = tmpLenStart / 5
                If pBreite < -40 Then tmpLenStart = tmpLenStart / 10

                ' Step and trial longitude are both wrapped into -180..180, with 180 itself
                ' becoming -180; a step of 200 becomes -160.
                If tmpLenStart < -180 Then tmpLenStart = tmpLenStart + 360
                If tmpLenStart >= 180 Then tmpLenStart = tmpLenStart - 360

                tmpLen = tmpLen + tmpLenStart
                If tmpLen >= 180 Then tmpLen = tmpLen - 360
                If tmpLen < -180 Then tmpLen = tmpLen + 360


            End If

        End While


        ' Restoring must happen before the final CalculateHouses; otherwise the horoscope would
        ' keep the last trial place.
        _Horoskop.OrtItem.Laenge = laengeTmp
        _Horoskop.OrtItem.Breite = breiteTmp

        ret = tmpLen

        mHouse.CalculateHouses(_Horoskop)

        Return ret
    End Function

    Public Sub Redraw()
        DrawGeoGraphic()
    End Sub

    ''' <summary>
    ''' Applies the same size limits as InitNew and redraws; the drawing itself uses the canvas's
    ''' laid-out size once it is available.
    ''' </summary>
    Public Sub Redraw(ByVal pWidth As Single, _
                      ByVal pHeight As Single)
        _Width = pWidth
        _Height = pHeight

        If pWidth > 10 Then
            Me.Width = pWidth
        Else
            Me.Width = 10
            _Width = 10
        End If

        If pHeight > LabHeader.Height + 2 * _BorderThickness Then
            Me.Height = pHeight
        Else
            Me.Height = LabHeader.Height + 2 * _BorderThickness
            _Height = LabHeader.Height + 2 * _BorderThickness
        End If

        Redraw()
    End Sub


    Private Sub comClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comClose.Click

    End Sub



    ''' <summary>
    ''' Each check box click rebuilds the whole map, because DrawPlanet reads the check boxes only
    ''' while drawing.
    ''' </summary>
    Private Sub CheckBoxAC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxAC.Click
        Redraw()
    End Sub

    Private Sub CheckBoxMC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxMC.Click
        Redraw()
    End Sub

    Private Sub CheckBoxDC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxDC.Click
        Redraw()
    End Sub

    Private Sub CheckBoxIC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxIC.Click
        Redraw()
    End Sub

    Private Sub CheckBoxSymbol_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxSymbol.Click
        Redraw()
    End Sub

    ''' <summary>
    ''' This handler is attached only to place labels created in DrawGeoGraphic, whose Tag holds a
    ''' clOrtLand. Show opens the location dialog without blocking, so the redraw below runs
    ''' straight away.
    ''' </summary>
    Private Sub OrtName_Click(sender As System.Object, e As System.Windows.Input.MouseEventArgs)
        Dim l1 As Label = DirectCast(sender, Label)
        Dim ol As clOrtLand = DirectCast(l1.Tag, clOrtLand)
        Dim d1 As New DiaOrteDatenbankOrt(ol.OrtID, ol.CountryCode)
        d1.Show()
        DrawGeoGraphic()
    End Sub

    ''' <summary>
    ''' Check box captions come from the localized texts; only the first constructor calls this.
    ''' </summary>
    Friend Sub InitLanguage()
        CheckBoxAC.Content = mTexts.Txt(mTexts.eTxt.DiaAscShort)
        CheckBoxMC.Content = mTexts.Txt(mTexts.eTxt.DiaMedcoShort)
        CheckBoxIC.Content = mTexts.Txt(mTexts.eTxt.DiaImmcoShort)
        CheckBoxDC.Content = mTexts.Txt(mTexts.eTxt.DiaDescShort)
        CheckBoxSymbol.Content = mTexts.Txt(mTexts.eTxt.Symbol)
    End Sub
End Class
