' Keeps the application's parameters in a tab-separated file and serves them from a DataTable held
' in memory. Each parameter is found by four integers: type, ID, owner ID and index. The typed
' getters look that key up and fall back to the caller's default, while the ParameterHorWrite
' overloads insert or update one row. Every public call first runs Initialize, which reads the
' file once and caches the table; until a read succeeds, getters return defaults and writes do
' nothing. Changes stay in memory until a call with pFlush True rewrites the whole file from the
' table.
Imports System.Globalization.CultureInfo
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Text

Module mParameter

#Region "Constants"

#End Region

#Region "Types"
    Private Structure sPar
        Public ParInteger As Integer
        Public ParString As String
        Public ParDouble As Double
        Public ParBoolean As Boolean
    End Structure

#Region "enum-types"

#Region "enum eParameterType"
    ''' <summary>
    ''' Stored as an integer in the ParameterType column; the numbers, not the names, are written to
    ''' the file and matched on lookup, so changing a value leaves stored rows unreachable.
    ''' </summary>
    Public Enum eParameterType
        Unspecified = 0
        GrafikParameter = 1

        '******** parameter for internal tests
        InternalTest = 99
    End Enum
#End Region
#Region "enum eParameterID"
    ''' <summary>
    ''' Stored as integers in the ParameterID column and matched numerically on lookup, so a value
    ''' must stay fixed once parameters with it have been written.
    ''' </summary>
    Public Enum eParameterID
        ParID_min = 0

        'Parameter für Astrologie-Fenster
        ParIDHor_PeriodGraphicStart = 1
        ParIDHor_PeriodGraphicInterval = 2
        ParIDHor_OrtDefaultCountryCode = 3
        ParIDHor_OrtDefaultOrtID = 4
        ParIDHor_HouseDefaultHouseSystem = 5
        ParIDHor_HouseDefaultActive = 6
        ParIDHor_ZtrDefaultPeriode = 7
        ParIDHor_ZtrDefaultStart = 8
        ParIDHor_AspectRepetitions = 9
        ParIDHor_RH7Periode = 10

        'Parameter für settings_alt.aspx
        ParIDSet_Logging = 37
        ParIDSet_Name = 38
        ParIdSet_Address = 39

        'graphics general
        ParIdGra_AlwaysACMCAxis = 40

        'für Texte-Module
        ParIDTexte_Zusatztext = 59
        ParIDTexte_ZusatztextZentriert = 60
        ParIDTexte_Titelseite = 61
        ParIDTexte_Fontsize = 62
        ParIDPrint_SeriendruckBorder = 63

        'für den Apllikations-Setup
        ParIDAppl_BackupDirectory = 64

        'für den Mondkalender
        ParIDHor_MondkalenderStart = 65
        ParIDHor_MondkalenderEnd = 66
        ParIDHor_MondkalenderTierkreisArt = 67
        ParIDHor_MondkalenderSelection = 68

        'für alles
        ParIDHor_LastUsed = 70

        'für die Progressionen
        ParIDHor_ProgressionSimple = 71
        ParIDHor_InGeburtstagskalenderAufnehmen = 72
        ParIDHor_SortDBPanel = 73

        'für Synchronisation
        PARIDCommon_SyncUser = 76
        PARIDCommon_SyncPW = 77

        'für Text-Module
        ParIDTexte_Blocksatz = 79
        ParIDTexte_JahresvorschauRadixdaten = 80
        ParIDTexte_TextDatabaseName = 81
        ParIDTexte_Titelseite_Grafik = 83

        'neu für Multiuser-Variante
        PARIDCommon_SyncEmail = 85
        'diese URL wird über einen aufruf vom client gesetzt und an die Datenbank/Webserver übergeben
        'wird nicht in einem Aquarius-Window direkt angezeigt, sondern über entsprechende Web-Calls
        PARIDExportFile = 86

        'centaur setting 
        PARIDPlaLilith = 87

        'Common Form Localization
        PARIDCommon_Language = 88

        'texte planeten header
        ParIDTexte_PlanetHeader = 89
        'planeten im Horoskop
        ParIDPlaMondkonten = 90
        ParIDAspektariumAspekte = 91
        ParIDAspektariumMirrorpoints = 92
        ParIDPlanetImHaus = 93
        'planeten im Horoskop
        ParIDPlanetImHausGrad = 94
        ParIDPlanetImHausTeil = 95
        'cover page
        ParIDTexte_Coverpage = 96
        ParIDTexte_Finalpage = 97

        ParIDZodiac = 98

        'Häusersysteme
        PARIDProgressionHouseVariant = 99


        ParID_max = 100
    End Enum
#End Region

#End Region

#End Region

#Region "Variables"
    ''' <summary>
    ''' Holds all parameter rows in memory; readParameterFile builds a new table on each read
    ''' attempt, so it stays Nothing until the file has been found.
    ''' </summary>
    Private DT As DataTable
    ''' <summary>
    ''' Used as the log title for the new-parameter entries written by the ParameterHorWrite
    ''' overloads.
    ''' </summary>
    Private _Module As String = "mParameter"
    ''' <summary>
    ''' File name only; it is joined with DatabaseDir for both reading and writing.
    ''' </summary>
    Friend ParameterFilename As String = "parameter.csv"
    ''' <summary>
    ''' Set once the file has been read completely; while it is False, each public call tries to
    ''' read the file again.
    ''' </summary>
    Private _init As Boolean = False
    ''' <summary>
    ''' Taken from the eighth field of the header line and written back into the header, so it
    ''' survives a read and write cycle unchanged.
    ''' </summary>
    Private version As Integer = 0

#End Region


#Region "Functions"

    ''' <summary>
    ''' Runs at the start of every public member. After a successful read it returns True at once;
    ''' otherwise it retries the read, so a missing or faulty file is looked for again on every
    ''' call.
    ''' </summary>
    Private Function Initialize() As Boolean
        If _init Then Return True
        ' Parameter-File auslesen
        If readParameterFile() Then _init = True
        Return _init
    End Function


    ''' <summary>
    ''' liest die Parameter-Datei als DataTable ein
    ''' </summary>
    ''' <remarks>
    ''' die CSV-Datei muss mit folgenden Spalten aufgebaut sein, getrennt durch \t
    ''' ParameterType\tParameterID\tForID\tForIndex\tValueInteger\tValueString\tValueDouble\tVersion
    ''' 45\t43\t0\t0\t0\t\t33.816\t
    ''' </remarks>
    Private Function readParameterFile() As Boolean
        Dim msgTitle As String = "mParameter\readParameterFile"
        Dim parameterFile As String = DatabaseDir & "\" & ParameterFilename
        ' Without the file nothing is loaded and False is returned; writeParameterFile also
        ' depends on Initialize, so no file is ever created from scratch here.
        If Not File.Exists(parameterFile) Then Return False
        ' The column order differs from the file: ValueDouble comes before ValueString here, and
        ' the Rows.Add calls below follow this table order.
        DT = New DataTable("Parameter")
        DT.Columns.Add("ParameterType", GetType(Integer))
        DT.Columns.Add("ParameterID", GetType(Integer))
        DT.Columns.Add("ForID", GetType(Integer))
        DT.Columns.Add("ForIndex", GetType(Integer))
        DT.Columns.Add("ValueInteger", GetType(Integer))
        DT.Columns.Add("ValueDouble", GetType(Double))
        DT.Columns.Add("ValueString", GetType(String))
        ' The key columns make the table a unique index, so at most one row exists per combination
        ' of type, ID, owner ID and index; a duplicate line in the file raises an exception that
        ' ends the read with False.
        Dim MyPrimaryKeyColumns(4) As DataColumn
        MyPrimaryKeyColumns(0) = DT.Columns("ParameterType")
        MyPrimaryKeyColumns(1) = DT.Columns("ParameterID")
        MyPrimaryKeyColumns(2) = DT.Columns("ForID")
        MyPrimaryKeyColumns(3) = DT.Columns("ForIndex")
        DT.PrimaryKey = MyPrimaryKeyColumns

        Dim currentRow As String()
        Dim SeperatedString As String
        Dim lineNo As Integer = 0
        Dim parType, parID, forID, forIndex, valInt As Integer
        Dim valDouble As Double

        'Loop through all fields in the file.  
        'If any lines are corrupt, report an error and stop parsing. 
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(parameterFile, Encoding.Default)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            ' Fields are split on tab only, so a decimal comma stays inside its field, which the
            ' number handling below relies on.
            MyReader.SetDelimiters(vbTab)
            'Chr(9) = \t
            While Not MyReader.EndOfData
                Try
                    currentRow = MyReader.ReadFields()
                    lineNo += 1
                    ' A line with fewer than seven fields is logged, shown in development builds
                    ' and skipped; reading then continues with the next line.
                    If currentRow.Length < 7 Then
                        Logfile(msgTitle, "ParameteFile line too short; line-no: " & lineNo.ToString, 1)
                        If isDevelopmentVersion Then System.Windows.MessageBox.Show("ParameteFile line too short; line-no: " & lineNo.ToString, msgTitle)
                    Else
                        ' The first line read is the header; only its eighth field, the version,
                        ' is used. A header with exactly seven fields makes currentRow(7) throw,
                        ' and the general handler then ends the read with False.
                        If lineNo = 1 Then
                            version = currentRow(7)
                        Else
                            ' The string fields are converted to Integer implicitly; a non-numeric
                            ' value throws and ends the whole read with False.
                            parType = currentRow(0)
                            parID = currentRow(1)
                            forID = currentRow(2)
                            forIndex = currentRow(3)
                            valInt = currentRow(4)
                            ' Commas become points and the invariant culture reads them, so a file
                            ' written under either separator reads back alike.
                            valDouble = Double.Parse(currentRow(6).Replace(",", "."), InvariantCulture)
                            ' ValueString is the sixth field (index 5) and ValueDouble the seventh
                            ' (index 6), matching the header that writeParameterFile writes.
                            SeperatedString = currentRow(5)
                            ' Example: the tab-separated fields 45, 43, 0, 0, 0, empty, 33,816
                            ' become the row (45, 43, 0, 0, 0, 33.816, empty string), because the
                            ' arguments follow the table's column order.
                            DT.Rows.Add(parType, parID, forID, forIndex, valInt, valDouble, SeperatedString)
                        End If
                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    ' Raised by TextFieldParser when it cannot parse a line. The read stops and
                    ' the message is shown; _init stays False, so the next attempt discards the
                    ' rows added so far and builds a new table.
                    MsgBox("Error in file " & parameterFile & " in line " & lineNo.ToString & ": " & ex.Message)
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False
                End Try
            End While
            MyReader.Close()
        End Using
        ' Reached only after every line has been processed; Initialize sets the same flag from the
        ' return value.
        _init = True
        Return True
    End Function

    Private Sub writeParameterFile()
        ' Writing needs a loaded table; if the file could not be read, nothing is written.
        If Not Initialize() Then Return
        Dim parameterFile As String = DatabaseDir & "\" & ParameterFilename
        prepareForWrite(parameterFile)
        Dim i As Integer
        Dim line As String
        Dim sep As String = vbTab
        Try
            ' Opened with append False, so the file is rebuilt entirely from DT. The header
            ' repeats the field order the reader expects, with the version as its eighth field.
            Using sw As New StreamWriter(parameterFile, False, Encoding.UTF8)
            sw.WriteLine("ParameterType" & sep & "ParameterID" & sep & "ForID" & sep & "ForIndex" & sep & "ValueInteger" & sep & "ValueString" & sep & "ValueDouble" & sep & version.ToString)
            For i = 0 To DT.Rows.Count - 1
                Dim x = DT.Rows(i)
                ' Fields are written in file order, with ValueString before ValueDouble, which is
                ' the reverse of the table's column order. Each line ends with a tab, giving an
                ' empty eighth field.
                line = x("ParameterType").ToString & sep
                line = line & x("ParameterID").ToString & sep
                line = line & x("ForID").ToString & sep
                line = line & x("ForIndex").ToString & sep
                line = line & x("ValueInteger").ToString & sep
                line += quoteField(x("ValueString")) & sep
                ' Written with the current culture's decimal separator. The reader turns a comma
                ' into a point and parses with the invariant culture.
                line = line & x("ValueDouble").ToString & sep
                x = Nothing
                ' The first data row also carries the version after an extra tab; data lines are
                ' read only up to index 6, so this field is not read back.
                If i = 0 Then
                    line = line & sep & version.ToString
                End If
                sw.WriteLine(line)
            Next
            End Using
        Catch ex As Exception
            ' A write error is shown to the user, and the in-memory table stays as it is.
            System.Windows.MessageBox.Show(ex.Message)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns ValueInteger for the key. A missing row, or a file that could not be loaded, gives
    ''' pDefaultValue.
    ''' </summary>
    Public Function ParameterHorGetInteger(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pDefaultValue As Integer) As Integer
        If Not Initialize() Then Return pDefaultValue

        Dim StrWhere As String
        ' Every part is an integer, so the filter needs no quoting. Example: GrafikParameter with
        ' ParIDHor_OrtDefaultOrtID, ForID 0 and ForIndex 0 gives "ParameterType=1 AND
        ' ParameterID=4 AND ForID=0 AND ForIndex=0".
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            Return pDefaultValue
        End If
        ' The key allows at most one match, so only dr(0) is read; the Object value is converted
        ' implicitly to Integer.
        Return dr(0)("ValueInteger")

    End Function

    Public Function ParameterHorGetString(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pDefaultValue As String) As String
        If Not Initialize() Then Return pDefaultValue

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            Return pDefaultValue
        End If
        ' Rows written by the non-string overloads hold an empty string here.
        Return dr(0)("ValueString")

    End Function

    Public Function ParameterHorGetFloat(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pDefaultValue As Double) As Double
        If Not Initialize() Then Return pDefaultValue

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            Return pDefaultValue
        Else
            ' Rows written by the other overloads hold 0.0 here.
            Return dr(0)("ValueDouble")
        End If

    End Function


    Public Function ParameterHorGetDateTime(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pDefaultValue As DateTime) As DateTime
        Dim msgTitle As String = "mParameter\ParameterHorGetDateTime"
        If Not Initialize() Then Return pDefaultValue

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            Return pDefaultValue
        Else
            Dim parsedDate As DateTime
            Try
                ' Parsed with the current culture, matching the DateTime.ToString used by the
                ' DateTime overload of ParameterHorWrite; a value written under another culture
                ' may fail to parse.
                parsedDate = DateTime.Parse(dr(0)("ValueString"))
            Catch ex As Exception
                ' An unparsable value is logged and shown in development builds, and the default
                ' is returned instead of throwing.
                Logfile(msgTitle, "Error convertig parameter datetime into DateTime; String: " & dr(0)("ValueString") & "; ParameterID: " & pParameterID & "; ForID: " & pForID & "; ForIndex: " & pForIDIndex & vbCrLf & "Error: " & ex.Message)
                If isDevelopmentVersion Then System.Windows.MessageBox.Show("Error convertig parameter datetime into DateTime; String: " & dr(0)("ValueString") & "; " & ex.Message)
                Return pDefaultValue
            End Try
            Return parsedDate
        End If
    End Function


    Public Function ParameterHorGetBoolean(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pDefaultValue As Boolean) As Boolean
        If Not Initialize() Then Return pDefaultValue

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            Return pDefaultValue
        Else
            ' Only 1 counts as True; 0, or any other stored number, reads as False.
            Return (dr(0)("ValueInteger") = 1)
        End If

    End Function

    ''' <summary>
    ''' Inserts a row when the key is new and otherwise overwrites it. The other value columns are
    ''' reset, so a key holds one typed value, and the overload called last decides what each getter
    ''' sees.
    ''' </summary>
    Public Sub ParameterHorWrite(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pValueInteger As Integer, pFlush As Boolean)
        If Not Initialize() Then Exit Sub

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            ' new row
            Logfile(_Module, "new Integer parameter ID: " & pParameterID.ToString & "; value: " & pValueInteger.ToString)
            DT.Rows.Add(pParameterType, pParameterID, pForID, pForIDIndex, pValueInteger, 0.0, "")
        Else
            ' Rewriting the key columns stores the same values the row was found by; in effect
            ' only the value columns change.
            dr(0)("ParameterType") = pParameterType
            dr(0)("ParameterID") = pParameterID
            dr(0)("ForID") = pForID
            dr(0)("ForIndex") = pForIDIndex
            dr(0)("ValueInteger") = pValueInteger
            dr(0)("ValueDouble") = 0.0
            dr(0)("ValueString") = ""
        End If
        ' With pFlush False the change stays in memory until a later flushing call or
        ' Flush2DB(True) writes the file.
        If pFlush Then writeParameterFile()

    End Sub

    ''' <summary>
    ''' Double variant: stores pValueDouble in ValueDouble and zeroes ValueInteger and ValueString.
    ''' </summary>
    Public Sub ParameterHorWrite(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pValueDouble As Double, pFlush As Boolean)
        If Not Initialize() Then Exit Sub

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            ' new row
            Logfile(_Module, "new Float parameter ID: " & pParameterID.ToString & "; value: " & pValueDouble.ToString)
            DT.Rows.Add(pParameterType, pParameterID, pForID, pForIDIndex, 0, pValueDouble, "")
        Else
            dr(0)("ParameterType") = pParameterType
            dr(0)("ParameterID") = pParameterID
            dr(0)("ForID") = pForID
            dr(0)("ForIndex") = pForIDIndex
            dr(0)("ValueInteger") = 0
            dr(0)("ValueDouble") = pValueDouble
            dr(0)("ValueString") = ""
        End If
        If pFlush Then writeParameterFile()

    End Sub

    ''' <summary>
    ''' String variant: the text goes to ValueString, and both numeric columns are zeroed.
    ''' </summary>
    Public Sub ParameterHorWrite(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pValueString As String, pFlush As Boolean)
        If Not Initialize() Then Exit Sub

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            ' new row
            Logfile(_Module, "new String parameter ID: " & pParameterID.ToString & "; value: " & pValueString)
            DT.Rows.Add(pParameterType, pParameterID, pForID, pForIDIndex, 0, 0.0, pValueString)
        Else
            dr(0)("ParameterType") = pParameterType
            dr(0)("ParameterID") = pParameterID
            dr(0)("ForID") = pForID
            dr(0)("ForIndex") = pForIDIndex
            dr(0)("ValueInteger") = 0
            dr(0)("ValueDouble") = 0.0
            dr(0)("ValueString") = pValueString
        End If
        If pFlush Then writeParameterFile()

    End Sub

    ''' <summary>
    ''' DateTime variant: stores DateTime.ToString in the current culture in ValueString, which
    ''' ParameterHorGetDateTime parses back.
    ''' </summary>
    Public Sub ParameterHorWrite(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pValueDateTime As DateTime, pFlush As Boolean)
        If Not Initialize() Then Exit Sub

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            Logfile(_Module, "new Datetime parameter ID: " & pParameterID.ToString & "; value: " & pValueDateTime.ToString)
            DT.Rows.Add(pParameterType, pParameterID, pForID, pForIDIndex, 0, 0.0, pValueDateTime.ToString)
        Else
            dr(0)("ParameterType") = pParameterType
            dr(0)("ParameterID") = pParameterID
            dr(0)("ForID") = pForID
            dr(0)("ForIndex") = pForIDIndex
            dr(0)("ValueInteger") = 0
            dr(0)("ValueDouble") = 0.0
            dr(0)("ValueString") = pValueDateTime.ToString
        End If
        If pFlush Then writeParameterFile()
        Flush2DB(pFlush)
    End Sub

    ''' <summary>
    ''' Boolean variant: stored as 1 or 0 in ValueInteger, the convention ParameterHorGetBoolean
    ''' reads.
    ''' </summary>
    Public Sub ParameterHorWrite(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, ByVal pValueBoolean As Boolean, pFlush As Boolean)
        If Not Initialize() Then Exit Sub

        Dim valueInteger As Integer = 0
        Dim StrWhere As String

        If pValueBoolean Then
            valueInteger = 1
        Else
            valueInteger = 0
        End If
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count <= 0 Then
            ' new row
            Logfile(_Module, "new Boolean parameter ID: " & pParameterID.ToString & "; value: " & pValueBoolean.ToString)
            DT.Rows.Add(pParameterType, pParameterID, pForID, pForIDIndex, valueInteger, 0.0, "")
        Else
            dr(0)("ParameterType") = pParameterType
            dr(0)("ParameterID") = pParameterID
            dr(0)("ForID") = pForID
            dr(0)("ForIndex") = pForIDIndex
            dr(0)("ValueInteger") = valueInteger
            dr(0)("ValueDouble") = 0.0
            dr(0)("ValueString") = ""
        End If
        If pFlush Then writeParameterFile()

    End Sub

    ''' <summary>
    ''' Delete only marks the row as deleted; DT.Select skips deleted rows by default, so the
    ''' getters then return their defaults. A missing key changes nothing and writes nothing.
    ''' </summary>
    Public Sub ParameterDelete(ByVal pParameterType As eParameterType, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pParameterID As eParameterID, pFlush As Boolean)
        If Not Initialize() Then Exit Sub

        Dim StrWhere As String
        StrWhere = "ParameterType=" & CInt(pParameterType).ToString & " AND ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        Dim dr As DataRow() = DT.Select(StrWhere, "")
        If dr.Count > 0 Then
            dr(0).Delete()
            If pFlush Then writeParameterFile()
        End If

    End Sub

    ''' <summary>
    ''' Writes the whole parameter file when pFlush is True, so callers can make several
    ''' non-flushing writes and save them together.
    ''' </summary>
    Public Sub Flush2DB(ByVal pFlush As Boolean)
        If pFlush Then
            writeParameterFile()
        End If
    End Sub

#End Region

End Module
