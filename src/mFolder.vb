' Keeps the list of folders (ID, name, type) in a tab-separated file in mDatabase.DatabaseDir and
' serves it from an in-memory DataTable. The first public call reads the whole file into DT and
' sets _init; later calls work on DT alone. Add, update and delete change DT and, unless pCommit
' is False, rewrite the whole file through writeFolderConfigFile. That function keeps a _bck copy
' via mFileServices and restores it when writing fails. A failed read leaves _init False and a
' failed write clears it, so the next call rebuilds DT from the file.
#Region "Imports"
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Collections.ObjectModel

#End Region ' Imports

Module mFolder

#Region "Classes"

    ''' <summary>
    ''' Plain copy of one table row, filled by folderGetAll; changing it touches neither DT nor the
    ''' file.
    ''' </summary>
    Public Class FolderItem

        Public FolderID As Integer
        Public FolderName As String
        Public FolderType As Integer

    End Class ' FolderItem

#End Region ' Classes

#Region "Members"

    ''' <summary>
    ''' In-memory copy of the file, replaced by each readFolderConfigFile call.
    ''' </summary>
    Private DT As DataTable
    Friend FolderConfigFilename As String = "folder.csv"
    ''' <summary>
    ''' True only after a complete read. Each public function reads the file first while it is
    ''' False.
    ''' </summary>
    Private _init As Boolean = False
    ''' <summary>
    ''' Highest value found in the file's fourth column. It is never reset, so a reread can only
    ''' raise it.
    ''' </summary>
    Private version As Integer = 0

#End Region ' Members

#Region "Read/Write File"

    Private Function readFolderConfigFile() As Boolean

        ' A new table each time, so rows from a partial earlier read are dropped.
        DT = New DataTable("Folder")

        DT.Columns.Add("FolderID", GetType(Integer))
        DT.Columns.Add("FolderName", GetType(String))
        DT.Columns.Add("FolderType", GetType(Integer))

        Dim PrimaryKeyColumns(1) As DataColumn
        PrimaryKeyColumns(0) = DT.Columns("FolderID")
        DT.PrimaryKey = PrimaryKeyColumns


        Dim my_file As String = mDatabase.DatabaseDir & "\" & FolderConfigFilename

        Dim currentRow As String()

        Dim count As Integer = 0
        Dim FolderID As Integer
        Dim FolderType As Integer

        ' Fields are tab-separated and may be quoted (see quoteField), so names can hold tabs,
        ' quotes and line breaks.
        Using MyReader As New FileIO.TextFieldParser(my_file, System.Text.Encoding.Default)

            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)

            While Not MyReader.EndOfData
                Try

                    currentRow = MyReader.ReadFields()

                    count += 1
                    ' The first record is the header line and is skipped.
                    If count > 1 Then

                        FolderID = CInt(currentRow(0))
                        FolderType = CInt(currentRow(2))
                        ' Only a row with a fourth field carries a version. The writer puts it on
                        ' the first data row alone, so later rows have three fields.
                        If currentRow.Length > 3 AndAlso CInt(currentRow(3)) > version Then
                            version = CInt(currentRow(3))
                        End If

                        DT.Rows.Add(FolderID, currentRow(1), FolderType)

                    End If

                Catch ex As FileIO.MalformedLineException
                    ' count is the number of records read before the bad one, header included,
                    ' because it is raised only after ReadFields succeeds.
                    MsgBox("Error in file " & my_file & " in line " & count.ToString & ": " & ex.Message)
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    ' Any error leaves _init False with DT partly filled, so the next public call
                    ' reads the file again.
                    Return False
                End Try
            End While


            MyReader.Close()

        End Using

        _init = True
        Return True

    End Function ' readFolderConfigFile

    ''' <summary>
    ''' Returns False when the file cannot be written. The old file then comes back from the
    ''' backup, and the next call reads the table again from it, so the change is not kept.
    ''' </summary>
    Private Function writeFolderConfigFile() As Boolean

        Dim myfile As String = mDatabase.DatabaseDir & "\" & FolderConfigFilename
        ' If this returns False, movedAside stays False and the Catch below does not delete the
        ' new file.
        Dim movedAside As Boolean = mFileServices.prepareForWrite(myfile)

        Dim tab As String = vbTab
        Dim i As Integer
        Dim s As String

        Try

            Using w As New StreamWriter(myfile, False, System.Text.Encoding.UTF8)

            ' Example output: the header, then 3<tab>"Docs"<tab>0<tab>2 for the first row and
            ' 5<tab>"Misc"<tab>0 for the rest; the trailing 2 is version.
            w.WriteLine("FolderID" & tab & "FolderName" & tab & "FolderType" & tab & "Version")
            ' Rows removed by folderDeleteID are already gone from DT.Rows. No AcceptChanges is
            ' called, so each row is still in the Added state, and Delete detaches it at once.
            For i = 0 To DT.Rows.Count - 1
                Dim row As DataRow = DT.Rows(i)
                s = row.Item("FolderID").ToString & tab
                s &= quoteField(row.Item("FolderName")) & tab
                s += row.Item("FolderType").ToString

                ' With an empty table there is no first row, so version is not written.
                If i = 0 Then
                    s &= tab & version.ToString
                End If

                w.WriteLine(s)
            Next

            End Using

        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message)
            ' Drops the partly written file only when a backup exists to take its place, so
            ' FileExistsRestore can move the backup back.
            If movedAside And File.Exists(myfile & "_bck") Then File.Delete(myfile)
            mFileServices.FileExistsRestore(myfile, True)
            ' The next call then rereads the restored file, discarding the change still held in
            ' DT.
            _init = False
            Return False
        End Try

        Return True

    End Function ' writeFolderConfigFile

#End Region

#Region "Folder"

    ''' <summary>
    ''' Appends one FolderItem per row to pResults without clearing it and returns the row count. 0
    ''' means either an empty list or a failed read.
    ''' </summary>
    Friend Function folderGetAll(pResults As Collection(Of FolderItem)) As Integer

        If Not _init AndAlso Not readFolderConfigFile() Then Return 0

        For i As Integer = 0 To DT.Rows.Count - 1
            Dim folder As New FolderItem()
            folder.FolderID = CInt(DT.Rows(i).Item("FolderID"))
            folder.FolderName = CStr(DT.Rows(i).Item("FolderName"))
            folder.FolderType = CInt(DT.Rows(i).Item("FolderType"))
            pResults.Add(folder)
        Next

        Return DT.Rows.Count

    End Function ' folderGetAll

    Friend Function folderSearchName(pFolerName As String) As Integer

        If Not _init AndAlso Not readFolderConfigFile() Then Return -1

        ' Single quotes are doubled for the Select filter literal, so O'Neil becomes FolderName =
        ' 'O''Neil'. A DataTable outside a DataSet compares case-insensitively by default, so
        ' "docs" also finds "Docs".
        Dim s As String = "FolderName = '" & Replace(pFolerName, "'", "''") & "'"
        Dim r As DataRow() = DT.Select(s, "")

        If r.Count <= 0 Then
            Return -1 ' not found
        End If

        ' With several matching rows, the first one Select returns wins.
        Return CInt(r(0).Item("FolderID"))

    End Function ' folderSearchName

    Friend Function folderAdd(pFolderName As String, Optional pCommit As Boolean = True) As Integer

        If Not _init AndAlso Not readFolderConfigFile() Then Return -1

        Dim i As Integer = folderSearchName(pFolderName)
        ' An existing name returns its ID instead of adding a second row.
        If i >= 0 Then Return i

        ' IDs are max + 1: with IDs 3 and 7 the new folder gets 8, and an empty table starts at 1.
        ' Freed IDs are not reused, and new folders get FolderType 0.
        Dim newID As Integer = CInt(maxID() + 1)
        DT.Rows.Add(newID, pFolderName, 0)

        ' With pCommit False the change lives only in DT until a later committing call writes the
        ' whole table.
        If pCommit Then
            ' On failure the new row stays in DT but _init is False, so the next call rereads the
            ' file and the folder is gone.
            If Not writeFolderConfigFile() Then Return -1
        End If

        Return newID

    End Function ' folderAdd

    Friend Function folderUpdateID(pFolderID As Integer, pFolderName As String, Optional pCommit As Boolean = True) As Boolean

        If Not _init AndAlso Not readFolderConfigFile() Then Return False

        ' The ID is an integer, so the filter needs no quoting.
        Dim s As String = "FolderID=" & pFolderID.ToString
        Dim r As DataRow() = DT.Select(s, "")

        If r.Count <= 0 Then
            Return False
        End If

        r(0).Item("FolderName") = pFolderName

        If pCommit Then
            If Not writeFolderConfigFile() Then Return False
        End If

        Return True

    End Function ' folderUpdateID

    Friend Function folderDeleteID(pFolderID As Integer, Optional pCommit As Boolean = True) As Boolean

        If Not _init AndAlso Not readFolderConfigFile() Then Return False

        Dim s As String = "FolderID=" & pFolderID.ToString
        Dim r As DataRow() = DT.Select(s, "")

        If r.Count <= 0 Then
            Return False
        End If

        ' Only the first matching row is removed.
        r(0).Delete()
        If pCommit Then
            If Not writeFolderConfigFile() Then Return False
        End If

        Return True

    End Function ' folderDeleteID

    Private Function maxID() As Long

        ' Sorts all rows by FolderID descending and takes the first, which is the largest ID; an
        ' empty table gives 0.
        Dim r() As DataRow = DT.Select(Nothing, "FolderID DESC")
        If r.Count <= 0 Then Return 0

        Return CLng(r(0).Item("FolderID"))

    End Function ' maxID

#End Region ' Folder

End Module
