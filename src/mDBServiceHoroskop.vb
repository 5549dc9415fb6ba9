' Keeps every stored horoscope (a person, the birth date and time, and the birth place) in one
' in-memory DataTable keyed by PersonID. The table is loaded from a tab-separated file by the
' first call that needs it, and the whole file is rewritten only when commit runs. InitService
' loads the table once; the load, write, search, birthday and delete methods then all work on that
' table. _getRow and the shared CRows array hold the rows most recently selected. Fractional
' values are stored as scaled integers (hours ×100, coordinates ×100000) and divided back on load.
' Person-to-person and folder relations, notes and parameters are reached through calls to other
' modules, which this module forwards to and commits or clears together with its own data.
Imports System.Windows

Module mDBServiceHoroskop
    Private _module As String = "mDBServiceHoroskop"
    ''' <summary>
    ''' filename of file containing client data
    ''' </summary>
    ''' <remarks></remarks>
    Public HoroscopeFilename As String = "HoroscopeData.csv"

    ''' <summary>
    ''' Result codes returned by serviceHoroscopeWrite, PersonCheckUnique and PPRelationWrite.
    ''' </summary>
    Public Enum DBServiceResult
        Success
        NotInit
        NotSpecified
        Duplicate
        Notfound

    End Enum
    ''' <summary>
    ''' type for internal storage of Horoskope data, used in a Collection
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure DBHoroskopGeburtstagItem
        ''' <summary>
        ''' Filled only by PersonFindGeburtstag; NextBirthdayInDays is the sort key of its result
        ''' list.
        ''' </summary>
        Public PersonId As Integer
        Public WebID As Integer
        Public FirstName As String
        Public LastName As String
        Public HoroscopeType As Integer
        Public Year As Integer
        Public Month As Integer
        Public Day As Integer
        Public NextBirthdayInDays As Integer
    End Structure
    ''' <summary>
    ''' type for internal storage of Horoskope data, used in a Collection
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure DBHoroskopPersonItem
        Public PersonId As Integer
        Public WebID As Integer
        Public Anrede As Integer
        Public FirstName As String
        Public LastName As String
        Public HoroscopeType As Integer
        Public HouseSystem As Integer
        ''' <summary>
        ''' LastUsed has no column in the table; PersonFindName reads it from the parameter store
        ''' for each person it returns.
        ''' </summary>
        Public LastUsed As DateTime
        ''' <summary>
        ''' Persisted as text in the form yyyyMMddHHmmss, so 2:05:09 pm on 3 July 2024 becomes
        ''' 20240703140509.
        ''' </summary>
        Public LastHorDataUpdate As DateTime
        Public doSync As Boolean
        Public isDeleted As Boolean
    End Structure
    Public Structure DBHoroskopPersonOrt
        Public PersonID As Integer
        Public CountryCode As String
        Public OrtID As Integer
        ''' <summary>
        ''' TimezoneOffset, ManualOffset, Longitude and Latitude are kept as Single here, but the
        ''' table stores them as integers scaled by 100 or 100000.
        ''' </summary>
        Public TimezoneOffset As Single
        Public UseManualOffset As Integer
        Public ManualOffset As Single
        Public OrtName As String
        Public Longitude As Single
        Public Latitude As Single
    End Structure
    Public Structure DBHoroskopDateTime
        Public PersonID As Integer
        Public Day As Integer
        Public Month As Integer
        Public Year As Integer
        Public Hour As Integer
        Public Minute As Integer
        Public Second As Integer
        Public BeforeChrist As Integer
        Public Calendar As Integer
        Public DaylightSavingActive As Integer
        ''' <summary>
        ''' Stored ×100 in DLSOffset100, so an offset of 1.0 hour is saved as 100.
        ''' </summary>
        Public DaylightSaving As Single
        Public ProgressionDirection As Integer
    End Structure

    ''' <summary>
    ''' Set only after the file has been read without error; while it is False, writeHoroscopeFile
    ''' writes nothing.
    ''' </summary>
    Private _ServiceInit As Boolean = False
    ''' <summary>
    ''' Holds every horoscope row in file order; its columns match the file's fields one to one and
    ''' in the same order.
    ''' </summary>
    Private DT As DataTable

    ''' <summary>
    ''' Shared result of the last DT.Select. _getRow, PersonFindName and the new-ID path of
    ''' serviceHoroscopeWrite all overwrite it, so callers must read CRows(0) right after _getRow
    ''' and before calling any other of these methods.
    ''' </summary>
    Private CRows() As DataRow
    ''' <summary>
    ''' Read from field 29 of the header line and written back at the end of the header, so it
    ''' survives a load and save unchanged.
    ''' </summary>
    Private version As Integer


    ''' <summary>
    ''' Loads the file at most once. A failed load leaves _ServiceInit False, so the next call tries
    ''' again with a freshly built table.
    ''' </summary>
    Friend Function InitService() As Boolean
        If _ServiceInit Then Return True

        If Not readHoroscopeFile() Then Return False

        _ServiceInit = True

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds DT from scratch and fills it from the file. Returns False if the file cannot be
    ''' found or restored, on a malformed line, or on any other exception, for example a repeated
    ''' PersonID, which breaks the primary key. Rows read before the failure stay in DT.
    ''' </summary>
    Private Function readHoroscopeFile() As Boolean
        Dim myname As String = "mDBServiceHoroskop\readHoroscopeFile"

        DT = New DataTable("HoroscopeData")
        DT.Columns.Add("isDeleted", GetType(Integer))
        DT.Columns.Add("PersonID", GetType(Integer))
        DT.Columns.Add("WebID", GetType(Integer))
        DT.Columns.Add("HoroscopeType", GetType(Integer))
        DT.Columns.Add("Salutation", GetType(Integer))
        DT.Columns.Add("FirstName", GetType(String))
        DT.Columns.Add("LastName", GetType(String))
        DT.Columns.Add("HouseSystem", GetType(Integer))
        DT.Columns.Add("LastHorUpdateDate", GetType(String))
        DT.Columns.Add("doSync", GetType(Integer))
        DT.Columns.Add("Day", GetType(Integer))
        DT.Columns.Add("Month", GetType(Integer))
        DT.Columns.Add("Year", GetType(Integer))
        DT.Columns.Add("Hour", GetType(Integer))
        DT.Columns.Add("Minute", GetType(Integer))
        DT.Columns.Add("Second", GetType(Integer))
        DT.Columns.Add("BeforeChrist", GetType(Integer))
        DT.Columns.Add("Calendar", GetType(Integer))
        DT.Columns.Add("DLSActive", GetType(Integer))
        DT.Columns.Add("DLSOffset100", GetType(Integer))
        DT.Columns.Add("ProgressionDirection", GetType(Integer))
        DT.Columns.Add("CountryCode", GetType(String))
        DT.Columns.Add("LocationID", GetType(Integer))
        DT.Columns.Add("LocationName", GetType(String))
        DT.Columns.Add("Longitude100000", GetType(Long))
        DT.Columns.Add("Latitude100000", GetType(Long))
        DT.Columns.Add("TimezoneOffset100", GetType(Integer))
        DT.Columns.Add("UseManualOffset", GetType(Integer))
        DT.Columns.Add("ManualOffset100", GetType(Integer))

        ' Only element 0 is set, so PersonID alone is the key and DT.Rows.Add throws on a repeated
        ' ID.
        Dim pk(1) As DataColumn
        pk(0) = DT.Columns("PersonID")
        DT.PrimaryKey = pk

        ' Both the read and the write build the path as DatabaseDir, a backslash, and
        ' HoroscopeFilename.
        Dim HoroscopeFilePath As String = DatabaseDir & "\" & HoroscopeFilename
        If Not FileExistsRestore(HoroscopeFilePath, True) Then
            Return False
        End If


        Dim line As String()
        Dim lineNr As Integer = 0
        '
        ' spezialfunktionen zum Einlesen von CSV-Dateien gibt er in VisualBasic vor,
        ' hier machen wir uns das zu Nutze
        '
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(HoroscopeFilePath, System.Text.Encoding.Default)
            '
            ' tabulator-separated File auslesen
            '
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)
            While Not MyReader.EndOfData
                Try
                    line = MyReader.ReadFields
                    lineNr += 1
                    ' Lines with fewer than 29 fields are logged, shown only in development
                    ' builds, and skipped, so loading carries on.
                    If line.Length < 29 Then
                        Logfile(myname, "Horoscope Data line too short; line-no: " & lineNr.ToString, 1)
                        If isDevelopmentVersion Then
                            MessageBox.Show("Horoscope Data line too short; line-no: " & lineNr.ToString, myname)
                        End If
                    Else
                        ' The first line is the header that writeHoroscopeFile produces. Only its
                        ' field 29, the version, is used; the column names are ignored.
                        If lineNr = 1 Then
                            version = myCInt(line(29), lineNr)
                        Else
                            ' Field positions 0 to 28 follow the column order of DT, because
                            ' DT.Rows.Add below assigns its values by position.
                            Dim isDeleted As Integer = myCInt(line(0), lineNr)
                            Dim PersonId As Integer = myCInt(line(1), lineNr)
                            Dim WebID As Integer = myCInt(line(2), lineNr)
                            Dim Horoscopetype As Integer = myCInt(line(3), lineNr)
                            Dim Anrede As Integer = myCInt(line(4), lineNr)
                            Dim FirstName As String = line(5)
                            Dim LastName As String = line(6)
                            Dim Housesystem As Integer = myCInt(line(7), lineNr)
                            Dim LastHoroscopeModificationTime As String = line(8)
                            Dim doSync As Integer = myCInt(line(9), lineNr)
                            Dim Day As Integer = myCInt(line(10), lineNr)
                            Dim Month As Integer = myCInt(line(11), lineNr)
                            Dim Year As Integer = myCInt(line(12), lineNr)
                            Dim Hour As Integer = myCInt(line(13), lineNr)
                            Dim Minute As Integer = myCInt(line(14), lineNr)
                            Dim Second As Integer = myCInt(line(15), lineNr)
                            Dim BeforeChrist As Integer = myCInt(line(16), lineNr)
                            Dim Calendar As Integer = myCInt(line(17), lineNr)
                            Dim DLSActive As Integer = myCInt(line(18), lineNr)
                            Dim DLSOffset As Integer = myCInt(line(19), lineNr)
                            Dim ProgressionDirection As Integer = myCInt(line(20), lineNr)
                            Dim CountryCode As String = line(21)
                            Dim LocationID As Integer = myCInt(line(22), lineNr)
                            Dim LocationName As String = line(23)
                            ' Coordinates stay as scaled Long values here; serviceLoadHoroscope
                            ' divides them by 100000 on read-out.
                            Dim Longitude As Long = myCLng(line(24), lineNr)
                            Dim Latitude As Long = myCLng(line(25), lineNr)
                            Dim TimezoneOffset As Integer = myCInt(line(26), lineNr)
                            Dim UseManualOffset As Integer = myCInt(line(27), lineNr)
                            Dim ManualOffset As Integer = myCInt(line(28), lineNr)
                            DT.Rows.Add(isDeleted, _
                                        PersonId, _
                                        WebID, _
                                        Horoscopetype, _
                                        Anrede, _
                                        FirstName, _
                                        LastName, _
                                        Housesystem, _
                                        LastHoroscopeModificationTime, _
                                        doSync, _
                                        Day, _
                                        Month, _
                                        Year, _
                                        Hour, _
                                        Minute, _
                                        Second, _
                                        BeforeChrist, _
                                        Calendar, _
                                        DLSActive, _
                                        DLSOffset, _
                                        ProgressionDirection, _
                                        CountryCode, _
                                        LocationID, _
                                        LocationName, _
                                        Longitude, _
                                        Latitude, _
                                        TimezoneOffset, _
                                        UseManualOffset, _
                                        ManualOffset)
                        End If
                    End If

                Catch exMLF As FileIO.MalformedLineException
                    Logfile(myname, "Error in file " & HoroscopeFilePath & " in line " & lineNr.ToString & ": " & exMLF.Message, 0)
                    MessageBox.Show("Error in file " & HoroscopeFilePath & " in line " & lineNr.ToString & ": " & exMLF.Message, myname)

                    ' Returning inside the Using still disposes the reader, but DT keeps the rows
                    ' read so far and _ServiceInit stays False.
                    Return False
                Catch ex As Exception
                    Logfile(myname, "internal error " & HoroscopeFilePath & " in line " & lineNr.ToString & ": " & ex.Message, 0)
                    MessageBox.Show("internal error parsing file: " & HoroscopeFilePath & "; " & ex.Message)
                    Return False
                End Try
            End While
            MyReader.Close()
        End Using


        Return True
    End Function

    ''' <summary>
    ''' Overwrites the whole file from DT: a header line, then one line per row in current row
    ''' order. Nothing is written unless prepareForWrite succeeds and the service has been
    ''' initialised, so a failed or missing load never writes over the file with a partial or empty
    ''' table. Write errors are only shown in a message box.
    ''' </summary>
    Private Sub writeHoroscopeFile()
        Dim HoroscopeFilePath As String = DatabaseDir & "\" & HoroscopeFilename
        If prepareForWrite(HoroscopeFilePath) Then
            Const sep As String = vbTab
            If DT IsNot Nothing Then
                If _ServiceInit Then
                    Try
                        Using FileWriter As New System.IO.StreamWriter(HoroscopeFilePath, False, System.Text.Encoding.UTF8)

                        ' The header names the 29 columns and ends with the version, which puts
                        ' the version at field 29, where readHoroscopeFile looks for it.
                        FileWriter.WriteLine("isDeleted" & sep & _
                                             "PersonID" & sep & _
                                             "WebID" & sep & _
                                             "HoroscopeType" & sep & _
                                             "Salutation" & sep & _
                                             "FirstName" & sep & _
                                             "LastName" & sep & _
                                             "HouseSystem" & sep & _
                                             "LastHorUpdateDate" & sep & _
                                             "doSync" & sep & _
                                             "Day" & sep & _
                                             "Month" & sep & _
                                             "Year" & sep & _
                                             "Hour" & sep & _
                                             "Minute" & sep & _
                                             "Second" & sep & _
                                             "BeforeChrist" & sep & _
                                             "Calendar" & sep & _
                                             "DLSActive" & sep & _
                                             "DLSOffset100" & sep & _
                                             "ProgressionDirection" & sep & _
                                             "CountryCode" & sep & _
                                             "LocationID" & sep & _
                                             "LocationName" & sep & _
                                             "Longitude100000" & sep & _
                                             "Latitude100000" & sep & _
                                             "TimezoneOffset100" & sep & _
                                             "UseManualOffset" & sep & _
                                             "ManualOffset100" & sep & _
                                             version.ToString)

                        ' Rows removed by serviceDeleteHoroscope are no longer in DT.Rows, because
                        ' rows added with DT.Rows.Add are never accepted and Delete removes them
                        ' outright. So every row visited here can still be read.
                        For peRowIndex As Integer = 0 To DT.Rows.Count - 1
                            Dim pe As DataRow = DT.Rows(peRowIndex)

                            ' Each record ends with a trailing tab after ManualOffset100, so a
                            ' written line splits into 30 fields, the last one empty.
                            Dim record As String = pe("isDeleted").ToString & sep
                            record &= pe("PersonID").ToString & sep
                            record &= pe("WebID").ToString & sep
                            record &= pe("HoroscopeType").ToString & sep
                            record &= pe("Salutation").ToString & sep
                            record += pe("FirstName") + sep
                            record += pe("LastName") + sep
                            record &= pe("HouseSystem").ToString & sep
                            record += pe("LastHorUpdateDate") + sep
                            record &= pe("doSync").ToString & sep
                            record &= pe("Day").ToString & sep
                            record &= pe("Month").ToString & sep
                            record &= pe("Year").ToString & sep
                            record &= pe("Hour").ToString & sep
                            record &= pe("Minute").ToString & sep
                            record &= pe("Second").ToString & sep
                            record &= pe("BeforeChrist").ToString & sep
                            record &= pe("Calendar").ToString & sep
                            record &= pe("DLSActive").ToString & sep
                            record &= pe("DLSOffset100").ToString & sep
                            record &= pe("ProgressionDirection").ToString & sep
                            record += pe("CountryCode") + sep
                            record &= pe("LocationID").ToString & sep
                            record += pe("LocationName") + sep
                            record &= pe("Longitude100000").ToString & sep
                            record &= pe("Latitude100000").ToString & sep
                            record &= pe("TimezoneOffset100").ToString & sep
                            record &= pe("UseManualOffset").ToString & sep
                            record &= pe("ManualOffset100").ToString & sep
                            FileWriter.WriteLine(record)
                        Next

                        End Using
                    Catch ex As Exception
                        MessageBox.Show(ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Commit all changes on database
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub commit()
        ' Saves the horoscope file first, then relations, notes and parameters. All four stores
        ' are written on every commit, whatever changed.
        writeHoroscopeFile()
        mPPRelation.commit()
        noteFlush2DB()
        mParameter.Flush2DB(True)

    End Sub

    ''' <summary>
    ''' Reuses CRows when its first row is still attached and has the requested PersonID; otherwise
    ''' it selects again. Returns False when no row matches. On True the row is in CRows(0).
    ''' </summary>
    Private Function _getRow(pPersonID As Integer) As Boolean
        If CRows IsNot Nothing AndAlso CRows.Count > 0 Then
            ' A row that has been deleted or detached must not be read, so such a cached row
            ' forces a fresh Select.
            If Not CRows(0).RowState = DataRowState.Deleted And Not CRows(0).RowState = DataRowState.Detached Then
                If CRows(0)("PersonID") = pPersonID Then
                    Return True
                End If
            End If
        End If
        ' The filter is built from an Integer, so no quoting is needed.
        Dim sql As String = "PersonID=" & pPersonID.ToString
        CRows = DT.Select(sql, "")
        If CRows.Count = 0 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' write horoscope; if pPerson.PersonID=0 then a new horoscope will be written, newPersonID will be set
    ''' otherwise the horoscope with PersonID will be overwritten;
    ''' newPersonID = pPersonID
    ''' </summary>
    ''' <param name="pPerson"></param>
    ''' <param name="pDateTime">start-date and time for horoscope</param>
    ''' <param name="pOrt">location for horoscope</param>
    ''' <param name="newPersonID">unique ID</param>
    ''' <returns>True if success</returns>
    ''' <remarks></remarks>
    Friend Function serviceHoroscopeWrite(ByRef pPerson As DBHoroskopPersonItem, pDateTime As DBHoroskopDateTime, pOrt As DBHoroskopPersonOrt, ByRef newPersonID As Integer) As DBServiceResult

        ' Strings that are Nothing become empty. pPerson is ByRef, so this change also reaches the
        ' caller; pOrt is ByVal, so its changes stay local.
        If Not InitService() Then Return DBServiceResult.NotInit

        If pPerson.FirstName Is Nothing Then
            pPerson.FirstName = ""
        End If
        If pPerson.LastName Is Nothing Then
            pPerson.LastName = ""
        End If
        If pOrt.CountryCode Is Nothing Then
            pOrt.CountryCode = ""
        End If
        If pOrt.OrtName Is Nothing Then
            pOrt.OrtName = ""
        End If
        ' An empty location name triggers a lookup by OrtID. Its name and coordinates then replace
        ' the caller's, and an unknown ID gives "unknown" at 0,0.
        If pOrt.OrtName.Length = 0 Then
            'Today, all customer download into db don't have locationName, so we have to get it by ID
            Dim Ort As mLocation.OrtItem = New mLocation.OrtItem
            If locationGetID(pOrt.OrtID, Ort) <= 0 Then
                Ort.Name = "unknown"
                Ort.Laenge = 0.0
                Ort.Breite = 0.0
            End If
            pOrt.OrtName = Ort.Name
            pOrt.Longitude = Ort.Laenge
            pOrt.Latitude = Ort.Breite
        End If


        ' A positive PersonId overwrites the existing row, or returns Notfound if there is none.
        ' No uniqueness check is made on this path. Zero or a negative value creates a new row.
        If pPerson.PersonId > 0 Then
            If Not _getRow(pPerson.PersonId) Then
                Return DBServiceResult.Notfound
            End If
            Dim pe As DataRow = CRows(0)

            pe("isDeleted") = pPerson.isDeleted
            pe("PersonID") = pPerson.PersonId
            pe("WebID") = pPerson.WebID
            pe("HoroscopeType") = pPerson.HoroscopeType
            pe("Salutation") = pPerson.Anrede
            pe("FirstName") = pPerson.FirstName
            pe("LastName") = pPerson.LastName
            pe("HouseSystem") = pPerson.HouseSystem
            pe("LastHorUpdateDate") = pPerson.LastHorDataUpdate.ToString("yyyyMMddHHmmss")
            pe("doSync") = pPerson.doSync
            pe("Day") = pDateTime.Day
            pe("Month") = pDateTime.Month
            pe("Year") = pDateTime.Year
            pe("Hour") = pDateTime.Hour
            pe("Minute") = pDateTime.Minute
            pe("Second") = pDateTime.Second
            pe("BeforeChrist") = pDateTime.BeforeChrist
            pe("Calendar") = pDateTime.Calendar
            pe("DLSActive") = pDateTime.DaylightSavingActive
            ' Scaling with a float multiply and rounding: DaylightSaving 1.0 gives 100, and
            ' Longitude 8.54321 gives 854321 give or take Single rounding.
            pe("DLSOffset100") = CInt(pDateTime.DaylightSaving * 100.0F)
            pe("ProgressionDirection") = pDateTime.ProgressionDirection
            pe("CountryCode") = pOrt.CountryCode
            pe("LocationID") = pOrt.OrtID
            pe("LocationName") = pOrt.OrtName
            pe("Longitude100000") = CLng(pOrt.Longitude * 100000.0F)
            pe("Latitude100000") = CLng(pOrt.Latitude * 100000.0F)
            pe("UseManualOffset") = pOrt.UseManualOffset
            pe("ManualOffset100") = CInt(pOrt.ManualOffset * 100.0F)
            pe("TimezoneOffset100") = CInt(pOrt.TimezoneOffset * 100.0F)
            newPersonID = pPerson.PersonId
            Return DBServiceResult.Success
        Else
            ' A non-deleted person with the same type, first name and last name blocks the insert.
            ' newPersonID then comes back holding that person's ID and no row is added.
            If PersonCheckUnique(pPerson.HoroscopeType, pPerson.FirstName, pPerson.LastName, newPersonID) = DBServiceResult.Duplicate Then Return DBServiceResult.Duplicate

            ' The new ID is the highest ID plus one, counting rows marked deleted. With IDs 3 and
            ' 7 present the new one is 8; with an empty table it is 1. This replaces CRows with
            ' all rows, which _getRow then detects by the PersonID check.
            CRows = DT.Select("", "PersonID DESC")
            If CRows.Count > 0 Then
                pPerson.PersonId = CRows(0)("PersonID") + 1
            Else
                pPerson.PersonId = 1
            End If
            ' Values are given in column order, so these must stay in step with the column list in
            ' readHoroscopeFile.
            DT.Rows.Add( _
                        pPerson.isDeleted, _
                        pPerson.PersonId, _
                        pPerson.WebID, _
                        pPerson.HoroscopeType, _
                        pPerson.Anrede, _
                        pPerson.FirstName, _
                        pPerson.LastName, _
                        pPerson.HouseSystem, pPerson.LastHorDataUpdate.ToString("yyyyMMddHHmmss"), _
                        pPerson.doSync, _
                        pDateTime.Day, _
                        pDateTime.Month, _
                        pDateTime.Year, _
                        pDateTime.Hour, _
                        pDateTime.Minute, _
                        pDateTime.Second, _
                        pDateTime.BeforeChrist, _
                        pDateTime.Calendar, _
                        pDateTime.DaylightSavingActive, _
                        CInt(pDateTime.DaylightSaving * 100.0F), _
                        pDateTime.ProgressionDirection, _
                        pOrt.CountryCode, _
                        pOrt.OrtID, _
                        pOrt.OrtName, _
                        CLng(pOrt.Longitude * 100000.0F), _
                        CLng(pOrt.Latitude * 100000.0F), _
                        CInt(pOrt.TimezoneOffset * 100.0F), _
                        pOrt.UseManualOffset, _
                        CInt(pOrt.ManualOffset * 100.0F) _
                        )

            newPersonID = pPerson.PersonId
            Return DBServiceResult.Success
        End If

    End Function

    ''' <summary>
    ''' load horoskop with personID into fields
    ''' </summary>
    ''' <param name="pPersonID">personID to search for</param>
    ''' <param name="resultPerson">person-data</param>
    ''' <param name="resultDateTime">date and time</param>
    ''' <param name="resultOrt">location</param>
    ''' <returns>false, if personID not found</returns>
    ''' <remarks></remarks>
    Friend Function serviceLoadHoroscope(pPersonID As Integer, _
                                         ByRef resultPerson As DBHoroskopPersonItem, _
                                         ByRef resultDateTime As DBHoroskopDateTime, _
                                         ByRef resultOrt As DBHoroskopPersonOrt) As Boolean

        ' Reverses the scaling done on write, for example DLSOffset100 150 becomes 1.5 and
        ' Longitude100000 854321 becomes 8.54321. The ByRef results are filled only when the ID is
        ' found.
        If Not InitService() Then Return False
        If Not _getRow(pPersonID) Then
            Return False
        End If

        Dim pe As DataRow = CRows(0)

        ' The integer column converts to Boolean, so any nonzero value reads as deleted.
        resultPerson.isDeleted = pe("isDeleted")
        resultPerson.PersonId = pe("PersonID")
        resultPerson.WebID = pe("WebID")
        resultPerson.HoroscopeType = pe("HoroscopeType")
        resultPerson.Anrede = pe("Salutation")
        resultPerson.FirstName = pe("FirstName")
        resultPerson.LastName = pe("LastName")
        resultPerson.HouseSystem = pe("HouseSystem")
        ' ParseExact uses the current culture and throws if the stored text is not exactly
        ' yyyyMMddHHmmss.
        resultPerson.LastHorDataUpdate = DateTime.ParseExact(pe("LastHorUpdateDate"), "yyyyMMddHHmmss", Nothing)
        resultPerson.doSync = pe("doSync")


        resultDateTime.Day = pe("Day")
        resultDateTime.Month = pe("Month")
        resultDateTime.Year = pe("Year")
        resultDateTime.Hour = pe("Hour")
        resultDateTime.Minute = pe("Minute")
        resultDateTime.Second = pe("Second")
        resultDateTime.BeforeChrist = pe("BeforeChrist")
        resultDateTime.Calendar = pe("Calendar")
        resultDateTime.DaylightSavingActive = pe("DLSActive")
        resultDateTime.DaylightSaving = CSng(pe("DLSOffset100")) / 100.0
        resultDateTime.ProgressionDirection = pe("ProgressionDirection")

        resultOrt.CountryCode = pe("CountryCode")
        resultOrt.OrtID = pe("LocationID")
        resultOrt.OrtName = pe("LocationName")
        resultOrt.Longitude = CSng(pe("Longitude100000")) / 100000.0
        resultOrt.Latitude = CSng(pe("Latitude100000")) / 100000.0
        resultOrt.UseManualOffset = pe("UseManualOffset")
        resultOrt.ManualOffset = CSng(pe("ManualOffset100")) / 100.0
        resultOrt.TimezoneOffset = CSng(pe("TimezoneOffset100")) / 100.0

        Return True
    End Function

    ''' <summary>
    ''' load horoskop with personID into fields
    ''' </summary>
    ''' <param name="pPersonID">personID to search for</param>
    ''' <param name="resultPerson">person-data</param>
    ''' <returns>false, if personID not found</returns>
    ''' <remarks></remarks>
    Friend Function serviceLoadHoroscope(pPersonID As Integer, _
                                         ByRef resultPerson As DBHoroskopPersonItem) As Boolean

        ' Passing Nothing for the ByRef structures makes temporary default values, so the date and
        ' location are read and then discarded.
        Return serviceLoadHoroscope(pPersonID, resultPerson, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' find all Persons with Name in first or last name
    ''' </summary>
    ''' <param name="pName">name to be searched for</param>
    ''' <param name="ResultItems">resulting collection of items of DBHoroskopPersonItem</param>
    ''' <returns>number of items in ResultItems</returns>
    ''' <remarks>resultItems are sorted ascending by Lastname</remarks>
    Public Function PersonFindName(pName As String, ByRef ResultItems As Collection, Optional pIncludingDeleted As Boolean = False) As Integer
        ' ResultItems is cleared first and must already exist. The returned count matches the
        ' number of items added.
        If Not InitService() Then Return 0

        ResultItems.Clear()
        ' Single quotes are doubled so a name containing an apostrophe stays inside the filter
        ' literal. No wildcards are added, so pName must contain them itself for a partial match;
        ' without them, LIKE matches the whole name only.
        Dim searchName As String = Replace(pName, "'", "''")
        Dim sql As String
        If pIncludingDeleted Then
            sql = "FirstName LIKE '" & searchName & "' or LastName LIKE '" & searchName & "'"
        Else
            sql = "(FirstName LIKE '" & searchName & "' or LastName LIKE '" & searchName & "') AND isDeleted<>1"
        End If
        ' Overwrites the shared CRows, so any row cached for _getRow is replaced here.
        CRows = DT.Select(sql, "LastName ASC")

        For i = 0 To CRows.Count - 1
            Dim pe As New DBHoroskopPersonItem

            pe.PersonId = CRows(i)("PersonID")
            pe.Anrede = CRows(i)("Salutation")
            pe.FirstName = CRows(i)("FirstName")
            pe.LastName = CRows(i)("Lastname")
            pe.HoroscopeType = CRows(i)("HoroscopeType")
            pe.HouseSystem = CRows(i)("HouseSystem")
            pe.isDeleted = CRows(i)("isDeleted") = 1
            pe.WebID = CRows(i)("WebID")
            pe.LastHorDataUpdate = DateTime.ParseExact(CRows(i)("LastHorUpdateDate"), "yyyyMMddHHmmss", Nothing)
            pe.doSync = CRows(i)("doSync")
            ' Each found person costs one parameter lookup for the last-used date.
            pe.LastUsed = ParameterHorGetDateTime(eParameterType.Unspecified, pe.PersonId, 0, eParameterID.ParIDHor_LastUsed, Nothing)

            ResultItems.Add(pe)
        Next
        Return CRows.Count
    End Function

    ''' <summary>
    ''' Lists non-deleted Radix horoscopes ordered by how many days remain until each person's next
    ''' birthday, counted from today at midnight. The count is returned.
    ''' </summary>
    Public Function PersonFindGeburtstag(ByRef ResultItems As Collection) As Integer
        If Not InitService() Then Return 0
        ResultItems.Clear()

        Dim BDay As New clDateTime
        Dim today As New clDateTime
        today.Year = Now.Year
        today.Month = Now.Month
        today.Day = Now.Day
        today.Hour = 0
        today.Minute = 0
        today.Second = 0
        today.CalcJD()

        ' One slot per table row; slots for skipped rows keep their defaults (FirstName Nothing, 0
        ' days) and are dropped after sorting.
        Dim BDays(DT.Rows.Count - 1) As DBHoroskopGeburtstagItem
        '
        ' temporary Data for sorting
        '
        For i = 0 To DT.Rows.Count - 1
            If DT.Rows(i)("HoroscopeType") = clHoroskop.eHoroskopType.Radix And DT.Rows(i)("isDeleted") <> 1 Then
                BDays(i).PersonId = DT.Rows(i)("PersonID")
                BDays(i).WebID = DT.Rows(i)("WebID")
                BDays(i).Year = DT.Rows(i)("Year")
                BDays(i).Month = DT.Rows(i)("Month")
                BDays(i).Day = DT.Rows(i)("Day")
                BDays(i).FirstName = DT.Rows(i)("FirstName")
                BDays(i).LastName = DT.Rows(i)("LastName")
                BDays(i).HoroscopeType = DT.Rows(i)("HoroscopeType")
                BDay.Year = today.Year
                BDay.Month = BDays(i).Month
                BDay.Day = BDays(i).Day
                BDay.Hour = 0
                BDay.Minute = 0
                BDay.Second = 0
                BDay.CalcJD()
                ' A birthday already passed this year moves to next year. With today 10 March and
                ' a birthday on 5 March, the count is 360 days; a birthday today gives 0.
                If BDay.JD < today.JD Then
                    BDay.Year += 1
                    BDay.CalcJD()
                End If
                ' Int truncates the Julian-day difference to whole days.
                BDays(i).NextBirthdayInDays = Int(BDay.JD - today.JD)

            End If
        Next

        '
        ' sort list 
        ' very basic sort algorithm which repeats the loop as long as a replacement is made
        '
        Dim mChanged As Boolean = True
        ' Bubble sort, ascending by days: passes repeat until a full pass makes no swap. Empty
        ' slots sort to the front because they hold 0.
        Do While mChanged
            mChanged = False
            For i As Integer = 0 To DT.Rows.Count - 2
                If BDays(i).NextBirthdayInDays > BDays(i + 1).NextBirthdayInDays Then
                    Dim mTemp As DBHoroskopGeburtstagItem = BDays(i)
                    BDays(i) = BDays(i + 1)
                    BDays(i + 1) = mTemp
                    mChanged = True
                End If
            Next
        Loop

        For i = 0 To DT.Rows.Count - 1
            Dim mDBHor As New DBHoroskopGeburtstagItem
            mDBHor = BDays(i)
            ' Keeps only the filled slots, since skipped rows never got a FirstName.
            If mDBHor.FirstName IsNot Nothing Then
                ResultItems.Add(mDBHor)
            End If
        Next
        Return ResultItems.Count

    End Function

    ''' <summary>
    ''' Checks, if a Person with Name and Horoscopetype already exists;
    ''' if unique, or duplicates are deleted and bDelete=true: return success
    ''' if duplicate ID existing and pDelete=false then return Duplicate and pPersonID=existing ID
    ''' </summary>
    ''' <param name="pHoroskopType">Horoscopetype to be checked for</param>
    ''' <param name="pFirstName"></param>
    ''' <param name="pLastName"></param>
    ''' <param name="pPersonID">if duplicate, contains the ID of the duplicate</param>
    ''' <param name="pDelete">true: duplicates will be deleted, but the new Person is not created yet !</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PersonCheckUnique(pHoroskopType As clHoroskop.eHoroskopType, pFirstName As String, pLastName As String, ByRef pPersonID As Integer, Optional pDelete As Boolean = False) As DBServiceResult
        ' Exact match on type and both names among rows not marked deleted, with quotes doubled as
        ' in PersonFindName. The method reads DT directly, so it needs the table to be loaded
        ' already.
        Dim sql As String = "HoroscopeType=" & CInt(pHoroskopType).ToString & " AND FirstName='" & Replace(pFirstName, "'", "''") & "' AND LastName='" & Replace(pLastName, "'", "''") & "' AND isDeleted<>1"
        Dim DTR As DataRow() = DT.Select(sql, "")
        If DTR.Count > 0 Then
            '
            ' at least one new PersonID is found: duplicate Name, action depending on in pDelete
            '
            If pDelete Then
                ' Each match goes through DeleteAllPersonID, which by default only marks the row
                ' deleted and commits nothing.
                For i = 0 To DTR.Count - 1
                    DeleteAllPersonID(DTR(i)("PersonID"))
                Next
                Return DBServiceResult.Success
            Else
                ' With several matches, the first row in table order is reported.
                pPersonID = DTR(0)("PersonID")
                Return DBServiceResult.Duplicate
            End If
        End If
        Return DBServiceResult.Success
    End Function

    ''' <summary>
    ''' Requires at least one direction flag and a positive ID; otherwise it shows a message and
    ''' returns 0 without querying.
    ''' </summary>
    Public Function GetPPRelation(pPersonID As Integer, ByRef pPPRelationList As Collection, pFromPersonID As Boolean, pToPersonID As Boolean,
                                  Optional pPPRelationType As mPPRelation.eRefHoroskopType = eRefHoroskopType.none) As Integer
        '
        ' check if pPersonId is in pPerson
        '
        If Not pFromPersonID And Not pToPersonID Then
            MessageBox.Show("Technischer Fehler, pFromPersonID=False und pToPersonID=False", "mDBServiceHoroskop.GetPPRelation")
            Return 0
        End If
        If pPersonID <= 0 Then
            MessageBox.Show("Technischer Fehler, pPersonID=0", "mDBServiceHoroskop.GetPPRelation")
            Return 0
        End If
        Return servicePPRelationGetID(pPersonID, pPPRelationList, pFromPersonID, pToPersonID, pPPRelationType)
    End Function

    Public Function PPRelationsGetAll(ByRef pResultItems As Collection) As Integer
        Return servicePPRelationsGetAll(pResultItems)
    End Function


    ''' <summary>
    ''' get persons from a folder or all, eventually including subfolders
    ''' </summary>
    ''' <param name="pFolderID">0: all non-deleted persons without folder; if >0: persons in folder FolderID</param>
    ''' <param name="pPersonList">collection of persons</param>
    ''' <param name="pSubHoroskope">true: eventually include subfolders</param>
    ''' <remarks>collection contains PersonID only; pPersonList is cleared!</remarks>
    Public Sub FolderGetPersonID(pFolderID As Integer, ByRef pPersonList As System.Collections.ObjectModel.Collection(Of Integer), pSubHoroskope As Boolean)
        ' Builds the list in two steps. First it collects the folder members (or, for folder 0,
        ' the non-deleted persons with no folder relation), and z records how many there are. If
        ' pSubHoroskope is set, it then adds persons with a Radix relation pointing to them, one
        ' level and then a second level.
        Dim PPRelations As New Collection
        Dim i, z, z2 As Integer
        '
        ' prepare
        '
        pPersonList.Clear()
        '
        ' Root? than we have to search all non-deleted persons that have no folder relation
        '
        If pFolderID = 0 Then
            For i = 0 To DT.Rows.Count - 1
                If DT.Rows(i)("isDeleted") <> 1 Then
                    ' A count of 0 for relations of type ToFolder starting at this person means
                    ' the person sits in no folder.
                    If servicePPRelationGetID(DT.Rows(i)("PersonID"), PPRelations, True, False, eRefHoroskopType.ToFolder) = 0 Then
                        pPersonList.Add(DT.Rows(i)("PersonID"))
                    End If
                End If
            Next

        Else
            '
            ' search all persons in folder pFolderId
            '
            servicePPRelationGetID(pFolderID, PPRelations, False, True, eRefHoroskopType.ToFolder)
            ' The folder is the target of the relation, so the persons are the FromPersonID ends.
            For i = 1 To PPRelations.Count
                pPersonList.Add(PPRelations.Item(i).FromPersonID)
            Next
        End If
        z = pPersonList.Count

        If pSubHoroskope Then
            '
            ' add all persons with relationship to the person already found
            '
            For i = 0 To pPersonList.Count - 1
                servicePPRelationGetID(pPersonList(i), PPRelations, False, True, eRefHoroskopType.ToRadix)
                With PPRelations
                    For z2 = 1 To .Count
                        pPersonList.Add(.Item(z2).FromPersonID)
                    Next
                End With
            Next
            '
            ' add all persons with relationship to the persons already found
            ' we won't eventually add more persons if the found persons appear more than in one relationship
            '
            For i = z To pPersonList.Count - 1
                servicePPRelationGetID(pPersonList(i), PPRelations, False, True, eRefHoroskopType.ToRadix)
                With PPRelations
                    For z2 = 1 To .Count
                        pPersonList.Add(.Item(z2).FromPersonID)
                    Next
                End With
            Next
            '
            ' remove duplicates personIDs
            ' this wouldn't be necessary, cause clients do nothing here
            '
            i = 0
            ' Removes later repeats of each ID and keeps the first occurrence. z2 advances only
            ' when nothing was removed, because RemoveAt shifts the next item into place.
            While i < pPersonList.Count - 1
                z2 = i + 1
                While z2 < pPersonList.Count
                    If pPersonList(i) = pPersonList.Item(z2) Then
                        pPersonList.RemoveAt(z2)
                    Else
                        z2 += 1
                    End If
                End While
                i += 1
            End While
        End If

    End Sub

    ''' <summary>
    ''' create new relationship between two personIDs
    ''' </summary>
    ''' <param name="pPPRelationType">type of relationship</param>
    ''' <param name="pFromPersonID">From-ID</param>
    ''' <param name="pToPersonID">To-ID</param>
    ''' <param name="Commit">write data to database immediately?</param>
    ''' <returns>resultcode (Success if successful)</returns>
    ''' <remarks></remarks>
    Public Function PPRelationWrite(pPPRelationType As eRefHoroskopType, pFromPersonID As Integer, pToPersonID As Integer, Commit As Boolean) As DBServiceResult
        ' Collapses the Boolean result into Success or NotSpecified.
        If Not servicePPRelationWrite(pPPRelationType, pFromPersonID, pToPersonID, Commit) Then
            Return DBServiceResult.NotSpecified
        End If
        Return DBServiceResult.Success
    End Function

    ''' <summary>
    ''' Commit all relationship changes on database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PPRelationCommit()
        mPPRelation.commit()
    End Sub


    ''' <summary>
    ''' Delete Relationship; if pFromPersonID or pToPersonID = -1, it's not specified, so all persons from or ... will be deleted 
    ''' </summary>
    ''' <param name="pFromPersonID">relationship from Person-ID, if = -1 then me neglect pFromPersonID in this field</param>
    ''' <param name="pToPersonID">relationship to Person-ID, if = -1 then me neglect pToPersonID in this field</param>
    ''' <param name="pPPRelationType">type of relation or -1 for all types</param>
    ''' <remarks></remarks>
    Public Sub PPRelationDelete(pFromPersonID As Integer, pToPersonID As Integer, Optional pPPRelationType As Integer = -1, Optional pCommit As Boolean = True)
        Logfile("PPRelationDelete", "fromPersonID: " & pFromPersonID.ToString & "; toPersonID: " & pToPersonID.ToString, 2)
        servicePPRelationDelete(pFromPersonID, pToPersonID, pPPRelationType, pCommit)
    End Sub

    ''' <summary>
    ''' By default only marks the person deleted; no relations or notes are touched and nothing is
    ''' committed.
    ''' </summary>
    Public Sub DeleteAllPersonID(pPersonID As Integer, Optional pMarkAsDeleted As Boolean = True)
        serviceDeleteHoroscope(pPersonID, pMarkAsDeleted, False)
    End Sub

    ''' <summary>
    ''' delete Horoscope with pPersonID, day or note 
    ''' </summary>
    ''' <param name="pPersonID">PersonID</param>
    ''' <param name="pMarkAsDeleted">true: don't delete Horoscope, but mark it as deleted</param>
    ''' <remarks></remarks>
    Public Sub serviceDeleteHoroscope(pPersonID As Integer, pMarkAsDeleted As Boolean, pCommit As Boolean)
        ' Does nothing when the ID is not found. Marking keeps the row, its relations and its
        ' notes; the hard delete removes all of them.
        If Not InitService() Then Exit Sub
        If Not _getRow(pPersonID) Then Exit Sub

        Logfile("serviceDeleteHoroskope", "PersonID: " & pPersonID.ToString & "; markDeleted: " & pMarkAsDeleted.ToString, 2)
        If pMarkAsDeleted Then
            With CRows(0)
                .Item("isDeleted") = 1
                ' The update timestamp moves to now in the stored format, so the marked row reads
                ' as modified.
                .Item("LastHorUpdateDate") = Now.ToString("yyyyMMddHHmmss")
            End With
        Else
            ' The row was added and never accepted, so Delete removes it from DT.Rows at once.
            CRows(0).Delete()

            servicePPRelationDelete(pPersonID, -1, -1, False)   ' from pPersonID to all types will be deleted
            servicePPRelationDelete(-1, pPersonID, 1, False) ' form all pPersonID to type Radix will be deleted
            '
            ' now delete day and notes
            '
            noteDelete(pPersonID, eNotesType.Notiz)
            ParameterDelete(eParameterType.Unspecified, pPersonID, 0, eParameterID.ParIDHor_LastUsed, False)
            ParameterDelete(eParameterType.Unspecified, pPersonID, 0, eParameterID.ParIDHor_InGeburtstagskalenderAufnehmen, False)
            If pCommit Then
                commit()
            End If
        End If

    End Sub

    ''' <summary>
    ''' cleanup deleted charts
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeleteAllMarkedHoroskopes(pOnlyWithoutWebID As Boolean)
        Dim i As Integer = 0
        Logfile("DeleteAllMarkedHoroskpes", "Cleanup deleted charts", 2)
        ' A hard delete removes the current row and shifts the rest down, so i is stepped back to
        ' look at the same index again. With pOnlyWithoutWebID, only marked rows whose WebID is 0
        ' are removed.
        While i < DT.Rows.Count
            If pOnlyWithoutWebID Then
                If DT.Rows(i)("isDeleted") = 1 And DT.Rows(i)("WebID") = 0 Then
                    serviceDeleteHoroscope(DT.Rows(i)("PersonID"), False, False)
                    i -= 1
                End If
            Else
                If DT.Rows(i)("isDeleted") = 1 Then
                    serviceDeleteHoroscope(DT.Rows(i)("PersonID"), False, False)
                    i -= 1
                End If
            End If
            i += 1
        End While
        ' Each delete ran without a commit, so one commit at the end saves them all.
        commit()
    End Sub

    Public Sub DeleteAllHoroskopes()
        ' The empty table is written out by commit before relations and notes are cleared.
        DT.Clear()
        commit()
        PPRelationDeleteAll()
        noteDeleteAll()
    End Sub

    ''' <summary>
    ''' Load, change doSync, write back: the loaded PersonId is positive, so the write takes the
    ''' update path. Returns True whenever the load succeeded, whatever the write returns.
    ''' </summary>
    Public Function setDoSync(pPersonID As Integer, pDoSync As Boolean, pCommit As Boolean) As Boolean
        Dim resultPerson As DBHoroskopPersonItem
        Dim resultDateTime As DBHoroskopDateTime
        Dim resultOrt As DBHoroskopPersonOrt
        Dim resultID As Integer

        If Not serviceLoadHoroscope(pPersonID, resultPerson, resultDateTime, resultOrt) Then Return False
        resultPerson.doSync = pDoSync
        serviceHoroscopeWrite(resultPerson, resultDateTime, resultOrt, resultID)
        If pCommit Then
            commit()
        End If
        Return True
    End Function

    Public Function PersonItemString(pPersonItem As DBHoroskopPersonItem, Optional pTypeShort As Boolean = False) As String
        '
        ' erzeugt einen String aufgrund der gelieferten Horoskop-Informationen
        '
        Dim result As String = (pPersonItem.FirstName & " " & pPersonItem.LastName).Trim
        If pTypeShort Then
            ' The short form keeps the first three characters of the type text, so that text needs
            ' at least three characters or Substring throws.
            PersonItemString = STxt(eTxt.HoroskopType, pPersonItem.HoroscopeType).ToString.Substring(0, 3) & ": " & result
        Else
            PersonItemString = STxt(eTxt.HoroskopType, pPersonItem.HoroscopeType) & ": " & result
        End If


    End Function


End Module
