Imports System.Data
Imports System.Windows.Controls

''' <summary>
''' Time zones, read from timezone.csv into a DataTable on first use. The file is refreshed from the
''' program folder on each start; the zone offset in hours is the key.
''' </summary>
Module mTimezone

    Public Class TimeZoneItem
        ''' <summary>
        ''' hours east of UT, e.g. 1 for MEZ/CET
        ''' </summary>
        Public Offset As Single
        Public ShortName As String
        Public UseManualOffset As Boolean
        ''' <summary>
        ''' offset entered by the user (hours), used instead of Offset when UseManualOffset is set
        ''' </summary>
        Public ManualOffset As Single

        ''' <summary>
        ''' The ComboBox shows each item through ToString, e.g. "+01:00 CET" or "-03:30 NST".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim minutes As Integer = CInt(Math.Abs(Offset) * 60)
            Return If(Offset < 0, "-", "+") & (minutes \ 60).ToString("00") & ":" & (minutes Mod 60).ToString("00") & " " & ShortName
        End Function
    End Class

    Friend timezoneFileName As String = "timezone.csv"
    Private timezoneDT As DataTable
    Private timezoneInit As Boolean = False

    ''' <summary>
    ''' Fills the ComboBox with all zones (by offset) and selects the one with pSelectedOffset hours.
    ''' </summary>
    Friend Sub TimezoneFillCombo(ByVal pComboBox As ComboBox, ByVal pSelectedOffset As Single)
        pComboBox.Items.Clear()
        If Not Initialize() Then Exit Sub
        For Each row As DataRow In timezoneDT.Select(Nothing, "Offset100 ASC")
            Dim zone As New TimeZoneItem
            rowToItem(row, zone)
            pComboBox.Items.Add(zone)
            If row("Offset100") = CInt(pSelectedOffset * 100.0F) Then pComboBox.SelectedItem = zone
        Next
    End Sub

    ''' <summary>
    ''' Fills Offset and ShortName of the existing pResult with the zone of pOffset hours.
    ''' </summary>
    ''' <returns>True if the zone exists; else pResult is unchanged</returns>
    Friend Function TimezoneGetOffset(ByVal pOffset As Single, ByRef pResult As TimeZoneItem) As Boolean
        If Not Initialize() Then Return False
        Dim foundRows As DataRow() = timezoneDT.Select("Offset100=" & CInt(pOffset * 100.0F).ToString)
        If foundRows.Count = 0 Then Return False
        rowToItem(foundRows(0), pResult)
        Return True
    End Function

    ''' <summary>
    ''' True if a zone with pOffset hours exists.
    ''' </summary>
    Friend Function TimezoneGetOffset(ByVal pOffset As Single) As Boolean
        Return TimezoneGetOffset(pOffset, New TimeZoneItem)
    End Function

    Private Sub rowToItem(ByVal pRow As DataRow, ByVal pItem As TimeZoneItem)
        pItem.Offset = CSng(pRow("Offset100")) / 100.0F
        pItem.ShortName = pRow("ShortName")
    End Sub

    Private Function Initialize() As Boolean
        If Not timezoneInit Then timezoneInit = readTimezoneFile()
        Return timezoneInit
    End Function

    ''' <summary>
    ''' Reads timezone.csv. TAB separated; a line whose first field is "Offset100" is the header.
    ''' Columns: Offset*100 (hours east of UT, e.g. 100 = UT+1, -350 = UT-3.5), ShortName.
    ''' </summary>
    Private Function readTimezoneFile() As Boolean
        Dim filename As String = mDatabase.DatabaseDir & "\" & timezoneFileName
        If Not IO.File.Exists(filename) Then Return False

        timezoneDT = New DataTable("timezone")
        timezoneDT.Columns.Add("Offset100", GetType(Integer))
        timezoneDT.Columns.Add("ShortName", GetType(String))
        Dim pk(0) As DataColumn
        pk(0) = timezoneDT.Columns("Offset100")
        timezoneDT.PrimaryKey = pk

        Dim line As String()
        Dim lineNr As Integer = 0
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename, System.Text.Encoding.Default)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)
            While Not MyReader.EndOfData
                Try
                    line = MyReader.ReadFields
                    lineNr += 1
                    If line(0) <> "Offset100" Then
                        timezoneDT.Rows.Add(CInt(line(0)), line(1))
                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Error in file " & filename & " in line " & lineNr.ToString & ": " & ex.Message)
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False
                End Try
            End While
            MyReader.Close()
        End Using
        Return True
    End Function

End Module
