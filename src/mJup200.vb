''' <summary>
''' Heliocentric position of Jupiter: ecliptic longitude L and latitude B in degrees and radius R
''' in AU, mean equinox of date.
''' </summary>
Module mJup200

    '/**********************************************************************/
    '/*                        Jupiter 200, 1987                           */
    '/*   Series of Montenbruck & Pfleger (Astronomy on the Personal       */
    '/*   Computer) with the perturbations by Saturn and Uranus.           */
    '/*   Input: time in Julian centuries since J2000. Light time ignored. */
    '/**********************************************************************/
    Private Const P2 = 6.283185307
    ''' <summary>
    ''' Mean anomalies in radians of Jupiter (M5), Saturn (M6) and Uranus (M7); MP is the anomaly
    ''' of the perturbing planet. All state lives in the module, as in mUra200.
    ''' </summary>
    Private M5, M6, M7, MP As Double
    Private U, V, DL, DR, DB, T As Double
    ''' <summary>
    ''' Adds DLC*cos + DLS*sin of (I5*M5 + I*MP) to DL, and the same for DR and DB. With IT > 0 the
    ''' previous term's cos and sin are multiplied by T, so such a term must follow its IT-1 term.
    ''' </summary>
    Private Sub TERM(ByVal I5 As Integer, ByVal I As Integer, ByVal IT As Integer, ByVal DLC As Double, ByVal DLS As Double, ByVal DRC As Double, ByVal DRS As Double, ByVal DBC As Double, ByVal DBS As Double)
        If IT = 0 Then
            U = Math.Cos(I5 * M5 + I * MP)
            V = Math.Sin(I5 * M5 + I * MP)
        Else
            U *= T
            V *= T
        End If
        DL += DLC * U + DLS * V
        DR += DRC * U + DRS * V
        DB += DBC * U + DBS * V
    End Sub
    'Keplerterme und Störungen durch Saturn
    Private Sub PERTSAT()
        MP = M6
        TERM(-1, -1, 0, -0.2, 1.4, 2, 0.6, 0.1, -0.2)
        TERM(0, -1, 0, 9.4, 8.9, 3.9, -8.3, -0.4, -1.4)
        TERM(0, -2, 0, 5.6, -3, -5.4, -5.7, -2, 0)
        TERM(0, -3, 0, -4, -0.1, 0, 5.5, 0, 0)
        TERM(0, -5, 0, 3.3, -1.6, -1.6, -3.1, -0.5, -1.2)
        TERM(1, 0, 0, -113.1, 19998.6, -25208.2, -142.2, -4670.7, 288.9)
        TERM(1, 0, 1, -76.1, 66.9, -84.2, -95.8, 21.6, 29.4)
        TERM(1, 0, 2, -0.5, -0.3, 0.4, -0.7, 0.1, -0.1)
        TERM(1, -1, 0, 78.8, -14.5, 11.5, 64.4, -0.2, 0.2)
        TERM(1, -2, 0, -2, -132.4, 28.8, 4.3, -1.7, 0.4)
        TERM(1, -2, 1, -1.1, -0.7, 0.2, -0.3, 0, 0)
        TERM(1, -3, 0, -7.5, -6.8, -0.4, -1.1, 0.6, -0.9)
        TERM(1, -4, 0, 0.7, 0.7, 0.6, -1.1, 0, -0.2)
        TERM(1, -5, 0, 51.5, -26, -32.5, -64.4, -4.9, -12.4)
        TERM(1, -5, 1, -1.2, -2.2, -2.7, 1.5, -0.4, 0.3)
        TERM(2, 0, 0, -3.4, 632, -610.6, -6.5, -226.8, 12.7)
        TERM(2, 0, 1, -4.2, 3.8, -4.1, -4.5, 0.2, 0.6)
        TERM(2, -1, 0, 5.3, -0.7, 0.7, 6.1, 0.2, 1.1)
        TERM(2, -2, 0, -76.4, -185.1, 260.2, -108, 1.6, 0)
        TERM(2, -3, 0, 66.7, 47.8, -51.4, 69.8, 0.9, 0.3)
        TERM(2, -3, 1, 0.6, -1, 1, 0.6, 0, 0)
        TERM(2, -4, 0, 17, 1.4, -1.8, 9.6, 0, -0.1)
        TERM(2, -5, 0, 1066.2, -518.3, -1.3, -23.9, 1.8, -0.3)
        TERM(2, -5, 1, -25.4, -40.3, -0.9, 0.3, 0, 0)
        TERM(2, -5, 2, -0.7, 0.5, 0, 0, 0, 0)
        TERM(3, 0, 0, -0.1, 28, -22.1, -0.2, -12.5, 0.7)
        TERM(3, -2, 0, -5, -11.5, 11.7, -5.4, 2.1, -1)
        TERM(3, -3, 0, 16.9, -6.4, 13.4, 26.9, -0.5, 0.8)
        TERM(3, -4, 0, 7.2, -13.3, 20.9, 10.5, 0.1, -0.1)
        TERM(3, -5, 0, 68.5, 134.3, -166.9, 86.5, 7.1, 15.2)
        TERM(3, -5, 1, 3.5, -2.7, 3.4, 4.3, 0.5, -0.4)
        TERM(3, -6, 0, 0.6, 1, -0.9, 0.5, 0, 0)
        TERM(3, -7, 0, -1.1, 1.7, -0.4, -0.2, 0, 0)
        TERM(4, 0, 0, 0, 1.4, -1, 0, -0.6, 0)
        TERM(4, -2, 0, -0.3, -0.7, 0.4, -0.2, 0.2, -0.1)
        TERM(4, -3, 0, 1.1, -0.6, 0.9, 1.2, 0.1, 0.2)
        TERM(4, -4, 0, 3.2, 1.7, -4.1, 5.8, 0.2, 0.1)
        TERM(4, -5, 0, 6.7, 8.7, -9.3, 8.7, -1.1, 1.6)
        TERM(4, -6, 0, 1.5, -0.3, 0.6, 2.4, 0, 0)
        TERM(4, -7, 0, -1.9, 2.3, -3.2, -2.7, 0, -0.1)
        TERM(4, -8, 0, 0.4, -1.8, 1.9, 0.5, 0, 0)
        TERM(4, -9, 0, -0.2, -0.5, 0.3, -0.1, 0, 0)
        TERM(4, -10, 0, -8.6, -6.8, -0.4, 0.1, 0, 0)
        TERM(4, -10, 1, -0.5, 0.6, 0, 0, 0, 0)
        TERM(5, -5, 0, -0.1, 1.5, -2.5, -0.8, -0.1, 0.1)
        TERM(5, -6, 0, 0.1, 0.8, -1.6, 0.1, 0, 0)
        TERM(5, -9, 0, -0.5, -0.1, 0.1, -0.8, 0, 0)
        TERM(5, -10, 0, 2.5, -2.2, 2.8, 3.1, 0.1, -0.2)
    End Sub
    'Störungen durch Uranus
    Private Sub PERTURA()
        MP = M7
        TERM(1, -1, 0, 0.4, 0.9, 0, 0, 0, 0)
        TERM(1, -2, 0, 0.4, 0.4, -0.4, 0.3, 0, 0)
    End Sub
    'Störungen durch Saturn und Uranus
    Private Sub PERTSUR()
        Dim PHI, X, Y As Double
        PHI = 2 * M5 - 6 * M6 + 3 * M7
        X = Math.Cos(PHI)
        Y = Math.Sin(PHI)
        DL += -0.8 * X + 8.5 * Y
        DR += -0.1 * X
        PHI += M5
        X = Math.Cos(PHI)
        Y = Math.Sin(PHI)
        DL += 0.4 * X + 0.5 * Y
        DR += -0.7 * X + 0.5 * Y
        DB += -0.1 * X
    End Sub
    Public Sub JUP200(ByVal Tueb As Double, ByRef L As Double, ByRef B As Double, ByRef R As Double)
        T = Tueb
        DL = 0.0
        DR = 0.0
        DB = 0.0
        M5 = P2 * FRAC(0.0565314 + 8.4302963 * T)
        M6 = P2 * FRAC(0.8829867 + 3.3947688 * T)
        M7 = P2 * FRAC(0.3969537 + 1.1902586 * T)

        PERTSAT()
        PERTURA()
        PERTSUR()
        ' DL and the T terms are in arcseconds, DR in 1e-5 AU, DB in arcseconds.
        L = 360.0 * FRAC(0.038891 + M5 / P2 + ((5025.2 + 0.8 * T) * T + DL) / 1296000.0)
        R = 5.208873 + 0.000041 * T + DR * 0.00001
        B = (227.3 - 0.3 * T + DB) / 3600.0
    End Sub
End Module
