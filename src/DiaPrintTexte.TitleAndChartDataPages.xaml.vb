' Builds the opening pages of a printed horoscope report: a title page and a chart-data page. Each
' block is written as a XAML FlowDocument string, passed through mRTFManipulate.CharEncode, and
' laid out by FillDocumentInTextbox in a RichTextBox, which returns the height the text needs. The
' box is placed by its Margin at the scaled left border and at the running vertical cursor _ActY,
' then added to _PageHoroskop. The cursor only grows, so blocks must be built top to bottom, and
' each must be measured before _ActY moves on. Solar and Transit charts take the person's name and
' birth data from the first entry of RefHoroskopList.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents

Partial Public Class DiaPrintTexte
    Inherits System.Windows.Window


    ''' <summary>
    ''' Draws the title page. The heading depends on the horoscope type, an optional free text from
    ''' the dialog follows it, and _ActY is left below the heading.
    ''' </summary>
    Private Sub DrawTitlePageWithoutGrafik()
        mDebug.Logfile("DiaPrintTexte\DrawTitlePageWithoutGrafik", "------ Start", 2)

        Dim RTBUeberschrift As String
        Dim RTB As New RichTextBox

        Dim txtHeight As Single

        Dim PHBy As Single

        Dim Day As New clDateTime

        ' The heading may use the full printable height, because nothing has been placed on the
        ' page before it.
        PHBy = _PrintableHeight

        ' The branches are tested in order, so a Relokation, Solar or Transit chart gets its own
        ' heading even when _Jahresvorschau is set. A Radix chart uses the yearly-preview heading
        ' only when _Jahresvorschau is set.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix And Not _Jahresvorschau Then
            ' '#' characters are removed from the last name before it is printed. The same is done
            ' on every heading and name line in this file.
            RTBUeberschrift = "<FlowDocument>" _
                & "<Paragraph TextAlignment=""Center""><Span[FontTYPE_BIG]><Bold>" & mTexts.Txt(eTxt.RadixChart) & "</Bold></Span></Paragraph>" _
                & "<Paragraph TextAlignment=""Center"" [FontNAME_BIG]>" & mTexts.Txt(eTxt.DiaFor) & "<LineBreak/><LineBreak/><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph></FlowDocument>"

        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Then
            RTBUeberschrift = "<FlowDocument>" _
                & "<Paragraph TextAlignment=""Center""><Span[FontTYPE_BIG]><Bold>" & mTexts.Txt(eTxt.RelocationChart) & "</Bold></Span></Paragraph>" _
                & "<Paragraph TextAlignment=""Center"" [FontNAME_BIG]>" & mTexts.Txt(eTxt.DiaFor) & "<LineBreak/><LineBreak/><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph></FlowDocument>"

        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Then
            ' Solar and Transit require at least one entry in RefHoroskopList. The name comes from
            ' that reference chart, while the solar year comes from the solar chart's own
            ' DateTime.
            Dim Grundhoroskop As clHoroskop = _Horoskop.RefHoroskopList(0).RefHoroskop
            RTBUeberschrift = "<FlowDocument>" _
                & "<Paragraph TextAlignment=""Center""><Span[FontTYPE_BIG]><Bold>" & mTexts.Txt(eTxt.SolarChart) & "</Bold></Span></Paragraph>" _
                & "<Paragraph TextAlignment=""Center"" [FontNAME_BIG]>" & mTexts.Txt(eTxt.DiaFor) & "<LineBreak/><LineBreak/><Bold>" & Grundhoroskop.FirstName.Trim & " " & Grundhoroskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph>" _
                & "<Paragraph TextAlignment=""Center"" [FontNAME_BIG]>" & mTexts.Txt(eTxt.Solaryear) & "<LineBreak/><LineBreak/><Bold>" & (_Horoskop.DateTime.Year).ToString & "</Bold></Paragraph></FlowDocument>"
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            Dim Grundhoroskop As clHoroskop = _Horoskop.RefHoroskopList(0).RefHoroskop
            ' Starts empty, so if the lookup below throws, the heading is still built, with an
            ' empty date line.
            Dim TransitDate As String = ""
            Try
                Dim Ort As New mLocation.OrtItem
                Dim zone As New mTimezone.TimeZoneItem
                ' Fills Ort from the reference chart's location ID. Its timezone offset is then
                ' resolved to a zone, whose ShortName follows the time.
                mOrte.OrtGetID(Grundhoroskop.OrtItem.OrtID, Ort)

                mTimezone.TimezoneGetOffset(Ort.TimezoneOffset, zone)

                ' "#0" leaves the day unpadded, while month and year are zero-padded. For example,
                ' day 5, month 3, year 812 gives "5.03.0812".
                TransitDate = Format(Grundhoroskop.DateTime.Day, "#0") + "." + Format(Grundhoroskop.DateTime.Month, "00") + "." + Format(Grundhoroskop.DateTime.Year, "0000")

                If Grundhoroskop.DateTime.vorChr Then
                    TransitDate = TransitDate & " " & mTexts.Txt(eTxt.DiaBC)
                End If

                ' Appends the time after two spaces, with the hour unpadded. For example, 9, 5 and
                ' 7 give "9:05:07", followed by the zone's short name.
                TransitDate = TransitDate & "  " + Format(Grundhoroskop.DateTime.Hour, "#0") + ":" + Format(Grundhoroskop.DateTime.Minute, "00") + ":" + Format(Grundhoroskop.DateTime.Second, "00") + " " + zone.ShortName

            Catch ex As Exception
                ' Only logged at level 1. The heading is still built from whatever TransitDate
                ' held when the exception occurred.
                mDebug.Logfile("DiaPrintTexte\DrawTitlePageWithoutGrafik", "ExceptionA " & ex.Message, 1)
            End Try


            RTBUeberschrift = "<FlowDocument>" _
            & "<Paragraph TextAlignment=""Center""><Span[FontTYPE_BIG]><Bold>" + mTexts.Txt(eTxt.Transits) + "</Bold></Span></Paragraph>" _
            & "<Paragraph TextAlignment=""Center"" [FontNAME_BIG]>" & mTexts.Txt(eTxt.DiaFor) & "<LineBreak/><LineBreak/><Bold>" & Grundhoroskop.FirstName.Trim & " " & Grundhoroskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph>" _
            & "<Paragraph TextAlignment=""Center"" [FontNAME_BIG]>Transitdatum<LineBreak/><LineBreak/><Bold>" & TransitDate & "</Bold></Paragraph></FlowDocument>"
        ElseIf _Jahresvorschau Then
            ' The yearly-preview heading shows the start and end month names from GetMonthname,
            ' with their years. It uses a fixed font size of 24 instead of a font token.
            RTBUeberschrift = "<FlowDocument>" _
                      & "<Paragraph TextAlignment=""Center""><Span[FontTYPE_BIG]><Bold>" & mTexts.Txt(eTxt.AstrologicJahresvorschau) & "<LineBreak/></Bold></Span>" _
                      & "<Span FontSize=""24"">" & Day.GetMonthname(_JahresvorschauMonatStart, False) & " " & _JahresvorschauJahrStart.ToString _
                      & " " & mTexts.Txt(eTxt.DiaTo) & " " & Day.GetMonthname(_JahresvorschauMonatEnde, False) & " " & _JahresvorschauJahrEnde.ToString & "</Span></Paragraph>" _
                      & "<Paragraph TextAlignment=""Center"" [FontNAME_BIG]>" _
                      & "für<LineBreak/><LineBreak/><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph></FlowDocument>"

        Else
            ' Any other type is logged and gets a generic heading. That heading has a chart label
            ' and the name, without the "DiaFor" line.
            mDebug.Logfile("DiaPrintTexte\DrawTitlePageWithoutGrafik", "nicht supporteter Horoskoptyp: " & _Horoskop.HoroskopType.ToString, 1)
            RTBUeberschrift = "<FlowDocument>" _
                & "<Paragraph TextAlignment=""Center""><Span[FontTYPE_BIG]>" & mTexts.Txt(eTxt.Chart) & "</Span></Paragraph><Paragraph TextAlignment=""Center""[FontNAME_BIG]><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph></FlowDocument>"

        End If

        ' Leaves 50 units above the heading.
        _ActY += 50

        'title

        RTBUeberschrift = mRTFManipulate.CharEncode(RTBUeberschrift)
        ' A fresh box is created for each block, because each box is added to the page as a
        ' separate child.
        RTB = New RichTextBox
        ' The returned height drives the cursor: it is added to _ActY below, so the next block
        ' starts under this one.
        txtHeight = FillDocumentInTextbox(RTB, RTBUeberschrift, _PrintableWidth, PHBy, False)

        ' Position comes from the margin alone. The left edge is the configured border scaled by
        ' sc, and the top edge is the current cursor.
        RTB.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
        RTB.BorderThickness = New Thickness(0)
        _PageHoroskop.Children.Add(RTB)
        _ActY += txtHeight
        ' Leaves 200 units between the heading and the optional extra text.
        _ActY += 200
        ' Cleared so that no box left over from an earlier run is reused. The call at 108 is given
        ' Nothing, and the code relies on it to supply the box.
        _ZusatzTextBox = Nothing
        If CheckBoxZusatztext.IsChecked Then
            Dim S As String
            If CheckBoxZusatztextCentered.IsChecked Then
                ' The font size is the Tag of the selected combo item. The user's text is inserted
                ' into the XAML exactly as typed.
                S = "<FlowDocument><Paragraph TextAlignment=""Center"" FontSize=""" & ComboZusatztextFontsize.SelectedItem.tag & """>" & TextBoxZusatztextInput.Text & "</Paragraph></FlowDocument>"
            Else
                S = "<FlowDocument><Paragraph FontSize=""" & ComboZusatztextFontsize.SelectedItem.tag & """>" & TextBoxZusatztextInput.Text & "</Paragraph></FlowDocument>"
            End If
            ' Line breaks are turned into LineBreak elements before CharEncode, so multi-line
            ' input keeps its lines.
            S = S.Replace(vbCrLf, "<LineBreak/>")

            ' The extra text may use only the height left below the cursor. For example, with a
            ' printable height of 1000 and _ActY at 400, 600 units remain.
            PHBy = _PrintableHeight - _ActY

            txtHeight = FillDocumentInTextbox(_ZusatzTextBox, mRTFManipulate.CharEncode(S), _PrintableWidth, PHBy, True)
            ' The box is placed and added only when the text produced a positive height.
            If txtHeight > 0 Then
                _ZusatzTextBox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
                _PageHoroskop.Children.Add(_ZusatzTextBox)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the chart-data page. It stacks a heading, the birth data table, an optional solar or
    ''' transit table, and the house and zodiac line. It ends with a row of the planet table, the
    ''' aspectarium and two side panels.
    ''' </summary>
    Private Sub DrawRadixdatenPage()
        Dim txtHeight As Single

        mDebug.Logfile("DiaPrintTexte\DrawRadixdatenPage", "------ Start", 2)

        ' A Synastrie chart has its own page layout, so this method hands off to it and draws
        ' nothing itself.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            DrawSynastriedatenPage()
            Return
        End If

        Dim Grundhoroskop As clHoroskop
        ' For Solar and Transit, the birth data shown is that of the reference chart. Every other
        ' type shows its own data.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            Grundhoroskop = _Horoskop.RefHoroskopList(0).RefHoroskop
        Else
            Grundhoroskop = _Horoskop
        End If
        Dim PHBy As Single

        Dim RTBText As String
        Dim RTB As New RichTextBox

        ' One width of 300 is shared by the planet table, the square aspectarium and the
        ' side-column calculations. Changing it moves the whole bottom row.
        Dim TabellenWidth As Single = 300

        RTBText = "<FlowDocument>" & "<Paragraph TextAlignment=""Center""><Span FontSize=""18"">" & mTexts.Txt(eTxt.ChartData) & "</Span></Paragraph>"
        ' Geburtsdaten
        _ActY += 20

        PHBy = _PrintableHeight
        RTBText = mRTFManipulate.CharEncode(RTBText)
        RTB = New RichTextBox
        txtHeight = FillDocumentInTextbox(RTB, RTBText, _PrintableWidth, PHBy, False)

        RTB.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
        RTB.BorderThickness = New Thickness(0)
        _PageHoroskop.Children.Add(RTB)
        ' Adds 15 units of gap after the page heading.
        _ActY += txtHeight + 15

        'Daten
        RTBText = "<FlowDocument><Paragraph TextAlignment=""Left""><Span[FontDATA]><Bold>" & Grundhoroskop.FirstName.Trim & " " & Grundhoroskop.LastName.Trim.Replace("#", "") & "</Bold></Span></Paragraph>"
        ' The table has two columns. The first is 150 wide and holds the bold labels; the second
        ' takes the rest.
        RTBText = RTBText & "<Table><Table.Columns><TableColumn Width=""150""/><TableColumn/></Table.Columns><TableRowGroup>"

        ' Reused to hold the formatted longitude, then the latitude string.
        Dim Strasse As String = ""
        ' If any lookup or formatting step throws, the rows added so far are kept. The table and
        ' document are still closed after the Catch.
        Try
            Dim Ort As New mLocation.OrtItem
            Dim zone As New mTimezone.TimeZoneItem
            Dim Land As New mCountry.LandItem
            mOrte.OrtGetID(Grundhoroskop.OrtItem.OrtID, Ort)

            mTimezone.TimezoneGetOffset(Ort.TimezoneOffset, zone)
            mCountry.CountryGetCode(Ort.CountryCode, Land)

            RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.BirthDate) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Format(Grundhoroskop.DateTime.Day, "#0") & "." & Format(Grundhoroskop.DateTime.Month, "00") & "." & Format(Grundhoroskop.DateTime.Year, "0000")
            If Grundhoroskop.DateTime.vorChr Then
                RTBText = RTBText & " " & mTexts.Txt(eTxt.DiaBC)
            End If
            RTBText = RTBText & "</Paragraph></TableCell></TableRow>"
            RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.BirthTime) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Format(Grundhoroskop.DateTime.Hour, "#0") & ":" & Format(Grundhoroskop.DateTime.Minute, "00") & ":" & Format(Grundhoroskop.DateTime.Second, "00")
            RTBText = RTBText & "</Paragraph></TableCell></TableRow>"
            RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.DiaTimezone) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & zone.ShortName
            RTBText = RTBText & "</Paragraph></TableCell></TableRow>"

            ' A row with an empty cell, used as a spacer between time data and place data.
            RTBText = RTBText & "<TableRow><TableCell> </TableCell></TableRow>"
            RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.Location) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Ort.Name & "</Paragraph></TableCell></TableRow>"
            RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.DiaCountry) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Land.Name & "</Paragraph></TableCell></TableRow>"

            ' Longitude is formatted from its absolute value. A negative value is labelled East,
            ' and zero or positive is labelled West. For example, -13.4 gives
            ' GradMinuteString(13.4) followed by the East text.
            Strasse = mOrte.GradMinuteString(Math.Abs(Ort.Laenge))
            If Ort.Laenge < 0 Then
                Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaOst)
            Else
                Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaWest)
            End If
            RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.GeoLongitude) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Strasse & "</Paragraph></TableCell></TableRow>"
            Strasse = mOrte.GradMinuteString(Math.Abs(Ort.Breite))
            ' Latitude above zero is labelled North, and zero or below is labelled South.
            If Ort.Breite > 0 Then
                Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaNorth)
            Else
                Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaSouth)
            End If
            RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.GeoLatitude) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Strasse & "</Paragraph></TableCell></TableRow>"

        Catch ex As Exception
            mDebug.Logfile("DiaPrintTexte\DrawRadixdatenPage", "ExceptionA " & ex.Message, 1)
        End Try

        RTBText = RTBText & "</TableRowGroup></Table>"
        RTBText = RTBText & "</FlowDocument>"

        RTBText = mRTFManipulate.CharEncode(RTBText)
        RTB = New RichTextBox
        ' PHBy still holds the full printable height set before the heading.
        txtHeight = FillDocumentInTextbox(RTB, RTBText, _PrintableWidth, PHBy, False)

        RTB.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
        RTB.BorderThickness = New Thickness(0)
        _PageHoroskop.Children.Add(RTB)
        _ActY += txtHeight + 20

        'solardaten
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Then
            Try
                RTBText = "<FlowDocument><Paragraph TextAlignment=""Center""><Span FontSize=""18"">" & mTexts.Txt(eTxt.ChartDataSolar) & "</Span></Paragraph>"

                Dim Ort As New mLocation.OrtItem
                Dim zone As New mTimezone.TimeZoneItem
                Dim Land As New mCountry.LandItem
                mOrte.OrtGetID(_Horoskop.OrtItem.OrtID, Ort)

                mTimezone.TimezoneGetOffset(Ort.TimezoneOffset, zone)
                mCountry.CountryGetCode(Ort.CountryCode, Land)

                RTBText = RTBText & "<Table><Table.Columns><TableColumn Width=""150""/><TableColumn/></Table.Columns><TableRowGroup>"

                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.Solaryear) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Format(_Horoskop.DateTime.Year, "#0") & "</Paragraph></TableCell></TableRow>"
                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.Solardate) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Format(_Horoskop.DateTime.Day, "#0") & "." & Format(_Horoskop.DateTime.Month, "00") & "." & Format(_Horoskop.DateTime.Year, "0000")
                If _Horoskop.DateTime.vorChr Then
                    RTBText = RTBText & " " & mTexts.Txt(eTxt.DiaBC)
                End If
                ' Date and time share one cell, separated by a spaced dash.
                RTBText = RTBText & "  -  " & Format(_Horoskop.DateTime.Hour, "#0") & ":" & Format(_Horoskop.DateTime.Minute, "00") & ":" & Format(_Horoskop.DateTime.Second, "00")
                RTBText = RTBText & "</Paragraph></TableCell></TableRow>"

                RTBText = RTBText & "<TableRow><TableCell> </TableCell></TableRow>"
                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.Location) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Ort.Name & "</Paragraph></TableCell></TableRow>"
                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.DiaCountry) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Land.Name & "</Paragraph></TableCell></TableRow>"

                Strasse = mOrte.GradMinuteString(Math.Abs(Ort.Laenge))
                If Ort.Laenge < 0 Then
                    Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaOst)
                Else
                    Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaWest)
                End If
                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.GeoLongitude) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Strasse & "</Paragraph></TableCell></TableRow>"
                Strasse = mOrte.GradMinuteString(Math.Abs(Ort.Breite))
                If Ort.Breite > 0 Then
                    Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaNorth)
                Else
                    Strasse = Strasse & " " & mTexts.Txt(eTxt.DiaSouth)
                End If
                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.GeoLatitude) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Strasse & "</Paragraph></TableCell></TableRow>"

                RTBText = RTBText & "</TableRowGroup></Table>"

                RTBText = RTBText & "</FlowDocument>"

                PHBy = _PrintableHeight

                RTBText = mRTFManipulate.CharEncode(RTBText)
                RTB = New RichTextBox
                txtHeight = FillDocumentInTextbox(RTB, RTBText, _PrintableWidth, PHBy, False)

                RTB.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
                RTB.BorderThickness = New Thickness(0)
                _PageHoroskop.Children.Add(RTB)
            Catch ex As Exception
                mDebug.Logfile("DiaPrintTexte\DrawRadixdatenPage", "ExceptionB " & ex.Message, 1)
            End Try
            ' The cursor advances even if the Try failed, by the value txtHeight last held.
            _ActY += txtHeight + 20
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            Try
                RTBText = "<FlowDocument><Paragraph TextAlignment=""Center""><Span FontSize=""18"">" & mTexts.Txt(eTxt.TransitData) & "</Span></Paragraph>"

                Dim Ort As New mLocation.OrtItem
                Dim zone As New mTimezone.TimeZoneItem
                Dim Land As New mCountry.LandItem
                mOrte.OrtGetID(_Horoskop.OrtItem.OrtID, Ort)

                mTimezone.TimezoneGetOffset(Ort.TimezoneOffset, zone)
                mCountry.CountryGetCode(Ort.CountryCode, Land)

                RTBText = RTBText & "<Table><Table.Columns><TableColumn Width=""150""/><TableColumn/></Table.Columns><TableRowGroup>"

                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.TransitDate) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Format(_Horoskop.DateTime.Day, "#0") & "." & Format(_Horoskop.DateTime.Month, "00") & "." & Format(_Horoskop.DateTime.Year, "0000")
                If _Horoskop.DateTime.vorChr Then
                    RTBText = RTBText & " " & mTexts.Txt(eTxt.DiaBC)
                End If
                RTBText = RTBText & "</Paragraph></TableCell></TableRow>"

                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.Transittime) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & Format(_Horoskop.DateTime.Hour, "#0") & ":" & Format(_Horoskop.DateTime.Minute, "00") & ":" & Format(_Horoskop.DateTime.Second, "00")
                RTBText = RTBText & "</Paragraph></TableCell></TableRow>"

                RTBText = RTBText & "<TableRow><TableCell><Paragraph><Bold>" & mTexts.Txt(eTxt.DiaTimezone) & "</Bold></Paragraph></TableCell><TableCell><Paragraph>" & zone.ShortName
                RTBText = RTBText & "</Paragraph></TableCell></TableRow>"

                RTBText = RTBText & "</TableRowGroup></Table>"

                RTBText = RTBText & "</FlowDocument>"

                PHBy = _PrintableHeight

                RTBText = mRTFManipulate.CharEncode(RTBText)
                RTB = New RichTextBox
                txtHeight = FillDocumentInTextbox(RTB, RTBText, _PrintableWidth, PHBy, False)

                RTB.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
                RTB.BorderThickness = New Thickness(0)
                _PageHoroskop.Children.Add(RTB)
            Catch ex As Exception
                mDebug.Logfile("DiaPrintTexte\DrawRadixdatenPage", "ExceptionC " & ex.Message, 1)
            End Try
            _ActY += txtHeight + 20

        End If

        ' The house system name is always shown. A second line with the sidereal zodiac type is
        ' added only when the zodiac is not Tropical. STxt picks that type from ArrZodiacType by
        ' the Zodiac value.
        RTBText = "<FlowDocument><Paragraph>" & mTexts.Txt(eTxt.DiaHouses) & ": " & mHouse.houseSystemName(_Horoskop.HouseSystem)
        If _Horoskop.Zodiac <> mTierkreis.eZodiac.Tropical Then
            RTBText = RTBText & "<LineBreak/>" & mTexts.Txt(eTxt.DiaSiderisch) & " " & mTexts.STxt(eTxt.ArrZodiacType, _Horoskop.Zodiac)
        End If
        RTBText = RTBText & "</Paragraph></FlowDocument>"

        PHBy = _PrintableHeight

        RTBText = mRTFManipulate.CharEncode(RTBText)
        RTB = New RichTextBox
        txtHeight = FillDocumentInTextbox(RTB, RTBText, _PrintableWidth, PHBy, False)

        RTB.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
        RTB.BorderThickness = New Thickness(0)

        _PageHoroskop.Children.Add(RTB)
        _ActY += txtHeight + 20

        ' The planet table fills the left column, (_PrintableWidth − TabellenWidth)/2 − 10 wide.
        ' For example, a printable width of 700 gives (700 − 300)/2 − 10 = 190.
        DrawPlanetenDaten(mGrafikConf.ZoPrintBorderLeft * sc, (_PrintableWidth - TabellenWidth) / 2 - 10, TabellenWidth, _Horoskop)

        ' The aspectarium is a TabellenWidth square. It is centred horizontally: with a width of
        ' 700 it sits at the border plus 200.
        Dim UCAsp As New UCAspektarium(_Horoskop, TabellenWidth, TabellenWidth, True)

        UCAsp.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc + (_PrintableWidth - TabellenWidth) / 2, _ActY, 0, 0)
        _PageHoroskop.Children.Add(UCAsp)

        ' The right column starts at (_PrintableWidth + TabellenWidth)/2 + 10 past the border,
        ' which is 510 for a width of 700. The card, 70 high, is aligned to the square's bottom at
        ' _ActY + 230. The element distribution fills the space above it, 300 − 70 − 5 = 225 high
        ' from _ActY. _ActY is not advanced after this row.
        Dim VKH As Single = 70
        DrawVisitenkarte((_PrintableWidth - TabellenWidth) / 2 - 10, VKH, (_PrintableWidth + TabellenWidth) / 2 + 10 + mGrafikConf.ZoPrintBorderLeft * sc, _ActY + TabellenWidth - VKH)
        DrawElementverteilung((_PrintableWidth - TabellenWidth) / 2 - 10, TabellenWidth - VKH - 5, (_PrintableWidth + TabellenWidth) / 2 + 10 + mGrafikConf.ZoPrintBorderLeft * sc, _ActY)
    End Sub
End Class
