' Draws a framed bar chart of the horoscope's weightings onto _PageHoroskop, and fills in the
' dialog's localized captions. DrawElementverteilung builds one Grid, adds a title, row labels and
' bars for elements, Kreuze, polarities and optionally quadrants, then places the grid on the page
' at X,Y. Each bar comes from EleRectangle, which turns a percentage into a width inside one
' column of width Ele. The bar values are shares of the totals that _Horoskop keeps at index 0 of
' its weighting arrays. CheckBoxFrontpage_Click links the two front page checkboxes, and
' InitLanguage takes every caption and tooltip from mTexts.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class DiaPrintTexte
    Inherits System.Windows.Window

    ''' <summary>
    ''' Lays out rows in units of LineHeight and up to three bar columns of width Ele. For example,
    ''' pHeight 336 gives LineHeight 20, and pWidth 370 gives Ele 100.
    ''' </summary>
    Private Sub DrawElementverteilung(ByVal pWidth As Single, ByVal pHeight As Single, ByVal X As Single, ByVal Y As Single)

        mDebug.Logfile("DiaPrintTexte/DrawElementverteilung", "----- Start", 2)

        Dim LeftGrid As New Grid
        ' Dividing by 16.8 leaves room for all rows. With LineHeight 20, the fourth quadrant row
        ' starts at 20*14.5+10 = 300 and ends at 320, inside a height of 336.
        Dim LineHeight As Single = pHeight / 16.8
        Dim Ele, GewMain As Single
        Dim LabY As Single
        ' Horizontal is the number of column passes. It is 1 for the sign column only, or 3 for
        ' sign, house and sum. It depends on _Horoskop.HouseSystem, which can differ from the
        ' house system used for the quadrants further down.
        Dim Horizontal As Integer = 1
        Dim HouseSystem As Integer

        '---- rechnen ---
        If _Horoskop.HouseSystem >= 0 Then
            Horizontal = 3
        End If

        '---- Brush liste indizieren ----
        Dim BrushElemente(4) As SolidColorBrush
        Dim BrushKreuze(3) As SolidColorBrush
        Dim BrushPolaritaeten(2) As SolidColorBrush

        BrushElemente(1) = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        BrushElemente(2) = New SolidColorBrush(mGrafikConf.ColorZOFillErde)
        BrushElemente(3) = New SolidColorBrush(mGrafikConf.ColorZOFillLuft)
        BrushElemente(4) = New SolidColorBrush(mGrafikConf.ColorZOFillWasser)

        BrushKreuze(1) = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        BrushKreuze(2) = New SolidColorBrush(mGrafikConf.ColorZOFillErde)
        BrushKreuze(3) = New SolidColorBrush(mGrafikConf.ColorZOFillLuft)

        BrushPolaritaeten(1) = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        BrushPolaritaeten(2) = New SolidColorBrush(mGrafikConf.ColorZOFillWasser)

        '---- Legende -----------------
        Ele = (pWidth - 70) / 3

        ' Math.Max keeps the grid at least 1 wide when pWidth is zero or negative.
        LeftGrid.Width = Math.Max(pWidth, 1)
        LeftGrid.Height = pHeight

        ' The frame rectangle has no size of its own, so it stretches over the whole grid and
        ' forms the border.
        Dim Rec As New Rectangle
        Rec.StrokeThickness = 1

        Rec.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        LeftGrid.Children.Add(Rec)

        '---- Titel -----------------
        Dim LabTitle As New Label
        LabTitle.Padding = New Thickness(0)
        LabTitle.Height = LineHeight
        LabTitle.FontSize = Int(11 * _FontSizeFactor)
        LabTitle.VerticalAlignment = VerticalAlignment.Top
        LabTitle.HorizontalAlignment = HorizontalAlignment.Left
        LabTitle.Content = mTexts.Txt(eTxt.Sign)
        ' The left offset scales with _FontSizeFactor so that the title stays over the first bar
        ' column, which starts at 70*_FontSizeFactor.
        LabTitle.Margin = New Thickness(55 * _FontSizeFactor, 5, 0, 0)
        LeftGrid.Children.Add(LabTitle)

        '--------- Titel ----------------
        If Horizontal > 1 Then            'Zeichen/Haus/Summe

            Dim LabHouse As New Label
            LabHouse.Padding = New Thickness(0)
            LabHouse.Height = LineHeight
            LabHouse.FontSize = Int(11 * _FontSizeFactor)
            LabHouse.VerticalAlignment = VerticalAlignment.Top
            LabHouse.HorizontalAlignment = HorizontalAlignment.Left
            LabHouse.Content = mTexts.Txt(eTxt.DiaHouse)
            ' The house and sum headers sit one and two column widths to the right, roughly over
            ' the bars drawn in pass 2 and pass 3.
            LabHouse.Margin = New Thickness(65 * _FontSizeFactor + Ele, 5, 0, 0)
            LeftGrid.Children.Add(LabHouse)

            Dim LabGes As New Label
            LabGes.Padding = New Thickness(0)
            LabGes.Height = LineHeight
            LabGes.FontSize = Int(11 * _FontSizeFactor)
            LabGes.VerticalAlignment = VerticalAlignment.Top
            LabGes.HorizontalAlignment = HorizontalAlignment.Left
            LabGes.Content = mTexts.Txt(eTxt.Sum)
            LabGes.Margin = New Thickness(60 * _FontSizeFactor + (Ele * 2), 5, 0, 0)
            LeftGrid.Children.Add(LabGes)

        End If 'horizontal > 1

        '---------- Elemente -------------------
        For iH As Integer = 1 To Horizontal
            For i1 As Integer = 1 To 4
                Dim Lab As New Label
                Lab.Padding = New Thickness(0)
                Lab.Height = LineHeight
                Lab.FontSize = Int(11 * _FontSizeFactor)
                Lab.VerticalAlignment = VerticalAlignment.Top
                Lab.HorizontalAlignment = HorizontalAlignment.Left
                Lab.Content = mTexts.STxt(eTxt.Elemente, i1)
                Lab.Margin = New Thickness(5, i1 * LineHeight + 10, 0, 0)
                LeftGrid.Children.Add(Lab)

                If iH = 1 Then
                    ' Index 0 holds the total, so GewMain is a percentage. For example, 3 of 12
                    ' gives 25, and with Ele 100 EleRectangle then draws a bar 22.5 wide.
                    GewMain = _Horoskop.GewZeichenElemente(i1) / _Horoskop.GewZeichenElemente(0) * 100
                    LabY = 70 * _FontSizeFactor
                ElseIf iH = 2 Then
                    GewMain = _Horoskop.GewHausElemente(i1) / _Horoskop.GewHausElemente(0) * 100
                    LabY = 70 * _FontSizeFactor + Ele
                Else
                    ' The sum column pools the sign and house weights before dividing, so it is
                    ' not the average of the two percentages. For example, 3/12 and 1/8 give 4/20
                    ' = 20%, not 18.75%.
                    GewMain = (_Horoskop.GewZeichenElemente(i1) + _Horoskop.GewHausElemente(i1)) / (_Horoskop.GewZeichenElemente(0) + _Horoskop.GewHausElemente(0)) * 100
                    LabY = 70 * _FontSizeFactor + (Ele * 2)
                End If

                ' Each bar uses the same top offset as its row label, so label and bar line up.
                LeftGrid.Children.Add(EleRectangle(Ele, GewMain, LineHeight, BrushElemente(i1), LabY, i1 * LineHeight + 10))

            Next i1
        Next iH

        '--------- Kreuzarten Balken ---------
        For iH As Integer = 1 To Horizontal
            For i1 As Integer = 1 To 3

                Dim Lab As New Label
                Lab.Padding = New Thickness(0)
                Lab.Height = LineHeight
                Lab.FontSize = Int(11 * _FontSizeFactor)
                Lab.VerticalAlignment = VerticalAlignment.Top
                Lab.HorizontalAlignment = HorizontalAlignment.Left
                Lab.Content = mTexts.STxt(eTxt.Kreuze, i1)
                ' Kreuze rows start 4.5 lines down, below the four element rows. With LineHeight
                ' 20, row 1 is at 20*4.5+20+10 = 120.
                Lab.Margin = New Thickness(5, LineHeight * 4.5 + i1 * LineHeight + 10, 0, 0)
                LeftGrid.Children.Add(Lab)

                If iH = 1 Then
                    GewMain = _Horoskop.GewZeichenKreuze(i1) / _Horoskop.GewZeichenKreuze(0) * 100
                    LabY = 70 * _FontSizeFactor
                ElseIf iH = 2 Then
                    GewMain = _Horoskop.GewHausKreuze(i1) / _Horoskop.GewHausKreuze(0) * 100
                    LabY = 70 * _FontSizeFactor + Ele
                Else
                    GewMain = (_Horoskop.GewZeichenKreuze(i1) + _Horoskop.GewHausKreuze(i1)) / (_Horoskop.GewZeichenKreuze(0) + _Horoskop.GewHausKreuze(0)) * 100
                    LabY = 70 * _FontSizeFactor + (Ele * 2)
                End If

                LeftGrid.Children.Add(EleRectangle(Ele, GewMain, LineHeight, BrushKreuze(i1), LabY, LineHeight * 4.5 + i1 * LineHeight + 10))
            Next
        Next iH

        '--------- Polaritäten ----------------
        For iH As Integer = 1 To Horizontal
            For i1 As Integer = 1 To 2

                Dim Lab As New Label
                Lab.Padding = New Thickness(0)
                Lab.Height = LineHeight
                Lab.FontSize = Int(11 * _FontSizeFactor)
                Lab.VerticalAlignment = VerticalAlignment.Top
                Lab.HorizontalAlignment = HorizontalAlignment.Left
                ' Row 1 is labelled Yang and row 2 Yin, matching indexes 1 and 2 of the polarity
                ' weight arrays and BrushPolaritaeten.
                If i1 = 1 Then
                    Lab.Content = mTexts.Txt(eTxt.Yang)
                Else
                    Lab.Content = mTexts.Txt(eTxt.Yin)
                End If
                ' Polarity rows start 8 lines down, after the three Kreuze rows.
                Lab.Margin = New Thickness(5, LineHeight * 8 + i1 * LineHeight + 10, 0, 0)
                LeftGrid.Children.Add(Lab)

                If iH = 1 Then
                    GewMain = _Horoskop.GewZeichenPolaritaeten(i1) / _Horoskop.GewZeichenPolaritaeten(0) * 100
                    LabY = 70 * _FontSizeFactor
                ElseIf iH = 2 Then
                    GewMain = _Horoskop.GewHausPolaritaeten(i1) / _Horoskop.GewHausPolaritaeten(0) * 100
                    LabY = 70 * _FontSizeFactor + Ele
                Else
                    GewMain = (_Horoskop.GewZeichenPolaritaeten(i1) + _Horoskop.GewHausPolaritaeten(i1)) / (_Horoskop.GewZeichenPolaritaeten(0) + _Horoskop.GewHausPolaritaeten(0)) * 100
                    LabY = 70 * _FontSizeFactor + (Ele * 2)
                End If

                LeftGrid.Children.Add(EleRectangle(Ele, GewMain, LineHeight, BrushPolaritaeten(i1), LabY, LineHeight * 8 + i1 * LineHeight + 10))

            Next
        Next iH

        '---------- Quadranten -------------------
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            HouseSystem = _Horoskop.RefHoroskopList(0).RefHoroskop.HouseSystem
        Else
            HouseSystem = _Horoskop.HouseSystem
        End If

        ' nur falls ein Haussystem ausgewählt wurde
        If HouseSystem >= 0 Then
            For i1 As Integer = 1 To 4

                Dim Lab As New Label
                Lab.Padding = New Thickness(0)
                Lab.Height = LineHeight
                Lab.FontSize = Int(11 * _FontSizeFactor)
                Lab.VerticalAlignment = VerticalAlignment.Top
                Lab.HorizontalAlignment = HorizontalAlignment.Left
                Lab.Content = mTexts.Txt(eTxt.Quadrant) & " " & i1
                Lab.Margin = New Thickness(5, LineHeight * 10.5 + i1 * LineHeight + 10, 0, 0)
                LeftGrid.Children.Add(Lab)

                ' Quadrants use sign weights only and are drawn in the first column, whatever
                ' Horizontal is. They all use the third element color.
                GewMain = _Horoskop.GewZeichenQuadranten(i1) / _Horoskop.GewZeichenQuadranten(0) * 100
                LabY = 70 * _FontSizeFactor
                LeftGrid.Children.Add(EleRectangle(Ele, GewMain, LineHeight, BrushElemente(3), LabY, LineHeight * 10.5 + i1 * LineHeight + 10))

            Next
        End If

        ' The grid is placed on the page through its margin, so X and Y are offsets from the
        ' top-left corner of _PageHoroskop.
        LeftGrid.Margin = New Thickness(X, Y, 0, 0)
        _PageHoroskop.Children.Add(LeftGrid)

        mDebug.Logfile("DiaPrintTexte/DrawElementverteilung", "------ Exit", 2)

    End Sub

    ''' <summary>
    ''' draws a rectangle
    ''' </summary>
    ''' <param name="pLen100">length representing 100%</param>
    ''' <param name="pValue">percentage of length 100%</param>
    Private Function EleRectangle(ByVal pLen100 As Single, ByVal pValue As Single, ByVal pHeight As Single, ByVal pFill As SolidColorBrush, ByVal pX As Single, ByVal pY As Single) As Rectangle


        ' The width is pValue percent of pLen100, scaled by 0.9 to leave a gap before the next
        ' column. For example, 100 and 100 give 90. Math.Max keeps a zero share visible as a bar 1
        ' wide.
        Dim Rec As New Rectangle With {
                .Width = Math.Max(pLen100 * pValue / 100 * 0.9, 1),
                .Height = pHeight,
                .StrokeThickness = 1,
                .Stroke = Brushes.Black,
                .Fill = pFill,
                .HorizontalAlignment = HorizontalAlignment.Left,
                .VerticalAlignment = VerticalAlignment.Top,
                .Margin = New Thickness(pX, pY, 0, 0)
            }

        Return Rec

    End Function


    ''' <summary>
    ''' The chart graphic option is available only while the front page option is selected.
    ''' </summary>
    Private Sub CheckBoxFrontpage_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxFrontpage.Click

        ' IsChecked is a nullable Boolean. In the indeterminate state the comparison yields
        ' Nothing, which If treats as false, so the Else branch runs and enables the graphic
        ' checkbox.
        If CheckBoxFrontpage.IsChecked = False Then
            CheckBoxFrontpageGrafik.IsEnabled = False
        Else
            CheckBoxFrontpageGrafik.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Copies localized texts from mTexts into the window title, labels, checkboxes, tooltips and
    ''' buttons. The named XAML controls must already exist, because each line assigns to one of
    ''' them.
    ''' </summary>
    Private Sub InitLanguage()

        Me.Title = mTexts.Txt(eTxt.Head_PrnTxt)
        labLayout.Content = mTexts.Txt(eTxt.DiaLayout)
        labTexttype.Content = mTexts.Txt(eTxt.DiaTexttype)

        labPageBorders.Content = mTexts.Txt(eTxt.DiaPageBorders)
        labTop.Content = mTexts.Txt(eTxt.DiaTop)
        labBottom.Content = mTexts.Txt(eTxt.DiaBottom)
        labLeft.Content = mTexts.Txt(eTxt.DiaLeft)
        labRight.Content = mTexts.Txt(eTxt.DiaRight)

        labAdditionalText.Content = mTexts.Txt(eTxt.DiaAdditionalText)
        CheckBoxZusatztext.Content = mTexts.Txt(eTxt.DiaAdditionalTextSelect)
        CheckBoxZusatztext.ToolTip = mTexts.Txt(eTxt.DiaAdditionalTextSelect_Tooltip)

        CheckBoxZusatztextCentered.Content = mTexts.Txt(eTxt.Centered)
        labFontsize.Content = mTexts.Txt(eTxt.Fontsize)

        labSettings.Content = mTexts.Txt(eTxt.DiaSettings)
        CheckBoxCoverpage.Content = mTexts.Txt(eTxt.DiaCoverpage)
        CheckBoxCoverpage.ToolTip = mTexts.Txt(eTxt.DiaCoverpage_Tooltip)
        CheckBoxFinalpage.Content = mTexts.Txt(eTxt.DiaFinalpage)
        CheckBoxFinalpage.ToolTip = mTexts.Txt(eTxt.DiaFinalpage_Tooltip)
        CheckBoxFrontpage.Content = mTexts.Txt(eTxt.Frontpage)
        CheckBoxFrontpage.ToolTip = mTexts.Txt(eTxt.DiaPrnTxtFrontpage_Tooltip)
        CheckBoxFrontpageGrafik.Content = mTexts.Txt(eTxt.Chartgraphic)
        CheckBoxFrontpageGrafik.ToolTip = mTexts.Txt(eTxt.DiaPrnTxtChartgraphic_Tooltip)
        CheckBoxRadixseite.Content = mTexts.Txt(eTxt.Radixdata)
        CheckBoxRadixseite.ToolTip = mTexts.Txt(eTxt.DiaPrnTxtRadixdata_Tooltip)
        CheckBoxPlanetHeader.Content = mTexts.Txt(eTxt.AddPlanetTitle)
        CheckBoxPlanetHeader.ToolTip = mTexts.Txt(eTxt.AddPlanetTitle_Tooltip)
        LabSchriftgrad.Content = mTexts.Txt(eTxt.Font)
        ComboFontsize.ToolTip = mTexts.Txt(eTxt.DiaPrnTxtFontsize_Tooltip)

        CheckBoxBlocksatz.Content = mTexts.Txt(eTxt.Blocksatz)
        CheckBoxBlocksatz.ToolTip = mTexts.Txt(eTxt.DiaPrnTxtBlocksatz_Tooltip)

        ' The group box takes its caption through Header, not Content, unlike the labels and
        ' checkboxes above.
        GrpJahresvorschau.Header = mTexts.Txt(eTxt.Jahresvorschau)
        labFrom.Content = mTexts.Txt(eTxt.From)

        comUpdate.Content = mTexts.Txt(eTxt.DiaUpdate)
        comPrint.Content = mTexts.Txt(eTxt.DiaPrint)
        comCancel.Content = mTexts.Txt(eTxt.DiaCancel)

    End Sub

End Class
