''' <summary>
''' Heliocentric position of Saturn: ecliptic longitude L and latitude B in degrees and radius R
''' in AU, mean equinox of date.
''' </summary>
Module mSat200

    '/**********************************************************************/
    '/*                         Saturn 200, 1987                           */
    '/*   Series of Montenbruck & Pfleger (Astronomy on the Personal       */
    '/*   Computer) with the perturbations by Jupiter, Uranus and Neptune. */
    '/*   Input: time in Julian centuries since J2000. Light time ignored. */
    '/**********************************************************************/
    Private Const P2 = 6.283185307
    ''' <summary>
    ''' Mean anomalies in radians of Jupiter (M5), Saturn (M6), Uranus (M7) and Neptune (M8); MP
    ''' is the anomaly of the perturbing planet. All state lives in the module, as in mUra200.
    ''' </summary>
    Private M5, M6, M7, M8, MP As Double
    Private U, V, DL, DR, DB, T As Double
    ''' <summary>
    ''' Adds DLC*cos + DLS*sin of (I6*M6 + I*MP) to DL, and the same for DR and DB. With IT > 0 the
    ''' previous term's cos and sin are multiplied by T, so such a term must follow its IT-1 term.
    ''' </summary>
    Private Sub TERM(ByVal I6 As Integer, ByVal I As Integer, ByVal IT As Integer, ByVal DLC As Double, ByVal DLS As Double, ByVal DRC As Double, ByVal DRS As Double, ByVal DBC As Double, ByVal DBS As Double)
        If IT = 0 Then
            U = Math.Cos(I6 * M6 + I * MP)
            V = Math.Sin(I6 * M6 + I * MP)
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
        TERM(0, -1, 0, 12, -1.4, -13.9, 6.4, 1.2, -1.8)
        TERM(0, -2, 0, 0, -0.2, -0.9, 1, 0, -0.1)
        TERM(1, 1, 0, 0.9, 0.4, -1.8, 1.9, 0.2, 0.2)
        TERM(1, 0, 0, -348.3, 22907.7, -52915.5, -752.2, -3266.5, 8314.4)
        TERM(1, 0, 1, -225.2, -146.2, 337.7, -521.3, 79.6, 17.4)
        TERM(1, 0, 2, 1.3, -1.4, 3.2, 2.9, 0.1, -0.4)
        TERM(1, -1, 0, -1, -30.7, 108.6, -815, -3.6, -9.3)
        TERM(1, -2, 0, -2, -2.7, -2.1, -11.5, -0.1, -0.2)
        TERM(2, 0, 0, 44.2, 724, -1464.3, -34.7, -188.7, 459.1)
        TERM(2, 0, 1, -17, -11.3, 18.9, -28.6, 1, -3.7)
        TERM(2, -1, 0, -3.5, -426.6, -546.5, -26.5, -1.6, -2.7)
        TERM(2, -1, 1, 3.5, -2.2, -2.6, -4.3, 0, 0)
        TERM(2, -2, 0, 10.5, -30.9, -130.5, -52.3, -1.9, 0.2)
        TERM(2, -3, 0, -0.2, -0.4, -1.2, -0.1, -0.1, 0)
        TERM(3, 0, 0, 6.5, 30.5, -61.1, 0.4, -11.6, 28.1)
        TERM(3, 0, 1, -1.2, -0.7, 1.1, -1.8, -0.2, -0.6)
        TERM(3, -1, 0, 29, -40.2, 98.2, 45.3, 3.2, -9.4)
        TERM(3, -1, 1, 0.6, 0.6, -1, 1.3, 0, 0)
        TERM(3, -2, 0, -27, -21.1, -68.5, 8.1, -19.8, 5.4)
        TERM(3, -2, 1, 0.9, -0.5, -0.4, -2, -0.1, -0.8)
        TERM(3, -3, 0, -5.4, -4.1, -19.1, 26.2, -0.1, -0.1)
        TERM(4, 0, 0, 0.6, 1.4, -3, -0.2, -0.6, 1.2)
        TERM(4, -1, 0, 1.5, -2.5, 12.4, 4.7, 1, -1.1)
        TERM(4, -2, 0, -821.9, -9.6, -26, 1873.6, -70.5, -4.4)
        TERM(4, -2, 1, 4.1, -21.9, -50.3, -9.9, 0.7, -3)
        TERM(4, -3, 0, -2, -4.7, -19.3, 8.2, -0.1, -0.3)
        TERM(4, -4, 0, -1.5, 1.3, 6.5, 7.3, 0, 0)
        TERM(5, -2, 0, -2627.6, -1277.3, 117.4, -344.1, -13.8, -4.3)
        TERM(5, -2, 1, 63, -98.6, 12.7, 6.7, 0.1, -0.2)
        TERM(5, -2, 2, 1.7, 1.2, -0.2, 0.3, 0, 0)
        TERM(5, -3, 0, 0.4, -3.6, -11.3, -1.6, 0, -0.3)
        TERM(5, -4, 0, -1.4, 0.3, 1.5, 6.3, -0.1, 0)
        TERM(5, -5, 0, 0.3, 0.6, 3, -1.7, 0, 0)
        TERM(6, -2, 0, -146.7, -73.7, 166.4, -334.3, -43.6, -46.7)
        TERM(6, -2, 1, 5.2, -6.8, 15.1, 11.4, 1.7, -1)
        TERM(6, -3, 0, 1.5, -2.9, -2.2, -1.3, 0.1, -0.1)
        TERM(6, -4, 0, -0.7, -0.2, -0.7, 2.8, 0, 0)
        TERM(6, -5, 0, 0, 0.5, 2.5, -0.1, 0, 0)
        TERM(6, -6, 0, 0.3, -0.1, -0.3, -1.2, 0, 0)
        TERM(7, -2, 0, -9.6, -3.9, 9.6, -18.6, -4.7, -5.3)
        TERM(7, -2, 1, 0.4, -0.5, 1, 0.9, 0.3, -0.1)
        TERM(7, -3, 0, 3, 5.3, 7.5, -3.5, 0, 0)
        TERM(7, -4, 0, 0.2, 0.4, 1.6, -1.3, 0, 0)
        TERM(7, -5, 0, -0.1, 0.2, 1, 0.5, 0, 0)
        TERM(7, -6, 0, 0.2, 0, 0.2, -1, 0, 0)
        TERM(8, -2, 0, -0.7, -0.2, 0.6, -1.2, -0.4, -0.4)
        TERM(8, -3, 0, 0.5, 1, -2, 1.5, 0.1, 0.2)
        TERM(8, -4, 0, 0.4, 1.3, 3.6, -0.9, 0, -0.1)
        TERM(9, -4, 0, 4, -8.7, -19.9, -9.9, 0.2, -0.4)
        TERM(9, -4, 1, 0.5, 0.3, 0.8, -1.8, 0, 0)
        TERM(10, -4, 0, 21.3, -16.8, 3.3, 3.3, 0.2, -0.2)
        TERM(10, -4, 1, 1, 1.7, -0.4, 0.4, 0.1, 0.1)
        TERM(11, -4, 0, 1.6, -1.3, 3, 3.7, 0.8, -0.2)
    End Sub
    'Störungen durch Uranus
    Private Sub PERTURA()
        MP = M7
        TERM(0, -1, 0, 1, 0.7, 0.4, -1.5, 0.1, 0)
        TERM(0, -2, 0, 0, -0.4, -1.1, 0.1, -0.1, -0.1)
        TERM(0, -3, 0, -0.9, -1.2, -2.7, 2.1, -0.5, -0.3)
        TERM(1, -1, 0, 7.8, -1.5, 2.3, 12.7, 0, 0)
        TERM(1, -2, 0, -1.1, -8.1, 5.2, -0.3, -0.3, -0.3)
        TERM(1, -3, 0, -16.4, -21, -2.1, 0, 0.4, 0)
        TERM(2, -1, 0, 0.6, -0.1, 0.1, 1.2, 0.1, 0)
        TERM(2, -2, 0, -4.9, -11.7, 31.5, -13.3, 0, -0.2)
        TERM(2, -3, 0, 19.1, 10, -22.1, 42.1, 0.1, -1.1)
        TERM(2, -4, 0, 0.9, -0.1, 0.1, 1.4, 0, 0)
        TERM(3, -2, 0, -0.4, -0.9, 1.7, -0.8, 0, -0.3)
        TERM(3, -3, 0, 2.3, 0, 1, 5.7, 0.3, 0.3)
        TERM(3, -4, 0, 0.3, -0.7, 2, 0.7, 0, 0)
        TERM(3, -5, 0, -0.1, -0.4, 1.1, -0.3, 0, 0)
    End Sub
    'Störungen durch Neptun
    Private Sub PERTNEP()
        MP = M8
        TERM(1, -1, 0, -1.3, -1.2, 2.3, -2.5, 0, 0)
        TERM(1, -2, 0, 1, -0.1, 0.1, 1.4, 0, 0)
        TERM(2, -2, 0, 1.1, -0.1, 0.2, 3.3, 0, 0)
    End Sub
    'Störungen durch Jupiter und Uranus
    Private Sub PERTJUR()
        Dim PHI, X, Y As Double
        PHI = -2 * M5 + 5 * M6 - 3 * M7
        X = Math.Cos(PHI)
        Y = Math.Sin(PHI)
        DL += -0.8 * X - 0.1 * Y
        DR += -0.2 * X + 1.8 * Y
        DB += 0.3 * X + 0.5 * Y
        PHI += M6
        X = Math.Cos(PHI)
        Y = Math.Sin(PHI)
        DL += (2.4 - 0.7 * T) * X + (27.8 - 0.4 * T) * Y
        DR += 2.1 * X - 0.2 * Y
        PHI += M6
        X = Math.Cos(PHI)
        Y = Math.Sin(PHI)
        DL += 0.1 * X + 1.6 * Y
        DR += -3.6 * X + 0.3 * Y
        DB += -0.2 * X + 0.6 * Y
    End Sub
    Public Sub SAT200(ByVal Tueb As Double, ByRef L As Double, ByRef B As Double, ByRef R As Double)
        T = Tueb
        DL = 0.0
        DR = 0.0
        DB = 0.0
        M5 = P2 * FRAC(0.0565314 + 8.4302963 * T)
        M6 = P2 * FRAC(0.8829867 + 3.3947688 * T)
        M7 = P2 * FRAC(0.3969537 + 1.1902586 * T)
        M8 = P2 * FRAC(0.7208473 + 0.6068623 * T)

        PERTJUP()
        PERTURA()
        PERTNEP()
        PERTJUR()
        ' DL and the T terms are in arcseconds, DR in 1e-5 AU, DB in arcseconds.
        L = 360.0 * FRAC(0.2561136 + M6 / P2 + ((5018.6 + 1.9 * T) * T + DL) / 1296000.0)
        R = 9.557584 - 0.000186 * T + DR * 0.00001
        B = (175.1 - 10.2 * T + DB) / 3600.0
    End Sub
End Module
