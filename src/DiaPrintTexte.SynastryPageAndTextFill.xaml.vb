' Builds the printed page content for the print dialog. It draws the synastry data page that
' compares two reference charts, the page header line and the footer, and provides helpers that
' turn XAML or RTF text into sized RichTextBox controls on the current page. Layout advances a
' shared vertical cursor, _ActY. Each block is filled, placed at _ActY plus the left print border
' scaled by sc(), and added to _PageHoroskop, and _ActY then moves past the block's returned
' height. When text is taller than allowed, the fill helpers place a first part, call NewPage and
' go on with the rest, so the height a caller receives belongs only to the last part.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Imports Aquarius3.mGrafikConf

#End Region

Partial Public Class DiaPrintTexte
  Inherits System.Windows.Window

#Region "private VAriables"


  ' Jahresvorschau für jeweils Planeten, Aspekte, Heurekas

#End Region
#Region "controls"

#End Region
#Region "synastrie"
  ''' <summary>
  ''' Lays out the synastry data page from top to bottom. It draws a centred title, then a
  ''' three-column table with chart A's values right-aligned on the left, labels centred and chart
  ''' B's values left-aligned on the right. A house-system line follows, then planet data for each
  ''' chart on either side of a square aspect grid. With fewer than two entries in RefHoroskopList
  ''' it only logs and draws nothing.
  ''' </summary>
  Private Sub DrawSynastriedatenPage()

    mDebug.Logfile("DiaPrintTexte\DrawSynastriedatenPage", "------ Start", 2)
    If _Horoskop.RefHoroskopList.Count < 2 Then mDebug.Logfile("DiaPrintTexte\DrawSynastriedatenPage", "error, less than 2 ref-charts for synastry", 1) : Exit Sub

    Dim pHoroskopA As clHoroskop = _Horoskop.RefHoroskopList.Item(0).RefHoroskop
    Dim pHoroskopB As clHoroskop = _Horoskop.RefHoroskopList.Item(1).RefHoroskop

    Dim pTx As String
    Dim pRTBox As New RichTextBox
    Dim pMaxTextHeight As Single
    Dim pTextHeight As Single
    Dim pMinHeight As Single = 300
    ' Side column width is chosen so that two side columns fit around the middle square. Example:
    ' with _PrintableWidth 700 the width is (700 - 300) / 2 - 20 = 180, stored as an Integer.
    Dim pTextWidth As Integer = (_PrintableWidth - pMinHeight) / 2 - 20

    ' 1. Teil -------------------------------------------------------------------------
    pTx = "<FlowDocument><Paragraph TextAlignment=""Center""><Span FontSize=""18"">" & Txt(eTxt.ChartData) & "</Span></Paragraph>"
    _ActY += 20
    ' The title may use the full printable height, and this value is reused unchanged for the data
    ' table below.
    pMaxTextHeight = _PrintableHeight
    ' Every block here passes its markup through CharEncode before FillDocumentInTextbox parses it
    ' as XAML.
    pTx = mRTFManipulate.CharEncode(pTx)
    pRTBox = New RichTextBox
    pTextHeight = FillDocumentInTextbox(pRTBox, pTx, _PrintableWidth, pMaxTextHeight)
    pRTBox.Margin = New Thickness(ZoPrintBorderLeft * sc(), _ActY, 0, 0)
    pRTBox.BorderThickness = New Thickness(0)
    _PageHoroskop.Children.Add(pRTBox)

    ' The cursor moves past the measured title plus 15 units of spacing, so the table starts below
    ' it.
    _ActY += pTextHeight + 15

    pTx = "<FlowDocument>"
    ' The middle column holds the centred labels and is a fixed 320 wide, while the side columns
    ' use the computed width.
    pTx = pTx & "<Table><Table.Columns> " &
              "<TableColumn Width=""" & pTextWidth.ToString & """/> " &
              "<TableColumn Width=""320""/> " &
              "<TableColumn Width=""" & pTextWidth.ToString & """/>" &
          "</Table.Columns><TableRowGroup>"

    ' The name row removes '#' from last names, as the header line does. The [FontDATA] marker is
    ' left for SetStyles, which FillDocumentInTextbox runs on the text before parsing.
    pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right""><Span[FontDATA]><Bold>" _
              & pHoroskopA.FirstName.Trim & " " & pHoroskopA.LastName.Trim.Replace("#", "") _
              & "</Bold></Span></Paragraph></TableCell><TableCell/>" _
              & "<TableCell><Paragraph TextAlignment=""Left""><Span[FontDATA]><Bold>" _
              & pHoroskopB.FirstName.Trim & " " & pHoroskopB.LastName.Trim.Replace("#", "") _
              & "</Bold></Span></Paragraph></TableCell><TableCell/></TableRow>"

    Dim pOrtStr As String = ""
    ' If a lookup or formatting step throws, the exception is logged and the table is still closed
    ' and drawn with the rows appended so far.
    Try
      Dim pOrtA As New OrtItem
      Dim pTimezoneA As New TimeZoneItem
      Dim pCountryA As New LandItem
      Dim pOrtB As New OrtItem
      Dim pTimezoneB As New TimeZoneItem
      Dim pCountryB As New LandItem

      ' Each lookup fills the fresh item passed to it. The location found by the chart's location
      ' ID supplies the timezone offset and country code used by the next two lookups, so the
      ' three calls must stay in this order.
      OrtGetID(pHoroskopA.OrtItem.OrtID, pOrtA)
      TimezoneGetOffset(pOrtA.TimezoneOffset, pTimezoneA)
      CountryGetCode(pOrtA.CountryCode, pCountryA)

      OrtGetID(pHoroskopB.OrtItem.OrtID, pOrtB)
      TimezoneGetOffset(pOrtB.TimezoneOffset, pTimezoneB)
      CountryGetCode(pOrtB.CountryCode, pCountryB)

      ' Dates print with the day unpadded, a two-digit month and a four-digit year. Example: day
      ' 5, month 3, year 987 gives "5.03.0987".
      pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right"">" _
                & Format(pHoroskopA.DateTime.Day, "#0") & "." _
                & Format(pHoroskopA.DateTime.Month, "00") & "." _
                & Format(pHoroskopA.DateTime.Year, "0000")
      ' Dates before Christ get the localized BC suffix after the year.
      If pHoroskopA.DateTime.vorChr Then pTx = pTx & " " & Txt(eTxt.DiaBC)
      pTx = pTx & "</Paragraph></TableCell>" _
                 & "<TableCell><Paragraph TextAlignment=""Center""><Bold>" & Txt(eTxt.BirthDate) & "</Bold></Paragraph></TableCell>" _
                 & "<TableCell><Paragraph TextAlignment=""Left"">" _
                 & Format(pHoroskopB.DateTime.Day, "#0") & "." _
                 & Format(pHoroskopB.DateTime.Month, "00") & "." _
                 & Format(pHoroskopB.DateTime.Year, "0000")
      If pHoroskopB.DateTime.vorChr Then pTx = pTx & " " & Txt(eTxt.DiaBC)
      pTx = pTx & "</Paragraph></TableCell></TableRow>"

      ' Times print with the hour unpadded and minutes and seconds as two digits. Example: 9, 5, 7
      ' gives "9:05:07".
      pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right"">" _
                & Format(pHoroskopA.DateTime.Hour, "#0") & ":" _
                & Format(pHoroskopA.DateTime.Minute, "00") & ":" _
                & Format(pHoroskopA.DateTime.Second, "00")
      pTx = pTx & "</Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Center""><Bold>" & Txt(eTxt.BirthTime) & "</Bold></Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Left"">" _
               & Format(pHoroskopB.DateTime.Hour, "#0") & ":" _
               & Format(pHoroskopB.DateTime.Minute, "00") & ":" _
               & Format(pHoroskopB.DateTime.Second, "00")
      pTx = pTx & "</Paragraph></TableCell></TableRow>"

      pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right"">" & pTimezoneA.ShortName
      pTx = pTx & "</Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Center""><Bold>" & Txt(eTxt.DiaTimezone) & "</Bold></Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Left"">" & pTimezoneB.ShortName & "</Paragraph></TableCell></TableRow>"

      ' An empty row separates the date and time rows from the location rows.
      pTx = pTx & "<TableRow><TableCell> </TableCell></TableRow>"

      pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right"">" & pOrtA.Name
      pTx = pTx & "</Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Center""><Bold>" & Txt(eTxt.Location) & "</Bold></Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Left"">" & pOrtB.Name & "</Paragraph></TableCell></TableRow>"
      pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right"">" & pCountryA.Name
      pTx = pTx & "</Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Center""><Bold>" & Txt(eTxt.DiaCountry) & "</Bold></Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Left"">" & pCountryB.Name & "</Paragraph></TableCell></TableRow>"
      ' Longitude prints as the degree-minute text of its absolute value plus a direction word.
      ' Negative values are labelled east, and zero or positive values west. Example: -13.5 gives
      ' the text for 13.5 followed by the east label.
      pOrtStr = GradMinuteString(Math.Abs(pOrtA.Laenge))
      If pOrtA.Laenge < 0 Then pOrtStr = pOrtStr & " " & Txt(eTxt.DiaOst) Else pOrtStr = pOrtStr & " " & Txt(eTxt.DiaWest)
      pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right"">" & pOrtStr
      pTx = pTx & "</Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Center""><Bold>" & Txt(eTxt.GeoLongitude) & "</Bold></Paragraph></TableCell>"
      pOrtStr = GradMinuteString(Math.Abs(pOrtB.Laenge))
      If pOrtB.Laenge < 0 Then pOrtStr = pOrtStr & " " & Txt(eTxt.DiaOst) Else pOrtStr = pOrtStr & " " & Txt(eTxt.DiaWest)
      pTx = pTx & "<TableCell><Paragraph TextAlignment=""Left"">" & pOrtStr & "</Paragraph></TableCell></TableRow>"
      ' Latitude follows the same pattern: negative values are labelled south, and zero or
      ' positive values north.
      pOrtStr = GradMinuteString(Math.Abs(pOrtA.Breite))
      If pOrtA.Breite < 0 Then pOrtStr = pOrtStr & " " & Txt(eTxt.DiaSouth) Else pOrtStr = pOrtStr & " " & Txt(eTxt.DiaNorth)
      pTx = pTx & "<TableRow><TableCell><Paragraph TextAlignment=""Right"">" & pOrtStr
      pTx = pTx & "</Paragraph></TableCell>" _
               & "<TableCell><Paragraph TextAlignment=""Center""><Bold>" & Txt(eTxt.GeoLatitude) & "</Bold></Paragraph></TableCell>"
      pOrtStr = GradMinuteString(Math.Abs(pOrtB.Breite))
      If pOrtB.Breite < 0 Then pOrtStr = pOrtStr & " " & Txt(eTxt.DiaSouth) Else pOrtStr = pOrtStr & " " & Txt(eTxt.DiaNorth)
      pTx = pTx & "<TableCell><Paragraph TextAlignment=""Left"">" & pOrtStr & "</Paragraph></TableCell></TableRow>"
    Catch ex As Exception
      mDebug.Logfile("DiaPrintTexte\DrawSynastriedatenPage", "ExceptionA " & ex.Message, 1)
    End Try

    ' The table and document are closed outside the Try, so the markup is completed even after an
    ' exception.
    pTx = pTx & "</TableRowGroup></Table>"
    pTx = pTx & "</FlowDocument>"
    pTx = mRTFManipulate.CharEncode(pTx)
    pRTBox = New RichTextBox
    ' This call still uses the height limit set for the title, the full printable height.
    pTextHeight = FillDocumentInTextbox(pRTBox, pTx, _PrintableWidth, pMaxTextHeight)
    pRTBox.Margin = New Thickness(ZoPrintBorderLeft * sc(), _ActY, 0, 0)
    pRTBox.BorderThickness = New Thickness(0)
    _PageHoroskop.Children.Add(pRTBox)

    _ActY += pTextHeight + 40

    ' The house system comes from chart A only. The sidereal line is added when the main chart's
    ' zodiac is not tropical, but the zodiac type it names is taken from chart A.
    pTx = "<FlowDocument><Paragraph>" & Txt(eTxt.DiaHouses) & ": " & houseSystemName(pHoroskopA.HouseSystem)
    If _Horoskop.Zodiac <> mTierkreis.eZodiac.Tropical Then
      pTx = pTx & "<LineBreak/>" & Txt(eTxt.DiaSiderisch) & " " & STxt(eTxt.ArrZodiacType, pHoroskopA.Zodiac)
    End If
    pTx = pTx & "</Paragraph></FlowDocument>"
    pMaxTextHeight = _PrintableHeight
    pTx = mRTFManipulate.CharEncode(pTx)
    pRTBox = New RichTextBox
    pTextHeight = FillDocumentInTextbox(pRTBox, pTx, _PrintableWidth, pMaxTextHeight)
    pRTBox.Margin = New Thickness(ZoPrintBorderLeft * sc(), _ActY, 0, 0)
    pRTBox.BorderThickness = New Thickness(0)
    _PageHoroskop.Children.Add(pRTBox)

    _ActY += pTextHeight + 30

    ' Planet blocks are (W - 300) / 2 - 10 wide, with the right one starting at (W + 300) / 2 +
    ' 10. Example W = 700: the left block spans 0 to 190, the grid 200 to 500 and the right block
    ' 510 to 700, each offset by the scaled left border.
    DrawPlanetenDaten(ZoPrintBorderLeft * sc(), (_PrintableWidth - pMinHeight) / 2 - 10, pMinHeight, pHoroskopA)
    DrawPlanetenDaten((_PrintableWidth + pMinHeight) / 2 + 10 + ZoPrintBorderLeft * sc(), (_PrintableWidth - pMinHeight) / 2 - 10, pMinHeight, pHoroskopB)

    ' The aspect grid is 300 by 300, built for the main chart, and centred horizontally at the
    ' current cursor height.
    Dim pAspektarium = New UCAspektarium(_Horoskop, pMinHeight, pMinHeight, True)
    pAspektarium.Margin = New Thickness(ZoPrintBorderLeft * sc() + (_PrintableWidth - pMinHeight) / 2, _ActY, 0, 0)
    _PageHoroskop.Children.Add(pAspektarium)
  End Sub
#End Region
  Private Sub DrawFooter()
    Dim pLabel As New Label
    pLabel.Content = "Aquarius 3 - Copyright 2010-2021 by al.soldabex - " & Seriennummer & " - www.horoscope-app.example"
    Dim pZusatz As String = textGetParameterStr(eTextParameter.textCopyright, activeText(), 0, "")

    pLabel.Content += pZusatz

    pLabel.FontSize = 9
    pLabel.Padding = New Thickness(1)
    pLabel.Width = _PrintableWidth
    pLabel.Height = 15
    pLabel.HorizontalAlignment = Windows.HorizontalAlignment.Center
    pLabel.VerticalAlignment = VerticalAlignment.Top
    ' The top edge sits at the printable height plus the scaled top border, directly under the
    ' text area that the other blocks fill.
    pLabel.Margin = New Thickness(ZoPrintBorderLeft * sc(), _PrintableHeight + ZoPrintBorderTop * sc(), 0, 0)

    pLabel.BorderThickness = New Thickness(0, 2, 0, 0)
    pLabel.BorderBrush = System.Windows.Media.Brushes.Black
    _PageHoroskop.Children.Add(pLabel)
  End Sub

  ''' <summary>
  ''' Draws the header as two full-width boxes, each 50 high, at the same position. The first holds
  ''' a left-aligned title and the second a right-aligned page number. The backgrounds are
  ''' transparent so both texts show, and the second box's bottom border draws the rule under the
  ''' whole header.
  ''' </summary>
  Private Sub DrawHeaderLine()
    Dim pTx As String
    Dim pRTBox As New RichTextBox
    Dim pTextHeight As Single
    Dim vDateTime As New clDateTime

    ' In annual-preview mode the title names the start month and year, the end month and year, and
    ' the person. Otherwise it is the chart type name followed by the person.
    If _Jahresvorschau Then
      pTx = mRTFManipulate.CharEncode(Txt(eTxt.Jahresvorschau) & " " & vDateTime.GetMonthname(_JahresvorschauMonatStart, False) & " " & _JahresvorschauJahrStart & " " & Txt(eTxt.DiaTo) & " " _
        & vDateTime.GetMonthname(_JahresvorschauMonatEnde, False) & " " & _JahresvorschauJahrEnde & " " & Txt(eTxt.DiaFor) & " " _
        & _Horoskop.FirstName & " " & _Horoskop.LastName.Replace("#", ""))
    Else
      pTx = mRTFManipulate.CharEncode(_Horoskop.HoroskopType.ToString & " " _
          & _Horoskop.FirstName & " " & _Horoskop.LastName.Replace("#", ""))
    End If

    'zeile 1
    pTx = "<FlowDocument><Paragraph TextAlignment=""Left""[FontHEADERLINE]>" & pTx & "</Paragraph></FlowDocument>"
    ' A fixed size makes FillDocumentInTextbox set the height to 50 and return it without
    ' measuring or splitting.
    pTextHeight = FillDocumentInTextbox(pRTBox, pTx, _PrintableWidth, 50, True)
    pRTBox.Margin = New Thickness(ZoPrintBorderLeft * sc(), _ActY, 0, 0)
    pRTBox.BorderThickness = New Thickness(0, 0, 0, 0)
    pRTBox.BorderBrush = System.Windows.Media.Brushes.Black
    pRTBox.Background = System.Windows.Media.Brushes.Transparent
    _PageHoroskop.Children.Add(pRTBox)

    pRTBox = New RichTextBox
    pTx = "<FlowDocument><Paragraph TextAlignment=""Right""[FontHEADERLINE]>" & Txt(eTxt.Page) & " " & _Seite & "</Paragraph></FlowDocument>"
    pTextHeight = FillDocumentInTextbox(pRTBox, pTx, _PrintableWidth, 50, True)
    pRTBox.Margin = New Thickness(ZoPrintBorderLeft * sc(), _ActY, 0, 0)
    pRTBox.BorderThickness = New Thickness(0, 0, 0, 2)
    pRTBox.BorderBrush = System.Windows.Media.Brushes.Black
    pRTBox.Background = System.Windows.Media.Brushes.Transparent
    _PageHoroskop.Children.Add(pRTBox)

    ' pTextHeight is the fixed 50, so the cursor always moves down 70 after the header.
    _ActY += pTextHeight + 20
  End Sub
#Region "Text"
#Region "fill textfields"

  ''' <summary>
  ''' Parses FlowDocument markup into pRTBox at pWidth and returns the measured height of the last
  ''' part it produced. If the text is taller than pMaxHeight, it searches backward for a cut point,
  ''' places the first part on the current page, calls NewPage and continues with the rest at full
  ''' printable height. The caller positions the box returned through ByRef. Empty text, a parse
  ''' error or more than 20 passes return 0.
  ''' </summary>
  Private Function FillDocumentInTextbox(ByRef pRTBox As RichTextBox, ByVal pTx As String, ByVal pWidth As Single, ByVal pMaxHeight As Single, Optional ByVal pFixedSize As Boolean = False) As Double
    'returns height of text in textbox
    Dim pFlag As Boolean
    Dim pHelp As String = ""
    Dim pPageHeight As Size = New Size(0, 0)
    Dim j As Integer
    Dim pTx2 As String
    Dim pPrefix As String
    'During Printing a page - the markup-language gets defective  - so the text-parts are concatenated again

    If pTx.Length = 0 Then Return 0
    'on blocksatz-check - use different flow-document-header
    If CheckBoxBlocksatz.IsChecked Then pPrefix = "<FlowDocument IsOptimalParagraphEnabled=""True"" TextAlignment=""Justify"">" Else pPrefix = "<FlowDocument>"

    ' The pass counter limits the split loop below.
    j = 0
    ' Empty paragraphs and any opening tag are removed, so exactly one opening tag is put in
    ' front. Example: a caller's "<FlowDocument>" becomes the justify header when the Blocksatz
    ' box is checked.
    pTx = pTx.Replace("<Paragraph></Paragraph>", "")
    pTx = pTx.Replace("<FlowDocument>", "")
    pTx = pTx.Replace(pPrefix, "")
    pTx = pPrefix & pTx
    pTx2 = pTx
    ' Each pass normalises pTx2 again, with one opening tag at the start and one closing tag at
    ' the end, because cut parts lose their closing tag.
    Do Until pFlag
      pTx2 = pTx2.Replace("<FlowDocument>", "")
      pTx2 = pTx2.Replace(pPrefix, "")
      pTx2 = pPrefix & pTx2
      pTx2 = pTx2.Replace("</FlowDocument>", "")
      pTx2 = pTx2 & "</FlowDocument>"
      'Fill text to Document
      Dim pDoc As New FlowDocument
      ' ASCII encoding turns every character above 127 into '?', so the markup must arrive with
      ' such characters already encoded.
      Dim pStream As New System.IO.MemoryStream(System.Text.Encoding.ASCII.GetBytes(SetStyles(pTx2)))
      Dim pPc As New System.Windows.Markup.ParserContext
      Try
        ' The WPF presentation namespace is the default, so bare element names such as Paragraph
        ' and Table resolve.
        pPc.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")
        pPc.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")
        ' TryCast gives Nothing when the parsed root is not a FlowDocument.
        pDoc = TryCast(System.Windows.Markup.XamlReader.Load(pStream, pPc), FlowDocument)
      Catch ex As Exception
        mDebug.Logfile("DiaPrintTexte\FillDocumentInTextbox", "Exception in XAML parse: " & ex.Message, 1)
        MessageBox.Show("DiaPrintTexte\FillDocumentInTextbox: " & ex.Message)
        Return 0
      End Try

      ' After a cut the box is set to Nothing, so the next part gets a fresh box while the placed
      ' box stays on its page.
      If pRTBox Is Nothing Then pRTBox = New RichTextBox
      pRTBox.Foreground = Brushes.Black
      pRTBox.Width = pWidth
      pRTBox.BorderThickness = New Thickness(0)
      pRTBox.Document = pDoc


      ' A fixed-size box is neither measured nor split, so text taller than pMaxHeight is not
      ' carried to a new page.
      If pFixedSize Then
        pRTBox.Height = pMaxHeight
        Return pMaxHeight
      End If

      'measure size
      pRTBox.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
      ' Measuring with unlimited space at the set width gives the height the whole content needs.
      pPageHeight = pRTBox.DesiredSize
      'safety..
      If pPageHeight.Height > pMaxHeight Then
        ' The search walks back from 45 characters before the end and stops above index 180, so
        ' the first part keeps at least 181 characters. Both tags are exactly 12 characters long.
        ' Example: a 1000-character part starts checking at index 955.
        Dim k As Integer = pTx2.Length - 45
        Dim pf2 As Boolean = False
        Do While Not pf2 And k > 180
          If pTx2.Substring(k, 12) = "<LineBreak/>" Or pTx2.Substring(k, 12) = "</Paragraph>" Then
            pf2 = True
          Else
            k = k - 1
          End If
        Loop
        ' With no cut point, the current part is retried on a new page with full page height.
        If Not pf2 Then
          ' Without a cut point, the whole current text is retried on a new page. This repeats
          ' until it fits or the pass limit is reached.
          NewPage(ePageFormat.A4Portrait, False, False)
          pMaxHeight = _PrintableHeight
          pTx2 = pTx
          pHelp = ""
          pRTBox = Nothing
        Else
          ' The remainder is taken from pTx at the cut and starts with the found tag, and the
          ' first part is closed with "</Paragraph>". The next pass measures the shorter first
          ' part and cuts further back if it is still too tall.
          pHelp = pTx.Substring(k)
          pTx2 = pTx2.Substring(0, k) & "</Paragraph>"
          pRTBox = Nothing
        End If
      Else
        ' The first part fits and a remainder is waiting. The first part is placed at the cursor,
        ' a new page begins, and the remainder is wrapped in a plain paragraph. pTx is replaced so
        ' that later cuts index into the remainder.
        If pHelp.Length > 0 Then
          pRTBox.Margin = New Thickness(ZoPrintBorderLeft * sc(), _ActY, 0, 0)
          _PageHoroskop.Children.Add(pRTBox)
          NewPage(ePageFormat.A4Portrait, False, False)
          pMaxHeight = _PrintableHeight
          'allein um die attribute nicht zu vergessen... <Paragraph TextAlignment="Center">
          pTx2 = "<Paragraph>" & pHelp
          pTx = pPrefix & pTx2
          pHelp = ""
          pRTBox = Nothing
        Else
          ' The text fits and nothing remains, so the loop ends with pPageHeight holding this
          ' part's height.
          pFlag = True
        End If
      End If
      j = j + 1
      ' After 21 passes the method gives up, shows a message, logs it and returns 0.
      If j > 20 Then MessageBox.Show("Notausgang", "DiaPrintTexte\FillDocumentInTextbox") : mDebug.Logfile("DiaPrintTexte\FillDocumentInTextbox", "Emergency exit", 0) : Return 0

    Loop
    Return pPageHeight.Height
  End Function
  ''' <summary>
  ''' Performs the same split-and-continue loop for RTF text. It first applies the font size from
  ''' the selected ComboFontsize tag and, if checked, justification. Each continuation is rebuilt as
  ''' the original RTF header plus the formatting in effect at the cut plus the remaining text, so
  ''' every part is a complete RTF document.
  ''' </summary>
  Private Function FillRTFDocumentInTextbox(ByRef pRTBox As RichTextBox, ByVal pTx As String, ByVal pWidth As Single, ByVal pMaxHeight As Single, Optional ByVal pFixedSize As Boolean = False) As Double
    'returns height of text in textbox
    Dim pFlag As Boolean
    Dim pHelp As String = ""
    Dim pPageHeight As Size = New Size(0, 0)
    Dim j As Integer
    Dim pTx2 As String
    Dim pRTFHeader As String
    Dim pRTFFollowLines As String = ""
    'During Printing a page - the markup-language gets defective  - so the text-parts are concatenated again

    If pTx.Length = 0 Then Return 0

    'set fontsize for combobox-selection
    pTx = mRTFManipulate.setFontSize(pTx, ComboFontsize.SelectedItem.tag)

    'on blocksatz-check - use justify-commando
    If CheckBoxBlocksatz.IsChecked Then pTx = mRTFManipulate.setJustify(pTx)

    ' The header is taken once from the full text and reused for every continuation.
    pRTFHeader = mRTFManipulate.getRTFHeader(pTx)

    j = 0
    pTx2 = pTx
    Do Until pFlag
      If pRTBox Is Nothing Then pRTBox = New RichTextBox
      pRTBox.Foreground = Brushes.Black
      pRTBox.Width = pWidth
      pRTBox.BorderThickness = New Thickness(0)
      pTx2 = mRTFManipulate.trimRTF(pTx2)
      fillRTFStringInRTBox(pRTBox, pTx2)

      If pFixedSize Then
        pRTBox.Height = pMaxHeight
        Return pMaxHeight
      End If

      'measure size
      pRTBox.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
      pPageHeight = pRTBox.DesiredSize
      'safety..
      If pPageHeight.Height > pMaxHeight Then
        Dim k As Integer = pTx2.Length - 20
        ' The split position is searched in the full current text, starting 20 characters before
        ' the end of the current part.
        k = mRTFManipulate.searchSplitPosition(pTx, k, False)

        ' A cut is used only if it lies more than 200 characters past the header. Otherwise the
        ' whole text moves to a new page.
        If k > pRTFHeader.Length + 200 Then
          ' The formatting active at the cut is carried over, so the remainder keeps its font and
          ' paragraph settings.
          pRTFFollowLines = mRTFManipulate.getActualFormatting(pTx, k)
          pHelp = pTx.Substring(k).TrimStart(" ")
          ' The first part is closed with "}" to end its RTF group.
          pTx2 = pTx.Substring(0, k) & "}"
          pRTBox = Nothing
        Else
          NewPage(ePageFormat.A4Portrait, False, False)
          pMaxHeight = _PrintableHeight
          pTx2 = pTx
          pHelp = ""
          pRTBox = Nothing
        End If

      Else
        If pHelp.Length > 0 Then
          pRTBox.Margin = New Thickness(ZoPrintBorderLeft * sc(), _ActY, 0, 0)
          _PageHoroskop.Children.Add(pRTBox)
          NewPage(ePageFormat.A4Portrait, False, False)
          pMaxHeight = _PrintableHeight
          'allein um die attribute nicht zu vergessen... <Paragraph TextAlignment="Center">
          pTx2 = pRTFHeader & pRTFFollowLines & pHelp
          pTx = pTx2
          pHelp = ""
          pRTBox = Nothing
        Else
          pFlag = True
        End If
      End If
      j = j + 1
      If j > 20 Then
        MessageBox.Show("Notausgang", "DiaPrintTexte\FillRTFDocumentInTextbox")
        mDebug.Logfile("DiaPrintTexte\FillRTFDocumentInTextbox", "Emergency exit", 0)
        Return 0
      End If
    Loop
    Return pPageHeight.Height
  End Function

  ''' <summary>
  ''' Loads an RTF string as UTF-8 bytes into a range spanning the whole document of the box,
  ''' replacing its content. A load error is shown in a message box and not rethrown.
  ''' </summary>
  Private Sub fillRTFStringInRTBox(ByVal pRTBox As RichTextBox, ByVal pRTFString As String)
    Dim encoding As New System.Text.UTF8Encoding()
    Dim m_bytesRtf() As Byte = encoding.GetBytes(pRTFString)
    Dim m_memRtf As New IO.MemoryStream(m_bytesRtf)
    Try
      Dim range As New TextRange(pRTBox.Document.ContentStart, pRTBox.Document.ContentEnd)
      range.Load(m_memRtf, System.Windows.DataFormats.Rtf)
    Catch ex As Exception
      MessageBox.Show(ex.Message, "UCTexte\RenderText")
    End Try
  End Sub


#End Region
#End Region
#Region "on change"

  ''' <summary>
  ''' Loads the configuration named by the selected label's tag, shows its print borders and stores
  ''' it as the printer configuration for the chart type. Once the window is loaded, it also redraws
  ''' the preview.
  ''' </summary>
  Private Sub ComboBoxSetting_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBoxSetting.SelectionChanged
    Dim pItem As Label = ComboBoxSetting.SelectedItem
    If pItem Is Nothing Then Exit Sub

    'textId für Einstellungen sichern 
    ConfigLoad(pItem.Tag)
    'textfelder füllen
    TextBoxPrnBorderLeft.Text = Format(ZoPrintBorderLeft, "##0.#")
    ' Borders are shown with at least one integer digit and at most one decimal.
    TextBoxPrnBorderTop.Text = Format(ZoPrintBorderTop, "##0.#")
    TextBoxPrnBorderRight.Text = Format(ZoPrintBorderRight, "##0.#")
    TextBoxPrnBorderBottom.Text = Format(ZoPrintBorderBottom, "##0.#")

    'Relokation wird genau so behandelt wie Radix
    Dim pHorotype As clHoroskop.eHoroskopType = _Horoskop.HoroskopType
    ' Relocation charts are stored under the Radix type, so both share one printer configuration.
    If pHorotype = clHoroskop.eHoroskopType.Relokation Then pHorotype = clHoroskop.eHoroskopType.Radix
    setDeviceConfigID(pHorotype, eDevices.Printer, ePresentations.Standard, pItem.Tag)
    'neu malen
    If _IsLoaded Then
      ' The viewer drops its old document before DrawAll rebuilds all pages with the new settings.
      DocumentViewerPrint.Document = Nothing
      DrawAll()
    End If
  End Sub

#End Region

End Class
