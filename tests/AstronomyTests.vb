Imports System.Reflection
Imports Xunit

Public Class AstronomyTests

    ''' <summary>Julian centuries since J2000 for a Julian day (TT), as mPlaneten computes them.</summary>
    Private Shared Function T(jd As Double) As Double
        Return (jd - 2451545.0) / 36525.0
    End Function

    ''' <summary>Difference of two longitudes in degrees, folded into -180..180.</summary>
    Private Shared Function Diff(a As Double, b As Double) As Double
        Return (a - b + 540.0) Mod 360.0 - 180.0
    End Function

    ''' <summary>
    ''' Geocentric longitude of a planet (GEOCEN number) the way mPlaneten.CalculatePlanets gets
    ''' it: SUN200, the planet's series, GEOCEN in mode 2 and Polar.
    ''' </summary>
    Private Shared Function GeoLength(planet As Integer, jd As Double) As Double
        Dim ls, bs, rs, lp, bp, rp As Double
        Dim xp, yp, zp, xs, ys, zs, x, y, z, delta, dist, lat, lon As Double
        mSun200.SUN200(T(jd), ls, bs, rs)
        Select Case planet
            Case 1 : mMer200.MER200(T(jd), lp, bp, rp)
            Case 2 : mVen200.VEN200(T(jd), lp, bp, rp)
            Case 4 : mMar200.MAR200(T(jd), lp, bp, rp)
            Case 5 : mJup200.JUP200(T(jd), lp, bp, rp)
            Case 6 : mSat200.SAT200(T(jd), lp, bp, rp)
            Case 7 : mUra200.URA200(T(jd), lp, bp, rp)
            Case 8 : mNep200.NEP200(T(jd), lp, bp, rp)
            Case 9 : mPlu200.PLU200(T(jd), lp, bp, rp)
        End Select
        mGeocen.GEOCEN(T(jd), lp, bp, rp, ls, bs, rs, planet, 2, xp, yp, zp, xs, ys, zs, x, y, z, delta)
        mMyMath.Polar(x, y, z, dist, lat, lon)
        Return lon
    End Function

    ' Reference positions: heliocentric ecliptic coordinates, mean equinox of date, from a
    ' published VSOP87-based ephemeris.
    <Fact>
    Public Sub URA200_GivesUranusHeliocentricPosition()
        Dim l, b, r As Double
        mUra200.URA200(T(2451545.0), l, b, r)      ' 2000-01-01 12:00 TT
        Assert.InRange(l, 316.4187 - 0.01, 316.4187 + 0.01)
        Assert.InRange(b, -0.6848 - 0.01, -0.6848 + 0.01)
        Assert.InRange(r, 19.924 - 0.001, 19.924 + 0.001)
        mUra200.URA200(T(2460476.5), l, b, r)      ' 2024-06-15 00:00 TT
        Assert.InRange(l, 53.4805 - 0.01, 53.4805 + 0.01)
        Assert.InRange(b, -0.2727 - 0.01, -0.2727 + 0.01)
        Assert.InRange(r, 19.5866 - 0.001, 19.5866 + 0.001)
    End Sub

    ' Geometric longitude of the Sun, mean equinox of date: PyEphem 4.1 (astrometric position,
    ' equinox of date; times converted to UT with PyEphem's delta T).
    <Fact>
    Public Sub SUN200_GivesGeocentricSunLongitude()
        Dim cases = {({2433282.5, 280.0112}), ({2451545.0, 280.3778}), ({2460476.5, 84.4043})}
        For Each c In cases
            Dim l, b, r As Double
            mSun200.SUN200(T(c(0)), l, b, r)
            Assert.InRange(Diff(l, c(1)), -0.005, 0.005)
        Next
        Dim l0, b0, r0 As Double
        mSun200.SUN200(T(2451545.0), l0, b0, r0)
        Assert.InRange(r0, 0.98333 - 0.00001, 0.98333 + 0.00001)    ' PyEphem earth_distance
    End Sub

    ' Geocentric longitude of the planets through SUN200, the planet's series, GEOCEN (mode 2:
    ' light time and aberration) and Polar. Reference: PyEphem 4.1 astrometric geocentric
    ' position on the ecliptic and mean equinox of date, plus the annual aberration
    ' -20.496" cos(Sun - planet) / cos(latitude), i.e. the apparent place without nutation that
    ' mode 2 gives. Dates in TT: 1950-01-01 0h, 2000-01-01 12h, 2024-06-15 0h.
    <Fact>
    Public Sub Planets_GeocentricLongitudeThroughGeocenAndPolar()
        Dim planets = {1, 2, 4, 5, 6, 7, 8, 9}
        Dim jds = {2433282.5, 2451545.0, 2460476.5}
        Dim expected = {
            ({299.4479, 316.9803, 182.2119, 306.5062, 169.4383, 92.6835, 197.2669, 137.7992}),
            ({271.8921, 241.5689, 327.9667, 25.2569, 40.3995, 314.8132, 303.1971, 251.4577}),
            ({84.7843, 87.2184, 34.301, 64.654, 349.2473, 54.9359, 359.851, 301.6952})}
        For d = 0 To jds.Length - 1
            For p = 0 To planets.Length - 1
                Dim l = GeoLength(planets(p), jds(d))
                Assert.True(Math.Abs(Diff(l, expected(d)(p))) < 0.005,
                            $"planet {planets(p)} at JD {jds(d)}: {l} instead of {expected(d)(p)}")
            Next
        Next
    End Sub

    ' Geometric longitude of the Moon, mean equinox of date. 1992-04-12 0h TT: Meeus,
    ' Astronomical Algorithms, example 47.a (lambda 133.162655, beta -3.229126, 368409.7 km);
    ' the others: PyEphem 4.1 astrometric position, equinox of date.
    <Fact>
    Public Sub MOON_GivesGeocentricMoonPosition()
        Dim l, b, r As Double
        mMoon.MOON(T(2448724.5), l, b, r)
        Assert.InRange(Diff(l, 133.162655), -0.001, 0.001)
        Assert.InRange(b, -3.229126 - 0.001, -3.229126 + 0.001)
        Assert.InRange(r, 368409.7 / 6378.14 - 0.01, 368409.7 / 6378.14 + 0.01)  ' Earth radii
        Dim cases = {({2433282.5, 61.4123}), ({2451545.0, 223.3187}), ({2460476.5, 182.8439})}
        For Each c In cases
            mMoon.MOON(T(c(0)), l, b, r)
            Assert.InRange(Diff(l, c(1)), -0.01, 0.01)
        Next
    End Sub

    ' Greenwich mean sidereal time 1987-04-10 0h UT = 13h10m46.3668s and 19h21m UT =
    ' 128.7378734 deg (Meeus, Astronomical Algorithms, examples 12.a and 12.b); the program
    ' stores east longitudes negative, so 11.5 E adds 11.5/15 h.
    <Fact>
    Public Sub LMST_GivesLocalMeanSiderealTime()
        Assert.InRange(mMyMath.LMST(46895.0, 0), 13.1795463 - 0.00001, 13.1795463 + 0.00001)
        Assert.InRange(mMyMath.LMST(46895.80625, 0), 8.5825249 - 0.00001, 8.5825249 + 0.00001)
        Assert.InRange(mMyMath.LMST(46895.80625, -11.5), 9.3491916 - 0.00001, 9.3491916 + 0.00001)
    End Sub

    ' Mean ascending node 11.2531 deg at JDE 2446895.5 (Meeus, example 22.a) and 125.0445 deg at
    ' J2000, moving back once in 6798.4 days (18.61 years); mean Lilith (lunar apogee) at J2000 =
    ' mean perigee 83.3532 deg + 180, once round in 8.85 years (ELP-2000/82 mean elements).
    <Fact>
    Public Sub MeanNodeAndLilith_MatchMeanLunarElements()
        Dim l, r, b, speed As Double
        mMyMath2.Calc_mean_Node(2446895.5, l, r, b, speed)
        Assert.InRange(l, 11.2531 - 0.0002, 11.2531 + 0.0002)
        mMyMath2.Calc_mean_Node(2451545.0, l, r, b, speed)
        Assert.InRange(l, 125.0445 - 0.0002, 125.0445 + 0.0002)
        Assert.InRange(speed, -0.042 * 360.0 / 6798.4 - 0.000001, -0.042 * 360.0 / 6798.4 + 0.000001)
        mMyMath2.Calc_Lilith(2451545.0, l, r, b, speed)
        Assert.InRange(l, 263.3532 - 0.0002, 263.3532 + 0.0002)
        Assert.InRange(speed, 0.042 * 360.0 / (8.85 * 365.25) - 0.00001, 0.042 * 360.0 / (8.85 * 365.25) + 0.00001)
    End Sub

    ''' <summary>Rows of a shipped ephemeris file (program folder), split at ";" as its reader does.</summary>
    Private Shared Function EphRows(name As String) As List(Of String())
        Dim rows As New List(Of String())
        For Each line In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)).Skip(1)
            rows.Add(line.Replace(",", ".").Split(";"c))
        Next
        Return rows
    End Function

    ' Chiron and Ceres in 1950 and 2035, far from the elements' epoch (2022): heliocentric
    ' geometric longitude and latitude, mean equinox of date, from the Swiss Ephemeris asteroid file
    ' seas_18.se1 (libswe 2.10, Debian package swe-basic-data; JPL-based). The files hold J2000
    ' coordinates every 20 days; they are interpolated and precessed as mEphemeriden.getAsteroid
    ' and LoadEphemerides do.
    <Fact>
    Public Sub PlanetoidEphemeris_GivesChironAndCeresPositionOfDate()
        For Each c In {({"S_CHIRON", 2433447.5, 258.8085, 5.3233}), ({"S_CHIRON", 2464401.5, 65.6328, -4.0714}),
                       ({"S_CERES", 2433447.5, 255.0302, 1.0629}), ({"S_CERES", 2464401.5, 27.0522, -8.5313})}
            Dim jd = CDbl(c(1))
            Dim rows = EphRows("Ephemerides_" & mObjects.EphemeridenFileID(mObjects.getObjectID(c(0))) & ".csv")
            Dim i = rows.FindIndex(Function(r) CDbl(r(3)) > jd) - 1
            Dim f = (jd - CDbl(rows(i)(3))) / 20.0
            Dim lon, lat, dist, x, y, z As Double
            Dim a(3, 3) As Double
            mMyMath.CART(CDbl(rows(i)(4)), CDbl(rows(i)(6)) + (CDbl(rows(i + 1)(6)) - CDbl(rows(i)(6))) * f,
                         CDbl(rows(i)(5)) + (CDbl(rows(i + 1)(5)) - CDbl(rows(i)(5))) * f, x, y, z)
            mMyMath.PMATECL(0, T(jd), a)
            mMyMath.PRECART(a, x, y, z)
            mMyMath.Polar(x, y, z, dist, lat, lon)
            Assert.InRange(Diff(lon, CDbl(c(2))), -0.02, 0.02)
            Assert.InRange(lat, CDbl(c(3)) - 0.01, CDbl(c(3)) + 0.01)
        Next
    End Sub

    ' Ephemerides_Moon.csv: the true node of the osculating lunar orbit agrees with the true node
    ' series of Mondknoten, and both apogees stay in their known bands around the mean apogee
    ' (osculating within 30 deg, interpolated within about 5 deg), near both ends of the file
    ' (1930-2040).
    <Fact>
    Public Sub MoonEphemeris_NodeAndApogeesAgreeWithLunarTheory()
        Dim rows = EphRows("Ephemerides_Moon.csv")
        For Each d In {"19300315", "20401015"}
            Dim r = rows.First(Function(x) x(0) = d)
            Dim jd = CDbl(r(1)), node, speed, lil, dist, lat As Double
            mMyMath2.Mondknoten(T(jd), node, speed)
            mMyMath2.Calc_Lilith(jd, lil, dist, lat, speed)
            Assert.InRange(Diff(CDbl(r(6).Replace("r", "")), node), -0.3, 0.3)
            Assert.InRange(Diff(CDbl(r(3).Replace("r", "")), lil), -31.0, 31.0)
            Assert.InRange(Diff(CDbl(r(4).Replace("r", "")), lil), -6.0, 6.0)
        Next
    End Sub

    ' The aspect loop of clTransitList gives a retrograde planet's second exact pass of the same
    ' aspect an entry of its own; the merge of duplicates keeps it and joins only the piece
    ' without an exact time (back in orb after one step out) to the pass before it.
    <Fact>
    Public Sub TransitList_KeepsEachExactPassOfAnAspect()
        Dim list As New clTransitList(100, 300, Nothing)
        Dim entries = CType(GetType(clTransitList).GetField("_TraList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(list), List(Of clTransitList.TrListElement))
        For Each e In {({100.0, 180.0, 150.0}), ({180.0, 260.0, 210.0}), ({262.0, 300.0, 0.0})}
            entries.Add(New clTransitList.TrListElement(clTransitList.eElementType.Aspekt) With {.Planet1ID = 9, .Planet2ID = 1, .ValueID = 4, .JDBegin = e(0), .JDEnd = e(1), .JDExact = e(2)})
        Next
        GetType(clTransitList).GetMethod("ClearDuplicateAspects", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(list, Nothing)
        Assert.Equal({150.0, 210.0}, entries.Select(Function(x) x.JDExact))
        Assert.Equal({180.0, 300.0}, entries.Select(Function(x) x.JDEnd))
    End Sub

End Class
