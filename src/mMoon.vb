''' <summary>
''' Geocentric position of the Moon: ecliptic longitude and latitude in degrees, mean equinox of
''' date, and distance in Earth radii (the unit of the textbook MOON routine; Conv_To_Horizon only
''' uses the direction, DiaMondkalender4 only the turning points of the distance).
''' </summary>
Module mMoon

    '/**********************************************************************/
    '/*   Lunar theory ELP-2000/82 (Chapront-Touze & Chapront), the main   */
    '/*   periodic terms as given in Meeus, Astronomical Algorithms,       */
    '/*   chapter 47 (about 10" in longitude, 4" in latitude).             */
    '/*   Input: time in Julian centuries since J2000.                     */
    '/**********************************************************************/
    Private Const RAD = Math.PI / 180.0
    ''' <summary>
    ''' Equatorial radius of the Earth in km.
    ''' </summary>
    Private Const ER = 6378.14
    ''' <summary>
    ''' Longitude and distance: multiples of D, M, M', F, then the sine coefficient for the
    ''' longitude in 1e-6 degrees and the cosine coefficient for the distance in 1e-3 km.
    ''' </summary>
    Private ReadOnly TabLR As Integer() = {
        0, 0, 1, 0, 6288774, -20905355,   2, 0, -1, 0, 1274027, -3699111,
        2, 0, 0, 0, 658314, -2955968,   0, 0, 2, 0, 213618, -569925,
        0, 1, 0, 0, -185116, 48888,   0, 0, 0, 2, -114332, -3149,
        2, 0, -2, 0, 58793, 246158,   2, -1, -1, 0, 57066, -152138,
        2, 0, 1, 0, 53322, -170733,   2, -1, 0, 0, 45758, -204586,
        0, 1, -1, 0, -40923, -129620,   1, 0, 0, 0, -34720, 108743,
        0, 1, 1, 0, -30383, 104755,   2, 0, 0, -2, 15327, 10321,
        0, 0, 1, 2, -12528, 0,   0, 0, 1, -2, 10980, 79661,
        4, 0, -1, 0, 10675, -34782,   0, 0, 3, 0, 10034, -23210,
        4, 0, -2, 0, 8548, -21636,   2, 1, -1, 0, -7888, 24208,
        2, 1, 0, 0, -6766, 30824,   1, 0, -1, 0, -5163, -8379,
        1, 1, 0, 0, 4987, -16675,   2, -1, 1, 0, 4036, -12831,
        2, 0, 2, 0, 3994, -10445,   4, 0, 0, 0, 3861, -11650,
        2, 0, -3, 0, 3665, 14403,   0, 1, -2, 0, -2689, -7003,
        2, 0, -1, 2, -2602, 0,   2, -1, -2, 0, 2390, 10056,
        1, 0, 1, 0, -2348, 6322,   2, -2, 0, 0, 2236, -9884,
        0, 1, 2, 0, -2120, 5751,   0, 2, 0, 0, -2069, 0,
        2, -2, -1, 0, 2048, -4950,   2, 0, 1, -2, -1773, 4130,
        2, 0, 0, 2, -1595, 0,   4, -1, -1, 0, 1215, -3958,
        0, 0, 2, 2, -1110, 0,   3, 0, -1, 0, -892, 3258,
        2, 1, 1, 0, -810, 2616,   4, -1, -2, 0, 759, -1897,
        0, 2, -1, 0, -713, -2117,   2, 2, -1, 0, -700, 2354,
        2, 1, -2, 0, 691, 0,   2, -1, 0, -2, 596, 0,
        4, 0, 1, 0, 549, -1423,   0, 0, 4, 0, 537, -1117,
        4, -1, 0, 0, 520, -1571,   1, 0, -2, 0, -487, -1739,
        2, 1, 0, -2, -399, 0,   0, 0, 2, -2, -381, -4421,
        1, 1, 1, 0, 351, 0,   3, 0, -2, 0, -340, 0,
        4, 0, -3, 0, 330, 0,   2, -1, 2, 0, 327, 0,
        0, 2, 1, 0, -323, 1165,   1, 1, -1, 0, 299, 0,
        2, 0, 3, 0, 294, 0,   2, 0, -1, -2, 0, 8752}
    ''' <summary>
    ''' Latitude: multiples of D, M, M', F, then the sine coefficient in 1e-6 degrees.
    ''' </summary>
    Private ReadOnly TabB As Integer() = {
        0, 0, 0, 1, 5128122,   0, 0, 1, 1, 280602,   0, 0, 1, -1, 277693,
        2, 0, 0, -1, 173237,   2, 0, -1, 1, 55413,   2, 0, -1, -1, 46271,
        2, 0, 0, 1, 32573,   0, 0, 2, 1, 17198,   2, 0, 1, -1, 9266,
        0, 0, 2, -1, 8822,   2, -1, 0, -1, 8216,   2, 0, -2, -1, 4324,
        2, 0, 1, 1, 4200,   2, 1, 0, -1, -3359,   2, -1, -1, 1, 2463,
        2, -1, 0, 1, 2211,   2, -1, -1, -1, 2065,   0, 1, -1, -1, -1870,
        4, 0, -1, -1, 1828,   0, 1, 0, 1, -1794,   0, 0, 0, 3, -1749,
        0, 1, -1, 1, -1565,   1, 0, 0, 1, -1491,   0, 1, 1, 1, -1475,
        0, 1, 1, -1, -1410,   0, 1, 0, -1, -1344,   1, 0, 0, -1, -1335,
        0, 0, 3, 1, 1107,   4, 0, 0, -1, 1021,   4, 0, -1, 1, 833,
        0, 0, 1, -3, 777,   4, 0, -2, 1, 671,   2, 0, 0, -3, 607,
        2, 0, 2, -1, 596,   2, -1, 1, -1, 491,   2, 0, -2, 1, -451,
        0, 0, 3, -1, 439,   2, 0, 2, 1, 422,   2, 0, -3, -1, 421,
        2, 1, -1, 1, -366,   2, 1, 0, 1, -351,   4, 0, 0, 1, 331,
        2, -1, 1, 1, 315,   2, -2, 0, -1, 302,   0, 0, 1, 3, -283,
        2, 1, 1, -1, -229,   1, 1, 0, -1, 223,   1, 1, 0, 1, 223,
        0, 1, -2, -1, -220,   2, 1, -1, -1, -220,   1, 0, 1, 1, -185,
        2, -1, -2, -1, 181,   0, 1, 2, 1, -177,   4, 0, -2, -1, 176,
        4, -1, -1, -1, 166,   1, 0, 1, -1, -164,   4, 0, 1, -1, 132,
        1, 0, -1, -1, -119,   4, -1, 0, -1, 115,   2, -2, 0, 1, 107}

    Public Sub MOON(ByVal T As Double, ByRef LAMBDA As Double, ByRef BETA As Double, ByRef R As Double)
        Dim LM, D, M, MM, F, A1, A2, A3, E, ARG, FAC, SL, SR, SB As Double
        Dim I As Integer

        ' Mean longitude of the Moon, mean elongation, mean anomalies of the Sun and the Moon,
        ' argument of latitude (degrees).
        LM = 218.3164477 + (481267.88123421 + (-0.0015786 + (1.0 / 538841.0 - T / 65194000.0) * T) * T) * T
        D = 297.8501921 + (445267.1114034 + (-0.0018819 + (1.0 / 545868.0 - T / 113065000.0) * T) * T) * T
        M = 357.5291092 + (35999.0502909 + (-0.0001536 + T / 24490000.0) * T) * T
        MM = 134.9633964 + (477198.8675055 + (0.0087414 + (1.0 / 69699.0 - T / 14712000.0) * T) * T) * T
        F = 93.272095 + (483202.0175233 + (-0.0036539 + (-1.0 / 3526000.0 + T / 863310000.0) * T) * T) * T
        A1 = 119.75 + 131.849 * T
        A2 = 53.09 + 479264.29 * T
        A3 = 313.45 + 481266.484 * T
        ' Decreasing eccentricity of the Earth's orbit, applied once per multiple of M.
        E = 1.0 - (0.002516 + 0.0000074 * T) * T

        SL = 0.0
        SR = 0.0
        For I = 0 To TabLR.Length - 1 Step 6
            ARG = (TabLR(I) * D + TabLR(I + 1) * M + TabLR(I + 2) * MM + TabLR(I + 3) * F) * RAD
            FAC = If(TabLR(I + 1) = 0, 1.0, If(Math.Abs(TabLR(I + 1)) = 1, E, E * E))
            SL += FAC * TabLR(I + 4) * Math.Sin(ARG)
            SR += FAC * TabLR(I + 5) * Math.Cos(ARG)
        Next
        SB = 0.0
        For I = 0 To TabB.Length - 1 Step 5
            ARG = (TabB(I) * D + TabB(I + 1) * M + TabB(I + 2) * MM + TabB(I + 3) * F) * RAD
            FAC = If(TabB(I + 1) = 0, 1.0, If(Math.Abs(TabB(I + 1)) = 1, E, E * E))
            SB += FAC * TabB(I + 4) * Math.Sin(ARG)
        Next
        ' Venus (A1), Jupiter (A2) and the flattening of the Earth.
        SL += 3958 * Math.Sin(A1 * RAD) + 1962 * Math.Sin((LM - F) * RAD) + 318 * Math.Sin(A2 * RAD)
        SB += -2235 * Math.Sin(LM * RAD) + 382 * Math.Sin(A3 * RAD) + 175 * Math.Sin((A1 - F) * RAD) _
            + 175 * Math.Sin((A1 + F) * RAD) + 127 * Math.Sin((LM - MM) * RAD) - 115 * Math.Sin((LM + MM) * RAD)

        LAMBDA = MyMod(LM + SL / 1000000.0)
        BETA = SB / 1000000.0
        R = (385000.56 + SR / 1000.0) / ER
    End Sub
End Module
