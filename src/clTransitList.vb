' Builds a list of transit events for one moving planet over a range of Julian days, measured
' against the first horoscope referenced by a clHoroskop: direction changes, sign periods, house
' periods and aspect periods to each active natal object. CalculatePlanet samples the planet's
' longitude at fixed steps and appends TrListElement entries to the shared _TraList, then merges
' overlapping aspect entries. It can be called for several planets on one instance, and the list
' keeps growing across those calls. Sort orders the entries by start day, and GetElement then
' hands them out one at a time through the cursor _TraListIndex.
Imports System.Windows

Public Class clTransitList

    ' Datenbank==============================================================================================================
    Private _Horoskop As clHoroskop
    Private _JD_Von As Double
    Private _JD_Bis As Double
    Private _TraList As New List(Of TrListElement)
    ''' <summary>
    ''' Read cursor for GetElement; it holds the index of the next entry to return.
    ''' </summary>
    Private _TraListIndex As Integer

    Public Enum eElementType
        PlanetInZeichen
        PlanetInHaus
        PlanetRichtung
        Aspekt
    End Enum

    ''' <summary>
    ''' One event. Planet1ID is the transiting planet, and Planet2ID is the natal object for
    ''' aspects, otherwise left at 0. ValueID holds the sign number, house, direction (1 or -1) or
    ''' aspect ID, depending on ElementType. JDBegin, JDEnd and JDExact are Julian days and stay 0
    ''' where they are not set.
    ''' </summary>
    Public Class TrListElement
        ' Eigenschaften eines Listenelementes
        Friend Planet1ID As Integer
        Friend Planet2ID As Integer
        Friend ElementType As eElementType
        Friend ValueID As Integer
        Friend ValueIDPrev As Integer
        Friend JDBegin As Double
        Friend JDEnd As Double
        Friend JDExact As Double
        Friend Stat As eStat

        Public Enum eStat
            normal
            ungültig
        End Enum

        ' für Debug-Zwecke
        Public Overrides Function ToString() As String
            Return CStr(JDBegin) & "; " & Me.ElementType.ToString & "; Planet1: " & CStr(Planet1ID) & "; Planet2: " & CStr(Planet2ID) & "; Val: " & CStr(ValueID)
        End Function

        ''' <summary>
        ''' Every entry starts as normal; only ClearDuplicateAspects sets ungültig, and it removes
        ''' those entries again before it returns.
        ''' </summary>
        Public Sub New(pElementType As eElementType)
            ElementType = pElementType
            Stat = eStat.normal
        End Sub
    End Class


    ' Methoden===============================================================================================================
    Public Sub New(pJD_Von As Double, pJD_Bis As Double, pHoroskop As clHoroskop)
        ' Only stores the range and the horoscope; nothing is computed until CalculatePlanet runs.
        _Horoskop = pHoroskop
        _JD_Von = pJD_Von
        _JD_Bis = pJD_Bis
        _TraList.Clear()
        _TraListIndex = 0

    End Sub

    ''' <summary>
    ''' Works in two passes over the range: the first finds direction, sign and house changes, the
    ''' second finds aspects to each active object. Because it samples at fixed steps, a change is
    ''' dated to the first sample after it happens. Exact aspect times are the exception, since they
    ''' are interpolated.
    ''' </summary>
    Public Sub CalculatePlanet(pPlanetID As Integer)
        ' Berechnung Transittabelle-Einträge für einen bestimmten Planeten über einen Zeitraum
        Dim JD_Check As Double
        Dim PlaneLength0 As Double, PlaneLength1 As Double
        Dim CheckDelta As Single
        Dim Richtung As Integer
        Dim H As clHoroskop
        Dim TrEl_Richtung As TrListElement
        Dim TrEl_Zeichen As TrListElement
        Dim TrEl_ZeichenAlt As TrListElement
        Dim TrEl_Haus As TrListElement
        Dim TrEl_HausAlt As TrListElement
        Dim AlterAspekt As Integer
        Dim Aspekt As Integer
        Dim TrEl_Aspekt As TrListElement
        Dim PlanetID2 As Integer
        Dim Aspekt_Winkel As Single
        Dim WinkelNatal As Single
        Dim WinkelDelta As Single
        Dim Orbis As Single

        Logfile("clTransitList\CalculatePlanet", "---- Start für Planet: " & pPlanetID, 2)

        ' Eclipse objects are refused with a message, and nothing is added to the list.
        If pPlanetID = objID_Eclipse Then
            MessageBox.Show(Txt(eTxt.Jahresvorschau_noEklipses), Txt(eTxt.Jahresvorschau))
            Exit Sub
        End If

        ' Selects the aspect table for this horoscope type, which the AspekteHoroskoptyp lookups
        ' in the aspect pass read.
        AspekteSetHoroskoptyp(_Horoskop.HoroskopType)

        If _Horoskop.CheckHoroskop("clTransitList.CalculatePlanet") Then
            ' Horoskop prüfen

            H = _Horoskop.RefHoroskopList(0).RefHoroskop

            ' Berechnungsschrittweite je nach Planet, so dass sehr schlechte Planeten auch gefunden werden
            CheckDelta = 0.5
            ' Step size in days is 0.5 by default, 2 from objID_Mars on and 20 from objID_Uranus
            ' on, because the later test overrides the earlier one. A change that starts and
            ' reverses within one step is not seen.
            If pPlanetID >= objID_Mars Then CheckDelta = 2
            If pPlanetID >= objID_Uranus Then CheckDelta = 20

            PlaneLength0 = CalculateOnePlanet(pPlanetID, _JD_Von, _Horoskop)

            ' The starting direction comes from the first two samples, at _JD_Von and one step
            ' later.
            PlaneLength1 = CalculateOnePlanet(pPlanetID, _JD_Von + CheckDelta, _Horoskop)

            ' Planet steht rechtläufig oder rückgängig?
            TrEl_Richtung = New TrListElement(eElementType.PlanetRichtung)
            With TrEl_Richtung
                .Planet1ID = pPlanetID
                .JDExact = _JD_Von
                .JDBegin = _JD_Von
                If CalcSpeed(PlaneLength1, PlaneLength0) >= 0 Then
                    Richtung = 1
                    .ValueID = 1
                Else
                    Richtung = -1
                    .ValueID = -1
                End If
            End With
            _TraList.Add(TrEl_Richtung)

            ' Planet-Zeichengrenze?
            TrEl_Zeichen = New TrListElement(eElementType.PlanetInZeichen)
            With TrEl_Zeichen
                .Planet1ID = pPlanetID
                ' The sign is the 30-degree segment numbered from 1; a longitude of 45.7 gives
                ' Fix(1.52) + 1 = 2.
                .ValueID = Fix(PlaneLength0 / 30) + 1
                .JDBegin = _JD_Von
            End With
            ' The Alt variables point to the open entry, which is added to the list only when the
            ' next change closes it or after the loop ends.
            TrEl_ZeichenAlt = TrEl_Zeichen
            ' Planet-Hausgrenze?
            TrEl_Haus = New TrListElement(eElementType.PlanetInHaus)
            With TrEl_Haus
                .Planet1ID = pPlanetID
                .ValueID = InHouse(H, pPlanetID, PlaneLength0, True)
                .JDBegin = _JD_Von
            End With
            TrEl_HausAlt = TrEl_Haus

            ' die Schleife ab JD_von+CheckDelta läuft bis einschließlich JD_ende
            For JD_Check = _JD_Von + CheckDelta To _JD_Bis Step CheckDelta
                PlaneLength1 = CalculateOnePlanet(pPlanetID, JD_Check, _Horoskop)

                ' rechtläufig oder rückgängig?
                If CalcSpeed(PlaneLength1, PlaneLength0) >= 0 Then
                    ' A direction entry is added only when the sign of CalcSpeed flips; these
                    ' entries never receive a JDEnd.
                    If Richtung <= 0 Then               ' -> Wechsel!
                        Richtung = 1
                        TrEl_Richtung = New TrListElement(eElementType.PlanetRichtung)
                        With TrEl_Richtung
                            .Planet1ID = pPlanetID
                            .ValueID = 1
                            .JDExact = JD_Check
                            .JDBegin = JD_Check
                        End With
                        _TraList.Add(TrEl_Richtung)
                    End If
                Else
                    If Richtung >= 0 Then
                        Richtung = -1
                        TrEl_Richtung = New TrListElement(eElementType.PlanetRichtung)
                        With TrEl_Richtung
                            .Planet1ID = pPlanetID
                            .ValueID = -1
                            .JDExact = JD_Check
                            .JDBegin = JD_Check
                        End With
                        _TraList.Add(TrEl_Richtung)
                    End If
                End If

                ' Planetzeichengrenze?
                If Fix(PlaneLength0 / 30) <> Fix(PlaneLength1 / 30) Then

                    TrEl_Zeichen = New TrListElement(eElementType.PlanetInZeichen)
                    With TrEl_Zeichen
                        .Planet1ID = pPlanetID
                        .ValueID = Fix(PlaneLength1 / 30) + 1
                        .JDBegin = JD_Check
                        .JDExact = JD_Check
                    End With

                    ' vorhergehenden Eintrag abschliessen
                    TrEl_ZeichenAlt.JDEnd = JD_Check
                    _TraList.Add(TrEl_ZeichenAlt)

                    TrEl_ZeichenAlt = TrEl_Zeichen
                End If

                ' Planethaus-Grenze?
                If _Horoskop.HouseSystem >= 0 Then
                    If InHouse(H, pPlanetID, PlaneLength0, True) <> InHouse(H, pPlanetID, PlaneLength1, True) Then

                        TrEl_Haus = New TrListElement(eElementType.PlanetInHaus)
                        With TrEl_Haus
                            .Planet1ID = pPlanetID
                            .ValueID = InHouse(H, pPlanetID, PlaneLength1, True)
                            .JDBegin = JD_Check
                        End With
                        TrEl_Haus.JDExact = JD_Check
                        TrEl_HausAlt.JDEnd = JD_Check
                        _TraList.Add(TrEl_HausAlt)

                        TrEl_HausAlt = TrEl_Haus
                    End If
                End If

                ' aktuellen Planetenlänge is neue "Letzte" übernehmen
                PlaneLength0 = PlaneLength1
            Next

            ' The still-open sign entry, and the house entry if houses are tracked, are closed at
            ' _JD_Bis and added.
            TrEl_Zeichen.JDEnd = _JD_Bis
            _TraList.Add(TrEl_Zeichen)
            If _Horoskop.HouseSystem >= 0 Then
                TrEl_Haus.JDEnd = _JD_Bis
                _TraList.Add(TrEl_Haus)
            End If

            ' Aspekt-Transite berechnen

            For PlanetID2 = 1 To maxObjectExtended
                ' Liste neuer Aspekte vorbereiten
                TrEl_Aspekt = New TrListElement(eElementType.Aspekt)
                TrEl_Aspekt.Planet1ID = pPlanetID
                If IsActive(PlanetID2) Then
                    ' "getroffener" Planet aktiv?

                    PlaneLength0 = CalculateOnePlanet(pPlanetID, _JD_Von, _Horoskop)
                    ' WinkelDelta holds the previous signed offset from the exact aspect angle.
                    ' Its start value of 100 keeps the first sample from counting as a crossing
                    ' unless the orb is that wide. AlterAspekt holds the ID of the aspect
                    ' currently in orb, or 0 for none.
                    WinkelDelta = 100
                    AlterAspekt = 0

                    ' This pass samples again from _JD_Von itself, not one step later.
                    For JD_Check = _JD_Von To _JD_Bis Step CheckDelta

                        PlaneLength1 = CalculateOnePlanet(pPlanetID, JD_Check, _Horoskop)

                        ' Winkel = Abstand zwischen den betrachteten Planeten 1 + 2
                        WinkelNatal = Math.Abs(PlaneLength1 - H.Planets(PlanetID2).Length)
                        ' The separation is unsigned and is kept up to 195 degrees, then folded:
                        ' 200 becomes 160, but 190 stays 190. An opposition approached from above
                        ' therefore gives a positive offset of 10 instead of a jump.
                        If WinkelNatal > 180 + 15 Then WinkelNatal = 360 - WinkelNatal         ' Prüfeinstiegswinkel

                        ' eine Aspektschleife nimmt alle Aspekte zwischen Planet1 und Planet2 auf (bei unseren Aspekten kann das v.a. Opposition & 180-Quindecil sein, wenn nicht Konjunktion
                        Dim FoundAspect As Boolean = False
                        ' The first active aspect in ID order whose angle lies within the orb
                        ' wins, and Aspekt keeps that ID after Exit For.
                        For Aspekt = 1 To MaxAspektID
                            If AspekteHoroskoptypActive(Aspekt) Then
                                Aspekt_Winkel = WinkelNatal - AspekteHoroskoptypWinkel(Aspekt)
                                ' The orb is the mean of both planets' orbs, scaled by the
                                ' aspect's percentage; orbs 10 and 6 at 50 percent give 8 * 50 /
                                ' 100 = 4 degrees.
                                Orbis = (GetPlanetOrbis(PlanetID2) + GetPlanetOrbis(pPlanetID)) / 2 * AspekteHoroskoptypOrbisPercent(Aspekt) / 100
                                If Math.Abs(Aspekt_Winkel) <= Math.Abs(Orbis) Then FoundAspect = True
                            End If
                            If FoundAspect = True Then Exit For
                        Next

                        If FoundAspect = True Then
                            ' If the aspect in orb changes without first leaving all orbs, the old
                            ' entry is closed at this sample and a new one is opened.
                            If Aspekt <> AlterAspekt Then
                                ' Instanz für neue Aspekte erstellen
                                If AlterAspekt <> 0 Then
                                    ' soooo, altes Element abschließen, weil Aspektwechsel... (besonders bei Opposition wichtig, weil Null im Einstiegsaspekt)
                                    TrEl_Aspekt.JDEnd = JD_Check
                                    _TraList.Add(TrEl_Aspekt)
                                End If
                                TrEl_Aspekt = New TrListElement(eElementType.Aspekt)
                                With TrEl_Aspekt
                                    .Planet1ID = pPlanetID
                                    .Planet2ID = PlanetID2
                                    .ValueID = Aspekt
                                    .JDBegin = JD_Check
                                    .JDEnd = 0
                                    .JDExact = 0
                                End With
                                AlterAspekt = Aspekt
                            End If

                            ' Bei 0° Konjunktion (die Einstiegskonjunktion ist immer 0) wird die Winkeldifferenz aufVorzeichenwechsel geprüft
                            If Aspekt = eAspektIDs.Konjunktion Then
                                ' For the conjunction, the signed difference is wrapped into about
                                ' -195 to 195 degrees so that its sign shows which side the
                                ' transit is on; a transit at 2 with the natal object at 358 gives
                                ' -356, wrapped to 4.
                                Aspekt_Winkel = CSng(PlaneLength1 - H.Planets(PlanetID2).Length)
                                If Aspekt_Winkel > 180 + 15 Then Aspekt_Winkel = Aspekt_Winkel - 360      ' Konjunktion immer "ein-laufend"
                                If Aspekt_Winkel < -(180 + 15) Then Aspekt_Winkel = Aspekt_Winkel + 360 ' Konjunktion immer "ein-laufend"
                            End If

                            ' Planet kreuzt Aspekt?
                            If (WinkelDelta >= 0 And Aspekt_Winkel < 0 Or WinkelDelta <= 0 And Aspekt_Winkel > 0) And Math.Abs(WinkelDelta) <= Orbis Then
                                ' Planet kreuzt Aspekt
                                If TrEl_Aspekt.JDExact Then
                                    ' der zweite Aspektwechsel innerhalb eines übergangenen Zeitraums
                                    TrEl_Aspekt.JDEnd = JD_Check
                                    _TraList.Add(TrEl_Aspekt)

                                    TrEl_Aspekt = New TrListElement(eElementType.Aspekt)
                                    With TrEl_Aspekt
                                        .Planet1ID = pPlanetID
                                        .Planet2ID = PlanetID2
                                        .ValueID = Aspekt
                                        .JDBegin = JD_Check
                                        .JDEnd = 0
                                    End With
                                End If
                                ' eine weitere Annäherung an 0, also Annähern an Aspekt:
                                Dim f As Single = (CheckDelta / (Math.Abs(Aspekt_Winkel) + Math.Abs(WinkelDelta))) * Math.Abs(WinkelDelta)
                                TrEl_Aspekt.JDExact = JD_Check - CheckDelta + f
                            End If

                        Else
                            ' der Winkel ist nicht in der Nähe eines Aspektes, wenn aber vorher der Zeitraum nicht abgeschlossen war, dann Zeitraum-Ende eintragen
                            If AlterAspekt Then
                                ' Zeitraum abgeschlossen, letzter Eintrag beendet
                                TrEl_Aspekt.JDEnd = JD_Check
                                _TraList.Add(TrEl_Aspekt)
                                TrEl_Aspekt = Nothing
                                AlterAspekt = 0
                            End If
                        End If

                        ' The current offset becomes the previous one for the next crossing test.
                        WinkelDelta = Aspekt_Winkel
                        ' letzte Werte für diesen Transit planet übernehmen
                        PlaneLength0 = PlaneLength1
                    Next
                End If
                If Not TrEl_Aspekt Is Nothing Then
                    ' An entry still open at the end of the range is closed at _JD_Bis. The
                    ' Planet2ID test skips the placeholder created at the start of this object.
                    If TrEl_Aspekt.JDEnd = 0 And TrEl_Aspekt.Planet2ID > 0 Then
                        ' Falls hier für den Transplaneten alle Aspekte gecheckt sind und der letzte Vorgang noch nicht beendet ist, diesen nun beenden.
                        TrEl_Aspekt.JDEnd = _JD_Bis
                        _TraList.Add(TrEl_Aspekt)
                        TrEl_Aspekt = Nothing
                    End If
                End If
            Next PlanetID2

            ' Merging runs over the whole list, including entries from earlier calls on this
            ' instance.
            ClearDuplicateAspects()
        End If

    End Sub

    ''' <summary>
    ''' Bubble sort by JDBegin that repeats passes until one makes no swap. Entries with equal
    ''' JDBegin are never swapped, so they keep the order in which they were added.
    ''' </summary>
    Public Sub Sort()

        Dim i As Integer
        Dim Sorted As Boolean = False
        Dim A As TrListElement

        Do Until Sorted
            Sorted = True
            For i = 0 To _TraList.Count - 2
                If _TraList.Item(i).JDBegin > _TraList.Item(i + 1).JDBegin Then
                    A = _TraList.Item(i)
                    _TraList.Item(i) = _TraList.Item(i + 1)
                    _TraList.Item(i + 1) = A
                    Sorted = False
                End If
            Next
        Loop

    End Sub

    ''' <summary>
    ''' Returns one entry per call in list order and advances the cursor; pStart moves it back to
    ''' the first entry. When the list is exhausted, it returns False with pElement set to Nothing.
    ''' Sort and CalculatePlanet do not reset the cursor.
    ''' </summary>
    Public Function GetElement(ByRef pElement As TrListElement, Optional pStart As Boolean = False) As Boolean
        ' gibt der besserer Abfrage Element-weise aus
        If pStart Then _TraListIndex = 0        ' neustart

        pElement = Nothing
        If _TraList Is Nothing Then Return False
        If _TraListIndex > _TraList.Count - 1 Then Return False

        pElement = _TraList.Item(_TraListIndex)
        _TraListIndex += 1
        Return True

    End Function

    Public Function Count() As Integer
        Count = _TraList.Count
    End Function

    ''' <summary>
    ''' Merges aspect entries with the same planets and aspect ID whose periods overlap or lie
    ''' within 2 of each other. For example, i 100–110 and c 95–101 become i 95–110, and c is marked
    ''' invalid. Two entries that each have an exact time are separate passes, which the aspect
    ''' loop split on purpose, and stay apart.
    ''' </summary>
    Private Sub ClearDuplicateAspects()
        ' spezielle! rechenintensive! Funktion zum Finden doppelter Einträge innerhalb von _Transitlist.
        Dim i As Integer

        For i = 0 To _TraList.Count - 1
            If Not _TraList.Item(i).Stat = TrListElement.eStat.ungültig Then
                ' Each valid entry is compared with every other entry, so the work grows with the
                ' square of the list length.
                For c = 0 To _TraList.Count - 1
                    If _TraList.Item(i).ElementType = eElementType.Aspekt And _TraList.Item(i).Planet1ID = _TraList.Item(c).Planet1ID And
                       _TraList.Item(i).Planet2ID = _TraList.Item(c).Planet2ID And
                       _TraList.Item(i).ValueID = _TraList.Item(c).ValueID And
                       Not _TraList.Item(c).Stat = TrListElement.eStat.ungültig And
                       Not (_TraList.Item(i).JDExact > 0 And _TraList.Item(c).JDExact > 0) And
                       Not c = i Then

                        ' If c starts earlier and ends no more than 2 before i begins, i's start
                        ' moves back to c's start and c is marked invalid.
                        If _TraList.Item(c).JDBegin < _TraList.Item(i).JDBegin And _TraList.Item(c).JDEnd >= _TraList.Item(i).JDBegin - 2 Then
                            _TraList.Item(i).JDBegin = _TraList.Item(c).JDBegin
                            _TraList.Item(c).Stat = TrListElement.eStat.ungültig
                        End If
                        ' The mirror case: if c ends later and starts no more than 2 after i ends,
                        ' i's end moves forward to c's end.
                        If _TraList.Item(c).JDEnd > _TraList.Item(i).JDEnd And _TraList.Item(c).JDBegin <= _TraList.Item(i).JDEnd + 2 Then
                            _TraList.Item(i).JDEnd = _TraList.Item(c).JDEnd
                            _TraList.Item(c).Stat = TrListElement.eStat.ungültig
                        End If
                    End If
                Next
            End If
        Next

        ' Invalid entries are removed in place. The index advances only when nothing was removed,
        ' so the entry that moved into position i is checked as well.
        i = 0
        Do While i < _TraList.Count
            If _TraList.Item(i).Stat = TrListElement.eStat.ungültig Then
                _TraList.RemoveAt(i)
            Else
                i += 1
            End If
        Loop

    End Sub

End Class
