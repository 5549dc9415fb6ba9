Imports System.IO
Imports System.Linq
Imports Xunit

''' <summary>
''' The shipped interpretation texts against the rules of the code that reads them.
''' </summary>
Public Class ConfigDataTests

    ' mDatabase.copyTextSet copies only the files "<set>*" of a set and needs "<set>textRef.csv";
    ' UCTexte hands the UTF-8 bytes of a text to the RTF reader (so plain ASCII with \'xx escapes);
    ' mRTFManipulate.concatenateRTFDocuments cuts off the last character, which must be the "}".
    ' mRTFManipulate.getRTFHeader looks up the first 5 plain characters in the raw RTF, so the first
    ' paragraph (up to the first "\par ") must hold at least 5, or text print shows an error box.
    <Fact>
    Public Sub TextSets_HoldAsciiRtfFilesCopiedBySetName()
        Dim textDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "text")
        For Each setName As String In {"psych", "classic", "examples"}
            Dim setDir As String = Path.Combine(textDir, setName)
            Assert.True(File.Exists(Path.Combine(setDir, setName & "textRef.csv")), setName)
            Dim files As String() = Directory.GetFiles(setDir, "*.rtf")
            Assert.NotEmpty(files)
            For Each f As String In files
                Assert.StartsWith(setName & "_", Path.GetFileName(f))
                Dim b As Byte() = File.ReadAllBytes(f)
                Assert.True(b.All(Function(x) x < 128), f)
                Assert.StartsWith("{\rtf1", Text.Encoding.ASCII.GetString(b))
                Assert.Equal(AscW("}"c), CInt(b(b.Length - 1)))
                Dim head As String = Text.Encoding.ASCII.GetString(b).Split({"\par "}, 2, StringSplitOptions.None)(0)
                Dim firstLine As String = Text.RegularExpressions.Regex.Replace(Text.RegularExpressions.Regex.Replace(head.Substring(head.LastIndexOf("}") + 1), "\\'..", "x"), "\\[a-z]+-?\d* ?", "")
                Assert.True(firstLine.Length >= 5, f & ": " & firstLine)
            Next
        Next
    End Sub

    ' mGrafikConf.ConfigLoad reads every value with a default; the default of ZoPrintMainY (4900,
    ' 49 % of the page width) would put the chart that DiaPrint.DrawGraphic prints onto the
    ' aspectarium and past the page bottom. So the printer configs of the presentations it prints
    ' a chart with (Standard, Horizont) must hold that value.
    <Fact>
    Public Sub GraphicParameter_PrinterChartConfigsHoldMainY()
        Dim rows = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "graphicparameter.csv")).Skip(1).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        Dim configs = rows.Where(Function(r) r(0) = CStr(mGrafikConf.eGrafikParameterID.ParIDGra_Config) AndAlso r(2) = CStr(mGrafikConf.eDevices.Printer) AndAlso
                                     (r(3) = CStr(mGrafikConf.ePresentations.Standard) OrElse r(3) = CStr(mGrafikConf.ePresentations.Horizont))).Select(Function(r) r(1)).ToList()
        Assert.Equal(2, configs.Count)
        For Each c As String In configs
            Assert.Contains(rows, Function(r) r(0) = CStr(mGrafikConf.eGrafikParameterID.ParIDGra_ZoPrintMainY) AndAlso r(1) = c AndAlso r(2) = "0" AndAlso CInt(r(3)) < 4900)
        Next
    End Sub

    ' "Grafik Layout" lists the screen configs of the presentation shown (mGrafikConf.ConfigFillCombo);
    ' the horizon view needs one as Standard and Geo do.
    <Fact>
    Public Sub GraphicParameter_ScreenConfigForEachShownPresentation()
        Dim rows = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "graphicparameter.csv")).Skip(1).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        For Each p In {mGrafikConf.ePresentations.Standard, mGrafikConf.ePresentations.Geo, mGrafikConf.ePresentations.Horizont}
            Assert.Contains(rows, Function(r) r(0) = CStr(mGrafikConf.eGrafikParameterID.ParIDGra_Config) AndAlso r(2) = CStr(mGrafikConf.eDevices.Screen) AndAlso r(3) = CStr(p))
        Next
    End Sub

End Class
