Imports System.Data
Imports System.IO

''' <summary>
''' Relations of a horoscope to its base horoscope, a folder or a keyword. The relation file is read
''' into a DataTable on first use and written back by commit (or a call with pCommit = True).
''' </summary>
Module mPPRelation

    ''' <summary>
    ''' Kind of relation; the values are those of the import format.
    ''' </summary>
    Public Enum eRefHoroskopType
        ''' <summary>no filter: all types</summary>
        none = 0
        ''' <summary>To = base horoscope</summary>
        ToRadix = 1
        ''' <summary>To = FolderID</summary>
        ToFolder = 2
        ''' <summary>To = keyword ID (mNote)</summary>
        ToStichwort = 4
    End Enum

    Public Class DBHoroskopPPRelation
        Public FromPersonID As Integer
        Public ToPersonID As Integer
        Public RelationType As eRefHoroskopType
    End Class

    Private DT As DataTable

    Friend PPRelationFilename As String = "pprelation.csv"
    Private _init As Boolean = False
    Private version As Integer = 1

    Private Function Initialize() As Boolean
        If Not _init Then _init = readPPRelationFile()
        Return _init
    End Function

    ''' <summary>
    ''' Relations where pPersonID is From (pFromPerson) and/or To (pToPerson), of one type or all
    ''' (none).
    ''' </summary>
    ''' <param name="pResult">cleared (created if Nothing) and filled with DBHoroskopPPRelation (1-based)</param>
    ''' <returns>number of relations</returns>
    Friend Function servicePPRelationGetID(ByVal pPersonID As Integer, ByRef pResult As Collection, ByVal pFromPerson As Boolean,
                                           ByVal pToPerson As Boolean, ByVal pType As eRefHoroskopType) As Integer
        Dim filter As String
        If pFromPerson And pToPerson Then
            filter = "(FromPersonID=" & pPersonID.ToString & " OR ToPersonID=" & pPersonID.ToString & ")"
        ElseIf pFromPerson Then
            filter = "FromPersonID=" & pPersonID.ToString
        Else
            filter = "ToPersonID=" & pPersonID.ToString
        End If
        If pType <> eRefHoroskopType.none Then filter &= " AND RelationType=" & CInt(pType).ToString
        Return selectRelations(filter, pResult)
    End Function

    Friend Function servicePPRelationsGetAll(ByRef pResult As Collection) As Integer
        Return selectRelations("", pResult)
    End Function

    ''' <summary>
    ''' Adds a relation unless it exists already.
    ''' </summary>
    ''' <returns>True if the relation exists now</returns>
    Friend Function servicePPRelationWrite(ByVal pType As eRefHoroskopType, ByVal pFromPersonID As Integer, ByVal pToPersonID As Integer,
                                           ByVal pCommit As Boolean) As Boolean
        If Not Initialize() Then Return False
        If DT.Rows.Find(New Object() {pFromPersonID, pToPersonID, CInt(pType)}) Is Nothing Then
            DT.Rows.Add(pFromPersonID, pToPersonID, CInt(pType))
        End If
        If pCommit Then commit()
        Return True
    End Function

    ''' <summary>
    ''' Deletes the matching relations; -1 in any argument matches every value.
    ''' </summary>
    Friend Sub servicePPRelationDelete(ByVal pFromPersonID As Integer, ByVal pToPersonID As Integer, ByVal pType As Integer, ByVal pCommit As Boolean)
        If Not Initialize() Then Exit Sub
        Dim filter As String = "1=1"
        If pFromPersonID <> -1 Then filter &= " AND FromPersonID=" & pFromPersonID.ToString
        If pToPersonID <> -1 Then filter &= " AND ToPersonID=" & pToPersonID.ToString
        If pType <> -1 Then filter &= " AND RelationType=" & pType.ToString
        For Each row In DT.Select(filter)
            row.Delete()
        Next
        If pCommit Then commit()
    End Sub

    ''' <summary>
    ''' Deletes all relations and writes the file.
    ''' </summary>
    Friend Sub PPRelationDeleteAll()
        If Not Initialize() Then Exit Sub
        DT.Clear()
        commit()
    End Sub

    ''' <summary>
    ''' Writes the relation file.
    ''' </summary>
    Friend Sub commit()
        If Not Initialize() Then Exit Sub
        Dim filename As String = mDatabase.DatabaseDir & "\" & PPRelationFilename

        Dim del As String = ControlChars.Tab
        Try
            Using MyWriter As New StreamWriter(filename, False, System.Text.Encoding.UTF8)
                MyWriter.WriteLine("FromPersonID" & del & "ToPersonID" & del & "RelationType" & del & version.ToString)
                For Each row As DataRow In DT.Rows
                    MyWriter.WriteLine(row("FromPersonID").ToString & del & row("ToPersonID").ToString & del & row("RelationType").ToString)
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function selectRelations(ByVal pFilter As String, ByRef pResult As Collection) As Integer
        If pResult Is Nothing Then pResult = New Collection Else pResult.Clear()
        If Not Initialize() Then Return 0
        ' In the order stored: a chart's base charts come back as they were written (the first
        ' is the inner chart of a synastry).
        Dim selected As DataRow() = DT.Select(pFilter)
        For Each row As DataRow In DT.Rows
            If Array.IndexOf(selected, row) < 0 Then Continue For
            Dim relation As New DBHoroskopPPRelation
            relation.FromPersonID = row("FromPersonID")
            relation.ToPersonID = row("ToPersonID")
            relation.RelationType = row("RelationType")
            pResult.Add(relation)
        Next
        Return pResult.Count
    End Function

    ''' <summary>
    ''' Reads the relation file. TAB separated; line 1 is the header FromPersonID, ToPersonID,
    ''' RelationType, Version; then one relation per line.
    ''' </summary>
    Private Function readPPRelationFile() As Boolean
        Dim filename As String = mDatabase.DatabaseDir & "\" & PPRelationFilename
        If Not File.Exists(filename) Then Return False

        DT = New DataTable("PPRelation")
        DT.Columns.Add("FromPersonID", GetType(Integer))
        DT.Columns.Add("ToPersonID", GetType(Integer))
        DT.Columns.Add("RelationType", GetType(Integer))
        DT.PrimaryKey = New DataColumn() {DT.Columns("FromPersonID"), DT.Columns("ToPersonID"), DT.Columns("RelationType")}

        Dim line As String()
        Dim lineNr As Integer = 0
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename, System.Text.Encoding.Default)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(ControlChars.Tab)
            While Not MyReader.EndOfData
                Try
                    line = MyReader.ReadFields
                    lineNr += 1
                    If lineNr = 1 Then
                        version = line(3)
                    Else
                        DT.Rows.Add(CInt(line(0)), CInt(line(1)), CInt(line(2)))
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
