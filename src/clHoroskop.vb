' Holds one chart: its input data (person, place, date and time, house system), its computed
' results (planet positions, houses, aspects, weightings) and a list of reference horoscopes it is
' derived from. Calculate first recalculates every reference horoscope. It then fixes this chart's
' own date or place according to HoroskopType and passes the instance to the planet, house, aspect
' and weighting modules, which fill the result arrays. LoadFromDB rebuilds the fields from the
' database records, loads each reference horoscope through a recursive LoadFromDB and then calls
' Calculate; StoreToDB writes the same data and relations back. When references are missing,
' several paths open DiaReparatur and store the chart again, and the constructor and
' HoroskopPlanetActive change planet state in mPlaneten that every instance shares.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Shapes

Public Class clHoroskop
    ''' <summary>
    ''' Stays 0 until LoadFromDB sets it or StoreToDB copies back the ID held by the person record
    ''' after the write; reference matching in SetReferenzHoroskopForAspektwiederholung compares
    ''' against this value.
    ''' </summary>
    Public PersonID As Integer = 0

    ''' <summary>
    ''' Selects the branch taken in Calculate, CheckHoroskop, AddSubHoroskop and StoreToDB, and the
    ''' planet set via mPlaneten.SetHoroskopTyp.
    ''' </summary>
    Public HoroskopType As eHoroskopType
    Public Anrede As Integer = 0
    Public FirstName As String = ""
    Public LastName As String = ""
    Public LandItem As mCountry.LandItem
    Public OrtItem As mLocation.OrtItem
    ''' <summary>
    ''' A negative value means the chart has no houses: HoroskopPlanetActive then reports AC and MC
    ''' as inactive, and CalculateKomposit sets -1 as soon as any reference has a negative value.
    ''' </summary>
    Public HouseSystem As Integer = 0

    ''' <summary>
    ''' Nothing after construction; LoadFromDB creates it. For Harmonic charts its Year field stores
    ''' the harmonic factor instead of a year (see HarmonicsFactor).
    ''' </summary>
    Public DateTime As clDateTime

    ''' <summary>
    ''' Weighting arrays filled by mGewichtung.RechneGewichtung at the end of Calculate; in VB the
    ''' number is the upper bound, so (4) gives five slots, 0 to 4.
    ''' </summary>
    Public GewZeichenElemente(4) As Single
    Public GewZeichenKreuze(3) As Single
    Public GewZeichenPolaritaeten(2) As Single
    Public GewZeichenQuadranten(4) As Single

    Public GewHausElemente(4) As Single
    Public GewHausKreuze(3) As Single
    Public GewHausPolaritaeten(2) As Single

    ''' <summary>
    ''' WebID, isDeleted and doSync are not used in any calculation; they only pass through
    ''' LoadFromDB and StoreToDB unchanged.
    ''' </summary>
    Public WebID As Integer
    Public isDeleted As Boolean
    Public doSync As Boolean

    ' Results of calculate -------
    Friend Zodiac As mTierkreis.eZodiac

    ''' <summary>
    ''' Indexed by object ID from 0 to mObjects.maxObjectExtended inclusive; Length is a longitude
    ''' in degrees, which is why the search loops wrap differences at ±180.
    ''' </summary>
    Public Planets(mObjects.maxObjectExtended) As sPlanetStruct
    ''' <summary>
    ''' Thirteen slots, 0 to 12; CalculateKomposit writes the midheaven into index 10.
    ''' </summary>
    Public Houses(12) As Single
    Public HighlightHouse As Integer = 0

    ''' <summary>
    ''' Third dimension is an eAspKat value, so eAspKat.max sets its upper bound.
    ''' </summary>
    Public Aspects(mObjects.maxObjectExtended, mObjects.maxObjectExtended, eAspKat.max) As sAspectStruct

    ''' <summary>
    ''' Holds boxed sRefHoroskopItem values; reading an item yields a copy, and members reached
    ''' directly on an item, as in Calculate's first loop, are late-bound because ArrayList returns
    ''' Object.
    ''' </summary>
    Public RefHoroskopList As New ArrayList

    ' for Aspekteaspektarium, in calculate there is a constant change of the referenzhoroskop, so we need the index of the refHoroskop
    Public RefHoroskopIndexForAspektwiederholung As Integer
    ''' <summary>
    ''' max is not a category itself; it is only used as the array bound in Aspects.
    ''' </summary>
    Public Enum eAspKat
        Normal
        Mirror
        Additional
        max
    End Enum

    ''' <summary>
    ''' Pairs a reference horoscope with its relation type; AddSubHoroskop and LoadFromDB only ever
    ''' create ToRadix items.
    ''' </summary>
    Friend Structure sRefHoroskopItem
        Dim RefHoroskopType As mPPRelation.eRefHoroskopType
        Dim RefHoroskop As clHoroskop
    End Structure
    ''' <summary>
    ''' The numeric order matters: HoroskopartFillCombo fills values 1 to 15 in sequence and relies
    ''' on Radix being 1, while Harmonic is added separately.
    ''' </summary>
    Public Enum eHoroskopType
        unknown
        Radix
        Solar
        Lunar
        Combin
        Komposit
        Synastrie
        Transit
        Direktion
        Progression
        TransiteZeitraum
        DirektionZeitraum
        ProgressionZeitraum
        AktuellesHoroskop
        SternenUhr
        SternenUhrZeitraum
        Fruchtbarkeitszyklus
        Mondkalender
        Jahresvorschau
        Relokation
        Harmonic
        Max
    End Enum

    ''' <summary>
    ''' Besides the computed position and speed, each entry keeps the WPF elements drawn for that
    ''' object, so a recalculation changes only the numbers, not these references.
    ''' </summary>
    Public Structure sPlanetStruct
        Dim Length As Single
        Dim Speed As Single
        Dim Azimut As Single
        Dim Height As Single
        Dim SymbObject As UCSymbol
        Dim SymbUnitline As Shapes.Path
        Dim SymbObjectAspektarium1 As UCSymbol
        Dim SymbObjectAspektarium2 As UCSymbol
    End Structure

    Public Structure sAspectStruct
        Dim AspectType As Integer
        Dim Orbis As Single
        Dim Applikativ As Boolean
        Dim GraphicObject As Shapes.Path
        Dim AspektariumObject As UCSymbol
    End Structure

    ''' <summary>
    ''' HoroskopType must be set before logging because HoroskopTypeStr reads it; with DateTime
    ''' still Nothing, a Harmonic chart is logged with factor 2.
    ''' </summary>
    Sub New(pHoroskopType As eHoroskopType)

        HoroskopType = pHoroskopType
        '*** Logfile
        mDebug.Logfile("clHoroskop\New", "---- new horoskope-type: " & HoroskopTypeStr, 2)

        ' ! Always initialize service when creating a horoscope
        mDBServiceHoroskop.InitService()

        ' Initialize and SetHoroskopTyp act on module-level state in mPlaneten, so constructing
        ' any horoscope, including the reference charts created in LoadFromDB, resets it for every
        ' instance.
        mPlaneten.Initialize()
        mPlaneten.SetHoroskopTyp(pHoroskopType)
        RefHoroskopList.Clear()

        ' Read again at the start of Calculate, so a parameter change takes effect on the next
        ' calculation.
        Zodiac = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDZodiac, mTierkreis.eZodiac.Tropical)

    End Sub

    ''' <summary>
    ''' Text comes from the type's text table; for a Harmonic chart with factor 5 the result is that
    ''' text followed by " H5". Assigning to the property has no effect.
    ''' </summary>
    Public Property HoroskopTypeStr As String
        Get
            Dim ftmp As String
            ftmp = mTexts.STxt(mTexts.eTxt.HoroskopType, HoroskopType)
            ' Add harmonicsfactor if horoscope is harmonic
            If HoroskopType = eHoroskopType.Harmonic Then
                ftmp &= " H" & HarmonicsFactor
            End If
            Return ftmp
        End Get
        Set(value As String)

        End Set
    End Property
    ''' <summary>
    ''' The factor lives in DateTime.Year; 2 is returned when no DateTime exists yet, and 0 for
    ''' every non-Harmonic type. The setter needs DateTime to exist for Harmonic charts.
    ''' </summary>
    Public Property HarmonicsFactor As Integer
        Get
            If HoroskopType = eHoroskopType.Harmonic Then
                If DateTime IsNot Nothing Then
                    Return DateTime.Year
                Else
                    Return 2
                    ' in newAspecto, there is a loop over the factors 2 to 12, in DiaHarmonic, there is a menu, where you set the new value
                End If
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If HoroskopType = eHoroskopType.Harmonic Then
                DateTime.Year = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Steps run in a fixed order: references first, then type-specific date or place fixing, then
    ''' planets, houses, special points, aspects and weighting, each stage reading the results of
    ''' the previous ones.
    ''' </summary>
    Public Function Calculate(Optional pAll As Boolean = False) As Integer

        Dim i As Integer

        mDebug.Logfile("clHoroskop\calculate", "---- Start", 2)

        ' *** read the ephemeridmode
        Zodiac = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDZodiac, mTierkreis.eZodiac.Tropical)
        ' Every reference is recalculated first because the branches below read their Planets,
        ' DateTime and OrtItem.
        For i = 0 To RefHoroskopList.Count - 1
            RefHoroskopList(i).RefHoroskop.calculate()
        Next

        '*** For Solar chart, get the time of revolution
        If HoroskopType = eHoroskopType.Solar Then

            ' Without a base chart the repair dialog lets the user choose one; if the list is
            ' still empty the calculation stops, otherwise the new relation is saved at once.
            If RefHoroskopList.Count = 0 Then
                mDebug.Logfile("clHoroskop\calculate", "No base horoscope for solar", 1)
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Solar_nobase), "clHoroskop.Calculate")
                Dim lDia As New DiaReparatur(Me)
                lDia.ShowDialog()
                If RefHoroskopList.Count = 0 Then Exit Function
                StoreToDB()
            End If

            ' Takes day and month from the base chart but keeps this chart's own year, then
            ' converts to a Julian day as the starting point.
            Dim lHorItem As sRefHoroskopItem = RefHoroskopList(0)
            DateTime.Day = lHorItem.RefHoroskop.DateTime.Day
            DateTime.Month = lHorItem.RefHoroskop.DateTime.Month
            DateTime.CalcJD()
            Dim lFound As Boolean = False

            ' Starts two days before the birthday and walks in half-day steps; the Sun moves about
            ' one degree a day, so each step changes the gap by roughly half a degree.
            Dim lJD As Double = DateTime.JD - 2
            Dim lLength As Double

            Dim lLengthDiff As Double
            Dim lIncrJD As Double = 0.5
            Dim lLoopCount As Double = 0
            Dim lLengthDiffOld As Double = 360

            Do While Not lFound
                lJD += lIncrJD


                lLength = mPlaneten.CalculateOnePlanet(mObjects.objID_Sonne, lJD, Me)

                ' Difference is target minus current, folded into -180..180; for example target
                ' 359.5 and current 0.3 give 359.2, folded to -0.8.
                lLengthDiff = lHorItem.RefHoroskop.Planets(mObjects.objID_Sonne).Length - lLength
                If lLengthDiff > 180 Then
                    lLengthDiff -= 360
                End If
                If lLengthDiff < -180 Then
                    lLengthDiff += 360
                End If

                ' Stops once the Sun is within 0.0001 degrees of the base chart's Sun.
                If Math.Abs(lLengthDiff) < 0.0001 Then
                    lFound = True

                Else
                    ' A growing gap means the target was passed, so the step reverses direction
                    ' and halves: 0.5, then -0.25, then 0.125 days, closing in from alternating
                    ' sides. The first pass compares against 360 and so never reverses.
                    If Math.Abs(lLengthDiff) > Math.Abs(lLengthDiffOld) Then
                        lIncrJD = -lIncrJD / 2
                    End If

                End If
                lLengthDiffOld = lLengthDiff
                lLoopCount += 1

            Loop
            ' The found Julian day becomes the chart time; CalcCaldat rebuilds the calendar fields
            ' from it.
            DateTime.JD = lJD
            DateTime.CalcCaldat()

            mDebug.Logfile("clHoroskop\calculate", "Solar loopcount: " & lLoopCount, 2)

        End If


        ' Lunar return: finds the moment within the chosen month when the Moon is back at the base
        ' chart's Moon longitude.
        If HoroskopType = eHoroskopType.Lunar Then
            ' do moonphase
            If RefHoroskopList.Count = 0 Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Lunar_nobase), "clHoroskop.Calculate")
                Dim lDia As New DiaReparatur(Me)
                lDia.ShowDialog()
                If RefHoroskopList.Count = 0 Then Exit Function
                StoreToDB()
            End If
            '*** set day to 0:00 UTC if another day is set in the lunarHoroskop
            Dim lCurYear As Integer = DateTime.Year
            ' The requested date is kept and the time reset to 00:00:00 so that calcLunarDate
            ' starts its search at the beginning of the day.
            Dim lCurMonth As Integer = DateTime.Month
            Dim lCurDay As Integer = DateTime.Day
            DateTime.Day = lCurDay
            DateTime.Hour = 0
            DateTime.Minute = 0
            DateTime.Second = 0

            calcLunarDate()
            ' check does DateTime.JD fits the asked month ============================
            Do Until DateTime.Month = lCurMonth Or lCurDay >= 29
                lCurDay += 2

                DateTime.Year = lCurYear
                DateTime.Month = lCurMonth
                DateTime.Day = lCurDay
                DateTime.Hour = 0
                DateTime.Minute = 0
                DateTime.Second = 0

                calcLunarDate()
            Loop

        End If

        '*** for Combin chart, calculate fix date, altitude and midpoint of altitude
        If HoroskopType = eHoroskopType.Combin Then
            Dim lLength As Single
            Dim lBreite As Single
            Dim lJD As Double

            For i = 0 To RefHoroskopList.Count - 1
                Dim lHorItem As sRefHoroskopItem = RefHoroskopList(i)
                lLength += lHorItem.RefHoroskop.OrtItem.Laenge
                lBreite += lHorItem.RefHoroskop.OrtItem.Breite
                lJD += lHorItem.RefHoroskop.DateTime.JD
            Next

            With OrtItem
                ' The place is marked as synthetic with OrtID -1 and Priority -1 and gets a
                ' generated name; the time zone offset is 0 because the averaged moment is already
                ' a Julian day.
                .OrtID = -1
                .Name = mTexts.STxt(mTexts.eTxt.HoroskopType, HoroskopType) & " " & mTexts.Txt(mTexts.eTxt.Location)
                .AltName = ""
                .Laenge = lLength / RefHoroskopList.Count
                .Breite = lBreite / RefHoroskopList.Count
                .CountryCode = ""
                .TimezoneOffset = 0
                .Priority = -1
                .Region = ""
            End With
            DateTime.JD = lJD / RefHoroskopList.Count
            DateTime.CalcCaldat()
        End If


        '*** for transit, direktion, progression (zeit)
        If HoroskopType = eHoroskopType.Transit Or HoroskopType = eHoroskopType.Progression Or HoroskopType = eHoroskopType.Direktion Then
            ' CheckHoroskop may open the repair dialog; when it reports the references unresolved,
            ' nothing is calculated.
            If Not CheckHoroskop("clHoroskop.Calculate") Then Exit Function
            ' A missing place or country is taken from the first reference chart.
            If OrtItem Is Nothing Or LandItem Is Nothing Then
                OrtItem = RefHoroskopList(0).RefHoroskop.OrtItem
                LandItem = RefHoroskopList(0).RefHoroskop.LandItem
            End If
        End If


        '*** Calculate planets and houses
        mPlaneten.CalculatePlanets(Me)
        ' Houses are calculated after the planets, and the special points below after both,
        ' because those points are derived from the positions already computed.
        mHouse.CalculateHouses(Me)
        '*** Calculate some special points
        For i = mObjects.objID_PointOfFortune To mObjects.objID_PointOFDeath
            ' Each point from PointOfFortune to PointOFDeath gets its longitude from
            ' GetHoroskopObject and an azimuth of -1 in place of a computed value.
            Planets(i).Length = mPlaneten.GetHoroskopObject(Me, i)
            Planets(i).Azimut = -1
        Next

        '*** Calculate aspects
        mAspekte.CalculateAspekts(Me)
        '*** Calculate gewichtung
        mGewichtung.RechneGewichtung(Me)

        mDebug.Logfile("clHoroskop\calculate", "---- Exit", 2)
    End Function
    ''' <summary>
    ''' Needs at least one reference chart. Searches from the current DateTime for the Moon reaching
    ''' the reference Moon's longitude, using the same fold-and-halve stepping as the solar search.
    ''' </summary>
    Private Sub calcLunarDate()
        Dim lHorItem As sRefHoroskopItem = RefHoroskopList(0)
        Dim lJD As Double
        Dim lLengthDiffOld As Double

        Dim lLunarLength As Double
        Dim lLengthDiff As Double
        Dim lIncrJD As Double
        Dim lLoopCount As Double
        Dim lFound As Boolean


        ' Converts the calendar fields set by the caller into the Julian day the search starts
        ' from.
        DateTime.CalcJD()
        lFound = False
        lJD = DateTime.JD
        ' The Moon moves about 13 degrees a day, so a half-day step shifts it by about 6.5 degrees
        ' before the first reversal.
        lIncrJD = 0.5
        lLoopCount = 0
        lLengthDiffOld = 360

        Do While Not lFound
            lJD += lIncrJD
            lLunarLength = mPlaneten.CalculateOnePlanet(mObjects.objID_Mond, lJD, Me)
            lLengthDiff = lHorItem.RefHoroskop.Planets(mObjects.objID_Mond).Length - lLunarLength
            If lLengthDiff > 180 Then
                lLengthDiff -= 360
            End If
            If lLengthDiff < -180 Then
                lLengthDiff += 360
            End If

            ' Besides the 0.0001 degree tolerance, the search also ends after more than 10000
            ' steps, leaving DateTime at the last Julian day tried.
            If Math.Abs(lLengthDiff) < 0.0001 Or lLoopCount > 10000 Then
                lFound = True
            Else
                If Math.Abs(lLengthDiff) > Math.Abs(lLengthDiffOld) Then
                    lIncrJD = -lIncrJD / 2
                End If
            End If
            lLengthDiffOld = lLengthDiff
            lLoopCount += 1
        Loop

        DateTime.JD = lJD
        DateTime.CalcCaldat()

        mDebug.Logfile("clHoroskop\calcLunarDate", "Lunar loopcount: " & lLoopCount, 2)

    End Sub
    ''' <summary>
    ''' Builds composite positions: starts from the first reference's positions and folds in every
    ''' further reference with mPlaneten.WinkelSymetrale.
    ''' </summary>
    Private Sub CalculateKomposit()

        ' for komposit charts: build the length of all bodys between all charts
        If RefHoroskopList(0).RefHoroskop.HouseSystem < 0 Then
            HouseSystem = -1
        End If

        ' The first reference's positions and speeds for objects 1 to maxObjectExtended are copied
        ' as the starting values.
        For i As Integer = 1 To mObjects.maxObjectExtended
            Planets(i).Length = RefHoroskopList(0).RefHoroskop.planets(i).length
            Planets(i).Speed = RefHoroskopList(0).RefHoroskop.planets(i).speed
        Next

        For k As Integer = 1 To RefHoroskopList.Count - 1
            For l As Integer = 0 To mObjects.maxObjectExtended
                Planets(l).Length = mPlaneten.WinkelSymetrale(Planets(l).Length, RefHoroskopList(k).RefHoroskop.Planets(l).Length)
                ' Speeds are averaged pairwise as each reference is folded in, so later charts
                ' weigh more: speeds 1, 1 and 2 give (1+1)/2 = 1, then (1+2)/2 = 1.5.
                Planets(l).Speed = (Planets(l).Speed + RefHoroskopList(k).RefHoroskop.planets(l).speed) / 2
            Next
            ' Set house system
            If RefHoroskopList(k).RefHoroskop.HouseSystem < 0 Then
                HouseSystem = -1
            End If
        Next
        ' Midheaven
        Houses(10) = Planets(mObjects.objID_MC).Length

    End Sub

    ''' <summary>
    ''' Writes the person, date-time and place records, then replaces the stored relations with one
    ''' ToRadix relation per reference. SternenUhr charts are not stored at all.
    ''' </summary>
    Public Sub StoreToDB(Optional pReplaceExisting As Boolean = False)

        Dim cProc As String = "clHoroskop\StoreToDB"
        Dim DBServiceResult As mDBServiceHoroskop.DBServiceResult
        ' ---- Write Person
        ' Fill the struct
        If HoroskopType <> eHoroskopType.SternenUhr Then
            Dim lPerson As New mDBServiceHoroskop.DBHoroskopPersonItem
            lPerson.Anrede = Anrede
            lPerson.FirstName = FirstName
            lPerson.LastName = LastName
            lPerson.HoroscopeType = HoroskopType
            lPerson.HouseSystem = HouseSystem
            lPerson.PersonId = PersonID
            lPerson.isDeleted = isDeleted
            lPerson.WebID = WebID
            lPerson.doSync = doSync
            ' Stamps the record with the current local time as its last data update.
            lPerson.LastHorDataUpdate = System.DateTime.Now

            ' Fill DateTime
            Dim lDatetime As New mDBServiceHoroskop.DBHoroskopDateTime
            lDatetime.PersonID = lPerson.PersonId
            lDatetime.Day = DateTime.Day
            lDatetime.Month = DateTime.Month
            lDatetime.Year = DateTime.Year
            lDatetime.Hour = DateTime.Hour
            lDatetime.Minute = DateTime.Minute
            lDatetime.Second = DateTime.Second
            ' BeforeChrist is only set when true; otherwise it keeps the record's default.
            If DateTime.vorChr Then lDatetime.BeforeChrist = 1
            ' -1 stands for the automatic calendar; LoadFromDB maps -1 back to AutoKalender.
            If DateTime.AutoKalender Then lDatetime.Calendar = -1 Else lDatetime.Calendar = DateTime.Kalender
            If DateTime.SommerzeitAutomatik Then lDatetime.DaylightSavingActive = 1 Else lDatetime.DaylightSavingActive = 0
            lDatetime.DaylightSaving = DateTime.Sommerzeit
            lDatetime.ProgressionDirection = DateTime.ProgressionRichtung

            ' Define birthplace
            Dim lPersonOrt As New mDBServiceHoroskop.DBHoroskopPersonOrt
            ' Combin and Synastrie charts have no place of their own, so an empty place record is
            ' written for them.
            If HoroskopType <> eHoroskopType.Combin And HoroskopType <> eHoroskopType.Synastrie Then
                lPersonOrt.OrtID = OrtItem.OrtID
                lPersonOrt.PersonID = lPerson.PersonId
                lPersonOrt.OrtName = OrtItem.Name
                lPersonOrt.CountryCode = OrtItem.CountryCode
                lPersonOrt.Latitude = OrtItem.Breite
                lPersonOrt.Longitude = OrtItem.Laenge
                lPersonOrt.TimezoneOffset = OrtItem.TimezoneOffset

                lPersonOrt.UseManualOffset = OrtItem.UseManualOffset
                lPersonOrt.ManualOffset = OrtItem.ManualOffset

            End If

            ' Write to DB

            Dim lID As Integer
            DBServiceResult = mDBServiceHoroskop.serviceHoroscopeWrite(lPerson, lDatetime, lPersonOrt, lID)
            ' Dupicate
            If DBServiceResult = mDBServiceHoroskop.DBServiceResult.Duplicate And pReplaceExisting Then
                lPerson.PersonId = lID
                DBServiceResult = mDBServiceHoroskop.serviceHoroscopeWrite(lPerson, lDatetime, lPersonOrt, lID)
            End If
            ' A failed write is logged and shown, but the method goes on to write relations and
            ' the last-used date.
            If DBServiceResult <> mDBServiceHoroskop.DBServiceResult.Success Then
                mDebug.Logfile(cProc, "Error saving chart data: " & DBServiceResult.ToString(), 0)
                MessageBox.Show("Error saving chart data: " & DBServiceResult.ToString(), cProc)
            End If
            ' If the function imports from webhoroscop
            PersonID = lPerson.PersonId

            ' Reset older relationships
            mDBServiceHoroskop.PPRelationDelete(lPerson.PersonId, -1, 1)

            For Each lHoroskopItem As sRefHoroskopItem In RefHoroskopList
                DBServiceResult = mDBServiceHoroskop.PPRelationWrite(mPPRelation.eRefHoroskopType.ToRadix, lPerson.PersonId, lHoroskopItem.RefHoroskop.PersonID, False)
                If DBServiceResult <> mDBServiceHoroskop.DBServiceResult.Success Then
                    mDebug.Logfile(cProc, "Error saving PPRelation data: " & DBServiceResult.ToString(), 0)
                    If mLicense.isDevelopmentVersion Then
                        MessageBox.Show("Error saving PPRelation data: " & DBServiceResult.ToString(), "clHoroskop.StoreToDB")
                    End If
                End If
            Next
            ' Set date LastUsed
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, PersonID, 0, mParameter.eParameterID.ParIDHor_LastUsed, System.DateTime.Now, False)

        End If
    End Sub
    ''' <summary>
    ''' Returns False when the person is not found or when a partner chart still lacks two
    ''' references after the repair dialog; otherwise fills every field, loads the references,
    ''' calculates and returns True.
    ''' </summary>
    Public Function LoadFromDB(pPersonID As Integer, Optional pSetLastUsedDate As Boolean = True) As Boolean
        ' Load horoscope from web
        Dim lPerson As New mDBServiceHoroskop.DBHoroskopPersonItem
        Dim lDateTime As New mDBServiceHoroskop.DBHoroskopDateTime
        Dim lPersonOrt As New mDBServiceHoroskop.DBHoroskopPersonOrt

        If Not mDBServiceHoroskop.serviceLoadHoroscope(pPersonID, lPerson, lDateTime, lPersonOrt) Then
            MessageBox.Show("Person not found PersonID=" & pPersonID, "clHoroskop.LoadFromDB")
            Return False
        End If

        ' The country, place and date objects are replaced by new ones, not filled in place, so
        ' objects handed out earlier keep the old values.
        LandItem = New mCountry.LandItem
        OrtItem = New mLocation.OrtItem

        ' ---- set lDateTime
        DateTime = New clDateTime
        With DateTime
            .Day = lDateTime.Day
            .Month = lDateTime.Month
            .Year = lDateTime.Year
            .Hour = lDateTime.Hour
            .Minute = lDateTime.Minute
            .Second = lDateTime.Second
            .vorChr = lDateTime.BeforeChrist = 1
            .AutoKalender = lDateTime.Calendar = -1
            .Kalender = lDateTime.Calendar
            .Sommerzeit = lDateTime.DaylightSaving
            .SommerzeitAutomatik = lDateTime.DaylightSavingActive = 1
            .ProgressionRichtung = lDateTime.ProgressionDirection
        End With
        ' Total offset is the manual offset when enabled, otherwise the place's time zone offset,
        ' plus daylight saving; for example zone offset 1 and Sommerzeit 1 give 2.
        If lPersonOrt.UseManualOffset <> 0 Then
            DateTime.OffsetTotal = lPersonOrt.ManualOffset
        Else
            DateTime.OffsetTotal = lPersonOrt.TimezoneOffset
        End If
        DateTime.OffsetTotal += DateTime.Sommerzeit


        ' Partner chart types have no place of their own, so an empty country code is only
        ' reported for other types, and only in development versions.
        If lPersonOrt.CountryCode.Length = 0 And lPerson.HoroscopeType <> eHoroskopType.Combin And lPerson.HoroscopeType <> eHoroskopType.Komposit And lPerson.HoroscopeType <> eHoroskopType.Synastrie Then
            If mLicense.isDevelopmentVersion Then
                MessageBox.Show("CountryCodeExt not filled; PersonID: " & pPersonID.ToString, "clHoroskop.LoadFromDB")
            End If
        End If
        ' Set PersonOrt
        With OrtItem
            .OrtID = lPersonOrt.OrtID
            .Name = lPersonOrt.OrtName
            .Laenge = lPersonOrt.Longitude
            .Breite = lPersonOrt.Latitude
            .CountryCode = lPersonOrt.CountryCode

            .TimezoneOffset = lPersonOrt.TimezoneOffset
            .UseManualOffset = lPersonOrt.UseManualOffset
            .ManualOffset = lPersonOrt.ManualOffset

        End With

        PersonID = pPersonID

        ' Import Person-Data: Entity, one-field-one-property
        Anrede = lPerson.Anrede
        FirstName = lPerson.FirstName
        LastName = lPerson.LastName
        HoroskopType = lPerson.HoroscopeType
        HouseSystem = lPerson.HouseSystem

        isDeleted = lPerson.isDeleted
        WebID = lPerson.WebID
        doSync = lPerson.doSync

        ' The country lookup fills LandItem; a failure is only reported in development versions
        ' and for non-partner types.
        If Not mCountry.CountryGetCode(lPersonOrt.CountryCode, LandItem) AndAlso HoroskopType <> eHoroskopType.Combin AndAlso HoroskopType <> eHoroskopType.Komposit AndAlso HoroskopType <> eHoroskopType.Synastrie Then
            If mLicense.isDevelopmentVersion Then
                MessageBox.Show("Country not found; CountryCode: " & lPersonOrt.CountryCode, "clHoroskop.LoadFromDB")
            End If
        End If

        ' ---- Persons referenced for this Horoskop
        ' ---- Load RefHoroskop
        Dim lPPRelations As Collection
        ' Only relations starting at this person with type ToRadix become references; each is
        ' loaded recursively without touching its last-used date, and that load runs its own
        ' Calculate.
        RefHoroskopList.Clear()
        mDBServiceHoroskop.GetPPRelation(pPersonID, lPPRelations, True, False)
        For Each lPPRelation As mPPRelation.DBHoroskopPPRelation In lPPRelations
            If lPPRelation.FromPersonID = pPersonID And lPPRelation.RelationType = mPPRelation.eRefHoroskopType.ToRadix Then
                Dim lHoroskopItem As New sRefHoroskopItem
                ' Constructing the reference chart runs the constructor, which resets the shared
                ' mPlaneten state.
                Dim lBaseHoroskop As New clHoroskop(eHoroskopType.unknown)
                If Not lBaseHoroskop.LoadFromDB(lPPRelation.ToPersonID, False) Then
                    MessageBox.Show(FirstName & " " & LastName & ": Reference horoscope not found ID=" & lPPRelation.ToPersonID, "clHoroskop.LoadFromDB")
                Else
                    lHoroskopItem.RefHoroskop = lBaseHoroskop
                    lHoroskopItem.RefHoroskopType = lPPRelation.RelationType
                    RefHoroskopList.Add(lHoroskopItem)
                End If
            End If
        Next
        ' No base horoscope found for Konposit or Synastrie
        If (HoroskopType = eHoroskopType.Combin Or HoroskopType = eHoroskopType.Komposit Or HoroskopType = eHoroskopType.Synastrie) AndAlso RefHoroskopList.Count < 2 Then
            MessageBox.Show(FirstName & " " & LastName & ": Base horoscope not found; a partner chart needs two base horoscope at least. Select base horoscopes")
            ' Select horoscope for editing
            Dim lDia As New DiaReparatur(Me)
            lDia.ShowDialog()
            ' Exiting here returns False and leaves the chart uncalculated.
            If RefHoroskopList.Count < 2 Then Exit Function

            ' Store new relationships to db
            StoreToDB()
        End If
        ' Set DatumOrt for komposit
        If HoroskopType = eHoroskopType.Komposit AndAlso OrtItem.OrtID = 0 Then
            mCountry.CloneLandItem(LandItem, RefHoroskopList(0).refhoroskop.landitem)
            mOrte.CloneOrtItem(OrtItem, RefHoroskopList(0).refhoroskop.ortitem)
        End If

        ' ---- Finish importing
        DateTime.CalcJD()
        Calculate()
        If pSetLastUsedDate Then
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, pPersonID, 0, mParameter.eParameterID.ParIDHor_LastUsed, System.DateTime.Now, False)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Entry type for the lunar-date ComboBox; ToString shows day and localized month name, for
    ''' example day 14 and month 3 as "14. March" in an English culture.
    ''' </summary>
    Public Class clLunarMonth
        Public JD As Double
        Public day As Integer
        Public month As Integer
        Public year As Integer
        Public Sub New()
            ' Nothing to do
        End Sub
        Public Overrides Function ToString() As String
            Return day.ToString & ". " & Globalization.DateTimeFormatInfo.CurrentInfo.GetMonthName(month)
        End Function
    End Class
    ''' <summary>
    ''' Side effect: sets the shared mPlaneten chart type to this chart's type. AC and MC count as
    ''' active only when HouseSystem is 0 or greater; every other object follows mPlaneten.IsActive.
    ''' </summary>
    Public Function HoroskopPlanetActive(pPlanetID As Integer) As Boolean
        mPlaneten.SetHoroskopTyp(HoroskopType)
        If pPlanetID = mObjects.objID_AC Or pPlanetID = mObjects.objID_MC Then
            ' AC or MC -> depends on housesystem
            If HouseSystem >= 0 Then Return True Else Return False
        Else
            If mPlaneten.IsActive(pPlanetID) Then Return True Else Return False
        End If

    End Function
    ''' <summary>
    ''' Same rule as the overload above, but checked against the given type; AC and MC still depend
    ''' on this instance's HouseSystem.
    ''' </summary>
    Public Function HoroskopPlanetActive(pPlanetID As Integer, pHoroskopType As eHoroskopType) As Boolean
        mPlaneten.SetHoroskopTyp(pHoroskopType)
        If pPlanetID = mObjects.objID_AC Or pPlanetID = mObjects.objID_MC Then
            ' AC or MC -> depends on housesystem
            If HouseSystem >= 0 Then Return True Else Return False
        Else
            If mPlaneten.IsActive(pPlanetID, pHoroskopType) Then Return True Else Return False
        End If
    End Function

    ''' <summary>
    ''' Adds one Label per chart type value 1 to 15, with the enum value in Tag, then appends
    ''' Harmonic last; pOnlyDB limits the list to values 1 to 9 (Radix to Progression).
    ''' </summary>
    Public Shared Sub HoroskopartFillCombo(pCombo As ComboBox, Optional pOnlyDB As Boolean = False, Optional pHoroskopType As Integer = eHoroskopType.Radix)
        pCombo.Items.Clear()
        Dim lLabel As Label


        For i As Integer = 1 To 15
            ' for stars
            If Not pOnlyDB Or i <= 9 Then
                lLabel = New Label
                lLabel.Padding = New Thickness(0)
                lLabel.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, i)
                lLabel.Tag = i
                pCombo.Items.Add(lLabel)
            End If
        Next
        ' Because the items start at value 1 and run without gaps, the item index is the type
        ' value minus 1; Harmonic, added last, is selected separately below.
        pCombo.SelectedIndex = pHoroskopType - 1

        lLabel = New Label
        lLabel.Padding = New Thickness(0)
        lLabel.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, eHoroskopType.Harmonic)
        lLabel.Tag = eHoroskopType.Harmonic
        pCombo.Items.Add(lLabel)
        If pHoroskopType = eHoroskopType.Harmonic Then
            pCombo.SelectedIndex = pCombo.Items.Count - 1
        End If

    End Sub

    ''' <summary>
    ''' pReset clears the list first, even when the new chart is then rejected. Every added item
    ''' gets type ToRadix.
    ''' </summary>
    Public Sub AddSubHoroskop(pHoroskop As clHoroskop, Optional pReset As Boolean = False)
        If pReset Then
            RefHoroskopList.Clear()
        End If

        ' These types accept a single reference; a second one is refused with a message.
        If HoroskopType = eHoroskopType.Solar Or HoroskopType = eHoroskopType.Lunar Or HoroskopType = eHoroskopType.Transit Or HoroskopType = eHoroskopType.Direktion Or HoroskopType = eHoroskopType.Progression _
                Or HoroskopType = eHoroskopType.TransiteZeitraum Or HoroskopType = eHoroskopType.DirektionZeitraum Or HoroskopType = eHoroskopType.ProgressionZeitraum Or HoroskopType = eHoroskopType.Relokation Or HoroskopType = eHoroskopType.Harmonic Then
            ' these charts needs only one base horoscope
            If RefHoroskopList.Count > 0 Then
                MessageBox.Show("Solar, Transites: there is already a base horoscope selected", "clHoroskop.AddSubHoroskop")
                Return
            End If
            Dim lHoroskopItem As New sRefHoroskopItem
            lHoroskopItem.RefHoroskopType = mPPRelation.eRefHoroskopType.ToRadix
            lHoroskopItem.RefHoroskop = pHoroskop
            RefHoroskopList.Add(lHoroskopItem)
            Return
        End If
        ' Synastrie accepts at most two references.
        If HoroskopType = eHoroskopType.Synastrie Then
            ' These charts needs only two
            If RefHoroskopList.Count > 1 Then
                MessageBox.Show("Synastry, there are already two base horoscopes selected", "clHoroskop.AddSubHoroskop")
                Return
            End If
            Dim lHoroskopItem As New sRefHoroskopItem
            lHoroskopItem.RefHoroskopType = mPPRelation.eRefHoroskopType.ToRadix
            lHoroskopItem.RefHoroskop = pHoroskop
            RefHoroskopList.Add(lHoroskopItem)
            Return
        End If
        ' Combin and Komposit accept any number of references.
        If HoroskopType = eHoroskopType.Combin Or HoroskopType = eHoroskopType.Komposit Then
            Dim lHoroskopItem As New sRefHoroskopItem
            lHoroskopItem.RefHoroskopType = mPPRelation.eRefHoroskopType.ToRadix
            lHoroskopItem.RefHoroskop = pHoroskop
            RefHoroskopList.Add(lHoroskopItem)
            Return
        End If
        ' Any other type, including Radix, gets no reference and only a message.
        MessageBox.Show("base horoscopes not defined for this chart type: " & HoroskopType.ToString(), "clHoroskop.AddSubHoroskop")
    End Sub

    ''' <summary>
    ''' Returns False only when the repair dialog leaves the requirement unmet; the chart is stored
    ''' after each successful repair. Types not listed always pass.
    ''' </summary>
    Public Function CheckHoroskop(pCaller As String) As Boolean

        Dim lDia As DiaReparatur

        ' Starting from False means every Exit Function below returns False.
        CheckHoroskop = False

        If HoroskopType = eHoroskopType.Solar Or HoroskopType = eHoroskopType.Transit Or HoroskopType = eHoroskopType.Progression Or HoroskopType = eHoroskopType.Direktion Then
            If RefHoroskopList.Count <> 1 Then
                MessageBox.Show("A " & HoroskopType.ToString & " chart needs a base horoscope. Please select one in the following dialog.")
                lDia = New DiaReparatur(Me)
                lDia.ShowDialog()
                ' The single-reference types need exactly one reference before the dialog, but
                ' after it only an empty list fails.
                If RefHoroskopList.Count = 0 Then Exit Function

                StoreToDB()
            End If
        ElseIf HoroskopType = eHoroskopType.Synastrie Then
            ' Synastrie
            If RefHoroskopList.Count <> 2 Then
                MessageBox.Show("A " & HoroskopType.ToString & " chart needs two base horoscopes. Please select two in the following dialog.")
                lDia = New DiaReparatur(Me)
                lDia.ShowDialog()
                If RefHoroskopList.Count <> 2 Then Exit Function
                StoreToDB()
            End If
        ElseIf HoroskopType = eHoroskopType.Combin Or HoroskopType = eHoroskopType.Komposit Then
            If RefHoroskopList.Count < 2 Then
                MessageBox.Show("A " & HoroskopType.ToString & " chart needs two base horoscopes at least. Please select them in the following dialog.")
                lDia = New DiaReparatur(Me)
                lDia.ShowDialog()
                If RefHoroskopList.Count < 2 Then Exit Function
                StoreToDB()
            End If
        End If

        CheckHoroskop = True

    End Function
    ''' <summary>
    ''' Stores the index of the last reference whose PersonID matches; with no match the index stays
    ''' 0.
    ''' </summary>
    Public Sub SetReferenzHoroskopForAspektwiederholung(RefHoroskopID As Integer)
        Dim lRefHoroskopItem As sRefHoroskopItem
        RefHoroskopIndexForAspektwiederholung = 0
        For i As Integer = 0 To RefHoroskopList.Count - 1
            lRefHoroskopItem = RefHoroskopList(i)
            If lRefHoroskopItem.RefHoroskop.PersonID = RefHoroskopID Then RefHoroskopIndexForAspektwiederholung = i
        Next
    End Sub

    ''' <summary>
    ''' For Lunar charts, lists every lunar return within the chart's year and returns the index of
    ''' the one matching the current date (0 if none). Other types get Nothing, which is 0 for an
    ''' Integer.
    ''' </summary>
    Public Function fillLunarDateCombobox(ByRef pBox As ComboBox) As Integer
        '  --- find selected DateTime
        ' returns the index of selected date

        If HoroskopType <> eHoroskopType.Lunar Then Return Nothing
        ' get DateTime for base horoscope
        Dim lOldDate As New clDateTime
        ' Keeps a copy of the current date so the matching return can be found after DateTime has
        ' been moved through the year.
        DateTime.CloneItem(lOldDate)
        pBox.Items.Clear()

        ' The search starts at 1 January, 00:00:00, of the chart's year.
        DateTime.Month = 1
        DateTime.Day = 1
        DateTime.Hour = 0
        DateTime.Minute = 0
        DateTime.Second = 0
        ' Loop to new moon is calculated in 'calcLunarDate' by adding one month to DateTime.JD
        ' -> loop over every year

        Dim lYear As Integer = DateTime.Year
        Dim lSelected As Integer = 0
        ' Each pass finds the next return, lists it while it falls in the chart's year, then jumps
        ' 27.322 days, close to the Moon's return period to the same longitude, so the next search
        ' starts just before the following return.
        Do While DateTime.Year <= lYear
            calcLunarDate()
            If DateTime.Year = lYear Then
                Dim lLunarMonth As New clLunarMonth
                lLunarMonth.JD = DateTime.JD
                lLunarMonth.day = DateTime.Day
                lLunarMonth.month = DateTime.Month
                lLunarMonth.year = DateTime.Year
                pBox.Items.Add(lLunarMonth)
                If lLunarMonth.year = lOldDate.Year And lLunarMonth.month = lOldDate.Month And lLunarMonth.day = lOldDate.Day Then
                    lSelected = pBox.Items.IndexOf(lLunarMonth)
                End If
            End If
            DateTime.JD += 27.322
            DateTime.CalcCaldat()
        Loop
        ' The first entry is selected in the box; the matching index is only returned for the
        ' caller to apply. DateTime is left at the last searched date, past the chart's year.
        pBox.SelectedIndex = 0

        Return lSelected

    End Function

    ''' <summary>
    ''' True for the four period types: transit, direction, progression and star-clock periods.
    ''' </summary>
    Public Function isZeitraumHoroskop() As Boolean
        If HoroskopType = eHoroskopType.TransiteZeitraum Or HoroskopType = eHoroskopType.DirektionZeitraum Or HoroskopType = eHoroskopType.ProgressionZeitraum Or HoroskopType = eHoroskopType.SternenUhrZeitraum Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
