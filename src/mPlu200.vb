''' <summary>
''' Heliocentric position of Pluto: ecliptic longitude L and latitude B in degrees and radius R in
''' AU, mean equinox of date.
''' </summary>
Module mPlu200

    '/**********************************************************************/
    '/*                          Pluto 200, 1987                           */
    '/*   Series of Montenbruck & Pfleger (Astronomy on the Personal       */
    '/*   Computer) with the perturbations by Jupiter and Saturn, referred */
    '/*   to B1950 and precessed to the equinox of date. Valid for about  */
    '/*   1890-2100 only.                                                  */
    '/*   Input: time in Julian centuries since J2000. Light time ignored. */
    '/**********************************************************************/
    Private Const P2 = 6.283185307
    ''' <summary>
    ''' Mean anomalies in radians of Jupiter (M5), Saturn (M6) and Pluto (M9); MP is the anomaly of
    ''' the perturbing planet. All state lives in the module, as in mUra200.
    ''' </summary>
    Private M5, M6, M9, MP As Double
    Private U, V, DL, DR, DB, T As Double
    ''' <summary>
    ''' Adds DLC*cos + DLS*sin of (I9*M9 + I*MP) to DL, and the same for DR and DB. With IT > 0 the
    ''' previous term's cos and sin are multiplied by T, so such a term must follow its IT-1 term.
    ''' </summary>
    Private Sub TERM(ByVal I9 As Integer, ByVal I As Integer, ByVal IT As Integer, ByVal DLC As Double, ByVal DLS As Double, ByVal DRC As Double, ByVal DRS As Double, ByVal DBC As Double, ByVal DBS As Double)
        If IT = 0 Then
            U = Math.Cos(I9 * M9 + I * MP)
            V = Math.Sin(I9 * M9 + I * MP)
        Else
            U *= T
            V *= T
        End If
        DL += DLC * U + DLS * V
        DR += DRC * U + DRS * V
        DB += DBC * U + DBS * V
    End Sub
    'Keplerterme und Störungen durch Jupiter
    Private Sub PERTJUP()
        MP = M5
        TERM(1, 0, 0, 0.06, 100924.08, -960396, 15965.1, 51987.68, -24288.76)
        TERM(2, 0, 0, 3274.74, 17835.12, -118252.2, 3632.4, 12687.49, -6049.72)
        TERM(3, 0, 0, 1543.52, 4631.99, -21446.6, 1167, 3504, -1853.1)
        TERM(4, 0, 0, 688.99, 1227.08, -4823.4, 213.5, 1048.19, -648.26)
        TERM(5, 0, 0, 242.27, 415.93, -1075.4, 140.6, 302.33, -209.76)
        TERM(6, 0, 0, 138.41, 110.91, -308.8, -55.3, 109.52, -93.82)
        TERM(3, -1, 0, -0.99, 5.06, -25.6, 19.8, 1.26, -1.96)
        TERM(2, -1, 0, 7.15, 5.61, -96.7, 57.2, 1.64, -2.16)
        TERM(1, -1, 0, 10.79, 23.13, -390.4, 236.4, -0.33, 0.86)
        TERM(0, 1, 0, -0.23, 4.43, 102.8, 63.2, 3.15, 0.34)
        TERM(1, 1, 0, -1.1, -0.92, 11.8, -2.3, 0.43, 0.14)
        TERM(2, 1, 0, 0.62, 0.84, 2.3, 0.7, 0.05, -0.04)
        TERM(3, 1, 0, -0.38, -0.45, 1.2, -0.8, 0.04, 0.05)
        TERM(4, 1, 0, 0.17, 0.25, 0, 0.2, -0.01, -0.01)
        TERM(3, -2, 0, 0.06, 0.07, -0.6, 0.3, 0.03, -0.03)
        TERM(2, -2, 0, 0.13, 0.2, -2.2, 1.5, 0.03, -0.07)
        TERM(1, -2, 0, 0.32, 0.49, -9.4, 5.7, -0.01, 0.03)
        TERM(0, -2, 0, -0.04, -0.07, 2.6, -1.5, 0.07, -0.02)
    End Sub
    'Störungen durch Saturn
    Private Sub PERTSAT()
        MP = M6
        TERM(1, -1, 0, -29.47, 75.97, -106.4, -204.9, -40.71, -17.55)
        TERM(0, 1, 0, -13.88, 18.2, 42.6, -46.1, 1.13, 0.43)
        TERM(1, 1, 0, 5.81, -23.48, 15, -6.8, -7.48, 3.07)
        TERM(2, 1, 0, -10.27, 14.16, -7.9, 0.4, 2.43, -0.09)
        TERM(3, 1, 0, 6.86, -10.66, 7.3, -0.3, -2.25, 0.69)
        TERM(2, -2, 0, 4.32, 2, 0, -2.2, -0.24, 0.12)
        TERM(1, -2, 0, -5.04, -0.83, -9.2, -3.1, 0.79, -0.24)
        TERM(0, -2, 0, 4.25, 2.48, -5.9, -3.3, 0.58, 0.02)
    End Sub
    'Störungen durch Jupiter und Saturn
    Private Sub PERTJUS()
        Dim PHI, X, Y As Double
        PHI = M5 - M6
        X = Math.Cos(PHI)
        Y = Math.Sin(PHI)
        DL += -9.11 * X + 0.12 * Y
        DR += -3.4 * X - 3.3 * Y
        DB += 0.81 * X + 0.78 * Y
        PHI += M9
        X = Math.Cos(PHI)
        Y = Math.Sin(PHI)
        DL += 5.92 * X + 0.25 * Y
        DR += 2.3 * X - 3.8 * Y
        DB += -0.67 * X - 0.51 * Y
    End Sub
    ''' <summary>
    ''' Precession of L and B (degrees) from the equinox B1950 to the equinox of date.
    ''' </summary>
    Private Sub PREC(ByRef L As Double, ByRef B As Double)
        Const DEG = 57.2957795
        Dim D, PPI, PI, PA, C1, S1, C2, S2, C3, S3, X, Y, Z As Double
        D = T + 0.5
        L /= DEG
        B /= DEG
        PPI = 3.044
        PI = 0.000228 * D
        PA = 0.0243764 * D
        C1 = Math.Cos(PI)
        C2 = Math.Cos(B)
        C3 = Math.Cos(PPI - L)
        S1 = Math.Sin(PI)
        S2 = Math.Sin(B)
        S3 = Math.Sin(PPI - L)
        X = C2 * C3
        Y = C1 * C2 * S3 - S1 * S2
        Z = S1 * C2 * S3 + C1 * S2
        B = DEG * Math.Atan(Z / Math.Sqrt((1.0 - Z) * (1.0 + Z)))
        If X > 0 Then
            L = 360.0 * FRAC((PPI + PA - Math.Atan(Y / X)) / P2)
        Else
            L = 360.0 * FRAC((PPI + PA - Math.Atan(Y / X)) / P2 + 0.5)
        End If
    End Sub
    Public Sub PLU200(ByVal Tueb As Double, ByRef L As Double, ByRef B As Double, ByRef R As Double)
        T = Tueb
        DL = 0.0
        DR = 0.0
        DB = 0.0
        M5 = P2 * FRAC(0.0565314 + 8.4302963 * T)
        M6 = P2 * FRAC(0.8829867 + 3.3947688 * T)
        M9 = P2 * FRAC(0.0385795 + 0.4026667 * T)

        PERTJUP()
        PERTSAT()
        PERTJUS()
        ' DL and DB are in arcseconds, DR in 1e-5 AU; the angles are still for B1950.
        L = 360.0 * FRAC(0.6232469 + M9 / P2 + DL / 1296000.0)
        R = 40.7247248 + DR * 0.00001
        B = -3.909434 + DB / 3600.0
        PREC(L, B)
    End Sub
End Module
