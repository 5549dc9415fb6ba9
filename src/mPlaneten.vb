' Keeps a table, per chart type and object, of whether each object is active and of its orb, then
' computes and derives object positions for charts. The table is built from hard-coded default
' orbs and overlaid by a tab-separated file in the database directory; changes are written back
' after the previous file is moved to a "_bck" backup. CalculatePlanets fills a chart's
' longitudes, speeds and horizon values from series routines. Composite, progressed, directed and
' harmonic charts are derived from a reference chart instead. Other routines find new and full
' moons near a date and test whether the Moon is void of course. Every table reader calls
' Initialize lazily, and the current chart type and last queried id are module state shared
' between calls.
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls
#End Region

Public Module mPlaneten

#Region "private Members"
    ''' <summary>
    ''' One cell of the table: isActive, the orb in tenths of a degree as an integer (2.5 degrees is
    ''' stored as 25), and an ID set only by rows read from the file.
    ''' </summary>
    Private Structure stPlanet
        Dim ID As Integer
        Dim isActive As Boolean
        Dim Orbis10 As Integer
    End Structure

    Private DT As DataTable
    ''' <summary>
    ''' Indexed (chart type, object id). readPlanetConfigFile resizes it and every getter indexes it
    ''' directly, so it must be loaded first, which is why each public entry point checks
    ''' _Initialized.
    ''' </summary>
    Private aObjects(,) As stPlanet
    ''' <summary>
    ''' Id last passed to an IsActive or GetPlanetOrbis overload that takes an id. The parameterless
    ''' overloads reuse it, so any lookup made between the two calls changes what they return.
    ''' </summary>
    Private lastID As Integer
    ''' <summary>
    ''' Chart type row used by the getters that take no type argument. It holds 0 until
    ''' SetHoroskopTyp runs.
    ''' </summary>
    Private _HoroskopTyp As clHoroskop.eHoroskopType
    ''' <summary>
    ''' Cached parameter values; 0 means not read yet, so the getters below read the parameter store
    ''' again.
    ''' </summary>
    Private _LilithType As Integer
    Private _MoonnodeType As Integer
    ''' <summary>
    ''' Format number from the fifth column of the file header: 1 selects rows with numeric object
    ''' ids, any other value selects rows with object codes. The writer always emits 2. The field is
    ''' not reset between loads.
    ''' </summary>
    Private version As Integer = 0

#End Region

#Region "public Members"
    ''' <summary>
    ''' Resolved against mDatabase.DatabaseDir; the backup uses the same name with "_bck" appended.
    ''' </summary>
    Friend PlanetConfigFilename As String = "PlanetHoroscoptypeConfig.csv"
    ''' <summary>
    ''' Default orbs in degrees, one row per chart type index 0..21. SetStandard fills them, and
    ''' SetStandardOrb copies them times ten into the table. Rows that SetStandard never assigns
    ''' keep orb 0.
    ''' </summary>
    Dim aStandardPlanetenOrbis(21, maxObjectExtended) As Single
#End Region

#Region "Methods"
    ''' <summary>
    ''' Set only after a successful read. After a failed read it stays False, so the next getter
    ''' repeats the whole load.
    ''' </summary>
    Dim _Initialized As Boolean = False
    ''' <summary>
    ''' Rebuilds the defaults and then overlays the file. With pReload the table is rebuilt even
    ''' when it is already loaded, which discards changes made through UpdatePlanetenHoroskoptyp
    ''' that were not flushed.
    ''' </summary>
    Public Sub Initialize(Optional pReload As Boolean = False)
        If _Initialized And Not pReload Then Return
        Call SetStandard()
        If readPlanetConfigFile() Then
            Call mMyMath2.Init_AQMOD2()
            _Initialized = True
        End If
    End Sub

    Private Function readPlanetConfigFile() As Boolean
        Dim funcName As String = "mPlaneten\readPlanetConfigFile"
        ' The ReDim drops all previous contents. The second dimension reaches one past
        ' maxObjectExtended.
        ReDim aObjects(21, maxObjectExtended + 1)

        Dim filename As String
        Dim fields() As String
        Dim lineno As Integer

        ' Every row gets defaults first, so the file only has to name the cells it changes. After
        ' loading, an object that isObjectAvailable rejects is never active, because both the
        ' defaults and the file rows AND the flag with it.
        For itagm As clHoroskop.eHoroskopType = clHoroskop.eHoroskopType.unknown To 21
            For i = 1 To maxObjectExtended
                aObjects(itagm, i).isActive = isActiveDefault(i) And isObjectAvailable(i)
            Next
            Call SetStandardOrb(itagm)
        Next

        filename = mDatabase.DatabaseDir & "\" & PlanetConfigFilename
        ' A missing file comes back from its "_bck" backup. Without one, every chart type keeps
        ' the defaults above, as with a file that holds only its header.
        If Not mFileServices.FileExistsRestore(filename, True) Then Return True

        lineno = 0
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename, Text.Encoding.Default)
            Dim orbis10 As Integer
            Dim itag As Integer
            Dim PlanetID As Integer
            Dim activeFlag As Integer

            parser.TextFieldType = FileIO.FieldType.Delimited
            parser.SetDelimiters(vbTab)
            While Not parser.EndOfData
                Try
                    fields = parser.ReadFields
                    lineno += 1

                    ' The line counter advances before this test. A short first line is therefore
                    ' skipped without ever being parsed as a header, and version keeps its earlier
                    ' value.
                    If fields.Length < 4 Then
                        Logfile(funcName, "ParameteFile line too short; line-no: " & lineno.ToString, 1)
                        If isDevelopmentVersion Then MessageBox.Show("ParameteFile line too short; line-no: " & lineno.ToString, funcName)
                        Continue While
                    ElseIf lineno = 1 Then
                        ' Example: the writer's header ends in the column "2", so a file it wrote
                        ' is read through the code-based branch below.
                        version = CInt(fields(4))
                        Continue While
                    ElseIf version = 1 Then
                        ' CInt on a non-numeric field throws, and the general Catch below then
                        ' aborts the whole load.
                        itag = CInt(fields(0))
                        PlanetID = CInt(fields(1))
                        activeFlag = CInt(fields(2))
                        orbis10 = CInt(fields(3))

                        ' Only chart types 1..20 are taken, the same range the writer emits. Other
                        ' rows are silently ignored.
                        If itag <= 0 Or itag >= 21 Or PlanetID <= 0 Then Continue While
                        ' Ids 1001..1007 are moved onto the block starting at
                        ' objID_PointOfFortune. For example, 1001 becomes objID_PointOfFortune and
                        ' 1004 becomes objID_PointOfFortune + 3.
                        If PlanetID >= 1001 And PlanetID <= 1007 Then
                            PlanetID -= 1001
                            PlanetID += objID_PointOfFortune
                        End If
                        ' The range test is applied to the id before old2ExtID maps it.
                        If PlanetID <= 0 Or PlanetID > maxObjectExtended Then Continue While

                        PlanetID = old2ExtID(PlanetID)
                        aObjects(itag, PlanetID).ID = PlanetID
                        aObjects(itag, PlanetID).isActive = activeFlag = 1 And isObjectAvailable(PlanetID)
                        ' In format-1 rows the orb is ignored for ids from S_PHOLUS through
                        ' S_CHARIKLO. Those objects keep their default orb, while their active
                        ' flag is still taken from the row.
                        If PlanetID < getObjectID("S_PHOLUS") Or PlanetID > getObjectID("S_CHARIKLO") Then
                            aObjects(itag, PlanetID).Orbis10 = orbis10
                        End If
                        Continue While
                    Else
                        itag = CInt(fields(0))
                        ' The code column is resolved back to an id with getObjectID, the
                        ' counterpart of the getObjectCode call in the writer.
                        PlanetID = getObjectID(fields(1))
                        activeFlag = CInt(fields(2))
                        orbis10 = CInt(fields(3))

                        If itag <= 0 Or itag >= 21 Or PlanetID <= 0 Then Continue While
                        ' Rows whose code resolves to an id outside 1..maxObjectExtended are
                        ' skipped.
                        If PlanetID <= 0 Or PlanetID > maxObjectExtended Then Continue While

                        aObjects(itag, PlanetID).ID = PlanetID
                        aObjects(itag, PlanetID).isActive = activeFlag = 1 And isObjectAvailable(PlanetID)
                        aObjects(itag, PlanetID).Orbis10 = orbis10
                        Continue While
                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Error in file " & filename & " in line " & lineno.ToString & ": " & ex.Message)
                    Return False
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False
                End Try
            End While
            parser.Close()
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Rotates the files in three steps: it deletes the old backup, renames the current file to the
    ''' backup, and writes a fresh file. A missing file at either of the first two steps is ignored,
    ''' and other errors are shown while the write still goes ahead.
    ''' </summary>
    Private Sub writePlanetConfigFile()
        ' Loading first ensures the table has been sized and filled before it is written.
        If Not _Initialized Then Call Initialize()

        Dim filename As String
        Dim filename_bak As String
        Dim fName As String
        Dim sSep As String
        Dim s As String

        filename = mDatabase.DatabaseDir & "\" & PlanetConfigFilename
        filename_bak = filename & "_bck"

        Try
            My.Computer.FileSystem.DeleteFile(filename_bak, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        Catch ex As IO.FileNotFoundException
        Catch ex As Exception
            Call MessageBox.Show(ex.Message)
        End Try

        ' RenameFile takes a bare new name, not a path, hence GetFileName.
        fName = IO.Path.GetFileName(filename_bak)
        Try
            Call My.Computer.FileSystem.RenameFile(filename, fName)
        Catch ex As IO.FileNotFoundException
        Catch ex As Exception
            Call MessageBox.Show(ex.Message)
        End Try

        sSep = Chr(9)
        Try
            Using dbWriter As New IO.StreamWriter(filename, False, Text.Encoding.UTF8)

            ' The fifth header column "2" makes the next read use the code-based branch.
            Call dbWriter.WriteLine("HoroscopeType" & sSep & "PlanetID" & sSep & "isActive" & sSep & "orbis*10" & sSep & "2")
            ' One row for each type 1..20 and each object 1..maxObjectExtended. An object's id is
            ' not written; its code is. For example, an 8-degree orb is written as "80".
            For itagm As Integer = 1 To 20
                For i = 1 To maxObjectExtended
                    With aObjects(itagm, i)
                        s = itagm.ToString & sSep
                        s &= getObjectCode(i) & sSep
                        If .isActive Then s &= "1" & sSep Else s &= "0" & sSep
                        s &= .Orbis10.ToString
                        Call dbWriter.WriteLine(s)
                    End With
                Next
            Next
            End Using
        Catch ex As Exception
            Call MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Relocation charts use the Radix row of the table.
    ''' </summary>
    Public Sub SetHoroskopTyp(pHoroskoptyp As clHoroskop.eHoroskopType)
        If pHoroskoptyp = clHoroskop.eHoroskopType.Relokation Then pHoroskoptyp = clHoroskop.eHoroskopType.Radix
        _HoroskopTyp = pHoroskoptyp
    End Sub

    ''' <summary>
    ''' Ids outside 1..maxObjectExtended give False without touching lastID.
    ''' </summary>
    Public Function IsActive(ByVal PlanetID As Integer) As Boolean
        If Not _Initialized Then Call Initialize()

        If PlanetID <= 0 Or PlanetID > maxObjectExtended Then Return False
        lastID = PlanetID
        Return aObjects(_HoroskopTyp, PlanetID).isActive
    End Function

    ''' <summary>
    ''' Answers for the id remembered by the last id-taking lookup.
    ''' </summary>
    Public Function IsActive() As Boolean
        If Not _Initialized Then Call Initialize()

        If lastID <= 0 Or lastID > maxObjectExtended Then Return False
        Return aObjects(_HoroskopTyp, lastID).isActive
    End Function

    ''' <summary>
    ''' Reads the given chart type's row instead of _HoroskopTyp, but still updates lastID.
    ''' </summary>
    Public Function IsActive(ByVal pPlanetID As Integer, ByVal pHoroskopType As clHoroskop.eHoroskopType) As Boolean
        If Not _Initialized Then Call Initialize()

        If pPlanetID <= 0 Or pPlanetID > maxObjectExtended Then Return False
        lastID = pPlanetID
        Return aObjects(pHoroskopType, pPlanetID).isActive
    End Function

    ''' <summary>
    ''' Converts tenths back to degrees: a stored 25 returns 2.5. Out-of-range ids return 0.
    ''' </summary>
    Public Function GetPlanetOrbis(ByVal PlanetID As Integer) As Single
        If Not _Initialized Then Call Initialize()

        If PlanetID <= 0 Or PlanetID > maxObjectExtended Then Return 0
        lastID = PlanetID
        Return aObjects(_HoroskopTyp, PlanetID).Orbis10 / 10
    End Function

    Public Function GetPlanetOrbis() As Single
        If Not _Initialized Then Call Initialize()

        If lastID <= 0 Or lastID > maxObjectExtended Then Return 0
        Return aObjects(_HoroskopTyp, lastID).Orbis10 / 10
    End Function

    ''' <summary>
    ''' Type 19 reads the row of type 1.
    ''' </summary>
    Public Function GetPlanetOrbis(ByVal PlanetID As Integer, ByVal pHoroskopType As Integer) As Single
        If Not _Initialized Then Call Initialize()

        If pHoroskopType = 19 Then pHoroskopType = 1
        If PlanetID <= 0 Or PlanetID > maxObjectExtended Then Return 0
        lastID = PlanetID
        Return aObjects(pHoroskopType, PlanetID).Orbis10 / 10
    End Function


    ''' <summary>
    ''' Changes the row of the current chart type only. pPlanetId must lie within the table's
    ''' bounds, because it is indexed directly, unlike in the getters. A negative pOrbis leaves the
    ''' orb unchanged. The Single-to-Integer assignment rounds, so 2.54 becomes 25. With pFlush the
    ''' whole table is written.
    ''' </summary>
    Public Sub UpdatePlanetenHoroskoptyp(ByVal pPlanetId As Integer, ByVal pisActive As Boolean, ByVal pOrbis As Single, ByVal pFlush As Boolean)
        If Not _Initialized Then Call Initialize()

        aObjects(_HoroskopTyp, pPlanetId).isActive = pisActive
        If pOrbis >= 0 Then aObjects(_HoroskopTyp, pPlanetId).Orbis10 = pOrbis * 10

        If pFlush Then
            writePlanetConfigFile()
        End If
    End Sub

    ''' <summary>
    ''' Writes the table as it stands in memory, for callers that made several updates without
    ''' flushing.
    ''' </summary>
    Public Sub UpdatePlanetenHoroskoptyp()
        Call writePlanetConfigFile()
    End Sub

    ''' <summary>
    ''' Fills each object's Length, Speed, Azimut and Height in the chart. Composite, directed and
    ''' harmonic charts are derived from their reference chart and return early. A progressed chart
    ''' is computed at its progressed date. Each body is computed twice, at the date and about an
    ''' hour later, and the second pass gives its speed. Planetoids that are inactive for the chart
    ''' type get Length -1 unless pAll is set.
    ''' </summary>
    Friend Sub CalculatePlanets(ByVal pHoroskop As clHoroskop, Optional ByVal pAll As Boolean = False)
        Dim sJD As Double
        Dim sT As Double
        Dim sTSpeed As Double
        Dim PSun As Double
        Dim PVenus As Double
        Dim PMars As Double
        Dim PMSun As Double
        Dim PMVenus As Double
        Dim PMMars As Double
        Dim PMMoon As Double
        Dim PMMoonB As Double
        Dim PMMoonR As Double
        Dim laenge As Double
        Dim breite As Double
        Dim distanz As Double
        Dim plaenge As Double
        Dim pbreite As Double
        Dim pdistanz As Double
        Dim HE As Double
        Dim AZ As Double
        Dim F1 As Double
        Dim F2 As Double
        Dim GK1 As Double
        Dim GK2 As Double
        Dim GK3 As Double
        Dim GK4 As Double
        Dim GK5 As Double, PlanetID As Integer, i As Integer
        Dim L As Double, B As Double, R As Double

        ' Without a chart or a date, nothing is changed.
        If pHoroskop Is Nothing Then Return
        If pHoroskop.DateTime Is Nothing Then Return

        sJD = pHoroskop.DateTime.JD

        ' The planetoid loop below reads the table, so the table has to be loaded before it.
        If Not _Initialized Then Call Initialize()

        ' A synastry chart has no positions of its own: lengths become -1 and the drawn symbols
        ' are dropped. The three derived types below return before the sidereal conversion at the
        ' end.
        If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            For i = 0 To maxObjectExtended - 1
                With pHoroskop.Planets(i)
                    .Length = -1
                    .Speed = 0
                    .SymbObject = Nothing
                    .SymbUnitline = Nothing
                    .SymbObjectAspektarium1 = Nothing
                    .SymbObjectAspektarium2 = Nothing
                End With
            Next
            Exit Sub
        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Then
            Call CalculatePlanetenDirektion(pHoroskop)
            Exit Sub
        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then
            CalculateKompositPlanets(pHoroskop)
            Exit Sub
        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            CalculatePlanetenHarmonic(pHoroskop)
            Exit Sub
        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            sJD = ProgressionDatum(pHoroskop)
        End If

        'sT als Julianisches Jahrhundert
        sT = (sJD - 2451545) / 36525

        'sT als Julianisches Jahrhundert für speed
        sTSpeed = (sJD + 0.042 - 2451545) / 36525

        ' sTSpeed lies 0.042 days (about one hour) after sT. Each stored speed is the longitude
        ' change over that step, taken through CalcSpeed, not a change per day. The Sun has to
        ' come first, because its results are reused for every other body.
        PlanetID = objID_Sonne
        'Mitlere Länge der Sonne
        SUN200(sT, PSun, PVenus, PMars)
        ' L, B and R keep the Sun's SUN200 results. Every GEOCEN call below at time sT receives
        ' them next to the body's own heliocentric values, so these variables must not be reused
        ' for anything else.
        L = PSun
        B = PVenus
        R = PMars
        pHoroskop.Planets(PlanetID).Length = PSun
        'Winkelgeschwindigkeit bestimmen
        SUN200(sTSpeed, PMSun, PMVenus, PMMars)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMSun, PSun)
        ' The parameter order is r, b, l, so the three SUN200 outputs go in reversed.
        Call Conv_To_Horizon(pHoroskop, PMars, PVenus, PSun, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Mond
        ' For the Moon the scratch variables PSun, PVenus and PMars receive MOON's outputs; PSun
        ' is the longitude that gets stored.
        MOON(sT, PSun, PVenus, PMars)
        pHoroskop.Planets(PlanetID).Length = PSun
        MOON(sTSpeed, PMMoon, PMMoonB, PMMoonR)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, PSun)
        Call Conv_To_Horizon(pHoroskop, PMars, PVenus, PSun, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Merkur
        'Heliozentrische Länge des Merkurs
        MER200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge des Merkurs
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 1, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        ' Polar's last output is the longitude. The distance and latitude are kept for the horizon
        ' conversion below.
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        MER200(sTSpeed, PSun, PVenus, PMars)
        ' In the integer pair after R, the first names the body for GEOCEN: 1 here, 2 Venus, 4
        ' Mars up to 9 Pluto, and 0 for planetoids. The second is 2 for the planets and 0 for
        ' planetoids.
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 1, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        ' PMMoon is reused as scratch for the later longitude. For example, 0.5 later against
        ' 359.8 earlier gives CalcSpeed 0.7.
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Venus
        'Heliozentrische Länge der Venus
        VEN200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge der Venus
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 2, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        ' Venus through Pluto repeat the same two passes as Mercury; only the series routine and
        ' the body number change.
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        VEN200(sTSpeed, PSun, PVenus, PMars)
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 2, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Mars
        'Heliozentrische Länge des Mars
        MAR200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge des Mars
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 4, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        MAR200(sTSpeed, PSun, PVenus, PMars)
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 4, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Jupiter
        'Heliozentrische Länge des Jupiters
        JUP200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge des Jupiters
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 5, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        JUP200(sTSpeed, PSun, PVenus, PMars)
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 5, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Saturn
        'Heliozentrische Länge des Saturns
        SAT200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge des Saturns
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 6, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        SAT200(sTSpeed, PSun, PVenus, PMars)
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 6, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Uranus
        'Heliozentrische Länge des Uranus
        URA200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge des Uranus
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 7, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        URA200(sTSpeed, PSun, PVenus, PMars)
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 7, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Neptun
        'Heliozentrische Länge des Neptun
        NEP200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge des Neptun
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 8, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        NEP200(sTSpeed, PSun, PVenus, PMars)
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 8, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        PlanetID = objID_Pluto
        'Heliozentrische Länge des Pluto
        PLU200(sT, PSun, PVenus, PMars)
        'Geozentrische Länge des Pluto
        GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 9, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, distanz, breite, laenge)
        pHoroskop.Planets(PlanetID).Length = laenge

        PLU200(sTSpeed, PSun, PVenus, PMars)
        GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 9, 2, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
        Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
        pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
        'azimut
        Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE


        '//Ascending Moonnodes
        PlanetID = objID_AscendingMoonnode
        ' Calc_mean_Node supplies the longitude, two further values and the speed. For node type
        ' 2, Mondknoten replaces the longitude and the speed.
        Call Calc_mean_Node(sJD, PSun, PMars, PVenus, GK2)
        '//Arithmetisch - Mittleres Datum des Mondknotens
        If getMoonnodeType() = 2 Then
            Mondknoten(sT, PSun, GK2)
        End If
        pHoroskop.Planets(PlanetID).Length = PSun
        pHoroskop.Planets(PlanetID).Speed = GK2
        'azimut
        Conv_To_Horizon(pHoroskop, PMars, PVenus, PSun, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        '//Decending Moonnodes
        PSun += 180
        ' Example: an ascending node at 250 gives 430, which wraps to 70. The descending node
        ' takes the same speed.
        If PSun >= 360 Then PSun -= 360
        pHoroskop.Planets(objID_DescendingMoonnode).Length = PSun
        pHoroskop.Planets(objID_DescendingMoonnode).Speed = GK2
        'azimut
        Conv_To_Horizon(pHoroskop, PMars, PVenus, PSun, HE, AZ)
        pHoroskop.Planets(objID_DescendingMoonnode).Azimut = AZ
        pHoroskop.Planets(objID_DescendingMoonnode).Height = HE


        PlanetID = objID_Lilith
        '//arithmetisches Datum der Lilith
        Calc_Lilith(sJD, PSun, PMars, PVenus, GK2)
        ' The mean Lilith is always computed first. Types 2 and 3 then replace it when the Moon
        ' ephemeris has data.
        pHoroskop.Planets(PlanetID).Length = PSun
        pHoroskop.Planets(PlanetID).Speed = GK2
        'azimut
        Conv_To_Horizon(pHoroskop, PMars, PVenus, PSun, HE, AZ)
        pHoroskop.Planets(PlanetID).Azimut = AZ
        pHoroskop.Planets(PlanetID).Height = HE

        ' Type 2 takes the apogee value and speedDeg; any other type above 1 takes LenMoon and
        ' speedMoon. Without ephemeris data the length becomes -1. No horizon conversion is done
        ' for these types, so Azimut and Height are set to -1.
        If getLilithType() > 1 Then
            Dim LenMoon As Double
            Dim dist As Double
            Dim speedMoon As Single
            Dim speedDeg As Single
            Dim Apog As Double
            Dim speedDegDiff As Single

            If getMoonEph(PlanetID, sJD, LenMoon, Apog, dist, speedMoon, speedDeg, speedDegDiff) Then
                If getLilithType() = 2 Then
                    pHoroskop.Planets(PlanetID).Length = Apog
                    pHoroskop.Planets(PlanetID).Speed = speedDeg
                Else
                    pHoroskop.Planets(PlanetID).Length = LenMoon
                    pHoroskop.Planets(PlanetID).Speed = speedMoon
                End If
            Else
                pHoroskop.Planets(PlanetID).Length = -1
                pHoroskop.Planets(PlanetID).Speed = 0
            End If
            'azimut
            pHoroskop.Planets(PlanetID).Azimut = -1
            pHoroskop.Planets(PlanetID).Height = -1

        End If

        'Planetoiden
        For PlanetID = objID_PlanetoidMin To objID_PlanetoidMax
            ' Activity is looked up in the row of the chart's own HoroskopType, not in
            ' _HoroskopTyp. pAll computes inactive planetoids as well.
            If Not aObjects(pHoroskop.HoroskopType, PlanetID).isActive Then
                If pAll Then
                    'go on
                Else
                    pHoroskop.Planets(PlanetID).Length = -1
                    Continue For
                End If
            End If
            getAsteroid(PlanetID, sJD, PMars, PSun, PVenus)
            ' A negative longitude from getAsteroid means there is no data for the date, so the
            ' length becomes -1.
            If PSun < 0 Then
                pHoroskop.Planets(PlanetID).Length = -1
            Else
                GEOCEN(sT, PSun, PVenus, PMars, L, B, R, 0, 0, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
                Polar(GK2, GK3, GK4, distanz, breite, laenge)
                ' The second position is taken 0.042 days later, matching sTSpeed.
                getAsteroid(PlanetID, sJD + 0.042, PMars, PSun, PVenus)
                GEOCEN(sTSpeed, PSun, PVenus, PMars, PMSun, PMVenus, PMMars, 0, 0, plaenge, pbreite, pdistanz, F1, F2, GK1, GK2, GK3, GK4, GK5)
                Polar(GK2, GK3, GK4, PMars, PVenus, PMMoon)
                pHoroskop.Planets(PlanetID).Length = laenge
                pHoroskop.Planets(PlanetID).Speed = CalcSpeed(PMMoon, laenge)
                'azimut
                Conv_To_Horizon(pHoroskop, distanz, breite, laenge, HE, AZ)
                pHoroskop.Planets(PlanetID).Azimut = AZ
                pHoroskop.Planets(PlanetID).Height = HE
            End If
        Next

        ' The galactic center comes from a fixed formula. Azimut -1 marks it as having no horizon
        ' position; Height is not set.
        pHoroskop.Planets(objID_GalacticCenter).Length = mPlaneten.GetHoroskopObject(pHoroskop, objID_GalacticCenter)
        pHoroskop.Planets(objID_GalacticCenter).Azimut = -1

        ' Only index 1 passes date and zodiac; the loop passes the length alone. Lengths below 0
        ' mean "not computed" and are skipped. AC..IC, the Arabic points and the cusps are not
        ' computed here but set later in the chart's zodiac, and keep that value when a calculated
        ' chart comes here again (mAspekte.IsAspektExt).
        If pHoroskop.Zodiac <> mTierkreis.eZodiac.Tropical Then
            pHoroskop.Planets(1).Length = mTierkreis.getSideric(pHoroskop.Planets(1).Length, _
                                                                pHoroskop.DateTime.JD, _
                                                                pHoroskop.Zodiac)
            For i = 2 To objID_GalacticCenter
                If pHoroskop.Planets(i).Length >= 0 And (i < objID_AC Or i > objID_IC) And (i < objID_PointOfFortune Or i > objID_PointOFDeath) Then
                    pHoroskop.Planets(i).Length = mTierkreis.getSideric(pHoroskop.Planets(i).Length)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the signed change from OldLength to NewLength, wrapped into (-180, 180). Example:
    ''' new 1 and old 359 give -358, which becomes 2. New 359 and old 1 give 358, which becomes -2.
    ''' </summary>
    Public Function CalcSpeed(ByVal NewLength As Double, ByVal OldLength As Double) As Double
        Dim speed As Double

        speed = 0

        speed = NewLength - OldLength
        If speed >= 180 Then speed = speed - 360
        If speed <= -180 Then speed += 360

        Return speed
    End Function

    ''' <summary>
    ''' Convenience overload that returns only the longitude and discards pR.
    ''' </summary>
    Public Function CalculateOnePlanet(ByVal pPlanetID As Integer, ByVal JD As Double, ByVal pHoroskop As clHoroskop) As Double
        Dim pl As Double
        Dim pr As Double
        Call CalculateOnePlanet(pPlanetID, JD, pHoroskop, pl, pr)
        Return pl
    End Function

    ''' <summary>
    ''' Returns in pL the longitude of one object at JD in the chart's zodiac, and in pR a
    ''' distance-like value from the branch taken. Both are -1 when there is no position.
    ''' </summary>
    Public Sub CalculateOnePlanet(ByVal pPlanetID As Integer, ByVal JD As Double, ByVal pHoroskop As clHoroskop, ByRef pL As Double, ByRef pR As Double)
        Dim sT As Double
        Dim LSun As Double = -1
        Dim BSun As Double
        Dim RSun As Double
        Dim LThis As Double
        Dim breite As Double
        Dim distanz As Double
        Dim s1 As Double
        Dim b1 As Double
        Dim r1 As Double
        Dim F1 As Double
        Dim F2 As Double
        Dim GK1 As Double
        Dim GK2 As Double
        Dim GK3 As Double
        Dim GK4 As Double
        Dim GK5 As Double
        Dim GK6 As Double
        Dim GK7 As Double
        Dim GK8 As Double

        If Not _Initialized Then Call Initialize()

        ' For progressed types the given JD is written into the chart's own DateTime, creating one
        ' if missing, because ProgressionDatum reads the date from the chart. The caller's chart
        ' is therefore changed.
        If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or pHoroskop.HoroskopType = clHoroskop.eHoroskopType.ProgressionZeitraum Then
            If pHoroskop.DateTime Is Nothing Then pHoroskop.DateTime = New clDateTime
            pHoroskop.DateTime.JD = JD
            JD = ProgressionDatum(pHoroskop)
        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or pHoroskop.HoroskopType = clHoroskop.eHoroskopType.DirektionZeitraum Then
            If pHoroskop.DateTime Is Nothing Then pHoroskop.DateTime = New clDateTime
            pHoroskop.DateTime.JD = JD
            ' CalculateOnePlanetDirektion handles the zodiac itself, so this branch returns before
            ' any sidereal conversion here.
            pL = CalculateOnePlanetDirektion(pHoroskop, pPlanetID)
            pR = -1
            Exit Sub
        End If

        'sT als Julianisches Jahrhundert
        sT = (JD - 2451545) / 36525


        'Mond
        If pPlanetID = objID_Mond Then
            MOON(sT, LThis, BSun, RSun)
            If pHoroskop.Zodiac <> mTierkreis.eZodiac.Tropical Then
                LThis = mTierkreis.getSideric(LThis, JD, pHoroskop.Zodiac)
            End If
            pL = LThis
            pR = RSun
        ElseIf pPlanetID = objID_Lilith Then
            '//arithmetisches Datum der Lilith
            Calc_Lilith(JD, LSun, RSun, BSun, GK5)
            pL = LSun
            pR = RSun
            If getLilithType() > 1 Then
                Dim LenMoon As Double
                Dim dist As Double
                Dim speedMoon As Single
                Dim speedDeg As Single
                Dim Apog As Double
                Dim speedDegDiff As Single

                If getMoonEph(pPlanetID, JD, LenMoon, Apog, dist, speedMoon, speedDeg, speedDegDiff) Then

                    If getLilithType() = 2 Then
                        pL = Apog
                        pR = 0
                    Else
                        pL = LenMoon
                    End If
                Else
                    ' Outside the Moon ephemeris file there is no position, in any zodiac.
                    pL = -1
                    pR = -1
                    Exit Sub
                End If

            End If
            If pHoroskop.Zodiac <> mTierkreis.eZodiac.Tropical Then
                pL = mTierkreis.getSideric(pL, JD, pHoroskop.Zodiac)
            End If
            Exit Sub
        Else
            ' The Sun is computed before the Select. s1, b1 and r1 keep its values because each
            ' planet's series call overwrites LSun, BSun and RSun.
            SUN200(sT, LSun, BSun, RSun)
            s1 = LSun
            b1 = BSun
            r1 = RSun
            Select Case pPlanetID
                Case objID_Sonne
                    LThis = LSun
                Case objID_Mond
                    MOON(sT, LThis, BSun, distanz)
                Case objID_Merkur
                    MER200(sT, LSun, BSun, RSun)
                    ' The GEOCEN outputs in argument positions 16 to 18 feed Polar, the same
                    ' positions as GK2..GK4 in CalculatePlanets; only the variable names differ.
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 1, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_Venus
                    VEN200(sT, LSun, BSun, RSun)
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 2, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_Mars
                    MAR200(sT, LSun, BSun, RSun)
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 4, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_Jupiter
                    JUP200(sT, LSun, BSun, RSun)
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 5, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_Saturn
                    SAT200(sT, LSun, BSun, RSun)
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 6, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_Uranus
                    URA200(sT, LSun, BSun, RSun)
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 7, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_Neptun
                    NEP200(sT, LSun, BSun, RSun)
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 8, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_Pluto
                    PLU200(sT, LSun, BSun, RSun)
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 9, 2, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_AscendingMoonnode
                    ' Node type 1 uses the mean node; any other value uses Mondknoten.
                    If getMoonnodeType() = 1 Then
                        Call Calc_mean_Node(JD, LThis, distanz, BSun, GK5)
                    Else
                        Mondknoten(sT, LThis, GK5)
                    End If
                Case objID_DescendingMoonnode
                    ' The descending node reads the parameter directly instead of using the cached
                    ' getMoonnodeType, with the same default of 1.
                    If ParameterHorGetInteger(eParameterType.Unspecified, 0, 0, eParameterID.ParIDPlaMondkonten, 1) = 1 Then
                        Call Calc_mean_Node(JD, LThis, distanz, BSun, GK5)
                    Else
                        Mondknoten(sT, LThis, GK5)
                    End If
                    LThis += 180
                    ' Same wrap as in CalculatePlanets: 250 + 180 = 430, which becomes 70.
                    If LThis >= 360 Then LThis -= 360
                Case objID_PlanetoidMin To objID_PlanetoidMax
                    ' Outside the ephemeris files there is no position, as in CalculatePlanets.
                    If Not getAsteroid(pPlanetID, JD, RSun, LSun, BSun) Then
                        pL = -1
                        pR = -1
                        Exit Sub
                    End If
                    GEOCEN(sT, LSun, BSun, RSun, s1, b1, r1, 0, 0, F1, F2, GK1, GK2, GK3, GK4, GK5, GK6, GK7, GK8)
                    Polar(GK5, GK6, GK7, distanz, breite, LThis)
                Case objID_PointOfFortune To objID_GalacticCenter
                    ' The Arabic points need the chart's houses and return -1 without them. The
                    ' galactic center uses the chart's date.
                    LThis = GetHoroskopObject(pHoroskop, pPlanetID)
                Case Else
                    ' An unknown id shows a message and yields -1 instead of throwing.
                    MessageBox.Show("Ungültige PlanetenID: " & pPlanetID, "Fehler in mPlaneten.CalculateOnePlanet")
                    LThis = -1
            End Select
            ' The Arabic points come from the chart's own lengths and cusps, which are already in
            ' its zodiac; the galactic center comes tropical.
            If pHoroskop.Zodiac <> mTierkreis.eZodiac.Tropical And (pPlanetID < objID_PointOfFortune Or pPlanetID > objID_PointOFDeath) Then
                LThis = mTierkreis.getSideric(LThis, JD, pHoroskop.Zodiac)
            End If
            pL = LThis
            ' pR is whatever distanz the chosen case left, which is 0 for the Sun.
            pR = distanz
        End If
    End Sub

#End Region

#Region "eclipse"
    ''' <summary>
    ''' Overload for callers that need only the date and not the kind of event or the Moon
    ''' longitude.
    ''' </summary>
    Friend Function CalcMoonEclipse(ByVal pJDStart As Double, ByVal pDirection As Integer, ByVal pVollmond As Boolean, ByVal pNeumond As Boolean, ByVal pZodiac As mTierkreis.eZodiac) As Double
        Dim bRes As Boolean = False
        Dim rRes As Double = 0
        Return CalcMoonEclipse(pJDStart, pDirection, pVollmond, pNeumond, pZodiac, bRes, rRes)
    End Function

    ''' <summary>
    ''' Returns the JD of the new or full moon next after the start (pDirection 1) or before it
    ''' (pDirection -1). The start is first moved 12 days in that direction. A local search around
    ''' that point runs for each kind, and when the result falls on the wrong side the search is
    ''' repeated 27 days further on. The out parameters report which kind was chosen and the Moon's
    ''' longitude at that moment.
    ''' </summary>
    Friend Function CalcMoonEclipse(ByVal pJDStart As Double, _
                                    ByVal pDirection As Integer, _
                                    ByVal pVollmond As Boolean, _
                                    ByVal pNeumond As Boolean, _
                                    ByVal pZodiac As mTierkreis.eZodiac, _
                                    ByRef pResultVollmond As Boolean, _
                                    ByRef pResultLenMoon As Double) As Double
        Dim Full As Double
        Dim FullLenMoon As Double = 0
        Dim New_Renamed As Double
        Dim NewLenMoon As Double = 0

        ' Example: start 2460000 with direction -1 begins both searches at 2459988.
        pJDStart += pDirection * 12
        Full = SingleEclipse(pJDStart, True, FullLenMoon)
        New_Renamed = SingleEclipse(pJDStart, False, NewLenMoon)

        If pDirection = 1 Then
            'nächste Finsternis
            If Full <= pJDStart Then Full = SingleEclipse(Full + 27, True, FullLenMoon)
            If New_Renamed <= pJDStart Then New_Renamed = SingleEclipse(New_Renamed + 27, False, NewLenMoon)
        ElseIf pDirection = -1 Then
            ' The mirror of the forward case, searching from 27 days earlier. With pDirection 0
            ' only the message is shown, and the unchecked results are used.
            If Full >= pJDStart Then Full = SingleEclipse(Full - 27, True, FullLenMoon)
            If New_Renamed >= pJDStart Then New_Renamed = SingleEclipse(New_Renamed - 27, False, NewLenMoon)
        Else
            MessageBox.Show("Moon eclipses with 0 not possible", "CalcMoonEclipse")
        End If

        ' With both kinds requested, the event closer to the shifted start wins. A tie goes to the
        ' new moon.
        If pVollmond And pNeumond Then
            If Math.Abs(pJDStart - Full) < Math.Abs(pJDStart - New_Renamed) Then
                CalcMoonEclipse = Full
                pResultVollmond = True
                pResultLenMoon = FullLenMoon
            Else
                CalcMoonEclipse = New_Renamed
                pResultVollmond = False
                pResultLenMoon = NewLenMoon
            End If
        ElseIf pVollmond Then
            CalcMoonEclipse = Full
            pResultVollmond = True
            pResultLenMoon = FullLenMoon
        Else
            CalcMoonEclipse = New_Renamed
            pResultVollmond = False
            pResultLenMoon = NewLenMoon
        End If

        If pZodiac <> mTierkreis.eZodiac.Tropical Then
            pResultLenMoon = mTierkreis.getSideric(pResultLenMoon, Full, pZodiac)
        End If

    End Function

    ''' <summary>
    ''' Searches from pJDStart for the time when the Sun-minus-Moon longitude is within 0.0001
    ''' degrees of 0 (pFullMoon False) or of 180 degrees (True). It returns that JD and the Moon's
    ''' longitude there.
    ''' </summary>
    Private Function SingleEclipse(ByVal pJDStart As Double, ByVal pFullMoon As Boolean, ByRef pLenMoon As Double) As Double
        Dim T As Double
        Dim DT2 As Double = 0
        Dim DTStep As Double
        Dim LenMoon As Double = 0
        Dim SonneMond As Double
        Dim SonneMondPrev As Double
        Dim zaehl As Integer = 5000
        Dim abbruch As Boolean

        T = (pJDStart - 2451545#) / 36525
        ' The first difference is not wrapped into (-180, 180], unlike the later ones.
        SonneMond = DiffSunMoon(T + DT2, LenMoon)
        SonneMondPrev = SonneMond

        ' One day expressed in Julian centuries, the unit of T.
        DTStep = 1 / 36525
        abbruch = False

        While Not abbruch
            ' Caps the search at 5000 steps, so a search that does not converge still ends.
            If zaehl <= 0 Then abbruch = True
            If Not pFullMoon Then
                If Math.Abs(SonneMond) <= 0.0001 Then abbruch = True

                If Not abbruch Then
                    DT2 += DTStep
                    SonneMondPrev = SonneMond
                    SonneMond = DiffSunMoon(T + DT2, LenMoon)
                    If SonneMond > 180 Then SonneMond -= 360
                    If SonneMond <= -180 Then SonneMond += 360
                    ' When the distance to the target grows, the step reverses and halves: 1 day,
                    ' then -0.5, then 0.25 and so on. The search therefore settles on the nearest
                    ' crossing on either side of the start.
                    If Math.Abs(SonneMond) > Math.Abs(SonneMondPrev) Then DTStep = -DTStep / 2
                End If
            Else
                If Math.Abs(Math.Abs(SonneMond) - 180) <= 0.0001 Then abbruch = True

                If Not abbruch Then
                    DT2 += DTStep
                    SonneMondPrev = SonneMond
                    SonneMond = DiffSunMoon(T + DT2, LenMoon)
                    If SonneMond > 180 Then SonneMond -= 360
                    If SonneMond <= -180 Then SonneMond += 360
                    ' The same bracketing as in the new-moon branch, measured as the distance of
                    ' the absolute difference from 180.
                    If Math.Abs(Math.Abs(SonneMond) - 180) > Math.Abs(Math.Abs(SonneMondPrev) - 180) Then DTStep = -DTStep / 2
                End If
            End If
            zaehl -= 1
        End While

        If zaehl <= 0 Then Logfile("mPlaneten\SingleEclipse", "CalcMoonEclipse - Emergency Exit for endless loop")

        ' Converts centuries past J2000 back to a Julian date.
        SingleEclipse = (T + DT2) * 36525 + 2451545
        pLenMoon = LenMoon
        Exit Function


    End Function

    ''' <summary>
    ''' Returns the Sun longitude minus the Moon longitude, without wrapping: Sun 10 and Moon 350
    ''' give -340, which the caller wraps to 20. The Moon longitude is returned through pLenMoon.
    ''' </summary>
    Private Function DiffSunMoon(ByVal T As Double, ByRef pLenMoon As Double) As Double
        Dim Sun As Double
        Dim MoonLen As Double
        Dim Dummy1 As Double
        Dim Dummy2 As Double

        SUN200(T, Sun, Dummy1, Dummy2)
        MOON(T, MoonLen, Dummy1, Dummy2)
        DiffSunMoon = Sun - MoonLen
        pLenMoon = MoonLen
    End Function
#End Region

#Region "Komposit"
    ''' <summary>
    ''' Builds a composite chart: it copies the first reference chart's objects, then folds in each
    ''' further reference chart as a midpoint of the longitudes and a mean of the speeds. The houses
    ''' are then taken from the resulting house-cusp objects.
    ''' </summary>
    Public Sub CalculateKompositPlanets(ByVal pHoroskop As clHoroskop)
        Dim ri As New clHoroskop.sRefHoroskopItem
        Dim max As Integer, max1 As Integer, i As Integer

        If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Komposit Then
            MessageBox.Show("Komposit planet calculation must be called with Komposit chart type. Horoskope Typ: " & pHoroskop.HoroskopType.ToString, "mPlaneten.CalculateKompositPlanets")
            Exit Sub
        End If

        If Not pHoroskop.CheckHoroskop("mPlaneten.CalculateKompositPlanets") Then Exit Sub

        ' Objects 0..maxObjectExtended-1 are copied from the first reference chart, and their
        ' drawn symbols are dropped.
        ri = CType(pHoroskop.RefHoroskopList(0), clHoroskop.sRefHoroskopItem)
        max = maxObjectExtended - 1
        For i = 0 To max
            With pHoroskop.Planets(i)
                .Length = ri.RefHoroskop.Planets(i).Length
                .Speed = ri.RefHoroskop.Planets(i).Speed
                .SymbObject = Nothing
                .SymbUnitline = Nothing
                .SymbObjectAspektarium1 = Nothing
                .SymbObjectAspektarium2 = Nothing
            End With
        Next 'i

        ' The charts are folded one at a time, so with three charts the last one weighs half. For
        ' example, lengths 0, 20 and 40 give midpoint(0, 20) = 10, then midpoint(10, 40) = 25.
        max = pHoroskop.RefHoroskopList.Count - 1
        For j As Integer = 1 To max
            ri = CType(pHoroskop.RefHoroskopList(j), clHoroskop.sRefHoroskopItem)
            ' If any further reference chart has no house system, the composite has none either.
            ' GetHoroskopObject then gives -1 for the Arabic points.
            If ri.RefHoroskop.HouseSystem < 0 Then
                pHoroskop.HouseSystem = -1
            End If
            max1 = maxObjectExtendedCalculate
            For i = 0 To max1
                pHoroskop.Planets(i).Length = WinkelSymetrale(pHoroskop.Planets(i).Length, ri.RefHoroskop.Planets(i).Length)
                pHoroskop.Planets(i).Speed = (pHoroskop.Planets(i).Speed + ri.RefHoroskop.Planets(i).Speed) / 2
            Next 'i
        Next 'j

        For i = 1 To 12
            ' House i takes the composite length of the object i - 1 places after H_1, so house 1
            ' comes from H_1 and house 12 from H_1 + 11.
            pHoroskop.Houses(i) = pHoroskop.Planets(i + getObjectID("H_1") - 1).Length
        Next 'i

    End Sub

    ''' <summary>
    ''' Midpoint of two longitudes on the shorter arc. Example: 350 and 10 give 180, which lies more
    ''' than 90 from 350, so it becomes 360 and wraps to 0. 10 and 50 give 30. Exactly opposite
    ''' points such as 0 and 180 give 90.
    ''' </summary>
    Public Function WinkelSymetrale(ByVal W1 As Double, ByVal W2 As Double) As Double
        Dim W As Double
        W = (W1 + W2) / 2

        If Math.Abs(W1 - W) > 90 Then
            W += 180
            If W >= 360 Then W -= 360
        End If

        WinkelSymetrale = W

    End Function
#End Region

#Region "Progression"
    ''' <summary>
    ''' Maps the chart date to a progressed date at one day per year: the days elapsed since the
    ''' first reference chart, divided by 365.25636042, are added to its JD (or subtracted for a
    ''' negative ProgressionRichtung). Example: 3652.5636042 days elapsed give base JD + 10. It
    ''' returns 0 when the chart check fails.
    ''' </summary>
    Public Function ProgressionDatum(ByVal pHoroskop As clHoroskop) As Double
        Dim diff As Double
        Dim ri As New clHoroskop.sRefHoroskopItem

        ProgressionDatum = 0

        If Not pHoroskop.CheckHoroskop("mPlaneten.ProgressionDatum") Then Exit Function

        ri = CType(pHoroskop.RefHoroskopList(0), clHoroskop.sRefHoroskopItem)
        diff = (pHoroskop.DateTime.JD - ri.RefHoroskop.DateTime.JD) / 365.25636042
        If pHoroskop.DateTime.ProgressionRichtung >= 0 Then
            ProgressionDatum = ri.RefHoroskop.DateTime.JD + diff
        Else
            ProgressionDatum = ri.RefHoroskop.DateTime.JD - diff
        End If
    End Function
#End Region

#Region "Direktion"
    ''' <summary>
    ''' Directs every object by the same arc: the Sun's directed position minus its radix position,
    ''' with the result kept below 360.
    ''' </summary>
    Private Sub CalculatePlanetenDirektion(ByVal pHoroskop As clHoroskop)
        Dim speed As Double


        'Umrechnen der Richtung; #requantize_neg_grad!!!
        If Not pHoroskop.CheckHoroskop("mPlaneten.CalculatePlanetenDirektion") Then Exit Sub

        ' CalculateOnePlanetDirektion for the Sun returns radix Sun plus the arc, wrapped, so this
        ' difference is either the arc or the arc minus 360; the loop restores the arc.
        speed = CalculateOnePlanetDirektion(pHoroskop, objID_Sonne) - pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(objID_Sonne).Length

        While speed < 0
            speed += 360
        End While

        For i As Integer = 1 To maxObjectExtended
            pHoroskop.Planets(i).Length = pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(i).Length + speed
            If pHoroskop.Planets(i).Length >= 360 Then pHoroskop.Planets(i).Length -= 360
        Next

    End Sub

#End Region

#Region "Harmonic"
    ''' <summary>
    ''' Multiplies each reference longitude by HarmonicsFactor and reduces it below 360; height and
    ''' speed are copied unchanged.
    ''' </summary>
    Private Sub CalculatePlanetenHarmonic(ByVal pHoroskop As clHoroskop)
        Dim speed As Double


        'Umrechnen der Richtung; #requantize_neg_grad!!!
        If pHoroskop.RefHoroskopList.Count < 1 Then
            MessageBox.Show("Error calculating planets for Harmonic; no base chart found")
            Exit Sub
        End If

        For i As Integer = 1 To maxObjectExtended
            ' Example with factor 5: 100 gives 500, which reduces to 140. A negative length stays
            ' negative, because the loop only reduces values of 360 and above.
            speed = pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(i).Length * pHoroskop.HarmonicsFactor
            While speed >= 360
                speed -= 360
            End While
            pHoroskop.Planets(i).Length = speed
            pHoroskop.Planets(i).Height = pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(i).Height
            pHoroskop.Planets(i).Speed = pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(i).Speed
        Next

    End Sub

    ''' <summary>
    ''' Returns the radix longitude of pPlanetId plus the solar arc: the Sun at the progressed date,
    ''' in the chart's zodiac, minus the radix Sun, with the arc made non-negative.
    ''' </summary>
    Private Function CalculateOnePlanetDirektion(ByVal pHoroskop As clHoroskop, ByVal pPlanetId As Integer) As Double
        Dim speed As Double
        Dim diff As Double
        Dim Dummy1, Dummy2, Dummy3 As Double
        Dim pd As Double


        CalculateOnePlanetDirektion = 0
        'Umrechnen der Richtung; #requantize_neg_grad!!!
        If Not pHoroskop.CheckHoroskop("mPlaneten.CalculateOnePlanetDirektion") Then Exit Function

        pd = ProgressionDatum(pHoroskop)

        Call mSun200.SUN200((pd - 2451545) / 36525, Dummy1, Dummy2, Dummy3)
        If pHoroskop.Zodiac <> mTierkreis.eZodiac.Tropical Then
            Dummy1 = mTierkreis.getSideric(Dummy1, pd, pHoroskop.Zodiac)
        End If
        ' Example: radix Sun 100 and progressed Sun 130 give an arc of 30, so a radix Moon at 340
        ' becomes 370, which wraps to 10.
        speed = Dummy1 - pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(objID_Sonne).length
        While speed < 0
            speed += 360
        End While
        diff = pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(pPlanetId).Length + speed

        If diff >= 360 Then
            diff -= 360
        End If
        CalculateOnePlanetDirektion = diff
    End Function

    ''' <summary>
    ''' Converts a position given as r, b and l into height H and azimuth Az for the chart's place
    ''' and time. Without a place both are set to 0.
    ''' </summary>
    Private Sub Conv_To_Horizon(ByVal pHoroskop As clHoroskop, ByVal r As Double, ByVal b As Double, ByVal l As Double, ByRef H As Double, ByRef Az As Double)
        '{Laenge/Breite auf Horizont}
        Dim rektazension As Double
        Dim deklination As Double
        Dim laenge As Double
        Dim breite As Double
        Dim distanz As Double
        Dim sternzeit As Double
        Dim JD2 As Double


        If pHoroskop.OrtItem Is Nothing Then
            H = 0
            Az = 0
            Return
        End If


        '{heliozentr. Laenge/B in äquator. kartesische Koordinaten}
        mMyMath.CART(r, b, l, laenge, breite, distanz)
        '{äquatorial -> ekliptikal}
        'EquEcl is calculating the wrong way!
        mMyMath.ECLEQU((pHoroskop.DateTime.Year - 2000) / 100, laenge, breite, distanz)
        '{in sphärische Pol.koord.}
        mMyMath.Polar(laenge, breite, distanz, r, deklination, rektazension)

        '{Sternzeit für geogr.Länge}
        JD2 = pHoroskop.DateTime.JD - 2400000.5
        ' JD2 is the modified Julian date. The local sidereal time in hours minus the right
        ' ascension converted to hours (degrees / 15), times 15, gives the hour angle in degrees,
        ' which Equhor expects.
        sternzeit = 15 * (mMyMath.LMST(JD2, pHoroskop.OrtItem.Laenge) - rektazension / 15)

        '{Äquatoriale Pol.Koord -> horizontale Pol.koord}
        mMyMath.Equhor(deklination, sternzeit, pHoroskop.OrtItem.Breite, H, Az)
    End Sub

    ''' <summary>
    ''' Returns the galactic center for any chart, and the Arabic points only for charts with a
    ''' house system; otherwise -1.
    ''' </summary>
    Public Function GetHoroskopObject(ByVal pHoroskop As clHoroskop, ByVal pObjekt As Integer) As Single
        Dim obj As Single = -1
        Dim x As Single = -1
        Dim InSonnenHaus As Integer
        Dim InSonnenHaus7 As Boolean

        If pObjekt = objID_GalacticCenter Then
            ' Example: 266.85 at JD 2451574.5, plus 1.4 degrees per 100 years of 365.25636 days,
            ' so 100 such years later it returns 268.25.
            x = 266.85 + (pHoroskop.DateTime.JD - 2451574.5) / 365.25636 / 100 * 1.4
            obj = x
        ElseIf pHoroskop.HouseSystem >= 0 Then
            InSonnenHaus = mHouse.InHouse(pHoroskop, objID_Sonne, pHoroskop.Planets(objID_Sonne).Length, True)
            ' A Sun in houses 7 to 12 swaps the two planets in each formula. Example: Houses(1)
            ' 100, Sun 200, Moon 50 give 100 + 200 - 50 = 250 with the Sun below house 7. With the
            ' Sun in house 7 or above they give 100 + 50 - 200 = -50, which normalizes to 310.
            If InSonnenHaus >= 7 Then
                InSonnenHaus7 = True
            Else
                InSonnenHaus7 = False
            End If
            If pObjekt = objID_PointOfFortune Then
                If InSonnenHaus7 Then
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Mond).Length - pHoroskop.Planets(objID_Sonne).Length
                Else
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Sonne).Length - pHoroskop.Planets(objID_Mond).Length
                End If
            ElseIf pObjekt = objID_PointOfOccupation Then
                If InSonnenHaus7 Then
                    x = pHoroskop.Houses(10) + pHoroskop.Planets(objID_Mond).Length - pHoroskop.Planets(objID_Sonne).Length
                Else
                    x = pHoroskop.Houses(10) + pHoroskop.Planets(objID_Sonne).Length - pHoroskop.Planets(objID_Mond).Length
                End If
            ElseIf pObjekt = objID_PointOfLove Then
                If InSonnenHaus7 Then
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Venus).Length - pHoroskop.Planets(objID_Sonne).Length
                Else
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Sonne).Length - pHoroskop.Planets(objID_Venus).Length
                End If
            ElseIf pObjekt = objID_PointOfFather Then
                If InSonnenHaus7 Then
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Saturn).Length - pHoroskop.Planets(objID_Sonne).Length
                Else
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Sonne).Length - pHoroskop.Planets(objID_Saturn).Length
                End If
            ElseIf pObjekt = objID_PointOfMother Then
                If InSonnenHaus7 Then
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Mond).Length - pHoroskop.Planets(objID_Venus).Length
                Else
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Venus).Length - pHoroskop.Planets(objID_Mond).Length
                End If

            ElseIf pObjekt = objID_PointOFDeath Then
                If InSonnenHaus7 Then
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Mars).Length - pHoroskop.Planets(objID_Saturn).Length
                Else
                    x = pHoroskop.Houses(1) + pHoroskop.Planets(objID_Saturn).Length - pHoroskop.Planets(objID_Mars).Length
                End If
            Else
                Logfile("mPlaneten/GetHoroskopObject", "Unknown object: " & pObjekt)
            End If

            ' These two loops bring any sum into the range 0 to below 360.
            While x >= 360
                x -= 360
            End While

            While x < 0
                x += 360
            End While
            obj = x
        End If

        Return obj
    End Function

#End Region

    ''' <summary>
    ''' Fills the combo with Labels whose Tag holds the object id, listing only available objects
    ''' from Sun to maxObjectExtendedPlanetsArabic. With pAddAll a "*" entry with Tag 0 comes first
    ''' and is preselected, and a later match of pSelected replaces that selection.
    ''' </summary>
    Friend Function FillComboName(ByVal pCombo As ComboBox, Optional ByVal pSelected As Integer = 0, Optional ByVal pAddAll As Boolean = False)
        Dim l As Label
        pCombo.Items.Clear()
        If pAddAll Then
            l = New Label
            l.Padding = New Thickness(0)
            l.Content = "*"
            l.Tag = 0
            pCombo.Items.Add(l)
            pCombo.SelectedItem = l
        End If

        For i As Integer = objID_Sonne To maxObjectExtendedPlanetsArabic
            If isObjectAvailable(i) Then
                l = New Label
                l.Padding = New Thickness(0)
                l.Content = getName(i)
                l.Tag = i
                pCombo.Items.Add(l)
                If i = pSelected Then
                    pCombo.SelectedItem = l
                End If
            End If
        Next

        Return objID_MC
    End Function

    ''' <summary>
    ''' Returns True if the Moon leaves its current sign before forming a major aspect, within orb,
    ''' to an active body from Sun to Pluto. A temporary radix copy of the chart is stepped forward
    ''' for at most 30 days, and any aspect found first returns False.
    ''' </summary>
    Friend Function isMoonVOC(ByVal pHoroskop As clHoroskop) As Boolean
        Dim chartItem As New clHoroskop(clHoroskop.eHoroskopType.Radix)
        Dim i As Integer
        Dim cnum As Integer
        Dim endJD As Double

        chartItem.LastName = "tmpVOC#"
        ' The copy has no house system, and it shares the place and country items while taking its
        ' own copy of the date.
        chartItem.HouseSystem = -1
        chartItem.DateTime = New clDateTime
        pHoroskop.DateTime.CloneItem(chartItem.DateTime)
        chartItem.OrtItem = pHoroskop.OrtItem
        chartItem.LandItem = pHoroskop.LandItem
        chartItem.Calculate(False)

        ' Sign number of the Moon at the start; leaving this sign ends the search.
        cnum = mTierkreis.GradToTKZeichenNumber(chartItem.Planets(objID_Mond).Length)

        endJD = chartItem.DateTime.JD
        While chartItem.DateTime.JD < endJD + 30
            For i = objID_Sonne To objID_Pluto
                ' The Moon itself and the bodies inactive in the given chart are skipped.
                If i = objID_Mond Or Not pHoroskop.HoroskopPlanetActive(i) Then Continue For
                Dim h As Integer = IsAspekt(chartItem, chartItem, chartItem, objID_Mond, i)
                ' The allowed orb is the mean of the two objects' orbs times the aspect's
                ' percentage. Example: Moon 8 and Sun 8 at 50 percent allow 4, so an actual orb of
                ' 5 clears the aspect. GetPlanetOrbis reads the _HoroskopTyp row and overwrites
                ' lastID.
                If CSng((GetPlanetOrbis(objID_Mond) + GetPlanetOrbis(i)) / 2 * (AspekteHoroskoptypOrbisPercent(h) / 100)) < chartItem.Aspects(objID_Mond, i, 0).Orbis Then h = 0
                If IsHauptaspekt(h) Then
                    ' The temporary chart is removed on every return path.
                    Call DeleteAllPersonID(chartItem.PersonID, False)
                    Return False
                End If
            Next
            ' A step of 0.04 days is about 58 minutes, so 30 days take at most 750 steps.
            chartItem.DateTime.JD += 0.04
            chartItem.DateTime.CalcCaldat()
            chartItem.Calculate(False)
            If mTierkreis.GradToTKZeichenNumber(chartItem.Planets(objID_Mond).Length) <> cnum Then
                Call DeleteAllPersonID(chartItem.PersonID, False)
                Return True
            End If
        End While

        Call DeleteAllPersonID(chartItem.PersonID, False)
        Return True
    End Function

    Friend Function getLilithType() As Integer

        ' Comparing an Integer with Nothing compares it with 0, so a stored 0 is read from the
        ' parameters again on each call, with a default of 1.
        If _LilithType = Nothing Then
            _LilithType = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDPlaLilith, 1)
        End If

        Return _LilithType
    End Function

    Friend Sub setLilithType(ByVal pType As Integer)
        ' Accepts 1 to 3, the types CalculatePlanets distinguishes (1 mean, 2 and 3 from the Moon
        ' ephemeris). Other values are ignored. The value is cached and also written to the
        ' parameters.
        If pType < 1 Or pType > 3 Then Exit Sub

        _LilithType = pType

        Call mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDPlaLilith, pType, True)
    End Sub

    Friend Function getMoonnodeType() As Integer

        ' Same caching as getLilithType: 0 means not read yet.
        If _MoonnodeType = Nothing Then
            _MoonnodeType = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlaMondkonten, 1)
        End If

        Return _MoonnodeType
    End Function

    Friend Sub setMoonnodeType(ByVal pType As Integer)
        ' Accepts 1 or 2 only; other values leave the cached type and the stored parameter
        ' unchanged.
        If pType < 1 Or pType > 2 Then Exit Sub

        _MoonnodeType = pType

        Call mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlaMondkonten, _MoonnodeType, False)
    End Sub

#Region "Some Setter"
    ''' <summary>
    ''' Resets the orbs of one chart-type row to the defaults, times ten: 0.3 becomes 3. Activity is
    ''' untouched, and the change is kept only in memory until the table is written.
    ''' </summary>
    Friend Sub SetStandardOrb(ByVal pHoroskopTyp As Integer)
        For i As Integer = 1 To maxObjectExtended
            aObjects(pHoroskopTyp, i).Orbis10 = aStandardPlanetenOrbis(pHoroskopTyp, i) * 10
        Next
    End Sub

    ''' <summary>
    ''' Builds the default orbs: rows 1, 7, 9 and 6 get a base value for every object and then
    ''' per-object overrides, and the other rows copy from them.
    ''' </summary>
    Private Sub SetStandard()
        ' The base values are 3 for rows 1 and 7, 0.3 for row 9 and 2 for row 6, for objects that
        ' get no override below.
        For i As Integer = 0 To maxObjectExtended
            aStandardPlanetenOrbis(1, i) = 3
            aStandardPlanetenOrbis(7, i) = 3
            aStandardPlanetenOrbis(9, i) = 0.3
            aStandardPlanetenOrbis(6, i) = 2
        Next

        aStandardPlanetenOrbis(1, objID_Sonne) = 8
        aStandardPlanetenOrbis(1, objID_Mond) = 8
        aStandardPlanetenOrbis(1, objID_Merkur) = 7
        aStandardPlanetenOrbis(1, objID_Venus) = 7
        aStandardPlanetenOrbis(1, objID_Mars) = 6
        aStandardPlanetenOrbis(1, objID_Jupiter) = 5
        aStandardPlanetenOrbis(1, objID_Saturn) = 5
        aStandardPlanetenOrbis(1, objID_Uranus) = 4
        aStandardPlanetenOrbis(1, objID_Neptun) = 4
        aStandardPlanetenOrbis(1, objID_AscendingMoonnode) = 4
        aStandardPlanetenOrbis(1, objID_AC) = 5
        aStandardPlanetenOrbis(1, objID_MC) = 5
        aStandardPlanetenOrbis(1, objID_DC) = 5
        aStandardPlanetenOrbis(1, objID_IC) = 5
        aStandardPlanetenOrbis(1, objID_DescendingMoonnode) = 4

        aStandardPlanetenOrbis(7, objID_Sonne) = 5
        aStandardPlanetenOrbis(7, objID_Mond) = 5
        aStandardPlanetenOrbis(7, objID_Merkur) = 4
        aStandardPlanetenOrbis(7, objID_Venus) = 4
        aStandardPlanetenOrbis(7, objID_Mars) = 4
        aStandardPlanetenOrbis(7, objID_Uranus) = 4
        aStandardPlanetenOrbis(7, objID_Neptun) = 1.5
        aStandardPlanetenOrbis(7, objID_Pluto) = 1
        aStandardPlanetenOrbis(7, objID_Lilith) = 2
        aStandardPlanetenOrbis(7, objID_Chiron) = 2
        aStandardPlanetenOrbis(7, objID_AC) = 5
        aStandardPlanetenOrbis(7, objID_MC) = 5
        aStandardPlanetenOrbis(7, objID_DC) = 5
        aStandardPlanetenOrbis(7, objID_IC) = 5

        aStandardPlanetenOrbis(9, objID_Sonne) = 1
        aStandardPlanetenOrbis(9, objID_Mond) = 1.5
        aStandardPlanetenOrbis(9, objID_Merkur) = 1
        aStandardPlanetenOrbis(9, objID_Venus) = 1
        aStandardPlanetenOrbis(9, objID_Mars) = 1
        aStandardPlanetenOrbis(9, objID_Jupiter) = 0.8
        aStandardPlanetenOrbis(9, objID_Saturn) = 0.5
        aStandardPlanetenOrbis(9, objID_Uranus) = 0.5
        aStandardPlanetenOrbis(9, objID_Neptun) = 0.5
        aStandardPlanetenOrbis(9, objID_AscendingMoonnode) = 0.5
        aStandardPlanetenOrbis(9, objID_Lilith) = 0.5
        aStandardPlanetenOrbis(9, objID_Chiron) = 0.5
        aStandardPlanetenOrbis(9, objID_AC) = 1
        aStandardPlanetenOrbis(9, objID_MC) = 1
        aStandardPlanetenOrbis(9, objID_DC) = 1
        aStandardPlanetenOrbis(9, objID_IC) = 1
        aStandardPlanetenOrbis(9, objID_DescendingMoonnode) = 0.5

        aStandardPlanetenOrbis(6, objID_Sonne) = 4
        aStandardPlanetenOrbis(6, objID_Mond) = 4
        aStandardPlanetenOrbis(6, objID_Merkur) = 4
        aStandardPlanetenOrbis(6, objID_Venus) = 4
        aStandardPlanetenOrbis(6, objID_Mars) = 3
        aStandardPlanetenOrbis(6, objID_Jupiter) = 2.5
        aStandardPlanetenOrbis(6, objID_Saturn) = 2.5
        aStandardPlanetenOrbis(6, objID_Pluto) = 1.5
        aStandardPlanetenOrbis(6, objID_Lilith) = 3
        aStandardPlanetenOrbis(6, objID_Chiron) = 3
        aStandardPlanetenOrbis(6, objID_AC) = 5
        aStandardPlanetenOrbis(6, objID_MC) = 5
        aStandardPlanetenOrbis(6, objID_DC) = 5
        aStandardPlanetenOrbis(6, objID_IC) = 5

        ' This copy must run after the overrides. Rows 2-5, 13-17 and 20 copy row 1, row 10 copies
        ' row 7, and rows 8, 11 and 12 copy row 9. Rows 0, 18, 19 and 21 get nothing and stay at
        ' orb 0 unless the file sets them.
        For i As Integer = 0 To maxObjectExtended
            aStandardPlanetenOrbis(2, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(3, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(4, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(5, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(13, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(14, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(15, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(17, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(16, i) = aStandardPlanetenOrbis(1, i)
            aStandardPlanetenOrbis(20, i) = aStandardPlanetenOrbis(1, i)

            aStandardPlanetenOrbis(10, i) = aStandardPlanetenOrbis(7, i)
            aStandardPlanetenOrbis(12, i) = aStandardPlanetenOrbis(9, i)
            aStandardPlanetenOrbis(8, i) = aStandardPlanetenOrbis(9, i)
            aStandardPlanetenOrbis(11, i) = aStandardPlanetenOrbis(9, i)
        Next

    End Sub
#End Region

End Module
