' Draws an aspect grid for a horoscope on a WPF canvas. The constructor fills a table of object
' slots, counts the used slots and lays out a raster with object symbols along the top row and the
' left column. It then places one aspect symbol for each qualifying pair in the matching cell.
' DrawAspektarium chooses a full square or a compact triangular raster and filters each aspect by
' orb, activity, repetition in a reference chart and display parameters. Each drawn symbol is
' stored back on the horoscope's aspect and planet entries, so the public PlanetHighlight and
' AspektHighlight methods can find it again, while the mouse handlers raise the highlight and
' click events with the IDs held in SubInt1 and SubInt2.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class UCAspektarium
    Inherits UserControl

#Region "Declarations"
    ''' <summary>
    ''' Chart being shown. It stays Nothing when the constructor receives Nothing; then nothing is
    ''' drawn, and AspektariumRedraw and PlanetHighlight return early.
    ''' </summary>
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' When True, each aspect cell also gets a label with its orb in degrees, and aspect symbols
    ''' are sized Width/20 instead of one cell.
    ''' </summary>
    Private _GradZahlen As Boolean
    ''' <summary>
    ''' Slot table indexed by grid position: slot x holds the object ID drawn in column x and row x,
    ''' or 0 for an empty slot. It has maxObjectExtended + 2 entries. Slot 0 is never written, so it
    ''' stays 0, and the drawing loops start at 1.
    ''' </summary>
    Private _ObjectUsed(mObjects.maxObjectExtended + 1) As Integer
    ''' <summary>
    ''' Number of non-zero slots. Each axis is divided into _numberObjects + 1 cells, the extra cell
    ''' holding the header symbols; for example, 16 objects on a Width of 340 give cells 340 / 17 =
    ''' 20 wide.
    ''' </summary>
    Private _numberObjects As Integer
#End Region

#Region "HighlightEvent"
    ''' <summary>
    ''' Raised on mouse enter and leave of header symbols with their SubInt1. In transit, direction,
    ''' progression and synastry charts, top-row symbols carry that ID plus 100.
    ''' </summary>
    Event HighlightPlanet(ByVal pPlanetID As Integer, ByVal pOn As Boolean)
    ''' <summary>
    ''' Raised on mouse enter and leave of an aspect symbol with the two planet IDs it was created
    ''' for.
    ''' </summary>
    Event HighlightAspekt(ByVal pPlanetID1 As Integer, ByVal pPlanetID2 As Integer, ByVal pOn As Boolean)

    ''' <summary>
    ''' Raised only for IDs below 100, so top-row symbols carrying the offset of 100 raise no click.
    ''' </summary>
    Event ClickPlanet(ByVal pPlanetID As Integer)
    Event ClickAspekt(ByVal pPlanetID1 As Integer, ByVal pPlanetID2 As Integer)
#End Region

#Region "Create"
    ''' <summary>
    ''' The order of steps matters: setOldDefault fills _ObjectUsed before the count, and the count
    ''' and the control size are set before DrawAspektarium, which divides Me.Width and Me.Height by
    ''' _numberObjects + 1.
    ''' </summary>
    Public Sub New(ByVal pHoroskop As clHoroskop, ByVal pWidth As Single, ByVal pHeight As Single, ByVal pGradZahlen As Boolean)
        Me.InitializeComponent()

        ' A Nothing chart leaves the control initialised but empty.
        If pHoroskop Is Nothing Then
            Exit Sub
        End If

        _Horoskop = pHoroskop
        _GradZahlen = pGradZahlen
        ' The orb lookups in DrawAspektarium that pass no chart type run after this call; the
        ' reference-chart lookups pass their type explicitly.
        mPlaneten.SetHoroskopTyp(_Horoskop.HoroskopType)

        Me.setOldDefault()

        ' Counts the non-zero slots. With setOldDefault's layout and N as Pluto's ID, this gives N
        ' + 6 when all six named IDs are non-zero.
        _numberObjects = 0
        For _z As Integer = 0 To _ObjectUsed.Length - 1
            If Not _ObjectUsed(_z) = 0 Then
                _numberObjects += 1
            End If
        Next

        Me.Width = pWidth
        Me.Height = pHeight
        ' The inner Canvas takes the same size, so margins computed from Me.Width and Me.Height
        ' line up with its grid.
        Canvas.Height = Me.Height
        Canvas.Width = Me.Width

        Me.DrawAspektarium()
    End Sub

    Private Sub DrawAspektarium()
        ' Only the single-chart types listed here may use the compact triangular raster. All other
        ' types always get the full square raster, whose row and column can show different charts.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Combin Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Then
            If mGrafikConf.AspektariumKompakt Then
                Me.DrawRasterKompakt()
            Else
                Me.DrawRasterNormal()
            End If
        Else
            Me.DrawRasterNormal()
        End If

        Dim _Sub As Integer
        Dim _AspektType As Integer
        ' The symbol size equals one cell. With degree labels it becomes Width/20 instead; for
        ' example, Width 340 gives 17 rather than a 20-wide cell for 16 objects.
        Dim _vSkalierungX As Single = Me.Width / (_numberObjects + 1)
        If _GradZahlen Then
            _vSkalierungX = Me.Width / 20
        End If
        Dim _Tooltip As String
        Dim _vSkalierungY As Single
        Dim _PlanetID1, _PlanetID2 As Integer
        Dim _RefHoroskopItem As clHoroskop.sRefHoroskopItem

        ' _Horoskop1 supplies the column (top-row) objects and _Horoskop2 the row (left-column)
        ' objects. For transit, direction and progression, the columns come from the first
        ' reference chart. For synastry, columns and rows come from the first and second reference
        ' charts. Otherwise both are the chart itself.
        Dim _Horoskop1 As clHoroskop = _Horoskop
        Dim _Horoskop2 As clHoroskop = _Horoskop
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            _Horoskop1 = _Horoskop.RefHoroskopList(0).RefHoroskop
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            _Horoskop1 = _Horoskop.RefHoroskopList(0).RefHoroskop
            _Horoskop2 = _Horoskop.RefHoroskopList(1).RefHoroskop
        End If

        ' Runs over slot positions, not planet IDs, and skips empty slots. Aspects are still read
        ' from _Horoskop.Aspects, indexed by the two planet IDs.
        For _x As Integer = 1 To mObjects.maxObjectExtended
            For _y As Integer = 1 To mObjects.maxObjectExtended
                '*** first get the Planet-IDs of the Horoskop in Aspektarium
                _PlanetID1 = _ObjectUsed(_x)
                _PlanetID2 = _ObjectUsed(_y)
                If _PlanetID1 <> 0 And _PlanetID2 <> 0 Then
                    ' Both objects must be active in mPlaneten and have a non-negative Length in
                    ' the chart they are taken from.
                    If mPlaneten.IsActive(_PlanetID1) And mPlaneten.IsActive(_PlanetID2) And _Horoskop1.Planets(_PlanetID1).Length >= 0 And _Horoskop2.Planets(_PlanetID2).Length >= 0 Then
                        ' There are two aspect entries per pair, read as index 1 first and then
                        ' index 0. Each entry that survives the filters gets its own symbol in the
                        ' same cell.
                        For _Loop As Integer = 1 To 0 Step -1
                            '*** Get the aspects from the HoroskopObject
                            _AspektType = _Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).AspectType

                            '*** If aspect should not be printed self as transit -> set _AspektType to 0
                            If Not (_AspektType = 0) AndAlso ((mPlaneten.GetPlanetOrbis(_PlanetID1) + mPlaneten.GetPlanetOrbis(_PlanetID2)) / 2) * _
                              (mAspekte.AspekteHoroskoptypOrbisPercent(_AspektType) / 100) < _Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).Orbis Then
                                ' The orb limit is the mean of the two planets' orbs, scaled by
                                ' the aspect type's percentage. For example, orbs 8 and 6 give 7,
                                ' and at 50 percent the limit is 3.5, so an aspect with orb 4 is
                                ' dropped.
                                _AspektType = 0
                            End If

                            '*** check if aspect is active at this Horoskoptyp
                            If Not (_AspektType = 0) AndAlso Not mAspekte.AspekteHoroskoptypActive(_AspektType) Then
                                _AspektType = 0
                            End If

                            '*** Get the aspects from the RefHoroskop if existing
                            '*** check if refer planet is allowed in possible reference
                            If Not (_AspektType = 0) AndAlso _Horoskop.RefHoroskopList.Count > 0 Then
                                ' This is a repetition check against the reference chart at
                                ' RefHoroskopIndexForAspektwiederholung. The reference aspect is
                                ' looked up for the same pair and layer; if its type is 0, the
                                ' reversed pair at layer 0 is used. It is then filtered by orb and
                                ' activity for the reference chart type, and passed to
                                ' CheckAspektWiederholung even when it has ended up 0. A False
                                ' result drops the current aspect.
                                _RefHoroskopItem = _Horoskop.RefHoroskopList(_Horoskop.RefHoroskopIndexForAspektwiederholung)
                                Dim _RefPlanetID1 As Integer = _PlanetID1
                                Dim _RefPlanetID2 As Integer = _PlanetID2
                                Dim _RefOrbis As Single = _RefHoroskopItem.RefHoroskop.Aspects(_PlanetID1, _PlanetID2, _Loop).Orbis
                                Dim _RefAspektType As Integer = _RefHoroskopItem.RefHoroskop.Aspects(_PlanetID1, _PlanetID2, _Loop).AspectType
                                If _RefAspektType = 0 Then
                                    _RefOrbis = _RefHoroskopItem.RefHoroskop.Aspects(_PlanetID2, _PlanetID1, 0).Orbis
                                    _RefAspektType = _RefHoroskopItem.RefHoroskop.Aspects(_PlanetID2, _PlanetID1, 0).AspectType
                                End If
                                ' Same orb formula as above, but the planet orbs and the
                                ' percentage are looked up for the reference chart type.
                                If ((mPlaneten.GetPlanetOrbis(_RefPlanetID1, _RefHoroskopItem.RefHoroskopType) + _
                                  mPlaneten.GetPlanetOrbis(_RefPlanetID2, _RefHoroskopItem.RefHoroskopType)) / 2) *
                                  (mAspekte.AspekteHoroskoptypOrbisPercent(_RefAspektType, _RefHoroskopItem.RefHoroskopType) / 100) < _RefOrbis Then
                                    _RefAspektType = 0
                                End If
                                '*** check if aspect is active at this Horoskoptyp
                                If Not mAspekte.AspekteHoroskoptypActive(_RefAspektType) Then
                                    _RefAspektType = 0
                                End If
                                If Not mAspekte.CheckAspektWiederholung(_AspektType, _RefAspektType, True) Then
                                    _AspektType = 0
                                End If
                            End If

                            '*** Get AspektSub
                            _Sub = _AspektType + 50

                            '*** No subsymbol for mirrorpoints
                            If Not mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDAspektariumMirrorpoints, True) Then
                                If mAspekte.AspekteHoroskoptypWinkel(_AspektType) = 400 Or mAspekte.AspekteHoroskoptypWinkel(_AspektType) = 445 Then
                                    _AspektType = 0
                                End If
                            End If
                            ' With the aspects parameter off, only angle codes 400 and 445 stay,
                            ' drawn with glyphs 103 and 104, and every other aspect is dropped.
                            ' With both parameters off, nothing is drawn.
                            If Not mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDAspektariumAspekte, True) Then
                                If mAspekte.AspekteHoroskoptypWinkel(_AspektType) = 400 Then
                                    _Sub = 103
                                ElseIf mAspekte.AspekteHoroskoptypWinkel(_AspektType) = 445 Then
                                    _Sub = 104
                                Else
                                    _AspektType = 0
                                End If
                            End If

                            '*** if an aspect is to be displayed, store the aspect (object) in the horoskopobject
                            If Not (_AspektType = 0) Then
                                ' The column is the x slot and the row the y slot. When both
                                ' charts share a PersonID, which holds whenever they are the same
                                ' object, and x > y, the two are swapped. For a single chart every
                                ' aspect therefore lands below the diagonal, where the compact
                                ' raster rules its cells; for example, slots 7 and 3 go to column
                                ' 3, row 7.
                                Dim _LowPlanetID As Single = _x
                                Dim _HighPlanetID As Single = _y
                                If _Horoskop1.PersonID = _Horoskop2.PersonID And _x > _y Then
                                    _HighPlanetID = _x
                                    _LowPlanetID = _y
                                End If

                                '*** The Aspects-Symbol
                                Dim _vSym As New UCSymbol(_Sub, _vSkalierungX, _vSkalierungX, mGrafikConf.AspektariumStrokeThickness,
                                                          "", "", 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.ColorAspekt(_AspektType)))
                                ' The cell origin is the slot index times the cell size: column 3,
                                ' row 7 with 20-pixel cells puts the symbol at left 60, top 140.
                                _vSym.Margin = New Thickness(Me.Width / (_numberObjects + 1) * _LowPlanetID, Me.Height / (_numberObjects + 1) * _HighPlanetID, 0, 0)
                                _vSym.VerticalAlignment = VerticalAlignment.Top
                                _vSym.HorizontalAlignment = HorizontalAlignment.Left
                                ' SubInt1 and SubInt2 carry the planet IDs to the aspect mouse
                                ' handlers.
                                _vSym.SubInt1 = _PlanetID1
                                _vSym.SubInt2 = _PlanetID2
                                ' The tooltip holds the aspect name, both object names and the orb
                                ' text, plus an applicative note when the aspect is applying.
                                _Tooltip = mAspekte.AspektName(_Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).AspectType) & " " &
                                   mObjects.getName(_PlanetID1) & " " & mObjects.getName(_PlanetID2) &
                                   " (" & mAspekte.OrbisGrad2String(_Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).Orbis, False) & ")"
                                If _Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).Applikativ Then
                                    _Tooltip &= "; " & mTexts.Txt(mTexts.eTxt.Applicative)
                                End If
                                _vSym.ToolTip = _Tooltip
                                Canvas.Children.Add(_vSym)
                                ' Stored on the chart's aspect entry so AspektHighlight and
                                ' PlanetHighlight can reach the symbol; those two only look at
                                ' layer 0.
                                _Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).AspektariumObject = _vSym
                                AddHandler _vSym.MouseEnter, AddressOf _AspektHighlightOn
                                AddHandler _vSym.MouseLeave, AddressOf _AspektHighlightOff
                                AddHandler _vSym.MouseDown, AddressOf _AspektClick

                                '*** The Gradangabe
                                If _GradZahlen Then
                                    Dim _Label As New System.Windows.Controls.Label
                                    ' The label sits half a symbol right of and 0.7 of a symbol
                                    ' below the cell origin, and its font scales as Width/50.
                                    _Label.Margin = New Thickness(Me.Width / (_numberObjects + 1) * _LowPlanetID + _vSkalierungX / 2, Me.Height / (_numberObjects + 1) * _HighPlanetID + _vSkalierungX * 0.7, 0, 0)
                                    _Label.Padding = New Thickness(0)
                                    _Label.VerticalAlignment = VerticalAlignment.Top
                                    _Label.HorizontalAlignment = HorizontalAlignment.Left
                                    _Label.FontSize = Me.Width / 50
                                    _Label.Content = mAspekte.OrbisGrad2String(_Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).Orbis, True)
                                    _Label.Foreground = Brushes.Black
                                    Canvas.Children.Add(_Label)
                                    ' _vSkalierungY is the horizontal offset of the applicative
                                    ' marker, in symbol widths: 0.9 with a degree label and 0.8
                                    ' without.
                                    _vSkalierungY = 0.9
                                Else
                                    _vSkalierungY = 0.8
                                End If

                                '*** The Applikativ-Zeichen
                                If _Horoskop.Aspects(_PlanetID1, _PlanetID2, _Loop).Applikativ Then
                                    Dim _Label As New System.Windows.Controls.Label
                                    _Label.Margin = New Thickness(Me.Width / (_numberObjects + 1) * _LowPlanetID + _vSkalierungX * _vSkalierungY,
                                                                  Me.Height / (_numberObjects + 1) * _HighPlanetID - _vSkalierungX * 0.1, 0, 0)
                                    _Label.Padding = New Thickness(0)
                                    _Label.VerticalAlignment = VerticalAlignment.Top
                                    _Label.HorizontalAlignment = HorizontalAlignment.Left
                                    _Label.FontSize = Me.Width / 50
                                    _Label.Content = "a"
                                    _Label.Foreground = Brushes.Black
                                    Canvas.Children.Add(_Label)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Removes canvas children from the front until none are left, including grid lines and header
    ''' symbols. It then redraws from the same slot table and count, which stores new symbols on the
    ''' chart's planet and aspect entries.
    ''' </summary>
    Public Sub AspektariumRedraw()
        While Canvas.Children.Count > 0
            Canvas.Children.Remove(Canvas.Children(0))
        End While
        If _Horoskop Is Nothing Then
            Exit Sub
        End If
        Me.DrawAspektarium()
    End Sub
#End Region

#Region "Planeten"
    ''' <summary>
    ''' Header symbols keep their planet ID in SubInt1. A value of 0 or less is reported in a
    ''' message box instead of raising the event.
    ''' </summary>
    Private Sub _PlanetHighlightOn(sender As Object, e As RoutedEventArgs)
        Dim _S As UCSymbol = DirectCast(sender, UCSymbol)
        If _S.SubInt1 <= 0 Then
            MessageBox.Show("Error; planetID in SubInt1 not found", "UCHoroskopGrafik._PlanetHighlightOff")
            Exit Sub
        End If
        RaiseEvent HighlightPlanet(_S.SubInt1, True)
    End Sub

    Private Sub _PlanetHighlightOff(sender As Object, e As RoutedEventArgs)
        Dim _S As UCSymbol = DirectCast(sender, UCSymbol)
        If _S.SubInt1 <= 0 Then
            MessageBox.Show("Error; planetID in SubInt1 not found", "UCHoroskopGrafik._PlanetHighlightOff")
            Exit Sub
        End If
        RaiseEvent HighlightPlanet(_S.SubInt1, False)
    End Sub

    ''' <summary>
    ''' Highlights a planet's header symbols and every stored aspect symbol in its column or row.
    ''' IDs above 100 come from top-row symbols of transit, direction, progression and synastry
    ''' charts, as set in DrawRasterNormal.
    ''' </summary>
    Public Sub PlanetHighlight(pPlanetId As Integer, pHighlightOn As Boolean)
        If _Horoskop Is Nothing OrElse pPlanetId <= 0 Then
            Exit Sub
        End If

        Dim refPlanetID1 As Integer = pPlanetId
        Dim refPlanetID2 As Integer = pPlanetId
        ' For these types refPlanetID1 is 0, which never matches a column since _x starts at 1, so only
        ' the left-column symbol and its row are highlighted.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            refPlanetID1 = 0
        End If
        ' For solar, lunar, synastry and transit charts, an ID above 100 does nothing. For other
        ' types the offset is removed and only the row match and the left-column symbol are used;
        ' for example, 103 in a direction chart highlights the left-column symbol of 3 and aspects
        ' whose second ID is 3.
        If pPlanetId > 100 Then
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
                Exit Sub
            Else
                refPlanetID1 = 0
                refPlanetID2 = pPlanetId - 100
                pPlanetId = pPlanetId - 100
            End If
        End If
        Dim _SymObject1, _SymObject2 As UCSymbol
        If refPlanetID1 > 0 Then
            _SymObject1 = _Horoskop.Planets(refPlanetID1).SymbObjectAspektarium1
            If _SymObject1 IsNot Nothing Then
                _SymObject1.Highlight(pHighlightOn)
            End If
        Else
            _SymObject1 = Nothing
        End If
        _SymObject2 = _Horoskop.Planets(pPlanetId).SymbObjectAspektarium2
        If _SymObject2 IsNot Nothing Then
            _SymObject2.Highlight(pHighlightOn)
        End If

        ' Matches aspect entries by planet ID, comparing the first index against refPlanetID1 and
        ' the second against refPlanetID2, and reads only layer 0. Entries without a stored symbol
        ' are skipped.
        For _x As Integer = 1 To mObjects.maxObjectExtended
            For _y As Integer = 1 To mObjects.maxObjectExtended
                If _Horoskop.Aspects(_x, _y, 0).AspektariumObject IsNot Nothing Then
                    If (refPlanetID1 = _x) Or (refPlanetID2 = _y) Then
                        _Horoskop.Aspects(_x, _y, 0).AspektariumObject.Highlight(pHighlightOn)
                    End If
                End If
            Next
        Next
    End Sub
#End Region

#Region "Aspekt"
    ''' <summary>
    ''' Aspect symbols forward their two IDs unchanged, without the SubInt1 check used for header
    ''' symbols.
    ''' </summary>
    Private Sub _AspektHighlightOn(sender As Object, e As RoutedEventArgs)
        Dim _S As UCSymbol = DirectCast(sender, UCSymbol)
        RaiseEvent HighlightAspekt(_S.SubInt1, _S.SubInt2, True)
    End Sub

    Private Sub _AspektHighlightOff(sender As Object, e As RoutedEventArgs)
        Dim _S As UCSymbol = DirectCast(sender, UCSymbol)
        RaiseEvent HighlightAspekt(_S.SubInt1, _S.SubInt2, False)
    End Sub


    ''' <summary>
    ''' Highlights the stored layer-0 symbol of the pair. Any exception, for example from a pair
    ''' without a stored symbol or a Nothing chart, is swallowed. Only in development builds does a
    ''' message box report the two IDs.
    ''' </summary>
    Public Sub AspektHighlight(pPlanet1 As Integer, pPlanet2 As Integer, pHighlightOn As Boolean)
        Try
            _Horoskop.Aspects(pPlanet1, pPlanet2, 0).AspektariumObject.Highlight(pHighlightOn)
        Catch ex As Exception
            If mLicense.isDevelopmentVersion Then
                MessageBox.Show("AspektHighlight with exception" & Chr(13) & Chr(10) &
                    "This is OK if a object outside the aspectarium is called" & Chr(13) & Chr(10) &
                    "Planet1: " & pPlanet1 & "; Planet2: " & pPlanet2, "UCAspektarium")
            End If
        End Try

    End Sub
#End Region

#Region "Click"
    ''' <summary>
    ''' Raised with the same two IDs the highlight events use.
    ''' </summary>
    Private Sub _AspektClick(sender As Object, e As RoutedEventArgs)
        Dim _S As UCSymbol = DirectCast(sender, UCSymbol)
        RaiseEvent ClickAspekt(_S.SubInt1, _S.SubInt2)
    End Sub

    Private Sub _PlanetClick(sender As Object, e As RoutedEventArgs)
        Dim _S As UCSymbol = DirectCast(sender, UCSymbol)
        If _S.SubInt1 <= 0 Then
            MessageBox.Show("Error; planetID in SubInt1 not found", "UCHoroskopGrafik._PlanetClick")
            Exit Sub
        End If
        ' Top-row symbols that carry the offset of 100 are ignored for clicks.
        If _S.SubInt1 < 100 Then
            RaiseEvent ClickPlanet(_S.SubInt1)
        End If
    End Sub

#End Region

#Region "Grafic-Paramteters"
    ''' <summary>
    ''' Draws the full square raster: _numberObjects + 2 vertical and horizontal lines at multiples
    ''' of the cell size, then the header symbols. The top row shows _Horoskop1's objects and the
    ''' left column _Horoskop2's; for example, 16 objects on 340 x 340 give lines at 0, 20, up to
    ''' 340.
    ''' </summary>
    Private Sub DrawRasterNormal()
        Dim _PlanetID As Integer
        Dim _Brush As Brush
        Dim _Horoskop1 As clHoroskop
        Dim _Horoskop2 As clHoroskop

        For _x = 0 To _numberObjects + 1
            Dim _L As New Line
            _L.X1 = Me.Width / (_numberObjects + 1) * _x
            _L.Y1 = 0
            _L.X2 = Me.Width / (_numberObjects + 1) * _x
            _L.Y2 = Me.Height
            _L.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            _L.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Canvas.Children.Add(_L)

            _L = New Line
            _L.X1 = 0
            _L.Y1 = Me.Height / (_numberObjects + 1) * _x
            _L.X2 = Me.Width
            _L.Y2 = Me.Height / (_numberObjects + 1) * _x
            _L.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            _L.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Canvas.Children.Add(_L)
        Next

        _Horoskop1 = _Horoskop
        _Horoskop2 = _Horoskop
        _Brush = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        ' For transit, direction, progression and synastry charts, the left column is drawn in the
        ' transit planet colour. The top row always uses the stroke colour.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            _Brush = New SolidColorBrush(mGrafikConf.ColorPlanetsTransit)
            _Horoskop1 = _Horoskop.RefHoroskopList(0).RefHoroskop
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            _Horoskop1 = _Horoskop.RefHoroskopList(0).RefHoroskop
            _Horoskop2 = _Horoskop.RefHoroskopList(1).RefHoroskop
            _Brush = New SolidColorBrush(mGrafikConf.ColorPlanetsTransit)
        End If

        For _x As Integer = 1 To mObjects.maxObjectExtended
            _PlanetID = _ObjectUsed(_x)
            ' Not binds more loosely than = here, so this reads (_PlanetID <> 0) And active, and
            ' And evaluates both sides.
            If Not _PlanetID = 0 And _Horoskop1.HoroskopPlanetActive(_PlanetID, _Horoskop.HoroskopType) Then
                Dim _S As UCSymbol
                Dim _Tooltip As String = mObjects.getName(_PlanetID)
                ' Synastry tooltips add the chart type and person name above the object name.
                ' Types other than radix, solar and lunar add only the chart type.
                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                    _Tooltip = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop1.HoroskopType) & " " & _Horoskop1.FirstName & " " & _Horoskop1.LastName & Chr(13) & Chr(10) & _Tooltip
                ElseIf Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix And Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar And Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
                    _Tooltip = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop1.HoroskopType) & Chr(13) & Chr(10) & _Tooltip
                End If
                _S = New UCSymbol(mObjects.Ext2GraphicID(_PlanetID), Me.Width / (_numberObjects + 1), Me.Height / (_numberObjects + 1), mGrafikConf.AspektariumStrokeThickness,
                  "", _Tooltip, 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))
                _S.Margin = New Thickness(Me.Width / (_numberObjects + 1) * _x, 0, 0, 0)
                _S.VerticalAlignment = VerticalAlignment.Top
                _S.HorizontalAlignment = HorizontalAlignment.Left
                Canvas.Children.Add(_S)
                ' The top-row symbol is stored as SymbObjectAspektarium1 on the displayed chart's
                ' planet entry, even when the object was taken from a reference chart.
                _Horoskop.Planets(_PlanetID).SymbObjectAspektarium1 = _S
                ' In charts with a second chart, the top-row ID is offset by 100, so
                ' PlanetHighlight and _PlanetClick can tell it apart from the same planet in the
                ' left column.
                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                    _S.SubInt1 = _PlanetID + 100
                Else
                    _S.SubInt1 = _PlanetID
                End If
                AddHandler _S.MouseEnter, AddressOf _PlanetHighlightOn
                AddHandler _S.MouseLeave, AddressOf _PlanetHighlightOff
                AddHandler _S.MouseDown, AddressOf _PlanetClick
            End If
        Next
        For _x = 1 To mObjects.maxObjectExtended
            _PlanetID = _ObjectUsed(_x)
            ' The left column uses _Horoskop2 and the chosen brush. Its symbols always carry the
            ' plain ID and are stored as SymbObjectAspektarium2.
            If _Horoskop2.HoroskopPlanetActive(_PlanetID, _Horoskop.HoroskopType) Then
                Dim _S As UCSymbol
                Dim _Tooltip As String = mObjects.getName(_PlanetID)
                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                    _Tooltip = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop2.HoroskopType) & " " & _Horoskop2.FirstName & " " & _Horoskop2.LastName & Chr(13) & Chr(10) & _Tooltip
                ElseIf Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix And Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar And Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
                    _Tooltip = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop2.HoroskopType) & Chr(13) & Chr(10) & _Tooltip
                End If
                _S = New UCSymbol(mObjects.Ext2GraphicID(_PlanetID), Me.Width / (_numberObjects + 1), Me.Height / (_numberObjects + 1), mGrafikConf.AspektariumStrokeThickness, "", _Tooltip, 1, Brushes.Transparent, _Brush)
                _S.Margin = New Thickness(0, Me.Height / (_numberObjects + 1) * _x, 0, 0)
                _S.VerticalAlignment = VerticalAlignment.Top
                _S.HorizontalAlignment = HorizontalAlignment.Left
                Canvas.Children.Add(_S)
                _Horoskop.Planets(_PlanetID).SymbObjectAspektarium2 = _S
                _S.SubInt1 = _PlanetID
                AddHandler _S.MouseEnter, AddressOf _PlanetHighlightOn
                AddHandler _S.MouseLeave, AddressOf _PlanetHighlightOff
                AddHandler _S.MouseDown, AddressOf _PlanetClick
            End If
        Next
    End Sub


    ''' <summary>
    ''' Draws the triangular raster for single-chart types: header symbols sit on the diagonal and
    ''' in the left column, and only the cells below the diagonal are ruled.
    ''' </summary>
    Private Sub DrawRasterKompakt()
        Dim _PlanetID As Integer

        Dim _L As New Line
        _L.X1 = 0
        _L.Y1 = Me.Width / (_numberObjects + 2)
        _L.X2 = 0
        _L.Y2 = Me.Height
        _L.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
        _L.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        Canvas.Children.Add(_L)

        ' Vertical line x starts at row x, on the diagonal, and runs down to the bottom edge.
        For _x As Integer = 1 To _numberObjects + 1
            _L = New Line
            _L.X1 = Me.Width / (_numberObjects + 1) * _x
            _L.Y1 = Me.Height / (_numberObjects + 1) * _x
            _L.X2 = Me.Width / (_numberObjects + 1) * _x
            _L.Y2 = Me.Height
            _L.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            _L.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Canvas.Children.Add(_L)
        Next

        ' Horizontal line x runs from the left edge to column x, so together with the vertical
        ' lines the grid forms a staircase below the diagonal.
        For _x As Integer = 0 To _numberObjects + 1
            _L = New Line
            _L.X1 = 0
            _L.Y1 = Me.Height / (_numberObjects + 1) * _x
            _L.X2 = Me.Width / (_numberObjects + 1) * _x
            _L.Y2 = Me.Height / (_numberObjects + 1) * _x
            _L.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            _L.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Canvas.Children.Add(_L)
        Next

        ' Each active object gets two symbols: one in diagonal cell (x, x), stored as
        ' SymbObjectAspektarium1, and one in the left column, stored as SymbObjectAspektarium2.
        ' Both carry the plain ID, which is what PlanetHighlight expects for these chart types.
        For _x As Integer = 1 To mObjects.maxObjectExtended
            _PlanetID = _ObjectUsed(_x)
            If _Horoskop.HoroskopPlanetActive(_PlanetID, _Horoskop.HoroskopType) Then
                Dim _S1, _S2 As UCSymbol
                Dim _Tooltip As String = mObjects.getName(_PlanetID)
                Dim _HoverText = _Tooltip
                _S1 = New UCSymbol(mObjects.Ext2GraphicID(_PlanetID), Me.Width / (_numberObjects + 1), Me.Height / (_numberObjects + 1), mGrafikConf.AspektariumStrokeThickness, "", _HoverText, 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))
                _S1.Margin = New Thickness(Me.Width / (_numberObjects + 1) * _x, Me.Height / (_numberObjects + 1) * _x, 0, 0)
                _S1.VerticalAlignment = VerticalAlignment.Top
                _S1.HorizontalAlignment = HorizontalAlignment.Left
                Canvas.Children.Add(_S1)

                _S2 = New UCSymbol(mObjects.Ext2GraphicID(_PlanetID), Me.Width / (_numberObjects + 1), Me.Height / (_numberObjects + 1), mGrafikConf.AspektariumStrokeThickness, "", _Tooltip, 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))
                _S2.Margin = New Thickness(0, Me.Height / (_numberObjects + 1) * _x, 0, 0)
                _S2.VerticalAlignment = VerticalAlignment.Top
                _S2.HorizontalAlignment = HorizontalAlignment.Left
                Canvas.Children.Add(_S2)
                _Horoskop.Planets(_PlanetID).SymbObjectAspektarium1 = _S1
                _Horoskop.Planets(_PlanetID).SymbObjectAspektarium2 = _S2
                _S1.SubInt1 = _PlanetID
                _S2.SubInt1 = _PlanetID
                AddHandler _S1.MouseEnter, AddressOf _PlanetHighlightOn
                AddHandler _S1.MouseLeave, AddressOf _PlanetHighlightOff
                AddHandler _S2.MouseEnter, AddressOf _PlanetHighlightOn
                AddHandler _S2.MouseLeave, AddressOf _PlanetHighlightOff
                AddHandler _S1.MouseDown, AddressOf _PlanetClick
                AddHandler _S2.MouseDown, AddressOf _PlanetClick
            End If
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Sets the fixed slot layout. With N as the ID returned for "P_PLUTO", slots 1 to N hold IDs 1
    ''' to N, and slots N + 1 to N + 6 hold the IDs for "M_MOONNODEASC", "S_CHIRON", "M_LILITH",
    ''' "M_MOONNODEDES", "H_AC" and "H_MC" in that order. The remaining slots are cleared.
    ''' </summary>
    Private Sub setOldDefault()
        Dim _x As Integer

        For _x = 1 To mObjects.getObjectID("P_PLUTO")
            _ObjectUsed(_x) = _x
        Next
        ' After the For loop, _x is Pluto's ID plus one, so the named objects follow directly
        ' after it.
        _ObjectUsed(_x) = mObjects.getObjectID("M_MOONNODEASC")
        _x += 1
        _ObjectUsed(_x) = mObjects.getObjectID("S_CHIRON")
        _x += 1
        _ObjectUsed(_x) = mObjects.getObjectID("M_LILITH")
        _x += 1
        _ObjectUsed(_x) = mObjects.getObjectID("M_MOONNODEDES")
        _x += 1
        _ObjectUsed(_x) = mObjects.getObjectID("H_AC")
        _x += 1
        _ObjectUsed(_x) = mObjects.getObjectID("H_MC")
        _x += 1

        ' Clears slots up to, but not including, the last one, which keeps its initial 0.
        While _x < _ObjectUsed.Length - 1
            _ObjectUsed(_x) = 0
            _x += 1
        End While

    End Sub

End Class
