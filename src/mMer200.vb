''' <summary>
''' Heliocentric position of Mercury: ecliptic longitude L and latitude B in degrees and radius R
''' in AU, mean equinox of date.
''' </summary>
Module mMer200

    '/**********************************************************************/
    '/*   Mercury from the planetary theory VSOP87 (Bretagnon & Francou,   */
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
        440250710, 0, 0, 40989415, 1.48302034, 26087.90314157, 5046294, 4.4778549, 52175.8062831,
        855347, 1.165203, 78263.709425, 165590, 4.119692, 104351.612566, 34562, 0.77931, 130439.51571,
        7583, 3.7135, 156527.4188, 3560, 1.512, 1109.3786, 1803, 4.1033, 5661.332,
        1726, 0.3583, 182615.322, 1590, 2.9951, 25028.5212, 1365, 4.5992, 27197.2817,
        1017, 0.8803, 31749.2352, 714, 1.541, 24978.525, 644, 5.303, 21535.95,
        451, 6.05, 51116.424, 404, 3.282, 208703.225, 352, 5.242, 20426.571,
        345, 2.792, 15874.618, 343, 5.765, 955.6, 339, 5.863, 25558.212,
        325, 1.337, 53285.185, 273, 2.495, 529.691, 264, 3.917, 57837.138,
        260, 0.987, 4551.953, 239, 0.113, 1059.382, 235, 0.267, 11322.664,
        217, 0.66, 13521.751, 209, 2.092, 47623.853, 183, 2.629, 27043.503,
        182, 2.434, 25661.305, 176, 4.536, 51066.428, 173, 2.452, 24498.83,
        142, 3.36, 37410.567, 138, 0.291, 10213.286, 125, 3.721, 39609.655,
        118, 2.781, 77204.327, 106, 4.206, 19804.827}
    Private ReadOnly L1 As Double() = {
        2608814706223, 0, 0, 1126008, 6.2170397, 26087.9031416, 303471, 3.055655, 52175.806283,
        80538, 6.10455, 78263.70942, 21245, 2.83532, 104351.61257, 5592, 5.8268, 130439.5157,
        1472, 2.5185, 156527.4188}
    Private ReadOnly L2 As Double() = {
        53050, 0, 0, 16904, 4.69072, 26087.90314, 7397, 1.3474, 52175.8063,
        3018, 4.4564, 78263.7094}
    Private ReadOnly B0 As Double() = {
        11737529, 1.98357499, 26087.90314157, 2388077, 5.0373896, 52175.8062831, 1222840, 3.1415927, 0,
        543252, 1.796444, 78263.709425, 129779, 4.832325, 104351.612566, 31867, 1.58088, 130439.51571,
        7963, 4.6097, 156527.4188, 2014, 1.3532, 182615.322, 514, 4.378, 208703.225,
        209, 2.02, 24978.525, 208, 4.918, 27197.282, 132, 1.119, 234791.128,
        121, 1.813, 53285.185, 100, 5.657, 20426.571}
    Private ReadOnly B1 As Double() = {
        429151, 3.501698, 26087.903142, 146234, 3.141593, 0, 22675, 0.01515, 52175.80628,
        10895, 0.4854, 78263.70942, 6353, 3.4294, 104351.6126, 2496, 0.1605, 130439.5157,
        860, 3.185, 156527.419}
    Private ReadOnly B2 As Double() = {
        11831, 4.79066, 26087.90314, 1914, 0, 0}
    Private ReadOnly R0 As Double() = {
        39528272, 0, 0, 7834132, 6.1923372, 26087.9031416, 795526, 2.959897, 52175.806283,
        121282, 6.010642, 78263.709425, 21922, 2.7782, 104351.61257, 4354, 5.8289, 130439.5157,
        918, 2.597, 156527.419, 290, 1.424, 25028.521, 260, 3.028, 27197.282,
        202, 5.647, 182615.322, 201, 5.592, 31749.235, 142, 6.253, 24978.525,
        100, 3.734, 21535.95}
    Private ReadOnly R1 As Double() = {
        217348, 4.656172, 26087.903142, 44142, 1.42386, 52175.80628, 10094, 4.47466, 78263.70942,
        2433, 1.2423, 104351.6126, 1624, 0, 0, 604, 4.293, 130439.516}
    Private ReadOnly R2 As Double() = {
        3118, 3.0823, 26087.9031}
    Private ReadOnly LS As Double()() = {L0, L1, L2}
    Private ReadOnly BS As Double()() = {B0, B1, B2}
    Private ReadOnly RS As Double()() = {R0, R1, R2}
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
    Public Sub MER200(ByVal T As Double, ByRef L As Double, ByRef B As Double, ByRef R As Double)
        Dim TAU As Double = T / 10.0
        ' The series give radians and AU in units of 1e-8.
        L = MyMod(SERIES(LS, TAU) / 100000000.0 * 180.0 / Math.PI)
        B = SERIES(BS, TAU) / 100000000.0 * 180.0 / Math.PI
        R = SERIES(RS, TAU) / 100000000.0
    End Sub
End Module
