' Loads a tab-separated country file into a shared DataTable the first time any lookup runs. It
' then answers lookups from that table: it fills a ComboBox, finds a country by full code (after
' remapping old codes), by name, or by short code, and writes the table back to the same file. The
' lookups share countryDT and countryInit. Each one calls readCountryFromFile first if the table
' is not loaded yet. The Name column used for display is built from getLanguage(), so it must
' match one of the Name columns created at load time.
Imports System.Windows
Imports System.Windows.Controls

Public Module mCountry

    ''' <summary>
    ''' Provides information about a single country.
    ''' </summary>
    Public Class LandItem
        ''' <summary>
        ''' Results are copied into a LandItem that the caller already owns. The lookup functions
        ''' assign these fields on the object passed ByRef and never create a new one, so passing
        ''' Nothing would fail when the first field is set.
        ''' </summary>
        Public CountryCode As String
        Public Name As String
        ''' <summary>
        ''' Holds hours, derived from the file's integer hundredths. For example, 550 becomes 5.5
        ''' and -350 becomes -3.5.
        ''' </summary>
        Public DefaultTimezone As Single
        Public IsRegion As Integer
        ''' <summary>
        ''' A ComboBox with LandItem objects as items shows this text, so the display is the name in
        ''' the language chosen when the item was filled.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class
    ''' <summary>
    ''' Filled once by readCountryFromFile and read by every lookup and by countryWriteToFile.
    ''' CountryCode is its primary key.
    ''' </summary>
    Private countryDT As DataTable
    Friend countryFileName As String = "country.csv"
    ''' <summary>
    ''' Set to True only after a complete, successful read. After a failed read it stays False, so
    ''' the next lookup rebuilds the table from the file.
    ''' </summary>
    Dim countryInit = False
    ''' <summary>
    ''' Holds the highest Version value seen in the file. countryWriteToFile writes this single
    ''' value on every row.
    ''' </summary>
    Dim version As Integer = 0

    ''' <summary>
    ''' Rebuilds the list in order of the current-language name and selects the entry whose code
    ''' equals pSelectedCountyCode. If no code matches, or the file cannot be read, the box is left
    ''' without a selection.
    ''' </summary>
    Public Sub CountryFillCombo(ByRef cBox As ComboBox, pSelectedCountyCode As String)
        If Not countryInit Then
            If readCountryFromFile() = False Then Exit Sub
        End If
        Dim SelectedLandIndex = -1
        cBox.Items.Clear()

        ' Fill the combo with name in current language
        Dim CountryName As String
        CountryName = "Name" & getLanguage()

        ' Get all countries for the given language
        Dim foundRows As DataRow() = countryDT.Select(Nothing, CountryName & " ASC")
        For Each row In foundRows
            Dim newItem As New LandItem
            newItem.CountryCode = row.Item("CountryCode")
            ' Converts stored hundredths to hours. For example, 100 becomes 1.0.
            newItem.DefaultTimezone = CSng(row.Item("DefaultTimezone100")) / 100
            ' The column was created as "isRegion". This lookup by "IsRegion" relies on the
            ' case-insensitive column name lookup of DataColumnCollection.
            newItem.IsRegion = row.Item("IsRegion")

            newItem.Name = row.Item(CountryName)
            cBox.Items.Add(newItem)
            If pSelectedCountyCode = newItem.CountryCode Then
                ' CountryCode is the primary key, so at most one row can set this index.
                SelectedLandIndex = cBox.Items.IndexOf(newItem)
            End If
        Next
        If SelectedLandIndex >= 0 Then cBox.SelectedIndex = SelectedLandIndex

    End Sub
    ''' <summary>
    ''' This routine searches a country by a short CountryCode
    ''' </summary>
    Public Function CountryGetCode(ByVal pCountryCode As String, ByRef CountryResultItem As LandItem) As Boolean
        ' The caller's LandItem is filled only when True is returned.
        If Not countryInit Then
            If readCountryFromFile() = False Then Return False
        End If
        If pCountryCode Is Nothing Then Return False

        ' The following code is used to convert old format of country code

        If pCountryCode = "US-ASK" Then pCountryCode = "US-ALS"
        If pCountryCode = "US-CLB" Then pCountryCode = "US-DIS"
        If pCountryCode = "US-FL" Then pCountryCode = "US-FLO"
        If pCountryCode = "US-HA" Then pCountryCode = "US-HAW"
        If pCountryCode = "US-ID" Then pCountryCode = "US-IDA"
        If pCountryCode = "US-KANN" Then pCountryCode = "US-KAN"
        If pCountryCode = "US-LU" Then pCountryCode = "US-LOU"
        If pCountryCode = "US-MIG" Then pCountryCode = "US-MIC"
        If pCountryCode = "US-MSU" Then pCountryCode = "US-MIO"
        If pCountryCode = "US-NH" Then pCountryCode = "US-NEH"
        If pCountryCode = "US-NJ" Then pCountryCode = "US-NEJ"
        If pCountryCode = "US-NM" Then pCountryCode = "US-NEM"
        If pCountryCode = "US-NY" Then pCountryCode = "US-NEY"
        If pCountryCode = "US-OH" Then pCountryCode = "US-OHI"
        If pCountryCode = "US-OR" Then pCountryCode = "US-ORE"
        If pCountryCode = "US-RHI" Then pCountryCode = "US-RHO"
        If pCountryCode = "US-SCA" Then pCountryCode = "US-SOU"
        If pCountryCode = "US-SDA" Then pCountryCode = "US-SOD"
        If pCountryCode = "US-WV" Then pCountryCode = "US-WES"
        If pCountryCode = "US-WY" Then pCountryCode = "US-WYO"
        If pCountryCode = "US-VI" Then pCountryCode = "US-VIR"
        If pCountryCode = "US-MI" Then pCountryCode = "US-MIC"
        If pCountryCode = "US-CA" Then pCountryCode = "US-CAL"
        If pCountryCode = "US-NE" Then pCountryCode = "US-NEY"
        If pCountryCode = "US-AR" Then pCountryCode = "US-ARK"
        If pCountryCode = "US-WDC" Then pCountryCode = "US-DIS"
        If pCountryCode = "AU-Q" Then pCountryCode = "AU-QL"
        If pCountryCode = "AU-ST" Then pCountryCode = "AU-SA"
        If pCountryCode = "AU-TA" Then pCountryCode = "AU-TS"
        If pCountryCode = "AU-W" Then pCountryCode = "AU-WA"
        If pCountryCode = "NA-T" Then pCountryCode = "BQ"
        If pCountryCode = "NA-C" Then pCountryCode = "CW"
        If pCountryCode = "MH-EW" Then pCountryCode = "MH-EN"
        If pCountryCode = "FP" Then pCountryCode = "PF"
        If pCountryCode = "EC-GI" Then pCountryCode = "EC-GA"

        If pCountryCode = "CA-NW" Then pCountryCode = "CA-NWT"
        If pCountryCode = "CA-ON" Then pCountryCode = "CA-ONT"
        If pCountryCode = "CA-PR" Then pCountryCode = "CA-PRI"
        If pCountryCode = "CA-Q" Then pCountryCode = "CA-QU"
        If pCountryCode = "CA-S" Then pCountryCode = "CA-SAS"
        If pCountryCode = "CA-Y" Then pCountryCode = "CA-YU"
        If pCountryCode = "ES-K" Then pCountryCode = "ES-CA"
        If pCountryCode = "KI-PH" Then pCountryCode = "KI-PI"
        If pCountryCode = "MI" Then pCountryCode = "MH"
        If pCountryCode = "CL-OI" Then pCountryCode = "CL-EI"
        If pCountryCode = "PT-A" Then pCountryCode = "PT-AZ"
        If pCountryCode = "GB-W" Then pCountryCode = "GB-WA"

        ' Find the country in the list
        Dim Search As String = "CountryCode='" & Replace(pCountryCode, "'", "''") & "'"
        Dim foundRows As DataRow() = countryDT.Select(Search, "")
        If foundRows.Count = 0 Then
            ' An unknown non-empty code is reported on screen only in the development version.
            ' Otherwise the caller just gets False.
            If pCountryCode.Length > 0 And mLicense.isDevelopmentVersion Then
                MessageBox.Show("Country not found, code=" & pCountryCode)
            End If
            Return False
        End If
        If foundRows.Count > 1 Then
            MessageBox.Show("More than one country found, Code=" & pCountryCode)
        End If

        ' Write result to Item
        Dim CountryName As String = "Name" & getLanguage()
        ' The first matching row is used. The name comes from the current language column.
        CountryResultItem.CountryCode = foundRows(0)("CountryCode")
        CountryResultItem.Name = foundRows(0).Item(CountryName)
        CountryResultItem.IsRegion = foundRows(0)("IsRegion")
        CountryResultItem.DefaultTimezone = CSng(foundRows(0)("DefaultTimezone100")) / 100
        Return True
    End Function

    ''' <summary>
    ''' Name is used as a LIKE pattern with only quotes escaped, so wildcards in it take effect. The
    ''' current language is tried first, then every language from 1 to cMaxLanguage.
    ''' </summary>
    Public Function CountryGetName(Name As String, ByRef CountryResultItem As LandItem) As Boolean
        If Not countryInit Then
            If readCountryFromFile() = False Then Return False
        End If

        ' Find the country in the list
        Dim Search As String
        Dim CountryName As String = "Name" & getLanguage()
        ' First search in current language
        Search = CountryName & " LIKE '" & Replace(Name, "'", "''") & "'"
        ' Rows are sorted by the current-language name, so with several matches the alphabetically
        ' first one is returned.
        Dim foundRows As DataRow() = countryDT.Select(Search, CountryName & " ASC")
        ' If not found, search in all languages
        If foundRows.Count = 0 Then
            Search = ""
            ' Builds one OR filter across all language columns. For example, with two languages it
            ' becomes "NameDE LIKE 'x' OR NameEN LIKE 'x'".
            For i = 1 To cMaxLanguage
                If i > 1 Then Search &= " OR "
                Search &= "Name" & getLanguageByNumber(i) & " LIKE '" & Replace(Name, "'", "''") & "'"
            Next
            foundRows = countryDT.Select(Search, CountryName & " ASC")
            If foundRows.Count = 0 Then
                Return False
            End If
        End If

        ' Write result to Item
        CountryResultItem.CountryCode = foundRows(0)("CountryCode")
        CountryResultItem.IsRegion = foundRows(0)("IsRegion")
        CountryResultItem.DefaultTimezone = CSng(foundRows(0)("DefaultTimezone100")) / 100
        ' The returned name is always in the current language, even when the match came from
        ' another language's column.
        CountryResultItem.Name = foundRows(0).Item(CountryName)
        Return True
    End Function

    ''' <summary>
    ''' Search a country with a short 2 to 4 character country code
    ''' </summary>
    ''' <param name="pCountryCode">2 to 4 character short country code</param>
    ''' <param name="pCountryResultItem">Returns the LandItem if exactly one entry is found</param>
    ''' <returns>Number of Rows found</returns>
    Friend Function CountrySearchByCode(pCountryCode As String, ByRef pCountryResultItem As LandItem, Optional pUnique As Boolean = True) As Integer
        ' The short-code column is searched first. If that finds nothing, the full CountryCode
        ' column is searched with the same text.
        Dim Search As String

        If Not countryInit Then
            If readCountryFromFile() = False Then Return 0
        End If
        Dim CountryName As String = "Name" & getLanguage()
        ' If the country code is less than two characters long, it is definitely invalid.
        If pCountryCode.Length < 2 Then
            Logfile("mCountry\CountryGetCountryCode3", "Invalid CountryCode: " & pCountryCode, 2)
            Return 0
        End If

        ' Find the country in the list by a 2 character code
        Search = "CountryCodeShort='" & Replace(pCountryCode, "'", "''") & "'"
        Dim foundRows As DataRow() = countryDT.Select(Search, "")
        If foundRows.Count <= 0 Then
            Search = "CountryCode='" & Replace(pCountryCode, "'", "''") & "'"
            foundRows = countryDT.Select(Search, "")
        End If
        ' And binds tighter than Or here, so the test reads Count <= 0 Or (Count > 1 And pUnique).
        ' With pUnique False, several matches are accepted, the first row is copied, and the row
        ' count is returned so the caller can see the ambiguity.
        If foundRows.Count <= 0 Or foundRows.Count > 1 And pUnique Then
            Logfile("mCountry\CountryGetCountryCode3", "CountryCode not found or not unique: " & pCountryCode, 2)
            Return 0
        End If

        ' Write result to Item, return 0 for error
        pCountryResultItem.CountryCode = foundRows(0)("CountryCode")
        pCountryResultItem.IsRegion = foundRows(0)("IsRegion")
        pCountryResultItem.DefaultTimezone = CSng(foundRows(0)("DefaultTimezone100")) / 100
        pCountryResultItem.Name = foundRows(0).Item(CountryName)
        Return foundRows.Count
    End Function

    ''' <summary>
    ''' Read Country-File to Countryarray
    ''' </summary>
    Private Function readCountryFromFile() As Boolean
        ' A False result from FileExistsRestore ends the load without creating a table, and
        ' countryInit stays False.
        Dim countryFilePath As String = DatabaseDir & "\" & countryFileName
        If FileExistsRestore(countryFilePath, True) = False Then Return False
        countryDT = New DataTable("country")
        ' The table columns follow the file's field order except Version (field 5), which is not
        ' stored. The file fields are: 0 ID, 1 region flag, 2 short code, 3 code, 4 timezone
        ' hundredths, 5 version, 6 German name, 7 English name.
        countryDT.Columns.Add("CountryID", GetType(Integer))
        countryDT.Columns.Add("isRegion", GetType(Integer))
        countryDT.Columns.Add("CountryCodeShort", GetType(String))
        countryDT.Columns.Add("CountryCode", GetType(String))
        countryDT.Columns.Add("DefaultTimezone100", GetType(Integer))
        countryDT.Columns.Add("NameDE", GetType(String))
        countryDT.Columns.Add("NameEN", GetType(String))

        Dim PrimKey(1) As DataColumn
        ' A duplicate CountryCode in the file makes Rows.Add throw. The general handler below
        ' catches this, and the whole load returns False.
        PrimKey(0) = countryDT.Columns("CountryCode")
        countryDT.PrimaryKey = PrimKey

        Dim currentRow As String()
        Dim CountryID, isRegion, DefaultTimezone, lineNr As Integer


        ' The read uses the same encoding and tab delimiter that countryWriteToFile uses, so a
        ' written file can be read back.
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(countryFilePath, System.Text.Encoding.Default)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)
            While Not MyReader.EndOfData
                Try
                    currentRow = MyReader.ReadFields
                    ' A header line is recognised only by its first field being "CountryID". Its
                    ' other header texts are never checked.
                    If currentRow(0) <> "CountryID" Then
                        ' Counts data rows only. In the error message it gives the number of rows
                        ' read before the failing line, not its physical line number.
                        lineNr += 1
                        CountryID = currentRow(0)
                        isRegion = currentRow(1)
                        DefaultTimezone = currentRow(4)
                        ' Takes the largest Version across all rows. Because this value is not
                        ' reset, a reload keeps any higher value from an earlier read.
                        version = Math.Max(version, CInt(currentRow(5)))

                        countryDT.Rows.Add(CountryID, isRegion, currentRow(2), currentRow(3), DefaultTimezone, currentRow(6), currentRow(7))
                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Error in file " & countryFilePath & " in line " & lineNr.ToString & ": " & ex.Message)
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False
                End Try

            End While

            MyReader.Close()
        End Using
        countryInit = True
        Return True
    End Function

    ''' <summary>
    ''' Does nothing if the table was never loaded or if prepareForWrite refuses the file. The file
    ''' is overwritten in the table's row order.
    ''' </summary>
    Friend Sub countryWriteToFile()
        If IsNothing(countryDT) Then Exit Sub

        Dim filename As String = DatabaseDir & "\" & countryFileName
        If prepareForWrite(filename) = False Then Exit Sub

        Dim sep As String = ControlChars.Tab
        Dim s As String
        Try
            Using mySr As New IO.StreamWriter(filename, False, System.Text.Encoding.Default)
            ' first print the header
            mySr.WriteLine("CountryID" & sep & "isRegion" & sep & "CountryCodeShort" & sep & "CountryCodeFull" & sep _
                           & "DefaultTimezone*100" & sep & "Version" & sep & "NameDE" & sep & "NameEN")
            For i = 0 To countryDT.Rows.Count - 1
                With countryDT.Rows(i)
                    s = .Item("CountryID").ToString & sep
                    s &= .Item("isRegion").ToString & sep
                    s += .Item("CountryCodeShort") + sep
                    s += .Item("CountryCode") + sep
                    s &= .Item("DefaultTimezone100").ToString & sep
                    ' Every row gets the same module-wide maximum version, not the value its own
                    ' line had when read.
                    s &= version.ToString & sep
                    s += .Item("NameDE") + sep
                    s += .Item("NameEN")
                End With

                mySr.WriteLine(s)
            Next
            mySr.Close()
            End Using
        Catch ex As Exception
            ' A failure is only shown to the user, and the file may be left partly written.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the four fields into an existing target object. Because LandItem is a class, the
    ''' caller's target instance is changed even though it is passed ByVal.
    ''' </summary>
    Public Sub CloneLandItem(ByVal pTargetItem As LandItem, ByVal pSourceItem As LandItem)
        pTargetItem.Name = pSourceItem.Name
        pTargetItem.CountryCode = pSourceItem.CountryCode
        pTargetItem.DefaultTimezone = pSourceItem.DefaultTimezone
        pTargetItem.IsRegion = pSourceItem.IsRegion
    End Sub

End Module
