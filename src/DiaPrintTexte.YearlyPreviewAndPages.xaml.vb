' Builds the printed yearly transit preview and the title page as WPF FixedPages that are
' collected into a FixedDocument. DrawAllJahresvorschau computes a sorted transit list for a month
' range, then for each element fetches an RTF text, puts a "from–to" date line in front of it and
' places it in a RichTextBox at the running vertical position _ActY. NewPage hands the previous
' non-empty page to AddPage2Document, creates a fresh A4 page and resets _PrintableWidth,
' _PrintableHeight, _ActY and the page counter _Seite. sc() scales the border settings by 1% of
' the current page width, so it works only after _PageHoroskop has been created.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class DiaPrintTexte
    Inherits System.Windows.Window


    ''' <summary>
    ''' Zeichnet auf der neuen Druckseite die Jahresvorschau
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub DrawAllJahresvorschau()
        Dim TxtHeight As Single
        Dim TextboxHeight As Single
        Dim Txt As String = ""
        Dim TxtT As String
        Dim isEncrypted As Boolean = False
        Dim rtbTextbox As RichTextBox

        mDebug.Logfile("DiaPrintTexte\DrawAllJahresvorschau", "-------- Start", 2)

        ' Fortschrittsbalken anzeigen
        ProgressBarTexte.Value = 1

        '------ Transitliste holen ------------------------------------
        Dim transitHoroskop = New clHoroskop(clHoroskop.eHoroskopType.Transit)
        ' The transit horoscope gets _Horoskop as its sub-horoscope and takes over its house
        ' system.
        transitHoroskop.AddSubHoroskop(_Horoskop, False)
        transitHoroskop.HouseSystem = _Horoskop.HouseSystem

        Dim DatumAb As New clDateTime
        Dim DatumBis As New clDateTime

        ' Datum ab
        DatumAb.Year = _JahresvorschauJahrStart
        DatumAb.Month = _JahresvorschauMonatStart
        DatumAb.Day = 1
        DatumAb.CalcJD()

        ' Datum bis
        DatumBis.Year = _JahresvorschauJahrEnde
        DatumBis.Month = _JahresvorschauMonatEnde
        ' The range runs from day 1 of the start month to day 31 of the end month; both dates are
        ' turned into Julian days for the transit list.
        DatumBis.Day = 31
        DatumBis.CalcJD()

        ' Transitliste initialisieren und füllen
        Dim TrL As New clTransitList(DatumAb.JD, DatumBis.JD, transitHoroskop)

        ' Planets from objID_Mars through objID_Pluto are calculated, and the Moon ID is skipped
        ' if it falls within that range.
        For Planet1 = mObjects.objID_Mars To mObjects.objID_Pluto
            If Planet1 <> mObjects.objID_Mond Then
                TrL.CalculatePlanet(Planet1)
            End If
        Next
        ' The list is sorted before it is read. GetElement with True returns the first element and
        ' with False the next one, and it returns False when there are no more.
        TrL.Sort()


        ' Fortschrittsbalken anzeigen
        ProgressBarTexte.Maximum = TrL.Count
        Dim TrEle As clTransitList.TrListElement = Nothing
        Dim bo As Boolean = True
        bo = TrL.GetElement(TrEle, True)

        ' neue Seite anfangen
        NewPage(ePageFormat.A4Portrait, False, False)
        _ActY += 10

        ' Jede Transitkonstellation durchgehen
        Dim bHasPrinted As Boolean = False
        While bo
            ' Berechnung einer Konstellation
            If TrEle.ElementType = 0 Then
                DatumAb.JD = TrEle.JDBegin
                DatumAb.CalcCaldat()
                DatumBis.JD = TrEle.JDEnd
                DatumBis.CalcCaldat()

                ' TxtT is a minimal RTF document made of minRTFHeader, "from <date> to <date>" and
                ' a closing brace. It is joined in front of the database text.
                TxtT = mRTFManipulate.minRTFHeader & mTexts.txt(mTexts.eTxt.From) & " " & DatumAb.StrDate(True, False) & " " & mTexts.txt(mTexts.eTxt.DiaTo) & " " & DatumBis.StrDate(True, False) & "}"
                Txt = mDBTexte.textGetDocument(clHoroskop.eHoroskopType.Transit, mDBTexte.eTextCategory.PlanetinZeichen, TrEle.Planet1ID, TrEle.ValueID, CStr(0), isEncrypted)
                ' If the database has no text for this element, nothing is printed for it.
                If Txt.Length > 0 Then
                    Txt = mRTFManipulate.concatenateRTFDocuments(TxtT, Txt, False)

                    rtbTextbox = New RichTextBox
                    ' The box gets only the space left below _ActY. If the returned height is 0 or
                    ' less, the box is not added and _ActY stays unchanged.
                    TextboxHeight = _PrintableHeight - _ActY
                    TxtHeight = FillRTFDocumentInTextbox(rtbTextbox, Txt, _PrintableWidth, TextboxHeight, False)
                    If TxtHeight > 0 Then
                        ' The box is placed at the scaled left border and the current _ActY. _ActY
                        ' then moves down by the text height plus a 20-unit gap.
                        rtbTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(rtbTextbox)
                        _ActY += (TxtHeight + 20.0!)
                        bHasPrinted = True
                    End If

                End If
            End If

            ' eigenes Horoskop: nur wenn Häuser berechnet wurden
            If TrEle.ElementType = clTransitList.eElementType.PlanetInHaus AndAlso _Horoskop.HouseSystem >= 0 Then
                DatumAb.JD = TrEle.JDBegin
                DatumAb.CalcCaldat()
                DatumBis.JD = TrEle.JDEnd
                DatumBis.CalcCaldat()

                TxtT = mRTFManipulate.minRTFHeader & mTexts.txt(mTexts.eTxt.From) & " " & DatumAb.StrDate(True, False) & " " & mTexts.txt(mTexts.eTxt.DiaTo) & " " & DatumBis.StrDate(True, False) & "}"
                Txt = mDBTexte.textGetDocument(clHoroskop.eHoroskopType.Transit, mDBTexte.eTextCategory.PlanetinHaus, TrEle.Planet1ID, TrEle.ValueID, CStr(0), isEncrypted)
                If Txt.Length > 0 Then
                    Txt = mRTFManipulate.concatenateRTFDocuments(TxtT, Txt, False)

                    rtbTextbox = New RichTextBox
                    TextboxHeight = _PrintableHeight - _ActY
                    TxtHeight = FillRTFDocumentInTextbox(rtbTextbox, Txt, _PrintableWidth, TextboxHeight, False)
                    If TxtHeight > 0 Then
                        rtbTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(rtbTextbox)
                        _ActY += (TxtHeight + 20.0!)
                        bHasPrinted = True
                    End If

                End If
            End If

            ' Aspekt
            If TrEle.ElementType = clTransitList.eElementType.Aspekt And TrEle.JDExact > 0 Then
                DatumAb.JD = TrEle.JDBegin
                DatumAb.CalcCaldat()
                DatumBis.JD = TrEle.JDEnd
                DatumBis.CalcCaldat()

                TxtT = mRTFManipulate.minRTFHeader & mTexts.txt(mTexts.eTxt.From) & " " & DatumAb.StrDate(True, False) & " " & mTexts.txt(mTexts.eTxt.DiaTo) & " " & DatumBis.StrDate(True, False) & "}"
                Txt = mDBTexte.textGetDocument(clHoroskop.eHoroskopType.Transit, mDBTexte.eTextCategory.PlanetAspektPlanet, TrEle.Planet1ID, TrEle.Planet2ID, CStr(TrEle.ValueID), isEncrypted)
                If Txt.Length > 0 Then
                    ' ReplaceAspektTitel changes the text's title before the date line is put in
                    ' front of it.
                    Txt = ReplaceAspektTitel(Txt, TrEle.Planet1ID, TrEle.Planet2ID, TrEle.ValueID)
                    Txt = mRTFManipulate.concatenateRTFDocuments(TxtT, Txt, False)

                    rtbTextbox = New RichTextBox
                    TextboxHeight = _PrintableHeight - _ActY
                    TxtHeight = FillRTFDocumentInTextbox(rtbTextbox, Txt, _PrintableWidth, TextboxHeight, False)
                    If rtbTextbox IsNot Nothing And TxtHeight > 0 Then
                        rtbTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(rtbTextbox)
                        _ActY += (TxtHeight + 20.0!)
                        bHasPrinted = True
                    End If

                End If
            End If

            bo = TrL.GetElement(TrEle, False)
            ProgressBarTexte.Value += 1
            ' DoEvents handles pending window messages so that the progress bar repaints during
            ' the long loop.
            System.Windows.Forms.Application.DoEvents()
        End While

        ' Wenn keine Transitliste, dann keine Seite anzeigen. Es werden keinerlei Werte gezeichnet
        If Not bHasPrinted Then
            ' When no text was placed, the page is dropped and _Seite is lowered, which undoes the
            ' count added by NewPage. Because _PageHoroskop is Nothing, the next NewPage will not
            ' add the empty page.
            _PageHoroskop.Children.Clear()
            _PageHoroskop = Nothing
            _Seite -= 1
        End If

        mDebug.Logfile("DiaPrintTexte\DrawAllJahresvorschau", "-------- Exit", 2)
    End Sub


    ''' <summary>
    ''' Creates a new page and draws the header and footer unless they are turned off.
    ''' </summary>
    Private Sub NewPage(pOrientation As ePageFormat, Optional pNoHeader As Boolean = False, Optional pNoFooter As Boolean = False)
        ' Only a page that has content is added to the document, so a blank page is thrown away.
        If _PageHoroskop IsNot Nothing AndAlso _PageHoroskop.Children.Count > 0 Then
            AddPage2Document()
        End If

        _PageHoroskop = New FixedPage
        If pOrientation = ePageFormat.A4Landscape Then
            ' The sizes are WPF units of 1/96 inch: 793.76 × 1122.56 is A4, 210 × 297 mm, with the
            ' sides swapped for landscape.
            _PageHoroskop.Height = 793.76
            _PageHoroskop.Width = 1122.56
        Else
            _PageHoroskop.Width = 793.76
            _PageHoroskop.Height = 1122.56
        End If

        ' Druckbare Höhe und Breite errechnen
        _PrintableWidth = _PageHoroskop.Width - (mGrafikConf.ZoPrintBorderLeft + mGrafikConf.ZoPrintBorderRight) * sc()
        ' The top and bottom borders also use the width-based factor, so on a portrait page a
        ' border of 1 is 7.9376 units, not 1% of the height.
        _PrintableHeight = _PageHoroskop.Height - (mGrafikConf.ZoPrintBorderTop + mGrafikConf.ZoPrintBorderBottom) * sc()

        ' Startadresse für die Zeichnungen errechnen
        _ActY = mGrafikConf.ZoPrintBorderTop * sc()

        ' The counter goes up before the header and footer are drawn.
        _Seite += 1
        If pNoHeader = False Then DrawHeaderLine()
        If pNoFooter = False Then DrawFooter()
    End Sub


    ''' <summary>
    ''' Gives 7.9376 for portrait and 11.2256 for landscape. It needs _PageHoroskop to be set.
    ''' </summary>
    Private Function sc() As Single
        ' Skalierungsfaktor, entspricht 1% der Seitenbreite
        Return (_PageHoroskop.Width / 100)
    End Function


    Private Sub AddPage2Document()
        If _PageHoroskop IsNot Nothing Then
            Dim page As New PageContent()
            ' PageContent takes its FixedPage through IAddChild, and the wrapped page is then
            ' added to _Document.Pages.
            CType(page, System.Windows.Markup.IAddChild).AddChild(_PageHoroskop)
            _Document.Pages.Add(page)
        End If
    End Sub

    ''' <summary>
    ''' Zeichnet die Titelseite
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawTitlePage()
        ' Textbox vorbereiten
        Dim txb = New RichTextBox()

        ' Txt vorbereiten
        Dim Txt As String
        Txt = "<FlowDocument><Paragraph TextAlignment=""Center"">" _
            + "<Span[FontVNAME1]><Bold>" _
            + mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIDSet_Name, "") _
            + "</Bold><LineBreak/></Span>" _
            + "<Span[FontVNAME2]>" _
            + mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIDSet_Name, "") _
            + "</Span><LineBreak/>" _
            + "<Span[FontVADDRESS]>" _
            + mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 3, mParameter.eParameterID.ParIdSet_Address, "") _
            + "</Span><LineBreak/>" _
            + "</Paragraph></FlowDocument>"

        ' kodieren
        Txt = mRTFManipulate.CharEncode(Txt)

        ' gesamten Text in den Textblock eintragen
        Dim TxtHeight As Single
        Dim TextboxHeight As Single
        ' The title may use the full printable height and is placed at the current _ActY.
        TextboxHeight = _PrintableHeight
        TxtHeight = FillDocumentInTextbox(txb, Txt, _PrintableWidth, TextboxHeight, False)

        ' Textblock auf die Seite plazieren
        txb.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
        ' A 2-unit black bottom border draws a line under the title block.
        txb.BorderThickness = New Thickness(0, 0, 0, 2)
        txb.BorderBrush = Brushes.Black
        _PageHoroskop.Children.Add(txb)

        ' Abstand zur nächsten Zeile
        If CheckBoxFrontpageGrafik.IsChecked Then
            ' With the front-page graphic, the graphic starts right below the title; without it, a
            ' 120-unit gap comes before the rest of the title page.
            _ActY += (TxtHeight + 0.0!)
            DrawTitlePageWithGrafik()
        Else
            _ActY += (TxtHeight + 120.0!)
            DrawTitlePageWithoutGrafik()
        End If
    End Sub

End Class
