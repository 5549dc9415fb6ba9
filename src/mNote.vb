Imports System.Data
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Module mNote
    '
    Private DT As DataTable
    Private _module As String = "mNote"
    '
    Friend NotesFilename As String = "notes.csv"
    Private _init As Boolean = False
    Private version As Integer = 0 '   current version
    '
    Private Function Initialize() As Boolean
        '
        If _init Then Return True
        '
        If readNotesFile() Then
            ' The flag is set only after a complete read. After a failed load every public call
            ' reads the file again into a new table, so rows from the partial read are dropped.
            _init = True
        End If
        '
        Return _init
    End Function
    '
    Private Function readNotesFile() As Boolean
        '
        Dim methode As String = "mNote\readNotesFile"
        Dim hstr1 As String
        Dim pk1(2) As DataColumn
        Dim horoscopeID As Integer
        Dim lineno As Integer = 0
        Dim hstrA() As String
        Dim noteType As Integer
        '
        '   create the table
        '
        DT = New DataTable("Note")
        '
        DT.Columns.Add("HoroscopeID", GetType(Integer))
        DT.Columns.Add("NoteType", GetType(Integer))
        DT.Columns.Add("Header", GetType(String))
        DT.Columns.Add("Text", GetType(String))
        '
        '   set primary key
        '
        pk1(0) = DT.Columns("HoroscopeID")
        ' HoroscopeID and NoteType together form the key, so each horoscope can have only one note
        ' per type. Adding a second row with the same pair throws, and while the file is being
        ' read that ends the load with False.
        pk1(1) = DT.Columns("NoteType")
        DT.PrimaryKey = pk1
        '
        '   Read datafile
        '
        hstr1 = mDatabase.DatabaseDir & "\" & NotesFilename
        ' If the file cannot be found, the load fails and every call that needs the table returns
        ' early.
        If Not mFileServices.FileExistsRestore(hstr1, True) Then Return False
        '
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(hstr1, Encoding.Default)
            MyReader.TextFieldType = FieldType.Delimited
            MyReader.SetDelimiters(ControlChars.Tab) ' instead of comma

            '
            While MyReader.EndOfData = False
                Try
                    hstrA = MyReader.ReadFields()
                    ' The count includes lines that are skipped as too short, so the numbers in
                    ' messages match the record position in the file.
                    lineno += 1
                    '
                    If hstrA.Length < 4 Then
                        mDebug.Logfile(methode, "Notes line too short; line-no: " & lineno.ToString, 1)
                        If mLicense.isDevelopmentVersion Then
                            System.Windows.MessageBox.Show("Notes file line too short; line-no: " & lineno.ToString, methode)
                        End If
                        Continue While
                    End If
                    '
                    '   first line: version
                    '
                    If lineno = 1 Then
                        ' The first line is the header that writeParameterFile writes. Its fifth
                        ' field holds the version, which is kept here and written back unchanged.
                        version = hstrA(4)
                        Continue While
                    End If
                    '
                    '   create a datarecord
                    '
                    horoscopeID = hstrA(0)
                    noteType = hstrA(1)
                    '       
                    DT.Rows.Add(horoscopeID, noteType, hstrA(2), hstrA(3))
                    '
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Error in file " & hstr1 & " in line " & lineno.ToString & ": " & ex.Message)
                    ' Returning False leaves _init unset, so the next call tries to read the file
                    ' again.
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False
                End Try
            End While
            '
            MyReader.Close() ' complete FieldReader, close file
            '
        End Using
        Return True
        '
    End Function
    '
    Private Sub writeParameterFile()
        '
        Dim hstr1 As String
        Dim i1 As Integer
        '
        If Not Initialize() Then Return
        '
        hstr1 = mDatabase.DatabaseDir & "\" & NotesFilename
        '
        If Not mFileServices.prepareForWrite(hstr1) Then Return
        '
        Try
            '
            Dim hstr2 As String
            Dim drow As DataRow
            Dim del As String = ControlChars.Tab
            '
            Using MyWriter As New StreamWriter(hstr1, False, System.Text.Encoding.UTF8)
            '
            '   Kopfzeile schreiben: Headings
            '                        Version
            '
            MyWriter.WriteLine("HoroscopeID" & del & "NoteType" & del & "Header" & del & "Text" & del & version.ToString)
            '
            For i1 = 0 To DT.Rows.Count - 1
                drow = DT.Rows(i1)
                hstr2 = drow("HoroscopeID").ToString & del
                hstr2 &= drow("NoteType").ToString & del
                hstr2 &= quoteField(drow("Header")) & del
                hstr2 &= quoteField(drow("Text")) & del
                drow = Nothing
                If i1 = 0 Then
                    hstr2 &= del & version.ToString
                End If
                MyWriter.WriteLine(hstr2)
                '
            Next
            '
            MyWriter.Close()
            End Using
            '
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message)
            '
        End Try
    End Sub
    '
    ''' <summary>
    ''' Get the header and text; return true if is an header and text available - else false
    ''' </summary>
    ''' <param name="pHoroscopeID"></param>
    ''' <param name="pReturnHeader"></param>
    ''' <param name="pReturnText"></param>
    ''' <param name="pNoteType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function noteGetHoroscopeID(ByVal pHoroscopeID As Integer, _
                                       ByRef pReturnHeader As String, _
                                       ByRef pReturnText As String, _
                                       Optional pNoteType As eNotesType = eNotesType.Notiz) As Boolean
        '
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        If Not Initialize() Then Return False
        '
        hstr1 = "HoroscopeID=" & pHoroscopeID.ToString & " AND NoteType=" & CInt(pNoteType).ToString
        rowsA = DT.Select(hstr1, "")
        ' When several rows match, the first one is used and the count is logged.
        If rowsA.Count <= 0 Then Return False
        '
        pReturnHeader = rowsA(0).Item("Header")
        pReturnText = rowsA(0).Item("Text").ToString.Replace("\n", ControlChars.CrLf)
        If rowsA.Count > 1 Then
            mDebug.Logfile(_module, "Strange: more than one notes record found for HoroscopeID: " & pHoroscopeID.ToString & " and NoteType: " & pNoteType.ToString & "; count: " & rowsA.Count.ToString, 1)
        End If
        Return True
        '
    End Function
    '
    ''' <summary>
    ''' Writes or creates a record for the horoscope ID with the right NoteType
    ''' </summary>
    ''' <param name="pHoroscopeID"></param>
    ''' <param name="pHeader"></param>
    ''' <param name="pText"></param>
    ''' <param name="pNoteType"></param>
    ''' <returns></returns>
    ''' <remarks>If this is called ensure to call noteFlush2DB() before program end to save the data to the database</remarks>
    Friend Function noteWrite(ByVal pHoroscopeID As Integer, _
                              ByVal pHeader As String, _
                              ByVal pText As String, _
                              Optional ByVal pNoteType As eNotesType = eNotesType.Notiz) As Boolean
        '
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        If Not Initialize() Then Return False
        '
        hstr1 = "HoroscopeID=" & pHoroscopeID.ToString & " AND NoteType=" & CInt(pNoteType).ToString
        rowsA = DT.Select(hstr1, "")
        '
        If rowsA.Count <= 0 Then
            '   create new record
            DT.Rows.Add(pHoroscopeID, pNoteType, pHeader, pText.Replace(ControlChars.CrLf, "\n"))
        Else
            '   write existing record
            rowsA(0).Item("Header") = pHeader
            rowsA(0).Item("Text") = pText.Replace(ControlChars.CrLf, "\n")
        End If
        Return True

    End Function
    '
    Friend Sub noteDelete(ByVal pHoroscopeID As Integer, _
                          Optional ByVal pNoteType As eNotesType = eNotesType.Notiz)
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        Initialize()
        '
        hstr1 = "HoroscopeID=" & pHoroscopeID.ToString & " AND NoteType=" & CInt(pNoteType).ToString
        rowsA = DT.Select(hstr1, "")
        '
        If rowsA.Count > 0 Then
            '   delete
            If rowsA.Count > 1 Then
                mDebug.Logfile(_module, "Strange: more than one notes record found for HoroscopeID: " & pHoroscopeID.ToString & " and NoteType: " & pNoteType.ToString & "; count: " & rowsA.Count.ToString, 1)
            End If

            ' Delete only marks the row. Select skips marked rows, and the change reaches the file
            ' only when noteFlush2DB is called.
            rowsA(0).Delete()
        End If
    End Sub
    '
    ''' <summary>
    ''' deletes all notes and writes the parameter file
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub noteDeleteAll()
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        Initialize()
        '
        hstr1 = "NoteType=" & CInt(eNotesType.Notiz).ToString
        rowsA = DT.Select(hstr1, "")
        '
        If rowsA.Count > 0 Then
            '   delete
            For i1 = 0 To rowsA.Count - 1
                rowsA(i1).Delete()
            Next
            noteFlush2DB()
        End If
        '
    End Sub
    '
    ''' <summary>
    ''' returns all stichworte in the list in correct order (alphabethical order)
    ''' </summary>
    ''' <param name="pStichwortList">List to get the elements (will be cleared)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StichworteGetAll(ByRef pStichwortList As List(Of clStichwortElement)) As Boolean
        '
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        '   init
        '
        If Not Initialize() Then Return False
        '
        If pStichwortList Is Nothing Then
            mDebug.Logfile("mNote/StichworteGetAll", "Kein List-element übergeben", 1)
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show("no list element provided", "mNote/StichworteGetAll")
            End If
            Return False
        End If
        '
        pStichwortList.Clear()
        '
        hstr1 = "NoteType=" & CInt(eNotesType.Stichworte).ToString
        ' Select already orders by Header. The Sort below orders again using
        ' clStichwortElement.CompareTo.
        rowsA = DT.Select(hstr1, "Header")
        '
        If rowsA.Count <= 0 Then Return False
        For i1 As Integer = 0 To rowsA.Count - 1
            Dim _Stichwort As New mNote.clStichwortElement
            _Stichwort.StichwortID = rowsA(i1).Item("HoroscopeID")
            _Stichwort.StichwortText = rowsA(i1).Item("Header")
            pStichwortList.Add(_Stichwort)
        Next
        pStichwortList.Sort()
        '
        Return True
        '
    End Function
    '
    Public Function StichwortGetStichwortID(ByVal pStichwortID As Integer) As String
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        If Not Initialize() Then Return ""
        '
        hstr1 = "HoroscopeID=" & pStichwortID.ToString & "AND NoteType=" & CInt(eNotesType.Stichworte).ToString
        rowsA = DT.Select(hstr1, "")
        If rowsA.Count <= 0 Then Return ""
        Return rowsA(0).Item("Header")
        '
    End Function
    '
    ''' <summary>
    ''' write new Stichwort with given <paramref name="pStichwortID"/> or create a new one (auto-increment)
    ''' </summary>
    ''' <param name="pStichwortID">ID to write to Stichwort header; if 0 provided a new one is used with the next higher upto now unused item</param>
    ''' <returns>True if succeeded</returns>
    ''' <remarks></remarks>
    Public Function StichwortWrite(ByVal pStichwortID As Integer, ByVal pStichwortText As String) As Boolean
        '
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        If Not Initialize() Then Return False
        '
        If pStichwortID > 0 Then
            '
            hstr1 = "HoroscopeID=" & pStichwortID.ToString & "AND NoteType=" & CInt(eNotesType.Stichworte).ToString
            rowsA = DT.Select(hstr1, "")
            If rowsA.Count > 0 Then
                rowsA(0).Item("Header") = pStichwortText
                Return True
            End If
            '
        End If
        '
        '   no record found or new record requested (ID=0)
        '       -> get new ID (Auto-inc)
        '
        If pStichwortID = 0 Then
            hstr1 = "NoteType=" & CInt(eNotesType.Stichworte).ToString
            ' The new ID is the highest keyword ID plus one, so with IDs 3 and 7 the next is 8.
            ' Gaps are never filled, and with no keywords the ID is 1.
            rowsA = DT.Select(hstr1, "HoroscopeID DESC")
            If rowsA.Count > 0 Then
                pStichwortID = rowsA(0).Item("HoroscopeID") + 1
            Else
                pStichwortID = 1
            End If
        End If
        '
        DT.Rows.Add(pStichwortID, eNotesType.Stichworte, pStichwortText, "")
        Return True
        '
    End Function
    '
    ''' <summary>
    ''' Search for given header text and return the stichwortID
    ''' When not existing creates a new one
    ''' </summary>
    ''' <param name="pStichwortText"></param>
    ''' <returns>Returns the stichwortID</returns>
    ''' <remarks></remarks>
    Public Function StichwortImport(ByVal pStichwortText As String) As Integer
        '
        Dim rowsA() As DataRow
        Dim hstr1 As String
        Dim neueID As Integer
        '
        If Not Initialize() Then Return False
        '
        '   get record for given text
        '
        hstr1 = "Header='" & Replace(pStichwortText, "'", "''") & "' AND NoteType=" & CInt(eNotesType.Stichworte).ToString
        rowsA = DT.Select(hstr1, "")
        '
        '   if record exists just return the ID
        '
        If rowsA.Count > 0 Then
            Return rowsA(0).Item("HoroscopeID")
        End If
        '
        '   record does not exist. get a new ID (next higher number) and create record
        '
        hstr1 = "NoteType=" & CInt(eNotesType.Stichworte).ToString
        ' This uses the same numbering rule as StichwortWrite: the highest keyword ID plus one, or
        ' 1 when there are none.
        rowsA = DT.Select(hstr1, "HoroscopeID DESC")
        If rowsA.Count > 0 Then
            neueID = rowsA(0).Item("HoroscopeID") + 1
        Else
            neueID = 1
        End If
        '
        DT.Rows.Add(neueID, eNotesType.Stichworte, pStichwortText, "")
        Return neueID
        '
    End Function
    '
    ''' <summary>
    ''' delete the given <paramref name="pStichwortID"/>; also removes all relations from Horoscope to Table/Stichwort
    ''' It is the job of the caller to remove all relations from planetPoint to Stichwort before
    ''' </summary>
    ''' <param name="pStichwortID"></param>
    ''' <remarks></remarks>
    Public Sub StichwortDelete(ByVal pStichwortID As Integer)
        Dim rowsA() As DataRow
        Dim hstr1 As String
        '
        If Not Initialize() Then Return
        '
        hstr1 = "HoroscopeID=" & pStichwortID.ToString & "AND NoteType=" & CInt(eNotesType.Stichworte).ToString
        rowsA = DT.Select(hstr1, "")
        If rowsA.Count > 0 Then
            '
            '   now delete from string-table and from relations htmlStichworte_Horoskop
            '
            rowsA(0).Delete()
            ' The keyword's relations are removed only when the keyword row was found.
            mDBServiceHoroskop.PPRelationDelete(-1, pStichwortID, 4, True)
        End If
        '
    End Sub
    '
    Friend Sub noteFlush2DB()
        '
        writeParameterFile()
        '
    End Sub
    '
    Public Enum eNotesType
        Notiz = 1
        Stichworte = 10
    End Enum
    '
    Public Class clStichwortElement
        Implements IComparable(Of clStichwortElement)

        Friend StichwortID As Integer
        Friend StichwortText As String
        '
        Friend Function CompareTo(ByVal other As clStichwortElement) As Integer Implements IComparable(Of clStichwortElement).CompareTo
            ' A positive result when other is Nothing sorts Nothing before any element.
            If other Is Nothing Then Return 100
            Return StichwortText.CompareTo(other.StichwortText)
        End Function

    End Class

End Module
