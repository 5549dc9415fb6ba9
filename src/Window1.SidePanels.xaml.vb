' Builds and refreshes the main window's side panels from the current chart in myHoroskop. These
' are the planet and house data list, the bar charts for elements, crosses, polarities and
' quadrants, and the seven-rhythm control. It also handles the file menu, the folder toolbar, the
' data-edit toolbar and the animated hiding and showing of the outer grid columns. Most update
' methods first clear what they built earlier, then exit early when no chart is loaded, so a
' missing chart leaves an empty panel. The hide and unhide methods set _DisableSizeChange only
' while they step a column's width, then call MiddleGrid_SizeChanged once at the end.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Aquarius3.mPlanetenGraph

Partial Public Class Window1
    Inherits System.Windows.Window

#Region "Control: TabCtrlDaten"
    ''' <summary>
    ''' Hover handler for a half-sum row. Besides highlighting the row, it asks the main chart
    ''' graphic to draw the half-sum encoded in the row's Tag.
    ''' </summary>
    Private Sub HalbsummenHighlightOn(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pGrid As Grid = DirectCast(sender, Grid)
        pGrid.Background = Brushes.Wheat

        'Grafik
        If _MainTKGrafik IsNot Nothing Then
            ' Tag packs two numbers: the hundreds part and the remainder. For example, Tag 1203
            ' gives Int(12.03) = 12 and 1203 - 1200 = 3, so DrawHalbsumme(12, 3) is called.
            Dim mHS As Integer = Int(pGrid.Tag / 100)
            Dim sHouse As Integer = pGrid.Tag - mHS * 100
            _MainTKGrafik.DrawHalbsumme(mHS, sHouse)
        End If
    End Sub
    ''' <summary>
    ''' Undoes HalbsummenHighlightOn by resetting the row background and removing the drawn half-sum
    ''' from the graphic, if a graphic exists.
    ''' </summary>
    Private Sub HalbsummenHighlightOff(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pGrid As Grid = DirectCast(sender, Grid)
        pGrid.Background = Brushes.Transparent

        If _MainTKGrafik IsNot Nothing Then
            _MainTKGrafik.RemoveHalbsumme()
        End If
    End Sub

    'Halbsummenorbis
    Private Sub SliderHSOrbis_ValueChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles SliderHSOrbis.ValueChanged
        ' Only caches the slider value. The half-sum list is rebuilt on mouse release, so it is
        ' rebuilt once per release rather than for every intermediate value while dragging.
        _SliderHSOrbisValue = SliderHSOrbis.Value
    End Sub
    Private Sub SliderHSOrbis_MouseUp(sender As Object, e As System.Windows.RoutedEventArgs) Handles SliderHSOrbis.PreviewMouseUp
        HalbsummenUpdate()
    End Sub
    Private Sub CheckBoxHSAlleAsp_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxHSAlleAsp.Click
        HalbsummenUpdate()
    End Sub
#End Region

#Region "Control: TabCtrlDaten"
    ''' <summary>
    ''' Rebuilds StackPanelDaten. A synastry chart shows each of its two referenced charts under a
    ''' bold name heading. Any other type lists only the current chart.
    ''' </summary>
    Private Sub DatenUpdate()
        mDebug.Logfile("Window1\DatenUpdate", "---- Start", 2)

        If myHoroskop Is Nothing Then Exit Sub

        StackPanelDaten.Children.Clear()

        ' For synastry, RefHoroskopList must hold at least two entries, because indexes 0 and 1
        ' are read without a check.
        If myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            Dim mp As clHoroskop
            Dim lstLabel As Label

            mp = myHoroskop.RefHoroskopList(0).RefHoroskop
            lstLabel = New Label()
            lstLabel.Content = mp.FirstName & " " & mp.LastName
            lstLabel.FontWeight = FontWeights.Bold
            lstLabel.HorizontalAlignment = HorizontalAlignment.Center
            StackPanelDaten.Children.Add(lstLabel)
            DatenUpdateFillList(mp)

            ' An empty label acts as a vertical spacer between the two partners' lists.
            lstLabel = New Label()
            lstLabel.Content = " "
            StackPanelDaten.Children.Add(lstLabel)

            mp = myHoroskop.RefHoroskopList(1).RefHoroskop
            lstLabel = New Label()
            lstLabel.Content = mp.FirstName & " " & mp.LastName
            lstLabel.FontWeight = FontWeights.Bold
            lstLabel.HorizontalAlignment = HorizontalAlignment.Center
            StackPanelDaten.Children.Add(lstLabel)
            DatenUpdateFillList(mp)

        Else
            DatenUpdateFillList(myHoroskop)
        End If

        mDebug.Logfile("Window1\DatenUpdate", "---- Exit", 2)
    End Sub
    ''' <summary>
    ''' Adds one row per active object, then one row per house, for the given chart.
    ''' </summary>
    Private Sub DatenUpdateFillList(pHoroskop As clHoroskop)
        ' Must run before the loop, because IsActive is asked about each object for this chart's
        ' type.
        mPlaneten.SetHoroskopTyp(pHoroskop.HoroskopType)

        ' Object IDs from 1 up to the first house ID are treated as planets and points. House rows
        ' are produced separately below.
        For i As Integer = 1 To mObjects.objID_House1 - 1
            If Not mPlaneten.IsActive(i) Then Continue For
            Dim pIsMondVOC As Boolean = False
            ' Only the Moon is checked for void of course. Every other object always passes False.
            If i = mObjects.objID_Mond Then pIsMondVOC = mPlaneten.isMoonVOC(pHoroskop)
            DatenUpdateFillListOneElement(i, pHoroskop.Planets(i).Length, pHoroskop.Planets(i).Speed, True, pIsMondVOC)
        Next

        ' Houses are listed only when a house system is set (not negative) and the chart is not
        ' harmonic. The same rule disables the house columns in UpdateElemente. Houses pass speed
        ' 1, so they never show the retrograde text.
        If pHoroskop.HouseSystem >= 0 And Not pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            For i As Integer = 1 To 12
                DatenUpdateFillListOneElement(i, pHoroskop.Houses(i), 1, False, False)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds one four-column row (name, degree, sign, status) sized from the tab width and appends
    ''' it to StackPanelDaten. If the available width is zero or less, no row is added.
    ''' </summary>
    Private Sub DatenUpdateFillListOneElement(pID As Integer, pLen As Single, pSpeed As Single, pIsObject As Boolean, pMondVOC As Boolean)
        Dim pWdth As Single = TabCtrlDaten.Width - 20
        If pWdth <= 0 Then Exit Sub

        Dim mGrid As New Grid()
        Dim colDef0 As New ColumnDefinition()
        Dim colDef1 As New ColumnDefinition()
        Dim colDef2 As New ColumnDefinition()
        Dim colDef3 As New ColumnDefinition()

        ' The column shares add up to 100% of the width. For example, a tab 320 wide gives pWdth
        ' 300 and columns of 99, 51, 75 and 75.
        colDef0.Width = New GridLength(pWdth * 0.33)
        colDef1.Width = New GridLength(pWdth * 0.17)
        colDef2.Width = New GridLength(pWdth * 0.25)
        colDef3.Width = New GridLength(pWdth * 0.25)
        mGrid.ColumnDefinitions.Add(colDef0)
        mGrid.ColumnDefinitions.Add(colDef1)
        mGrid.ColumnDefinitions.Add(colDef2)
        mGrid.ColumnDefinitions.Add(colDef3)

        Dim lstLabel As Label
        Dim numLabel As Label
        Dim txtLabel As Label
        Dim speedLabel As Label

        ' Objects get a 15x15 symbol plus their name. Houses get a text label. Both use a left
        ' margin of 20, so the text lines up after the symbol position.
        If pIsObject Then
            Dim lstElement As New UCSymbol(mObjects.Ext2GraphicID(pID), 15, 15, 1, "", mObjects.getName(pID), 0, Brushes.Transparent, Brushes.Black)
            lstElement.Margin = New Thickness(2, 0, 0, 0)
            lstElement.HorizontalAlignment = HorizontalAlignment.Left
            Dim nameElement As New Label
            ' Subtracting 20 matches the left margin, so the label still fits inside column 0.
            nameElement.Width = colDef0.Width.Value - 20 ' Reduce name field
            nameElement.Content = mObjects.getName(pID)
            nameElement.HorizontalAlignment = HorizontalAlignment.Left
            nameElement.Margin = New Thickness(20, 0, 0, 0)
            nameElement.Padding = New Thickness(3, 3, 3, 3)
            mGrid.Children.Add(lstElement)
            mGrid.Children.Add(nameElement)
            Grid.SetColumn(lstElement, 0)
            Grid.SetColumn(nameElement, 0)

        Else
            lstLabel = New Label()
            lstLabel.Width = colDef0.Width.Value - 20 ' Reduce field
            lstLabel.Content = mTexts.Txt(mTexts.eTxt.DiaHouse) + " " + CStr(pID)
            lstLabel.HorizontalAlignment = HorizontalAlignment.Left
            lstLabel.Margin = New Thickness(20, 0, 0, 0)
            lstLabel.Padding = New Thickness(3, 3, 3, 3)
            mGrid.Children.Add(lstLabel)
            Grid.SetColumn(lstLabel, 0)

        End If

        numLabel = New Label()
        numLabel.Width = colDef1.Width.Value
        ' The same longitude feeds both column 1, as a degree string, and column 2, as a zodiac
        ' sign.
        numLabel.Content = mTierkreis.GradToGMS(pLen, False, True, True)
        numLabel.HorizontalAlignment = HorizontalAlignment.Left
        numLabel.Padding = New Thickness(1, 1, 1, 1)
        mGrid.Children.Add(numLabel)
        Grid.SetColumn(numLabel, 1)

        txtLabel = New Label()
        txtLabel.Width = colDef2.Width.Value
        txtLabel.Content = mTierkreis.GradToTKZeichen(pLen)
        txtLabel.HorizontalAlignment = HorizontalAlignment.Left
        txtLabel.Padding = New Thickness(1, 1, 1, 1)
        mGrid.Children.Add(txtLabel)
        Grid.SetColumn(txtLabel, 2)

        speedLabel = New Label()
        speedLabel.Width = colDef3.Width.Value
        ' Retrograde is shown for negative speed. The VOC check comes after it, so for the Moon
        ' "VOC" replaces the retrograde text when both apply.
        If pSpeed < 0 Then
            speedLabel.Content = mTexts.Txt(mTexts.eTxt.TxRetrograd)
        End If
        If pMondVOC Then
            speedLabel.Content = "VOC"
        End If
        speedLabel.HorizontalAlignment = HorizontalAlignment.Left
        speedLabel.Padding = New Thickness(1, 1, 1, 1)
        mGrid.Children.Add(speedLabel)
        Grid.SetColumn(speedLabel, 3)

        ' Because the shares add up to 1, the grid width equals pWdth.
        mGrid.Width = colDef0.Width.Value + colDef1.Width.Value + colDef2.Width.Value + colDef3.Width.Value
        mGrid.HorizontalAlignment = HorizontalAlignment.Left

        StackPanelDaten.Children.Add(mGrid)

        ' These handlers only change the background. Unlike the half-sum rows, they draw nothing
        ' on the chart graphic.
        Dim mHandlerEnter As New System.Windows.Input.MouseEventHandler(AddressOf DatenHighlightOn)
        Dim mHandlerLeave As New System.Windows.Input.MouseEventHandler(AddressOf DatenHighlightOff)
        AddHandler mGrid.MouseEnter, mHandlerEnter
        AddHandler mGrid.MouseLeave, mHandlerLeave
    End Sub
    ''' <summary>
    ''' The data list is rebuilt from scratch every time the tab gains focus.
    ''' </summary>
    Private Sub TabCtrlRightDaten_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles TabCtrlRightDaten.GotFocus
        DatenUpdate()
    End Sub
    Private Sub DatenHighlightOn(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pGrid As Grid = DirectCast(sender, Grid)
        pGrid.Background = Brushes.Wheat
    End Sub
    Private Sub DatenHighlightOff(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pGrid As Grid = DirectCast(sender, Grid)
        pGrid.Background = Brushes.Transparent
    End Sub

#End Region

#Region "Control: TabCtrlElemente"
    ''' <summary>
    ''' The sender is used late-bound and is expected to be one of the Rectangle bars. White is
    ''' restored on leave because every bar is created with a white stroke.
    ''' </summary>
    Private Sub RectangleHighlightOn(sender As Object, e As System.Windows.Input.MouseEventArgs)
        sender.Stroke = Brushes.Black
    End Sub
    Private Sub RectangleHighlightOff(sender As Object, e As System.Windows.Input.MouseEventArgs)
        sender.Stroke = Brushes.White
    End Sub
    ''' <summary>
    ''' Rebuilds the distribution bars in the TabCtrlElemente grid. Each bar is a Rectangle whose
    ''' width is 60 times its share of the total weight held at index 0 of the matching weight
    ''' array, plus 2.
    ''' </summary>
    Private Sub UpdateElemente()
        Dim mColumns As Integer
        Dim mBreite As Single
        Dim cBrushes(4) As SolidColorBrush
        Dim kBrushes(3) As SolidColorBrush
        Dim pBrushes(2) As SolidColorBrush

        ' Remove ALL rectangles
        Dim mStop As Boolean = False
        ' Removing the child at mCnt moves the next child into that index, and mCnt still
        ' advances, so adjacent rectangles are skipped within a pass. The outer loop repeats
        ' passes until one removes nothing. For example, with [Label, Rect, Rect], pass 1 removes
        ' one Rect, pass 2 removes the other, and pass 3 ends the loop.
        Dim mCnt As Integer = 0
        While Not mStop
            mStop = True
            While mCnt < TabCtrlElemente.Children.Count
                If TypeOf TabCtrlElemente.Children(mCnt) Is Rectangle Then
                    TabCtrlElemente.Children.Remove(TabCtrlElemente.Children(mCnt))
                    mStop = False
                End If
                mCnt += 1
            End While
            mCnt = 0
        End While
        ' This exit comes after the removal, so with no chart the tab shows no bars.
        If myHoroskop Is Nothing Then Exit Sub

        ' Fill
        cBrushes(1) = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        cBrushes(2) = New SolidColorBrush(mGrafikConf.ColorZOFillErde)
        cBrushes(3) = New SolidColorBrush(mGrafikConf.ColorZOFillLuft)
        cBrushes(4) = New SolidColorBrush(mGrafikConf.ColorZOFillWasser)
        ' Kreuz
        kBrushes(1) = New SolidColorBrush(Colors.Red)
        kBrushes(2) = New SolidColorBrush(Colors.Brown)
        kBrushes(3) = New SolidColorBrush(Colors.Turquoise)
        ' Polarität
        pBrushes(1) = New SolidColorBrush(Colors.Red)
        pBrushes(2) = New SolidColorBrush(Colors.Blue)

        ' The checkbox reflects the stored setting, but it is forced off and disabled when there
        ' are no houses to count. Forcing it off does not write back to mGrafikConf, so the
        ' setting survives charts without houses.
        CheckBoxElShowHaus.IsChecked = mGrafikConf.VerteilungPlanetImHaus
        CheckBoxElShowHaus.IsEnabled = True
        If myHoroskop.HouseSystem < 0 Or myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            CheckBoxElShowHaus.IsChecked = False
            CheckBoxElShowHaus.IsEnabled = False
        End If
        ' Three columns show sign-based weights (1), house-based weights (2) and their combination
        ' (3). Otherwise only column 1 is filled.
        If CheckBoxElShowHaus.IsChecked Then
            mColumns = 3
            LabelElTitel2.Visibility = Windows.Visibility.Visible
            LabelElTitel3.Visibility = Windows.Visibility.Visible
        Else
            mColumns = 1
            LabelElTitel2.Visibility = Windows.Visibility.Hidden
            LabelElTitel3.Visibility = Windows.Visibility.Hidden
        End If

        ' Elements occupy grid rows 1 to 4.
        For iCol As Integer = 1 To mColumns
            For iw As Integer = 1 To 4
                Dim mRec As New Rectangle()
                mRec.Fill = cBrushes(iw)
                mRec.Stroke = Brushes.White
                mRec.StrokeThickness = 1
                mRec.HorizontalAlignment = HorizontalAlignment.Left
                If iCol = 1 Then
                    mBreite = myHoroskop.GewZeichenElemente(iw) / myHoroskop.GewZeichenElemente(0) * 60
                ElseIf iCol = 2 Then
                    mBreite = myHoroskop.GewHausElemente(iw) / myHoroskop.GewHausElemente(0) * 60
                Else
                    ' The combined share adds both weights and both totals. For example, sign 3/12
                    ' and house 5/12 give 8/24, a width of 20 and a bar of 22.
                    mBreite = (myHoroskop.GewZeichenElemente(iw) + myHoroskop.GewHausElemente(iw)) / (myHoroskop.GewZeichenElemente(0) + myHoroskop.GewHausElemente(0)) * 60
                End If
                ' The extra 2 keeps a zero share visible as a stroked sliver. The tooltip is
                ' computed from mBreite, so it excludes that extra width. For example, 15 gives
                ' "25%".
                mRec.Width = mBreite + 2
                mRec.ToolTip = CStr(Math.Round(mBreite / 60 * 100)) + "%"
                Dim mHandlerEnter As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOn)
                Dim mHandlerLeave As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOff)
                AddHandler mRec.MouseEnter, mHandlerEnter
                AddHandler mRec.MouseLeave, mHandlerLeave
                TabCtrlElemente.Children.Add(mRec)
                Grid.SetColumn(mRec, iCol)
                Grid.SetRow(mRec, iw)
            Next
        Next

        ' Crosses occupy grid rows 7 to 9 (iw + 6), with the same column logic as the elements.
        For iCol As Integer = 1 To mColumns
            For iw As Integer = 1 To 3
                Dim mRec As New Rectangle()
                mRec.Fill = kBrushes(iw)
                mRec.Stroke = Brushes.White
                mRec.StrokeThickness = 1
                mRec.HorizontalAlignment = HorizontalAlignment.Left
                If iCol = 1 Then
                    mBreite = myHoroskop.GewZeichenKreuze(iw) / myHoroskop.GewZeichenKreuze(0) * 60
                ElseIf iCol = 2 Then
                    mBreite = myHoroskop.GewHausKreuze(iw) / myHoroskop.GewHausKreuze(0) * 60
                Else
                    mBreite = (myHoroskop.GewZeichenKreuze(iw) + myHoroskop.GewHausKreuze(iw)) / (myHoroskop.GewZeichenKreuze(0) + myHoroskop.GewHausKreuze(0)) * 60
                End If
                mRec.Width = mBreite + 2
                mRec.ToolTip = CStr(Math.Round(mBreite / 60 * 100)) + "%"
                Dim mHandlerEnter As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOn)
                Dim mHandlerLeave As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOff)
                AddHandler mRec.MouseEnter, mHandlerEnter
                AddHandler mRec.MouseLeave, mHandlerLeave
                TabCtrlElemente.Children.Add(mRec)
                Grid.SetColumn(mRec, iCol)
                Grid.SetRow(mRec, iw + 6)
            Next
        Next

        ' Polarities occupy grid rows 12 and 13 (iw + 11).
        For iCol As Integer = 1 To mColumns
            For iw As Integer = 1 To 2
                Dim mRec As New Rectangle()
                mRec.Fill = pBrushes(iw)
                mRec.Stroke = Brushes.White
                mRec.StrokeThickness = 1
                mRec.HorizontalAlignment = HorizontalAlignment.Left
                If iCol = 1 Then
                    mBreite = myHoroskop.GewZeichenPolaritaeten(iw) / myHoroskop.GewZeichenPolaritaeten(0) * 60
                ElseIf iCol = 2 Then
                    mBreite = myHoroskop.GewHausPolaritaeten(iw) / myHoroskop.GewHausPolaritaeten(0) * 60
                Else
                    mBreite = (myHoroskop.GewZeichenPolaritaeten(iw) + myHoroskop.GewHausPolaritaeten(iw)) / (myHoroskop.GewZeichenPolaritaeten(0) + myHoroskop.GewHausPolaritaeten(0)) * 60
                End If
                mRec.Width = mBreite + 2
                mRec.ToolTip = CStr(Math.Round(mBreite / 60 * 100)) + "%"
                Dim mHandlerEnter As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOn)
                Dim mHandlerLeave As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOff)
                AddHandler mRec.MouseEnter, mHandlerEnter
                AddHandler mRec.MouseLeave, mHandlerLeave
                TabCtrlElemente.Children.Add(mRec)
                Grid.SetColumn(mRec, iCol)
                Grid.SetRow(mRec, iw + 11)
            Next
        Next

        ' Quadrants use only sign weights and always go in column 1, rows 16 to 19, whatever
        ' mColumns is.
        For iw As Integer = 1 To 4
            Dim mRec As New Rectangle()
            mRec.Fill = Brushes.DarkSeaGreen
            mRec.Stroke = Brushes.White
            mRec.StrokeThickness = 1
            mRec.HorizontalAlignment = HorizontalAlignment.Left
            mBreite = myHoroskop.GewZeichenQuadranten(iw) / myHoroskop.GewZeichenQuadranten(0) * 60
            mRec.Width = mBreite + 2
            mRec.ToolTip = CStr(Math.Round(mBreite / 60 * 100)) + "%"
            Dim mHandlerEnter As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOn)
            Dim mHandlerLeave As New System.Windows.Input.MouseEventHandler(AddressOf RectangleHighlightOff)
            AddHandler mRec.MouseEnter, mHandlerEnter
            AddHandler mRec.MouseLeave, mHandlerLeave
            TabCtrlElemente.Children.Add(mRec)
            Grid.SetColumn(mRec, 1)
            Grid.SetRow(mRec, iw + 15)
        Next
    End Sub
    ''' <summary>
    ''' The setting is stored before rebuilding, because UpdateElemente reloads the checkbox state
    ''' from mGrafikConf. Without it, the click would be undone.
    ''' </summary>
    Private Sub CheckBoxElShowHaus_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxElShowHaus.Click
        mGrafikConf.VerteilungPlanetImHaus = CheckBoxElShowHaus.IsChecked.Value
        UpdateElemente()
    End Sub
#End Region

#Region "Control: TabCtrl7Rhythm"
    ''' <summary>
    ''' Replaces the seven-rhythm control with a new one bound to the current chart. Its
    ''' house-highlight requests are forwarded to EventRedrawGraphicHighlightHouse.
    ''' </summary>
    Private Sub Update7erRhythmus()
        If _7Rhythm IsNot Nothing Then
            TabCtrl7Rhythm.Children.Remove(_7Rhythm)
        End If
        If myHoroskop Is Nothing Then Exit Sub

        _7Rhythm = New UC7Rhythm(myHoroskop)
        Dim mHandlerEnter As New UC7Rhythm.RedrawGraphicHighlightHouseEventHandler(AddressOf EventRedrawGraphicHighlightHouse)
        AddHandler _7Rhythm.RedrawGraphicHighlightHouse, mHandlerEnter
        TabCtrl7Rhythm.Children.Add(_7Rhythm)
    End Sub
#End Region

#Region "Menus: Datei"
    ''' <summary>
    ''' Without the ExportImport license feature, this shows the lite-version message and does
    ''' nothing else. After the dialog closes, the left database panel is reloaded so imported data
    ''' becomes visible.
    ''' </summary>
    Private Sub MenDateiExportImport_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MenDateiExportImport.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.ExportImport) Then
            Dim pDia As New DiaLiteMsg(False)
            pDia.ShowDialog()
            Exit Sub
        End If

        Dim _Dia As New DiaExportImport
        _Dia.ShowDialog()
        If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.LoadData(False)
    End Sub
    ''' <summary>
    ''' Web sync is gated by the same ExportImport feature. Any exception from the dialog or from
    ''' the reload is reported with one generic server-access message box.
    ''' </summary>
    Private Sub MenDateiSync_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MenDateiSync.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.ExportImport) Then
            Dim pDia As New DiaLiteMsg(False)
            pDia.ShowDialog()
            Exit Sub
        End If

        Dim _Dia As New DiaWebSync
        Try
            _Dia.ShowDialog()
            If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.LoadData(False)
        Catch ex As Exception
            MessageBox.Show("Fehler bei Zugriff auf Server", "Web Synchronisation Fehler", MessageBoxButton.OK)

        End Try
    End Sub
    ''' <summary>
    ''' Closing the window runs its normal closing sequence.
    ''' </summary>
    Private Sub MenDateiBeenden_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MenDateiBeenden.Click
        Close()
    End Sub
#End Region

#Region "Toolbar: Mappe"
    ''' <summary>
    ''' Closes the main chart and any open folder view first, so MiddleGrid holds a single folder
    ''' view. The left area is shown again before the new view is added. Its height is taken from
    ''' MiddleGrid once, at creation.
    ''' </summary>
    Private Sub TBMappe_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles TBMappe.Click
        If _MainTKGrafik IsNot Nothing Then
            CloseMainHoroskop()
        End If
        If _Mappe IsNot Nothing Then ' Close Mappe
            CloseMappe(_Mappe, Nothing)
        End If

        UnhideLeftArea()

        _Mappe = New UCMappe
        _Mappe.Margin = New Thickness(0.0)
        _Mappe.HorizontalAlignment = HorizontalAlignment.Left
        _Mappe.VerticalAlignment = VerticalAlignment.Top
        _Mappe.Height = MiddleGrid.ActualHeight
        MiddleGrid.Children.Add(_Mappe)

        Dim _HandlerClose As New RoutedEventHandler(AddressOf CloseMappe)
        ' The view's close button is wired to CloseMappe, and its selection changes refresh the
        ' left panel's tree.
        AddHandler _Mappe.comClose.Click, _HandlerClose

        Dim _Handler As New UCMappe.selectionChangedEventHandler(AddressOf MappeSelectionChanged)
        AddHandler _Mappe.selectionChanged, _Handler
    End Sub
    ''' <summary>
    ''' Removes the folder view, then reloads the left database panel and makes its chart list
    ''' active again. TBMappe calls it with Nothing arguments.
    ''' </summary>
    Private Sub CloseMappe(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        If _Mappe IsNot Nothing Then
            MiddleGrid.Children.Remove(_Mappe)
            _Mappe = Nothing
        End If

        If _LeftDBpanel IsNot Nothing Then
            _LeftDBpanel.LoadData(False)
            _LeftDBpanel.SetHoroskopListActive(True)
        End If
    End Sub
    Private Sub MappeSelectionChanged()
        If _LeftDBpanel IsNot Nothing Then
            _LeftDBpanel.updateTree()
        End If
    End Sub
#End Region


    Private Sub MenHelpInfo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles MenHelpInfo.Click
        Dim pDia As New DiaInfo
        pDia.ShowDialog()
    End Sub

#Region "ToolBar: Edit"
    ''' <summary>
    ''' Opens the editing dialog that fits the current chart's type. Partner chart types (synastry,
    ''' composite, combin) go through NewPartnerhoroskop instead. Any other unlisted type is
    ''' rejected with a message.
    ''' </summary>
    Private Sub TBDataModify_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles TBDataModify.Click
        If myHoroskop Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgChartNeeded), mTexts.Txt(mTexts.eTxt.MsgSelectChart_Head))
            Exit Sub
        End If
        Dim pDia As Object = Nothing

        ' The partner assistant is closed before any editing dialog opens.
        PartnerAssistentClose(sender, e)    ' fInput müssen weg

        ' Dialogs are shared by type: Radix and SternenUhr use DiaDatainput, Solar and Lunar use
        ' DiaSolardaten, and Transit, Direktion and Progression use DiaTransitdaten.
        If myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Or myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Or myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Combin Then
            NewPartnerhoroskop(myHoroskop.HoroskopType, True)
            Exit Sub

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Radix Then
            pDia = New DiaDatainput(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Solar Then
            pDia = New DiaSolardaten(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
            pDia = New DiaSolardaten(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            pDia = New DiaTransitdaten(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Then
            pDia = New DiaTransitdaten(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            pDia = New DiaTransitdaten(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Then
            pDia = New DiaRelokation(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Then
            pDia = New DiaDatainput(myHoroskop)

        ElseIf myHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            pDia = New DiaHarmonicdaten(myHoroskop)

        Else
            MessageBox.Show("Nicht behandelbarer Horoskoptyp", "Window1.TBDataModify_Click")
            Exit Sub
        End If

        ' pDia is an Object, so ShowDialog and ResultOK are resolved at run time. Each dialog
        ' class chosen above must expose ResultOK.
        pDia.ShowDialog()
        If pDia.ResultOK Then
            ' The toolbox is removed and cleared so UpdateToolbox builds a fresh one. The chart is
            ' recalculated before drawing, then stored, then the left panel is reloaded to show
            ' the stored change. _LeftDBpanel must be set here.
            If _MainToolbox IsNot Nothing Then
                RightGrid.Children.Remove(_MainToolbox)
            End If
            _MainToolbox = Nothing
            myHoroskop.Calculate(False)
            Call DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
            Call DrawMainAspektarium()
            Call UpdateToolbox()
            myHoroskop.StoreToDB(False)
            _LeftDBpanel.LoadData(False)   ' Update
        End If
    End Sub

#End Region

#Region "Size Grid"
    ''' <summary>
    ''' Shrinks grid column 0 in steps of 20 and processes pending window messages after each step.
    ''' It returns the width it started from, so a caller can restore it with UnhideLeftArea(width).
    ''' </summary>
    Private Function HideLeftArea() As Single
        _DisableSizeChange = True

        Dim MaxWidth As Single = MainGrid.ColumnDefinitions(0).ActualWidth
        For i As Double = MainGrid.ColumnDefinitions(0).ActualWidth To 0 Step -20
            MainGrid.ColumnDefinitions(0).Width = New GridLength(i)
            System.Windows.Forms.Application.DoEvents()
        Next
        ' The stepped loop can stop above zero (250 counts down to 10), so the width is set to 0
        ' explicitly.
        MainGrid.ColumnDefinitions(0).Width = New GridLength(0)

        ' _DisableSizeChange is cleared before the single MiddleGrid_SizeChanged call, so the
        ' resize logic runs once for the final layout.
        _DisableSizeChange = False
        Call MiddleGrid_SizeChanged(MiddleGrid, Nothing)

        Return MaxWidth
    End Function
    ''' <summary>
    ''' Without an argument, the column grows to its MaxWidth.
    ''' </summary>
    Private Sub UnhideLeftArea()
        UnhideLeftArea(MainGrid.ColumnDefinitions(0).MaxWidth)
    End Sub
    ''' <summary>
    ''' Grows column 0 from its current width in steps of 20, then sets the exact target. For
    ''' example, going from 0 to 250 steps through 0, 20 and so on to 240, then sets 250.
    ''' </summary>
    Private Sub UnhideLeftArea(ByVal pWidth As Single)
        _DisableSizeChange = True

        For i As Double = MainGrid.ColumnDefinitions(0).ActualWidth To pWidth Step 20
            MainGrid.ColumnDefinitions(0).Width = New GridLength(i)
            System.Windows.Forms.Application.DoEvents()
        Next
        MainGrid.ColumnDefinitions(0).Width = New GridLength(pWidth)

        _DisableSizeChange = False
        ' The left database panel is resized to the final block size. This requires _LeftDBpanel
        ' to be set.
        _LeftDBpanel.SetSize(LeftBlockGrid.ActualWidth, LeftBlockGrid.ActualHeight)
        Call MiddleGrid_SizeChanged(MiddleGrid, Nothing)
    End Sub
    ''' <summary>
    ''' Same as HideLeftArea, applied to grid column 2. It returns the previous width.
    ''' </summary>
    Private Function HideRightArea() As Single
        _DisableSizeChange = True

        Dim MaxWidth As Single = MainGrid.ColumnDefinitions(2).ActualWidth
        For i As Double = MainGrid.ColumnDefinitions(2).ActualWidth To 0 Step -20
            MainGrid.ColumnDefinitions(2).Width = New GridLength(i)
            System.Windows.Forms.Application.DoEvents()
        Next
        MainGrid.ColumnDefinitions(2).Width = New GridLength(0)

        _DisableSizeChange = False
        Call MiddleGrid_SizeChanged(MiddleGrid, Nothing)

        Return MaxWidth
    End Function
    ''' <summary>
    ''' Without an argument, column 2 grows to its MaxWidth.
    ''' </summary>
    Private Sub UnhideRightArea()
        UnhideRightArea(MainGrid.ColumnDefinitions(2).MaxWidth)
    End Sub
    ''' <summary>
    ''' Same stepping as UnhideLeftArea for column 2, without resizing any panel inside it.
    ''' </summary>
    Private Sub UnhideRightArea(ByVal pWidth As Single)
        _DisableSizeChange = True

        For i As Double = MainGrid.ColumnDefinitions(2).ActualWidth To pWidth Step 20
            MainGrid.ColumnDefinitions(2).Width = New GridLength(i)
            System.Windows.Forms.Application.DoEvents()
        Next
        MainGrid.ColumnDefinitions(2).Width = New GridLength(pWidth)

        _DisableSizeChange = False
        Call MiddleGrid_SizeChanged(MiddleGrid, Nothing)
    End Sub

#End Region

End Class
