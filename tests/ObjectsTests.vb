Imports Xunit

Public Class ObjectsTests

    ' The ranges and orders that loops, array sizes and Case labels all over the program rely on.
    <Fact>
    Public Sub ObjectIDs_FormTheRangesTheCallersLoopOver()
        Assert.Equal(1, mObjects.objID_Sonne)
        Assert.Equal(10, mObjects.objID_Pluto - mObjects.objID_Sonne + 1)
        Assert.Equal(mObjects.objID_Pluto, mObjects.getObjectID("P_PLUTO"))
        ' AC..IC are exactly the four angles, and Sun..Chiron includes AC and MC.
        Assert.Equal({mObjects.objID_AC, mObjects.objID_MC, mObjects.objID_DC, mObjects.objID_IC},
                     Enumerable.Range(mObjects.objID_AC, 4).ToArray())
        Assert.InRange(mObjects.objID_MC, mObjects.getObjectID("P_SUN"), mObjects.getObjectID("S_CHIRON"))
        ' Planetoids: one contiguous block holding Chiron and Pholus..Chariklo, each with its own
        ' ephemeris file number inside mEphemeriden's flag array; other objects have none.
        Assert.InRange(mObjects.getObjectID("S_PHOLUS"), mObjects.objID_PlanetoidMin, mObjects.objID_PlanetoidMax)
        Assert.InRange(mObjects.getObjectID("S_CHARIKLO"), mObjects.objID_PlanetoidMin, mObjects.objID_PlanetoidMax)
        For id As Integer = 1 To mObjects.maxObjectExtended
            Dim n As Integer = mObjects.EphemeridenFileID(id)
            If id >= mObjects.objID_PlanetoidMin And id <= mObjects.objID_PlanetoidMax Then
                Assert.InRange(n, 1, mObjects.maxObjectExtended)
            Else
                Assert.Equal(0, n)
            End If
        Next
        ' Version-1 IDs 1001..1007 become objID_PointOfFortune + 0..6.
        Assert.Equal({mObjects.objID_PointOfFortune, mObjects.objID_PointOfOccupation, mObjects.objID_PointOfLove,
                      mObjects.objID_PointOfFather, mObjects.objID_PointOfMother, mObjects.objID_PointOFDeath,
                      mObjects.objID_GalacticCenter},
                     Enumerable.Range(mObjects.objID_PointOfFortune, 7).ToArray())
        Assert.True(mObjects.objID_GalacticCenter < mObjects.objID_House1)
        Assert.Equal(mObjects.objID_House1 + 11, mObjects.getObjectID("H_12"))
        Assert.Equal(mObjects.objID_Vollmond + 1, mObjects.objID_Neumond)
        Assert.True(mObjects.objID_Entfernung <= mObjects.maxObjectExtended)
        Assert.InRange(mObjects.maxObjectExtendedPlanets, 1, mObjects.maxObjectExtendedPlanetsArabic)
        Assert.InRange(mObjects.maxObjectExtendedPlanetsArabic, 1, mObjects.maxObjectExtended)
        ' Composites average every object up to here and then read the cusps from H_1..H_12.
        Assert.InRange(mObjects.maxObjectExtendedCalculate, mObjects.objID_House1 + 11, mObjects.maxObjectExtended)
    End Sub

    ' Glyph numbers of UCSymbol and the codes of PlanetHoroscoptypeConfig.csv.
    <Fact>
    Public Sub GlyphsAndCodes_MatchUCSymbolAndRoundTrip()
        Dim glyph As New Dictionary(Of String, Integer) From {
            {"P_SUN", 1}, {"P_MOON", 2}, {"P_MERCURY", 3}, {"P_VENUS", 4}, {"P_MARS", 5}, {"P_JUPITER", 6},
            {"P_SATURN", 7}, {"P_URANUS", 8}, {"P_NEPTUNE", 9}, {"P_PLUTO", 10}, {"M_MOONNODEASC", 11},
            {"S_CHIRON", 12}, {"M_LILITH", 13}, {"M_MOONNODEDES", 14}, {"H_AC", 15}, {"H_MC", 16},
            {"E_ECLIPSE", 17}, {"E_FULLMOON", 18}, {"E_NEWMOON", 19}, {"E_DISTANCE", 20},
            {"S_PHOLUS", 21}, {"S_NESSUS", 22}, {"S_CERES", 23}, {"S_PALLAS", 24}, {"S_JUNO", 25},
            {"S_VESTA", 26}, {"S_CHARIKLO", 27}, {"S_ERIS", 28}, {"S_MAKEMAKE", 29}, {"S_HAUMEA", 30},
            {"S_SEDNA", 31}, {"S_QUAOAR", 32}, {"H_DC", 33}, {"H_IC", 34}, {"A_FORTUNE", 91},
            {"A_OCCUPATION", 92}, {"A_LOVE", 93}, {"A_FATHER", 94}, {"A_MOTHER", 95}, {"A_DEATH", 96},
            {"X_GALACTICCENTER", 97}}
        For Each kv In glyph
            Assert.Equal(kv.Value, mObjects.Ext2GraphicID(mObjects.getObjectID(kv.Key)))
        Next
        ' The glyph of an eclipse mark is id - objID_Vollmond + 18 (UCTimePeriod).
        Assert.Equal(19, mObjects.Ext2GraphicID(mObjects.objID_Neumond))

        For id As Integer = 1 To mObjects.maxObjectExtended
            Assert.Equal(id, mObjects.getObjectID(mObjects.getObjectCode(id)))
        Next
        Assert.True(mObjects.getObjectID("S_UNKNOWN") <= 0)
    End Sub

    ' Numbering of config version 1: old 1..14 are the rows of the printed planet table.
    <Fact>
    Public Sub OldNumbering_MapsToObjectIDsAndBack()
        Dim rows As Integer() = Enumerable.Range(1, 14).Select(Function(o) mObjects.old2ExtID(o)).ToArray()
        Assert.Equal(Enumerable.Range(1, 10), rows.Take(10))
        Assert.Equal({mObjects.objID_AscendingMoonnode, mObjects.objID_Chiron, mObjects.objID_Lilith, mObjects.objID_DescendingMoonnode},
                     rows.Skip(10).ToArray())
        Assert.Equal(2, mObjects.ExtID2old(mObjects.objID_Mond))
        Assert.Equal(mObjects.getObjectID("S_PHOLUS"), mObjects.old2ExtID(21))
        ' mPlaneten passes objID_PointOfFortune + 0..6 through old2ExtID.
        For id As Integer = mObjects.objID_PointOfFortune To mObjects.objID_GalacticCenter
            Assert.Equal(id, mObjects.old2ExtID(id))
        Next
        For id As Integer = 1 To mObjects.maxObjectExtended
            If mObjects.ExtID2old(id) > 0 Then Assert.Equal(id, mObjects.old2ExtID(mObjects.ExtID2old(id)))
        Next
    End Sub

    ' The system-1 scores of mEnergieBeziehung (0 where a table gives none). Energies 2 (Taurus)
    ' with 3 (Gemini) and with 6 (Virgo) are scored for a trine (aspect ID 3) like their row.
    <Fact>
    Public Sub EnergyRelationTables_HoldOnlyTheScoreSteps()
        Dim m As Type = GetType(mObjects).Assembly.GetType("Aquarius3.mEnergieBeziehung")
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        m.GetMethod("Init", flags).Invoke(Nothing, Nothing)
        For Each table As String In {"PlanetZeichen", "PlanetHaus", "Haus", "Herrscher", "Aspekt"}
            For Each v As Integer In CType(m.GetField(table, flags).GetValue(Nothing), Array)
                Assert.Contains(v, {0, 25, 40, 50, 60, 75, 85, 100})
            Next
        Next
        Dim aspekt As Array = m.GetField("Aspekt", flags).GetValue(Nothing)
        Assert.Equal(60, aspekt.GetValue(1, 2, 2))
        Assert.Equal(60, aspekt.GetValue(1, 5, 2))
    End Sub

    ' Placidus chart of 1990-06-15 10:30 UT at Vienna (48.2083 N, 16.3731 E): local
    ' sidereal time 77.3230 deg; MC, ASC and cusps from the spherical-astronomy formulas with the
    ' obliquity of date 23.4405 deg.
    <Fact>
    Public Sub Placidus_GivesTheCuspsOfAKnownChart()
        Const lst As Double = 77.3230193
        Const lat As Double = 48.2083
        Dim T As Double = (2448057.9375 - 2415020.5) / 36525
        Dim mc As Double = mHouse.pl_MC(lst)
        Assert.InRange(mc, 78.3393 - 0.1, 78.3393 + 0.1)
        Assert.InRange(mHouse.pl_AC(lst, lat, mc), 170.7002 - 0.1, 170.7002 + 0.1)
        Assert.InRange(mHouse.HousePl(T, lst, 30, 3, lat, False), 114.0541 - 0.1, 114.0541 + 0.1)
        Assert.InRange(mHouse.HousePl(T, lst, 60, 1.5, lat, False), 145.1399 - 0.1, 145.1399 + 0.1)
        Assert.InRange(mHouse.HousePl(T, lst, 120, 1.5, lat, True), 194.2446 - 0.1, 194.2446 + 0.1)
        Assert.InRange(mHouse.HousePl(T, lst, 150, 3, lat, True), 223.5781 - 0.1, 223.5781 + 0.1)
    End Sub

End Class
