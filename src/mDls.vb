Imports System.Data
Imports System.Windows

''' <summary>
''' Country summer-time rules, read from dls.csv into a DataTable on first use and kept in memory
''' after that.
''' </summary>
Module mDLS

    ' file with country specific dls information
    Friend dlsFileName As String = "dls.csv"

    Private dlsDT As DataTable
    Private dlsInit As Object = False
    Private version As Integer = 0

#Region "operations"

    ''' <summary>
    ''' returns offset to add in case of summer time or zero if not
    ''' </summary>
    ''' <param name="pCountryCode">country id</param>
    ''' <param name="pDateTime">Date and time in local format</param>
    ''' <returns>Offset in hours</returns>
    ''' <remarks>If no data available, 0 is returned; errors are written to logfile</remarks>
    Public Function IsSommerzeit(pCountryCode As String, pDateTime As clDateTime) As Single
        Call pDateTime.CalcJD()
        Return IsSommerzeit(pCountryCode, pDateTime.JD)
    End Function

    ''' <summary>
    ''' returns offset to add in case of summer time or zero if not
    ''' </summary>
    ''' <param name="pCountryCode">country id</param>
    ''' <param name="pJD">Date and time in JD</param>
    ''' <returns>Offset in hours</returns>
    ''' <remarks>If no data available, 0 is returned; errors are written to logfile</remarks>
    Public Function IsSommerzeit(pCountryCode As String, pJD As Double) As Single

        Dim result As DataRow()
        Dim filter As String

        ' The file is loaded on the first call. If loading fails, the result is 0 and the next
        ' call reads the file again into a fresh table.
        If Not dlsInit AndAlso readDLSFromFile() = False Then
            Return 0
        End If

        ' Apostrophes are doubled so a country code cannot end the quoted string. Commas become
        ' points because DataTable filter expressions only accept '.' as the decimal separator.
        ' Both period limits are inclusive.
        filter = "CountryCode='" & Replace(pCountryCode, "'", "''") & "' AND JDFrom <= " & pJD.ToString().Replace(",", ".") & " AND JDTo >= " & pJD.ToString().Replace(",", ".")

        ' If periods overlap, sorting picks the one that starts earliest.
        result = dlsDT.Select(filter, "JDFrom ASC")

        If result.Count = 0 Then
            Return 0
        End If

        ' Duplicate matches are reported only in the development version; otherwise the first row
        ' is used without notice.
        If mLicense.isDevelopmentVersion AndAlso result.Count > 1 Then
            Call MessageBox.Show("More than one entry for dls found. Country: " & pCountryCode & "; JD: " & pJD.ToString())
            Call logfile("mDLS\isSommerzeit", "More than one entry for dls found. Country: " & pCountryCode & "; JD: " & pJD.ToString(), 0)
        End If

        ' A takeover code longer than one character sends the query to that country's rules for
        ' the same JD. The lookup is repeated as long as rows keep pointing onward.
        If result(0)("TakeoverFromCountryCode").ToString.Length > 1 Then
            Return IsSommerzeit(result(0)("TakeoverFromCountryCode").ToString(), pJD)
        End If

        Return CType(result(0)("Offset"), Single)

    End Function

    ''' <summary>
    ''' Read dls file; a datatable is created if not already available
    ''' </summary>
    ''' <returns>True if sucessfully initialised</returns>
    Private Function readDLSFromFile() As Boolean

        Dim Datei As String
        Dim lineData As String()
        Dim zeile As Integer = 0
        ' Country plus JDFrom is the key, so two rows with the same start throw in Rows.Add and
        ' abort the load.
        Dim pk(2) As DataColumn

        dlsDT = New DataTable("DLS")
        dlsDT.Columns.Add("CountryCode", GetType(String))
        dlsDT.Columns.Add("JDFrom", GetType(Double))
        dlsDT.Columns.Add("JDTo", GetType(Double))
        dlsDT.Columns.Add("Offset", GetType(Single))
        dlsDT.Columns.Add("TakeoverFromCountryCode", GetType(String))

        pk(0) = dlsDT.Columns("CountryCode")
        pk(1) = dlsDT.Columns("JDFrom")
        dlsDT.PrimaryKey = pk

        Datei = mDatabase.DatabaseDir & "\" & dlsFileName
        ' FileIO is much faster than text stream!
        Try
        Using myReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(Datei, System.Text.Encoding.Default)

            myReader.TextFieldType = FileIO.FieldType.Delimited
            ' Tab separated, although the file name ends in .csv.
            myReader.SetDelimiters("" & vbTab)

            While Not myReader.EndOfData
                Try
                    'Zeilenwerte einlesen

                    lineData = myReader.ReadFields

                    ' Eine Zeile erfolgreich  eingelesen.
                    zeile += 1

                    ' The first line holds only the file version, in its eighth field.
                    If zeile = 1 Then
                        version = myCInt(lineData(7), zeile)
                    Else
                        Dim offset As Single = CType(lineData(5), Single)
                        ' The start is read in the country's standard zone, the end in standard
                        ' zone plus offset, since clocks still show summer time when it ends.
                        ' Example: zone 1 and offset 1 read the end time as UTC+2.
                        Dim JdFrom As Double = StringToJD(lineData(1), lineData(2), lineData(0), 0)
                        Dim JdTo As Double = StringToJD(lineData(3), lineData(4), lineData(0), offset)

                        dlsDT.Rows.Add(lineData(0), JdFrom, JdTo, offset, lineData(6))
                    End If

                Catch ex As FileIO.MalformedLineException
                    ' One bad line rejects the whole file and leaves dlsInit False.
                    MsgBox("Error in file " & Datei & " in line " & zeile.ToString & ": " & ex.Message)
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False
                End Try
            End While

            myReader.Close()
        End Using
        Catch ex As Exception
            Call logfile("mDLS\readDLSFromFile", "Error opening file " & Datei & ": " & ex.Message, 0)
            Return False
        End Try
        dlsInit = True
        Return True

    End Function

    ''' <summary>
    ''' Expects dd.mm.yyyy and hh:mm:ss at fixed positions; any separator character is accepted. If
    ''' parsing fails, a message is shown and the JD of the parts set so far is still returned.
    ''' </summary>
    Private Function StringToJD(pStringDate As String, pStringTime As String, pCountryCode As String, pOffset As Single) As Double

        Dim aktDate As New clDateTime()
        Dim l As New mCountry.LandItem

        Call CountryGetCode(pCountryCode, l)

        aktDate.OffsetTotal = l.DefaultTimezone + pOffset

        Try
            aktDate.Day = CInt(pStringDate.Substring(0, 2))
            aktDate.Month = CInt(pStringDate.Substring(3, 2))
            aktDate.Year = CInt(pStringDate.Substring(6, 4))

            aktDate.Hour = CInt(pStringTime.Substring(0, 2))
            aktDate.Minute = CInt(pStringTime.Substring(3, 2))
            aktDate.Second = CInt(pStringTime.Substring(6, 2))
        Catch ex As Exception
            MessageBox.Show(Txt(eTxt.Err_InvalidDateFormat) & ": " & pStringDate & " " & pStringTime, "mDLS\StringToJD")
        End Try

        Call aktDate.CalcJD()

        Return aktDate.JD

    End Function

#End Region

End Module
