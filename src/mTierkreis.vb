''' <summary>
''' Funtionality concerning Zodiac
''' </summary>
Friend Module mTierkreis

    Private Const maxSideralAyanamsha As Integer = 2
    ''' <summary>
    ''' Table of ring segments for the star-circle graphic, with 427 slots of which
    ''' initSternzeichenkreis fills indexes 0 to 25; each entry's start angle is shifted by the
    ''' configured offset after filling.
    ''' </summary>
    Friend arrSt(426) As sSternzeichenElement     'Sternzeichen um den Kreis
    ''' <summary>
    ''' Stays unset until Initialize runs; TkzName and GetTKZFaktisch test it and call Initialize
    ''' lazily, so either can be the first call into the module.
    ''' </summary>
    Private _Initialized As Object
    ''' <summary>
    ''' Boundary longitudes for the factual zodiac, used 1-based: slot i is where sign i begins, and
    ''' slot 13 (388.7) equals slot 1 plus 360 so the last sign can close the circle; slot 0 is
    ''' never read.
    ''' </summary>
    Private aTKFaktisch(14) As Single
    ''' <summary>
    ''' Ayanamsha from the last call to the three-argument getSideric; the one-argument overload
    ''' subtracts it, so that call must come first.
    ''' </summary>
    Private _ayanamsha As Single

    ''' <summary>
    ''' Values 1 to 12 match the 1-based sign numbers used throughout the module, with none = 0 as
    ''' the placeholder.
    ''' </summary>
    Public Enum eTierkreisTyp
        none
        Widder
        Stier
        Zwillinge
        Krebs
        Loewe
        Jungfrau
        Waage
        Skorpion
        Schuetze
        Steinbock
        Wassermann
        Fische
    End Enum

    ''' <summary>
    ''' Factual sits at 20, apart from the sidereal values 1 and 2, so it can never be mistaken for
    ''' an ayanamsha variant.
    ''' </summary>
    Public Enum eZodiac
        Tropical = 0
        SideralLahiri = 1
        SideralFaganBradly = 2
        Factual = 20
    End Enum


    Friend Enum eTierkreisArt
        Tropisch = 0
        Siderisch = 1
        Faktisch = 2
    End Enum


    ''' <summary>
    ''' Fills both lookup tables and then marks the module initialized; the lazy callers depend on
    ''' that flag being set only after the tables are complete.
    ''' </summary>
    Public Sub Initialize()
        aTKFaktisch(1) = 28.7! : aTKFaktisch(2) = 53.5! : aTKFaktisch(3) = 90.2! : aTKFaktisch(4) = 118.17! : aTKFaktisch(5) = 138.1! : aTKFaktisch(6) = 174.0! : aTKFaktisch(7) = 217.9! : aTKFaktisch(8) = 241.0! : aTKFaktisch(9) = 266.5! : aTKFaktisch(10) = 299.5! : aTKFaktisch(11) = 327.5! : aTKFaktisch(12) = 351.5! : aTKFaktisch(13) = 388.7!

        ' Reads the shift from the graphics configuration at this moment, so a later offset change
        ' needs another call to initSternzeichenkreis.
        initSternzeichenkreis(mGrafikConf.SternzeichenkreisOffset)

        _Initialized = True
    End Sub

    ''' <summary>
    ''' Loads the fixed ring data for each segment (radii as fractions, angles in degrees, label
    ''' offsets, colour) and then rotates every start angle by the given offset. The segments may
    ''' overlap and may cross 0 degrees, for example Eridanus starts at 314.6 and spans 89.98, so it
    ''' ends past 360.
    ''' </summary>
    Public Sub initSternzeichenkreis(offset As Double)

        'start: Angegeben ist die relative Entfernung zum Beginn des Zodia-kalwiderspÑiegels (2Ç46,3'), die nach 1900 Jahren Pracession nunmehr 23Ç09,4' betraegt
        'start: Angegeben ist die relative Entfernung zum Beginn des Zodia-kalwiderspÑiegels (2Ç46,3'), die nach 1900 Jahren Pracession nunmehr 23Ç09,4' betraegt

        arrSt(0).innerCircle = 0.0! : arrSt(0).outerCircle = 0.25! : arrSt(0).start = 2.48! : arrSt(0).arc = 20.45! : arrSt(0).text = "Aries" : arrSt(0).offsetTextArc = 8.0! : arrSt(0).offsettextX = 5.0! : arrSt(0).offsetTextY = 0.8! : arrSt(0).fillColor = Windows.Media.Colors.Red
        arrSt(1).innerCircle = 0.0! : arrSt(1).outerCircle = 0.4! : arrSt(1).start = 20.47! : arrSt(1).arc = 33.61! : arrSt(1).text = "Taurus" : arrSt(1).offsetTextArc = 5.0! : arrSt(1).offsettextX = 0.0! : arrSt(1).offsetTextY = 0.0! : arrSt(1).fillColor = Windows.Media.Colors.Blue
        arrSt(2).innerCircle = 0.5! : arrSt(2).outerCircle = 1.0! : arrSt(2).start = 41.22! : arrSt(2).arc = 21.01! : arrSt(2).text = "Orion" : arrSt(2).offsetTextArc = 10.0! : arrSt(2).offsettextX = 5.0! : arrSt(2).offsetTextY = 0.8! : arrSt(2).fillColor = Windows.Media.Colors.Green
        arrSt(3).innerCircle = 0.0! : arrSt(3).outerCircle = 0.25! : arrSt(3).start = 60.25! : arrSt(3).arc = 26.28! : arrSt(3).text = "Gemini" : arrSt(3).offsetTextArc = 6.0! : arrSt(3).offsettextX = 2.0! : arrSt(3).offsetTextY = 0.8! : arrSt(3).fillColor = Windows.Media.Colors.Red
        arrSt(4).innerCircle = 0.0! : arrSt(4).outerCircle = 0.4! : arrSt(4).start = 86.47! : arrSt(4).arc = 19.48! : arrSt(4).text = "Cancer" : arrSt(4).offsetTextArc = 8.0! : arrSt(4).offsettextX = 3.0! : arrSt(4).offsetTextY = 0.0! : arrSt(4).fillColor = Windows.Media.Colors.Blue
        arrSt(5).innerCircle = 0.0! : arrSt(5).outerCircle = 0.25! : arrSt(5).start = 104.6! : arrSt(5).arc = 36.32! : arrSt(5).text = "Leo" : arrSt(5).offsetTextArc = 5.0! : arrSt(5).offsettextX = 0.0! : arrSt(5).offsetTextY = 0.8! : arrSt(5).fillColor = Windows.Media.Colors.Red
        arrSt(6).innerCircle = 0.0! : arrSt(6).outerCircle = 0.4! : arrSt(6).start = 141.13! : arrSt(6).arc = 48.3! : arrSt(6).text = "Virgo" : arrSt(6).offsetTextArc = 5.0! : arrSt(6).offsettextX = 0.0! : arrSt(6).offsetTextY = 0.0! : arrSt(6).fillColor = Windows.Media.Colors.Blue
        arrSt(7).innerCircle = 0.0! : arrSt(7).outerCircle = 0.25! : arrSt(7).start = 193.47! : arrSt(7).arc = 16.31! : arrSt(7).text = "Libra" : arrSt(7).offsetTextArc = 5.0! : arrSt(7).offsettextX = 0.0! : arrSt(7).offsetTextY = 0.8! : arrSt(7).fillColor = Windows.Media.Colors.Red
        arrSt(8).innerCircle = 0.0! : arrSt(8).outerCircle = 0.4! : arrSt(8).start = 210.6! : arrSt(8).arc = 26.75! : arrSt(8).text = "Scorpius" : arrSt(8).offsetTextArc = 7.0! : arrSt(8).offsettextX = 0.0! : arrSt(8).offsetTextY = 0.6! : arrSt(8).fillColor = Windows.Media.Colors.Blue
        arrSt(9).innerCircle = 0.6! : arrSt(9).outerCircle = 1.0! : arrSt(9).start = 193.58! : arrSt(9).arc = 18.02! : arrSt(9).text = "SerpentCaput" : arrSt(9).offsetTextArc = 10.0! : arrSt(9).offsettextX = 0.0! : arrSt(9).offsetTextY = 0.4! : arrSt(9).fillColor = Windows.Media.Colors.Green
        arrSt(10).innerCircle = 0.6! : arrSt(10).outerCircle = 1.0! : arrSt(10).start = 211.6! : arrSt(10).arc = 29.22! : arrSt(10).text = "Ophiuchus" : arrSt(10).offsetTextArc = 15.0! : arrSt(10).offsettextX = 7.0! : arrSt(10).offsetTextY = 0.2! : arrSt(10).fillColor = Windows.Media.Colors.Green
        arrSt(11).innerCircle = 0.5! : arrSt(11).outerCircle = 1.0! : arrSt(11).start = 240.1! : arrSt(11).arc = 14.97! : arrSt(11).text = "SerpentCauda" : arrSt(11).offsetTextArc = 10.0! : arrSt(11).offsettextX = 0.0! : arrSt(11).offsetTextY = 0.2! : arrSt(11).fillColor = Windows.Media.Colors.Green
        arrSt(12).innerCircle = 0.0! : arrSt(12).outerCircle = 0.25! : arrSt(12).start = 240.57! : arrSt(12).arc = 25.8! : arrSt(12).text = "Sagittarius" : arrSt(12).offsetTextArc = 10.0! : arrSt(12).offsettextX = 0.0! : arrSt(12).offsetTextY = 1.0! : arrSt(12).fillColor = Windows.Media.Colors.Red
        arrSt(13).innerCircle = 0.0! : arrSt(13).outerCircle = 0.25! : arrSt(13).start = 271.05! : arrSt(13).arc = 24.08! : arrSt(13).text = "Capricornus" : arrSt(13).offsetTextArc = 10.0! : arrSt(13).offsettextX = 0.0! : arrSt(13).offsetTextY = 1.0! : arrSt(13).fillColor = Windows.Media.Colors.Blue
        arrSt(14).innerCircle = 0.0! : arrSt(14).outerCircle = 0.4! : arrSt(14).start = 281.03! : arrSt(14).arc = 38.47! : arrSt(14).text = "Aquarius" : arrSt(14).offsetTextArc = 12.0! : arrSt(14).offsettextX = 5.0! : arrSt(14).offsetTextY = -0.2! : arrSt(14).fillColor = Windows.Media.Colors.Red
        arrSt(15).innerCircle = 0.0! : arrSt(15).outerCircle = 0.25! : arrSt(15).start = 317.88! : arrSt(15).arc = 40.8! : arrSt(15).text = "Pisces" : arrSt(15).offsetTextArc = 5.0! : arrSt(15).offsettextX = 0.2! : arrSt(15).offsetTextY = 0.8! : arrSt(15).fillColor = Windows.Media.Colors.Blue
        arrSt(16).innerCircle = 0.7! : arrSt(16).outerCircle = 1.0! : arrSt(16).start = 0.22! : arrSt(16).arc = 14.18! : arrSt(16).text = "Cetus" : arrSt(16).offsetTextArc = 5.0! : arrSt(16).offsettextX = 0.0! : arrSt(16).offsetTextY = 0.2! : arrSt(16).fillColor = Windows.Media.Colors.Brown
        arrSt(17).innerCircle = 0.6! : arrSt(17).outerCircle = 1.0! : arrSt(17).start = 314.6! : arrSt(17).arc = 89.98! : arrSt(17).text = "Eridanus" : arrSt(17).offsetTextArc = 15.0! : arrSt(17).offsettextX = 8.0! : arrSt(17).offsetTextY = 0.8! : arrSt(17).fillColor = Windows.Media.Colors.Purple
        arrSt(18).innerCircle = 0.7! : arrSt(18).outerCircle = 1.0! : arrSt(18).start = 60.55! : arrSt(18).arc = 33.9! : arrSt(18).text = "Monoceros" : arrSt(18).offsetTextArc = 10.0! : arrSt(18).offsettextX = 0.0! : arrSt(18).offsetTextY = 0.9! : arrSt(18).fillColor = Windows.Media.Colors.Purple
        arrSt(19).innerCircle = 0.5! : arrSt(19).outerCircle = 1.0! : arrSt(19).start = 99.62! : arrSt(19).arc = 98.16! : arrSt(19).text = "Hydra" : arrSt(19).offsetTextArc = 15.0! : arrSt(19).offsettextX = 10.0! : arrSt(19).offsetTextY = 0.4! : arrSt(19).fillColor = Windows.Media.Colors.Brown
        arrSt(20).innerCircle = 0.7! : arrSt(20).outerCircle = 1.0! : arrSt(20).start = 121.23! : arrSt(20).arc = 8.19! : arrSt(20).text = "Sextans" : arrSt(20).offsetTextArc = 5.0! : arrSt(20).offsettextX = 0.0! : arrSt(20).offsetTextY = 0.0! : arrSt(20).fillColor = Windows.Media.Colors.Brown
        arrSt(21).innerCircle = 0.7! : arrSt(21).outerCircle = 1.0! : arrSt(21).start = 143.0! : arrSt(21).arc = 12.4! : arrSt(21).text = "Crater" : arrSt(21).offsetTextArc = 5.0! : arrSt(21).offsettextX = 0.0! : arrSt(21).offsetTextY = 0.0! : arrSt(21).fillColor = Windows.Media.Colors.Purple
        arrSt(22).innerCircle = 0.7! : arrSt(22).outerCircle = 1.0! : arrSt(22).start = 160.03! : arrSt(22).arc = 6.64! : arrSt(22).text = "Corvus" : arrSt(22).offsetTextArc = 5.0! : arrSt(22).offsettextX = 0.0! : arrSt(22).offsetTextY = 0.0! : arrSt(22).fillColor = Windows.Media.Colors.Black
        arrSt(23).innerCircle = 0.6! : arrSt(23).outerCircle = 1.0! : arrSt(23).start = 255.35! : arrSt(23).arc = 18.98! : arrSt(23).text = "Aquila" : arrSt(23).offsetTextArc = 10.0! : arrSt(23).offsettextX = 5.0! : arrSt(23).offsetTextY = 0.2! : arrSt(23).fillColor = Windows.Media.Colors.Purple
        arrSt(24).innerCircle = 0.8! : arrSt(24).outerCircle = 1.0! : arrSt(24).start = 283.37! : arrSt(24).arc = 5.31! : arrSt(24).text = "Delphinus" : arrSt(24).offsetTextArc = 5.0! : arrSt(24).offsettextX = 0.0! : arrSt(24).offsetTextY = 0.5! : arrSt(24).fillColor = Windows.Media.Colors.Purple
        arrSt(25).innerCircle = 0.5! : arrSt(25).outerCircle = 1.0! : arrSt(25).start = 287.88! : arrSt(25).arc = 6.85! : arrSt(25).text = "Equuleus" : arrSt(25).offsetTextArc = 2.0! : arrSt(25).offsettextX = -2.0! : arrSt(25).offsetTextY = -1.0! : arrSt(25).fillColor = Windows.Media.Colors.Brown

        ' Subtracts offset plus 2.48 from each start, which brings Aries (start 2.48) to exactly
        ' minus the offset. With offset 0, Aries goes to 0 and Taurus goes from 20.47 to 17.99.
        ' The 26 filled entries are reassigned above, so a repeated call does not compound the
        ' shift for them.
        For k As Int32 = 0 To arrSt.Length - 1
            arrSt(k).start -= offset + 2.48 'neu
        Next


    End Sub

    ''' <summary>
    ''' Untyped property that maps any integer sign number to its localized name; the setter does
    ''' nothing except ensure initialization.
    ''' </summary>
    Property TkzName(ByVal TkzID As Int32)

        Get
            If Not _Initialized Then Initialize()

            ' Wraps the ID into 1 to 12 in steps of 12, so 13 gives 1, 25 gives 1, 0 gives 12 and
            ' -1 gives 11.
            Do While TkzID > 12
                TkzID -= 12
            Loop
            Do While TkzID <= 0
                TkzID += 12
            Loop

            TkzName = mTexts.STxt(mTexts.eTxt.ZodiacSignName, CInt(TkzID))
        End Get
        Set(ByVal Value)
            If Not _Initialized Then Initialize()
        End Set
    End Property

    ''' <summary>
    ''' Converts an ecliptic longitude to the localized name of its 30-degree sign; any finite value
    ''' is accepted because it is normalized first.
    ''' </summary>
    Public Function GradToTKZeichen(ByVal pGrad As Single) As String

        GradToTKZeichen = "-"


        ' Brings the angle into [0, 360) by whole turns, so -30 becomes 330 (sign 12) and 365
        ' becomes 5 (sign 1).
        Do While pGrad < 0.0!
            pGrad += 360.0!
        Loop
        Do While pGrad >= 360.0!
            pGrad -= 360.0!
        Loop

        ' Fix truncates toward zero, so 45 degrees gives Fix(1.5) + 1 = 2, which is Stier.
        GradToTKZeichen = TkzName(CInt(Fix(pGrad / 30) + 1))
    End Function

    ''' <summary>
    ''' Performs no wrapping, so the caller must pass a value in [0, 360). For example, 365 yields
    ''' 13, and values between -30 and 0 yield 1.
    ''' </summary>
    Public Function GradToTKZeichenNumber(ByVal pGrad As Single) As Integer
        Return CInt(Fix(pGrad / 30) + 1)
    End Function

    ''' <summary>
    ''' Returns the sign number and, through pResultRestwinkel, the degrees already travelled into
    ''' that sign. Factual uses the unequal boundary table; every other zodiac uses equal 30-degree
    ''' signs on pGrad as given.
    ''' </summary>
    Friend Function GradToTKZeichenNumber(ByVal pGrad As Single,
                                          ByRef pResultRestwinkel As Single,
                                          ByVal pZodiac As eZodiac,
                                          ByVal pJD As Double) As Integer

        If pZodiac = eZodiac.Factual Then
            Return GetTKZFaktisch(pGrad, pResultRestwinkel)
        Else
            ' Mod on a Single keeps the fraction, so 47.5 gives a remainder of 17.5 together with
            ' sign 2.
            pResultRestwinkel = pGrad Mod 30
            Return GradToTKZeichenNumber(pGrad)
        End If
    End Function

    ''' <summary>
    ''' Builds text such as 123°30' or 12°30'45''. Minutes and seconds are truncated rather than
    ''' rounded, and pPad pads each part to at least two digits.
    ''' </summary>
    Public Function GradToGMS(ByVal pGrad As Single, ByVal InklSekunden As Boolean, Optional ByVal pTKZeichen As Boolean = False, Optional ByVal pPad As Boolean = False) As String
        '//--------------------------------------------------------------------------------------------------------------
        '// Description : Convertion of a degree into degree-minute-second representation
        '// Parameters  : pgad (Float) - Grad
        '//               InklSekunden (boolean) - als Sekunden und nicht Dezimalminuten ausgeben
        '// Returns     : String
        '//--------------------------------------------------------------------------------------------------------------
        Dim pMin As Int32
        Dim pSek As Int32
        Dim pString As String


        pString = "-"

        ' Adds only one turn, so -10 becomes 350, while anything below -360 stays negative.
        If pGrad < 0.0! Then pGrad += 360.0!

        If pTKZeichen = True Then
            ' Reduces the angle to its position inside the sign, so 123.5 prints as 3°30', or as
            ' 03°30' when padded.
            pGrad = pGrad Mod 30!
        End If

        Dim Deg As Int32
        ' Splits off whole degrees and keeps the fraction as minutes: 123.5 gives Deg 123 and 30
        ' minutes.
        Deg = CInt(Math.Floor(pGrad))
        pGrad = (pGrad - Deg) * 60.0!
        If Not (InklSekunden) Then
            ' Decimal-minute mode drops the fractional minutes entirely.
            pMin = CInt(Int(pGrad))
            If pPad Then
                pString = Format(Deg, "00") & "°" & Format(pMin, "00") & "'"
            Else
                pString = Format(Deg, "0") & "°" & Format(pMin, "0") & "'"
            End If
        Else
            ' Second mode splits once more: 10.25 gives 10 degrees, 15 minutes, 0 seconds, which
            ' prints as 10°15'0''.
            pMin = CInt(Math.Floor(pGrad))
            pGrad = (pGrad - pMin) * 60.0!
            pSek = CInt(Math.Floor(pGrad))
            If pPad Then
                pString = Format(Deg, "00") & "°" & Format(pMin, "00") & "'" & Format(pSek, "00") & "''"
            Else
                pString = Format(Deg, "0") & "°" & Format(pMin, "0") & "'" & Format(pSek, "0") & "''"
            End If
        End If
        Return pString
    End Function
    '-------------------------------------------------
    Public Function HerrscherID(ByVal pZeichen As Integer) As Integer
        '-------------------------------------------------
        Select Case pZeichen
            ' Maps sign numbers 1 to 12 to the ruling body's object ID from mObjects; Skorpion,
            ' Wassermann and Fische map to Pluto, Uranus and Neptun.
            Case 1 ' Widder
                HerrscherID = mObjects.objID_Mars
            Case 2 ' Stier
                HerrscherID = mObjects.objID_Venus
            Case 3 ' Zwilling
                HerrscherID = mObjects.objID_Merkur
            Case 4 ' Krebs
                HerrscherID = mObjects.objID_Mond
            Case 5 ' Löwe
                HerrscherID = mObjects.objID_Sonne
            Case 6 ' Jungfrau
                HerrscherID = mObjects.objID_Merkur
            Case 7 ' Waage
                HerrscherID = mObjects.objID_Venus
            Case 8 ' Skorpion
                HerrscherID = mObjects.objID_Pluto
            Case 9 ' Schütze
                HerrscherID = mObjects.objID_Jupiter
            Case 10 ' Steinbock
                HerrscherID = mObjects.objID_Saturn
            Case 11 ' Wassermann
                HerrscherID = mObjects.objID_Uranus
            Case 12 ' Fische
                HerrscherID = mObjects.objID_Neptun
            ' Any number outside 1 to 12 shows a message box and returns 0, so callers should wrap
            ' sign numbers first, for example with TkzName's rule.
            Case Else
                System.Windows.MessageBox.Show("Wrong parameter pZeichen: " & CStr(pZeichen), "mTierkreis.HerrscherID")
                HerrscherID = 0
        End Select
    End Function

    ''' <summary>
    ''' Fill zodiac signs into combobox + sets selected zodiac sign
    ''' </summary>
    Friend Function FillComboName(ByVal pCombo As Windows.Controls.ComboBox, Optional ByVal pSelected As Int32 = 0, Optional ByVal pAll As Boolean = False)
        Dim l As Windows.Controls.Label
        Dim pTkz As eTierkreisTyp

        ' Each item is a Label whose Tag holds the sign value, and callers read the Tag back. When
        ' pAll is set, an extra "*" item with Tag 0 comes first.
        pCombo.Items.Clear()
        If pAll Then
            l = New Windows.Controls.Label With {
                .Padding = New Windows.Thickness(0),
                .Content = "*",
                .Tag = 0 ' Alle
            }
            pCombo.Items.Add(l)
        End If
        For pTkz = eTierkreisTyp.Widder To eTierkreisTyp.Fische
            l = New Windows.Controls.Label With {
                .Padding = New Windows.Thickness(0),
                .Content = TkzName(CInt(pTkz)),
                .Tag = pTkz
            }
            pCombo.Items.Add(l)
            ' Only a sign item can be selected. With pSelected = 0, nothing is selected even if
            ' the "*" entry exists.
            If pSelected = pTkz Then pCombo.SelectedItem = l
        Next

        Return pTkz
    End Function

    ''' <summary>
    ''' Shifts the longitude by a fixed amount and then by 0.01397 for every 365.25 days that pJD
    ''' lies after the 2000 reference, then splits the result into a sign number and a remainder
    ''' inside the sign.
    ''' </summary>
    Private Function GetTKZSiderisch(ByVal pLen As Single, ByRef pResultRestwinkel As Single, ByVal pJD As Double) As Int32

        pLen -= 23.853056 ' damit steht 0 Widder am 21 Maerz
        Dim I As Double = 2451545 ' 1.1.2000
        pLen -= ((pJD - I) / 365.25 * 0.01397)

        ' Wraps only once and never handles values at or above 360, so the input is expected to
        ' lie in [0, 360).
        If pLen < 0.0! Then pLen += 360.0!
        GetTKZSiderisch = GradToTKZeichenNumber(pLen)
        pResultRestwinkel = pLen Mod 30.0!


        Return GetTKZSiderisch
    End Function

    ''' <summary>
    ''' Converts a tropical longitude to the chosen sidereal frame and stores the ayanamsha used, so
    ''' the one-argument overload can apply it again.
    ''' </summary>
    Friend Function getSideric(ByVal pLen As Single, ByVal pJD As Double, ByVal pZodiac As eZodiac) As Single

        ' Reset on every call, so Tropical and Factual leave the stored ayanamsha at 0 and a later
        ' one-argument call returns pLen unchanged.
        _ayanamsha = 0

        If pZodiac = eZodiac.Tropical Then
            Return pLen
        Else
            Dim pts As Double

            If pZodiac = eZodiac.SideralLahiri Then
                ' Each variant supplies a base ayanamsha and the Julian day at which that base
                ' applies.
                pts = 2451544.51612! ' Lahiri: 1.01.2000 0:00 Uhr, TimeShift -5
                _ayanamsha = 23.851833!
            ElseIf pZodiac = eZodiac.SideralFaganBradly Then
                pts = 2433282.5!
                _ayanamsha = 24.042044!
            Else
                Return pLen
            End If

            ' Linear drift of 0.01397 degrees per 365.25 days. For Lahiri, 3652.5 days after pts
            ' the ayanamsha becomes 23.851833 + 0.1397 = 23.991533.
            _ayanamsha += (pJD - pts) / 365.25 * 0.01397
            Return getSideric(pLen)
        End If
    End Function

    ''' <summary>
    ''' Subtracts the stored ayanamsha and wraps a negative result by one turn: 10 with an ayanamsha
    ''' of 23.85 gives 346.15.
    ''' </summary>
    Friend Function getSideric(ByVal pLen As Single) As Single
        Dim pl As Single = pLen - _ayanamsha
        If pl < 0.0! Then
            getSideric = pl + 360.0!
        Else
            getSideric = pl
        End If
    End Function

    ''' <summary>
    ''' Finds the first boundary that exceeds pLen; the sign is the one just before it, and the
    ''' remainder is the distance from that sign's start.
    ''' </summary>
    Private Function GetTKZFaktisch(ByVal pLen As Single, ByRef pResultRestwinkel As Single) As Int32

        If Not _Initialized Then Initialize()


        ' Scans the boundaries in ascending order, so the table must stay sorted. For 100 the
        ' first boundary above it is 118.17 at i = 4, giving sign 3 with remainder 100 - 90.2 =
        ' 9.8.
        For i As Int32 = 1 To 13
            If pLen < aTKFaktisch(i) Then
                ' Below 28.7 the longitude still belongs to sign 12, which began at 351.5 in the
                ' previous turn. For 20 the remainder is 20 + 360 - 351.5 = 28.5.
                If i = 1 Then
                    GetTKZFaktisch = 12
                    pResultRestwinkel = pLen + 360.0! - aTKFaktisch(12)
                Else
                    GetTKZFaktisch = CInt(i - 1)
                    pResultRestwinkel = pLen - aTKFaktisch(i - 1)
                End If
                Exit Function
            End If
        Next i

        ' Reached only for values at or above 388.7; the function then returns 0 and leaves
        ' pResultRestwinkel untouched.
        System.Windows.MessageBox.Show("Factic zodiac sign not found")

        Return GetTKZFaktisch
    End Function

    ''' <summary>
    ''' Lists zodiac type names from mTexts, one Label per value, with the numeric value kept in
    ''' Tag.
    ''' </summary>
    Friend Sub fillComboSideral(ByRef pCombo As Windows.Controls.ComboBox, ByVal pSelected As Integer)
        Dim i As Integer
        Dim l As Windows.Controls.Label

        pCombo.Items.Clear()
        ' A value of 0 is treated as the first entry, so some item is always selected.
        If pSelected = 0 Then pSelected = 1

        If pSelected = 0 Then pSelected = 1


        ' The loop runs from 1 to the value of Siderisch, which is 1, so exactly one item is
        ' added.
        For i = 1 To CInt(eTierkreisArt.Siderisch)

            l = New Windows.Controls.Label With {
                .Padding = New Windows.Thickness(0),
                .Content = mTexts.STxt(mTexts.eTxt.ArrZodiacType, i),
                .Tag = i
            }
            pCombo.Items.Add(l)
            If pSelected = i Then pCombo.SelectedItem = l
        Next
    End Sub

    ''' <summary>
    ''' One ring segment of the star-circle graphic, filled by initSternzeichenkreis and read
    ''' through arrSt.
    ''' </summary>
    Friend Structure sSternzeichenElement 'Sternzeichen 1..12, Kreiszchx 13.Sternbilder ohne Sternzeichen, deklariert
        ''' <summary>
        ''' Radial extent as fractions between 0 and 1 in the shown data; zodiac constellations
        ''' start at 0, and the others sit further out.
        ''' </summary>
        Public innerCircle As Single
        Public outerCircle As Single
        ''' <summary>
        ''' Start angle in degrees after the offset shift; arc is the angular width added to it.
        ''' </summary>
        Public start As Single
        Public arc As Single
        Public text As String
        Public offsetTextArc As Single
        Public offsetTextY As Single
        Public offsettextX As Single
        Public fillColor As Windows.Media.Color
    End Structure



End Module
