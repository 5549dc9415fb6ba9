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
            Next
        Next
    End Sub

End Class
