Module mRTFManipulate

    Friend Function minRTFHeader() As String
        ' The trailing space ends the last control word (\fs22 in the default), so the text that
        ' follows is not read as part of it.
        minRTFHeader = textGetParameterStr(mDBTexte.eTextParameter.RTFHeader, 0, 0, "{\rtf1\ansi\ansicpg1252\deff0\deflang1031{\fonttbl{\f0\fnil\fcharset0 Arial;}}\viewkind4\uc1\pard\sa0\sl320\slmult1\lang7\fs22") & " "
        'Beispiel: "{\rtf1 label\par vary sep\par}"     label, symbol wurden als RTF aufbereitet und enthalten diesen Start bzw Ende
    End Function

    ''' <summary>
    ''' returns a string in which the fontname is replaced
    ''' </summary>
    ''' <param name="pText"></param>
    ''' <param name="pFontname"></param>
    ''' <param name="pStartFromPosition">Optional, default =0; search for fontname from this index</param>
    ''' <returns></returns>
    ''' <Remarks></Remarks>
    Friend Function setFontName(pText As String, pFontname As String, Optional pStartFromPosition As Integer = 0) As String
        If pText.Length = 0 Or pFontname.Length = 0 Then
            Return pText
        Else
            Dim out As String = pText
            Dim ps, pe As Integer
            ps = out.IndexOf("\fcharset0 ", pStartFromPosition)
            Do Until ps < 0
                pe = out.IndexOf(";", ps)
                If pe >= 0 Then
                    ' ps + 11 skips past "\fcharset0 " (11 characters), so only the text up to the
                    ' next ";" is replaced by pFontname.
                    out = out.Substring(0, ps + 11) & pFontname & out.Substring(pe)
                    pe = ps + 11 + pFontname.Length
                End If
                ps = out.IndexOf("\fcharset0 ", pe + 1)
            Loop
            Return out
        End If
    End Function

    Friend Function setFontSize(pText As String, pFontSize As Single) As String
        If pFontSize = 0 Then Return pText
        ' Only -3 to 5 is allowed, and only sizes \fs16 to \fs30 are rewritten. Zero returns the
        ' text unchanged.
        If pFontSize < -3 Then pFontSize = -3
        If pFontSize > 5 Then pFontSize = 5

        Dim t, st, su As String

        t = pText
        If pFontSize < 0 Then
            '--- making letters smaller
            For fs = 16 To 30
                ' Sizes are scanned upward when shrinking, so a value just written (for example
                ' \fs18 from \fs20) has already been handled and is not shrunk a second time.
                st = "\fs" & fs.ToString
                ' \fs counts half-points, so one step of pFontSize changes the value by 2. With
                ' pFontSize = -3, \fs22 becomes \fs16.
                su = "\fs" & (fs + pFontSize * 2).ToString
                t = t.Replace(st, su)
            Next

        Else
            '--- making letters larger
            For fs = 30 To 16 Step -1
                ' Sizes are scanned downward when growing for the same reason: \fs22 becomes \fs24
                ' only after \fs24 itself has been processed.
                st = "\fs" & fs.ToString
                su = "\fs" & (fs + pFontSize * 2).ToString
                t = t.Replace(st, su)
            Next
        End If
        Return t
    End Function

    Friend Function setJustify(pText As String) As String
        Return pText.Replace("\pard", "\pard\qj")
    End Function

    Friend Function encodeRTFSpecialChar(pText As String) As String
        ' These escapes are Windows-1252 codes, matching the \ansicpg1252 in the default header.
        pText = pText.Replace("Ä", "\'c4")
        pText = pText.Replace("Ö", "\'d6")
        pText = pText.Replace("Ü", "\'dc")
        pText = pText.Replace("ä", "\'e4")
        pText = pText.Replace("ö", "\'f6")
        pText = pText.Replace("ü", "\'fc")
        pText = pText.Replace("ß", "\'df")
        pText = pText.Replace("é", "\'e9")
        pText = pText.Replace("É", "\'c9")
        pText = pText.Replace("è", "\'e8")
        pText = pText.Replace("È", "\'c8")
        pText = pText.Replace("°", "\'b0")
        pText = pText.Replace("À", "\'c0")
        pText = pText.Replace("à", "\'e0")
        pText = pText.Replace("Á", "\'c1")
        pText = pText.Replace("á", "\'e1")
        ' CRLF must be converted before the lone LF; otherwise each CRLF would leave a CR followed
        ' by \line.
        pText = pText.Replace(vbCrLf, " \par ")
        pText = pText.Replace(vbLf, " \line ")

        Return pText
    End Function

    ''' <summary>
    ''' Replaces all special characters by HTML escape sequence
    ''' </summary>
    ''' <param name="pStr"></param>
    ''' <returns></returns>
    ''' <Remarks></Remarks>
    Friend Function CharEncode(pStr As String) As String
        If pStr = "" Then Return ""

        ' & must be escaped first, otherwise the & of every entity added below would be escaped
        ' again.
        pStr = pStr.Replace("&", "&amp;")
        pStr = pStr.Replace("Ä", "&#" & Asc("Ä") & ";")
        pStr = pStr.Replace("Ö", "&#" & Asc("Ö") & ";")
        pStr = pStr.Replace("Ü", "&#" & Asc("Ü") & ";")
        pStr = pStr.Replace("ä", "&#" & Asc("ä") & ";")
        pStr = pStr.Replace("ö", "&#" & Asc("ö") & ";")
        pStr = pStr.Replace("ü", "&#" & Asc("ü") & ";")
        pStr = pStr.Replace("ß", "&#" & Asc("ß") & ";")
        pStr = pStr.Replace("é", "&#" & Asc("é") & ";")
        pStr = pStr.Replace("É", "&#" & Asc("É") & ";")
        pStr = pStr.Replace("è", "&#" & Asc("è") & ";")
        pStr = pStr.Replace("È", "&#" & Asc("È") & ";")
        pStr = pStr.Replace("á", "&#" & Asc("á") & ";")
        pStr = pStr.Replace("Á", "&#" & Asc("Á") & ";")
        pStr = pStr.Replace("à", "&#" & Asc("à") & ";")
        pStr = pStr.Replace("À", "&#" & Asc("À") & ";")
        pStr = pStr.Replace("°", "&#" & Asc("°") & ";")
        pStr = pStr.Replace("'", "&apos;")
        Return pStr
    End Function

    ''' <summary>
    ''' Returns the RTF Header of the provided pRTFString (which ends with content of the String!!)
    ''' </summary>
    ''' <param name="pRTFString"></param>
    ''' <returns></returns>
    ''' <Remarks>the Header does either end with "{" or with "\rtf1" depending on the original document.
    ''' This function aims to clean it; deleting "\b " and "\u "
    ''' These attributes may cause problems if they are not ended with a separate command
    ''' </Remarks>
    Friend Function getRTFHeader(ByVal pRTFString As String) As String

        Dim rtb As New System.Windows.Controls.RichTextBox
        Dim bytestr As Byte() = (New System.Text.UTF8Encoding()).GetBytes(pRTFString)
        Dim mstream As New System.IO.MemoryStream(bytestr)
        ' The RTF is loaded into a WPF RichTextBox only to get its plain text. The first 5
        ' characters, re-encoded as RTF, are then looked up in the raw string, and everything
        ' before them counts as the header.
        Dim trng As New System.Windows.Documents.TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd)
        trng.Load(mstream, System.Windows.DataFormats.Rtf)
        Dim s As String = ""
        s = (New System.Windows.Documents.TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd)).Text

        If s.Length > 5 Then s = s.Substring(0, 5)
        s = encodeRTFSpecialChar(s)

        Dim pos As Integer
        pos = pRTFString.IndexOf(s)
        ' Not found, or found at index 0 (no header), both give a message box and an empty result.
        If pos < 1 Then
            System.Windows.MessageBox.Show("Internal error in RTF document processing; content: " & s, "mRTFManipulate\getRTFHeader")
            Return ""
        End If
        'this errror may happen on the following constellation:
        'this error occurs in the following situation: A pharse is given to the OL translator. In this phrase the Keyword  was provided, not translated, and typed in small letters.
        'If now in the source pharse the letters are not alreay lowercase (as probably typed by the user), then the translation result includes upper case letters.
        'Then the beginning letter of the phrase does not have the identical string as provided with the actual RTF format.
        'Situation then: When searching for beginning of the String - the output could not be identified because a linecode replaced the beginning of the phrase.

        Return pRTFString.Substring(0, pos).Replace("\b ", "").Replace("\u ", "")

    End Function

    ''' <summary>
    ''' returns the index of the last linebreak for RTF text before the pStart
    ''' </summary>
    ''' <param name="pRTFString"></param>
    ''' <param name="pStart"></param>
    ''' <param name="pUseSpace">space could be splitting position if pUseSpace = True</param>
    ''' <returns></returns>
    ''' <Remarks>a linecode is defined by "\par" or "\line"</Remarks>
    Friend Function searchSplitPosition(pRTFString As String, pStart As Integer, pUseSpace As Boolean) As Integer

        Dim pos As Integer
        Dim pc As Integer
        Dim found As Boolean = False

        If pStart < 1 Then Return 0
        If pStart > pRTFString.Length Then pStart = pRTFString.Length

        pc = pStart
        While Not found And pc >= 6
            pc -= 1
            ' The checks match "\par", "\line" or a space ending just before pc, so the returned
            ' index lies right after the break.
            If pRTFString.Substring(pc - (5 - 1), 4) = "\par" Then found = True
            If pRTFString.Substring(pc - (6 - 1), 5) = "\line" Then found = True
            If pUseSpace And pRTFString.Substring(pc - (2 - 1), 1) = " " Then found = True
        End While

        If found Then
            'Found a linecode of paragraph break. However: to maintain the spacing "\par\par" has to be replaced by other 
            '   vbCrLf may be replaced by spaces or other formattings.
            'Test whether the linecode is preceded by a space or another linebreak
            pos = pc
            found = False
            ' Looks back at most 70 characters for "\par" CRLF "\par", and if found moves pc to
            ' just after it.
            While Not found And pos >= 11 And pos > pc - 70
                pos -= 1
                If pRTFString.Substring(pos - (11 - 1), 10) = "\par" & vbCrLf & "\par" Then
                    found = True
                End If
            End While
            'register only the first paragraph, not the second 
            If found Then pc = pos

        End If
        Return pc

    End Function

    ''' <summary>
    ''' Scans backwards from pPosition. For each of italic, bold, size and font, the nearest code
    ''' wins, and prepending keeps the output in document order. Attributes not found before index 5
    ''' are simply omitted.
    ''' </summary>
    Friend Function getActualFormatting(pString As String, pPosition As Integer) As String
        ' given a position in a string, this procedure returns the formatting code at this position

        Dim fs, fi, fb, ff As Boolean
        Dim format As String
        Dim p7 As String
        Dim found As Boolean

        If pPosition < 1 Then Return ""
        If pPosition > pString.Length Then pPosition = pString.Length

        format = ""
        Do While pPosition > 5 And Not found
            pPosition -= 1
            p7 = pString.Substring(pPosition - (5 - 1), 5)
            If Not fi Then
                If pString.Substring(pPosition - (3 - 1), 3) = "\i0" Then
                    format = "\i0 " & format
                    fi = True
                ElseIf pString.Substring(pPosition - 1, 2) = "\i" Then
                    format = "\i " & format
                    fi = True
                End If
            End If
            If Not fb Then
                If pString.Substring(pPosition - (3 - 1), 3) = "\b0" Then
                    format = "\b0 " & format
                    fb = True
                ElseIf pString.Substring(pPosition - 1, 2) = "\b" Then
                    format = "\b " & format
                    fb = True
                End If
            End If
            If Not fs Then
                If pString.Substring(pPosition - (5 - 1), 3) = "\fs" Then
                    ' Takes 5 characters, so the size is assumed to have two digits, for example
                    ' "\fs22".
                    format = pString.Substring(pPosition - (5 - 1), 5) & " " & format
                    fs = True
                End If
            End If
            If Not ff Then
                ' \fs, \fc, \fo and \fn are excluded so that only a font selector such as "\f0" (3
                ' characters) is taken.
                If pString.Substring(pPosition - 3, 2) = "\f" And pString.Substring(pPosition - 3, 3) <> "\fs" And pString.Substring(pPosition - 3, 3) <> "\fc" And pString.Substring(pPosition - 3, 3) <> "\fo" And pString.Substring(pPosition - 3, 3) <> "\fn" Then
                    format = pString.Substring(pPosition - (4 - 1), 3) & " " & format
                    ff = True
                End If
            End If
            If fb And fi And ff And fs Then found = True
        Loop
        Return format
    End Function

    Friend Function concatenateRTFDocuments(pStrRTF1 As String, pStrRTF2 As String, Optional pSeparationLine As Boolean = False) As String
        'Purpose: Takes both RTF docs and returns one single RTF doc. The "\rtf1" and the last "}" are only taken once, but the colortable, e.g. is included from both strings in order to make sure that
        '   different colors are maintained.

        If pStrRTF1 Is Nothing Then pStrRTF1 = ""
        If pStrRTF2 Is Nothing Then pStrRTF2 = ""
        ' Nothing counts as empty, and an empty document returns the other one unchanged.
        If pStrRTF1.Length = 0 Then Return pStrRTF2
        If pStrRTF2.Length = 0 Then Return pStrRTF1

        If pSeparationLine Then
            ' Drops the final "}" of the first document and the leading "{" of the second, so the
            ' second header and tables stay inside one group.
            Return pStrRTF1.Substring(0, pStrRTF1.Length - 1) & "\par" & _
      "\pard\sa200\sl276\slmult1\qc ____________________________________" & _
      "\par\pard\sa200\sl276\slmult1 " & pStrRTF2.Substring(1)
        Else
            Return pStrRTF1.Substring(0, pStrRTF1.Length - 1) & "\par" & pStrRTF2.Substring(1)
        End If
    End Function

    Friend Function trimRTF(pStrRTF As String) As String

        'Stufe 1: Fängt der Modifikator mit einem Lineode an?
        Dim f As Boolean = False
        While Not f
            ' Removes leading \line, \par and spaces in any mix until none is left. An empty
            ' string stops at once.
            If pStrRTF.Substring(0, Math.Min(5, pStrRTF.Length)) = "\line" Then
                pStrRTF = pStrRTF.Substring(5)
            ElseIf pStrRTF.Substring(0, Math.Min(4, pStrRTF.Length)) = "\par" Then
                pStrRTF = pStrRTF.Substring(4)
            ElseIf pStrRTF.Substring(0, Math.Min(1, pStrRTF.Length)) = " " Then
                pStrRTF = pStrRTF.Substring(1)
            Else
                f = True
            End If
        End While

        'Stufe 2: Entferne Stufe 1/3 (unsichtbare Abedings): Ganoses End- Tag kann weg, wenn Applikation des Modifikators erster RTF- Anstrich ist:
        If (pStrRTF.Length < 10) Then Return pStrRTF

        Dim linecode As String

        linecode = "\par" & vbCrLf & "}" & vbCrLf
        ' The match ends one character before the end. Keeping the last 4 characters keeps "}",
        ' CRLF and that final character, so only "\par" CRLF is dropped.
        While pStrRTF.Length > linecode.Length AndAlso pStrRTF.Substring(pStrRTF.Length - linecode.Length - 1, linecode.Length) = linecode
            pStrRTF = pStrRTF.Substring(0, pStrRTF.Length - linecode.Length - 1) & pStrRTF.Substring(pStrRTF.Length - 4)
        End While

        'same with \line, e.g. "{jetzt\line}"
        linecode = "\line}" & vbCrLf
        While pStrRTF.Length > linecode.Length AndAlso pStrRTF.Substring(pStrRTF.Length - linecode.Length - 1, linecode.Length) = linecode
            ' Likewise drops only "\line" and keeps "}", CRLF and the final character.
            pStrRTF = pStrRTF.Substring(0, pStrRTF.Length - linecode.Length - 1) & pStrRTF.Substring(pStrRTF.Length - 4)
        End While

        Return pStrRTF
    End Function

End Module
