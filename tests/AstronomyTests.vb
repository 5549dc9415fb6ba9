Imports Xunit

Public Class AstronomyTests

    ''' <summary>Julian centuries since J2000 for a Julian day (TT), as mPlaneten computes them.</summary>
    Private Shared Function T(jd As Double) As Double
        Return (jd - 2451545.0) / 36525.0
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

End Class
