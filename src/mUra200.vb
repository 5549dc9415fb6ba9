''' <summary>
''' Computes heliocentric longitude, latitude and radius of the planet from T, counted in Julian
''' centuries, by summing trigonometric series over four mean angles. URA200 resets the sums and
''' computes M5 to M8. It builds cosine and sine tables of multiples of M7, then calls four
''' perturbation routines that fill further tables and add terms through TERM. All of these share
''' module-level arrays and accumulators, so the tables must be filled in this order before the
''' final sums are scaled into l, b and r.
''' </summary>
Module mUra200

    '/**********************************************************************/
    '/*                        Uranus 200, 1987                            */
    '/*                                                                    */
    '/*   This subroutine computes the heliocentric spherical coordinates  */
    '/*   of Uranus referred to the mean dynamical equinox of J2000,       */
    '/*   given the time in Julian centuries since J2000.                  */
    '/*   The light-time correction due to the motion of the planet is    */
    '/*   ignored in this subroutine.  The free term of the series for    */
    '/*   the longitude is not given in Bretagnon's paper and cannot be   */
    '/*   used for the critical time period near the present.  For the    */
    '/*   distance free term see Astron. Astrophys. 134, 35 (1984).       */
    '/*   This code is designed to be called by a user-written driver.     */
    '/*   It uses no I/O or system functions.                              */
    '/*                                                                    */
    '/*   Inputs:                                                          */
    '/*                Tueb        time in Julian centuries since J2000    */
    '/*                                                                    */
    '  From VSOP82 theory by P. Bretagnon            */
    '  Astron. Astrophys. 114, 278 (1982)              */
    Private Const P2 = 6.283185307
    ''' <summary>
    ''' C7 and S7 hold the cosine and sine of k*M7 for k from -2 to 7, stored at index k+2.
    ''' </summary>
    Private C7(9), S7(9) As Double
    ''' <summary>
    ''' c and S hold the cosine and sine of the partner argument for multiplier I (from -8 to 0) at
    ''' index I+8; each perturbation routine rebuilds the entries it reads.
    ''' </summary>
    Private c(8), S(8) As Double
    Private M5, M6, M7, M8 As Double
    ''' <summary>
    ''' U and v carry the cosine and sine of the last term's argument from one TERM call to the
    ''' next, while DL, DR and DB accumulate the series.
    ''' </summary>
    Private U, v, DL, DR, DB, T As Double
    ''' <summary>
    ''' Uses the angle-sum identities to get the cosine and sine of a+b from those of a and b, so
    ''' multiples need only one Cos/Sin pair.
    ''' </summary>
    Private Sub ADDTHE(ByVal C1 As Double, ByVal S1 As Double, ByVal C2 As Double, ByVal S2 As Double, ByRef c As Double, ByRef S As Double)
        c = C1 * C2 - S1 * S2
        S = S1 * C2 + C1 * S2
    End Sub
    ''' <summary>
    ''' Fraction of a revolution in [0,1), so that large T does not feed huge angles to Cos and Sin.
    ''' Shared by the series of mSun200, mJup200, mSat200 and mPlu200.
    ''' </summary>
    Friend Function FRAC(ByVal x As Double) As Double
        ' Int rounds toward minus infinity, so FRAC(-0.25) = -0.25 - (-1) = 0.75.
        x -= Int(x)
        If x < 0.0 Then x += 1
        Return x

    End Function
    Private Sub PERTJSU()
        c(7) = Math.Cos(M6)
        S(7) = -Math.Sin(M6)
        ' Entry 4 is the combined angle -4*M6+2*M5; the loop then adds -M6 twice, giving
        ' -5*M6+2*M5 at index 3 and -6*M6+2*M5 at index 2.
        c(4) = Math.Cos(-4 * M6 + 2 * M5)
        S(4) = Math.Sin(-4 * M6 + 2 * M5)
        For I As Integer = -4 To -5 Step -1
            ADDTHE(c(I + 8), S(I + 8), c(7), S(7), c(I - 1 + 8), S(I - 1 + 8))
        Next
        TERM(-2, -4, 0, -0.7, 0.4, -1.5, -2.5, 0, 0)
        TERM(-1, -4, 0, -0.1, -0.1, -2.2, 1, 0, 0)
        TERM(1, -5, 0, 0.1, -0.4, 1.4, 0.2, 0, 0)
        TERM(1, -6, 0, 0.4, 0.5, -0.8, -0.8, 0, 0)
        TERM(2, -6, 0, 5.7, 6.3, 28.5, -25.5, 0, 0)
        TERM(2, -6, 1, 0.1, -0.2, -1.1, -0.6, 0, 0)
        TERM(3, -6, 0, -1.4, 29.2, -11.4, 1.1, 0, 0)
        TERM(3, -6, 1, 0.8, -0.4, 0.2, 0.3, 0, 0)
        TERM(4, -6, 0, 0, 1.3, -6, -0.1, 0, 0)
    End Sub
    Private Sub PERTJUP()
        ' Index 8 stands for multiplier 0; PERTNEP's I=0 terms read it, so PERTJUP must run before
        ' PERTNEP.
        c(8) = 1
        S(8) = 0
        c(7) = Math.Cos(M5)
        ' The negated sine makes entry 7 the angle -M5, so index I+8 holds I*M5 for negative I,
        ' and entry 6 becomes -2*M5.
        S(7) = -Math.Sin(M5)
        ADDTHE(c(7), S(7), c(7), S(7), c(6), S(6))
        TERM(-1, -1, 0, 0.0, 0, -0.1, 1.7, -0.1, 0)
        TERM(0, -1, 0, 0.5, -1.2, 18.9, 9.1, -0.9, 0.1)
        TERM(1, -1, 0, -21.2, 48.7, -455.5, -198.8, 0, 0)
        TERM(1, -2, 0, -0.5, 1.2, -10.9, -4.8, 0, 0)
        TERM(2, -1, 0, -1.3, 3.2, -23.2, -11.1, 0.3, 0.1)
        TERM(2, -2, 0, -0.2, 0.2, 1.1, 1.5, 0, 0)
        TERM(3, -1, 0, 0.0, 0.2, -1.8, 0.4, 0.0, 0.0)
    End Sub
    Private Sub PERTNEP()
        Dim I As Integer

        c(7) = Math.Cos(M8)
        S(7) = -Math.Sin(M8)
        ' Each pass adds -M8 to the entry above, filling indices 6 down to 0 with -2*M8 through
        ' -8*M8; TERM(7,-8,...) reads index 0.
        For I = -1 To -7 Step -1
            ADDTHE(c(I + 8), S(I + 8), c(7), S(7), c(I - 1 + 8), S(I - 1 + 8))
        Next I

        TERM(1, 0, 0, -78.1, 19518.1, -90718.2, -334.7, 2759.5, -311.9)
        TERM(1, 0, 1, -81.6, 107.7, -497.4, -379.5, -2.8, -43.7)
        TERM(1, 0, 2, -6.6, -3.1, 14.4, -30.6, -0.4, -0.5)
        TERM(1, 0, 3, 0, -0.5, 2.4, 0, 0, 0)
        TERM(2, 0, 0, -2.4, 586.1, -2145.2, -15.3, 130.6, -14.3)
        TERM(2, 0, 1, -4.5, 6.6, -24.2, -17.8, 0.7, -1.6)
        TERM(2, 0, 2, -0.4, 0, 0.1, -1.4, 0, 0)
        TERM(3, 0, 0, 0, 24.5, -76.2, -0.6, 7.0, -0.7)
        TERM(3, 0, 1, -0.2, 0.4, -1.4, -0.8, 0.1, -0.1)
        TERM(4, 0, 0, 0, 1.1, -3, 0.1, 0.4, 0)
        TERM(-1, -1, 0, -0.2, 0.2, 0.7, 0.7, -0.1, 0)
        TERM(0, -1, 0, -2.8, 2.5, 8.7, 10.5, -0.4, -0.1)
        TERM(1, -1, 0, -28.4, 20.3, -51.4, -72, 0, 0)
        TERM(1, -2, 0, -0.6, -0.1, 4.2, -14.6, 0.2, 0.4)
        TERM(1, -3, 0, 0.2, 0.5, 3.4, -1.6, -0.1, 0.1)
        TERM(2, -1, 0, -1.8, 1.3, -5.5, -7.7, 0, 0.3)
        TERM(2, -2, 0, 29.4, 10.2, -29, 83.2, 0, 0)
        TERM(2, -3, 0, 8.8, 17.8, -41.9, 21.5, -0.1, -0.3)
        TERM(2, -4, 0, 0, 0.1, -2.1, -0.9, 0.1, 0)
        TERM(3, -2, 0, 1.5, 0.5, -1.7, 5.1, 0.1, -0.2)
        TERM(3, -3, 0, 4.4, 14.6, -84.3, 25.2, 0.1, -0.1)
        TERM(3, -4, 0, 2.4, -4.5, 12, 6.2, 0, 0)
        TERM(3, -5, 0, 2.9, -0.9, 2.1, 6.2, 0.0, 0.0)
        TERM(4, -3, 0, 0.3, 1.0, -4.0, 1.1, 0.1, -0.1)
        TERM(4, -4, 0, 2.1, -2.7, 17.9, 14.0, 0, 0)
        TERM(4, -5, 0, 3.0, -0.4, 2.3, 17.6, -0.1, -0.1)
        TERM(4, -6, 0, -0.6, -0.5, 1.1, -1.6, 0, 0)
        TERM(5, -4, 0, 0.2, -0.2, 1.0, 0.8, 0, 0)
        TERM(5, -5, 0, -0.9, -0.1, 0.6, -7.1, 0, 0)
        TERM(5, -6, 0, -0.5, -0.6, 3.8, -3.6, 0, 0)
        TERM(5, -7, 0, 0, -0.5, 3.0, 0.1, 0, 0)
        TERM(6, -6, 0, 0.2, 0.3, -2.7, 1.6, 0.0, 0.0)
        TERM(6, -7, 0, -0.1, 0.2, -2.0, -0.4, 0, 0)
        TERM(7, -7, 0, 0.1, -0.2, 1.3, 0.5, 0, 0)
        TERM(7, -8, 0, 0.1, 0.0, 0.4, 0.9, 0, 0)
    End Sub
    Private Sub PERTSAT()
        c(7) = Math.Cos(M6)
        S(7) = -Math.Sin(M6)
        ' Fills indices 6 to 4 with -2*M6 to -4*M6, the lowest multiplier these terms use.
        For I As Integer = -1 To -3 Step -1
            ADDTHE(c(I + 8), S(I + 8), c(7), S(7), c(I - 1 + 8), S(I - 1 + 8))
        Next I

        TERM(0, -1, 0, 1.4, -0.5, -6.4, 9.0, -0.4, -0.8)
        TERM(1, -1, 0, -18.6, -12.6, 36.7, -336.8, 1, 0.3)
        TERM(1, -2, 0, -0.7, -0.3, 0.5, -7.5, 0.1, 0)
        TERM(2, -1, 0, 20.0, -141.6, -587.1, -107, 3.1, -0.8)
        TERM(2, -1, 1, 1.0, 1.4, 5.8, -4, 0, 0)
        TERM(2, -2, 0, 1.6, -3.8, -35.6, -16, 0, 0)
        TERM(3, -1, 0, 75.3, -100.9, 128.9, 77.5, -0.8, 0.1)
        TERM(3, -1, 1, 0.2, 1.8, -1.9, 0.3, 0, 0)
        TERM(3, -2, 0, 2.3, -1.3, -9.5, -17.9, 0, 0.1)
        TERM(3, -3, 0, -0.7, -0.5, -4.9, 6.8, 0, 0)
        TERM(4, -1, 0, 3.4, -5, 21.6, 14.3, -0.8, -0.5)
        TERM(4, -2, 0, 1.9, 0.1, 1.2, -12.1, 0, 0)
        TERM(4, -3, 0, -0.1, -0.4, -3.9, 1.2, 0, 0)
        TERM(4, -4, 0, -0.2, 0.1, 1.6, 1.8, 0, 0)
        TERM(5, -1, 0, 0.2, -0.3, 1.0, 0.6, -0.1, 0)
        TERM(5, -2, 0, -2.2, -2.2, -7.7, 8.5, 0, 0)
        TERM(5, -3, 0, 0.1, -0.2, -1.4, -0.4, 0, 0)
        TERM(5, -4, 0, -0.1, 0.0, 0.1, 1.2, 0, 0)
        TERM(6, -2, 0, -0.2, -0.6, 1.4, -0.7, 0.0, 0.0)
    End Sub
    Private Sub TERM(ByVal I7 As Integer, ByVal I As Integer, ByVal IT As Integer, ByVal DLC As Double, ByVal DLS As Double, ByVal DRC As Double, ByVal DRS As Double, ByVal DBC As Double, ByVal DBS As Double)
        ' With IT=0 the argument is I7*M7 plus the partner angle, taken from the two tables.
        If IT = 0 Then
            ADDTHE(C7(I7 + 2), S7(I7 + 2), c(I + 8), S(I + 8), U, v)
        Else
            ' For IT>0 this rescales the U and v left by the previous call and ignores I7 and I. A
            ' term with IT=n must therefore follow the same argument with IT=n-1: TERM(1,0,0),
            ' TERM(1,0,1), TERM(1,0,2) give cos, T·cos and T²·cos.
            U *= T
            v *= T
        End If
        DL = DL + DLC * U + DLS * v
        DR = DR + DRC * U + DRS * v
        DB = DB + DBC * U + DBS * v
    End Sub
    Public Sub URA200(ByVal Tueb As Double, ByRef l As Double, ByRef b As Double, ByRef r As Double)
        Dim I As Integer

        ' The accumulators must start at zero on every call because TERM only adds to them.
        T = Tueb
        DL = 0.0
        DR = 0.0
        DB = 0.0
        ' The angles are in radians, and FRAC is applied to revolutions first. At T=1, M5 uses
        ' 0.0564472+8.4302889 = 8.4867361, so only 0.4867361 of a turn is used.
        M5 = P2 * FRAC(0.0564472 + 8.4302889 * T)
        M6 = P2 * FRAC(0.8829611 + 3.3947583 * T)
        M7 = P2 * FRAC(0.3967117 + 1.1902849 * T)
        M8 = P2 * FRAC(0.7216833 + 0.6068528 * T)

        C7(2) = 1
        S7(2) = 0
        C7(3) = Math.Cos(M7)
        S7(3) = Math.Sin(M7)
        ' Each pass adds M7 to the previous multiple, filling C7(4..9) with 2*M7 to 7*M7.
        For I = 2 To 7
            ADDTHE(C7(I - 1 + 2), S7(I - 1 + 2), C7(3), S7(3), C7(I + 2), S7(I + 2))
        Next I
        ' Negative multiples come from cosine being even and sine odd: index 1 holds -M7 and index
        ' 0 holds -2*M7.
        For I = 1 To 2
            C7(0 - I + 2) = C7(I + 2)
            S7(0 - I + 2) = -S7(I + 2)
        Next I

        ' PERTJUP sets c(8) for PERTNEP, and every routine overwrites entry 7 and lower entries,
        ' so each builds its own table before adding terms.
        PERTJUP()
        PERTSAT()
        PERTNEP()
        PERTJSU()
        ' The sum is in arcseconds, since 1296000 = 360*3600 turns it into revolutions. At T=0 the
        ' fixed parts give 0.8701960 rev, about 313.27° before DL.
        l = 360.0 * FRAC(0.4734843 + M7 / P2 + ((5082.3 + 34.2 * T) * T + DL) / 1296000.0)
        ' DR is in units of 1e-5 of the constant term.
        r = 19.211991 + (-0.000333 - 0.000005 * T) * T + DR * 0.00001
        ' The latitude sum is in arcseconds and is divided by 3600 to give degrees.
        b = (-130.61 + (-0.54 + 0.04 * T) * T + DB) / 3600.0
    End Sub
End Module
