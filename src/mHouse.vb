' Computes the twelve house cusps and the AC, MC, DC and IC points of a horoscope and writes them
' into the clHoroskop object, and fills WPF combo boxes with house-system and house-number
' choices. CalculateHouses first obtains a sidereal time in hours in a way that depends on the
' horoscope type. It converts that time to degrees and passes it to the per-system functions
' (pl_MC, pl_AC, HousePl, HouseKo, Regiomontanus, Campanus, Equal), which supply cusps 1, 2, 3,
' 10, 11 and 12; the other six cusps are their opposites. InHouse and inHouseDetail only read the
' stored Houses array, so they give meaningful answers only after CalculateHouses has run for the
' same horoscope. CalculateSternzeitFromMC runs pl_MC in reverse by searching for the sidereal
' time that yields a given MC.
Imports System.Windows

Friend Module mHouse

    ''' <summary>
    ''' rPi is used in place of Math.PI in several functions below; multiplying by rad turns degrees
    ''' into radians, and dividing by it turns radians back into degrees.
    ''' </summary>
    Private Const rPi As Double = 3.14159265358979
    Private Const rPiHalf As Double = rPi / 2
    Private Const rDegMax As Double = 360
    Private Const rDegHalf As Double = 180
    Private Const rDegQuad As Double = 90
    Private Const rad As Double = rPi / 180

    ''' <summary>
    ''' The numeric value is what clHoroskop.HouseSystem holds, and a negative value means "no house
    ''' system" everywhere in this module. KompositMittel has no cusp branch in CalculateHouses, so
    ''' outside a composite it ends in the fallback that sets HouseSystem to -1.
    ''' </summary>
    Public Enum eHouseSystem                    'entspricht Index in Übersetzungstabelle
        Placidus = 0
        Regiomontanus = 1
        Koch = 2
        Equal = 3
        Equal_MCH10 = 4
        Whole_AS = 5
        Whole_SS = 6
        Campanus = 7
        KompositMittel = 8
        Vehlow = 9
        Porphyrius = 10
    End Enum

    'Calculate Houseposition (Views.Houses or others)
    Public Sub CalculateHouses(pHoroskop As clHoroskop)

        ' The order of the checks matters: a negative house system or a missing date returns
        ' early, before any AC/MC planet point is written.
        If pHoroskop Is Nothing Then Return

        Dim rSternzeit As Double 'Sternzeit in Std.
        Dim rMC, rAsc As Double 'MC,AC
        Dim rHD, rVD As Double 'HEilpunkte Dreieck und Viereck
        Dim rH2, rH3 As Double 'Aspektpkunkte
        Dim rHouse11, rHouse12 As Double
        Dim rDate As Double

        ' Only cusps 1 to 12 are zeroed here; index 0 and the AC/MC points keep their previous
        ' values.
        If pHoroskop.HouseSystem < 0 Then             'wird unbekannte Methode verwendet - alle houses auf 0
            For h As Integer = 1 To 12
                pHoroskop.Houses(h) = 0
            Next
            Return
        End If

        If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then        'Kompositberechnung 
            If Not pHoroskop.CheckHoroskop("mHouse.CalculatHouses - Komposit") Then Return
            ' A composite has no date of its own, so the Julian day of the first reference
            ' horoscope is used for the obliquity term of the cusp formulas.
            rDate = pHoroskop.RefHoroskopList(0).RefHoroskop.DateTime.JD

            ' The sidereal time is recovered from the composite MC planet, which must already hold
            ' a length when this runs.
            rSternzeit = CalculateSternzeitFromMC(pHoroskop.Planets(objID_MC).Length)           'Berechnung des Sternzeit

            ' For KompositMittel the existing cusps and angle points are left exactly as they are;
            ' every other system continues with the recovered sidereal time.
            If pHoroskop.HouseSystem = eHouseSystem.KompositMittel Then Exit Sub

        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            ' Index 0 is included here, and -1 marks every cusp as not available; no angle points
            ' are written for a synastry.
            For h As Integer = 0 To 12
                pHoroskop.Houses(h) = -1
            Next
            Return

        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            If pHoroskop.DateTime Is Nothing Then
                Return
            End If

            ' A parameter value of 0 takes the local sidereal time of the progressed date at the
            ' birth place longitude; any other value moves the radix MC forward by the solar arc
            ' and searches for the matching sidereal time.
            rDate = mPlaneten.ProgressionDatum(pHoroskop)
            If mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDProgressionHouseVariant, 0) = 0 Then
                rSternzeit = LMST(rDate - 2400000.5, pHoroskop.OrtItem.Laenge)
            Else
                ' Solar arc is progressed Sun minus radix Sun, brought into 0..360. Example:
                ' progressed 5°, radix 350° gives -345, plus 360 gives 15°.
                Dim rHD2 As Double = pHoroskop.Planets(objID_Sonne).Length _
                                   - pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(objID_Sonne).length
                If rHD2 < 0.0 Then rHD2 += rDegMax

                ' Example: radix MC 350° plus arc 15° gives 365°, which wraps to 5°.
                Dim rMCProg As Double = pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(objID_MC).Length + rHD2
                If rMCProg >= rDegMax Then rMCProg -= rDegMax
                rSternzeit = CalculateSternzeitFromMC(rMCProg)
            End If
        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Then        'Direktionsberechnung 
            If Not pHoroskop.CheckHoroskop("mHouse.CalculateHouses - Direktion") Then Return

            ' Directions shift every radix cusp by the same solar arc instead of recomputing them.
            ' The Return below also leaves the AC, MC, DC and IC points untouched.
            Dim rHD2 As Double = pHoroskop.Planets(objID_Sonne).Length _
                                - pHoroskop.RefHoroskopList(0).RefHoroskop.Planets(objID_Sonne).length
            If rHD2 < 0.0 Then rHD2 += rDegMax

            For hh As Integer = 1 To 12
                pHoroskop.Houses(hh) = pHoroskop.RefHoroskopList(0).RefHoroskop.Houses(hh) + rHD2
                If pHoroskop.Houses(hh) >= rDegMax Then pHoroskop.Houses(hh) -= rDegMax
            Next
            Return

        ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then        'Harmonische Berechnung
            ' Each radix cusp is multiplied by the harmonic factor and reduced by whole turns.
            ' Example: cusp 100° times 5 gives 500°, which becomes 140°.
            For h As Integer = 1 To 12
                Dim hf As Double = pHoroskop.RefHoroskopList(0).RefHoroskop.Houses(h) * pHoroskop.HarmonicsFactor
                Do While hf >= rDegMax
                    hf -= rDegMax
                Loop
                pHoroskop.Houses(h) = hf
            Next
            Return

        Else                                'auch für normales horoskop
            If pHoroskop.DateTime Is Nothing Then
                Return
            End If

            ' The default path covers every type not handled above, and it needs both DateTime and
            ' OrtItem.
            rDate = pHoroskop.DateTime.JD               'aus Description gelesen
            rSternzeit = LMST(rDate - 2400000.5, pHoroskop.OrtItem.Laenge)
        End If

        ' Every branch turns the sidereal time from hours into degrees (6 h × 360 / 24 = 90°).
        ' Each branch fills rVD (cusp 1), rH2, rH3, rHD (cusp 10), rHouse11 and rHouse12, which
        ' the assignments after the chain then spread over all twelve cusps.
        If pHoroskop.HouseSystem = eHouseSystem.Placidus Then              'Berechnung Placidus
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            rVD = rAsc
            ' The pairs (120, 1.5) and (150, 3) with fNeg True give cusps 2 and 3. The pairs (30,
            ' 3) and (60, 1.5) with fNeg False give cusps 11 and 12. The second value divides the
            ' arc found in the HousePl iteration.
            rH2 = HousePl((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 120, 1.5, pHoroskop.OrtItem.Breite, True)
            rH3 = HousePl((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 150, 3, pHoroskop.OrtItem.Breite, True)
            rHD = rMC
            rHouse11 = HousePl((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 30, 3, pHoroskop.OrtItem.Breite, False)
            rHouse12 = HousePl((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 60, 1.5, pHoroskop.OrtItem.Breite, False)
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Regiomontanus Then 'Berechnung Regio
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            rVD = rAsc
            rHouse11 = Regiomontanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 11, pHoroskop.OrtItem.Breite)
            rHouse12 = Regiomontanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 12, pHoroskop.OrtItem.Breite)
            rH2 = Regiomontanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 2, pHoroskop.OrtItem.Breite)
            rH3 = Regiomontanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 3, pHoroskop.OrtItem.Breite)
            rHD = rMC
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Koch Then     'Berechnung Koch
            ' Koch also takes MC and AC from HouseKo (house 10 and house 1) instead of pl_MC and
            ' pl_AC.
            rMC = HouseKo((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 10, pHoroskop.OrtItem.Breite)
            rAsc = HouseKo((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 1, pHoroskop.OrtItem.Breite)
            rVD = rAsc
            rHouse11 = HouseKo((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 11, pHoroskop.OrtItem.Breite)
            rHouse12 = HouseKo((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 12, pHoroskop.OrtItem.Breite)
            rH2 = HouseKo((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 2, pHoroskop.OrtItem.Breite)
            rH3 = HouseKo((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 3, pHoroskop.OrtItem.Breite)
            rHD = rMC
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Campanus Then     'Berechnung Campanus
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            rVD = rAsc
            rHouse11 = Campanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 11, pHoroskop.OrtItem.Breite)
            rHouse12 = Campanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 12, pHoroskop.OrtItem.Breite)
            rH2 = Campanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 2, pHoroskop.OrtItem.Breite)
            rH3 = Campanus((rDate - 2415020.5) / 36525, rSternzeit / 24 * rDegMax, 3, pHoroskop.OrtItem.Breite)
            rHD = rMC
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Porphyrius Then       'Berechnung Porphyrius
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            rVD = rAsc
            rHD = rMC
            ' rb is the arc from the Ascendant forward to the point opposite the MC, and ra is the
            ' arc from the MC to the Ascendant; each arc is split into thirds. Example: MC 270 and
            ' Asc 0 give rb 90 and ra 90, so H2 is 30, H3 is 60, H11 is 300 and H12 is 330.
            Dim rb As Double = rMC - rDegHalf - rAsc
            If rb < 0.0 Then rb += rDegMax
            Dim ra As Double = rAsc - rMC
            If ra < 0.0 Then ra += rDegMax
            rH2 = rAsc + rb / 3.0
            rH3 = rAsc + 2.0 * rb / 3.0
            rHouse11 = rMC + ra / 3.0
            rHouse12 = rMC + 2.0 * ra / 3.0
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Equal Then             'Berechnung Gleiche AC
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            rVD = rAsc
            ' Equal(rAsc, 10) is the Ascendant plus 270, so here cusp 10 generally differs from
            ' the MC that is stored as an angle point.
            rHouse11 = Equal(rAsc, 11)
            rHouse12 = Equal(rAsc, 12)
            rH2 = Equal(rAsc, 2)
            rH3 = Equal(rAsc, 3)
            rHD = Equal(rAsc, 10)
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Equal_MCH10 Then             'Berechnung Gleiche AC, MC auf H10
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            rVD = rAsc
            rHouse11 = Equal(rAsc, 11)
            rHouse12 = Equal(rAsc, 12)
            rH2 = Equal(rAsc, 2)
            rH3 = Equal(rAsc, 3)
            rHD = Equal(rAsc, 10)
            ' In this variant the stored MC point is replaced by cusp 10, so MC and cusp 10
            ' coincide.
            rMC = rHD
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Whole_AS Then               'Berechnung Ganze Zeichen AC
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            ' Fix truncates to the start of the 30° sign holding the Ascendant, e.g. 47.3 becomes
            ' 30. rAsc keeps 47.3 for the AC point.
            rVD = Fix(rAsc / 30) * 30
            rHouse11 = Equal(rVD, 11)
            rHouse12 = Equal(rVD, 12)
            rH2 = Equal(rVD, 2)
            rH3 = Equal(rVD, 3)
            rHD = Equal(rVD, 10)
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Whole_SS Then              'Berechnung Ganze Zeichen Sonne
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            ' Same as the previous system, but the sign of the Sun's length supplies cusp 1.
            rVD = Fix(pHoroskop.Planets(objID_Sonne).Length / 30) * 30
            rHouse11 = Equal(rVD, 11)
            rHouse12 = Equal(rVD, 12)
            rH2 = Equal(rVD, 2)
            rH3 = Equal(rVD, 3)
            rHD = Equal(rVD, 10)
        ElseIf pHoroskop.HouseSystem = eHouseSystem.Vehlow Then        'Vehlow
            rMC = pl_MC(rSternzeit / 24 * rDegMax)
            rAsc = pl_AC(rSternzeit / 24 * rDegMax, pHoroskop.OrtItem.Breite, rMC)
            ' Cusp 1 lies 15° before the Ascendant. Example: Asc 10 gives -5, which becomes 355.
            rVD = rAsc - 15.0
            If rVD < 0.0 Then rVD += rDegMax
            rHouse11 = Equal(rVD, 11)
            rHouse12 = Equal(rVD, 12)
            rH2 = Equal(rVD, 2)
            rH3 = Equal(rVD, 3)
            rHD = Equal(rVD, 10)
        Else
            ' For an unknown system the locals keep their default 0, so the assignments below
            ' still run and produce cusps of 0 and 180 and AC/MC points of 0.
            pHoroskop.HouseSystem = -1
        End If
        ' Cusps 4 to 9 are the opposites of cusps 10 to 3. Example: rHD 300 gives cusp 4 = 480,
        ' which the loop below reduces to 120.
        pHoroskop.Houses(1) = rVD
        pHoroskop.Houses(2) = rH2
        pHoroskop.Houses(3) = rH3
        pHoroskop.Houses(4) = rHD + 180
        pHoroskop.Houses(5) = rHouse11 + rDegHalf
        pHoroskop.Houses(6) = rHouse12 + rDegHalf
        pHoroskop.Houses(7) = rVD + rDegHalf
        pHoroskop.Houses(8) = rH2 + rDegHalf
        pHoroskop.Houses(9) = rH3 + rDegHalf
        pHoroskop.Houses(10) = rHD
        pHoroskop.Houses(11) = rHouse11
        pHoroskop.Houses(12) = rHouse12
        For h As Integer = 1 To 12
            If pHoroskop.Houses(h) >= rDegMax Then pHoroskop.Houses(h) -= 360
        Next

        ' In sidereal mode the Ascendant, the MC and every non-negative cusp are converted; the
        ' Ascendant call also receives the horoscope's Julian day and zodiac setting.
        If pHoroskop.Zodiac Then
            rAsc = getSideric(rAsc, pHoroskop.DateTime.JD, pHoroskop.Zodiac)
            rMC = getSideric(rMC)
            For h As Integer = 1 To 12
                If pHoroskop.Houses(h) >= 0.0 Then pHoroskop.Houses(h) = getSideric(pHoroskop.Houses(h))
            Next
        End If

        pHoroskop.Planets(objID_AC).Length = rAsc
        ' The AC azimut holds the arc from the Ascendant forward to the MC. Example: Asc 100 and
        ' MC 10 give -90, which becomes 270.
        pHoroskop.Planets(objID_AC).Azimut = rMC - rAsc
        If pHoroskop.Planets(objID_AC).Azimut < 0 Then pHoroskop.Planets(objID_AC).Azimut += 360

        pHoroskop.Planets(objID_MC).Length = rMC
        pHoroskop.Planets(objID_MC).Azimut = 0

        ' DC and IC are the opposites of AC and MC, and their azimuts are shifted by 180 in the
        ' same way; the MC azimut is the zero reference.
        pHoroskop.Planets(objID_DC).Length = rAsc + rDegHalf
        If pHoroskop.Planets(objID_DC).Length >= rDegMax Then pHoroskop.Planets(objID_DC).Length -= 360
        pHoroskop.Planets(objID_DC).Azimut = pHoroskop.Planets(objID_AC).Azimut + 180
        If pHoroskop.Planets(objID_DC).Azimut >= rDegMax Then pHoroskop.Planets(objID_DC).Azimut -= 360

        pHoroskop.Planets(objID_IC).Length = rMC + 180
        If pHoroskop.Planets(objID_IC).Length >= rDegMax Then pHoroskop.Planets(objID_IC).Length -= 360
        pHoroskop.Planets(objID_IC).Azimut = 180

        ' This loop relies on the house objects having consecutive IDs starting at objID_House1;
        ' an azimut of -1 marks them as cusps.
        For h As Integer = 0 To 11        ' 12 - 1 Häuser
            pHoroskop.Planets(h + objID_House1).Length = pHoroskop.Houses(h + 1)
            pHoroskop.Planets(h + objID_House1).Azimut = -1
        Next

    End Sub

    'Gleiche Häuser, AC
    Public Function Equal(ByVal ASC As Double, ByVal house As Integer) As Double
        ' Before MyMod the value is ASC + 30 × (house − 1), so house 1 is the Ascendant itself.
        ' Example: Asc 100 for house 11 gives 400 before reduction.
        Dim Haus As Double = MyMod(ASC - 30 + 30 * house)
        Return Haus
    End Function

    'Kochsystem
    Public Function HouseKo(ByVal T As Double, ByVal pST As Double, ByVal house As Integer, ByVal Breite As Double) As Double

        Dim AscDg As Double, MHaus As Double, MFactor As Double, Epsilon As Double, Delta As Double, ra As Double, bhaus As Double, rasc As Double

        ' pST is the sidereal time in degrees and is used as an angle in radians; Epsilon is a
        ' linear function of T and is also in radians.
        AscDg = pST * Math.PI / 180.0
        bhaus = Breite * Math.PI / 180.0
        Epsilon = (23.452294 - 0.0130125 * T) * Math.PI / 180.0       'pKo

        ' ASN returns degrees here, which is why its result is converted back to radians.
        rasc = Math.Sin(AscDg) * Math.Tan(bhaus) * Math.Tan(Epsilon)
        rasc = ASN(rasc) * Math.PI / 180.0

        ' For houses 1, 2 and 3 MFactor is 90, 120 and 150 with Delta 0, 1/3 and 2/3. Values of
        ' 180 or more flip the sign used for the latitude term and measure Delta from 3 instead of
        ' 1.
        MFactor = MyMod(60.0 + 30.0 * house)
        Delta = (MFactor / 90.0 - 1.0)
        MHaus = 1.0
        If MFactor >= 180 Then
            MHaus = -1.0
            Delta = (MFactor / 90.0 - 3.0)
        End If

        ' The sidereal angle is advanced by MFactor plus the fraction Delta of the rasc term, with
        ' the sum reduced in degrees and then returned to radians.
        ra = RFromD(MyMod(DFromR(AscDg) + MFactor + Delta * DFromR(rasc)))

        ' The cosine combination and sin(ra) go into Angle, and the result is converted to degrees
        ' and reduced by MyMod.
        HouseKo = MyMod(DFromR(Angle(Math.Cos(ra) * Math.Cos(Epsilon) - MHaus * Math.Tan(bhaus) * Math.Sin(Epsilon), Math.Sin(ra))))

    End Function

    'Häuser n. Placidus
    Public Function HousePl(ByVal T As Double, ByVal pST As Double, ByVal deg As Double, ByVal FF As Double, ByVal Breite As Double, ByVal fNeg As Boolean) As Double
        Dim dAne As Double
        Dim lAsc As Double
        Dim dTF As Double          'Tangens Breite * Tangens Deklination der Ekliptik
        Dim rBreite As Double
        Dim Epsilon As Double
        Dim AufgangMC As Double
        Dim NegFactor As Double
        Dim iteration As Integer

        AufgangMC = pST * Math.PI / 180.0
        rBreite = Breite * Math.PI / 180.0
        Epsilon = (23.452294 - 0.0130125 * T) * Math.PI / 180.0       'pKo

        ' The iteration starts from the sidereal angle plus the house offset deg and always runs
        ' exactly ten passes, with no convergence test.
        lAsc = AufgangMC + RFromD(deg)

        If fNeg = True Then
            NegFactor = 1.0
        Else
            NegFactor = -1.0
        End If

        For iteration = 1 To 10
            ' A latitude of exactly zero is nudged so that the tangent product is not zero.
            If rBreite = 0.0 Then
                rBreite = 0.0001
            End If
            dTF = NegFactor * Math.Sin(lAsc) * Math.Tan(Epsilon) * Math.Tan(rBreite)
            ' Products outside -1..1 are clamped to ±0.99 so that Math.Acos stays defined, e.g. at
            ' high latitudes.
            If dTF > 1.0 Then
                dTF = 0.99
            End If
            If dTF < -1.0 Then
                dTF = -0.99
            End If
            dTF = Math.Acos(dTF)
            If dTF < 0 Then
                dTF = dTF + rPi
            End If
            ' With fNeg the new position is measured back from the sidereal angle plus pi; without
            ' it, forward from the sidereal angle. In both cases the acos result is divided by FF.
            If fNeg = True Then
                lAsc = AufgangMC + rPi - (dTF / FF)
            Else
                lAsc = AufgangMC + (dTF / FF)
            End If
        Next

        ' Math.Atan only covers a half turn, so pi is added for negative results and again when
        ' sin(lAsc) is negative; this puts the result in the same half of the circle as lAsc.
        dAne = Math.Atan(Math.Tan(lAsc) / Math.Cos(Epsilon))
        If dAne < 0 Then
            dAne += rPi
        End If

        If Math.Sin(lAsc) < 0 Then
            dAne = dAne + rPi
        End If

        HousePl = DFromR(dAne)
    End Function

    'AC
    'rSternzeit in dezimalgrad
    Public Function pl_AC(ByVal pST As Double, ByVal phi As Double, ByVal pMC As Double) As Double
        Dim rSt2 As Double                                             'Hilfsvariable: Aszendent
        Dim rVD As Double                                              'Hilfsvariable: Dreiecksessenz
        Dim rVQ As Double                                             'Hilfsvariable: Viereckessenz
        Dim alpha As Double                                                     'Hilfsvariable: Azendent
        Dim tmp As Double
        Dim utmp As Integer
        Dim bNorth As Double

        ' The sidereal angle plus 90 is folded into 0..90, and utmp records which quadrant it came
        ' from. Example: pST 120 gives 210, which is quadrant code 3 and folds to 30.
        rSt2 = pST + 90.0
        If rSt2 >= rDegMax Then rSt2 -= rDegMax                   'Sternzeit +90 (Aszendent)

        If rSt2 >= rDegQuad And rSt2 < rDegHalf Then            'nur im 1.Quadrant
            utmp = 2
            rSt2 = rDegHalf - rSt2                                     'alpha von 180 - 90 auf 0 - 90
        ElseIf rSt2 >= rDegHalf And rSt2 < 270.0 Then        'nur im 2. Quadrant
            utmp = 3
            rSt2 = rSt2 - rDegHalf                                'alpha von 270 - 180 auf 0 - 90
        ElseIf rSt2 >= 270.0 Then
            utmp = 4
            rSt2 = rDegMax - rSt2
        Else
            utmp = 1
        End If                                 'alpha von 360 - 270 auf 0 - 90

        rSt2 *= rad                           '= Arc
        phi *= rad

        ' A latitude of exactly zero is replaced by a tiny value because its tangent is used as a
        ' divisor.
        If phi = 0.0 Then phi = 0.0000001

        tmp = Math.Cos(rSt2) / Math.Tan(phi)            'Berechnung des Aszendenten
        rVD = Math.Atan(1.0 / tmp)                            'Hilfsvariable: Dreiesecksessenz
        ' The same fixed constant is added in quadrant codes 1 and 4 and subtracted in 2 and 3.
        If utmp = 1 Or utmp = 4 Then
            rVQ = rVD + 0.40927970959267035
        Else
            rVQ = rVD - 0.40927970959267035
        End If

        alpha = Math.Atan(Math.Cos(rVD) * Math.Tan(rSt2) / Math.Cos(rVQ)) / rad

        ' Each quadrant code undoes its fold, and the two following lines bring the result into
        ' 0..360.
        Select Case utmp
            Case 1
                If alpha < 0.0 Then alpha += rDegHalf
            Case 2
                alpha = rDegHalf - alpha
            Case 3
                alpha -= rDegHalf
            Case 4
                If alpha < 0.0 Then
                    alpha = rDegHalf - alpha
                Else
                    alpha = rDegMax - alpha
                End If
        End Select

        If alpha < 0.0 Then alpha += rDegMax
        If alpha > rDegMax Then alpha -= rDegMax

        ' For southern latitudes the result is turned by 180 when the arc from it forward to the
        ' MC is under 210. Example: alpha 100 and MC 10 make MC 370, an arc of 270, so alpha stays
        ' 100.
        If (phi < 0.0) Then
            bNorth = alpha
            If bNorth > pMC Then pMC += rDegMax
            If (pMC - bNorth < 210.0) Then
                alpha += rDegHalf
                If alpha > rDegMax Then alpha -= rDegMax
            End If
        End If

        pl_AC = alpha
    End Function

    'MC
    Public Function pl_MC(ByVal pST As Double) As Double                                        'MC; 
        Dim utmp As Integer
        Dim rmc As Double
        ' Exactly 90 and 270 are nudged because the tangent below is undefined there.
        If pST = rDegQuad Or pST = 270.0 Then pST += 0.00000001

        ' Inputs below 90 leave utmp at 0, which matches no case in the Select below, so the atan
        ' result is used unchanged.
        If pST >= rDegQuad And pST < rDegHalf Then                  'nur im 1. Quadrant
            utmp = 2
            pST = rDegHalf - pST                                                'MC von 180 - 90 auf 0 - 90     ??
        ElseIf pST >= rDegHalf And pST < 270.0 Then             'nur im 2. Quadrant
            utmp = 3
            pST = pST - rDegHalf                                                'MC von 270 - 180 auf 0 - 90    ??
        ElseIf pST >= 270.0 Then
            utmp = 4
            pST = rDegMax - pST
        End If

        rmc = Math.Atan(Math.Tan(pST * rad) / Math.Cos(0.40927970959267035)) / rad

        Select Case utmp
            Case 1                                                                          '0 bis 90 --> 0 bis 90
            'muss nix gemacht werden
            Case 2                                                      '90 bis 180  -->  ?
                rmc = rDegHalf - rmc
            Case 3                                                      '181 bis 270  --> 1 bis 90
                ' Example: a folded result r becomes r − 180, which is negative, and the wrap
                ' below then turns it into r + 180.
                rmc -= rDegHalf
            Case 4                                                    '271 bis 360  --> 1 ->90
                rmc = rDegMax - rmc
        End Select

        If rmc < 0 Then rmc += rDegMax
        If rmc > rDegMax Then rmc -= rDegMax

        pl_MC = rmc
    End Function

    Public Function Regiomontanus(ByVal T As Double, ByVal pST As Double, ByVal Haus As Integer, ByVal Breite As Double) As Double
        Dim MC As Double, Az As Double, Epsilon As Double

        ' pST is the sidereal time in degrees, taken as the MC right-ascension angle in radians.
        MC = pST * Math.PI / 180.0
        Breite = Breite * Math.PI / 180.0
        Epsilon = (23.452294 - 0.0130125 * T) * Math.PI / 180.0       'pKo

        '... Regiomontanus
        Az = (60 + 30 * Haus) * Math.PI / 180.0

        Regiomontanus = MyMod(Angle(Math.Cos(MC + Az) * Math.Cos(Epsilon) - Math.Sin(Az) * Math.Tan(Breite) _
                     * Math.Sin(Epsilon), Math.Sin(MC + Az)) * 180.0 / Math.PI)

    End Function

    Public Function Campanus(ByVal T As Double, ByVal pST As Double, ByVal Haus As Integer, ByVal Breite As Double) As Double
        Dim MC As Double, Az As Double, Epsilon As Double, dpr As Double

        MC = pST * Math.PI / 180.0
        Breite = Breite * Math.PI / 180.0
        Epsilon = (23.452294 - 0.0130125 * T) * Math.PI / 180.0       'pKo

        '... Campanus
        Az = (60 + 30 * Haus) * Math.PI / 180.0
        ' The house angle is projected by the cosine of the latitude. Adding pi for a negative
        ' atan result and again when sin(Az) is negative keeps dpr in the same half-circle as Az.
        dpr = Math.Atan(Math.Tan(Az) * Math.Cos(Breite))
        If dpr < 0 Then
            dpr += rPi
        End If

        If Math.Sin(Az) < 0 Then
            dpr += rPi
        End If
        Campanus = MyMod(Angle(Math.Cos(MC + dpr) * Math.Cos(Epsilon) - Math.Sin(dpr) * Math.Tan(Breite) _
                            * Math.Sin(Epsilon), Math.Sin(MC + dpr)) * 180.0 / Math.PI)

    End Function

    ''' <summary>
    ''' Each entry is a Label whose Tag carries the enum value, so callers should read the Tag
    ''' rather than rely on the list position.
    ''' </summary>
    Private Sub HousesFillComboAdd(cBox As System.Windows.Controls.ComboBox, pName As String, pNumber As eHouseSystem, pSelectedHouseSystem As eHouseSystem)
        Dim h As New Controls.Label
        h.Content = pName
        h.Padding = New Thickness(1.0)
        h.Tag = pNumber
        cBox.Items.Add(h)

        If pNumber = pSelectedHouseSystem Then cBox.SelectedItem = h
    End Sub


    'Sets items for houses
    Public Sub HousesFillCombo(cBox As System.Windows.Controls.ComboBox, Optional includeKomposit As Boolean = False, Optional pSelectedHouseSystem As eHouseSystem = 0)
        ' The ten systems are listed in display order, which differs from their enum values.
        cBox.Items.Clear()
        HousesFillComboAdd(cBox, txt(eTxt.HousePlacidus), eHouseSystem.Placidus, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseRegiomontanus), eHouseSystem.Regiomontanus, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseKoch), eHouseSystem.Koch, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseCampanus), eHouseSystem.Campanus, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HousePorphyrius), eHouseSystem.Porphyrius, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseEqual), eHouseSystem.Equal, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseEqual_MCH10), eHouseSystem.Equal_MCH10, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseWhole_AS), eHouseSystem.Whole_AS, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseWhole_SS), eHouseSystem.Whole_SS, pSelectedHouseSystem)
        HousesFillComboAdd(cBox, txt(eTxt.HouseVehlow), eHouseSystem.Vehlow, pSelectedHouseSystem)

        ' A negative selection falls back to the first entry, Placidus. This check runs before the
        ' optional composite entry is appended.
        If pSelectedHouseSystem < 0 Then cBox.SelectedIndex = 0

        If includeKomposit Then
            HousesFillComboAdd(cBox, txt(eTxt.HouseKompositMittel), eHouseSystem.KompositMittel, pSelectedHouseSystem)
        End If
    End Sub

    ''' <summary>
    ''' Each Tag holds the house number 1..12. A pActiveHouse outside that range leaves nothing
    ''' selected.
    ''' </summary>
    Public Sub HousesFillComboNumber(pCBox As System.Windows.Controls.ComboBox, Optional pActiveHouse As Integer = 1)
        pCBox.Items.Clear()
        For h = 1 To 12
            Dim l As New Controls.Label
            l.Padding = New Thickness(1.0)
            l.Content = txt(eTxt.DiaHouse) & " " & h.ToString
            l.Tag = h
            pCBox.Items.Add(l)
            If h = pActiveHouse Then pCBox.SelectedItem = l
        Next
    End Sub


    'prüft, welches Haus ein Planet in einem bestimmten Horoskop hat
    '------------------------------------------------------------------------------------------------------------------------------------
    Public Function InHouse(pHoroskop As clHoroskop, pPlanetID As Integer, pLength As Single, pHouseFix As Boolean) As Integer
        ' Index 13 is a sentinel at 360 that closes house 12, and index 0 is not used.
        Dim rHouse(13) As Double
        Dim tHouse As Integer
        Dim tHouseNo As Integer = -1
        Dim rLength As Double

        ' Returns -1 when there is no house system, or when the rotated length is not below any
        ' boundary.
        If pHoroskop.HouseSystem < 0 Then Return tHouseNo

        rHouse(1) = 0
        rHouse(13) = rDegMax

        ' Cusps are rotated so that cusp 1 sits at 0. Example: cusp 1 at 100 and cusp 2 at 130
        ' give boundary 30, and a length of 120 gives 20, so the planet is in house 1.
        For tHouse = 2 To 12        'umrechnen House-Liste von 0 auf Aszendent

            rHouse(tHouse) = pHoroskop.Houses(tHouse) - pHoroskop.Houses(1)
            If rHouse(tHouse) < 0 Then
                rHouse(tHouse) = rHouse(tHouse) + 360
            End If
        Next

        rLength = pLength - pHoroskop.Houses(1)
        If rLength < 0 Then rLength += rDegMax

        For tHouse = 2 To 13
            If rLength < rHouse(tHouse) Then
                tHouseNo = tHouse - 1
                ' With pHouseFix the plain house is returned, so no parameter is read and no orbis
                ' rule applies.
                If pHouseFix Then
                    Return tHouseNo
                End If
                ' The parameter selects how a planet just before the next cusp may count as
                ' already in that house: 0 means never, 1 uses half the planet's orbis, 2 uses a
                ' fixed number of degrees, and 3 uses a fraction of the house size.
                Dim imHaus As Integer = ParameterHorGetInteger(eParameterType.Unspecified, 0, 0, eParameterID.ParIDPlanetImHaus, 0)
                If imHaus = 0 Then
                    Return tHouseNo
                End If
                Dim delta As Single = CSng(rHouse(tHouse) - rLength)
                If imHaus = 1 Then                                      'Halber Orbis
                    If GetPlanetOrbis(pPlanetID) / 2.0 >= delta Then
                        tHouseNo += 1
                    End If
                ElseIf imHaus = 2 Then                                    'In Grad
                    If delta <= ParameterHorGetInteger(eParameterType.Unspecified, 0, 0, eParameterID.ParIDPlanetImHausGrad, 0) Then
                        tHouseNo = tHouseNo + 1
                    End If
                ElseIf imHaus = 3 Then          '1/x
                    Dim i3 As Single
                    Dim imHausTeil As Integer = ParameterHorGetInteger(eParameterType.Unspecified, 0, 0, eParameterID.ParIDPlanetImHausTeil, 0)
                    If imHausTeil = 0 Then
                        i3 = 1 / 12.0
                    ElseIf imHausTeil = 1 Then
                        i3 = 1 / 6.0
                    ElseIf imHausTeil = 2 Then
                        i3 = 1 / 5.0
                    ElseIf imHausTeil = 3 Then
                        i3 = 1 / 4.0
                    Else
                        i3 = 1 / 3.0
                    End If
                    ' Example: a house spanning 30° with the 1/6 setting gives 5°, so a planet 4°
                    ' before the next cusp counts for the next house.
                    If delta <= (rHouse(tHouse) - rHouse(tHouse - 1)) * i3 Then
                        tHouseNo += 1
                    End If
                End If
                ' Moving forward from house 12 wraps round to house 1.
                If tHouseNo > 12 Then tHouseNo = 1
                Return tHouseNo
            End If
        Next
        Return tHouseNo
    End Function

    ''' <summary>
    ''' returns Houseno, plus/minus Degree of Housebegin for Length
    ''' </summary>
    Public Function inHouseDetail(pHoroskop As clHoroskop, pLength As Single, ByRef pOffset As Single, ByRef pHouseSize As Single) As Integer
        ' The fixed house is used, so the orbis rules of InHouse do not move the result into the
        ' next house.
        Dim House As Single = InHouse(pHoroskop, 0, pLength, True)

        If House < 1 Then Return -1

        ' pOffset is the distance past the house's own cusp, and pHouseSize is the arc to the next
        ' cusp, with 12 wrapping to 1. Example: cusp 12 at 330, cusp 1 at 10 and a length of 350
        ' give offset 20 and size 40.
        pOffset = pLength - pHoroskop.Houses(House)

        If (pOffset < 0.0) Then
            pOffset = pOffset + 360.0
        End If

        Dim HouseNext As Single = House + 1
        If HouseNext > 12.0 Then HouseNext = 1.0

        pHouseSize = pHoroskop.Houses(HouseNext) - pHoroskop.Houses(House)

        If (pHouseSize < 0.0) Then
            pHouseSize = pHouseSize + 360.0
        End If

        Return House
    End Function

    Public Function CalculateSternzeitFromMC(pMC As Double) As Double
        Logfile("mHouse\CalculateKompositSternzeit", "---- Start", 2)

        ' The result is in hours, because pl_MC is given ST/24×360.
        Dim ST_Komp As Double = 0               '---- errechnete Sternzeit
        Dim ST As Double = 0                    '---- Suchwert 
        Dim suche As Double = 1                 '---- Suchschrittweite 
        Dim temp As Double                      '---- temporaerer Wert zum auswerten 
        Dim n As Integer = 0                    '---- Zaehler 
        ' temp starts at 0, so a target MC within 0.1 of 0 ends the search at once with 0.
        Do Until Math.Abs(temp - pMC) <= 0.1    '---- Bei Aufruf der Prozedur wird der Wunschwert MC übergeben
            n += 1
            ST = ST + suche
            temp = pl_MC(ST / 24 * 360)

            ' The step starts at +1 hour. Whenever the MC passes the target in the current
            ' direction, the step is halved and its sign reversed, so the search closes in on the
            ' target from alternating sides.
            If suche > 0 Then
                If temp > pMC Then
                    suche = -(suche / 2)
                End If
            ElseIf temp < pMC Then
                suche = -(suche / 2)
            End If

        Loop
        ST_Komp = ST
        Logfile("mHouse\CalculateKompositSternzeit", "---- Exit; no of iterations: " & n, 2)
        Return ST_Komp

    End Function

    Private Function HausPlacidus(pST As Double) As Boolean
        Dim rVD As Double = pST + 30.0
        Dim r2 As Double = pST + 120.0
        Dim rHD As Double = pST + 60.0
        Dim r3 As Double = pST + 150.0

        Dim r11 As Double = ASN(Math.Sin(23.45) * Math.Sin(rVD))
        Dim r12 As Double = ASN(Math.Sin(23.45) * Math.Sin(r2))

        Dim r2a As Double = ASN(Math.Sin(23.45) * Math.Sin(rHD))
        Dim r3a As Double = ASN(Math.Sin(23.45) * Math.Sin(r3))

        Return True
    End Function

    ''' <summary>
    ''' Takes a plain integer; any value that is not a member, including negative ones, gives an
    ''' empty string.
    ''' </summary>
    Public Function houseSystemName(hs As Integer) As String
        Select Case hs
            Case eHouseSystem.Placidus
                Return txt(eTxt.HousePlacidus)
            Case eHouseSystem.Regiomontanus
                Return txt(eTxt.HouseRegiomontanus)
            Case eHouseSystem.Koch
                Return txt(eTxt.HouseKoch)
            Case eHouseSystem.Equal
                Return txt(eTxt.HouseEqual)
            Case CType(eHouseSystem.Equal_MCH10, Integer)
                Return txt(eTxt.HouseEqual_MCH10)
            Case eHouseSystem.Whole_AS
                Return txt(eTxt.HouseWhole_AS)
            Case eHouseSystem.Whole_SS
                Return txt(eTxt.HouseWhole_SS)
            Case eHouseSystem.Campanus
                Return txt(eTxt.HouseCampanus)
            Case eHouseSystem.Porphyrius
                Return txt(eTxt.HousePorphyrius)
            Case eHouseSystem.Vehlow
                Return txt(eTxt.HouseVehlow)
            Case eHouseSystem.KompositMittel
                Return txt(eTxt.HouseKompositMittel)
            Case Else
                Return ""
        End Select
    End Function

End Module
