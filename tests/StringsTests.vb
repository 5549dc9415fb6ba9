Imports System.IO
Imports Xunit

Public Class StringsTests

    ''' <summary>
    ''' Reads strings.csv from the output folder with the parser settings of mTexts.LoadTexts
    ''' (TAB, Encoding.Default with BOM detection, header line "Key", "\b" = one blank).
    ''' mTexts.LoadTexts finds the file through My.Application (WPF), so it cannot run here.
    ''' </summary>
    Private Shared Function ReadStrings() As Dictionary(Of String, String())
        Dim result As New Dictionary(Of String, String())
        Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "strings.csv")
        Using MyReader As New FileIO.TextFieldParser(file, System.Text.Encoding.Default)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)
            While Not MyReader.EndOfData
                Dim fields() As String = MyReader.ReadFields()
                If fields(0) = "Key" Then Continue While
                Assert.True(fields.Length >= 4, "fewer than 4 fields: " & fields(0))
                If fields(2) = "\b" Then fields(2) = " "
                If fields(3) = "\b" Then fields(3) = " "
                ' Add throws on a second (Key, Index), as the primary key in LoadTexts does.
                result.Add(fields(0) & "|" & CInt(fields(1)), {fields(2), fields(3)})
            End While
        End Using
        Return result
    End Function

    ''' <summary>The member names of mTexts.eTxt from test up to _MaxID.</summary>
    Private Shared Function EnumMembers() As List(Of String)
        Dim names As New List(Of String)([Enum].GetNames(GetType(mTexts.eTxt)))
        Return names.GetRange(names.IndexOf("test"), names.IndexOf("_MaxID") - names.IndexOf("test"))
    End Function

    ' Text arrays and the indexes the code reads with STxt (besides index 0, which LoadTexts
    ' checks for every member).
    Private Shared ReadOnly ArrayIndexes As New Dictionary(Of String, Integer()) From {
        {"HoroskopType", Enumerable.Range(1, 20).ToArray()},       ' clHoroskop.eHoroskopType Radix..Harmonic
        {"HoroskopTypeShort", Enumerable.Range(1, 20).ToArray()},  ' mDBTexte.textGetFilename
        {"ZodiacSignName", Enumerable.Range(1, 12).ToArray()},     ' mTierkreis.TkzName
        {"AspectName", Enumerable.Range(1, 14).ToArray()},         ' mAspekte.AspektName, IDs of ConfigAspects.csv
        {"WeekDay", Enumerable.Range(0, 7).ToArray()},             ' Extensions.GetDayname, System.DayOfWeek
        {"TimeUnit", Enumerable.Range(0, 7).ToArray()},            ' UCToolbox.eTimeUnit Year..Second
        {"Elemente", Enumerable.Range(1, 4).ToArray()},            ' diaprint, DiaPrintTexte.ElementsAndLanguage, UCGrafikConf
        {"Kreuze", Enumerable.Range(1, 3).ToArray()},              ' diaprint, DiaPrintTexte.ElementsAndLanguage
        {"TextCategory", {1, 2, 3, 4, 5, 6, 12, 13}},              ' mDBTexte.fillComboTextCategory
        {"ArrZodiacType", Enumerable.Range(0, 3).ToArray()},       ' mTierkreis.eZodiac of a chart
        {"ArrPIHTeil", Enumerable.Range(0, 5).ToArray()},          ' DiaConfPlaneten, UCDBPanel
        {"ArrHalf", {1, 2}},                                       ' UCDBPanel
        {"ArrResetGrafikBase", Enumerable.Range(0, 3).ToArray()},  ' diaGrapfikConfRestore
        {"ArrSymbArab", Enumerable.Range(31, 7).ToArray()},        ' mObjects.getObjectCharacter, UCAspekteExt
        {"ArrObjectName", Enumerable.Range(1, 53).ToArray()}}      ' mObjects object IDs

    <Fact>
    Public Sub StringsCsv_HasBothLanguagesForEveryMemberAndReadIndex()
        Dim texts = ReadStrings()
        Dim members = EnumMembers()
        Dim missing As New List(Of String)
        Dim wanted As New List(Of String)
        For Each m In members
            wanted.Add(m & "|0")
        Next
        For Each a In ArrayIndexes
            For Each i In a.Value
                wanted.Add(a.Key & "|" & i)
            Next
        Next
        For Each k In wanted
            If Not texts.ContainsKey(k) OrElse texts(k)(0).Length = 0 OrElse texts(k)(1).Length = 0 Then missing.Add(k)
        Next
        Assert.Empty(missing)
        ' A key that is no member is skipped by LoadTexts, so its text would be lost.
        Assert.Empty(texts.Keys.Where(Function(k) Not members.Contains(k.Split("|"c)(0))))
        ' DiaDatainput reads Anrede from index 0 until it gets "EOF".
        Dim n As Integer = 0
        While texts.ContainsKey("Anrede|" & n) AndAlso texts("Anrede|" & n)(0) <> "EOF"
            n += 1
        End While
        Assert.Equal({"EOF", "EOF"}, texts("Anrede|" & n))
    End Sub

    <Fact>
    Public Sub StringsCsv_TextsTheCodeDependsOn()
        Dim texts = ReadStrings()
        For i As Integer = 1 To 20
            ' Part of every interpretation text file name, so it must not change with the language.
            Assert.Equal(texts("HoroskopTypeShort|" & i)(0), texts("HoroskopTypeShort|" & i)(1))
            ' Substring(0, 3) in mDBServiceHoroskop, UCHoroskopGrafik, UCTimePeriod.
            Assert.True(texts("HoroskopType|" & i).All(Function(t) t.Length >= 3))
        Next
        ' UCTexte loads these as RTF from their UTF-8 bytes: RTF, plain ASCII, no "\n" (getString
        ' turns it into a line break).
        For Each k In {"TextInterpretationInfo|0", "TextInterpretationLite|0", "MsgTextNotFound|0"}
            For Each t In texts(k)
                Assert.StartsWith("{\rtf1", t)
                Assert.EndsWith("}", t)
                Assert.True(t.All(Function(c) AscW(c) < 128) AndAlso Not t.Contains("\n"), k)
            Next
        Next
        ' diaprint replaces the first character with the period length.
        Assert.True(texts("Dia7yearRh|0").All(Function(t) t.StartsWith("7")))
    End Sub

End Class
