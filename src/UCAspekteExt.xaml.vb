' Draws an aspect grid for a horoscope on a WPF canvas. Objects of one chart form the columns and
' objects of the same or a second chart form the rows, and a symbol goes into each cell where
' mAspekte.IsAspektExt reports an aspect. The first constructor is for screen use and takes its
' options from the checkboxes. The second is for printing: it copies print parameters into those
' same controls, hides them, and reserves a band for a legend. Loaded draws the header and then
' the grid, and every option click calls redraw, which empties the canvas and runs drawGraphic
' again. Both constructors set the horoscope type in mPlaneten and mAspekte, which
' processThisAspect reads, briefly switches and then restores.
Option Strict Off
Option Explicit On


Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Media.Effects


Public Class UCAspekteExt

    ''' <summary>
    ''' Raised only by comClose_Click and carries no arguments.
    ''' </summary>
    Public Delegate Sub CloseEventHandler()
    Public Event Close As CloseEventHandler


    ''' <summary>
    ''' The chart whose type decides the layout. For Transit, Direktion and Progression,
    ''' RefHoroskopList item 0 supplies the columns and this chart supplies the rows. For Synastrie,
    ''' items 0 and 1 supply columns and rows.
    ''' </summary>
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' Set by drawGraphic and read by processThisAspect to place cells, so it always holds the size
    ''' from the latest drawGraphic run.
    ''' </summary>
    Private colWidth As Single                                   ' Width of one Column
    Private colHeight As Single                                  ' Height of one Row
    ''' <summary>
    ''' Computed in drawGraphic before the cell loop as 0.9 of the smaller cell side, and smaller
    ''' still when orb numbers are shown.
    ''' </summary>
    Private SymbolSize As Single                                 ' Größe des Symbols, Ende des Kreuzes.
    ''' <summary>
    ''' Set only by the print constructor; together with the chart type it decides whether
    ''' printLegend runs.
    ''' </summary>
    Private _isPrinting As Boolean = False                       ' Flag das zwischen Playsite und Print-Route unterscheidet
    ''' <summary>
    ''' In compact mode the grid is drawn as a staircase that starts at the diagonal. drawGraphic
    ''' sets this field to False for two-chart types, and since it is a field the change holds for
    ''' later redraws.
    ''' </summary>
    Friend aspectariumCompact As Boolean
    ''' <summary>
    ''' 30 in print mode and 0 otherwise. Loaded and redraw subtract it from Height, so the grid
    ''' stays above the band where printLegend writes.
    ''' </summary>
    Private _heightLegend As Integer = 0


    ''' <summary>
    ''' Screen constructor. It sets the size, resets the optional object checkboxes, titles the
    ''' option groups, disables house checkboxes for any chart without a house system, sets the
    ''' global horoscope type and calculates the chart. InitLanguage runs first because it writes
    ''' Group1.Header, which the branches below then overwrite.
    ''' </summary>
    Friend Sub New(pHoroskop As clHoroskop, pWidth As Single, pHeight As Single)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        Call Me.InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        Me.Width = pWidth
        Me.Height = pHeight
        Me.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)              ' Frame wird mitgedruckt, muss daher weiss sein

        ' With no chart the constructor logs and returns after sizing, so _Horoskop stays Nothing
        ' and no type or calculation is set.
        If pHoroskop Is Nothing Then
            Call mDebug.Logfile("UCAspekteExt\New", "pHoroskop is not defined", 1)
            Exit Sub
        End If

        _Horoskop = pHoroskop

        ' Arabic points, galactic center and planetoids start unchecked every time the screen
        ' control is created.
        chkArabic.IsChecked = False
        chkGalacticCenter.IsChecked = False
        chkPlanetoids.IsChecked = False
        GroupTra.Header = mTexts.STxt(mTexts.eTxt.HoroskopType, pHoroskop.HoroskopType)

        ' Two-chart types with a base chart: Group1 (the columns) is titled with the base chart's
        ' type and GroupTra with this chart's type, set just above. Each house checkbox is
        ' disabled separately because a side has house cusps only when its HouseSystem is 0 or
        ' more.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            Me.Group1.Header = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.RefHoroskopList.Item(0).RefHoroskop.HoroskopType)
            If _Horoskop.RefHoroskopList.Item(0).RefHoroskop.HouseSystem < 0 Then
                Me.chkHouses.IsEnabled = False
            End If
            If _Horoskop.HouseSystem < 0 Then
                Me.chkHousesTra.IsEnabled = False
            End If
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            Me.Group1.Header = _Horoskop.RefHoroskopList.Item(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.LastName
            If _Horoskop.RefHoroskopList.Item(0).RefHoroskop.HouseSystem < 0 Then
                Me.chkHouses.IsEnabled = False
            End If
            Me.GroupTra.Header = _Horoskop.RefHoroskopList.Item(1).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(1).RefHoroskop.LastName
            If _Horoskop.RefHoroskopList.Item(1).RefHoroskop.HouseSystem < 0 Then
                Me.chkHousesTra.IsEnabled = False
            End If
        Else
            Me.Group1.Header = ""
            Me.GroupTra.Visibility = Visibility.Hidden
            If _Horoskop.HouseSystem < 0 Then
                Me.chkHouses.IsEnabled = False
            End If
        End If

        ' The type must be set before drawing, because processThisAspect calls
        ' mAspekte.AspekteHoroskoptypActive, which depends on it.
        Call mPlaneten.SetHoroskopTyp(_Horoskop.HoroskopType)
        Call mAspekte.AspekteSetHoroskoptyp(_Horoskop.HoroskopType)
        aspectariumCompact = mGrafikConf.AspektariumKompakt

        ' The chart is calculated here, before the Loaded handler draws anything.
        Call _Horoskop.Calculate(True)

        ' Harmonic charts never offer houses, whatever their house system.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            Me.chkHouses.IsEnabled = False
        End If
    End Sub


    ''' <summary>
    ''' Print constructor. It copies the print options into the same checkboxes and radio button the
    ''' screen uses, so drawGraphic and processThisAspect build the print layout without a separate
    ''' code path. Height is extended by the legend band.
    ''' </summary>
    Friend Sub New(pHoroskop As clHoroskop, pWidth As Single, pHeight As Single, ByRef pPrintPar As DiaPrint.clPrintOtherParameter)
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        Call Me.InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        Me._isPrinting = True
        Me._heightLegend = 30
        Me.Width = pWidth
        Me.Height = pHeight + _heightLegend
        Me.Background = System.Windows.Media.Brushes.Transparent     ' Hintergrund transparent damit Druck mit gefülltem Hintergrund da liegt.

        _Horoskop = pHoroskop
        Call mPlaneten.SetHoroskopTyp(_Horoskop.HoroskopType)
        Call mAspekte.AspekteSetHoroskoptyp(_Horoskop.HoroskopType)
        Call _Horoskop.Calculate(True)

        ' drawGraphic and processThisAspect read these controls even though they are hidden below.
        Me.chkArabic.IsChecked = pPrintPar.AspExtArabPoints
        Me.chkGalacticCenter.IsChecked = pPrintPar.AspExtGalacticCenter
        Me.chkHouses.IsChecked = pPrintPar.AspExtHouses
        Me.chkHousesTra.IsChecked = pPrintPar.AspExtHousesTra
        Me.chkPlanetoids.IsChecked = pPrintPar.AspExtPlanetoids
        Me.RadioButtonMirror.IsChecked = pPrintPar.AspExtMirrorpoints
        Me.chkShowNumbers.IsChecked = pPrintPar.AspExtGrade
        ' The compact setting comes from the print parameters here, not from mGrafikConf.
        aspectariumCompact = pPrintPar.AspExtKompakt


        ' Only the grid and legend should appear in print. drawHeader still fills these controls
        ' at Loaded, but they stay hidden.
        Me.TextBlockHeader.Visibility = Windows.Visibility.Hidden
        Me.LabHeader1.Visibility = Windows.Visibility.Hidden
        Me.LabHeader2.Visibility = Windows.Visibility.Hidden
        Me.chkShowNumbers.Visibility = Windows.Visibility.Hidden
        Me.Group1.Visibility = Windows.Visibility.Hidden
        Me.Group2.Visibility = Windows.Visibility.Hidden
        Me.comClose.Visibility = Windows.Visibility.Hidden
        Me.GroupHeader.Visibility = Windows.Visibility.Hidden
        Me.GroupTra.Visibility = Windows.Visibility.Hidden

        Me.Canvas.Background = System.Windows.Media.Brushes.Transparent
    End Sub


    ''' <summary>
    ''' Runs once when the control loads. The grid gets the full height minus the legend band, which
    ''' is 0 on screen. Later option changes go through redraw, which does not call drawHeader
    ''' again.
    ''' </summary>
    Private Sub UCAspekteExt_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Call Me.drawHeader(True, Me.Width, Me.Height - _heightLegend)
        Call Me.drawGraphic(Me.Width, Me.Height - _heightLegend)
    End Sub

    ''' <summary>
    ''' Takes the first child off the canvas until it is empty, which discards every line, label and
    ''' symbol the last drawGraphic added, then draws the grid again.
    ''' </summary>
    Friend Sub redraw()

        Do While Me.Canvas.Children.Count > 0
            Me.Canvas.Children.Remove(Me.Canvas.Children.Item(0))
        Loop

        ' Reads Me.Width and Me.Height, so it uses the size from the constructor unless Width or
        ' Height has been changed since.
        Call Me.drawGraphic(Me.Width, Me.Height - _heightLegend)

    End Sub


    ''' <summary>
    ''' Builds two object ID lists: numbersColumn(k, 0) for the columns and numbersColumn(k, 1) for
    ''' the rows, with numbersRow(0) and numbersRow(1) as their lengths. It then sizes the cells,
    ''' draws the grid lines, the header symbols and labels, and each aspect cell. Position 0 on
    ''' each axis is the label column or row, so column k starts at x = colWidth * k.
    ''' </summary>
    Private Sub drawGraphic(pWidth As Single, pHeight As Single)

        ' Drawing extent: 2 px is kept free on each axis, and yAdd also subtracts the top margins
        ' of BorderCanvas and Canvas.
        Dim xAdd As Single = pWidth - 2
        Dim yAdd As Single = pHeight - Me.BorderCanvas.Margin.Top - Me.Canvas.Margin.Top - 2
        Dim symbolPath As String
        Dim lastPosY As Single
        Dim objLineVerti As Line
        ' Index 0 of the first dimension is never filled; positions 1 to numbersRow(d) hold object
        ' IDs.
        Dim numbersColumn(,) As Integer            ' 1. Dim = Column/Row  2.Dim = Horizontal/Vertikal 
        Dim numbersRow() As Integer             '' Rows: 0=ColumnsHoriz   1=RowVertical 
        Dim charWidth As Single

        ' Sets the wait cursor and pumps messages so the cursor change shows before the long
        ' drawing. The arrow cursor is restored at the end of the method.
        Me.Cursor = System.Windows.Input.Cursors.Wait
        System.Windows.Forms.Application.DoEvents()


        ReDim numbersColumn(mObjects.maxObjectExtended, 1)
        ReDim numbersRow(1)
        ' Both axes default to this chart. Two-chart types replace the column chart, and Synastrie
        ' also replaces the row chart.
        Dim horoskopHorizo As clHoroskop = _Horoskop                          ' Reference to another horoskop
        Dim horoskopVerti As clHoroskop = _Horoskop

        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            horoskopHorizo = _Horoskop.RefHoroskopList.Item(0).RefHoroskop
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            horoskopHorizo = _Horoskop.RefHoroskopList.Item(0).RefHoroskop
            horoskopVerti = _Horoskop.RefHoroskopList.Item(1).RefHoroskop
        End If

        ' Every ID from 1 to objID_Lilith goes onto both axes, so for these the position equals
        ' the ID.
        For i = 1 To mObjects.objID_Lilith
            numbersColumn(i, 0) = i
            numbersColumn(i, 1) = i
        Next

        ' count number of Rows and Columns for MainCol, nur die Kategories die es auch im Horoskop gibt.
        numbersRow(0) = mObjects.objID_Lilith
        ' Both counts start at objID_Lilith. AC to IC are added per axis only when that axis'
        ' chart has a house system. Example: columns from a chart with HouseSystem -1 and rows
        ' from one with 0 give columns that end at Lilith while the rows continue with AC to IC,
        ' so the same k can hold different IDs on the two axes.
        numbersRow(1) = mObjects.objID_Lilith
        For i = mObjects.objID_AC To mObjects.objID_IC
            If horoskopHorizo.HouseSystem >= 0 Then
                numbersRow(0) += 1
                numbersColumn(numbersRow(0), 0) = i
            End If
            If horoskopVerti.HouseSystem >= 0 Then
                numbersRow(1) += 1
                numbersColumn(numbersRow(1), 1) = i
            End If
        Next

        ' Planets
        If chkPlanetoids.IsChecked Then
            ' Planetoids, Arabic points and the galactic center are always added to both axes
            ' together, keeping those sections of the two lists aligned.
            For i = mObjects.objID_PlanetoidMin To mObjects.objID_PlanetoidMax
                numbersRow(0) += 1
                numbersRow(1) += 1
                numbersColumn(numbersRow(0), 0) = i
                numbersColumn(numbersRow(1), 1) = i
            Next
        End If

        ' Arabische Punkte
        If chkArabic.IsChecked Then
            For i = mObjects.objID_PointOfFortune To mObjects.objID_PointOFDeath
                numbersRow(0) += 1
                numbersRow(1) += 1
                numbersColumn(numbersRow(0), 0) = i
                numbersColumn(numbersRow(1), 1) = i
            Next
        End If

        ' Galactic Center
        If chkGalacticCenter.IsChecked Then
            numbersRow(0) += 1
            numbersRow(1) += 1
            numbersColumn(numbersRow(0), 0) = mObjects.objID_GalacticCenter
            numbersColumn(numbersRow(1), 1) = mObjects.objID_GalacticCenter
        End If

        ' Houses
        For i = mObjects.objID_House1 To mObjects.objID_House1 + 11
            ' Column house cusps follow chkHouses.
            If chkHouses.IsChecked Then
                numbersRow(0) += 1
                numbersColumn(numbersRow(0), 0) = i
            End If

            ' Row house cusps follow chkHousesTra, or chkHouses for single charts, whose second
            ' group is hidden. Example: a Radix with chkHouses checked adds all 12 cusps to both
            ' axes.
            If chkHousesTra.IsChecked Or (chkHouses.IsChecked And isSingleChart(_Horoskop.HoroskopType)) Then
                numbersRow(1) += 1
                numbersColumn(numbersRow(1), 1) = i
            End If
        Next

        ' Size of the squares
        colWidth = xAdd / (numbersRow(0) + 1)                  ' Width of Columns 
        ' The +1 reserves the label column and label row. Example: xAdd 600 with 11 columns gives
        ' colWidth 600/12 = 50; yAdd 480 with 11 rows gives colHeight 40; charWidth = min(50, 40)
        ' / 1.95, about 20.5.
        colHeight = yAdd / (numbersRow(1) + 1)                 ' Height of Rows
        charWidth = CSng(Math.Min(colWidth, colHeight) / 1.95)   ' Size of number in the first Column

        ' The staircase layout only fits single charts, where the cell loop below visits only the
        ' cells with row position above column position. In two-chart grids every cell can hold an
        ' aspect.
        If Not isSingleChart(_Horoskop.HoroskopType) Then Me.aspectariumCompact = False

        ' Vertical line i sits at x = colWidth * i. In compact mode it starts at row i, which
        ' gives the staircase; otherwise it runs from the top.
        For i = 1 To numbersRow(0)
            objLineVerti = New Line
            objLineVerti.X1 = colWidth * i
            If aspectariumCompact Then objLineVerti.Y1 = colHeight * i Else objLineVerti.Y1 = 0              ' Vertical Lines
            objLineVerti.X2 = colWidth * i
            objLineVerti.Y2 = yAdd
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)
        Next

        ' Horizontal line j sits at y = colHeight * j. In compact mode it ends at column j.
        For j = 1 To numbersRow(1)
            objLineVerti = New Line
            objLineVerti.X1 = 0                                 ' Horizontal Lines
            objLineVerti.Y1 = colHeight * j
            If aspectariumCompact Then objLineVerti.X2 = colWidth * j Else objLineVerti.X2 = xAdd              ' Lines
            objLineVerti.Y2 = colHeight * j
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)
        Next

        ' Compact frame: only a left edge from row 1 down and a bottom edge. lastPosY keeps the
        ' grid bottom, colHeight * (rows + 1), for the legend.
        If aspectariumCompact Then
            ' left vertical textbox
            objLineVerti = New Line
            objLineVerti.X1 = 0
            objLineVerti.Y1 = colHeight
            objLineVerti.X2 = 0
            objLineVerti.Y2 = colHeight * (numbersRow(1) + 1)
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)

            ' bottom Horizontal textbox
            objLineVerti = New Line
            objLineVerti.X1 = 0
            objLineVerti.Y1 = colHeight * (numbersRow(1) + 1)
            objLineVerti.X2 = colWidth * numbersRow(0)
            objLineVerti.Y2 = colHeight * (numbersRow(1) + 1)
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)

            lastPosY = objLineVerti.Y1
         Else
            ' left vertical textbox
            objLineVerti = New Line
            objLineVerti.X1 = 0
            objLineVerti.Y1 = 0
            objLineVerti.X2 = 0
            objLineVerti.Y2 = colHeight * (numbersRow(1) + 1)
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)

            ' right vertical textbox
            objLineVerti = New Line
            objLineVerti.X1 = colWidth * (numbersRow(0) + 1)                               ' 1 Column
            objLineVerti.Y1 = 0
            objLineVerti.X2 = objLineVerti.X1
            objLineVerti.Y2 = colHeight * (numbersRow(1) + 1)
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)

            ' top Horizontal textbox
            objLineVerti = New Line
            objLineVerti.X1 = 0
            objLineVerti.Y1 = 0
            objLineVerti.X2 = colWidth * (numbersRow(0) + 1) 
            objLineVerti.Y2 = 0
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)

            ' bottom Horizontal textbox
            objLineVerti = New Line
            objLineVerti.X1 = 0
            objLineVerti.Y1 = colHeight * (numbersRow(1) + 1)
            objLineVerti.X2 = colWidth * (numbersRow(0) + 1)
            objLineVerti.Y2 = objLineVerti.Y1
            objLineVerti.StrokeThickness = mGrafikConf.AspektariumStrokeThickness
            objLineVerti.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
            Me.Canvas.Children.Add(objLineVerti)

            lastPosY = objLineVerti.Y1
        End If

        ' Row labels use the transit color for two-chart types and the grid stroke color
        ' otherwise. The same brush colors the vertical legend caption, so the legend matches the
        ' rows.
        Dim colorPlanets As SolidColorBrush = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then colorPlanets = New SolidColorBrush(mGrafikConf.ColorPlanetsTransit)

        ' Vertical Textbox 
        For i = 1 To numbersRow(0)
            Dim symbolHorizontal As UCSymbol = Nothing
            Dim symbolVertical As UCSymbol = Nothing
            Dim strToolTipin As String = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType) & " " & _Horoskop.FirstName & " " & _Horoskop.LastName & " " & vbCrLf & mObjects.getName(numbersColumn(i, 0))

            ' For two-chart types the columns come from RefHoroskopList item 0, so the tooltip
            ' describes that chart rather than this one.
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
                strToolTipin = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.RefHoroskopList.Item(0).RefHoroskop.HoroskopType) + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.LastName + vbCrLf + mObjects.getName(numbersColumn(i, 0))
            ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                strToolTipin = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.RefHoroskopList.Item(0).RefHoroskop.HoroskopType) + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.LastName + vbCrLf + mObjects.getName(numbersColumn(i, 0))
            End If

            Dim numberLab As Controls.Label
            ' The house number is ID - objID_House1 + 1; for example objID_House1 + 3 shows "4".
            If numbersColumn(i, 0) >= mObjects.objID_House1 And numbersColumn(i, 0) < mObjects.objID_House1 + 12 Then
                symbolHorizontal = Nothing

                numberLab = New Controls.Label
                numberLab.FontSize = charWidth
                numberLab.Padding = New Thickness(1)
                numberLab.Content = (numbersColumn(i, 0) - mObjects.objID_House1 + 1).ToString
                numberLab.Height = charWidth * 1.3
                If aspectariumCompact Then numberLab.Margin = New Thickness(colWidth * i + colWidth / 10, colHeight * i, 0, 0) Else numberLab.Margin = New Thickness(colWidth * i + colWidth / 10, 0, 0, 0)
                numberLab.HorizontalAlignment = HorizontalAlignment.Center
                numberLab.ToolTip = strToolTipin
                Me.Canvas.Children.Add(numberLab)

            ElseIf numbersColumn(i, 0) > mObjects.objID_PointOfFortune And numbersColumn(i, 0) <= mObjects.objID_PointOFDeath Then
                numberLab = New Controls.Label
                numberLab.FontSize = charWidth
                numberLab.Padding = New Thickness(1)
                numberLab.Content = mObjects.getObjectCharacter(numbersColumn(i, 0))
                numberLab.Height = charWidth * 1.3
                ' Arabic point characters are shifted by a fifth of the cell width, while house
                ' numbers and the galactic center are shifted by a tenth.
                If aspectariumCompact Then numberLab.Margin = New Thickness(colWidth * i + colWidth / 5, colHeight * i, 0, 0) Else numberLab.Margin = New Thickness(colWidth * i + colWidth / 5, 0, 0, 0)
                numberLab.HorizontalAlignment = HorizontalAlignment.Center
                numberLab.ToolTip = strToolTipin
                Me.Canvas.Children.Add(numberLab)

            ElseIf numbersColumn(i, 0) = mObjects.objID_GalacticCenter Then
                numberLab = New Controls.Label
                numberLab.FontSize = charWidth
                numberLab.Padding = New Thickness(1)
                numberLab.Content = mObjects.getObjectCharacter(numbersColumn(i, 0))
                numberLab.Height = charWidth * 1.3
                If aspectariumCompact Then numberLab.Margin = New Thickness(colWidth * i + colWidth / 10, colHeight * i, 0, 0) Else numberLab.Margin = New Thickness(colWidth * i + colWidth / 10, 0, 0, 0)
                numberLab.HorizontalAlignment = HorizontalAlignment.Center
                numberLab.ToolTip = strToolTipin
                Me.Canvas.Children.Add(numberLab)
            Else
                ' The symbol fills one cell, at column i in row 0, or on the diagonal in compact
                ' mode.
                symbolHorizontal = New UCSymbol(mObjects.Ext2GraphicID(numbersColumn(i, 0)), colWidth, colHeight, mGrafikConf.AspektariumStrokeThickness, symbolPath, strToolTipin, 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))
                If aspectariumCompact Then symbolHorizontal.Margin = New Thickness(colWidth * i, colHeight * i, 0, 0) Else symbolHorizontal.Margin = New Thickness(colWidth * i, 0, 0, 0)
                symbolHorizontal.VerticalAlignment = VerticalAlignment.Top
                symbolHorizontal.HorizontalAlignment = HorizontalAlignment.Left
                Me.Canvas.Children.Add(symbolHorizontal)
            End If

            ' SubInt1 stores the column position, plus 100 for two-chart types.
            If symbolHorizontal IsNot Nothing Then
                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                    symbolHorizontal.SubInt1 = i + 100
                Else
                    symbolHorizontal.SubInt1 = i
                End If
            End If
            If symbolVertical IsNot Nothing Then
                symbolVertical.SubInt1 = i
            End If
        Next

        ' Horizontal Textbox 
        For j = 1 To numbersRow(1)
            Dim symbolHorizontal As UCSymbol = Nothing
            Dim symbolVertical As UCSymbol = Nothing
            Dim strToolTipin As String = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType) & " " & _Horoskop.FirstName & " " & _Horoskop.LastName & " " & vbCrLf & mObjects.getName(numbersColumn(j, 1))

            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                strToolTipin = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.RefHoroskopList.Item(1).RefHoroskop.HoroskopType) + " " + _Horoskop.RefHoroskopList.Item(1).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(1).RefHoroskop.LastName + vbCrLf + mObjects.getName(numbersColumn(j, 1))
            End If

            Dim numberLab As Controls.Label
            ' Same kinds of labels as in the column loop, but placed in column 0 at row j.
            If numbersColumn(j, 1) >= mObjects.objID_House1 And numbersColumn(j, 1) < mObjects.objID_House1 + 12 Then
                symbolHorizontal = Nothing

                numberLab = New Controls.Label
                numberLab.FontSize = charWidth
                numberLab.Foreground = colorPlanets
                numberLab.Padding = New Thickness(1)
                numberLab.Content = (numbersColumn(j, 1) - mObjects.objID_House1 + 1).ToString
                numberLab.Height = charWidth * 1.3
                numberLab.Margin = New Thickness(colWidth / 10, colHeight * j, 0, 0)
                numberLab.HorizontalAlignment = HorizontalAlignment.Center
                numberLab.ToolTip = strToolTipin
                Me.Canvas.Children.Add(numberLab)

            ElseIf numbersColumn(j, 1) > mObjects.objID_PointOfFortune And numbersColumn(j, 1) <= mObjects.objID_PointOFDeath Then
                numberLab = New Controls.Label
                numberLab.FontSize = charWidth
                numberLab.Foreground = colorPlanets
                numberLab.Padding = New Thickness(1)
                numberLab.Content = mObjects.getObjectCharacter(numbersColumn(j, 1))
                numberLab.Height = charWidth * 1.3
                numberLab.HorizontalAlignment = HorizontalAlignment.Center
                numberLab.Margin = New Thickness(colWidth / 5, colHeight * j, 0, 0)
                numberLab.ToolTip = strToolTipin
                Me.Canvas.Children.Add(numberLab)

            ElseIf numbersColumn(j, 1) = mObjects.objID_GalacticCenter Then
                numberLab = New Controls.Label
                numberLab.FontSize = charWidth
                numberLab.Foreground = colorPlanets
                numberLab.Padding = New Thickness(1)
                numberLab.Content = mObjects.getObjectCharacter(numbersColumn(j, 1))
                numberLab.Height = charWidth * 1.3
                numberLab.Margin = New Thickness(colWidth / 10, colHeight * j, 0, 0)
                numberLab.HorizontalAlignment = HorizontalAlignment.Center
                numberLab.ToolTip = strToolTipin
                Me.Canvas.Children.Add(numberLab)

            Else
                ' Row symbols take colorPlanets as their brush and sit at the left edge.
                symbolVertical = New UCSymbol(mObjects.Ext2GraphicID(numbersColumn(j, 1)), colWidth, colHeight, mGrafikConf.AspektariumStrokeThickness, symbolPath, strToolTipin, 1, Brushes.Transparent, colorPlanets)
                symbolVertical.Margin = New Thickness(0, colHeight * j, 0, 0)
                symbolVertical.VerticalAlignment = VerticalAlignment.Top
                symbolVertical.HorizontalAlignment = HorizontalAlignment.Left
                Me.Canvas.Children.Add(symbolVertical)
            End If

            If symbolHorizontal IsNot Nothing Then
                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                    symbolHorizontal.SubInt1 = j + 100
                Else
                    symbolHorizontal.SubInt1 = j
                End If
            End If
            ' SubInt1 stores the row position without any offset.
            If symbolVertical IsNot Nothing Then
                symbolVertical.SubInt1 = j
            End If
        Next

        '' Symbols
        SymbolSize = CSng(Math.Min(colWidth, colHeight) * 0.9)                          ' 0.9 damit kreise nicht überlappen.
        ' Shrinks the symbol to leave room for the orb number. Example: a 50 x 40 cell gives 36,
        ' or 30.6 with numbers shown.
        If chkShowNumbers.IsChecked Then SymbolSize *= 0.85

        ' Positions, not IDs, are compared. A single chart visits only rows after the column
        ' position, so when both axes list the same objects each pair is drawn once and no object
        ' meets itself. Two-chart types visit every cell.
        For i = 1 To numbersRow(0)
            Dim imax = 1
            If isSingleChart(_Horoskop.HoroskopType) Then
                imax = i + 1
            End If
            For j = imax To numbersRow(1)
                processThisAspect(numbersColumn(i, 0), numbersColumn(j, 1), i, j)
            Next
        Next

        ' Legend
        If _isPrinting And Not isSingleChart(_Horoskop.HoroskopType) Then
            Call printLegend(colorPlanets, lastPosY)
        End If

        Me.Cursor = System.Windows.Input.Cursors.Arrow

    End Sub


    ' Überprüft ob ein Aspekt existiert
    ' ii,jj = ID der Objecte, cellx = Spalte in der Print, celly = Reihe im Print
    Private Sub processThisAspect(ii As Integer, jj As Integer, cellX As Integer, cellY As Integer)

        ' Looks up the aspect between object ii (column chart) and object jj (row chart). It skips
        ' the cell when there is none or the aspect type is inactive, then filters repeats against
        ' a reference chart. If the cell survives, it draws the aspect symbol at cell (cellX,
        ' cellY) with a tooltip, and optionally the orb and an applicative marker. It depends on
        ' colWidth, colHeight and SymbolSize from the current drawGraphic run.
        Dim AspektID As Integer
        Dim AspektIDRefHoroskop As Integer
        Dim index As Integer = 0
        Dim aspektDoubled As mObjects.clObjectAspects
        Dim sText As String
        Dim factorSymbolPosX As Single
        Dim horoscop1 As clHoroskop
        Dim horoscop2 As clHoroskop

        ' asp(1) holds the mirror point result and asp(0) the aspect. RadioButtonAspects only
        ' triggers a redraw; its state is not read here.
        If RadioButtonMirror.IsChecked Then index = 1
        horoscop1 = _Horoskop
        horoscop2 = _Horoskop
        ' The charts are chosen the same way drawGraphic chooses its column and row charts, which
        ' keeps each aspect in the cell whose headers name its objects.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            horoscop1 = _Horoskop.RefHoroskopList(0).RefHoroskop
            horoscop2 = _Horoskop.RefHoroskopList(1).RefHoroskop
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            horoscop2 = _Horoskop
            horoscop1 = _Horoskop.RefHoroskopList.Item(0).RefHoroskop
        End If

        Dim aspekt As mObjects.clObjectAspects = mAspekte.IsAspektExt(horoscop1, horoscop2, ii, jj, True)
        If aspekt Is Nothing Then Exit Sub
        AspektID = aspekt.asp(index).AspectType
        ' Type 0 means no aspect, and types the current global horoscope type does not enable are
        ' skipped too.
        If AspektID = 0 Or mAspekte.AspekteHoroskoptypActive(AspektID) = False Then Exit Sub

        ' Wiederholungen anzeigen
        If _Horoskop.RefHoroskopList.Count > 0 Then
            Dim itm = _Horoskop.RefHoroskopList.Item(_Horoskop.RefHoroskopIndexForAspektwiederholung)
            Dim itmRef As clHoroskop.sRefHoroskopItem
            If itm Is Nothing Then
                itmRef = Nothing
            Else
                itmRef = CType(itm, clHoroskop.sRefHoroskopItem)
            End If

            ' The global type is switched to the reference chart's type for the lookup and
            ' restored after the activity check, so the following cells are again judged by this
            ' chart's type.
            Dim refHoroskopType = mAspekte.AspekteGetHoroskoptype
            Call mAspekte.AspekteSetHoroskoptyp(itmRef.RefHoroskop.HoroskopType)
            aspektDoubled = mAspekte.IsAspektExt(itmRef.RefHoroskop, itmRef.RefHoroskop, ii, jj, True)
            If aspektDoubled IsNot Nothing Then
                AspektIDRefHoroskop = aspektDoubled.asp(index).AspectType
            Else
                AspektIDRefHoroskop = 0
            End If
            ' If the first order finds nothing, the reference lookup is repeated with the two IDs
            ' swapped before it is treated as absent.
            If AspektIDRefHoroskop = 0 Then
                aspektDoubled = mAspekte.IsAspektExt(itmRef.RefHoroskop, itmRef.RefHoroskop, jj, ii, True)
                If aspektDoubled IsNot Nothing Then
                    AspektIDRefHoroskop = aspektDoubled.asp(index).AspectType
                Else
                    AspektIDRefHoroskop = 0
                End If
            End If

            ' Activity is checked with the reference type passed explicitly, while the global type
            ' is still switched.
            Dim refAspektActive As Boolean = mAspekte.AspekteHoroskoptypActive(AspektIDRefHoroskop, itmRef.RefHoroskop.HoroskopType)
            Call mAspekte.AspekteSetHoroskoptyp(refHoroskopType)

            If Not mAspekte.CheckAspektWiederholung(AspektID, AspektIDRefHoroskop, refAspektActive) Then
                ' bereits im Haupthoroskop dargestellt
                Exit Sub
            End If

        End If

        ' The image index is the aspect ID + 50; for example, ID 3 uses image 53. Aspects whose
        ' angle setting is 400 or 445 use images 103 and 104 instead.
        Dim imageIndex As Integer = AspektID + 50
        If mAspekte.AspekteHoroskoptypWinkel(AspektID) = 400 Then imageIndex = 103
        If mAspekte.AspekteHoroskoptypWinkel(AspektID) = 445 Then imageIndex = 104

        ' Draw an aspect
        Dim symbolAspect As New UCSymbol(imageIndex, SymbolSize, SymbolSize, mGrafikConf.AspektariumStrokeThickness, "", "", 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.ColorAspekt(AspektID)))
        symbolAspect.Margin = New Thickness(colWidth * cellX, colHeight * cellY, 0, 0)
        symbolAspect.VerticalAlignment = VerticalAlignment.Top
        symbolAspect.HorizontalAlignment = HorizontalAlignment.Left
        symbolAspect.SubInt1 = ii
        symbolAspect.SubInt2 = jj

        ' Tooltip text: aspect name, both object names and the formatted orb, with the applicative
        ' text appended when it applies.
        sText = mAspekte.AspektName(AspektID) & " " & mObjects.getName(ii) & " " & mObjects.getName(jj) & " (" & mAspekte.OrbisGrad2String(aspekt.asp(index).Orbis, False) & ")"
        If aspekt.asp(index).Applikativ Then sText = sText & "; " & mTexts.Txt(mTexts.eTxt.Applicative)
        symbolAspect.ToolTip = sText
        Me.Canvas.Children.Add(symbolAspect)

        ' The orb label goes below and to the right of the symbol's center. Showing it also pushes
        ' the applicative marker further right (factor 0.95 instead of 0.87).
        If chkShowNumbers.IsChecked Then

            Dim numberLab As Controls.Label
            numberLab = New Controls.Label
            numberLab.Margin = New Thickness(colWidth * cellX + SymbolSize / 1.9, colHeight * cellY + SymbolSize * 0.8, 0, 0)
            numberLab.Padding = New Thickness(0)
            numberLab.VerticalAlignment = VerticalAlignment.Top
            numberLab.HorizontalAlignment = HorizontalAlignment.Left
            numberLab.FontSize = Math.Min(colWidth, colHeight) * 0.3
            numberLab.Content = mAspekte.OrbisGrad2String(aspekt.asp(index).Orbis, True)
            numberLab.Foreground = Brushes.Black
            Me.Canvas.Children.Add(numberLab)

            factorSymbolPosX = 0.95
        Else
            factorSymbolPosX = 0.87
        End If

        ' Marks applicative aspects with "a" to the right of the symbol, slightly above the cell
        ' top. Example: with SymbolSize 36 and no numbers, the offset is 31.3 right and 3.6 up.
        If aspekt.asp(index).Applikativ Then
            Dim numberLab As Controls.Label
            numberLab = New Controls.Label
            numberLab.Margin = New Thickness(colWidth * cellX + SymbolSize * factorSymbolPosX, colHeight * cellY - SymbolSize * 0.1, 0, 0)
            numberLab.Padding = New Thickness(0)
            numberLab.VerticalAlignment = VerticalAlignment.Top
            numberLab.HorizontalAlignment = HorizontalAlignment.Left
            numberLab.FontSize = Math.Min(colWidth, colHeight) * 0.35
            numberLab.Content = "a"
            numberLab.Foreground = Brushes.Black
            Me.Canvas.Children.Add(numberLab)
        End If

    End Sub


    ''' <summary>
    ''' When pDraw is False it clears the header texts. Otherwise it writes the title and, for
    ''' located charts, a date/time line and a place line, then sizes the header controls. Only
    ''' Loaded calls it, always with True.
    ''' </summary>
    Private Sub drawHeader(pDraw As Boolean, pWidth As Single, pHeight As Single)

        Const cProc As String = "UCAspekteExt\drawHeader"
        Dim maxLines As Integer = mObjects.maxObjectExtended


        If Not pDraw Then
            Me.TextBlockHeader.Text = ""
            Me.LabHeader1.Content = ""
            Me.LabHeader2.Content = ""
            Exit Sub
        End If


        ' SternenUhr charts show only the type string; the others add the name, with "#" removed
        ' from the last name.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Then
            Me.TextBlockHeader.Text = _Horoskop.HoroskopTypeStr
        Else
            Me.TextBlockHeader.Text = _Horoskop.HoroskopTypeStr + ": " + _Horoskop.FirstName + " " + _Horoskop.LastName.Replace("#", "")
        End If

        ' Daten anzeigen
        Try
            ' Komposit charts and charts with OrtID 0 get no date or place lines. A failing lookup
            ' inside is logged, and the header widths are still set afterwards.
            If Not _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit And _Horoskop.OrtItem.OrtID <> 0 Then

                Dim aktLand As New mCountry.LandItem
                Dim aktOrt As New mLocation.OrtItem
                Dim tzItem As New mTimezone.TimeZoneItem
                aktOrt = _Horoskop.OrtItem

                ' The time zone short name is looked up from the place's offset, and the country
                ' from its code.
                Call mTimezone.TimezoneGetOffset(aktOrt.TimezoneOffset, tzItem)
                Call mCountry.CountryGetCode(aktOrt.CountryCode, aktLand)

                Me.LabHeader1.Content = _Horoskop.DateTime.StrDate(True, False)
                If _Horoskop.DateTime.vorChr Then Me.LabHeader1.Content += " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                ' Hours are unpadded while minutes and seconds use two digits, for example
                ' "9:05:07", followed by the zone short name.
                Me.LabHeader1.Content += "  " & Format(_Horoskop.DateTime.Hour, "#0") & ":" & Format(_Horoskop.DateTime.Minute, "00") & ":" & Format(_Horoskop.DateTime.Second, "00") & " " & tzItem.ShortName
                If _Horoskop.DateTime.Sommerzeit > 0 Then Me.LabHeader1.Content += " " & mTexts.Txt(mTexts.eTxt.DiaDaylightSavingShort)

                ' Combin charts show coordinates instead of the place name. The absolute value is
                ' formatted and the sign picks the label: negative longitude gets DiaOst,
                ' otherwise DiaWest, and positive latitude gets DiaNorth, otherwise DiaSouth.
                If _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Combin Then

                    ' The place line is written only when a country name was found. The "country;
                    ' " prefix is added only when that name is non-empty.
                    If aktLand.Name IsNot Nothing Then
                        If aktLand.Name.Length > 0 Then Me.LabHeader2.Content = aktLand.Name & "; "
                        Me.LabHeader2.Content += aktOrt.Name
                    End If
                Else
                    Dim str As String = mOrte.GradMinuteString(Math.Abs(aktOrt.Laenge))
                    If aktOrt.Laenge < 0 Then
                        str += " " & mTexts.Txt(mTexts.eTxt.DiaOst)
                    Else
                        str += " " & mTexts.Txt(mTexts.eTxt.DiaWest)
                    End If
                    str += "; " & mOrte.GradMinuteString(Math.Abs(aktOrt.Breite))
                    If aktOrt.Breite > 0 Then
                        str += " " & mTexts.Txt(mTexts.eTxt.DiaNorth)
                    Else
                        str += " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
                    End If
                    Me.LabHeader2.Content = str
                End If
            End If

        Catch ex As Exception
            mDebug.Logfile(cProc, "Read Ort/Land exception " & ex.Message, 1)
        End Try

        ' The title leaves room for two close-button widths and is never narrower than 10.
        Me.TextBlockHeader.Width = Math.Max(pWidth - comClose.Width * 2, 10)
        Me.LabHeader1.Width = pWidth / 2
        Me.LabHeader2.Width = pWidth / 2

    End Sub

    ''' <summary>
    ''' Writes two captions below the grid: the column chart's title, then the row chart's title in
    ''' the row label color. Here numbersRow holds a Y position, not a count.
    ''' </summary>
    Private Sub printLegend(ColorPlanetenSenkrecht As Brush, pHeight As Single)

        Dim pTitelWaagrecht As String
        Dim pTitelSenkrecht As String
        Dim numbersRow As Integer
        Dim lblCaptionVerti As Controls.Label

        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            pTitelWaagrecht = mTexts.Txt(mTexts.eTxt.Horizontal) + ": " + mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.RefHoroskopList.Item(0).RefHoroskop.HoroskopType) + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.LastName
            pTitelSenkrecht = mTexts.Txt(mTexts.eTxt.Vertikal) & ": " & mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType) & " " & _Horoskop.FirstName & " " & _Horoskop.LastName
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            pTitelWaagrecht = mTexts.Txt(mTexts.eTxt.Horizontal) + ": " + mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.RefHoroskopList.Item(0).RefHoroskop.HoroskopType) + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(0).RefHoroskop.LastName
            pTitelSenkrecht = mTexts.Txt(mTexts.eTxt.Vertikal) + ": " + mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.RefHoroskopList.Item(1).RefHoroskop.HoroskopType) + " " + _Horoskop.RefHoroskopList.Item(1).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList.Item(1).RefHoroskop.LastName
        End If

        ' The Integer position rounds the Single values. Example: pHeight 520 puts the first
        ' caption at 530; its height is 15.4, so the second caption goes at 530 + 16.94, rounded
        ' to 547.
        numbersRow = pHeight + 10
        lblCaptionVerti = New Controls.Label
        lblCaptionVerti.FontSize = 11
        lblCaptionVerti.Padding = New Thickness(1)
        lblCaptionVerti.Content = pTitelWaagrecht
        lblCaptionVerti.Height = lblCaptionVerti.FontSize * 1.4
        lblCaptionVerti.HorizontalAlignment = HorizontalAlignment.Left
        lblCaptionVerti.Margin = New Thickness(0, numbersRow, 0, 0)
        Me.Canvas.Children.Add(lblCaptionVerti)

        ' One empty line
        numbersRow += lblCaptionVerti.Height * 1.1


        lblCaptionVerti = New Controls.Label
        lblCaptionVerti.FontSize = 11
        lblCaptionVerti.Foreground = ColorPlanetenSenkrecht
        lblCaptionVerti.Padding = New Thickness(1)
        lblCaptionVerti.Content = pTitelSenkrecht
        lblCaptionVerti.Height = lblCaptionVerti.FontSize * 1.4
        lblCaptionVerti.Margin = New Thickness(0, numbersRow, 0, 0)
        lblCaptionVerti.HorizontalAlignment = HorizontalAlignment.Left
        Me.Canvas.Children.Add(lblCaptionVerti)

    End Sub


    ''' <summary>
    ''' True for the chart types drawn from one chart. It decides the compact layout, the triangular
    ''' cell loop, house handling on the row axis and whether a legend is printed.
    ''' </summary>
    Private Function isSingleChart(pHoroskopTyp As Integer) As Boolean

        Select Case pHoroskopTyp
            Case clHoroskop.eHoroskopType.Radix,
                 clHoroskop.eHoroskopType.Radix,
                 clHoroskop.eHoroskopType.Harmonic,
                 clHoroskop.eHoroskopType.Komposit,
                 clHoroskop.eHoroskopType.Solar,
                 clHoroskop.eHoroskopType.Lunar,
                 clHoroskop.eHoroskopType.SternenUhr
                 Return True
            Case Else
                Return False
        End Select

    End Function


#Region "Events"


    ''' <summary>
    ''' The only place the Close event is raised.
    ''' </summary>
    Private Sub comClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles comClose.Click
        RaiseEvent Close()
    End Sub

    ''' <summary>
    ''' Each option click rebuilds only the grid; the header stays as drawn at Loaded.
    ''' </summary>
    Private Sub chkArabic_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkArabic.Click
        Call redraw()
    End Sub

    Private Sub chkGalacticCenter_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkGalacticCenter.Click
        Call redraw()
    End Sub

    Private Sub chkHouses_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkHouses.Click
        Call redraw()
    End Sub

    Private Sub chkHousesTra_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkHousesTra.Click
        Call redraw()
    End Sub

    Private Sub chkPlanetoids_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkPlanetoids.Click
        Call redraw()
    End Sub

    Private Sub RadioButtonAspects_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RadioButtonAspects.Click
        Call redraw()
    End Sub

    Private Sub RadioButtonMirror_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RadioButtonMirror.Click
        Call redraw()
    End Sub

    Private Sub chkShowNumbers_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkShowNumbers.Click
        Call redraw()
    End Sub


    ''' <summary>
    ''' Called first by both constructors. The Radix title set here for Group1 remains only when the
    ''' constructor's branches do not replace it.
    ''' </summary>
    Friend Sub InitLanguage()

        Me.comClose.ToolTip = mTexts.Txt(mTexts.eTxt.DiaClose)
        Me.Group1.Header = mTexts.STxt(mTexts.eTxt.HoroskopType, clHoroskop.eHoroskopType.Radix)
        Me.chkHouses.Content = mTexts.Txt(mTexts.eTxt.DiaHouses)
        Me.chkPlanetoids.Content = mTexts.Txt(mTexts.eTxt.DiaPlanetoids)
        Me.chkArabic.Content = mTexts.Txt(mTexts.eTxt.DiaArabPoints)
        Me.chkGalacticCenter.Content = mTexts.Txt(mTexts.eTxt.DiaGalacticCenter)
        Me.chkHousesTra.Content = mTexts.Txt(mTexts.eTxt.DiaHouses)
        Me.chkShowNumbers.Content = mTexts.Txt(mTexts.eTxt.DiaGraphicGradeBeschriften)
        Me.RadioButtonAspects.Content = mTexts.Txt(mTexts.eTxt.DiaAspekte)
        Me.RadioButtonMirror.Content = mTexts.Txt(mTexts.eTxt.DiaSpiegelpunkte)

    End Sub

#End Region


End Class
