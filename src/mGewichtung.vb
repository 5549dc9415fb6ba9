Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Holds the point values per weight type and object id. Loads lazily on the first GewGet or
''' GewSet, and writes back only through Commit.
''' </summary>
Public Module mGewichtung
    ''' <summary>
    ''' Filename for weight configuration file
    ''' </summary>
    Friend WeightFileName As String = "weight.csv"
    ''' <summary>
    ''' Flag if weighting was initialized
    ''' </summary>
    Private _Initialized As Boolean = False
    ''' <summary>
    ''' Flag if weighting is changed
    ''' </summary>
    Private _isChanged As Boolean = False
    ''' <summary>
    ''' Version number for weightfile. It gets increased every if change is
    ''' made to the weightfile by the developer
    ''' </summary>
    Private _version As Integer = 0
    ''' <summary>
    ''' Weight values by weight type and object id
    ''' </summary>
    Private aWeight(1, mObjects.maxObjectExtended) As Integer

    ''' <summary>
    ''' These values index the first dimension of aWeight. maxType shares the value 1 with
    ''' PlanetImHaus, so it must stay equal to the last real type.
    ''' </summary>
    Public Enum eGewTyp
        PlanetImZeichen = 0
        PlanetImHaus = 1
        maxType = 1
    End Enum
    '===============================================================
    ''' <summary>
    ''' Procedure executed on first call to module functions. It
    ''' will read weight information from file and initializes
    ''' structure.
    ''' </summary>
    ''' <remarks>tested: yes</remarks>
    Private Sub Initialize()
        ' Set only after the read returns, including after a missing file or an aborted read, so a
        ' broken file is not reread on every call.
        GewReadFromFile()
        _Initialized = True
    End Sub
    '===============================================================
#Region "Read Weightfile"
    ''' <summary>
    ''' Read weight configuration file and fills structure
    ''' </summary>
    ''' <remarks>tested: 24.06.2010</remarks>
    Private Sub GewReadFromFile()
        Const csModule As String = "mGewichtung\GewReadFromFile"

        Dim vDBPath As String = mDatabase.GetDatabaseDir & "\" & WeightFileName
        Dim sCols() As String = {""}
        Dim pType, pObjID, pValue As Integer

        ' Defaults go in first, so any object without a valid row keeps its default. This also
        ' sets _isChanged, which stays set if the read exits early.
        GewSetDefault()

        ' Dir returns a zero-length name when the file does not exist.
        If Microsoft.VisualBasic.Dir(vDBPath).Length <= 0 Then
            'Datei nicht vorhanden --> reiche defaults durch
            System.Windows.MessageBox.Show("Weight configuration file not found: " & vDBPath, "Error in initialization")
            Exit Sub
        End If

        Dim sLine As Integer = 0
        Using tParser As New FileIO.TextFieldParser(vDBPath, System.Text.Encoding.Default)
            tParser.TextFieldType = FileIO.FieldType.Delimited
            tParser.SetDelimiters(vbTab)

            Do Until tParser.EndOfData = True
                Try
                    sCols = tParser.ReadFields
                    sLine += 1
                    ' The first line is the header and carries no weight.
                    If sLine = 1 Then
                        ' The header carries the version in its fourth field.
                        Dim hVersion As Integer
                        If sCols.Length > 3 AndAlso Integer.TryParse(sCols(3), hVersion) AndAlso hVersion > _version Then _version = hVersion
                        Continue Do
                    End If
                    pType = CInt(sCols(0))
                    pObjID = CInt(sCols(1))
                    pValue = CInt(sCols(2))
                    ' An optional fourth column carries a version number; the highest one seen is
                    ' kept in _version.
                    If sCols.Length > 3 Then
                        If CInt(sCols(3)) > _version Then _version = CInt(sCols(3))
                    End If

                    ' Only types 0 and 1 and object ids 1 to maxObjectExtended are stored. Other
                    ' rows are logged and skipped, leaving the default in place.
                    If (pType >= 0 And pType <= 1) And (pObjID > 0 And pObjID <= mObjects.maxObjectExtended) Then
                        aWeight(pType, pObjID) = CInt(pValue)
                    Else
                        mDebug.Logfile(csModule, "Invalid value for type (" _
                               & pType.ToString & ") or Object (" & pObjID.ToString & ")", 1)
                        If isDevelopmentVersion Then System.Windows.MessageBox.Show("Invalid value for type (" _
                               & pType.ToString & ") or Object (" & pObjID.ToString & ")", csModule)
                    End If
                Catch exc As FileIO.MalformedLineException
                    ' A malformed line stops the read. Rows already read keep their file values
                    ' and the rest keep defaults.
                    MsgBox("Error in Line " & exc.Message)
                    Exit Sub
                Catch ex As Exception
                    ' Other failures, such as a non-numeric field in CInt, skip only the current
                    ' row in a release build. A development build stops reading here.
                    Dim tStr As String = "String-Init Line: " & sCols(0) & "; Exception: " & ex.Message
                    mDebug.Logfile("mAspekte.ReadConfigFromFile", tStr, 0)
                    If isDevelopmentVersion Then
                        MsgBox(tStr)
                        Exit Sub
                    End If
                End Try
            Loop
            tParser.Close()
        End Using
        ' Reached only after a complete read, so Commit(True) will not rewrite a file that was
        ' just loaded.
        _isChanged = False

    End Sub
#End Region

#Region "Write Weightfile"
    ''' <summary>
    ''' Write current state of structure to file.
    ''' We should store the current version number. This number gets only
    ''' increased if one the developers makes a change to the default values.
    ''' </summary>
    ''' <remarks>tested: 24.06.2010</remarks>
    Private Sub GewWriteFile()
        Dim tZeile As String
        Dim tTrenn As String = vbTab
        Dim pType, pObj As Integer

        ' Before the first load the array is all zeros, and writing it would overwrite the stored
        ' weights with zeros.
        If Not _Initialized Then Exit Sub

        Dim vDBPath As String = mDatabase.DatabaseDir & "\" & WeightFileName
        mFileServices.prepareForWrite(vDBPath)
        Try

            ' False truncates the file, so every row is rewritten each time.
            Using tWriter As New System.IO.StreamWriter(vDBPath, False, System.Text.Encoding.UTF8)
            ' The header keeps the version in its fourth field, where the reader takes it from.
            tWriter.WriteLine("WeightType (0=pl in sign, 1=pl in house" & tTrenn & "Planet" & tTrenn & "Value" & tTrenn & _version.ToString)
            ' Writes one row per type and object id from 1 up, which is the same range the reader
            ' accepts.
            For pType = 0 To 1
                For pObj = 1 To mObjects.maxObjectExtended
                    tZeile = pType.ToString & tTrenn & pObj.ToString & tTrenn _
                           & aWeight(pType, pObj).ToString
                    tWriter.WriteLine(tZeile)
                Next
            Next
            ' Speicherung erfolgreich verlaufen
            End Using
        Catch exc As Exception
            System.Windows.MessageBox.Show(exc.Message)
            'Bei Fehler in der Altdatei belassen
            Exit Sub
        End Try

    End Sub
#End Region

    '===============================================================
    ''' <summary>
    ''' Write current state of weight configuration to file (if
    ''' data are changed and only if were changed).
    ''' </summary>
    ''' <remarks>tested: 24.06.2010</remarks>
    Friend Sub Commit(ByVal pOnlyIfChanged As Boolean)

        ' With pOnlyIfChanged False, the file is written even if nothing changed.
        If pOnlyIfChanged And Not _isChanged Then Exit Sub

        GewWriteFile()

    End Sub

    '===============================================================
    ''' <summary>
    ''' Gets current weight value for specified object and
    ''' weight type.
    ''' </summary>
    ''' <param name="pGewType">Type of weight (se eGewTyp)</param>
    ''' <param name="pFor">Object id for which we query the weight value</param>
    ''' <returns>Value of current weight</returns>
    ''' <remarks>tested: yes</remarks>
    Friend Function GewGet(ByVal pGewType As eGewTyp, ByVal pFor As Integer) As Integer
        Const csModule As String = "mGewichtung\GewGet"

        ' Loading here means a first GewSet cannot be overwritten by a later load from the file.
        If Not _Initialized Then Initialize()

        ' Bad input returns 0 instead of raising. An object with no weight also returns 0, so the
        ' two cases look the same to callers.
        If pGewType < 0 Or pGewType > 1 Then
            mDebug.Logfile(csModule, "WeightType out of bounds: " & pGewType.ToString, 0)
            If isDevelopmentVersion Then System.Windows.MessageBox.Show("Weight Type out of bounds: " & pGewType.ToString)
            Return 0
        End If
        ' Id 0 passes this check; GewSetDefault sets it to 0.
        If pFor < 0 Or pFor > mObjects.maxObjectExtended Then
            mDebug.Logfile(csModule, "WeightFor out of bounds: " & pFor.ToString, 0)
            If isDevelopmentVersion Then System.Windows.MessageBox.Show("Weight For out of bounds: " & pFor.ToString)
            Return 0
        End If

        Return aWeight(pGewType, pFor)

    End Function
    ''' <summary>
    ''' Set current weight value for specific object and
    ''' weight type.
    ''' </summary>
    ''' <param name="pGewType">Type of weight (se eGewTyp)</param>
    ''' <param name="pFor">Object id for which we query the weight value</param>
    ''' <param name="pValue">Weight value</param>
    ''' <remarks>tested: yes</remarks>
    Friend Sub GewSet(ByVal pGewType As eGewTyp, ByVal pFor As Integer, ByVal pValue As Integer)
        Const csModule As String = "mGewichtung\GewSet"

        If Not _Initialized Then Initialize()

        If pGewType < 0 Or pGewType > 1 Then
            mDebug.Logfile(csModule, "WeightType out of bounds: " & pGewType.ToString, 0)
            If isDevelopmentVersion Then System.Windows.MessageBox.Show("Weight Type out of bounds: " & pGewType.ToString)
            Exit Sub
        End If
        If pFor < 0 Or pFor > mObjects.maxObjectExtended Then
            mDebug.Logfile(csModule, "WeightFor out of bounds: " & pFor.ToString, 0)
            If isDevelopmentVersion Then System.Windows.MessageBox.Show("Weight For out of bounds: " & pFor.ToString)
            Exit Sub
        End If

        aWeight(pGewType, pFor) = pValue
        ' Marks the data for Commit(True).
        _isChanged = True

    End Sub
    '===============================================================
    ''' <summary>
    ''' Calculates weightings for a horoscope and stores the results
    ''' in structure field arrays and value collections.
    ''' </summary>
    ''' <remarks>tested: yes</remarks>
    Public Sub RechneGewichtung(ByVal pHoroskop As clHoroskop)
        ' Sums the weights of active objects per sign and per house, then groups them. Index 0 of
        ' each result holds the total.
        Dim mpP As Integer
        Dim mzGew(12) As Integer
        Dim mtkGew(4) As Integer
        Dim mhGew(12) As Integer
        Dim objHor As clHoroskop
        Dim tkz, hs, tkq As Integer

        If pHoroskop Is Nothing Then Exit Sub
        ' A synastry chart keeps its previous totals.
        If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then Exit Sub

        ' For these types the houses come from the first reference chart, while sign positions
        ' come from this chart's own planets. RefHoroskopList must therefore hold at least one
        ' entry.
        If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                    pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                    pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then
            objHor = pHoroskop.RefHoroskopList(0).RefHoroskop
        Else
            objHor = pHoroskop
        End If

        For mpP = 1 To 12
            mzGew(mpP) = 0
            mhGew(mpP) = 0
        Next

        For mpP = 1 To 4
            mtkGew(mpP) = 0
        Next

        For mpP = 1 To mObjects.maxObjectExtended
            If IsActive(mpP) Then
                tkz = mTierkreis.GradToTKZeichenNumber(pHoroskop.Planets(mpP).Length)
                ' A sign number outside 1 to 12 adds nothing.
                If tkz > 0 And tkz <= 12 Then
                    mzGew(tkz) += GewGet(eGewTyp.PlanetImZeichen, mpP)
                End If
                ' A negative house system means no houses, so house and quadrant totals stay 0.
                If objHor.HouseSystem >= 0 Then
                    hs = mHouse.InHouse(objHor, mpP, pHoroskop.Planets(mpP).Length, True)
                    mhGew(hs) += GewGet(eGewTyp.PlanetImHaus, mpP)
                    ' Houses 1-3 map to quadrant 1, 4-6 to 2, 7-9 to 3, and 10-12 to 4. For
                    ' example, a Sun with house weight 10 in house 8 adds 10 to quadrant 3.
                    If hs <= 3 Then
                        tkq = 1
                    ElseIf hs <= 6 Then
                        tkq = 2
                    ElseIf hs <= 9 Then
                        tkq = 3
                    Else
                        tkq = 4
                    End If
                    mtkGew(tkq) += GewGet(eGewTyp.PlanetImHaus, mpP)
                End If
            End If
        Next mpP

        ' Elements group every fourth sign. For example, Sun 10 in sign 5 and Moon 10 in sign 9
        ' give element 1 a value of 20.
        pHoroskop.GewZeichenElemente(1) = mzGew(1) + mzGew(5) + mzGew(9)
        pHoroskop.GewZeichenElemente(2) = mzGew(2) + mzGew(6) + mzGew(10)
        pHoroskop.GewZeichenElemente(3) = mzGew(3) + mzGew(7) + mzGew(11)
        pHoroskop.GewZeichenElemente(4) = mzGew(4) + mzGew(8) + mzGew(12)
        pHoroskop.GewZeichenElemente(0) = 0
        For mpP = 1 To 4
            pHoroskop.GewZeichenElemente(0) += pHoroskop.GewZeichenElemente(mpP)
        Next

        ' Crosses group every third sign, so there are three groups and the total loops only to 3.
        pHoroskop.GewZeichenKreuze(1) = mzGew(1) + mzGew(4) + mzGew(7) + mzGew(10)
        pHoroskop.GewZeichenKreuze(2) = mzGew(2) + mzGew(5) + mzGew(8) + mzGew(11)
        pHoroskop.GewZeichenKreuze(3) = mzGew(3) + mzGew(6) + mzGew(9) + mzGew(12)
        pHoroskop.GewZeichenKreuze(0) = 0
        For mpP = 1 To 3
            pHoroskop.GewZeichenKreuze(0) += pHoroskop.GewZeichenKreuze(mpP)
        Next

        ' Polarity splits odd signs from even signs.
        pHoroskop.GewZeichenPolaritaeten(1) = mzGew(1) + mzGew(3) + mzGew(5) + mzGew(7) + mzGew(9) + mzGew(11)
        pHoroskop.GewZeichenPolaritaeten(2) = mzGew(2) + mzGew(4) + mzGew(6) + mzGew(8) + mzGew(10) + mzGew(12)
        pHoroskop.GewZeichenPolaritaeten(0) = pHoroskop.GewZeichenPolaritaeten(1) + pHoroskop.GewZeichenPolaritaeten(2)

        ' Quadrants are built from house weights, even though they are stored in a sign field.
        pHoroskop.GewZeichenQuadranten(1) = mtkGew(1)
        pHoroskop.GewZeichenQuadranten(2) = mtkGew(2)
        pHoroskop.GewZeichenQuadranten(3) = mtkGew(3)
        pHoroskop.GewZeichenQuadranten(4) = mtkGew(4)
        pHoroskop.GewZeichenQuadranten(0) = 0
        For mpP = 1 To 4
            pHoroskop.GewZeichenQuadranten(0) += pHoroskop.GewZeichenQuadranten(mpP)
        Next

        ' House totals use the same groupings as the sign totals above.
        pHoroskop.GewHausElemente(1) = mhGew(1) + mhGew(5) + mhGew(9)
        pHoroskop.GewHausElemente(2) = mhGew(2) + mhGew(6) + mhGew(10)
        pHoroskop.GewHausElemente(3) = mhGew(3) + mhGew(7) + mhGew(11)
        pHoroskop.GewHausElemente(4) = mhGew(4) + mhGew(8) + mhGew(12)
        pHoroskop.GewHausElemente(0) = 0
        For mpP = 1 To 4
            pHoroskop.GewHausElemente(0) += pHoroskop.GewHausElemente(mpP)
        Next

        pHoroskop.GewHausKreuze(1) = mhGew(1) + mhGew(4) + mhGew(7) + mhGew(10)
        pHoroskop.GewHausKreuze(2) = mhGew(2) + mhGew(5) + mhGew(8) + mhGew(11)
        pHoroskop.GewHausKreuze(3) = mhGew(3) + mhGew(6) + mhGew(9) + mhGew(12)
        pHoroskop.GewHausKreuze(0) = 0
        For mpP = 1 To 3
            pHoroskop.GewHausKreuze(0) += pHoroskop.GewHausKreuze(mpP)
        Next

        pHoroskop.GewHausPolaritaeten(1) = mhGew(1) + mhGew(3) + mhGew(5) + mhGew(7) + mhGew(9) + mhGew(11)
        pHoroskop.GewHausPolaritaeten(2) = mhGew(2) + mhGew(4) + mhGew(6) + mhGew(8) + mhGew(10) + mhGew(12)
        pHoroskop.GewHausPolaritaeten(0) = pHoroskop.GewHausPolaritaeten(1) + pHoroskop.GewHausPolaritaeten(2)

    End Sub

    ''' <summary>
    ''' Initialize structure with defaults that represent our current
    ''' way of weighing.
    ''' </summary>
    ''' <remarks>tested: yes</remarks>
    Friend Sub GewSetDefault()
        ' Every slot, including id 0, is zeroed first, so any object not listed weighs 0. AC and
        ' MC get sign weights only; their house weight stays 0.
        Dim pTyp, pPla As Integer
        For pTyp = 0 To 1
            For pPla = 0 To mObjects.maxObjectExtended
                aWeight(pTyp, pPla) = 0
            Next
        Next
        aWeight(0, mObjects.objID_Sonne) = 10
        aWeight(0, mObjects.objID_Mond) = 10
        aWeight(0, mObjects.objID_Merkur) = 8
        aWeight(0, mObjects.objID_Venus) = 8
        aWeight(0, mObjects.objID_Mars) = 6
        aWeight(0, mObjects.objID_Jupiter) = 5
        aWeight(0, mObjects.objID_Saturn) = 3
        aWeight(0, mObjects.objID_Uranus) = 2
        aWeight(0, mObjects.objID_Neptun) = 1
        aWeight(0, mObjects.objID_Pluto) = 1
        aWeight(0, mObjects.objID_Chiron) = 3
        aWeight(0, mObjects.objID_Lilith) = 3
        aWeight(0, mObjects.objID_AscendingMoonnode) = 5
        aWeight(0, mObjects.objID_AC) = 10
        aWeight(0, mObjects.objID_MC) = 10

        aWeight(1, mObjects.objID_Sonne) = 10
        aWeight(1, mObjects.objID_Mond) = 10
        aWeight(1, mObjects.objID_Merkur) = 8
        aWeight(1, mObjects.objID_Venus) = 8
        aWeight(1, mObjects.objID_Mars) = 8
        aWeight(1, mObjects.objID_Jupiter) = 8
        aWeight(1, mObjects.objID_Saturn) = 8
        aWeight(1, mObjects.objID_Uranus) = 8
        aWeight(1, mObjects.objID_Neptun) = 8
        aWeight(1, mObjects.objID_Pluto) = 8
        aWeight(1, mObjects.objID_Chiron) = 4
        aWeight(1, mObjects.objID_Lilith) = 4
        aWeight(1, mObjects.objID_AscendingMoonnode) = 6

        ' Marks the defaults as changed so that Commit(True) will store them.
        _isChanged = True
    End Sub


End Module
'''''''''''''''''''''''''''''''' end of mGewichtung '''''''''''''''''''''''''''''''''
