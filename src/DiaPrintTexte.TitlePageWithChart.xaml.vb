' Builds the title page of a printout on _PageHoroskop from three parts: a centred heading block,
' the chart graphic and an optional user text. The heading is put together as FlowDocument markup
' whose content depends on the chart type and on _Jahresvorschau. It then passes through
' mRTFManipulate.CharEncode, is laid out by FillDocumentInTextbox into a RichTextBox and is placed
' at the running vertical position _ActY, which then advances by the fitted height. The chart is
' not placed at _ActY: it sits at a fixed fraction of the printable height. The extra text starts
' at 88 % of that height.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class DiaPrintTexte
    Inherits Window


    ''' <summary>
    ''' Reads the chart in _Horoskop and the window's extra-text controls, and writes _ActY, _HG,
    ''' _ZusatzTextBox and mGrafikConf.GradeEinzeichnen.
    ''' </summary>
    Private Sub DrawTitlePageWithGrafik()
        Dim rtb As New RichTextBox
        Dim myHeight As Single
        Dim FittedHeight As Single
        Dim RTFText As String
        Dim msg As String
        Dim msgDate As String
        Dim DT As New clDateTime

        ' The heading box may use up to the full printable height; FillDocumentInTextbox reports
        ' how much it actually needs.
        myHeight = _PrintableHeight
        Dim ParButton As String = ""
        ' ParButton is used only by the Radix/Relocation branch as its heading; the Synastrie
        ' branch overwrites it.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Then
            ParButton = mTexts.Txt(mTexts.eTxt.RelocationChart)
        Else
            ParButton = mTexts.Txt(mTexts.eTxt.RadixChart)
        End If


        ' Branch order decides the heading. A Solar, Transit or Synastrie chart keeps its own
        ' heading even when _Jahresvorschau is set. The year-preview branch is reached for Radix
        ' or Relocation only when _Jahresvorschau is set, or for any other type that matches none
        ' of the earlier branches.
        If (_Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation) And Not _Jahresvorschau Then
            ' Bracketed tokens such as [FontTYPE] stay in the markup exactly as written and are
            ' passed on with it, and "#" characters are removed from the last name.
            RTFText = "<FlowDocument>" _
                                    & "<Paragraph TextAlignment=""Center""><Span[FontTYPE]><Bold>" & ParButton & "</Bold></Span></Paragraph>" _
                                    & "<Paragraph TextAlignment=""Center""[FontNAME]><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph>"

            msg = ""
            ' The data paragraph is opened before the Try and closed after it, so the markup stays
            ' well formed even when a lookup throws.
            RTFText = RTFText & "<Paragraph TextAlignment=""Center""[FontDATA]>"
            Try
                Dim myOrt As New mLocation.OrtItem
                Dim myTimezone As New mTimezone.TimeZoneItem
                Dim myCountry As New mCountry.LandItem

                ' Order matters: the timezone and country lookups read TimezoneOffset and
                ' CountryCode from the place record that the first call fills in.
                mOrte.OrtGetID(_Horoskop.OrtItem.OrtID, myOrt)
                mTimezone.TimezoneGetOffset(myOrt.TimezoneOffset, myTimezone)
                mCountry.CountryGetCode(myOrt.CountryCode, myCountry)
                msg = _Horoskop.DateTime.StrDate(True, False)
                If _Horoskop.DateTime.vorChr Then msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                ' Hours have no leading zero, while minutes and seconds have two digits, so 9 h 5
                ' min 7 s becomes "9:05:07" followed by the timezone's short name.
                msg = msg & "  " & Format(_Horoskop.DateTime.Hour, "#0") _
                                & ":" & Format(_Horoskop.DateTime.Minute, "00") _
                                & ":" & Format(_Horoskop.DateTime.Second, "00") _
                                & " " & myTimezone.ShortName

                RTFText = RTFText & msg & "<LineBreak/>"

                ' The coordinate is printed by its magnitude, and the sign picks the label: a
                ' negative longitude gets DiaOst, while zero or positive gets DiaWest.
                msg = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
                If myOrt.Laenge < 0 Then
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaOst)
                Else
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaWest)
                End If
                msg = msg & "; " & mOrte.GradMinuteString(Math.Abs(myOrt.Breite))
                ' Only a strictly positive latitude counts as north, so a latitude of exactly 0 is
                ' labelled DiaSouth.
                If myOrt.Breite > 0 Then
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaNorth)
                Else
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
                End If
                ' With a known country the line reads "Country; Place; coordinates". With an empty
                ' country name, the place name is left out as well.
                If myCountry.Name.Length > 0 Then msg = myCountry.Name & "; " & myOrt.Name & "; " & msg

            Catch ex As Exception
                ' Any failure is logged at level 1 and the page is still built; msg keeps whatever
                ' text it held when the exception occurred and is appended as it is.
                Call mDebug.Logfile("DiaPrintTexte\DrawTitlePage", "ExceptionA " & ex.Message, 1)
            End Try
            RTFText = RTFText & msg _
                              & "</Paragraph></FlowDocument>"
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Then

            ' The solar heading is not bold. The first data paragraph describes the solar chart
            ' itself, and a second, smaller paragraph describes its base radix.
            RTFText = "<FlowDocument>" _
                                  & "<Paragraph TextAlignment=""Center""><Span[FontTYPE]>" & mTexts.Txt(mTexts.eTxt.SolarChart) & "</Span></Paragraph>" _
                                  & "<Paragraph TextAlignment=""Center""[FontNAME]><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph>"
            msgDate = ""
            RTFText = RTFText & "<Paragraph TextAlignment=""Center""[FontDATA]>"
            Try
                Dim myOrt As New mLocation.OrtItem
                Dim myTimezone As New mTimezone.TimeZoneItem
                Dim myCountry As New mCountry.LandItem

                mOrte.OrtGetID(_Horoskop.OrtItem.OrtID, myOrt)
                mTimezone.TimezoneGetOffset(myOrt.TimezoneOffset, myTimezone)
                mCountry.CountryGetCode(myOrt.CountryCode, myCountry)
                msgDate = _Horoskop.DateTime.StrDate(True, False)
                If _Horoskop.DateTime.vorChr Then msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                msgDate = msgDate & "  " & Format(_Horoskop.DateTime.Hour, "#0") _
                                & ":" & Format(_Horoskop.DateTime.Minute, "00") _
                                & ":" & Format(_Horoskop.DateTime.Second, "00") _
                                & " " & myTimezone.ShortName

                RTFText = RTFText & msgDate & "<LineBreak/>"

                msgDate = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
                If myOrt.Laenge < 0 Then
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaOst)
                Else
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaWest)
                End If
                msgDate = msgDate & "; " & mOrte.GradMinuteString(Math.Abs(myOrt.Breite))
                If myOrt.Breite > 0 Then
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaNorth)
                Else
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
                End If
                If myCountry.Name.Length > 0 Then msgDate = myCountry.Name & "; " & myOrt.Name & "; " & msgDate

                RTFText = RTFText & msgDate & "</Paragraph>"

                ' This paragraph uses the [FontDATASmall] token and a fixed label. It is closed
                ' after the Try, so it is well formed even if the radix lookups fail.
                RTFText = RTFText & "<Paragraph TextAlignment=""Center""[FontDATASmall]>Radix Basishoroskop für das Solar<LineBreak/>"
                ' Fresh records are used so that no field from the solar place carries over into
                ' the radix place lookup.
                myOrt = New mLocation.OrtItem
                myTimezone = New mTimezone.TimeZoneItem
                myCountry = New mCountry.LandItem
                ' The base radix is taken from entry 0 of RefHoroskopList, so that entry must
                ' exist. An out-of-range index falls into the Catch.
                Dim myRadix As clHoroskop = _Horoskop.RefHoroskopList(0).RefHoroskop

                mOrte.OrtGetID(myRadix.OrtItem.OrtID, myOrt)
                mTimezone.TimezoneGetOffset(myOrt.TimezoneOffset, myTimezone)
                mCountry.CountryGetCode(myOrt.CountryCode, myCountry)


                ' Unlike StrDate above, the date is formatted by hand: day 5, month 3, year 812
                ' gives "5.03.0812".
                msgDate = Format(myRadix.DateTime.Day, "#0") & "." & Format(myRadix.DateTime.Month, "00") _
                                  & "." & Format(myRadix.DateTime.Year, "0000")
                If myRadix.DateTime.vorChr Then msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                msgDate = msgDate & "  " & Format(myRadix.DateTime.Hour, "#0") _
                                  & ":" & Format(myRadix.DateTime.Minute, "00") _
                                  & ":" & Format(myRadix.DateTime.Second, "00") _
                                  & " " & myTimezone.ShortName
                RTFText = RTFText & msgDate & "<LineBreak/>"
                msgDate = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
                If myOrt.Laenge < 0 Then
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaOst)
                Else
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaWest)
                End If
                msgDate = msgDate & "; " & mOrte.GradMinuteString(Math.Abs(myOrt.Breite))
                If myOrt.Breite > 0 Then
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaNorth)
                Else
                    msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
                End If
                If myCountry.Name.Length > 0 Then msgDate = myCountry.Name & "; " & myOrt.Name & "; " & msgDate
            Catch ex As Exception
                Call mDebug.Logfile("DiaPrintTexte\DrawTitlePage", "ExceptionA " & ex.Message, 1)
            End Try
            RTFText = RTFText & msgDate & "</Paragraph></FlowDocument>"
            ' Together with the +50 below, the solar heading starts 20 units below the entry value
            ' of _ActY instead of 50.
            _ActY -= 30
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            ' For transits, the name, birth data and place come from referenced chart 0, while the
            ' transit moment comes from _Horoskop itself.
            Dim myHoroskop As clHoroskop = _Horoskop.RefHoroskopList(0).RefHoroskop

            ' The name paragraph is left open and is closed only after the Try, so the birth data
            ' and the transit date follow inside it after line breaks.
            RTFText = "<FlowDocument>" _
                      & "<Paragraph TextAlignment=""Center""><Span[FontTYPE]>Transit Horoskop</Span></Paragraph>" _
                      & "<Paragraph TextAlignment=""Center""[FontNAME]><Bold>" & myHoroskop.FirstName.Trim & " " & myHoroskop.LastName.Trim.Replace("#", "") & "</Bold><LineBreak/>"
            msg = ""
            Try
                Dim myOrt As New mLocation.OrtItem
                Dim myTimezone As New mTimezone.TimeZoneItem
                Dim myCountry As New mCountry.LandItem

                mOrte.OrtGetID(myHoroskop.OrtItem.OrtID, myOrt)
                mTimezone.TimezoneGetOffset(myOrt.TimezoneOffset, myTimezone)
                mCountry.CountryGetCode(myOrt.CountryCode, myCountry)
                msg = Format(myHoroskop.DateTime.Day, "#0") & "." & Format(myHoroskop.DateTime.Month, "00") _
                                    & "." & Format(myHoroskop.DateTime.Year, "0000")
                If myHoroskop.DateTime.vorChr Then msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaBC)

                msg = msg & "  " & Format(myHoroskop.DateTime.Hour, "#0") _
                                & ":" & Format(myHoroskop.DateTime.Minute, "00") _
                                & ":" & Format(myHoroskop.DateTime.Second, "00") _
                                & " " & myTimezone.ShortName
                RTFText = RTFText & msg & "<LineBreak/>"
                msg = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
                If myOrt.Laenge < 0 Then
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaOst)
                Else
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaWest)
                End If
                msg = msg & "; " & mOrte.GradMinuteString(Math.Abs(myOrt.Breite))
                If myOrt.Breite > 0 Then
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaNorth)
                Else
                    msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
                End If
                If myCountry.Name.Length > 0 Then msg = myCountry.Name & "; " & myOrt.Name & "; " & msg

                RTFText = RTFText & msg & "<LineBreak/><LineBreak/>"

                ' The transit time is labelled with the timezone of the referenced chart's place,
                ' because myTimezone is not looked up again for _Horoskop.
                msg = Format(_Horoskop.DateTime.Day, "#0") & "." & Format(_Horoskop.DateTime.Month, "00") _
                                  & "." & Format(_Horoskop.DateTime.Year, "0000")
                If _Horoskop.DateTime.vorChr Then msg = msg & " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                msg = msg & "  " & Format(_Horoskop.DateTime.Hour, "#0") _
                             & ":" & Format(_Horoskop.DateTime.Minute, "00") _
                             & ":" & Format(_Horoskop.DateTime.Second, "00") _
                             & " " & myTimezone.ShortName
                ' The bold label is prepended after the time is built, so the transit date appears
                ' on the line below it.
                msg = "<Bold>Transite für</Bold><LineBreak/>" & msg

            Catch ex As Exception
                Call mDebug.Logfile("DiaPrintTexte\DrawTitlePage", "ExceptionA " & ex.Message, 1)
            End Try
            RTFText = RTFText & msg & "</Paragraph></FlowDocument>"
            ' Net offset here is also +20 after the common +50.
            _ActY -= 30
        ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            ' Synastrie replaces the radix/relocation heading with the comparison heading.
            ParButton = mTexts.Txt(mTexts.eTxt.Partnervergleich)
            msgDate = ""
            RTFText = "<FlowDocument>" _
                    & "<Paragraph TextAlignment=""Center""><Span[FontTYPE]><Bold>" & ParButton & "</Bold></Span></Paragraph>"

            ' Exactly two charts are printed, entries 0 and 1 of RefHoroskopList, each in its own
            ' centred paragraph with the name in the [FontTYPE] span.
            For i As Integer = 0 To 1
                Dim myHoroskop As clHoroskop = _Horoskop.RefHoroskopList(i).RefHoroskop
                RTFText = RTFText & "<Paragraph TextAlignment=""Center""><Span[FontTYPE]><Bold>" & myHoroskop.FirstName.Trim & " " & myHoroskop.LastName.Trim.Replace("#", "") & "</Bold></Span><LineBreak/>"
                ' msgDate is reset on each pass so that, if the second chart's lookups throw
                ' before any text is built, the first person's place line is not printed again.
                msgDate = ""
                Try
                    Dim myOrt As New mLocation.OrtItem
                    Dim myTimezone As New mTimezone.TimeZoneItem
                    Dim myCountry As New mCountry.LandItem

                    mOrte.OrtGetID(myHoroskop.OrtItem.OrtID, myOrt)
                    mTimezone.TimezoneGetOffset(myOrt.TimezoneOffset, myTimezone)
                    mCountry.CountryGetCode(myOrt.CountryCode, myCountry)

                    msgDate = myHoroskop.DateTime.StrDate(True, False)
                    If myHoroskop.DateTime.vorChr Then msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaBC)
                    msgDate = msgDate & "  " & Format(myHoroskop.DateTime.Hour, "#0") _
                                    & ":" & Format(myHoroskop.DateTime.Minute, "00") _
                            & ":" & Format(myHoroskop.DateTime.Second, "00") _
                            & " " & myTimezone.ShortName
                    RTFText = RTFText & msgDate & "<LineBreak/>"
                    msgDate = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
                    If myOrt.Laenge < 0 Then
                        msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaOst)
                    Else
                        msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaWest)
                    End If
                    msgDate = msgDate & "; " & mOrte.GradMinuteString(Math.Abs(myOrt.Breite))
                    If myOrt.Breite > 0 Then
                        msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaNorth)
                    Else
                        msgDate = msgDate & " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
                    End If
                    If myCountry.Name.Length > 0 Then msgDate = myCountry.Name & "; " & myOrt.Name & "; " & msgDate

                Catch ex As Exception
                    Call mDebug.Logfile("DiaPrintTexte\DrawTitlePage", "ExceptionA " & ex.Message, 1)
                End Try
                RTFText = RTFText & msgDate & "</Paragraph>"

            Next

            ' Each person's paragraph is already closed inside the loop, so only the document end
            ' is added here.
            RTFText = RTFText & "</FlowDocument>"

        ElseIf _Jahresvorschau Then

            ' The preview heading shows the start month name and year, then DiaTo, then the end
            ' month name and year, all taken from the class fields. The order of start and end is
            ' not checked.
            RTFText = "<FlowDocument>" _
                         & "<Paragraph TextAlignment=""Center""><Span[FontTYPE]><Bold> " & mTexts.Txt(mTexts.eTxt.AstrologicJahresvorschau) _
                         & "</Bold><LineBreak/> " _
                         & DT.GetMonthname(_JahresvorschauMonatStart, False) & " " & _JahresvorschauJahrStart.ToString & " " & mTexts.Txt(mTexts.eTxt.DiaTo) & " " & DT.GetMonthname(_JahresvorschauMonatEnde, False) & " " & _JahresvorschauJahrEnde.ToString _
                         & "</Span><LineBreak/><LineBreak/>für</Paragraph>" _
                         & "<Paragraph TextAlignment=""Center""[FontNAME]><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph>"
            ' Net offset for the year preview is +40 after the common +50.
            _ActY -= 10
        Else
            ' Unknown types are logged and get a generic heading with only the name and no data
            ' paragraph.
            Call mDebug.Logfile("DiaPrintTexte\DrawTitlePage", "nicht supporteter Horoskoptyp: " & _Horoskop.HoroskopType.ToString, 1)
            RTFText = "<FlowDocument>" _
                                   & "<Paragraph TextAlignment=""Center""><Span[FontTYPE]>Horoskop</Span></Paragraph>" _
                                   & "<Paragraph TextAlignment=""Center""[FontNAME]><Bold>" & _Horoskop.FirstName.Trim & " " & _Horoskop.LastName.Trim.Replace("#", "") & "</Bold></Paragraph></FlowDocument>"

        End If
        ' Common shift for all branches. Heading tops end up at entry _ActY +50 for Radix,
        ' Relocation, Synastrie and unknown types, +20 for Solar and Transit, and +40 for the year
        ' preview.
        _ActY += 50

        ' Encoding happens once on the finished markup, so the text from every branch passes
        ' through CharEncode exactly once.
        RTFText = mRTFManipulate.CharEncode(RTFText)

        ' A new box is created and added as a new child on every call.
        rtb = New RichTextBox
        ' The returned height is what the laid-out heading needs within the printable width and
        ' myHeight, and it is used to advance _ActY.
        FittedHeight = FillDocumentInTextbox(rtb, RTFText, _PrintableWidth, myHeight, False)

        ' The horizontal position is the left print border multiplied by sc, and the vertical
        ' position is the current _ActY.
        rtb.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
        rtb.BorderThickness = New Thickness(0)
        _PageHoroskop.Children.Add(rtb)

        ' _ActY moves past the heading, although the chart below is positioned by its own fixed
        ' padding and not by this value.
        _ActY += FittedHeight
        ' The flag is cleared before the chart is created or redrawn, so that step sees it as
        ' False.
        mGrafikConf.GradeEinzeichnen = False


        Call mDebug.Logfile("DiaPrintTexte\DrawTitlePage", "Maingraphic", 2)

        Dim myWidth As Single
        Dim myPaddingTop As Single

        ' With a printable area of 700 × 1000, Radix and Relocation get a 490-wide chart 333.3
        ' from the top. All other types get 420 wide, 370.4 from the top.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Radix Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Relokation Then
            myWidth = _PrintableWidth * 0.7
            myPaddingTop = _PrintableHeight / 3
        Else
            myWidth = _PrintableWidth * 0.6
            myPaddingTop = _PrintableHeight / 2.7
        End If

        ' The chart control is created only once. Later calls only redraw the existing _HG, so the
        ' width and padding computed above are not applied to it again.
        If _HG Is Nothing Then
            _HG = New UCHoroskopGrafik(_Horoskop, UCHoroskopGrafik.eHorMode.Print, mGrafikConf.eDevices.Printer, mGrafikConf.ePresentations.Standard, myWidth, myWidth, Colors.White, False)
            ' This centres the chart in the printable width: border·sc + 350 − 245 = border·sc +
            ' 105 for a 490-wide chart on a 700-wide area.
            _HG.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc + (_PrintableWidth / 2) - (myWidth / 2), myPaddingTop, 0, 0)
            _PageHoroskop.Children.Add(_HG)
        Else
            _HG.TKGrafikRedraw()
        End If


        ' The extra text is anchored at a fixed 88 % of the printable height, regardless of where
        ' the heading ended.
        _ActY = _PrintableHeight * 0.88
        ' The field is cleared on every call, so a box from an earlier call is not reused. It is
        ' Nothing going into FillDocumentInTextbox and is used afterwards only when FittedHeight >
        ' 0.
        _ZusatzTextBox = Nothing
        If CheckBoxZusatztext.IsChecked Then
            If CheckBoxZusatztextCentered.IsChecked Then
                ' The font size comes from the Tag of the selected combo item. The user's text is
                ' inserted into the markup as typed, centred or not depending on the second
                ' checkbox.
                RTFText = "<FlowDocument>" & "<Paragraph TextAlignment=""Center"" FontSize=""" & CStr(ComboZusatztextFontsize.SelectedItem.tag) & """>" & TextBoxZusatztextInput.Text & "</Paragraph></FlowDocument>"
            Else
                RTFText = "<FlowDocument>" & "<Paragraph FontSize=""" & CStr(ComboZusatztextFontsize.SelectedItem.tag) & """>" & TextBoxZusatztextInput.Text & "</Paragraph></FlowDocument>"

            End If
            ' Windows line ends in the typed text become explicit line breaks in the markup.
            RTFText = RTFText.Replace(vbCrLf, "<LineBreak/>")
            ' Only the bottom 12 % of the page remains for the extra text, so a 1000-high area
            ' leaves 120.
            myHeight = _PrintableHeight - _ActY
            FittedHeight = FillDocumentInTextbox(_ZusatzTextBox, mRTFManipulate.CharEncode(RTFText), _PrintableWidth, myHeight, True)
            ' The box is positioned and added only when some text fitted, so a zero result leaves
            ' the page without it.
            If FittedHeight > 0 Then
                _ZusatzTextBox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc, _ActY, 0, 0)
                _PageHoroskop.Children.Add(_ZusatzTextBox)
            End If
        End If


        ' For transit charts with a psychological text set, the user is told after the page is
        ' built that only classical texts apply to transits.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit And mDBTexte.isPsychologicalTextSet() Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.TxTransitesOnlyClassical), mTexts.Txt(mTexts.eTxt.Textanalysis), MessageBoxButton.OK)
        End If

    End Sub



End Class
