''' <summary>
''' Turns heliocentric planet and geocentric sun coordinates into Earth-to-planet vectors,
''' optionally shifted by velocity times distance.
''' </summary>
Module mGeocen
    'Übersetzung des Deklarationsteils:
    Const P2 = 6.283185307
    ''' <summary>
    ''' Module-level state is shared by all calls to GEOCEN.
    ''' </summary>
    Dim DL, DB, DR, DLS, DBS, DRS, FAC, VX, VY, VZ, VXS, VYS, VZS, M As Double
    ''' <summary>
    ''' Returns the fractional part in [0,1). For example 2.3 gives 0.3 and -0.25 gives 0.75.
    ''' </summary>
    Private Function FRAC(ByVal x As Double) As Double
        x = x - Int(x)
        If (x < 0) Then
            x = x + 1
        End If
        Dim RetVal As Double = x
        Return RetVal
    End Function


    Public Sub GEOCEN(ByVal T As Double, ByVal LP As Double, ByVal BP As Double, ByVal RP As Double, ByVal LS As Double, ByVal BS As Double, _
    ByVal RS As Double, ByVal IPLAN As Integer, ByVal IMODE As Integer, ByRef xp As Double, ByRef yp As Double, ByRef zp As Double, ByRef xs As Double, _
    ByRef ys As Double, ByRef zs As Double, ByRef x As Double, ByRef y As Double, ByRef Z As Double, ByRef delta0 As Double)
        '   GEOCEN  GEOZENTRISCHE KOORDINATEN AUS HELIOZENTRISCHEN
        '   ======================================================
        'Eingabeparameter: T     ZEIT IN JULIANISCHEN JAHRHUNDERTEN SEIT J2000
        '                  LP,BP,RP  LAENGE, BREITE UND RADIUS D. PLANETEN =
        '                  KOMPONENTEN D. VEKTORS AUSGEHEND VON SONNENMITTELPUNKT
        '                  HIN ZUM PLANETEN

        '                  LS,BS,RS  LAENGE, BREITE UND RADIUS D. SONNE =
        '                  KOMPONENTEN D. VEKTORS AUSGEHEND VON ERDMITTELPUNKT
        '                  HIN ZUM SONNENMITTELPUNKT

        '                  IPLAN  NUMMER D. SYSTEMS: 1=MERKUR, 2=VENUS, 4=MARS,..
        '                  IPLAN=3 ERDBAHN, IPLAN=0 SONNENSYSTEMSCHWERPUNKT

        '                  IMODE  1, FALLS ABERR. UM PLANETENBEWEG. ANGEBRACHT
        '                  2, FALLS ABERR. U.SONNENBEWEG. H.U. VR. ANGEBRACHT

        'Ausgabeparameter:
        '      XP,YP,ZP  KOMPONENTEN DES VEKTORS AUSGEHEND VON SONNENMITTELPUNKT
        '                  HIN ZUM PLANETEN

        '      XS,YS,ZS  KOMPONENTEN DES VEKTORS AUSGEHEND VON ERDMITTELPUNKT
        '                  HIN ZUM SONNENMITTELPUNKT

        '      X,Y,Z     KOMPONENTEN DES VEKTORS AUSGEHEND VON ERDMITTELPUNKT
        '                  HIN ZUM PLANETEN, JE NACH IMODE MIT ABERRATION

        '      DELTA0  ABSTAND DES PLANETEN VON DER ERDE

        DL = 0
        DB = 0
        DR = 0
        DLS = 0
        DBS = 0
        DRS = 0

        ' IMODE of 0 or less skips every rate. All velocities are then zero, and the final Select
        ' applies no correction.
        If IMODE <= 0 Then GoTo 1

        'Sonne:
        M = P2 * FRAC(0.9931266 + 99.9973604 * T)

        ' DLS, DRS and DBS are rates of the sun's longitude, radius and latitude. M is the
        ' fractional revolution times P2, in radians.
        DLS = 172 + 5.75 * Math.Sin(M)
        DRS = 2.87 * Math.Cos(M)
        DBS = 0
        ' IPLAN values without a case leave the planet's rates at zero.
        Select Case IPLAN
            Case 0
                'SONNENSYSTEMSCHWERPUNKT, BEWEGUNG DER SONNE RELATIV ZU ERDE
                DL = 0
                DB = 0
                DR = 0
                GoTo 1

            Case 1
                'MERKUR
                M = P2 * FRAC(0.4855407 + 415.2014314 * T)
                DL = 714 + 292.66 * Math.Cos(M) + 71.96 * Math.Cos(2 * M) + 18.16 * Math.Cos(3 * M) + 4.61 * Math.Cos(4 * M) + 3.81 * Math.Sin(2 * M) + 2.43 * Math.Sin(3 * M) + 1.08 * Math.Sin(4 * M)

                DR = 55.94 * Math.Sin(M) + 11.36 * Math.Sin(2 * M) + 2.6 * Math.Sin(3 * M)
                DB = 73.4 * Math.Cos(M) + 29.82 * Math.Cos(2 * M) + 10.22 * Math.Cos(3 * M) + 3.28 * Math.Cos(4 * M)
                DB = DB - 40.44 * Math.Sin(M) - 16.55 * Math.Sin(2 * M) - 5.56 * Math.Sin(3 * M) - 1.72 * Math.Sin(4 * M)

            Case 2
                'VENUS
                M = P2 * FRAC(0.1400197 + 162.5494552 * T)
                DL = 280 + 3.79 * Math.Cos(M)
                DR = 1.37 * Math.Sin(M)
                DB = 9.54 * Math.Cos(M)
                DB = DB - 13.57 * Math.Sin(M)

            Case 3
                'ERDBAHN
                DL = DLS
                DR = DRS
                DB = -DBS
                ' The Earth orbit takes the sun's rates, with latitude negated.
                GoTo 1

            Case 4
                'MARS
                M = P2 * FRAC(0.0538553 + 53.1662736 * T)
                DL = 91.5 + 17.07 * Math.Cos(M) + 2.03 * Math.Cos(2 * M)
                DR = 12.98 * Math.Sin(M) + 1.21 * Math.Cos(2 * M)
                DB = 0.83 * Math.Cos(M) + 2.8 * Math.Sin(M)

            Case 5
                'JUPITER
                M = P2 * FRAC(0.0565314 + 8.4302963 * T)
                DL = 14.5 + 1.41 * Math.Cos(M)
                DR = 3.66 * Math.Sin(M)
                DB = 0.33 * Math.Sin(M)

            Case 6
                'SATURN
                M = P2 * FRAC(0.8829867 + 3.3947688 * T)
                DL = 5.84 + 0.65 * Math.Cos(M)
                DR = 3.09 * Math.Sin(M)
                DB = 0.24 * Math.Cos(M)

            Case 7
                'URANUS
                M = P2 * FRAC(0.3967117 + 1.1902849 * T)
                DL = 2.05 + 0.19 * Math.Cos(M)
                DR = 1.86 * Math.Sin(M)
                DB = -0.03 * Math.Sin(M)

            Case 8
                'NEPTUN
                M = P2 * FRAC(0.7214906 + 0.6068526 * T)
                DL = 1.04 + 0.02 * Math.Cos(M)
                DR = 0.27 * Math.Sin(M)
                DB = 0.03 * Math.Sin(M)

            Case 9
                'PLUTO
                M = P2 * FRAC(0.0385795 + 0.4026667 * T)
                DL = 0.69 + 0.34 * Math.Cos(M) + 0.12 * Math.Cos(2 * M) + 0.05 * Math.Cos(3 * M)
                DR = 6.66 * Math.Sin(M) + 1.64 * Math.Sin(2 * M)
                DB = -0.08 * Math.Cos(M)
                DB = DB - 0.17 * Math.Sin(M) - 0.09 * Math.Sin(2 * M)

            Case 10
        End Select

1:
        ' Both vectors are built with velocity, even when every rate is zero.
        POSVEL(LS, BS, RS, DLS, DBS, DRS, xs, ys, zs, VXS, VYS, VZS)
        POSVEL(LP, BP, RP, DL, DB, DR, xp, yp, zp, VX, VY, VZ)


        'BEMERKUNG: VON ERDEMITTELPUNKT NACH PLANETEN
        x = xp + xs
        y = yp + ys
        Z = zp + zs

        ' Earth-to-planet is sun-to-planet plus Earth-to-sun. delta0 is in the same unit as RP and
        ' RS.
        delta0 = Math.Sqrt(x * x + y * y + Z * Z)

        ' For the Earth orbit, the result and the distance are forced to zero, so FAC becomes zero
        ' too.
        If IPLAN = 3 Then
            x = 0
            y = 0
            Z = 0
            delta0 = 0
        End If

        ' FAC grows with distance. For example, delta0 = 2 gives FAC = 0.00578 * 2 * 0.0001 =
        ' 1.156e-6.
        FAC = 0.00578 * delta0 * 0.0001

        Select Case IMODE
            Case 1
                x = x - FAC * VX
                y = y - FAC * VY
                Z = Z - FAC * VZ

            Case 2
                ' Mode 2 also subtracts the sun's velocity.
                x = x - FAC * (VX + VXS)
                y = y - FAC * (VY + VYS)
                Z = Z - FAC * (VZ + VZS)

            Case Else
                'KEINE ABERRATIONSKORREKTUR
        End Select

    End Sub
    ''' <summary>
    ''' Converts spherical coordinates to Cartesian ones. Each velocity is the product-rule
    ''' derivative of its position formula, using the rates DL, DB and DR.
    ''' </summary>
    Private Sub POSVEL(ByVal l As Double, ByVal b As Double, ByVal r As Double, ByVal DL As Double, ByVal DB As Double, ByVal DR As Double, ByRef x As Double, ByRef y As Double, ByRef Z As Double, ByRef VX As Double, ByRef VY As Double, ByRef VZ As Double)

        'Eingabeparameter  l,b,r sphär. KUGELKOORDINATEN
        'Ausgabe           x,y,z Position, VX,VY,VZ Geschwindigkeit
        Dim cl As Double
        Dim SL As Double
        cl = mMyMath.CS(l)
        SL = mMyMath.SN(l)
        Dim cb As Double
        Dim sb As Double
        cb = mMyMath.CS(b)
        sb = mMyMath.SN(b)
        x = r * cl * cb
        VX = DR * cl * cb - DL * r * SL * cb - DB * r * cl * sb
        y = r * SL * cb
        VY = DR * SL * cb + DL * r * cl * cb - DB * r * SL * sb
        Z = r * sb
        VZ = DR * sb + DB * r * cb
    End Sub
End Module
