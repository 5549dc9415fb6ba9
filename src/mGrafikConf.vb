' Keeps the chart-drawing configuration for the wheel. A tab-separated parameter file is loaded
' into an in-memory DataTable keyed by parameter ID, ForID and ForIndex, and named configurations
' are chosen from it by device, presentation and horoscope type. Initialize reads the file once,
' runs migrations that may add configurations, and then loads a screen configuration. ConfigLoad
' copies one configuration's rows into the public module fields that drawing code reads, and
' ConfigWrite copies those fields back into the table and rewrites the file. Geometry and
' thickness values are stored as integers in hundredths and booleans as 1 or 0, so each load
' divides by 100 and each write multiplies by 100.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Module mGrafikConf

    ''' <summary>
    ''' Source name passed to mDebug.Logfile by the table-write and name-lookup routines.
    ''' </summary>
    Private _Module As String = "mGrafikConf"
    Private ReadOnly _ThisVersion As String = CStr(3)

    ' aktuell eingestellte Werte für Presentation, Device und Konfiguration

    Friend Enum eDevices
        ''' <summary>
        ''' Device numbers are also stored as ForIndex in ParIDGra_Config rows. ConfigLoad(type,
        ''' device, presentation) treats a device of 0 as Screen.
        ''' </summary>
        undefined = 0
        Screen = 1
        Printer = 2
    End Enum

    ' System unabhängige Geräte
    'Geo:                   Geozentrisch, ohne Symbole, ohne Planetendaten, Farbe nach Land/Wasser
    'Horizont:              wie Geo, aber mit Bild und Wasserlinie
    Friend Enum ePresentations
        ''' <summary>
        ''' Presentation numbers are stored as ValueInteger in ParIDGra_Config rows and as ForIndex
        ''' in the selection rows. Renumbering them changes which stored rows match.
        ''' </summary>
        Standard = 0
        Geo = 1
        Horizont = 2
        TextanalyseTitelSeite = 3
        Minigrafik = 4
    End Enum


    ''' <summary>
    ''' Shared state for the loaded configuration. ConfigLoad(ID) overwrites device and presentation
    ''' from the configuration's own ParIDGra_Config row. ConfigWrite, CreateNew and DeleteConfig
    ''' act on these values when no ID is passed.
    ''' </summary>
    Public ActualConfigDevice As eDevices = eDevices.undefined
    Public ActualConfigHoroskopType As clHoroskop.eHoroskopType = clHoroskop.eHoroskopType.unknown
    Public ActualConfigPresentation As ePresentations = ePresentations.Standard
    Public ActualConfigID As Integer = 0

    ''' <summary>
    ''' Horoscope type as passed to the last ConfigLoad(type, device, presentation) call, before
    ''' Relokation and 0 are mapped to Radix. ConfigLoad(ID) uses it to switch off the
    ''' planet-in-house distribution for Harmonic charts. A direct ConfigLoad(ID) call keeps
    ''' whatever value an earlier call left here.
    ''' </summary>
    Private _HoroskopTypeLoaded As clHoroskop.eHoroskopType

    ' Nachfolgende Variable werden beim aufruf der Routine ConfigLoad auf die Werte für den Typ des Farbrades gesetzt

    Public ZoCircle1 As Single
    ''' <summary>
    ''' Radii in this block are kept in chart units, while the file holds them in hundredths. For
    ''' example, a stored 3700 becomes ZoCircle2 = 37.
    ''' </summary>
    Public ZoCircle2 As Single
    Public ZoCircleUnit As Single
    Public ZoCircleUnit10 As Single
    Public ZoCircleInner As Single
    Public ZoCircleInnerHouse As Single
    Public ZoCircleAxis As Single
    Public ZoCircleAspects As Single
    Public ZoAspectThroughInnerCircle As Boolean
    Public ZoStrokeThicknessMain As Single
    Public ZoStrokeThicknessUnit As Single
    Public ZoStrokeThicknessTKZeichen As Single

    ''' <summary>
    ''' Booleans in these blocks are stored in the file as 1 for True. Any other stored number loads
    ''' as False.
    ''' </summary>
    Public VerteilungPlanetImHaus As Boolean
    Public GradeEinzeichnen As Boolean

    ''' <summary>
    ''' Sign-ring settings. SetDefault and the version 3 migration give the ring an inner radius of
    ''' 36, an outer radius of 46 and an offset of -7.5, stored as 3600, 4600 and -750.
    ''' </summary>
    Public Sternzeichenkreis As Boolean
    Public SternzeichenkreisInnen As Single
    Public SternzeichenkreisAussen As Single
    Public SternzeichenkreisOffset As Single
    Public SternzeichenkreisFill As Boolean
    Public SternzeichenkreisGrade As Boolean

    ''' <summary>
    ''' Print layout values, also stored in hundredths. The four borders share one parameter ID,
    ''' with ForIndex 1 to 4 for left, top, right and bottom.
    ''' </summary>
    Public ZoPrintBorderLeft As Single
    Public ZoPrintBorderTop As Single
    Public ZoPrintBorderRight As Single
    Public ZoPrintBorderBottom As Single
    Public ZoPrintMainY As Single
    Public ZoPrintAspY As Single

    Public PrnPlanetendaten As Boolean
    Public PrnAspektarium As Boolean
    Public PrnElementverteilung As Boolean
    Public PrnVisitenkarte As Boolean
    Public PrnHaussystemInDruck As Boolean

    ''' <summary>
    ''' Symbol variant numbers are stored unscaled. ConfigLoad falls back to 10, 8 and 9 when a
    ''' configuration has no row for them.
    ''' </summary>
    Public SymbolPluto As Integer
    Public SymbolUranus As Integer
    Public SymbolNeptun As Integer

    Public PlaSymbolSize As Single
    Public PlaSymbolStroke As Single

    Public AspektariumStrokeThickness As Single
    Public AspektariumStroke As System.Windows.Media.Color
    Public AspektariumKompakt As Boolean

    ''' <summary>
    ''' Initialize sizes this array to mAspekte.MaxAspektID + 1 entries, so Initialize must run
    ''' before ConfigLoad, ConfigWrite or SetDefault loop over it. Each index is stored as the
    ''' ForIndex of a ParIDGra_ColorAspekt row.
    ''' </summary>
    Public ColorAspekt() As System.Windows.Media.Color
    Public RadixPlanetenAußen As Boolean
    Public DateWeekday As Boolean

    '   Einstellungen für eine Serie (Moduleinstellung für Graphic)

    Enum eGrafikParameterID      ' muss in der graphic.csv sichtbar sein
        ''' <summary>
        ''' For this ID, ForID is the configuration number, ForIndex is the device and ValueInteger
        ''' is the presentation; ConfigFillCombo and ConfigLoad read it that way. A ValueString of D
        ''' marks a configuration that DeleteConfig refuses to remove.
        ''' </summary>
        ParIDGra_Config = 1                     ' ForIndex -> IDEvicesPresentation, Wert = Index
        ParIDGra_ConfigName = 2                 ' ForIndex = 0 für Standardname und 1 für englischen Namen
        ''' <summary>
        ''' For most IDs below, ForID is the configuration number and ForIndex is 0. ZoPrintBorder,
        ''' ColorAspekt, ColorHoroskoptypText and ConfigName instead use ForIndex as a side, aspect,
        ''' type or language index.
        ''' </summary>
        ParIDGra_ZoCircle1 = 9
        ParIDGra_ZoCircle2 = 10
        ParIDGra_ZoCircleUnit = 11
        ParIDGra_ZoCircleUnit10 = 12
        ParIDGra_ZoCircleInner = 13
        ParIDGra_ZoCircleInnerHouse = 14
        ParIDGra_ZoCircleAxis = 15
        ParIDGra_ZoStrokeThicknessMain = 16
        ParIDGra_ZoStrokeThicknessUnit = 17
        ParIDGra_ZoStrokeThicknessTKZeichen = 18
        ParIDGra_PlaSymbolSize = 19
        ParIDGra_PlaSymbolStroke = 20
        ParIDGra_RadixPlanetenAußen = 22
        ParIDGra_ColorZOFillFeuer = 23
        ParIDGra_ColorZOFillErde = 24
        ParIDGra_ColorZOFillLuft = 25
        ParIDGra_ColorZOFillWasser = 26
        ParIDGra_ColorZOFillPlanets = 27
        ParIDGra_ColorZOFillPlanetsFill = 28
        ParIDGra_ColorZOFillPlanetsTransit = 29
        ParIDGra_ColorMainBackground = 30
        ParIDGra_ColorZoStroke = 31
        ParIDGra_ColorZoStrokeHighlight = 32
        ParIDGra_ColorAspekt = 33
        ParIDGra_ColorHoroskoptypText = 34
        ParIDGra_AspektariumStrokeThickness = 35
        ParIDGra_AspektatiumColor = 36
        ''' <summary>
        ''' For the two selection IDs, ForID is a horoscope type rather than a configuration number.
        ''' That is why DeleteConfig excludes them when it removes a configuration's rows, and
        ''' instead deletes the selection rows whose ValueInteger equals the removed number.
        ''' </summary>
        ParIDGra_SelectedConfigScreen = 37          ' Auswahl der Grafikparameter auf dem Screen abhängig vom Horoskoptype. Wert ist die Parameterliste (Startwert=1), ForIndex ist Horoskoptype 
        ParIDGra_ColorBackgroundSidebar = 40
        ParIDGra_ColorMainForeground = 41
        ParIDGra_ColorBackgroundDialog = 42
        ParIDGra_ZoPrintBorder = 43     ' ForIndex 1=Left, 2=Top, 3=Right, 4=Bottom
        ParIDGra_ZoPrintMainY = 44
        ParIDGra_SetGraphicID_Screen = 45
        ParIDGra_SetGraphicID_Printer = 46
        ParIDGra_ZoPrintAspY = 47
        ParIDGra_ElementVerteilungHaus = 48
        ParIDGra_Grade = 49
        ParIDGra_PrnPlanetendaten = 50
        ParIDGra_PrnAspektarium = 51
        ParIDGra_PrnElementverteilung = 52
        ParIDGra_PrnVisitenkarte = 53
        ParIDGra_ColorGeoWater = 54
        ParIDGra_ColorGeoLand = 55
        ParIDGra_ZoCircleAspects = 56
        ParIDGra_AspectsThroughInnerCircle = 57
        ParIDGra_SelectedConfigPrinter = 58             ' Auswahl der Grafikparameter auf dem Printer abhängig vom Horoskoptype. Wert ist die Parameterliste (Startwert=1), ForIndex ist Horoskoptype 
        ParIDGra_AspektariumKompakt = 59
        ParIDGra_HaussystemInDruck = 60
        ParIDGra_DateWeekday = 61
        ParIDGra_Sternzeichenkreis = 62
        ParIDGra_SternzeichenkreisInnen = 63
        ParIDGra_SternzeichenkreisAussen = 64
        ParIDGra_SternzeichenkreisFill = 65
        ParIDGra_SternzeichenkreisOffset = 66
        ParIDGra_SternzeichenkreisGrade = 67
        ParIDGra_ColorZOZeichen = 78
        ParIDGra_Symbol_Pluto = 84
        ParIDGra_Symbol_Uranus = 85
        ParIDGra_Symbol_Neptun = 86
    End Enum

    '   Modulinterne Daten (nur readParameterFile darf drauf direkt zugreifen

    Friend GrafikParameterFilename As String = "graphicparameter.csv"

    ' Modul eigene Variable

    Private DT As DataTable
    ''' <summary>
    ''' Set once the file has been parsed. readGrafikConfFile sets it before migrating, so the
    ''' Initialize calls inside the read and write helpers return at once instead of reading the
    ''' file again.
    ''' </summary>
    Private _init As Boolean = False
    ''' <summary>
    ''' Format version taken from the header's sixth field. It stays 0 when the first line has fewer
    ''' than five fields, and then CheckMigration runs every step.
    ''' </summary>
    Private _version As Integer = 0 ' Datenformatversion

    ' Farben (Skin) für allgemeine Zwecke
    Public ColorMainBackground As System.Windows.Media.Color = Colors.GhostWhite
    ''' <summary>
    ''' ConfigWrite stores these general skin colors with each configuration, but ConfigLoad does
    ''' not read them back. Their values come from these initializers and from SetSkin.
    ''' </summary>
    Public ColorMainForeground As System.Windows.Media.Color = Colors.Maroon

    Public ColorBackgroundSidebar As System.Windows.Media.Color = Colors.FloralWhite
    Public ColorBackgroundDialog As System.Windows.Media.Color = Colors.FloralWhite

    ' Farben für Zodiacality und Geo

    Public ColorZoStroke As System.Windows.Media.Color = Colors.Black
    Public ColorZoStrokeHighlight As System.Windows.Media.Color = Colors.Red

    Public ColorPlanets As System.Windows.Media.Color = Colors.Maroon
    Public ColorPlanetsFill As System.Windows.Media.Color = Colors.Maroon
    Public ColorPlanetsTransit As System.Windows.Media.Color = Colors.Blue

    ''' <summary>
    ''' Element fill colors that ZoFillColor picks from the sign number.
    ''' </summary>
    Public ColorZOFillFeuer As System.Windows.Media.Color = Colors.LightSalmon
    Public ColorZOFillErde As System.Windows.Media.Color = Colors.Tan
    Public ColorZOFillLuft As System.Windows.Media.Color = Colors.Khaki
    Public ColorZOFillWasser As System.Windows.Media.Color = Colors.PowderBlue
    Public ColorZOZeichen As System.Windows.Media.Color = Colors.Black

    ''' <summary>
    ''' Land and water colors for the geographic presentations.
    ''' </summary>
    Public ColorGeoWater As System.Windows.Media.Color = Colors.LightSkyBlue
    Public ColorGeoLand As System.Windows.Media.Color = Colors.YellowGreen

    '   Farben für die Horoskoptypen (Farbe, die zur Anzeige des Namens im Furigen auf der Karte benutzt wird
    ' wird beim Einlesen der Grafikdefinition gefüllt

    Public ColorHoroskoptypeText(21) As System.Windows.Media.Color

    '   Funktionen

    ' Initialisierung der Module Variablen
    Friend Function Initialize() As Boolean
        ' A second call after a successful read returns at once. After a failed read, the next
        ' call rebuilds the table and reads the file again.
        If _init Then Return True
        ' The array is sized before the file is read because migration inside the read can already
        ' call ConfigLoad and ConfigWrite, and both loop over ColorAspekt.
        ReDim ColorAspekt(mAspekte.MaxAspektID)
        If readGrafikConfFile() Then
            _init = True
        End If
        ' This runs only after a successful read. ActualConfigDevice starts as undefined, so this
        ' first call always loads a configuration.
        If _init Then SetDevicePresentationConfig(Aquarius3.mGrafikConf.eDevices.Screen, Aquarius3.mGrafikConf.ePresentations.Standard, Aquarius3.clHoroskop.eHoroskopType.Radix)
        Return _init
    End Function


    ''' <summary>
    ''' Parses the tab-separated parameter file into a fresh DT, one row per data line, and then
    ''' runs CheckMigration. A malformed line or a conversion error returns False and leaves DT
    ''' partly filled. Lines with fewer than five fields are logged and skipped.
    ''' </summary>
    Private Function readGrafikConfFile() As Boolean

        Dim sFunc As String = "mParameter\readParameterFile"
        Dim File As String
        Dim Zeile As Integer
        Dim ParameterID As Integer
        Dim ForID As Integer
        Dim ForIndex As Integer
        Dim ValueInteger As Integer
        Dim ValueString As String

        ' The columns mirror the five file fields. Every row has both ValueInteger and
        ' ValueString, but the write helpers keep only one of them meaningful per row.
        DT = New DataTable("GrafikParameter")
        DT.Columns.Add("ParameterID", GetType(Integer))
        DT.Columns.Add("ForID", GetType(Integer))
        DT.Columns.Add("ForIndex", GetType(Integer))
        DT.Columns.Add("ValueInteger", GetType(Integer))
        DT.Columns.Add("ValueString", GetType(String))

        Dim PrimaryKey(4) As DataColumn
        PrimaryKey(0) = DT.Columns("ParameterType")
        PrimaryKey(1) = DT.Columns("ParameterID")
        PrimaryKey(2) = DT.Columns("ForID")
        PrimaryKey(3) = DT.Columns("ForIndex")
        DT.PrimaryKey = PrimaryKey

        ' The file sits in the database directory under GrafikParameterFilename;
        ' writeParameterFile builds the same path.
        File = mDatabase.DatabaseDir & "\" & GrafikParameterFilename

        Zeile = 0

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(File, System.Text.Encoding.Default)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            ' Fields are separated by tabs, despite the .csv extension.
            MyReader.SetDelimiters(vbTab)
            Dim currentRow As String()
            'Loop through all fields in the file. 
            While Not MyReader.EndOfData

                Try
                    currentRow = MyReader.ReadFields()
                    ' Zeile counts every line read, including skipped ones, so messages give the
                    ' physical line number. Only the very first physical line is taken as the
                    ' header.
                    Zeile = Zeile + 1
                    ' A data row needs at least five fields. If the first line is short, it is
                    ' skipped, Zeile = 1 is never treated as a header, and the next line is read
                    ' as data with _version left at 0.
                    If currentRow.Length < 5 Then
                        mDebug.Logfile(sFunc, "ParameteFile line too short; line-no: " & Zeile.ToString, eDebugReportType.NormalLog)
                        If isDevelopmentVersion Then MessageBox.Show("ParameteFile line too short; line-no: " & Zeile.ToString, sFunc)
                        Continue While
                    End If
                    If Zeile = 1 Then
                        ' The version sits in the header's sixth field (index 5). A header with
                        ' exactly five fields makes this index throw, and the general Catch then
                        ' ends the read with False.
                        _version = CInt(currentRow(5))
                        Continue While
                    End If
                    ' Fields convert implicitly from strings. Non-numeric text throws
                    ' InvalidCastException, which the general Catch turns into a False result.
                    ParameterID = currentRow(0)
                    ForID = currentRow(1)
                    ForIndex = currentRow(2)
                    ' An empty integer field becomes 0. That is what string-valued rows carry,
                    ' because the string write helper stores 0 there.
                    If currentRow(3).Length = 0 Then
                        ValueInteger = 0
                    Else
                        ValueInteger = CInt(currentRow(3))
                    End If
                    ValueString = currentRow(4)
                    ' Rows are appended in file order. Lookups elsewhere take the first row that
                    ' DT.Select returns for a key.
                    DT.Rows.Add(ParameterID, ForID, ForIndex, ValueInteger, ValueString)
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    ' A MalformedLineException comes from the parser itself, for example on an
                    ' unbalanced quote. The user sees the file name and the line count.
                    MsgBox("Error in file " & File & " in line " & Zeile.ToString & ": " & ex.Message)
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False
                End Try
            End While
            MyReader.Close()
        End Using

        ' Set before CheckMigration because migration calls findName, GrafikConfWrite and
        ' ConfigWrite, and each of them calls Initialize. Without this flag, each of those calls
        ' would start a fresh read.
        _init = True

        ' Migration may create configurations and rewrite the file before Initialize returns.
        CheckMigration()

        Return True


    End Function


    ' Datei graphicparameter.csv überschreiben
    Private Sub writeParameterFile()

        ' Keeps one backup. The old _bck file is deleted, the current file is renamed to it, and a
        ' new file is written from DT. Errors other than a missing backup only show a message, so
        ' the method carries on to the write even after a failed delete or rename.
        If Not Initialize() Then Exit Sub
        Dim File As String
        Dim FileBck As String
        Dim FilenameBck As String

        Dim Row As Integer
        Dim Lines As String
        Dim delimiter As String

        File = DatabaseDir & "\" & GrafikParameterFilename
        FileBck = File & "_bck"

        Try
            ' DeletePermanently bypasses the recycle bin. A missing backup raises
            ' FileNotFoundException, which is expected on the first save and ignored.
            My.Computer.FileSystem.DeleteFile(FileBck, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        Catch ex As IO.FileNotFoundException

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try

        ' RenameFile takes a bare file name rather than a path, so only the name part of the
        ' backup path is passed.
        FilenameBck = Path.GetFileName(FileBck)

        Try
            ' If the rename fails, for example because the file does not exist, a message appears
            ' and the new file is still written.
            My.Computer.FileSystem.RenameFile(File, FilenameBck)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        delimiter = vbTab

        Try
            ' False means overwrite. After a successful rename, no file of this name exists
            ' anyway.
            Using sw As New System.IO.StreamWriter(File, False, Encoding:=System.Text.Encoding.UTF8)
            ' The header repeats the column names and puts _version in the sixth field, where
            ' readGrafikConfFile looks for it.
            sw.WriteLine("ParameterID" & delimiter & "ForID" & delimiter & "ForIndex" & delimiter & "ValueInteger" & delimiter & "ValueString" & delimiter & _version.ToString)
            Dim Rows() As DataRow
            ' Rows are ordered by ForID only; within one ForID, the order follows DT. Select
            ' returns current rows, so rows marked by DeleteConfig are left out of the file.
            Rows = DT.Select("", "ForID ASC")
            For Row = 0 To Rows.Length - 1
                With Rows(Row)
                    ' ParameterID;ForID;ForIndex;ValueInteger;ValueString
                    Lines = .Item("ParameterID").ToString & delimiter
                    Lines &= .Item("ForID").ToString & delimiter
                    Lines &= .Item("ForIndex").ToString & delimiter
                    Lines &= .Item("ValueInteger").ToString & delimiter
                    Lines += .Item("ValueString") + delimiter
                    ' The first data row also gets an empty field and then the version after its
                    ' trailing delimiter. The reader takes the version only from the header and
                    ' uses only the first five fields of each data row.
                    If Row = 0 Then Lines &= delimiter & _version.ToString
                    sw.WriteLine(Lines)
                End With
            Next
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Sub

    ' lesen eines Eintrags aus DT (es folgen check-Routinen
    Private Function GrafikConfGetInteger(ByVal pParameterID As eGrafikParameterID, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pDefaultValue As Integer) As Integer

        ' Returns pDefaultValue when the table could not be loaded or when no row has this exact
        ' key.
        If Not Initialize() Then Return pDefaultValue

        Dim sFilter As String
        Dim dr As DataRow()

        ' The key is the triple ParameterID, ForID, ForIndex. For example, the top print border of
        ' configuration 3 filters on ParameterID=43 AND ForID=3 AND ForIndex=2.
        sFilter = "ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        dr = DT.Select(sFilter, "")

        If dr.Count <= 0 Then
            Return pDefaultValue
        End If

        ' With several matching rows, the first one returned wins. The Object is converted to
        ' Integer implicitly.
        Return dr(0).Item("ValueInteger")

    End Function

    ' lesen eines Eintrags aus DT (es folgen check-Routinen
    Private Function GrafikConfGetString(ByVal pParameterID As eGrafikParameterID, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pDefaultValue As String) As String

        ' Same lookup as GrafikConfGetInteger but returning ValueString. A row written by the
        ' integer write helper yields an empty string here, not pDefaultValue.
        If Not Initialize() Then Return pDefaultValue

        Dim sFilter As String
        Dim dr As DataRow()

        sFilter = "ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        dr = DT.Select(sFilter, "")

        If dr.Count <= 0 Then
            Return pDefaultValue
        End If

        Return dr(0).Item("ValueString")

    End Function

    ' schreibt eine Wert in das DT
    Private Sub GrafikConfWrite(ByVal pParameterID As eGrafikParameterID, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pValueInteger As Integer, ByVal pFlush As Boolean)

        ' Upserts one integer parameter. The first row with the same key is overwritten; otherwise
        ' a row is added. The file is rewritten only when pFlush is True, so batch callers pass
        ' False and flush once at the end.
        If Not Initialize() Then Exit Sub

        Dim sFilter As String
        Dim dr As DataRow()

        sFilter = "ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        dr = DT.Select(sFilter, "")

        If dr.Count <= 0 Then
            mDebug.Logfile(_Module, "new Integer parameter ID: " & pParameterID.ToString & "; value: " & pValueInteger.ToString, eDebugReportType.NormalLog2)
            ' New rows get an empty ValueString, the same as the update branch stores.
            DT.Rows.Add(pParameterID, pForID, pForIDIndex, pValueInteger, "")
        Else
            ' Reassigning the key fields leaves them equal to the filter values. Clearing
            ' ValueString means a row never keeps a stale string next to its integer.
            dr(0).Item("ParameterID") = pParameterID
            dr(0).Item("ForID") = pForID
            dr(0).Item("ForIndex") = pForIDIndex
            dr(0).Item("ValueInteger") = pValueInteger
            dr(0).Item("ValueString") = ""
        End If

        If pFlush Then writeParameterFile()

    End Sub

    ''' <summary>
    ''' The same upsert for string values. ValueInteger is set to 0 on both paths, so
    ''' GrafikConfGetInteger on such a row returns 0 rather than its default.
    ''' </summary>
    Private Sub GrafikConfWrite(ByVal pParameterID As eGrafikParameterID, ByVal pForID As Integer, ByVal pForIDIndex As Integer, ByVal pValueString As String, ByVal pFlush As Boolean)

        If Not Initialize() Then Exit Sub

        Dim sFilter As String
        Dim dr As DataRow()

        sFilter = "ParameterID=" & CInt(pParameterID).ToString & " AND ForID=" & pForID.ToString & " AND ForIndex=" & pForIDIndex.ToString
        dr = DT.Select(sFilter, "")

        If dr.Count <= 0 Then
            mDebug.Logfile(_Module, "new String parameter ID: " & pParameterID.ToString & "; value: " & pValueString, eDebugReportType.NormalLog2)
            DT.Rows.Add(pParameterID, pForID, pForIDIndex, 0, pValueString)
        Else
            dr(0).Item("ParameterID") = pParameterID
            dr(0).Item("ForID") = pForID
            dr(0).Item("ForIndex") = pForIDIndex
            dr(0).Item("ValueInteger") = 0
            dr(0).Item("ValueString") = pValueString
        End If

        If pFlush Then writeParameterFile()

    End Sub

    ' Füllfarbe nach Element
    Public Function ZoFillColor(ByVal pSign As Integer) As SolidColorBrush

        ' Signs are numbered from 1 and grouped by element every fourth sign: 1, 5 and 9 are fire,
        ' 2, 6 and 10 earth, 3, 7 and 11 air. A value of 13 also maps to fire. Every other number,
        ' including 4, 8, 12, 0 or a negative value, falls through to water. A new brush is
        ' created on each call.
        If pSign = 1 Or pSign = 5 Or pSign = 9 Or pSign = 13 Then
            Return New SolidColorBrush(ColorZOFillFeuer)
        ElseIf pSign = 2 Or pSign = 6 Or pSign = 10 Then
            Return New SolidColorBrush(ColorZOFillErde)
        ElseIf pSign = 3 Or pSign = 7 Or pSign = 11 Then
            Return New SolidColorBrush(ColorZOFillLuft)
        Else
            Return New SolidColorBrush(ColorZOFillWasser)
        End If

    End Function

    ''' <summary>
    ''' Fills pCombo with one Label per configuration registered for the given device and
    ''' presentation, ordered by configuration number. It then selects the entry whose number equals
    ''' pSelectedID.
    ''' </summary>
    Public Sub ConfigFillCombo(pCombo As ComboBox, ByVal pDevice As Aquarius3.mGrafikConf.eDevices, ByVal pPresentation As Aquarius3.mGrafikConf.ePresentations, ByVal pSelectedID As Integer)

        If Not Initialize() Then Exit Sub

        pCombo.Items.Clear()

        Dim sFilter As String
        Dim dr As DataRow()

        ' The device is matched against ForIndex and the presentation against ValueInteger of the
        ' ParIDGra_Config rows, as CreateNew stores them.
        sFilter = "ParameterID=" & CInt(eGrafikParameterID.ParIDGra_Config).ToString & " AND ForIndex=" & CInt(pDevice).ToString & " AND ValueInteger=" & CInt(pPresentation).ToString
        dr = DT.Select(sFilter, "ForID ASC")

        If dr.Count <= 0 Then
            mDebug.Logfile(_Module, "no graphic config found", eDebugReportType.Warning)
            MessageBox.Show("No grafic configuration found; internal error", "mGrafikConf\ConfigFillCombo")
        Else

            Dim cLabel As Label
            Dim I As Integer
            Dim iStart As Integer

            For I = 0 To dr.Count - 1
                cLabel = New Label
                cLabel.Padding = New Thickness(1)
                ' Tag holds the configuration number, which callers can read back to learn which
                ' entry was chosen.
                cLabel.Tag = dr(I).Item("ForID")
                cLabel.Content = GrafikConfGetString(eGrafikParameterID.ParIDGra_ConfigName, cLabel.Tag, 0, "(no name)")
                ' The ForIndex 0 name is the fallback. A non-empty name stored under the current
                ' language number replaces it, the same rule getGraphicConfigName uses.
                Dim StrName As String = GrafikConfGetString(eGrafikParameterID.ParIDGra_ConfigName, cLabel.Tag, getActualLanguageNumber, "")
                If StrName.Length > 0 Then cLabel.Content = StrName
                pCombo.Items.Add(cLabel)
                ' Tag is an Object taken from the DataRow, so this comparison is late-bound.
                ' iStart keeps the position of the last match.
                If cLabel.Tag = pSelectedID Then iStart = pCombo.Items.Count - 1
            Next
            ' iStart used as a condition is True only when it is nonzero, so a match at index 0
            ' and no match both select the first entry. For example, IDs 1, 4 and 7 with
            ' pSelectedID 4 give iStart 1, while pSelectedID 9 selects index 0.
            If iStart Then
                pCombo.SelectedIndex = iStart
            Else
                pCombo.SelectedIndex = 0
            End If

        End If

    End Sub

    ''' <summary>
    ''' Works out which configuration to show for a horoscope type, device and presentation, records
    ''' the choice in the ActualConfig fields, and loads it. The original type is kept first for the
    ''' Harmonic rule in ConfigLoad(ID).
    ''' </summary>
    Public Sub ConfigLoad(ByVal pHoroskopType As clHoroskop.eHoroskopType, ByVal pDevice As eDevices, ByVal pPresentation As ePresentations)
        mDebug.Logfile("mGrafikConf\ConfigLoad", "---- Start; Device=" & pDevice.ToString & "; Presentation=" & pPresentation.ToString, eDebugReportType.NormalLog2)

        Dim Config As Integer

        _HoroskopTypeLoaded = pHoroskopType

        ' Relokation uses the Radix selection, and a type or device of 0 falls back to Radix or
        ' Screen. As a result, the lookup below is never made under those raw values.
        If pHoroskopType = clHoroskop.eHoroskopType.Relokation Then pHoroskopType = clHoroskop.eHoroskopType.Radix
        If pDevice = 0 Then pDevice = eDevices.Screen
        If pHoroskopType = 0 Then pHoroskopType = clHoroskop.eHoroskopType.Radix

        ' The selection row is keyed with the horoscope type as ForID and the presentation as
        ' ForIndex. Its ValueInteger is the configuration number, and 1 is used when no row
        ' exists.
        If pDevice = eDevices.Screen Then
            Config = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SelectedConfigScreen, CInt(pHoroskopType), CInt(pPresentation), 1)
        Else
            Config = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SelectedConfigPrinter, CInt(pHoroskopType), CInt(pPresentation), 1)
        End If

        ' ConfigLoad(Config) later overwrites device and presentation from the configuration's own
        ' row. The values set here remain only if that row is absent.
        ActualConfigDevice = pDevice
        ActualConfigHoroskopType = pHoroskopType
        ActualConfigPresentation = pPresentation
        ActualConfigID = Config

        ConfigLoad(Config)

        mDebug.Logfile("mGrafikConf\ConfigLoad", "----- Exit", eDebugReportType.NormalLog2)

    End Sub

    ''' <summary>
    ''' Copies each stored value of configuration pConfigID into the module fields, using built-in
    ''' defaults for absent rows. An ID of 0 or less reloads ActualConfigID. Afterwards
    ''' ActualConfigID is the loaded ID, and device and presentation come from the configuration's
    ''' ParIDGra_Config row.
    ''' </summary>
    Public Sub ConfigLoad(Optional ByVal pConfigID As Integer = 0)

        mDebug.Logfile("mGrafikConf\ConfigLoad", "------ Start; ID=" & pConfigID, eDebugReportType.NormalLog2)

        If pConfigID <= 0 Then pConfigID = ActualConfigID

        ' Dividing by 100 turns hundredths into chart units. For example, a stored 4250 gives
        ' ZoCircle1 = 42.5, and an absent row gives 45.
        ZoCircle1 = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoCircle1, pConfigID, 0, 4500) / 100
        ZoCircle2 = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoCircle2, pConfigID, 0, 3700) / 100

        ' 0.01 * 100 evaluates to 1, so the unit rings sit 1 and 2 units outside ZoCircle2; with
        ' ZoCircle2 = 37 they are 38 and 39. They are derived here rather than read from the
        ' ZoCircleUnit rows that ConfigWrite stores.
        ZoCircleUnit = ZoCircle2 + 0.01 * 100
        ZoCircleUnit10 = ZoCircle2 + 0.02 * 100

        ZoCircleInner = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoCircleInner, pConfigID, 0, 1000) / 100
        ZoCircleInnerHouse = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoCircleInnerHouse, pConfigID, 0, 1500) / 100
        ZoCircleAxis = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoCircleAxis, pConfigID, 0, 4900) / 100
        ' The default is ZoCircle2 in hundredths, so a configuration without its own aspect radius
        ' uses the ZoCircle2 just loaded. ZoCircle2 must therefore be read before this line.
        ZoCircleAspects = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoCircleAspects, pConfigID, 0, ZoCircle2 * 100) / 100

        ' Booleans compare the stored integer with 1. Any other value, including the default of 0,
        ' gives False.
        Sternzeichenkreis = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_Sternzeichenkreis, pConfigID, 0, 0) = 1
        SternzeichenkreisInnen = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SternzeichenkreisInnen, pConfigID, 0, 4500) / 100
        SternzeichenkreisAussen = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SternzeichenkreisAussen, pConfigID, 0, 5000) / 100
        SternzeichenkreisFill = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SternzeichenkreisFill, pConfigID, 0, 1) = 1
        SternzeichenkreisOffset = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SternzeichenkreisOffset, pConfigID, 0, 500) / 100
        SternzeichenkreisGrade = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SternzeichenkreisGrade, pConfigID, 0, 1) = 1

        ZoAspectThroughInnerCircle = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_AspectsThroughInnerCircle, pConfigID, 0, 0) = 1

        ZoStrokeThicknessMain = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoStrokeThicknessMain, pConfigID, 0, 300) / 100
        ' The unit stroke thickness is fixed at 1 and is not read from the file.
        ZoStrokeThicknessUnit = 1
        ZoStrokeThicknessTKZeichen = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoStrokeThicknessTKZeichen, pConfigID, 0, 250) / 100

        PlaSymbolSize = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_PlaSymbolSize, pConfigID, 0, 400) / 100
        PlaSymbolStroke = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_PlaSymbolStroke, pConfigID, 0, 200) / 100

        VerteilungPlanetImHaus = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ElementVerteilungHaus, pConfigID, 0, 1) = 1
        ' Harmonic charts never distribute planets within houses, whatever the configuration says.
        If _HoroskopTypeLoaded = clHoroskop.eHoroskopType.Harmonic Then
            VerteilungPlanetImHaus = False
        End If
        GradeEinzeichnen = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_Grade, pConfigID, 0, 0) = 1
        RadixPlanetenAußen = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_RadixPlanetenAußen, pConfigID, 0, 0) = 1

        ZoPrintBorderLeft = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 1, 200) / 100
        ZoPrintBorderTop = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 2, 200) / 100
        ZoPrintBorderRight = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 3, 200) / 100
        ZoPrintBorderBottom = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 4, 200) / 100

        ZoPrintMainY = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoPrintMainY, pConfigID, 0, 4900) / 100
        ' 4900 is both the default and a possible stored value, so a result of exactly 49 is taken
        ' as a sign that the row was absent. Only development builds show the message.
        If ZoPrintMainY = 49 And isDevelopmentVersion Then
            MessageBox.Show("Graphic config not found!")
        End If
        ZoPrintAspY = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_ZoPrintAspY, pConfigID, 0, 5000) / 100

        PrnAspektarium = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_PrnAspektarium, pConfigID, 0, 1) = 1
        PrnPlanetendaten = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_PrnPlanetendaten, pConfigID, 0, 1) = 1
        PrnElementverteilung = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_PrnElementverteilung, pConfigID, 0, 1) = 1
        PrnVisitenkarte = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_PrnVisitenkarte, pConfigID, 0, 1) = 1
        PrnHaussystemInDruck = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_HaussystemInDruck, pConfigID, 0, 1) = 1

        ' Symbol numbers are used as stored, without scaling.
        SymbolPluto = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_Symbol_Pluto, pConfigID, 0, 10)
        SymbolUranus = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_Symbol_Uranus, pConfigID, 0, 8)
        SymbolNeptun = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_Symbol_Neptun, pConfigID, 0, 9)

        AspektariumKompakt = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_AspektariumKompakt, pConfigID, 0, 0) = 1
        DateWeekday = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_DateWeekday, pConfigID, 0, 0) = 1

        ' All color reads share one Try. If a stored string cannot be parsed, the remaining colors
        ' and the Aspektarium thickness keep their previous values, and the failure is only
        ' logged.
        Try

            ' Defaults are passed as Color.ToString text in #AARRGGBB form, which ColorConverter
            ' parses back. The resulting Object is assigned to a Color implicitly.
            ColorZOFillFeuer = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOFillFeuer, pConfigID, 0, Colors.LightSalmon.ToString))
            ColorZOFillErde = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOFillErde, pConfigID, 0, Colors.Tan.ToString))
            ColorZOFillLuft = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOFillLuft, pConfigID, 0, Colors.Khaki.ToString))
            ColorZOFillWasser = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOFillWasser, pConfigID, 0, Colors.PowderBlue.ToString))
            ColorZOZeichen = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOZeichen, pConfigID, 0, Colors.Black.ToString))

            ColorPlanets = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOFillPlanets, pConfigID, 0, Colors.Maroon.ToString))
            ColorPlanetsFill = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOFillPlanetsFill, pConfigID, 0, Colors.Maroon.ToString))
            ColorPlanetsTransit = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZOFillPlanetsTransit, pConfigID, 0, Colors.Blue.ToString))

            ColorZoStroke = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZoStroke, pConfigID, 0, Colors.Black.ToString))
            ColorZoStrokeHighlight = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorZoStrokeHighlight, pConfigID, 0, Colors.Red.ToString))

            Dim I As Integer
            ' One color per aspect number, read with the aspect number as ForIndex. Aspects
            ' without a row become orange.
            For I = 0 To ColorAspekt.Length - 1
                ColorAspekt(I) = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorAspekt, pConfigID, I, Colors.Orange.ToString))
            Next I

            ' ColorHoroskoptypeText has 22 entries (0 to 21), indexed by horoscope type and stored
            ' with the type as ForIndex.
            For I = 0 To ColorHoroskoptypeText.Length - 1
                ColorHoroskoptypeText(I) = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorHoroskoptypText, pConfigID, I, Colors.Orange.ToString))
            Next I

            AspektariumStrokeThickness = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_AspektariumStrokeThickness, pConfigID, 0, 100) / 100
            AspektariumStroke = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_AspektatiumColor, pConfigID, 0, Colors.Black.ToString))

            ColorGeoWater = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorGeoWater, pConfigID, 0, Colors.LightSkyBlue.ToString))
            ColorGeoLand = ColorConverter.ConvertFromString(GrafikConfGetString(eGrafikParameterID.ParIDGra_ColorGeoLand, pConfigID, 0, Colors.YellowGreen.ToString))

        Catch ex As Exception
            mDebug.Logfile("mGrafikConf\ConfigLoad", "Exception: " & ex.Message, eDebugReportType.NormalLog)
        End Try

        ' Recorded even when the registration row checked below is absent, so the module points at
        ' this ID either way.
        ActualConfigID = pConfigID

        Dim sFilter As String
        Dim dr As DataRow()

        ' Looks up the configuration's registration row to learn its device (ForIndex) and
        ' presentation (ValueInteger).
        sFilter = "ParameterID=" & CInt(eGrafikParameterID.ParIDGra_Config).ToString & " AND ForID=" & pConfigID.ToString
        dr = DT.Select(sFilter, "")

        ' Without that row the method stops here. ActualConfigDevice and ActualConfigPresentation
        ' stay unchanged, and the Minigrafik adjustment is skipped.
        If dr.Count <= 0 Then
            mDebug.Logfile("mGrafikConf\ConfigLoad", "ID not found during load of device and presentation; ID: " & pConfigID.ToString, eDebugReportType.Warning)
            MessageBox.Show("ID not found during load of device and presentation; ID: " & pConfigID.ToString, "mGrafikConf\ConfigLoad")
            Exit Sub
        End If

        ' Duplicate registrations only produce a warning, and the first row is used.
        If dr.Count > 1 Then
            mDebug.Logfile("mGrafikConf\ConfigLoad", "ID not unique during load of device and presentation; ID: " & pConfigID.ToString, eDebugReportType.Warning)
            MessageBox.Show("ID not unique during load of device and presentation; ID: " & pConfigID.ToString, "mGrafikConf\ConfigLoad")
        End If

        ' This replaces the values assigned by ConfigLoad(type, device, presentation). For a
        ' configuration registered under another device, the device set here differs from the one
        ' requested.
        ActualConfigDevice = CInt(dr(0).Item("ForIndex"))
        ActualConfigPresentation = CInt(dr(0).Item("ValueInteger"))

        ' Minigrafik overrides all three stroke thicknesses after they were read, so stored
        ' thicknesses have no effect for a Minigrafik configuration.
        If ActualConfigPresentation = ePresentations.Minigrafik Then
            ZoStrokeThicknessMain = 1
            ZoStrokeThicknessUnit = 1
            ZoStrokeThicknessTKZeichen = 1
        End If

        mDebug.Logfile("mGrafikConf\ConfigLoad", "------ Exit", eDebugReportType.NormalLog2)

    End Sub

    ' Schreibt die aktuellen Daten in die Konfiguration
    Public Sub ConfigWrite(Optional ByVal pConfigID As Integer = 0, Optional ByVal pHoroskopType As clHoroskop.eHoroskopType = clHoroskop.eHoroskopType.unknown)

        ' Stores each module field into configuration pConfigID (by default ActualConfigID). It
        ' records that ID as the selection for the horoscope type and current presentation, then
        ' rewrites the file once. A type of 0 falls back to ActualConfigHoroskopType.
        mDebug.Logfile("mGrafikConf\ConfigWrite", "------ Start; ID=" & pConfigID & "; Type=" & pHoroskopType.ToString, eDebugReportType.NormalLog2)

        If pConfigID <= 0 Then pConfigID = ActualConfigID
        If CInt(pHoroskopType) = 0 Then pHoroskopType = ActualConfigHoroskopType

        ' Each Single is scaled to hundredths and rounded by CInt, which rounds halves to even.
        ' For example, 2.5 becomes 250, and 0.125 would become 12.
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircle1, pConfigID, 0, CInt(ZoCircle1 * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircle2, pConfigID, 0, CInt(ZoCircle2 * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircleUnit, pConfigID, 0, CInt(ZoCircleUnit * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircleUnit10, pConfigID, 0, CInt(ZoCircleUnit10 * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircleInner, pConfigID, 0, CInt(ZoCircleInner * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircleInnerHouse, pConfigID, 0, CInt(ZoCircleInnerHouse * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircleAxis, pConfigID, 0, CInt(ZoCircleAxis * 100), False)

        ' bToI writes 1 or 0, matching the '= 1' test in ConfigLoad.
        GrafikConfWrite(eGrafikParameterID.ParIDGra_Sternzeichenkreis, pConfigID, 0, bToI(Sternzeichenkreis), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_SternzeichenkreisInnen, pConfigID, 0, CInt(SternzeichenkreisInnen * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_SternzeichenkreisAussen, pConfigID, 0, CInt(SternzeichenkreisAussen * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_SternzeichenkreisFill, pConfigID, 0, bToI(SternzeichenkreisFill), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_SternzeichenkreisOffset, pConfigID, 0, CInt(SternzeichenkreisOffset * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_SternzeichenkreisGrade, pConfigID, 0, bToI(SternzeichenkreisGrade), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoCircleAspects, pConfigID, 0, CInt(ZoCircleAspects * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_AspectsThroughInnerCircle, pConfigID, 0, bToI(ZoAspectThroughInnerCircle), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoStrokeThicknessMain, pConfigID, 0, CInt(ZoStrokeThicknessMain * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoStrokeThicknessUnit, pConfigID, 0, CInt(ZoStrokeThicknessUnit * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoStrokeThicknessTKZeichen, pConfigID, 0, CInt(ZoStrokeThicknessTKZeichen * 100), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_PlaSymbolSize, pConfigID, 0, CInt(PlaSymbolSize * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_PlaSymbolStroke, pConfigID, 0, CInt(PlaSymbolStroke * 100), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ElementVerteilungHaus, pConfigID, 0, bToI(VerteilungPlanetImHaus), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_Grade, pConfigID, 0, bToI(GradeEinzeichnen), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_RadixPlanetenAußen, pConfigID, 0, bToI(RadixPlanetenAußen), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 1, CInt(ZoPrintBorderLeft * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 2, CInt(ZoPrintBorderTop * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 3, CInt(ZoPrintBorderRight * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoPrintBorder, pConfigID, 4, CInt(ZoPrintBorderBottom * 100), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoPrintMainY, pConfigID, 0, CInt(ZoPrintMainY * 100), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ZoPrintAspY, pConfigID, 0, CInt(ZoPrintAspY * 100), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_PrnAspektarium, pConfigID, 0, bToI(PrnAspektarium), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_PrnElementverteilung, pConfigID, 0, bToI(PrnElementverteilung), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_PrnPlanetendaten, pConfigID, 0, bToI(PrnPlanetendaten), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_PrnVisitenkarte, pConfigID, 0, bToI(PrnVisitenkarte), False)

        ' Symbol numbers are stored unscaled, as ConfigLoad reads them.
        GrafikConfWrite(eGrafikParameterID.ParIDGra_Symbol_Pluto, pConfigID, 0, SymbolPluto, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_Symbol_Uranus, pConfigID, 0, SymbolUranus, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_Symbol_Neptun, pConfigID, 0, SymbolNeptun, False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_AspektariumKompakt, pConfigID, 0, bToI(AspektariumKompakt), False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_DateWeekday, pConfigID, 0, bToI(DateWeekday), False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOFillFeuer, pConfigID, 0, ColorZOFillFeuer.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOFillErde, pConfigID, 0, ColorZOFillErde.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOFillLuft, pConfigID, 0, ColorZOFillLuft.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOFillWasser, pConfigID, 0, ColorZOFillWasser.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOZeichen, pConfigID, 0, ColorZOZeichen.ToString, False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOFillPlanets, pConfigID, 0, ColorPlanets.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOFillPlanetsFill, pConfigID, 0, ColorPlanetsFill.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZOFillPlanetsTransit, pConfigID, 0, ColorPlanetsTransit.ToString, False)

        ' General skin colors are stored with each configuration, although ConfigLoad does not
        ' read them back.
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorMainBackground, pConfigID, 0, ColorMainBackground.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorMainForeground, pConfigID, 0, ColorMainForeground.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorBackgroundSidebar, pConfigID, 0, ColorBackgroundSidebar.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorBackgroundDialog, pConfigID, 0, ColorBackgroundDialog.ToString, False)

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZoStroke, pConfigID, 0, ColorZoStroke.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorZoStrokeHighlight, pConfigID, 0, ColorZoStrokeHighlight.ToString, False)

        Dim I As Integer
        ' Aspect and type colors are written one row per index, mirroring the loops in ConfigLoad.
        ' The array lengths decide how many rows are written.
        For I = 0 To ColorAspekt.Length - 1
            GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorAspekt, pConfigID, I, ColorAspekt(I).ToString, False)
        Next I

        For I = 0 To ColorHoroskoptypeText.Length - 1
            GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorHoroskoptypText, pConfigID, I, ColorHoroskoptypeText(I).ToString, False)
        Next I

        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorGeoWater, pConfigID, 0, ColorGeoWater.ToString, False)
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ColorGeoLand, pConfigID, 0, ColorGeoLand.ToString, False)

        ' ActualConfigDevice, not the configuration's own registration, decides between the screen
        ' and printer selection. pHoroskopType becomes ForID and the current presentation
        ' ForIndex, so this configuration becomes the default for that combination.
        If ActualConfigDevice = eDevices.Screen Then
            GrafikConfWrite(eGrafikParameterID.ParIDGra_SelectedConfigScreen, CInt(pHoroskopType), CInt(ActualConfigPresentation), pConfigID, False)
        Else
            GrafikConfWrite(eGrafikParameterID.ParIDGra_SelectedConfigPrinter, CInt(pHoroskopType), CInt(ActualConfigPresentation), pConfigID, False)
        End If

        ' Every write above passed False for pFlush, so the file is rewritten once here.
        writeParameterFile()

        mDebug.Logfile("mGrafikConf\ConfigWrite", "----- Exit", eDebugReportType.NormalLog2)

    End Sub

    ''' <summary>
    ''' Parses the brush's ToString text. A SolidColorBrush yields its color as #AARRGGBB text,
    ''' which converts back to that Color.
    ''' </summary>
    Public Function ConvertBrushToColor(ByVal brs As Brush) As Color
        Return ColorConverter.ConvertFromString(brs.ToString())
    End Function

    ''' <summary>
    ''' Counterpart of the '= 1' comparison that ConfigLoad uses to read booleans.
    ''' </summary>
    Private Function bToI(ByVal b As Boolean) As Integer

        If b Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Same lookup as ConfigLoad(type, device, presentation), but without mapping Relokation or
    ''' type 0 to Radix. Returns 1 when no selection row exists. Any device other than Screen reads
    ''' the printer selection.
    ''' </summary>
    Friend Function getDeviceConfigID(ByVal pHoroskopType As clHoroskop.eHoroskopType, ByVal pDevice As eDevices, ByVal pPresentation As ePresentations) As Integer

        If pDevice = eDevices.Screen Then
            Return GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SelectedConfigScreen, CInt(pHoroskopType), CInt(pPresentation), 1)
        Else
            Return GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SelectedConfigPrinter, CInt(pHoroskopType), CInt(pPresentation), 1)
        End If

    End Function

    ''' <summary>
    ''' Stores pID as the selected configuration for the type and presentation on the chosen device,
    ''' and rewrites the file immediately.
    ''' </summary>
    Friend Sub setDeviceConfigID(ByVal pHoroskopType As clHoroskop.eHoroskopType, ByVal pDevice As eDevices, ByVal pPresendation As ePresentations, ByVal pID As Integer)

        If pDevice = eDevices.Screen Then
            GrafikConfWrite(eGrafikParameterID.ParIDGra_SelectedConfigScreen, CInt(pHoroskopType), CInt(pPresendation), pID, True)
        Else
            GrafikConfWrite(eGrafikParameterID.ParIDGra_SelectedConfigPrinter, CInt(pHoroskopType), CInt(pPresendation), pID, True)
        End If

    End Sub

    '   Setzt die Defaulteinstellungen für Device und Horoskoptype
    Public Sub SetDefault(ByVal pDevice As eDevices, ByVal pHoroskopType As clHoroskop.eHoroskopType, ByVal pBaseConfig As Integer)

        ' Fills the module fields with built-in values for the device and base layout only.
        ' Nothing is written, so a caller must call ConfigWrite to keep the values. Any device
        ' other than Screen, including undefined, takes the printer values.
        mDebug.Logfile("mGrafikConf\SetDefault", "---- Start; Device=" & pDevice.ToString & "; HorType=" & pHoroskopType.ToString & "; BaseID=" & pBaseConfig.ToString, eDebugReportType.NormalLog)

        ' SymbolNeptun is not set here and keeps its current value.
        SymbolPluto = 10
        SymbolUranus = 8

        If pDevice = eDevices.Screen Then

            ' The screen circle and stroke values match the fallbacks in ConfigLoad (4500, 3700,
            ' 1000, 1500, 4900, 300 and so on in hundredths). The print border and print Y values
            ' do not match.
            ZoCircle1 = 45
            ZoCircle2 = 37
            ZoCircleAspects = ZoCircle2
            ZoCircleUnit = ZoCircle2 + 0.01 * 100
            ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
            ZoCircleInner = 10
            ZoCircleInnerHouse = 15
            ZoCircleAxis = 49

            ZoStrokeThicknessMain = 3
            ZoStrokeThicknessUnit = 1

            ZoStrokeThicknessTKZeichen = 2.5
            PlaSymbolSize = 4
            PlaSymbolStroke = 2
            RadixPlanetenAußen = False

            ColorZOFillFeuer = Colors.LightSalmon
            ColorZOFillErde = Colors.Tan
            ColorZOFillLuft = Colors.Khaki
            ColorZOFillWasser = Colors.PowderBlue

            ColorPlanets = Colors.Maroon
            ColorPlanetsFill = Colors.Maroon
            ColorPlanetsTransit = Colors.Blue
            ColorZoStroke = Colors.Black
            ColorZoStrokeHighlight = Colors.Red
            ColorZOZeichen = Colors.Black

            ColorGeoWater = Colors.LightSkyBlue
            ColorGeoLand = Colors.YellowGreen

            Dim I As Integer

            ' Every aspect starts orange, and the major aspects listed then get their own colors,
            ' indexed by the mAspekte aspect IDs.
            For I = 0 To ColorAspekt.Length - 1
                ColorAspekt(I) = Colors.Orange
            Next I

            ColorAspekt(mAspekte.eAspektIDs.Konjunktion) = Colors.Black
            ColorAspekt(mAspekte.eAspektIDs.Opposition) = Colors.Red
            ColorAspekt(mAspekte.eAspektIDs.Trigon) = Colors.Green
            ColorAspekt(mAspekte.eAspektIDs.Quadrat) = Colors.Red
            ColorAspekt(mAspekte.eAspektIDs.Sextil) = Colors.Green
            ColorAspekt(mAspekte.eAspektIDs.Quinkunx) = Colors.Red
            ColorAspekt(mAspekte.eAspektIDs.Halbquadrat) = Colors.Red

            ' Type text colors start black and are then set per horoscope type number. Each type
            ' used as an index must be at most 21.
            For I = 0 To ColorHoroskoptypeText.Length - 1
                ColorHoroskoptypeText(I) = Colors.Black
            Next I
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Transit) = Colors.DarkRed
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Direktion) = Colors.DarkRed
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Transit) = Colors.DarkRed

            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Combin) = Colors.YellowGreen
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Synastrie) = Colors.YellowGreen

            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Progression) = Colors.Blue
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Relokation) = Colors.Blue
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Harmonic) = Colors.Blue
            AspektariumStrokeThickness = 1
            AspektariumStroke = Colors.Black

            VerteilungPlanetImHaus = True
            GradeEinzeichnen = False

            ZoAspectThroughInnerCircle = False

            ZoPrintBorderLeft = 4
            ZoPrintBorderTop = 4
            ZoPrintBorderRight = 4
            ZoPrintBorderBottom = 7
            ZoPrintMainY = 3
            ZoPrintAspY = 96

            PrnPlanetendaten = True
            PrnAspektarium = True
            PrnElementverteilung = True
            PrnVisitenkarte = True

            AspektariumKompakt = True

            Sternzeichenkreis = False
            DateWeekday = False

            ' Base layout 1 shrinks the wheel. Base layout 2 shrinks it further and turns on the
            ' sign ring, with radii 36 to 46 and offset -7.5. Any other value keeps the values set
            ' above.
            If pBaseConfig = 1 Then
                ZoCircle1 = 42
                ZoCircle2 = 35
                ZoCircleAspects = ZoCircle2
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 8
                ZoCircleInnerHouse = 13
                ZoCircleAxis = 49
            ElseIf pBaseConfig = 2 Then
                ZoCircle1 = 34
                ZoCircle2 = 28
                ZoCircleAspects = ZoCircle2
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 6
                ZoCircleInnerHouse = 10
                ZoCircleAxis = 50
                Sternzeichenkreis = True
                SternzeichenkreisInnen = 36
                SternzeichenkreisAussen = 46
                SternzeichenkreisOffset = -7.5
                SternzeichenkreisFill = True
                SternzeichenkreisGrade = True
            End If

        Else ' Drucker

            ' The printer defaults differ from the screen defaults mainly in circle radii and a
            ' planet stroke of 2.5. ColorZOZeichen is not set in this branch and keeps its current
            ' value.
            ZoCircle1 = 40
            ZoCircle2 = 33
            ZoCircleAspects = ZoCircle2
            ZoCircleUnit = ZoCircle2 + 0.01 * 100
            ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
            ZoCircleInner = 9
            ZoCircleInnerHouse = 14
            ZoCircleAxis = 45

            ZoStrokeThicknessMain = 3
            ZoStrokeThicknessUnit = 1

            ZoStrokeThicknessTKZeichen = 2.5
            PlaSymbolSize = 4
            PlaSymbolStroke = 2.5
            RadixPlanetenAußen = False

            ColorZOFillFeuer = Colors.LightSalmon
            ColorZOFillErde = Colors.Tan
            ColorZOFillLuft = Colors.Khaki
            ColorZOFillWasser = Colors.PowderBlue

            ColorPlanets = Colors.Maroon
            ColorPlanetsFill = Colors.Maroon
            ColorPlanetsTransit = Colors.Blue
            ColorZoStroke = Colors.Black
            ColorZoStrokeHighlight = Colors.Red

            ColorGeoWater = Colors.LightSkyBlue
            ColorGeoLand = Colors.YellowGreen

            Dim I As Integer

            For I = 0 To ColorAspekt.Length - 1
                ColorAspekt(I) = Colors.Orange
            Next I

            ColorAspekt(mAspekte.eAspektIDs.Konjunktion) = Colors.Black
            ColorAspekt(mAspekte.eAspektIDs.Opposition) = Colors.Red
            ColorAspekt(mAspekte.eAspektIDs.Trigon) = Colors.Green
            ColorAspekt(mAspekte.eAspektIDs.Quadrat) = Colors.Red
            ColorAspekt(mAspekte.eAspektIDs.Sextil) = Colors.Green
            ColorAspekt(mAspekte.eAspektIDs.Quinkunx) = Colors.Red
            ColorAspekt(mAspekte.eAspektIDs.Halbquadrat) = Colors.Red

            For I = 0 To ColorHoroskoptypeText.Length - 1
                ColorHoroskoptypeText(I) = Colors.Black
            Next I
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Transit) = Colors.DarkRed
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Direktion) = Colors.DarkRed
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Transit) = Colors.DarkRed

            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Combin) = Colors.YellowGreen
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Synastrie) = Colors.YellowGreen

            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Progression) = Colors.Blue
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Relokation) = Colors.Blue
            ColorHoroskoptypeText(clHoroskop.eHoroskopType.Harmonic) = Colors.Blue

            AspektariumStrokeThickness = 1
            AspektariumStroke = Colors.Black

            VerteilungPlanetImHaus = True
            GradeEinzeichnen = False

            ZoAspectThroughInnerCircle = False

            ZoPrintBorderLeft = 4
            ZoPrintBorderTop = 4
            ZoPrintBorderRight = 4
            ZoPrintBorderBottom = 7
            ZoPrintMainY = 3
            ZoPrintAspY = 96

            PrnPlanetendaten = True
            PrnAspektarium = True
            PrnElementverteilung = True
            PrnVisitenkarte = True

            AspektariumKompakt = True
            Sternzeichenkreis = False
            DateWeekday = False

            ' Printer base layouts 1 and 2 follow the screen ones, but with printer radii.
            If pBaseConfig = 1 Then
                ZoCircle1 = 35
                ZoCircle2 = 29
                ZoCircleAspects = ZoCircle2
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 9
                ZoCircleInnerHouse = 13
                ZoCircleAxis = 43
            ElseIf pBaseConfig = 2 Then
                ZoCircle1 = 34
                ZoCircle2 = 28
                ZoCircleAspects = ZoCircle2
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 7
                ZoCircleInnerHouse = 11
                ZoCircleAxis = 49
                Sternzeichenkreis = True

                SternzeichenkreisAussen = 46
                SternzeichenkreisInnen = 36
                SternzeichenkreisOffset = -7.5
                SternzeichenkreisFill = True
                SternzeichenkreisGrade = True
            End If

        End If
        mDebug.Logfile("mGrafikConf\SetDefault", "---- Exit", eDebugReportType.NormalLog2)

    End Sub

    ''' <summary>
    ''' Sets the general skin colors. Sidebar and dialog become Gainsboro, replacing the FloralWhite
    ''' they start with.
    ''' </summary>
    Public Sub SetSkin(ByVal pSkin As Integer)

        ColorMainBackground = Colors.GhostWhite
        ColorMainForeground = Colors.Maroon

        ColorBackgroundSidebar = Colors.Gainsboro
        ColorBackgroundDialog = Colors.Gainsboro

    End Sub

    'Setzt die Device / Presentation für die entsprechend Ausgabe. 
    'Die Konfiguration wird nur gelesen, wenn
    'sie nich sowieso schon geladen ist oder wen Device odrder Presentation geändert ist
    Public Sub SetDevicePresentationConfig(ByVal pDevice As eDevices, ByVal pPresentation As ePresentations, Optional ByVal pHoroskopType As clHoroskop.eHoroskopType = clHoroskop.eHoroskopType.Radix)

        ' A reload happens only when the device or the presentation changes; a different
        ' pHoroskopType alone loads nothing. ConfigLoad(ID) takes device and presentation from the
        ' loaded configuration's row, so if the selection points at a configuration registered for
        ' another device, the next call reloads again.
        If ActualConfigDevice <> pDevice Or ActualConfigPresentation <> pPresentation Then
            mDebug.Logfile("mGrafikConf\SetDevicePresentationConfig", "read new config for device " & pDevice.ToString & " and presentation " & pPresentation.ToString, eDebugReportType.NormalLog2)
            ' Unlike ConfigLoad(type, device, presentation), this path does not map Relokation to
            ' Radix. It also updates neither ActualConfigHoroskopType nor the type used for the
            ' Harmonic rule.
            If pDevice = eDevices.Screen Then
                ActualConfigID = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SelectedConfigScreen, CInt(pHoroskopType), CInt(pPresentation), 1)
            Else
                ActualConfigID = GrafikConfGetInteger(eGrafikParameterID.ParIDGra_SelectedConfigPrinter, CInt(pHoroskopType), CInt(pPresentation), 1)
            End If

            ConfigLoad(ActualConfigID)

        End If


    End Sub

    ' Anlegen einer neuen Grafikdefinition (vorhandene wird kopiert)
    Public Sub CreateNew(ByVal pNewName As String, Optional ByVal pNewNameLang1 As String = "", Optional ByVal pNewNameLang2 As String = "")

        mDebug.Logfile("mGrafikConf\CreateNew", "-------- Start", eDebugReportType.NormalLog2)
        ' An empty name does nothing. If no configuration is current to copy from, the user gets a
        ' message instead.
        If pNewName.Length <= 0 Then Exit Sub
        If ActualConfigID = 0 Then
            mDebug.Logfile("mGrafikConf\CreateNew", mTexts.Txt(eTxt.MsgNoGraphConfSelected), eDebugReportType.NormalLog2)
            MessageBox.Show(mTexts.Txt(eTxt.MsgNoGraphConfSelected), "mGrafikConf.CreateNew")
            Exit Sub
        End If
        mDebug.Logfile("mGrafikConf\CreateNew", "Neuen GrafikConfig Eintrag anlegen. ID=" & ActualConfigID, eDebugReportType.NormalLog)
        Dim sFilter As String
        ' All registration rows are searched regardless of device, so new numbers are unique
        ' across devices.
        sFilter = "ParameterID=" & CInt(eGrafikParameterID.ParIDGra_Config).ToString
        Dim dr() As DataRow
        ' Sorted descending, the first row holds the highest configuration number, and the new
        ' number is one more. For example, existing 1, 2 and 5 give 6; gaps left by deleted
        ' configurations are not reused.
        dr = DT.Select(sFilter, "ForID DESC")
        If dr.Length <= 0 Then
            MessageBox.Show("Internal error during creation of new graphic config ID", "mGrafikConf\CreateNew")
            Exit Sub
        End If
        ActualConfigID = dr(0).Item("ForID") + 1
        ' Registers the new number for the current device and presentation, which decides where
        ' ConfigFillCombo later lists it.
        GrafikConfWrite(eGrafikParameterID.ParIDGra_Config, ActualConfigID, CInt(ActualConfigDevice), CInt(ActualConfigPresentation), False)
        ' The name at ForIndex 0 is the fallback. The optional names at ForIndex 1 and 2 are
        ' per-language names, looked up by language number.
        GrafikConfWrite(eGrafikParameterID.ParIDGra_ConfigName, ActualConfigID, 0, pNewName, False)
        If pNewNameLang1.Length > 0 Then GrafikConfWrite(eGrafikParameterID.ParIDGra_ConfigName, ActualConfigID, 1, pNewNameLang1, False)
        If pNewNameLang2.Length > 0 Then GrafikConfWrite(eGrafikParameterID.ParIDGra_ConfigName, ActualConfigID, 2, pNewNameLang2, False)
        ' Passing 0 makes ConfigWrite use the new ActualConfigID. The current field values are
        ' copied under the new number, the file is flushed once, and the copy becomes the selected
        ' configuration for the current type and presentation.
        ConfigWrite(0, clHoroskop.eHoroskopType.unknown)
        mDebug.Logfile("mGrafikConf\CreateNew", "-------- Exit", eDebugReportType.NormalLog2)

    End Sub

    ' Löschen der aktuellen Grafikdefinition
    Public Sub DeleteConfig()

        ' Removes the current configuration's rows from DT. Nothing is written to the file here,
        ' and ActualConfigID keeps the removed number. DT is used directly without calling
        ' Initialize, so the table must already be loaded.
        mDebug.Logfile("mGrafikConf\DeleteConfig", "Datensatz löschen, ID=" & ActualConfigID, eDebugReportType.NormalLog)
        Dim sFilter As String
        sFilter = "ParameterID=" & CInt(eGrafikParameterID.ParIDGra_Config).ToString & " AND ForID=" & ActualConfigID.ToString
        Dim dr() As DataRow
        dr = DT.Select(sFilter, "")
        If dr.Length <= 0 Then
            mDebug.Logfile("mGrafikConf\DeleteConfig", "Data item to delete not found", eDebugReportType.NormalLog)
            MessageBox.Show("Data item to delete not found", "mGrafikConf.DeleteConfig")
            Exit Sub
        End If
        ' A registration row with ValueString D is protected and cannot be deleted.
        If dr(0).Item("ValueString") = "D" Then
            MessageBox.Show(mTexts.Txt(eTxt.DiaSystemNoDelete), mTexts.Txt(eTxt.DiaHeadGrafikConf))
            Exit Sub
        End If

        ' Delete only marks the row. DT.Select skips marked rows afterwards, and
        ' writeParameterFile leaves them out of the file.
        dr(0).Delete()
        sFilter = "ParameterID=" & CInt(eGrafikParameterID.ParIDGra_ConfigName).ToString & " AND ForID=" & ActualConfigID.ToString
        dr = DT.Select(sFilter, "")
        If dr.Length > 0 Then
            dr(0).Delete()
            mDebug.Logfile("mGrafikConf\DeleteConfig", "------ Exit", eDebugReportType.NormalLog2)
        End If
        Dim sSelIDs As String = CInt(eGrafikParameterID.ParIDGra_SelectedConfigScreen).ToString & "," & CInt(eGrafikParameterID.ParIDGra_SelectedConfigPrinter).ToString
        ' For the selection and SetGraphicID parameters, ForID is not a configuration number, so
        ' those rows are excluded here. Every other row with this ForID is removed, including
        ' further language names.
        sFilter = "ForID=" & ActualConfigID.ToString & " AND ParameterID NOT IN (" & sSelIDs & "," & CInt(eGrafikParameterID.ParIDGra_SetGraphicID_Screen).ToString & "," & CInt(eGrafikParameterID.ParIDGra_SetGraphicID_Printer).ToString & ")"
        For Each drPar As DataRow In DT.Select(sFilter, "")
            drPar.Delete()
        Next
        ' Selection rows that point at the deleted number through ValueInteger are removed, so
        ' lookups for those types fall back to configuration 1.
        sFilter = "ParameterID IN (" & sSelIDs & ") AND ValueInteger=" & ActualConfigID.ToString
        For Each drSel As DataRow In DT.Select(sFilter, "")
            drSel.Delete()
        Next
    End Sub

    '   Prüft, ob das Grafikdefinitionsname vorhanden ist (direkt auf Name, nicht ValueString + Sprache)
    ' Liefert bei nicht vorhanden negative Zahl (in der Regel -1)
    ' Sonst die Anzahl Elemente mit diesem Namen und  ggf. setzt die Grafikdefinition an
    Private Function findName(ByVal pName As String, ByVal pDevice As eDevices, ByVal pPresentation As ePresentations, ByVal pSetSelected As Boolean) As Integer

        ' Counts configurations whose ForIndex 0 name equals pName exactly. It returns -1 for no
        ' match and never 0, so callers testing '< 0' or '<= 0' get the same result. A
        ' configuration is loaded only on a single match, and only when pSetSelected is True.
        If pName.Length <= 0 Then Return -1

        If Not Initialize() Then Return -1

        Dim sFilter As String
        Dim dr As DataRow()

        ' Only the ForIndex 0 name is compared, not the language-specific names.
        sFilter = "ParameterID=" & CInt(eGrafikParameterID.ParIDGra_ConfigName).ToString & " AND ForIndex=0 AND ValueString='" & pName & "'"
        dr = DT.Select(sFilter, "")

        If dr.Count <= 0 Then
            mDebug.Logfile(_Module, "no graphic config with this name found: " & pName, eDebugReportType.Warning)
            Return -1
        End If

        ' Several matches return the count without loading any of them.
        If dr.Count > 1 Then
            mDebug.Logfile(_Module, "more than one (" & dr.Count.ToString & ") graphic configs with this name found: " & pName, eDebugReportType.Warning)
            Return dr.Count
        End If

        Dim ForID As Integer

        ForID = dr(0).Item("ForID")

        ' Loading makes the found configuration current, and CreateNew then copies it.
        If pSetSelected Then
            ConfigLoad(ForID)
        End If

        Return dr.Count

    End Function

    ' Migration von älteren Versionen
    Private Sub CheckMigration()

        '- Vers 1 ----------------
        If _version < 2 Then
            ' Migration is decided by the version read from the header. _version is not changed
            ' here, so these steps run again on each load, and the version 3 steps rely on the
            ' name lookups to avoid creating duplicates. The rows written for version 2 reach the
            ' file only when a later write flushes.
            GrafikConfWrite(eGrafikParameterID.ParIDGra_RadixPlanetenAußen, 1, 0, 0, False)
            GrafikConfWrite(eGrafikParameterID.ParIDGra_RadixPlanetenAußen, 2, 0, 0, False)
        End If

        '- Vers 3 ----------------
        If _version < 3 Then

            ' nur Grafik "Standard" für Radix wird benötigt / alle anderen löschen
            If findName("Sternzeichen", eDevices.Screen, ePresentations.Standard, False) <= 0 Then
                ' Each version 3 step first loads a base configuration by name. If that base is
                ' absent, the whole migration stops here and the later steps are skipped too.
                If findName("Standard", eDevices.Screen, ePresentations.Standard, True) < 0 Then
                    mDebug.Logfile(_Module, "CheckMigration to Version 3: Standard Graphic Config for Screen not found; no Migration", eDebugReportType.Warning)
                    Exit Sub
                End If
                ' findName's ConfigLoad set device and presentation from the base configuration.
                ' These explicit assignments fix the device under which CreateNew registers the
                ' copy.
                ActualConfigDevice = eDevices.Screen : ActualConfigHoroskopType = clHoroskop.eHoroskopType.unknown : ActualConfigPresentation = ePresentations.Standard
                ' CreateNew copies the base configuration's loaded values under a new number and
                ' saves them. The assignments below then change only geometry and the sign ring,
                ' and the second ConfigWrite stores the changed copy under the same number.
                CreateNew("Sternzeichen", "Sternzeichen", "Constellations")
                ' These values match SetDefault's screen base layout 2.
                ZoCircle1 = 34
                ZoCircle2 = 28
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 6
                ZoCircleInnerHouse = 10
                ZoCircleAxis = 50
                ZoCircleAspects = 28
                Sternzeichenkreis = True
                SternzeichenkreisInnen = 36
                SternzeichenkreisAussen = 46
                SternzeichenkreisOffset = -7.5
                SternzeichenkreisFill = True
                SternzeichenkreisGrade = True
                ConfigWrite(0, clHoroskop.eHoroskopType.unknown)
            Else
                mDebug.Logfile(_Module, "CheckMigration to Version 3: Sternzeichen Graphic already found; no Migration", eDebugReportType.Warning)
            End If

            If findName("Print Sternzeichen", eDevices.Screen, ePresentations.Standard, False) <= 0 Then
                If findName("Print Standard", eDevices.Printer, ePresentations.Standard, True) < 0 Then
                    mDebug.Logfile(_Module, "CheckMigration to Version 3: Standard Graphic Config for Printer not found; no Migration", eDebugReportType.Warning)
                    Exit Sub
                End If
                ' Printer variant of the same step, built from the Print Standard configuration.
                ActualConfigDevice = eDevices.Printer : ActualConfigHoroskopType = clHoroskop.eHoroskopType.unknown : ActualConfigPresentation = ePresentations.Standard
                CreateNew("Print Sternzeichen", "Print Sternzeichen", "Print Constellations")
                ZoCircle1 = 34
                ZoCircle2 = 28
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 7
                ZoCircleInnerHouse = 11
                ZoCircleAxis = 49
                ZoCircleAspects = 28
                Sternzeichenkreis = True
                SternzeichenkreisInnen = 36
                SternzeichenkreisAussen = 46
                SternzeichenkreisOffset = -7.5
                SternzeichenkreisFill = True
                SternzeichenkreisGrade = True
                ConfigWrite(0, clHoroskop.eHoroskopType.unknown)
            Else
                mDebug.Logfile(_Module, "CheckMigration to Version 3: Sternzeichen Graphic already found; no Migration", eDebugReportType.Warning)
            End If

            ' Aspekte im Innenkreis
            ' Radix Standard

            If findName("Aspekte im Innenkreis", eDevices.Screen, ePresentations.Standard, False) <= 0 Then
                ' This layout moves aspects into the inner circle: ZoCircleAspects equals
                ' ZoCircleInner (18), and aspects are drawn through the inner circle.
                If findName("Standard", eDevices.Screen, ePresentations.Standard, True) < 0 Then
                    mDebug.Logfile(_Module, "CheckMigration to Version 3 part 2: Standard Graphic Config for Screen not found; no Migration", eDebugReportType.Warning)
                    Exit Sub
                End If
                ActualConfigDevice = eDevices.Screen : ActualConfigHoroskopType = clHoroskop.eHoroskopType.unknown : ActualConfigPresentation = ePresentations.Standard
                CreateNew("Aspekte im Innenkreis", "Aspekte im Innenkreis", "Aspecs inner circle")
                ZoCircle1 = 44
                ZoCircle2 = 37
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 18
                ZoCircleInnerHouse = 22
                ZoCircleAxis = 49
                ZoCircleAspects = 18
                ZoAspectThroughInnerCircle = True
                PlaSymbolSize = 3.5
                PlaSymbolStroke = 2
                Sternzeichenkreis = False
                ConfigWrite(0, clHoroskop.eHoroskopType.unknown)
            Else
                mDebug.Logfile(_Module, "CheckMigration to Version 3: Aspekte im Innenkreis Graphic already found; no Migration", eDebugReportType.Warning)
            End If

            ' Same inner-circle layout as the previous step, with a smaller wheel of 41 and 34 and
            ' an inner circle of 16.
            If findName("Aspekte im Innenkreis mit Außenplaneten", eDevices.Screen, ePresentations.Standard, False) <= 0 Then
                If findName("Standard", eDevices.Screen, ePresentations.Standard, True) < 0 Then
                    mDebug.Logfile(_Module, "CheckMigration to Version 3 part 2a: Standard Graphic Config for Screen not found; no Migration", eDebugReportType.Warning)
                    Exit Sub
                End If
                ActualConfigDevice = eDevices.Screen : ActualConfigHoroskopType = clHoroskop.eHoroskopType.unknown : ActualConfigPresentation = ePresentations.Standard
                CreateNew("Aspekte im Innenkreis mit Außenplaneten", "Aspekte im Innenkreis mit Außenplaneten", "Aspecs inner circle with outer planets")
                ZoCircle1 = 41
                ZoCircle2 = 34
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 16
                ZoCircleInnerHouse = 20
                ZoCircleAxis = 49
                ZoCircleAspects = 16
                ZoAspectThroughInnerCircle = True
                PlaSymbolSize = 3.5
                PlaSymbolStroke = 2
                Sternzeichenkreis = False
                ConfigWrite(0, clHoroskop.eHoroskopType.unknown)
            Else
                mDebug.Logfile(_Module, "CheckMigration to Version 3: Aspekte im Innenkreis Außenplaneten Graphic already found; no Migration", eDebugReportType.Warning)
            End If

            ' Aspekte im Innenkreis
            ' Druck Standard

            If findName("Print Aspekte im Innenkreis", eDevices.Screen, ePresentations.Standard, False) <= 0 Then
                ' Printer versions of the inner-circle layouts, built from Print Standard, with
                ' printer axis radii and a planet stroke of 2.5.
                If findName("Print Standard", eDevices.Printer, ePresentations.Standard, True) < 0 Then
                    mDebug.Logfile(_Module, "CheckMigration to Version 3 part 2a: Standard Graphic Config for Printer not found; no Migration", eDebugReportType.Warning)
                    Exit Sub
                End If
                ActualConfigDevice = eDevices.Printer : ActualConfigHoroskopType = clHoroskop.eHoroskopType.unknown : ActualConfigPresentation = ePresentations.Standard
                CreateNew("Print Aspekte im Innenkreis", "Print Aspekte im Innenkreis", "Print aspects inner circle")
                ZoCircle1 = 41
                ZoCircle2 = 34
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 17
                ZoCircleInnerHouse = 21
                ZoCircleAxis = 45
                ZoCircleAspects = 17
                ZoAspectThroughInnerCircle = True
                PlaSymbolSize = 3.5
                PlaSymbolStroke = 2.5
                Sternzeichenkreis = False
                ConfigWrite(0, clHoroskop.eHoroskopType.unknown)
            Else
                mDebug.Logfile(_Module, "CheckMigration to Version 3: Print Aspekte im Innenkreis Graphic already found; no Migration", eDebugReportType.Warning)
            End If


            If findName("Print Aspekte im Innenkreis mit Außenplaneten", eDevices.Screen, ePresentations.Standard, False) <= 0 Then
                If findName("Print Standard", eDevices.Printer, ePresentations.Standard, True) < 0 Then
                    mDebug.Logfile(_Module, "CheckMigration to Version 3 part 2: Standard Graphic Config for Printer not found; no Migration", eDebugReportType.Warning)
                    Exit Sub
                End If
                ActualConfigDevice = eDevices.Printer : ActualConfigHoroskopType = clHoroskop.eHoroskopType.unknown : ActualConfigPresentation = ePresentations.Standard
                CreateNew("Print Aspekte im Innenkreis mit Außenplaneten", "Print Aspekte im Innenkreis mit Außenplaneten", "Print aspects inner circle with outer planets")
                ZoCircle1 = 38
                ZoCircle2 = 32
                ZoCircleUnit = ZoCircle2 + 0.01 * 100
                ZoCircleUnit10 = ZoCircle2 + 0.02 * 100
                ZoCircleInner = 15
                ZoCircleInnerHouse = 19
                ZoCircleAxis = 47
                ZoCircleAspects = 15
                ZoAspectThroughInnerCircle = True
                PlaSymbolSize = 3.5
                PlaSymbolStroke = 2.5
                Sternzeichenkreis = False
                ConfigWrite(0, clHoroskop.eHoroskopType.unknown)
                Exit Sub
            Else
                mDebug.Logfile(_Module, "CheckMigration to Version 3: Print Aspekte im Innenkreis Außenplaneten Graphic already found; no Migration", eDebugReportType.Warning)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Returns a configuration's display name, as a String inside an Object; -1 means the current
    ''' configuration. A non-empty language-specific name wins, then the ForIndex 0 name, then (no
    ''' name).
    ''' </summary>
    Friend Function getGraphicConfigName(Optional ByVal pConfigID As Integer = -1) As Object
        If pConfigID = -1 Then
            pConfigID = ActualConfigID
        End If
        Dim strName As String = GrafikConfGetString(eGrafikParameterID.ParIDGra_ConfigName, pConfigID, 0, "(no name)")
        Dim langName As String = GrafikConfGetString(eGrafikParameterID.ParIDGra_ConfigName, pConfigID, getActualLanguageNumber, "")
        If langName.Length > 0 Then strName = langName
        Return strName

    End Function
    ' Abhängig vom Haussystem entscheiden, ob der AC/MC ausgezogen wird
    Friend Function drawACMCAxis(ByVal pHouseSystem As mHouse.eHouseSystem) As Boolean

        ' A global parameter can force the extended axis for every house system.
        If mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIdGra_AlwaysACMCAxis, False) Then Return True

        ' Vehlow and the two whole-sign variants do not draw the extended axis; every other house
        ' system does.
        If pHouseSystem = Aquarius3.mHouse.eHouseSystem.Vehlow Or
            pHouseSystem = Aquarius3.mHouse.eHouseSystem.Whole_AS Or
            pHouseSystem = Aquarius3.mHouse.eHouseSystem.Whole_SS Then
            Return False
        Else
            Return True
        End If

    End Function

End Module
