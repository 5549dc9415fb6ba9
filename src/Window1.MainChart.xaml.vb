' Shows the current horoscope in MiddleGrid, either as one large chart or as a main chart beside
' up to three small charts (multiview). It also builds the aspectarium in the right-hand tab and
' wires user events between these views. Loading starts in EventLoadNewHoroskop: it fills
' myHoroskop from the database and then calls DrawMainGrafik, DrawMainAspektarium and
' UpdateToolbox in that order. A resize of MiddleGrid empties the grid and re-adds every panel
' that currently exists. Highlight events from either view are sent on to both views. The period
' buttons wrap the current chart in a period-type horoscope and show it in a UCTimePeriod.
Option Strict Off
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class Window1
    Inherits System.Windows.Window

#Region "Events/Sub/Function: Hauptgrafik, Hauptdaten,... zeichnen/anzeigen"


    ''' <summary>
    ''' Zeichnet die Horoskop Grafik
    ''' </summary>
    ''' <param name="pMode">optional: Modus für Böote Hälfte bis zu Gesundheitsmodus</param>
    ''' <remarks></remarks>
    Private Sub DrawMainGrafik(Optional ByVal pMode As UCHoroskopGrafik.eHorMode = UCHoroskopGrafik.eHorMode.Full)
        ' Without a loaded horoscope nothing is drawn, and whatever MiddleGrid currently shows
        ' stays in place.
        If myHoroskop Is Nothing Then Exit Sub

        ' The main chart is always rebuilt as a new instance. Because of this, the AddHandler
        ' calls at the end attach to a fresh object each time and are not stacked on an old one.
        If _MainTKGrafik IsNot Nothing Then MiddleGrid.Children.Remove(_MainTKGrafik)
        _MainTKGrafik = Nothing
        ' The small charts too: MiddleGrid is cleared only when UnhideRightArea below runs.
        For Each g As UCHoroskopGrafik In _TKGrafik
            If g IsNot Nothing Then MiddleGrid.Children.Remove(g)
        Next

        ' Sets the screen/standard/radix configuration before any chart is built. The chart
        ' constructors below receive the same device and presentation values.
        mGrafikConf.SetDevicePresentationConfig(mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Standard, clHoroskop.eHoroskopType.Radix)

        ' Only in windowed mode, and only when the right area is set to show automatically. It
        ' runs before MiddleGrid's size is read below.
        If Not _FullScreen And _RightWindowAuto Then UnhideRightArea()

        ' sw and sh become the main chart's width and height. sleft and stop become its left and
        ' top margin, which only the multiview branch uses.
        Dim sw As Single = MiddleGrid.ActualWidth
        Dim sh As Single = MiddleGrid.ActualHeight
        Dim sleft As Single = 5
        Dim [stop] As Single = 0


        ' Three views: the main chart takes the right two thirds and two small charts stack in the
        ' left third. Example: width 900 gives sw = 900*0.66-10 = 584 and sleft = 297+10 = 307.
        If _Multiview = 3 Then
            sw = MiddleGrid.ActualWidth * 0.66 - 10
            sh = sh - 5
            sleft = MiddleGrid.ActualWidth * 0.33 + 10
            [stop] = 0
            ' An open text window sits under the charts, so its full height is taken from the main
            ' chart.
            If _MainTexte IsNot Nothing Then sh -= _textWindowHeight
        ElseIf _Multiview = 4 Then
            ' Four views: a 2x2 grid with the main chart in the top-right quarter. Example: 900 x
            ' 700 gives sw = 440, sh = 345 and sleft = 450.
            sw = MiddleGrid.ActualWidth * 0.5 - 10
            sh = MiddleGrid.ActualHeight * 0.5 - 5
            sleft = sw + 10
            [stop] = 0
            ' With two chart rows, each row gives up only half of the text window height.
            If _MainTexte IsNot Nothing Then sh -= _textWindowHeight / 2
        Else
            ' Single view: the chart fills the grid less 20 px of width and 10 px of height.
            sw = sw - 20
            sh = sh - 10
            If _MainTexte IsNot Nothing Then sh = sh - _textWindowHeight
        End If

        _MainTKGrafik = New UCHoroskopGrafik(myHoroskop, pMode, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Standard, sw, sh, mGrafikConf.ColorMainBackground, True)

        ' In multiview the main chart is placed by an absolute top-left margin and does not
        ' highlight.
        If _Multiview > 1 Then
            _MainTKGrafik.doHighlight = False
            _MainTKGrafik.Margin = New Thickness(sleft, [stop], 0, 0)
            _MainTKGrafik.VerticalAlignment = VerticalAlignment.Top
            _MainTKGrafik.HorizontalAlignment = HorizontalAlignment.Left
            ' Position arrays are used from index 1 to _Multiview-1, so index 0 stays unused.
            ' maxTKGrafik must be at least _Multiview-1.
            Dim _l(maxTKGrafik) As Single
            Dim _t(maxTKGrafik) As Single
            Dim _Width As Single
            Dim _Height As Single
            If _Multiview = 3 Then
                ' The small-chart height comes from half the grid height, not from sh. Chart 2
                ' starts just below the middle of the main chart's height: with sh = 695, _t(2) =
                ' 352.5.
                _Width = MiddleGrid.ActualWidth * 0.33
                _Height = MiddleGrid.ActualHeight * 0.5

                _l(1) = 5
                _t(1) = 0
                _l(2) = 5
                _t(2) = sh / 2 + 5
                If _MainTexte IsNot Nothing Then _Height -= _textWindowHeight / 2
            ElseIf _Multiview = 4 Then
                ' The small charts match the main chart's quarter size. Chart 1 goes top-left,
                ' chart 2 bottom-left (top = sh) and chart 3 bottom-right (left = sw+10).
                _Width = MiddleGrid.ActualWidth * 0.5 - 10
                _Height = MiddleGrid.ActualHeight * 0.5 - 5

                _l(1) = 5
                _t(1) = 0
                _l(2) = 5
                _t(2) = sh
                _l(3) = sw + 10
                _t(3) = sh
                If _MainTexte IsNot Nothing Then _Height -= _textWindowHeight / 2
            Else
                'Multi view 2
            End If
            'Add new Multi view graphic
            Dim i As Integer
            ' Each _TKGrafik(i) is added to MiddleGrid again below. It must not still be a child
            ' there, or WPF throws, so all small charts were taken out at the top.
            For i = 1 To _Multiview - 1
                ' A newly created small chart holds no horoscope. Its close and canvas-click
                ' handlers are attached only at creation, so a reused chart keeps a single
                ' subscription.
                If _TKGrafik(i) Is Nothing Then
                    _TKGrafik(i) = New UCHoroskopGrafik(Nothing, pMode, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Standard, _Width, _Height, mGrafikConf.ColorMainBackground, True)
                    AddHandler _TKGrafik(i).comClose.Click, AddressOf RemoveMultiviewGraphic
                    AddHandler _TKGrafik(i).ClickOnCanvas, AddressOf ExchangeMultiviewGraphic
                ElseIf _TKGrafik(i).Width <> _Width Or _TKGrafik(i).Height <> _Height Then
                    'Change height and / or with of graphic
                    Dim iHoroskop = _TKGrafik(i)._Horoskop
                    _TKGrafik(i) = Nothing
                    _TKGrafik(i) = New UCHoroskopGrafik(iHoroskop, pMode, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Standard, _Width, _Height, mGrafikConf.ColorMainBackground, True)
                    _TKGrafik(i).comEigenschaften.Visibility = Visibility.Hidden
                    _TKGrafik(i).comDelete.Visibility = Visibility.Hidden
                    _TKGrafik(i).comSave.Visibility = Visibility.Hidden

                    AddHandler _TKGrafik(i).comClose.Click, AddressOf RemoveMultiviewGraphic
                    AddHandler _TKGrafik(i).ClickOnCanvas, AddressOf ExchangeMultiviewGraphic
                Else
                    'same size: only update graphic. For e.g. mulitview change
                    _TKGrafik(i).TKGrafikRedraw()
                End If

                ' Every small chart is repositioned on each pass, since slot positions differ
                ' between three and four views.
                _TKGrafik(i).Margin = New Thickness(_l(i), _t(i), 0, 0)
                _TKGrafik(i).HorizontalAlignment = HorizontalAlignment.Left
                _TKGrafik(i).VerticalAlignment = VerticalAlignment.Top
                _TKGrafik(i).BorderThickness = New Thickness(0, 1, 1, 0)
                _TKGrafik(i).BorderBrush = Windows.Media.Brushes.Blue
                _TKGrafik(i).doHighlight = False
                _TKGrafik(i).isMainGraphic = False

                ' The slot index goes into Tag on both the close button and the canvas. These are
                ' the sources of the two handlers that all slots share.
                _TKGrafik(i).comClose.Tag = i
                _TKGrafik(i).Canvas.Tag = i
                _TKGrafik(i).Canvas.ToolTip = mTexts.Txt(mTexts.eTxt.DiaClickForMain)
                _TKGrafik(i).TextBlockHeader.ToolTip = ""
                _TKGrafik(i).Canvas.Background = New SolidColorBrush(mGrafikConf.ColorMainBackground)
                ' The header leaves room for twice the close button's width.
                _TKGrafik(i).TextBlockHeader.Width = _Width - _TKGrafik(i).comClose.Width * 2
                MiddleGrid.Children.Add(_TKGrafik(i))
            Next

        Else
            ' Single view: the chart gets a 5 px left margin, and its canvas tooltip names it as
            ' the main chart.
            _MainTKGrafik.Margin = New Thickness(5, 0, 0, 0)
            _MainTKGrafik.VerticalAlignment = VerticalAlignment.Top
            _MainTKGrafik.Canvas.ToolTip = mTexts.Txt(mTexts.eTxt.DiaMainChart)
        End If

        ' The main chart is added after the small charts.
        MiddleGrid.Children.Add(_MainTKGrafik)

        ' The text window is removed and re-added so it comes after the charts in the child list.
        ' In a WPF Grid with equal ZIndex, later children are drawn on top. It is then given the
        ' current horoscope.
        If _MainTexte IsNot Nothing Then
            MiddleGrid.Children.Remove(_MainTexte)
            MiddleGrid.Children.Add(_MainTexte)
            _MainTexte.updateHoroskop(myHoroskop)
        End If

        ' These handlers attach to the instance created above. The old chart was dropped at the
        ' top, so each event reaches its handler once.
        AddHandler _MainTKGrafik.comClose.Click, AddressOf CloseHoroscopeMain
        AddHandler _MainTKGrafik.HighlightPlanet, AddressOf EventHighlightPlanet
        AddHandler _MainTKGrafik.HighlightAspekt, AddressOf EventHighlightAspekt
        AddHandler _MainTKGrafik.ModifyData, AddressOf EventModifyData
        AddHandler _MainTKGrafik.ReloadHoroskop, AddressOf EventLoadNewHoroskop
        AddHandler _MainTKGrafik.ClickPlanet, AddressOf PlanetClick
        AddHandler _MainTKGrafik.ClickAspekt, AddressOf AspektClick
        AddHandler _MainTKGrafik.DeleteHoroskop, AddressOf HoroskopLoeschenClick

        ' The left database panel expands its tree to the current person.
        If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.AutoExpandTree(myHoroskop.PersonID)


        'Disable TabControl if combined chart is shown
        If myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            TabCtrlRight7Rhythm.IsEnabled = False
            TabCtrlRightElemente.IsEnabled = False
            TabCtrlRightEngergieBez.IsEnabled = False
            TabCtrlRightHalbsummen.IsEnabled = False
        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then
            TabCtrlRight7Rhythm.IsEnabled = False
            TabCtrlRightElemente.IsEnabled = True
            TabCtrlRightEngergieBez.IsEnabled = True
            TabCtrlRightHalbsummen.IsEnabled = True
        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            TabCtrlRight7Rhythm.IsEnabled = False
            TabCtrlRightElemente.IsEnabled = True
            TabCtrlRightEngergieBez.IsEnabled = True
            TabCtrlRightHalbsummen.IsEnabled = True
        Else
            TabCtrlRight7Rhythm.IsEnabled = True
            TabCtrlRightElemente.IsEnabled = True
            TabCtrlRightEngergieBez.IsEnabled = True
            TabCtrlRightHalbsummen.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Stores the given chart as the window's current horoscope before drawing, so later redraws
    ''' and handlers work on it.
    ''' </summary>
    Private Sub DrawMainGrafik(ByVal pHoroskop As clHoroskop, Optional ByVal pMode As UCHoroskopGrafik.eHorMode = UCHoroskopGrafik.eHorMode.Full)
        myHoroskop = pHoroskop
        DrawMainGrafik(pMode)
    End Sub


    ''' <summary>
    ''' Replaces the aspectarium for myHoroskop with a new instance, then refreshes the element,
    ''' relation system, half-sum, data and seven-year rhythm panels from the same chart.
    ''' </summary>
    Private Sub DrawMainAspektarium()

        If _MainAspektarium IsNot Nothing Then
            TabCtrlAspektarium.Children.Remove(_MainAspektarium)
            _MainAspektarium = Nothing
        End If


        ' Both checkboxes are restored from the stored parameters, defaulting to True, before the
        ' new aspectarium is built.
        ChkAspAspekte.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDAspektariumAspekte, True)
        ChkAspMirrorpoints.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDAspektariumMirrorpoints, True)

        ' The height is fixed at 313 and the width follows the tab's current width.
        _MainAspektarium = New UCAspektarium(myHoroskop, TabCtrlAspektarium.ActualWidth, 313, False)
        _MainAspektarium.HorizontalAlignment = HorizontalAlignment.Left
        _MainAspektarium.VerticalAlignment = VerticalAlignment.Top
        TabCtrlAspektarium.Children.Add(_MainAspektarium)

        AddHandler _MainAspektarium.HighlightPlanet, AddressOf EventHighlightPlanet
        AddHandler _MainAspektarium.HighlightAspekt, AddressOf EventHighlightAspekt
        AddHandler _MainAspektarium.ClickPlanet, AddressOf PlanetClick
        AddHandler _MainAspektarium.ClickAspekt, AddressOf AspektClick

        Me.UpdateElemente()
        ' The selection handler is called directly with no event args, so the relation panel is
        ' recomputed for the new chart.
        Me.ComboBoxBeziehungSystem_SelectionChanged(ComboBoxBeziehungSystem, Nothing)


        Me.HalbsummenUpdate()
        Me.DatenUpdate()
        Me.Update7erRhythmus()
    End Sub

    Private Sub chkAspAspekte_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChkAspAspekte.Click
        ' With Option Strict Off, sender.isChecked is resolved late-bound. The new value is stored
        ' and the existing aspectarium redrawn without being rebuilt.
        Call mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDAspektariumAspekte, sender.isChecked, False)
        If _MainAspektarium IsNot Nothing Then _MainAspektarium.AspektariumRedraw()
    End Sub

    Private Sub chkAspMirrorpoints_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChkAspMirrorpoints.Click
        Call mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDAspektariumMirrorpoints, sender.isChecked, False)
        If _MainAspektarium IsNot Nothing Then _MainAspektarium.AspektariumRedraw()
    End Sub

#End Region

#Region "Event: Resize main graphic"

    Private Sub LeftBlockGrid_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles LeftBlockGrid.SizeChanged
        ' _DisableSizeChange suppresses all resize handling for the left block.
        If _DisableSizeChange = True Then Exit Sub
        Dim myGrid As Grid = CType(sender, Grid)

        If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.SetSize(LeftBlockGrid.ActualWidth, LeftBlockGrid.ActualHeight)
        ' Only the height of _UCGrafik follows the left block.
        If _UCGrafik IsNot Nothing Then _UCGrafik.Height = LeftBlockGrid.ActualHeight


        If _PartnerAssistent IsNot Nothing Then
            _PartnerAssistent.SetSize(LeftBlockGrid.ActualWidth, LeftBlockGrid.ActualHeight)
        End If
    End Sub


    ''' <summary>
    ''' Graphic size changed: redraw main horoscope graphic
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>MiddleGrid.Children(0) = _MainTKGrafik</remarks>
    Private Sub MiddleGrid_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles MiddleGrid.SizeChanged
        If _DisableSizeChange = True Then Exit Sub
        ' No redraw happens while either grid splitter is held down.
        If _GridSplitter1MouseDown = True Or _GridSplitter2MouseDown = True Then Exit Sub

        ' The current chart's mode is kept so a resize does not reset it. sMode is only used when
        ' a main chart exists.
        Dim sMode As UCHoroskopGrafik.eHorMode = Nothing
        If _MainTKGrafik IsNot Nothing Then sMode = _MainTKGrafik.Mode

        ' Every child is removed, including small charts, texts and input panels. Each panel that
        ' still exists is then added back below.
        Dim MyGrid As Grid = CType(sender, Grid)
        While MyGrid.Children.Count > 0
            MyGrid.Children.Remove(MyGrid.Children(0))
        End While


        ' DrawMainGrafik re-adds the main chart, any small charts and the text window at the new
        ' size.
        If _MainTKGrafik IsNot Nothing Then DrawMainGrafik(sMode)

        ' The geo and extended aspect views are rebuilt by calling their show routines again.
        If _GeoGrafik IsNot Nothing Then TBGeo_Click(TBGeo, Nothing)
        If _AspekteExt IsNot Nothing Then Me.AspekteExtShow()

        ' The period graphic is removed before being added again, the add is guarded and logged on
        ' failure, and it is then redrawn at the grid size less 15 px width and 10 px height.
        If _mainTimePeriode IsNot Nothing Then
            MyGrid.Children.Remove(_mainTimePeriode)
            Try
                MyGrid.Children.Add(_mainTimePeriode)
            Catch ex As Exception
                mDebug.Logfile("Window1\MiddleGrid_SizeChanged", "Fehler bei Children.add _mainTimePeriode: " & ex.Message, 1)
            End Try

            _mainTimePeriode.RedrawPeriodGrafik(MiddleGrid.ActualWidth - 15, MiddleGrid.ActualHeight - 10)
        End If

        ' The folder view is refreshed by calling its toolbar handler with _Mappe as sender.
        If _Mappe IsNot Nothing Then TBMappe_Click(_Mappe, Nothing)


        ' The input panels are re-added last, so they come after every other child.
        If _PartnerHoroskopEingabe IsNot Nothing Then
            MiddleGrid.Children.Remove(_PartnerHoroskopEingabe)
            MiddleGrid.Children.Add(_PartnerHoroskopEingabe)
        End If
        If _SeriendruckEingabe IsNot Nothing Then
            MiddleGrid.Children.Remove(_SeriendruckEingabe)
            MiddleGrid.Children.Add(_SeriendruckEingabe)
        End If


    End Sub
#End Region

#Region "Events: Graphic to main panel"

    ''' <summary>
    ''' Event comes from grafic panel: load a new horoscope
    ''' </summary>
    ''' <param name="pPersonID"></param>
    ''' <remarks>Bsp: Transit zu einem Planeten im Graphic. Anschliessend kann ein neues Transithoroskop geladen und geöffnet werden</remarks>
    Public Sub EventLoadNewHoroskop(ByVal pPersonID As Integer)

        Dim mGrafikList As New Collection


        Try
            ' The main-area views are cleared before the checks below. Even when the ID is handed
            ' to an input panel, these views are already gone.
            If _MainTKGrafik IsNot Nothing Then
                MiddleGrid.Children.Remove(_MainTKGrafik)
                _MainTKGrafik = Nothing
            End If

            If _mainTimePeriode IsNot Nothing Then
                MiddleGrid.Children.Remove(_mainTimePeriode)
                _mainTimePeriode = Nothing
            End If

            If (_GeoGrafik IsNot Nothing) Then
                MiddleGrid.Children.Remove(_GeoGrafik)
                _GeoGrafik = Nothing
            End If

            If _AspekteExt IsNot Nothing Then
                MiddleGrid.Children.Remove(_AspekteExt)
                _AspekteExt = Nothing
            End If

            'Beim Mappeninhalt Element abholen
            If _Mappe IsNot Nothing Then
                _Mappe.AddHoroskop2oMappe(pPersonID)
                Exit Sub
            End If

            If _PartnerHoroskopEingabe IsNot Nothing Then
                _PartnerHoroskopEingabe.AddBasishoroskop(pPersonID)
                Exit Sub
            End If

            If _SeriendruckEingabe IsNot Nothing Then
                _SeriendruckEingabe.AddHoroskop(pPersonID)
                Exit Sub
            End If

            If _MainTexte IsNot Nothing Then _MainTexte.updateHoroskop(myHoroskop)

            Me.Cursor = Cursors.Wait
            ' An empty horoscope of unknown type is created if needed, and the data is loaded into
            ' the same object. Only a successful load redraws the chart, aspectarium and toolbox
            ' and reloads the database list.
            If myHoroskop Is Nothing Then myHoroskop = New clHoroskop(clHoroskop.eHoroskopType.unknown)
            If myHoroskop.LoadFromDB(pPersonID, True) = True Then
                DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
                Me.DrawMainAspektarium()
                UpdateToolbox()
                If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.LoadDataList(False, True)
            End If
        Catch ex As System.Exception
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show("Modul Exception: " & ex.Message, "Window1/EventLoadNewHoroskop")
                mDebug.Logfile("Window1/EventLoadNewHoroskop", "Modul Exception: " & ex.Message, 0)
            End If
        End Try

        Me.Cursor = Cursors.Arrow    'Default
    End Sub

    ''' <summary>
    ''' Event Aspekt Übersicht: Highlite Planet
    ''' </summary>
    ''' <param name="pPlanetID"></param>
    ''' <param name="pOn"></param>
    ''' <remarks></remarks>
    Public Sub EventHighlightPlanet(ByVal pPlanetID As Integer, ByVal pOn As Boolean)
        ' Hovering in either view highlights the planet in both the main chart and the
        ' aspectarium.
        If _MainTKGrafik IsNot Nothing Then Me._MainTKGrafik.PlanetHighlight(pPlanetID, pOn)
        If _MainAspektarium IsNot Nothing Then Me._MainAspektarium.PlanetHighlight(pPlanetID, pOn)
    End Sub

    ''' <summary>
    ''' Event Aspekt Übersicht: Highlite Aspekt
    ''' </summary>
    ''' <param name="pPlanetID1"></param>
    ''' <param name="pPlanetID2"></param>
    ''' <param name="pOn"></param>
    ''' <remarks></remarks>
    Public Sub EventHighlightAspekt(ByVal pPlanetID1 As Integer, ByVal pPlanetID2 As Integer, ByVal pOn As Boolean)
        If _MainTKGrafik IsNot Nothing Then Me._MainTKGrafik.AspektHighlight(pPlanetID1, pPlanetID2, pOn)
        If _MainAspektarium IsNot Nothing Then Me._MainAspektarium.AspektHighlight(pPlanetID1, pPlanetID2, pOn)
    End Sub


#End Region

#Region "Enevt: Aktuallisieren alle Daten/Höoroskope laden/..laden from Menu"

    ''' <summary>
    ''' Redraws every view that exists in place without recreating it, then recomputes the side
    ''' panels from the current horoscope.
    ''' </summary>
    Public Sub EventRedrawAll()

        If _MainTKGrafik IsNot Nothing Then Me._MainTKGrafik.TKGrafikRedraw()
        If _MainAspektarium IsNot Nothing Then Me._MainAspektarium.AspektariumRedraw()
        If _GeoGrafik IsNot Nothing Then Me._GeoGrafik.Redraw()
        If _mainTimePeriode IsNot Nothing Then Me._mainTimePeriode.RedrawPeriodGrafik()
        If _AspekteExt IsNot Nothing Then Me._AspekteExt.redraw()

        Me.HalbsummenUpdate()
        Me.DatenUpdate()
        Me.UpdateElemente()
        If _7Rhythm IsNot Nothing Then Me._7Rhythm.UpdateRH7()


        Me.ComboBoxBeziehungSystem_SelectionChanged(ComboBoxBeziehungSystem, Nothing)

    End Sub


    ''' <summary>
    ''' Graphic haus highlited
    ''' </summary>
    ''' <param name="pHaus"></param>
    ''' <remarks></remarks>
    Private Sub EventRedrawGraphicHighlightHouse(ByVal pHaus As Integer)
        If _MainTKGrafik IsNot Nothing Then
            ' The house is stored on the chart's own horoscope and takes effect on the following
            ' redraw.
            Me._MainTKGrafik._Horoskop.HighlightHouse = pHaus
            Me._MainTKGrafik.TKGrafikRedraw()
        End If
    End Sub

    Private Sub EventModifyData(ByVal pPersonID As Integer)
        ' Only a request for the currently shown person opens the edit dialog. Any other ID is
        ' logged and ignored.
        If myHoroskop.PersonID <> pPersonID Then
            mDebug.Logfile("Window1\EventModifyData", "EventMondifyData mit ungültiger PersonID aufgerufen", 1)
            Exit Sub
        End If
        Me.TBDataModify_Click(Me, Nothing)
    End Sub

    Private Sub EventReloadDBListe()
        If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.LoadData(False)
    End Sub

#End Region

#Region "Events: Menüs"

    Private Sub TBConfPlaneten_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBConfPlaneten.Click
        Dim iType As Integer
        ' The planet dialog gets the current chart type, or Radix when no chart is loaded. Its
        ' RedrawAll event refreshes every view.
        If myHoroskop IsNot Nothing Then
            iType = myHoroskop.HoroskopType
        Else
            iType = clHoroskop.eHoroskopType.Radix
        End If
        Dim mDia As New DiaConfPlaneten(iType)
        AddHandler mDia.RedrawAll, AddressOf Me.EventRedrawAll
        mDia.ShowDialog()
    End Sub


    Private Sub MenEinstellungenElementverteilung_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenEinstellungenElementverteilung.Click
        Dim mDia As New DiaConfGewichtung()
        mDia.ShowDialog()
    End Sub

#End Region

#Region "Sub: Toolbox update (left from main graphic)"
    ''' <summary>
    ''' Updates/draws the ToolBox
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateToolbox()
        ' The toolbox is created only once. Later calls only hand it the new horoscope, so its
        ' size stays as first computed.
        If _MainToolbox IsNot Nothing Then
            _MainToolbox.LoadNewHoroscope(myHoroskop)
            Exit Sub
        End If
        ' The height is the right grid's height less the aspectarium height and 6 px, which
        ' matches the 6 px top margin set below. The width is column 2's maximum width.
        Dim h As Single = RightGrid.ActualHeight - _AspektariumHeight - 6
        Dim w As Single = MainGrid.ColumnDefinitions(2).MaxWidth
        _MainToolbox = New UCToolbox(myHoroskop, w, h)
        _MainToolbox.HorizontalAlignment = Windows.HorizontalAlignment.Left
        _MainToolbox.VerticalAlignment = Windows.VerticalAlignment.Top
        _MainToolbox.Margin = New Thickness(0, 6, 0, 0)
        RightGrid.Children.Add(_MainToolbox)
        Grid.SetRow(_MainToolbox, 1)
        ' Clicking a horoscope in the toolbox loads it through the same path as the chart's reload
        ' event.
        AddHandler _MainToolbox.HoroskopClick, AddressOf EventLoadNewHoroskop
        AddHandler _MainToolbox.RedrawAll, AddressOf EventRedrawAll

    End Sub

#End Region

#Region "Period graphic show"

    Private Sub TBPeriodGraphic_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles TBPeriodGraphic.Click
        ' The toolbar button only opens its context menu. The entries handled below do the work.
        TBPeriodGraphic.ContextMenu.IsEnabled = True
        TBPeriodGraphic.ContextMenu.IsOpen = True
    End Sub

    ''' <summary>
    ''' Radix, transit, combined and harmonic charts are accepted. For a transit chart the period is
    ''' built on its first reference horoscope, for the others on the chart itself, with direction
    ''' 0.
    ''' </summary>
    Private Sub TBPeriodTransite_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBPeriodTransite.MouseDown
        If myHoroskop Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRadixCombineTransitNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
        ElseIf myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Radix And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Transit And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Combin And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Harmonic Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRadixCombineTransitNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            ShowPeriodGraphic(myHoroskop.RefHoroskopList(0).RefHoroskop, clHoroskop.eHoroskopType.TransiteZeitraum, 0)
        Else
            ShowPeriodGraphic(myHoroskop, clHoroskop.eHoroskopType.TransiteZeitraum, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same rule for progressions. A progression chart passes its first reference horoscope
    ''' together with its own progression direction.
    ''' </summary>
    Private Sub TBPeriodProgression_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBPeriodProgression.MouseDown
        If myHoroskop Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRadixCombineProgressionNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
        ElseIf myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Radix And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Progression And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Combin And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Harmonic Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRadixCombineProgressionNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            ShowPeriodGraphic(myHoroskop.RefHoroskopList(0).RefHoroskop, clHoroskop.eHoroskopType.ProgressionZeitraum, myHoroskop.DateTime.ProgressionRichtung)
        Else
            ShowPeriodGraphic(myHoroskop, clHoroskop.eHoroskopType.ProgressionZeitraum, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same rule for directions. A direction chart passes its first reference horoscope and its
    ''' direction value.
    ''' </summary>
    Private Sub TBPeriodDirektion_MouseDown(ByVal sender As Object, ByVal e As Object) Handles TBPeriodDirektion.MouseDown
        If myHoroskop Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRadixCombineDirectionNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
        ElseIf myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Radix And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Direktion And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Combin And
               myHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Harmonic Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRadixCombineDirectionNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Then
            ShowPeriodGraphic(myHoroskop.RefHoroskopList(0).RefHoroskop, clHoroskop.eHoroskopType.DirektionZeitraum, myHoroskop.DateTime.ProgressionRichtung)
        Else
            ShowPeriodGraphic(myHoroskop, clHoroskop.eHoroskopType.DirektionZeitraum, 0)
        End If
    End Sub

    ''' <summary>
    ''' Erstellt ein UCTimePeriode und fügt es in MiddlreGrid.Children ein
    ''' </summary>
    Private Sub ShowPeriodGraphic(ByVal pHoroskop As clHoroskop, ByVal pHoroskopPeriodType As clHoroskop.eHoroskopType, ByVal pRichtung As Integer)

        ' Direction and progression periods need their license features. Transit periods always
        ' pass this check. A refused request shows the lite message dialog and stops.
        If (pHoroskopPeriodType = clHoroskop.eHoroskopType.DirektionZeitraum And Not mLicense.LicenseIsAllowed(mLicense.eFeature.HoroskopTypeDirektion)) Or
           (pHoroskopPeriodType = clHoroskop.eHoroskopType.ProgressionZeitraum And Not mLicense.LicenseIsAllowed(mLicense.eFeature.HoroskopTypeProgression)) Then
            Dim mDia As New DiaLiteMsg(False)
            mDia.ShowDialog()
            Exit Sub
        End If


        ' The check is on the window's current horoscope, not on pHoroskop, and always shows the
        ' transit message.
        If myHoroskop Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRadixCombineTransitNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
            Exit Sub
        End If
        If _mainTimePeriode IsNot Nothing Then
            Me.MiddleGrid.Children.Remove(_mainTimePeriode)
            _mainTimePeriode = Nothing
        End If

        ' The given chart becomes the sub-horoscope of a new horoscope of the period type. The
        ' period graphic draws this wrapper.
        Dim mHoroskop As New clHoroskop(pHoroskopPeriodType)
        mHoroskop.AddSubHoroskop(pHoroskop, True)

        ' The height comes before the width in this constructor: grid height less 10 and grid
        ' width less 15.
        Me._mainTimePeriode = New UCTimePeriod(mHoroskop, MiddleGrid.ActualHeight - 10, MiddleGrid.ActualWidth - 15, mGrafikConf.ColorMainBackground, False, pRichtung)
        _mainTimePeriode.Margin = New Thickness(5, -5, 0, 0)

        AddHandler _mainTimePeriode.comClose.Click, AddressOf CloseTimePeriod

        ' The period graphic is added over the existing charts, which stay in MiddleGrid.
        MiddleGrid.Children.Add(_mainTimePeriode)
    End Sub

#End Region

End Class
