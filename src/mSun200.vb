''' <summary>
''' Geocentric position of the Sun: ecliptic longitude L and latitude B in degrees and distance R
''' in AU, mean equinox of date, geometric (no aberration).
''' </summary>
Module mSun200

    '/**********************************************************************/
    '/*                          Sun 200, 1987                             */
    '/*   Series of Montenbruck & Pfleger (Astronomy on the Personal       */
    '/*   Computer) for the Earth's orbit with the perturbations by Venus, */
    '/*   Mars, Jupiter and Saturn and the Earth-Moon barycentre term.     */
    '/*   Input: time in Julian centuries since J2000.                     */
    '/**********************************************************************/
    Private Const P2 = 6.283185307
    ''' <summary>
    ''' Mean anomalies in radians of Venus (M2), the Earth (M3), Mars (M4), Jupiter (M5) and
    ''' Saturn (M6); MP is the anomaly of the planet whose terms are being added. All state lives
    ''' in the module, as in mUra200.
    ''' </summary>
    Private M2, M3, M4, M5, M6, MP As Double
    Private U, V, DL, DR, DB, T As Double
    ''' <summary>
    ''' Adds DLC*cos + DLS*sin of (I3*M3 + I*MP) to DL, and the same for DR and DB. With IT > 0 the
    ''' previous term's cos and sin are multiplied by T, so such a term must follow its IT-1 term.
    ''' </summary>
    Private Sub TERM(ByVal I3 As Integer, ByVal I As Integer, ByVal IT As Integer, ByVal DLC As Double, ByVal DLS As Double, ByVal DRC As Double, ByVal DRS As Double, ByVal DBC As Double, ByVal DBS As Double)
        If IT = 0 Then
            U = Math.Cos(I3 * M3 + I * MP)
            V = Math.Sin(I3 * M3 + I * MP)
        Else
            U *= T
            V *= T
        End If
        DL += DLC * U + DLS * V
        DR += DRC * U + DRS * V
        DB += DBC * U + DBS * V
    End Sub
    'Keplerterme und Störungen durch Venus
    Private Sub PERTVEN()
        MP = M2
        TERM(1, 0, 0, -0.22, 6892.76, -16707.37, -0.54, 0, 0)
        TERM(1, 0, 1, -0.06, -17.35, 42.04, -0.15, 0, 0)
        TERM(1, 0, 2, -0.01, -0.05, 0.13, -0.02, 0, 0)
        TERM(2, 0, 0, 0, 71.98, -139.57, 0, 0, 0)
        TERM(2, 0, 1, 0, -0.36, 0.7, 0, 0, 0)
        TERM(3, 0, 0, 0, 1.04, -1.75, 0, 0, 0)
        TERM(0, -1, 0, 0.03, -0.07, -0.16, -0.07, 0.02, -0.02)
        TERM(1, -1, 0, 2.35, -4.23, -4.75, -2.64, 0, 0)
        TERM(1, -2, 0, -0.1, 0.06, 0.12, 0.2, 0.02, 0)
        TERM(2, -1, 0, -0.06, -0.03, 0.2, -0.01, 0.01, -0.09)
        TERM(2, -2, 0, -4.7, 2.9, 8.28, 13.42, 0.01, -0.01)
        TERM(3, -2, 0, 1.8, -1.74, -1.44, -1.57, 0.04, -0.06)
        TERM(3, -3, 0, -0.67, 0.03, 0.11, 2.43, 0.01, 0)
        TERM(4, -2, 0, 0.03, -0.03, 0.1, 0.09, 0.01, -0.01)
        TERM(4, -3, 0, 1.51, -0.4, -0.88, -3.36, 0.18, -0.1)
        TERM(4, -4, 0, -0.19, -0.09, -0.38, 0.77, 0, 0)
        TERM(5, -3, 0, 0.76, -0.68, 0.3, 0.37, 0.01, 0)
        TERM(5, -4, 0, -0.14, -0.04, -0.11, 0.43, -0.03, 0)
        TERM(5, -5, 0, -0.05, -0.07, -0.31, 0.21, 0, 0)
        TERM(6, -4, 0, 0.15, -0.04, -0.06, -0.21, 0.01, 0)
        TERM(6, -5, 0, -0.03, -0.03, -0.09, 0.09, -0.01, 0)
        TERM(6, -6, 0, 0, -0.04, -0.18, 0.02, 0, 0)
        TERM(7, -5, 0, -0.12, -0.03, -0.08, 0.31, -0.02, -0.01)
    End Sub
    'Störungen durch Mars
    Private Sub PERTMAR()
        MP = M4
        TERM(1, -1, 0, -0.22, 0.17, -0.21, -0.27, 0, 0)
        TERM(1, -2, 0, -1.66, 0.62, 0.16, 0.28, 0, 0)
        TERM(2, -2, 0, 1.96, 0.57, -1.32, 4.55, 0, 0.01)
        TERM(2, -3, 0, 0.4, 0.15, -0.17, 0.46, 0, 0)
        TERM(2, -4, 0, 0.53, 0.26, 0.09, -0.22, 0, 0)
        TERM(3, -3, 0, 0.05, 0.12, -0.35, 0.15, 0, 0)
        TERM(3, -4, 0, -0.13, -0.48, 1.06, -0.29, 0.01, 0)
        TERM(3, -5, 0, -0.04, -0.2, 0.2, -0.04, 0, 0)
        TERM(4, -4, 0, 0, -0.03, 0.1, 0.04, 0, 0)
        TERM(4, -5, 0, 0.05, -0.07, 0.2, 0.14, 0, 0)
        TERM(4, -6, 0, -0.1, 0.11, -0.23, -0.22, 0, 0)
        TERM(5, -7, 0, -0.05, 0, 0.01, -0.14, 0, 0)
        TERM(5, -8, 0, 0.05, 0.01, -0.02, 0.1, 0, 0)
    End Sub
    'Störungen durch Jupiter
    Private Sub PERTJUP()
        MP = M5
        TERM(-1, -1, 0, 0.01, 0.07, 0.18, -0.02, 0, -0.02)
        TERM(0, -1, 0, -0.31, 2.58, 0.52, 0.34, 0.02, 0)
        TERM(1, -1, 0, -7.21, -0.06, 0.13, -16.27, 0, -0.02)
        TERM(1, -2, 0, -0.54, -1.52, 3.09, -1.12, 0.01, -0.17)
        TERM(1, -3, 0, -0.03, -0.21, 0.38, -0.06, 0, -0.02)
        TERM(2, -1, 0, -0.16, 0.05, -0.18, -0.31, 0.01, 0)
        TERM(2, -2, 0, 0.14, -2.73, 9.23, 0.48, 0, 0)
        TERM(2, -3, 0, 0.07, -0.55, 1.83, 0.25, 0.01, 0)
        TERM(2, -4, 0, 0.02, -0.08, 0.25, 0.06, 0, 0)
        TERM(3, -2, 0, 0.01, -0.07, 0.16, 0.04, 0, 0)
        TERM(3, -3, 0, -0.16, -0.03, 0.08, -0.64, 0, 0)
        TERM(3, -4, 0, -0.04, -0.01, 0.03, -0.17, 0, 0)
    End Sub
    'Störungen durch Saturn
    Private Sub PERTSAT()
        MP = M6
        TERM(0, -1, 0, 0, 0.32, 0.01, 0, 0, 0)
        TERM(1, -1, 0, -0.08, -0.41, 0.97, -0.18, 0, -0.01)
        TERM(1, -2, 0, 0.04, 0.1, -0.23, 0.1, 0, 0)
        TERM(2, -2, 0, 0.04, 0.1, -0.35, 0.13, 0, 0)
    End Sub
    ''' <summary>
    ''' Difference between the Earth-Moon barycentre and the centre of the Earth. D, A and UU are
    ''' the Moon's elongation, mean anomaly and argument of latitude.
    ''' </summary>
    Private Sub PERTMOO()
        Dim D, A, UU As Double
        D = P2 * FRAC(0.8274 + 1236.8531 * T)
        A = P2 * FRAC(0.3749 + 1325.5524 * T)
        UU = P2 * FRAC(0.2591 + 1342.2278 * T)
        DL += 6.45 * Math.Sin(D) - 0.42 * Math.Sin(D - A) + 0.18 * Math.Sin(D + A) + 0.17 * Math.Sin(D - M3) - 0.06 * Math.Sin(D + M3)
        DR += 30.76 * Math.Cos(D) - 3.06 * Math.Cos(D - A) + 0.85 * Math.Cos(D + A) - 0.58 * Math.Cos(D + M3) + 0.57 * Math.Cos(D - M3)
        DB += 0.576 * Math.Sin(UU)
    End Sub
    Public Sub SUN200(ByVal Tueb As Double, ByRef L As Double, ByRef B As Double, ByRef R As Double)
        T = Tueb
        DL = 0.0
        DR = 0.0
        DB = 0.0
        M2 = P2 * FRAC(0.1387306 + 162.5485917 * T)
        M3 = P2 * FRAC(0.9931266 + 99.9973604 * T)
        M4 = P2 * FRAC(0.054325 + 53.1666028 * T)
        M5 = P2 * FRAC(0.055175 + 8.4293972 * T)
        M6 = P2 * FRAC(0.88165 + 3.3938722 * T)

        PERTVEN()
        PERTMAR()
        PERTJUP()
        PERTSAT()
        PERTMOO()
        ' Long-period terms.
        DL += 6.4 * Math.Sin(P2 * (0.6983 + 0.0561 * T)) + 1.87 * Math.Sin(P2 * (0.5764 + 0.4174 * T)) _
            + 0.27 * Math.Sin(P2 * (0.4189 + 0.3306 * T)) + 0.2 * Math.Sin(P2 * (0.3581 + 2.4814 * T))
        ' DL and the T terms are in arcseconds, DR in 1e-6 AU, DB in arcseconds.
        L = 360.0 * FRAC(0.7859453 + M3 / P2 + ((6191.2 + 1.1 * T) * T + DL) / 1296000.0)
        R = 1.0001398 - 0.0000007 * T + DR * 0.000001
        B = DB / 3600.0
    End Sub
End Module
