''' <summary>
''' Angle and coordinate routines of Montenbruck &amp; Pfleger (Astronomy on the Personal Computer):
''' SN, CS, ASN, CART, POLAR, ECLEQU, PMATECL, PRECART, LMST, EQUHOR, all with angles in degrees;
''' and the radian helpers that the house systems use (Angle, DFromR, RFromD, MyMod).
''' </summary>
Module mMyMath

    Private Const RAD = Math.PI / 180.0

    'Sinus eines Winkels in Grad
    Public Function SN(ByVal x As Double) As Double
        Return Math.Sin(x * RAD)
    End Function

    'Cosinus eines Winkels in Grad
    Public Function CS(ByVal x As Double) As Double
        Return Math.Cos(x * RAD)
    End Function

    ''' <summary>
    ''' Arcsine in degrees; arguments at or beyond ±1 give ±90.
    ''' </summary>
    Public Function ASN(ByVal x As Double) As Double
        If Math.Abs(x) >= 1.0 Then Return 90.0 * Math.Sign(x)
        Return Math.Asin(x) / RAD
    End Function

    ''' <summary>
    ''' Polar angle of the vector (x, y) in radians, 0 ≤ angle &lt; 2π.
    ''' </summary>
    Public Function Angle(ByVal x As Double, ByVal y As Double) As Double
        Dim a As Double = Math.Atan2(y, x)
        If a < 0 Then a += 2 * Math.PI
        Return a
    End Function

    'Radiant -> Grad
    Public Function DFromR(ByVal r As Double) As Double
        Return r / RAD
    End Function

    'Grad -> Radiant
    Public Function RFromD(ByVal d As Double) As Double
        Return d * RAD
    End Function

    ''' <summary>
    ''' Reduces an angle in degrees to 0 ≤ d &lt; 360, e.g. -30 gives 330 and 725 gives 5.
    ''' </summary>
    Public Function MyMod(ByVal d As Double) As Double
        Return d - 360.0 * Int(d / 360.0)
    End Function

    ''' <summary>
    ''' Same as MyMod, under the name mEphemeriden uses.
    ''' </summary>
    Public Function degnorm(ByVal d As Double) As Double
        Return MyMod(d)
    End Function

    ''' <summary>
    ''' Local mean sidereal time in hours for the Modified Julian Date MJD (JD - 2400000.5, UT)
    ''' and the geographic longitude Lambda in degrees, east negative.
    ''' </summary>
    Public Function LMST(ByVal MJD As Double, ByVal Lambda As Double) As Double
        Dim MJD0, UT, T, GMST As Double
        MJD0 = Int(MJD)
        UT = (MJD - MJD0) * 24
        T = (MJD0 - 51544.5) / 36525.0
        GMST = 6.697374558 + 1.0027379093 * UT + (8640184.812866 + (0.093104 - 0.0000062 * T) * T) * T / 3600.0
        GMST -= Lambda / 15.0
        Return GMST - 24.0 * Int(GMST / 24.0)
    End Function

    ''' <summary>
    ''' Spherical (radius R, latitude Theta, longitude Phi in degrees) to cartesian coordinates.
    ''' </summary>
    Public Sub CART(ByVal R As Double, ByVal Theta As Double, ByVal Phi As Double, ByRef X As Double, ByRef Y As Double, ByRef Z As Double)
        Dim RCST As Double = R * CS(Theta)
        X = RCST * CS(Phi)
        Y = RCST * SN(Phi)
        Z = R * SN(Theta)
    End Sub

    ''' <summary>
    ''' Cartesian to spherical coordinates: radius R, latitude Theta (-90..90) and longitude Phi
    ''' (0 ≤ Phi &lt; 360), in degrees.
    ''' </summary>
    Public Sub Polar(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, ByRef R As Double, ByRef Theta As Double, ByRef Phi As Double)
        Dim RHO As Double = X * X + Y * Y
        R = Math.Sqrt(RHO + Z * Z)
        Phi = Math.Atan2(Y, X) / RAD
        If Phi < 0 Then Phi += 360.0
        Theta = Math.Atan2(Z, Math.Sqrt(RHO)) / RAD
    End Sub

    ''' <summary>
    ''' Turns ecliptic cartesian coordinates into equatorial ones, in place, with the obliquity
    ''' of the ecliptic at T (Julian centuries since J2000).
    ''' </summary>
    Public Sub ECLEQU(ByVal T As Double, ByRef X As Double, ByRef Y As Double, ByRef Z As Double)
        Dim EPS, C, S, V As Double
        EPS = 23.43929111 - (46.815 + (0.00059 - 0.001813 * T) * T) * T / 3600.0
        C = CS(EPS)
        S = SN(EPS)
        V = C * Y - S * Z
        Z = S * Y + C * Z
        Y = V
    End Sub

    ''' <summary>
    ''' Precession matrix A(1..3, 1..3) for ecliptic coordinates from the equinox T1 to the
    ''' equinox T2 (Julian centuries since J2000).
    ''' </summary>
    Public Sub PMATECL(ByVal T1 As Double, ByVal T2 As Double, ByRef A(,) As Double)
        Const SEC = 3600.0
        Dim DT, PPI, PI, PA, C1, S1, C2, S2, C3, S3 As Double
        DT = T2 - T1
        PPI = 174.876383889 + (((3289.4789 + 0.60622 * T1) * T1) + ((-869.8089 - 0.50491 * T1) + 0.03536 * DT) * DT) / SEC
        PI = ((47.0029 - (0.06603 - 0.000598 * T1) * T1) + ((-0.03302 + 0.000598 * T1) + 0.00006 * DT) * DT) * DT / SEC
        PA = ((5029.0966 + (2.22226 - 0.000042 * T1) * T1) + ((1.11113 - 0.000042 * T1) - 0.000006 * DT) * DT) * DT / SEC
        C1 = CS(PPI + PA)
        C2 = CS(PI)
        C3 = CS(PPI)
        S1 = SN(PPI + PA)
        S2 = SN(PI)
        S3 = SN(PPI)
        A(1, 1) = C1 * C3 + S1 * C2 * S3
        A(1, 2) = C1 * S3 - S1 * C2 * C3
        A(1, 3) = -S1 * S2
        A(2, 1) = S1 * C3 - C1 * C2 * S3
        A(2, 2) = S1 * S3 + C1 * C2 * C3
        A(2, 3) = C1 * S2
        A(3, 1) = S2 * S3
        A(3, 2) = -S2 * C3
        A(3, 3) = C2
    End Sub

    ''' <summary>
    ''' Applies the precession matrix A (from PMATECL) to the vector (X, Y, Z), in place.
    ''' </summary>
    Public Sub PRECART(ByVal A(,) As Double, ByRef X As Double, ByRef Y As Double, ByRef Z As Double)
        Dim U, V, W As Double
        U = A(1, 1) * X + A(1, 2) * Y + A(1, 3) * Z
        V = A(2, 1) * X + A(2, 2) * Y + A(2, 3) * Z
        W = A(3, 1) * X + A(3, 2) * Y + A(3, 3) * Z
        X = U
        Y = V
        Z = W
    End Sub

    ''' <summary>
    ''' Equatorial to horizon coordinates: declination Dec, hour angle Tau and geographic latitude
    ''' Phi give the altitude H and the azimuth Az (counted from south through west), all degrees.
    ''' </summary>
    Public Sub Equhor(ByVal Dec As Double, ByVal Tau As Double, ByVal Phi As Double, ByRef H As Double, ByRef Az As Double)
        Dim CSPHI, SNPHI, CSDEC, SNDEC, CSTAU, X, Y, Z, DUMMY As Double
        CSPHI = CS(Phi)
        SNPHI = SN(Phi)
        CSDEC = CS(Dec)
        SNDEC = SN(Dec)
        CSTAU = CS(Tau)
        X = CSDEC * SNPHI * CSTAU - SNDEC * CSPHI
        Y = CSDEC * SN(Tau)
        Z = CSDEC * CSPHI * CSTAU + SNDEC * SNPHI
        Polar(X, Y, Z, DUMMY, H, Az)
    End Sub

    ''' <summary>
    ''' Heliocentric L, B (degrees) and R (AU) from the truncated VSOP87 series of a planet: terms
    ''' A, B, C of A*cos(B + C*tau) in 1e-8 rad (AU), series n multiplied by tau^n, tau in Julian
    ''' millennia since J2000 (T / 10).
    ''' </summary>
    Public Sub VSOP87(ByVal LS As Double()(), ByVal BS As Double()(), ByVal RS As Double()(), ByVal T As Double, ByRef L As Double, ByRef B As Double, ByRef R As Double)
        Dim TAU As Double = T / 10.0
        L = MyMod(SERIES(LS, TAU) / 100000000.0 * 180.0 / Math.PI)
        B = SERIES(BS, TAU) / 100000000.0 * 180.0 / Math.PI
        R = SERIES(RS, TAU) / 100000000.0
    End Sub

    ''' <summary>
    ''' Sums the series of one coordinate as S0 + tau*(S1 + tau*(S2 + ...)), in 1e-8 units.
    ''' </summary>
    Private Function SERIES(ByVal S As Double()(), ByVal TAU As Double) As Double
        Dim Sum As Double = 0.0
        For N As Integer = S.Length - 1 To 0 Step -1
            Sum *= TAU
            For I As Integer = 0 To S(N).Length - 1 Step 3
                Sum += S(N)(I) * Math.Cos(S(N)(I + 1) + S(N)(I + 2) * TAU)
            Next
        Next
        Return Sum
    End Function
End Module
