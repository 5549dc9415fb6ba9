''' <summary>
''' Lunar node and Black Moon Lilith (mean lunar apogee). Longitudes in degrees, mean equinox of
''' date, speeds as the change over 0.042 days like the planets' speeds in mPlaneten; formulas of the lunar theory ELP-2000/82 as given in Meeus,
''' Astronomical Algorithms, chapters 47 and 50.
''' </summary>
Module mMyMath2

    ''' <summary>
    ''' Mean distance of the Moon in Earth radii (the unit of MOON) and eccentricity of its orbit.
    ''' The node and Lilith lie on the ecliptic at this distance (Lilith at the apogee distance),
    ''' which is all that the horizon conversion in mPlaneten needs.
    ''' </summary>
    Private Const MoonDistance = 60.268
    Private Const MoonExcentricity = 0.0549

    ''' <summary>
    ''' Called from mPlaneten.Initialize. The routines below work from constants only, so
    ''' there is nothing to prepare.
    ''' </summary>
    Public Sub Init_AQMOD2()
    End Sub

    'Mittlerer aufsteigender Mondknoten, T in julianischen Jahrhunderten seit J2000
    Private Function MeanNode(ByVal T As Double) As Double
        Return MyMod(125.0445479 + (-1934.1362891 + (0.0020754 + (1.0 / 467441.0 - T / 60616000.0) * T) * T) * T)
    End Function

    ''' <summary>
    ''' Mean ascending lunar node for the Julian day JD: longitude L, distance R, latitude B and
    ''' Speed (negative, the node moves backwards once in 18.6 years).
    ''' </summary>
    Public Sub Calc_mean_Node(ByVal JD As Double, ByRef L As Double, ByRef R As Double, ByRef B As Double, ByRef Speed As Double)
        Dim T As Double = (JD - 2451545.0) / 36525.0
        L = MeanNode(T)
        R = MoonDistance
        B = 0.0
        Speed = 0.042 * (-1934.1362891 + (2.0 * 0.0020754 + (3.0 / 467441.0 - 4.0 * T / 60616000.0) * T) * T) / 36525.0
    End Sub

    ''' <summary>
    ''' Black Moon Lilith, the mean apogee of the lunar orbit (mean perigee + 180), for the Julian
    ''' day JD: longitude L, distance R, latitude B and Speed (once round in 8.85 years).
    ''' </summary>
    Public Sub Calc_Lilith(ByVal JD As Double, ByRef L As Double, ByRef R As Double, ByRef B As Double, ByRef Speed As Double)
        Dim T As Double = (JD - 2451545.0) / 36525.0
        L = MyMod(263.3532465 + (4069.0137287 + (-0.01032 + (-1.0 / 80053.0 + T / 18999000.0) * T) * T) * T)
        R = MoonDistance * (1.0 + MoonExcentricity)
        B = 0.0
        Speed = 0.042 * (4069.0137287 + (-2.0 * 0.01032 + (-3.0 / 80053.0 + 4.0 * T / 18999000.0) * T) * T) / 36525.0
    End Sub

    'Wahrer Mondknoten: mittlerer Knoten plus die periodischen Hauptterme
    Private Function TrueNode(ByVal T As Double) As Double
        Dim D, M, MM, F As Double
        D = 297.8501921 + 445267.1114034 * T
        M = 357.5291092 + 35999.0502909 * T
        MM = 134.9633964 + 477198.8675055 * T
        F = 93.272095 + 483202.0175233 * T
        Return MyMod(MeanNode(T) - 1.4979 * SN(2.0 * (D - F)) - 0.15 * SN(M) - 0.1226 * SN(2.0 * D) _
                     + 0.1176 * SN(2.0 * F) - 0.0801 * SN(2.0 * (MM - F)))
    End Function

    ''' <summary>
    ''' True ascending lunar node for T (Julian centuries since J2000): longitude L and Speed, the
    ''' change over 0.042 days.
    ''' </summary>
    Public Sub Mondknoten(ByVal T As Double, ByRef L As Double, ByRef Speed As Double)
        L = TrueNode(T)
        Speed = TrueNode(T + 0.042 / 36525.0) - L
        If Speed > 180.0 Then Speed -= 360.0
        If Speed <= -180.0 Then Speed += 360.0
    End Sub
End Module
