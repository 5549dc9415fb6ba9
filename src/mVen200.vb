''' <summary>
''' Heliocentric position of Venus: ecliptic longitude L and latitude B in degrees and radius R
''' in AU, mean equinox of date.
''' </summary>
Module mVen200

    '/**********************************************************************/
    '/*   Venus from the planetary theory VSOP87 (Bretagnon & Francou,     */
    '/*   1988), version D (ecliptic and equinox of date), truncated as in */
    '/*   Meeus, Astronomical Algorithms, appendix III, less the terms     */
    '/*   that stay below 1e-6 rad (AU) from 1800 to 2200 (|tau| <= 0.2). */
    '/*   Input: time in Julian centuries since J2000. Light time ignored. */
    '/**********************************************************************/
    ''' <summary>
    ''' Terms A, B, C of A*cos(B + C*tau), tau in Julian millennia since J2000, A in 1e-8 rad
    ''' (L, B) or 1e-8 AU (R). Series n is multiplied by tau^n.
    ''' </summary>
    Private ReadOnly L0 As Double() = {
        317614667, 0, 0, 1353968, 5.5931332, 10213.2855462, 89892, 5.3065, 20426.57109,
        5477, 4.4163, 7860.4194, 3456, 2.6996, 11790.6291, 2372, 2.9938, 3930.2097,
        1664, 4.2502, 1577.3435, 1438, 4.1575, 9683.5946, 1317, 5.1867, 26.2983,
        1201, 6.1536, 30639.8566, 769, 0.816, 9437.763, 761, 1.95, 529.691,
        708, 1.065, 775.523, 585, 3.998, 191.448, 500, 4.123, 15720.839,
        429, 3.586, 19367.189, 327, 5.677, 5507.553, 326, 4.591, 10404.734,
        232, 3.163, 9153.904, 180, 4.653, 1109.379, 155, 5.57, 19651.048,
        128, 4.226, 20.775, 128, 0.962, 5661.332, 106, 1.537, 801.821}
    Private ReadOnly L1 As Double() = {
        1021352943053, 0, 0, 95708, 2.46424, 10213.28555, 14445, 0.51625, 20426.57109}
    Private ReadOnly L2 As Double() = {
        54127, 0, 0, 3891, 0.3451, 10213.2855}
    Private ReadOnly B0 As Double() = {
        5923638, 0.2670278, 10213.2855462, 40108, 1.14737, 20426.57109, 32815, 3.14159, 0,
        1011, 1.0895, 30639.8566, 149, 6.254, 18073.705, 138, 0.86, 1577.344,
        130, 3.672, 9437.763, 120, 3.705, 2352.866, 108, 4.539, 22003.915}
    Private ReadOnly B1 As Double() = {
        513348, 1.803643, 10213.285546, 4380, 3.3862, 20426.5711, 199, 0, 0}
    Private ReadOnly B2 As Double() = {
        22378, 3.38509, 10213.28555, 282, 0, 0}
    Private ReadOnly R0 As Double() = {
        72334821, 0, 0, 489824, 4.021518, 10213.285546, 1658, 4.9021, 20426.5711,
        1632, 2.8455, 7860.4194, 1378, 1.1285, 11790.6291, 498, 2.587, 9683.595,
        374, 1.423, 3930.21, 264, 5.529, 9437.763, 237, 2.551, 15720.839,
        222, 2.013, 19367.189, 126, 2.728, 1577.344, 119, 3.02, 10404.734}
    Private ReadOnly R1 As Double() = {
        34551, 0.89199, 10213.28555, 234, 3.142, 0}
    Private ReadOnly LS As Double()() = {L0, L1, L2}
    Private ReadOnly BS As Double()() = {B0, B1, B2}
    Private ReadOnly RS As Double()() = {R0, R1}
    Public Sub VEN200(ByVal T As Double, ByRef L As Double, ByRef B As Double, ByRef R As Double)
        VSOP87(LS, BS, RS, T, L, B, R)
    End Sub
End Module
