Imports System.Data
Imports System.IO
Imports System.Windows.Controls

''' <summary>
''' Place database. location.csv is read into a DataTable on first use (or by locationInitialize)
''' and written back whenever a change is made with pCommit = True. Unlike the country files it is
''' copied from the program folder only if missing, so places added by the user survive.
''' </summary>
Public Module mLocation

    ''' <summary>
    ''' One place. Laenge is the longitude in degrees with East negative, Breite the latitude with
    ''' South negative; TimezoneOffset and ManualOffset are hours east of UT.
    ''' </summary>
    Public Class OrtItem
        Public OrtID As Integer
        Public Name As String
        Public AltName As String
        Public Laenge As Single
        Public Breite As Single
        Public CountryCode As String
        Public TimezoneOffset As Single
        ''' <summary>
        ''' Not stored in location.csv: a horoscope keeps its own manual offset.
        ''' </summary>
        Public UseManualOffset As Boolean
        Public ManualOffset As Single
        ''' <summary>
        ''' The Geo map shows places with Priority >= a zoom-dependent limit (1 or more); 0 = never.
        ''' </summary>
        Public Priority As Integer
        Public Region As String

        ''' <summary>
        ''' The ComboBox shows each item through ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Friend locationFileName As String = "location.csv"
    Private locationDT As DataTable
    Private locationInit As Boolean = False
    ''' <summary>
    ''' Highest Version found in the file; written on every row.
    ''' </summary>
    Private version As Integer = 0

    ''' <summary>
    ''' (Re)reads location.csv into memory.
    ''' </summary>
    Friend Sub locationInitialize()
        locationInit = readLocationFile()
    End Sub

    Private Function Initialize() As Boolean
        If Not locationInit Then locationInit = readLocationFile()
        Return locationInit
    End Function

    ''' <summary>
    ''' Fills the existing pResult with place pOrtID.
    ''' </summary>
    ''' <returns>pOrtID if found, else 0</returns>
    Friend Function locationGetID(ByVal pOrtID As Integer, ByRef pResult As OrtItem) As Integer
        If Not Initialize() Then Return 0
        Dim foundRows As DataRow() = locationDT.Select("LocationID=" & pOrtID.ToString)
        If foundRows.Count = 0 Then Return 0
        rowToItem(foundRows(0), pResult)
        Return pOrtID
    End Function

    ''' <summary>
    ''' Fills the ComboBox with the places of one country (by name) and selects pSelectedOrtID.
    ''' </summary>
    Friend Sub locationFillCombo(ByVal pCountryCode As String, ByVal pComboBox As ComboBox, ByVal pSelectedOrtID As Integer)
        Dim places As New Collection(Of OrtItem)
        pComboBox.Items.Clear()
        locationGetCountryCode(pCountryCode, places)
        For Each place In places
            pComboBox.Items.Add(place)
            If place.OrtID = pSelectedOrtID Then pComboBox.SelectedItem = place
        Next
    End Sub

    ''' <summary>
    ''' Searches places whose Name or AltName is LIKE pName (no case; * and % are wildcards).
    ''' </summary>
    ''' <param name="pOnlyThisCountry">True: only places with CountryCode pCountryCode; False: all
    ''' countries, pCountryCode is not used</param>
    ''' <returns>number of places found (more than 1: not unique); pResult holds them by name</returns>
    Friend Function locationFindName(ByVal pName As String, ByRef pResult As Collection(Of OrtItem),
                                     ByVal pOnlyThisCountry As Boolean, ByVal pCountryCode As String) As Integer
        Dim search As String = "(Name LIKE '" & Replace(pName, "'", "''") & "' OR AltName LIKE '" & Replace(pName, "'", "''") & "')"
        If pOnlyThisCountry Then search &= " AND CountryCode='" & Replace(pCountryCode, "'", "''") & "'"
        Return selectPlaces(search, "Name ASC", pResult)
    End Function

    ''' <summary>
    ''' Name search as locationFindName, within pCountryCode unless it is empty.
    ''' </summary>
    Friend Function locationGetName(ByVal pName As String, ByRef pResult As Collection(Of OrtItem), ByVal pCountryCode As String) As Integer
        Return locationFindName(pName, pResult, pCountryCode.Length > 0, pCountryCode)
    End Function

    ''' <summary>
    ''' All places of a country, by name.
    ''' </summary>
    Friend Function locationGetCountryCode(ByVal pCountryCode As String, ByRef pResult As Collection(Of OrtItem)) As Integer
        Return selectPlaces("CountryCode='" & Replace(pCountryCode, "'", "''") & "'", "Name ASC", pResult)
    End Function

    ''' <summary>
    ''' All places with Priority >= pMinPriority, for the Geo map.
    ''' </summary>
    Friend Function locationGetPriority(ByVal pMinPriority As Integer, ByRef pResult As Collection(Of OrtItem)) As Integer
        Return selectPlaces("Priority >= " & pMinPriority.ToString, "Priority DESC", pResult)
    End Function

    ''' <summary>
    ''' Adds a place.
    ''' </summary>
    ''' <param name="pNotUsed1">callers pass False; its meaning is not known from the code</param>
    ''' <param name="pNotUsed2">callers pass False; its meaning is not known from the code</param>
    ''' <returns>the new OrtID (highest ID + 1), 0 on failure</returns>
    Friend Function locationAdd(ByVal pName As String, ByVal pAltName As String, ByVal pCountryCode As String,
                                ByVal pBreite As Single, ByVal pLaenge As Single, ByVal pTimezoneOffset As Single,
                                ByVal pPriority As Integer, ByVal pRegion As String, ByVal pCommit As Boolean,
                                Optional ByVal pNotUsed1 As Boolean = False, Optional ByVal pNotUsed2 As Boolean = False) As Integer
        If Not Initialize() Then Return 0
        Dim newID As Integer = 1
        If locationDT.Rows.Count > 0 Then newID = CInt(locationDT.Compute("MAX(LocationID)", "")) + 1
        locationDT.Rows.Add(newID, pCountryCode, pName, pAltName, pRegion, CInt(pBreite * 100000.0F), CInt(pLaenge * 100000.0F),
                            CInt(pTimezoneOffset * 100.0F), pPriority)
        If pCommit Then writeLocationFile()
        Return newID
    End Function

    ''' <summary>
    ''' Overwrites place pOrtID.
    ''' </summary>
    ''' <returns>True if the place exists (and was changed)</returns>
    Friend Function locationUpdate(ByVal pOrtID As Integer, ByVal pName As String, ByVal pAltName As String, ByVal pCountryCode As String,
                                   ByVal pBreite As Single, ByVal pLaenge As Single, ByVal pTimezoneOffset As Single,
                                   ByVal pPriority As Integer, ByVal pRegion As String, ByVal pCommit As Boolean) As Boolean
        If Not Initialize() Then Return False
        Dim foundRows As DataRow() = locationDT.Select("LocationID=" & pOrtID.ToString)
        If foundRows.Count = 0 Then Return False
        With foundRows(0)
            .Item("CountryCode") = pCountryCode
            .Item("Name") = pName
            .Item("AltName") = pAltName
            .Item("Region") = pRegion
            .Item("Latitude100000") = CInt(pBreite * 100000.0F)
            .Item("Longitude100000") = CInt(pLaenge * 100000.0F)
            .Item("TimezoneOffset100") = CInt(pTimezoneOffset * 100.0F)
            .Item("Priority") = pPriority
        End With
        If pCommit Then writeLocationFile()
        Return True
    End Function

    Friend Sub locationDeleteID(ByVal pOrtID As Integer, ByVal pCommit As Boolean)
        If Not Initialize() Then Exit Sub
        For Each row In locationDT.Select("LocationID=" & pOrtID.ToString)
            row.Delete()
        Next
        If pCommit Then writeLocationFile()
    End Sub

    ''' <summary>
    ''' Returns the place with this name (or alternative name) in this country; adds it with the
    ''' given data if there is none.
    ''' </summary>
    ''' <param name="pInserted">True if a place was added</param>
    ''' <param name="pNotUsed">callers pass False; its meaning is not known from the code</param>
    ''' <returns>OrtID, 0 on failure</returns>
    Friend Function locationFindOrCreate(ByVal pName As String, ByVal pAltName As String, ByVal pCountryCode As String,
                                         ByVal pLatitude As Double, ByVal pLongitude As Double, ByVal pTimezoneOffset As Single,
                                         ByVal pCommit As Boolean, ByRef pInserted As Boolean, ByVal pPriority As Integer,
                                         Optional ByVal pNotUsed As Boolean = False) As Integer
        Dim found As New Collection(Of OrtItem)
        pInserted = False
        If locationFindName(pName, found, True, pCountryCode) > 0 Then Return found(0).OrtID
        Dim newID As Integer = locationAdd(pName, pAltName, pCountryCode, pLatitude, pLongitude, pTimezoneOffset, pPriority, "", pCommit)
        pInserted = newID > 0
        Return newID
    End Function

    ''' <summary>
    ''' Clears pResult and fills it with the rows matching the filter.
    ''' </summary>
    Private Function selectPlaces(ByVal pFilter As String, ByVal pSort As String, ByRef pResult As Collection(Of OrtItem)) As Integer
        pResult.Clear()
        If Not Initialize() Then Return 0
        For Each row In locationDT.Select(pFilter, pSort)
            Dim place As New OrtItem
            rowToItem(row, place)
            pResult.Add(place)
        Next
        Return pResult.Count
    End Function

    Private Sub rowToItem(ByVal pRow As DataRow, ByVal pItem As OrtItem)
        pItem.OrtID = pRow("LocationID")
        pItem.CountryCode = pRow("CountryCode")
        pItem.Name = pRow("Name")
        pItem.AltName = pRow("AltName")
        pItem.Region = pRow("Region")
        pItem.Breite = CSng(pRow("Latitude100000")) / 100000.0F
        pItem.Laenge = CSng(pRow("Longitude100000")) / 100000.0F
        pItem.TimezoneOffset = CSng(pRow("TimezoneOffset100")) / 100.0F
        pItem.Priority = pRow("Priority")
    End Sub

    ''' <summary>
    ''' Reads location.csv. TAB separated; a line whose first field is "LocationID" is the header.
    ''' Columns: LocationID, CountryCode, Name, AltName, Region, Latitude*100000 (North +),
    ''' Longitude*100000 (East -), TimezoneOffset*100 (hours east of UT), Priority, Version.
    ''' </summary>
    Private Function readLocationFile() As Boolean
        Dim filename As String = mDatabase.DatabaseDir & "\" & locationFileName
        If Not File.Exists(filename) Then Return False

        locationDT = New DataTable("location")
        locationDT.Columns.Add("LocationID", GetType(Integer))
        locationDT.Columns.Add("CountryCode", GetType(String))
        locationDT.Columns.Add("Name", GetType(String))
        locationDT.Columns.Add("AltName", GetType(String))
        locationDT.Columns.Add("Region", GetType(String))
        locationDT.Columns.Add("Latitude100000", GetType(Integer))
        locationDT.Columns.Add("Longitude100000", GetType(Integer))
        locationDT.Columns.Add("TimezoneOffset100", GetType(Integer))
        locationDT.Columns.Add("Priority", GetType(Integer))
        Dim pk(0) As DataColumn
        pk(0) = locationDT.Columns("LocationID")
        locationDT.PrimaryKey = pk

        Dim line As String()
        Dim lineNr As Integer = 0
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename, System.Text.Encoding.Default)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)
            While Not MyReader.EndOfData
                Try
                    line = MyReader.ReadFields
                    lineNr += 1
                    If line(0) <> "LocationID" Then
                        version = Math.Max(version, CInt(line(9)))
                        locationDT.Rows.Add(CInt(line(0)), line(1), line(2), line(3), line(4), CInt(line(5)), CInt(line(6)), CInt(line(7)), CInt(line(8)))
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

    Private Sub writeLocationFile()
        Dim filename As String = mDatabase.DatabaseDir & "\" & locationFileName

        Dim sep As String = ControlChars.Tab
        Try
            Using MyWriter As New StreamWriter(filename, False, System.Text.Encoding.UTF8)
                MyWriter.WriteLine("LocationID" & sep & "CountryCode" & sep & "Name" & sep & "AltName" & sep & "Region" & sep &
                                   "Latitude100000" & sep & "Longitude100000" & sep & "TimezoneOffset100" & sep & "Priority" & sep & "Version")
                For Each row As DataRow In locationDT.Rows
                    MyWriter.WriteLine(row("LocationID").ToString & sep & row("CountryCode") & sep & row("Name") & sep &
                                       row("AltName") & sep & row("Region") & sep & row("Latitude100000").ToString & sep &
                                       row("Longitude100000").ToString & sep & row("TimezoneOffset100").ToString & sep &
                                       row("Priority").ToString & sep & version.ToString)
                Next
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Module
