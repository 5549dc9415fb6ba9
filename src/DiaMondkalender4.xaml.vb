' Computes a calendar of Moon and planet events over a date range and prints it as text, one line
' per event. The constructor restores the saved options and builds checkbox lists; clicking a box
' updates the flag arrays `_aPlanetAktiv`, `_aPlanetAktivZu` and `_aAspektAktiv`. The calculate
' button parses both dates into `_JDStart` and `_JDEnd` and calls `CalculateMondkalender`. That
' method refills `_lEvents` with one sampling pass per enabled option, and it calls `CalcAspekte`
' once for each planet pair. The list is then sorted by JD and written out in local time.
' `updateZodiac` keeps `_zodiac` in step with the radio buttons, and `SaveSettings` runs before
' each calculation.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DiaMondkalender

    ''' <summary>
    ''' Holds one event. The meaning of `Planet`, `Element1` and `Element2` depends on `MKEvent`.
    ''' For a sign change, `Element1` is the sign number and `Element2` is -1 for the starting entry
    ''' and 0 for a change. For an aspect, `Element1` is the second body and `Element2` is the
    ''' aspect ID. For an eclipse, `Element1` is 1 for full and 0 for new. For distance and
    ''' direction events, `Element1` holds a sign of change.
    ''' </summary>
    Private Class clMKElement
        Implements IComparable(Of clMKElement)

        Friend JD As Double
        Friend MKEvent As eEvents
        Friend Planet As Integer
        Friend Element1 As Integer
        Friend Element2 As Integer


        ''' <summary>
        ''' Compares by `JD` only, so `_lEvents.Sort()` gives chronological order; against `Nothing`
        ''' this item counts as greater.
        ''' </summary>
        Friend Overloads Function CompareTo(ByVal other As clMKElement) As Integer Implements IComparable(Of clMKElement).CompareTo
            If other Is Nothing Then
                Return 100
            Else
                Return Me.JD.CompareTo(other.JD)
            End If
        End Function

    End Class

    ''' <summary>
    ''' The first index is `objID_Sonne` for the aspect set used by most pairs, and `objID_Mond` for
    ''' pairs whose first body is the Moon (see `CalcAspekte`); the second index is the aspect ID.
    ''' </summary>
    Private _aAspektAktiv(,) As Boolean     'Aspekt aktiv: (planet 1, planet 2)
    Private _aPlanetAktiv() As Boolean      'Planet aktiv:  (planet)
    ''' <summary>
    ''' Flags the bodies that may be the second body of an aspect pair; `_aPlanetAktiv` flags the
    ''' first body and every other pass.
    ''' </summary>
    Private _aPlanetAktivZu() As Boolean    'Planet aktiv zu All:   (planet)

    ''' <summary>
    ''' Both are Julian days, set by `comCalculate_Click` before `CalculateMondkalender` runs; every
    ''' pass samples between them.
    ''' </summary>
    Private _JDStart As Double              'TimeStart Calculation
    Private _JDEnd As Double                'TimeStop Calculation
    ''' <summary>
    ''' Set only by `updateZodiac`. When it is `Factual`, positions are still computed tropically,
    ''' but the value itself goes to `GradToTKZeichenNumber`.
    ''' </summary>
    Private _zodiac As eZodiac              'tropische / siderisch Zodiac


    ''' <summary>
    ''' Cleared at the start of `CalculateMondkalender`, filled by its passes, then sorted and
    ''' printed by `comCalculate_Click`.
    ''' </summary>
    Private _lEvents As New List(Of clMKElement) 'Liste der Ereignisse

    ''' <summary>
    ''' Selects the branch that formats each event in the print-out.
    ''' </summary>
    Private Enum eEvents
        unknown = 0
        Zeichenwechsel
        Aspekt
        MondEklipse
        MondEntferung
        MondUeberUnter
        Richtungsaenderung
    End Enum

    Private _DateTime As New clDateTime
    ''' <summary>
    ''' The location's time zone offset plus daylight saving for its country code turns event times
    ''' into local time for output.
    ''' </summary>
    Private _OrtItem As New OrtItem
    Private _TimezoneItem As New TimeZoneItem


    ''' <summary>
    ''' The flag arrays are sized before `ReadAspekts`, because it writes the initial checkbox
    ''' states into them.
    ''' </summary>
    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'Language
        InitLanguage()

        'Init Control-Variables
        ReDim _aAspektAktiv(2, MaxAspektID)
        ' Indexed directly by object ID from 1 upward; index 0 stays unused.
        ReDim _aPlanetAktiv(maxObjectExtended)
        ReDim _aPlanetAktivZu(maxObjectExtended)

        'Aspekte einladen
        ReadAspekts()

        'Zodiac
        Dim zodiac As eZodiac = ParameterHorGetInteger(eParameterType.Unspecified, 0, 0, eParameterID.ParIDHor_MondkalenderTierkreisArt, 0)
        ' The combo is filled before the radio button is set, since updateZodiac reads its
        ' selected item. Selecting it runs updateZodiac while no radio button is checked, which
        ' sets _zodiac to Factual, so the stored value is assigned only afterwards.
        fillComboSideral(ComboSidericAyanamsa, zodiac)
        _zodiac = zodiac
        If _zodiac = eZodiac.Tropical Then
            RadZodiacTropic.IsChecked = True
        ElseIf _zodiac = eZodiac.Factual Then
            RadZodiacFactical.IsChecked = True
        Else
            RadZodiacSiderical.IsChecked = True
        End If
        ' Runs once more now that a radio button is checked, so `_zodiac` and the visibility of
        ' the ayanamsa combo match the restored choice; for sidereal, `_zodiac` becomes the tag of
        ' the selected combo item.
        updateZodiac()


        'Einstellungen / Optionen einladen
        CheckBoxAspekte.IsChecked = ParameterHorGetBoolean(eParameterType.Unspecified, 0, 1, eParameterID.ParIDHor_MondkalenderSelection, True)
        ' Indexes 1 to 6 under `ParIDHor_MondkalenderSelection` pair with the same checkboxes in
        ' `SaveSettings`; the two lists must stay in step, and each option defaults to checked.
        CheckBoxAufAbsteigend.IsChecked = ParameterHorGetBoolean(eParameterType.Unspecified, 0, 2, eParameterID.ParIDHor_MondkalenderSelection, True)
        CheckBoxEklipsen.IsChecked = ParameterHorGetBoolean(eParameterType.Unspecified, 0, 3, eParameterID.ParIDHor_MondkalenderSelection, True)
        CheckBoxPeriApi.IsChecked = ParameterHorGetBoolean(eParameterType.Unspecified, 0, 4, eParameterID.ParIDHor_MondkalenderSelection, True)
        CheckBoxRichtung.IsChecked = ParameterHorGetBoolean(eParameterType.Unspecified, 0, 5, eParameterID.ParIDHor_MondkalenderSelection, True)
        CheckBoxZeichenwechsel.IsChecked = ParameterHorGetBoolean(eParameterType.Unspecified, 0, 6, eParameterID.ParIDHor_MondkalenderSelection, True)

        ProgressBar1.Value = 0.0

        'Init Location
        'Init Current Location
        _OrtItem.OrtID = ParameterHorGetInteger(eParameterType.Unspecified, 0, 0, eParameterID.ParIDHor_OrtDefaultOrtID, 0)
        ' With no stored default location (ID zero or below), the first match of a name and
        ' country lookup is taken; if nothing is found, the ID stays as read.
        If _OrtItem.OrtID <= 0 Then
            Dim colOrt As New Collection(Of OrtItem)
            If locationFindName("Wien", colOrt, False, "AT") > 0 Then
                _OrtItem.OrtID = colOrt(0).OrtID
            End If
        End If
        ' `OrtGetID` fills `_OrtItem`, and `TimezoneGetOffset` fills `_TimezoneItem`, whose
        ' `Offset` the print-out adds to every event time.
        OrtGetID(_OrtItem.OrtID, _OrtItem)
        TimezoneGetOffset(_OrtItem.TimezoneOffset, _TimezoneItem)
        LabOrtInfo.Content = Txt(eTxt.DiaMooncalendarLocationinfo1) & " " & _OrtItem.Name & " " & Txt(eTxt.DiaMooncalendarLocationinfo2)

    End Sub

    ''' <summary>
    ''' Builds the four checkbox lists. Each box stores its object or aspect ID in `Tag`, and the
    ''' click handlers use that ID as the array index. The horoscope type is set before the planet
    ''' and aspect states are read. The date range texts are restored last.
    ''' </summary>
    Private Sub ReadAspekts()

        'PLANETEN
        StackPanelAspektePlaneten.Children.Clear()
        SetHoroskopTyp(clHoroskop.eHoroskopType.Mondkalender)

        ' Assumes object IDs 1 to `objID_AscendingMoonnode` are consecutive; the box and
        ' `_aPlanetAktiv` both start from the stored active state.
        For II = 1 To objID_AscendingMoonnode
            Dim ChB As New CheckBox
            ChB.IsChecked = mPlaneten.IsActive(II)
            ChB.Content = getName(II)
            ChB.Margin = New Thickness(2, 2, 2, 2)
            ChB.VerticalAlignment = VerticalAlignment.Center
            ChB.BorderThickness = New Thickness(1.0, 1.0, 1.0, 1.0)
            ChB.Tag = II
            StackPanelAspektePlaneten.Children.Add(ChB)
            _aPlanetAktiv(II) = mPlaneten.IsActive(II)

            AddHandler ChB.Click, AddressOf SettingsPlanet_Changed
        Next

        'PLANETEN zu:
        StackPanelAspektePlanetenZu.Children.Clear()
        For II = 1 To objID_AscendingMoonnode
            Dim ChB As New CheckBox
            ' The condition is always true inside this loop, so every "to" box starts checked;
            ' this list is not saved by `SaveSettings`.
            ChB.IsChecked = (II <= objID_AscendingMoonnode)
            ChB.Content = getName(II)
            ChB.Margin = New Thickness(2, 2, 2, 2)
            ChB.VerticalAlignment = VerticalAlignment.Center
            ChB.BorderThickness = New Thickness(1.0, 1.0, 1.0, 1.0)
            ChB.Tag = II
            StackPanelAspektePlanetenZu.Children.Add(ChB)
            _aPlanetAktivZu(II) = ChB.IsChecked

            AddHandler ChB.Click, AddressOf SettingsPlanet_Changed
        Next

        'ASPEKTE Sonne
        StackPanelAspekte.Children.Clear()
        ' Lists every aspect, initially set from the stored aspect choices for the moon calendar
        ' type; `SaveSettings` writes these boxes back.
        AspekteSetHoroskoptyp(clHoroskop.eHoroskopType.Mondkalender)
        For II = 1 To MaxAspektID
            Dim ChB As New CheckBox
            ChB.IsChecked = AspekteHoroskoptypActive(II)
            ChB.Content = AspektName(II)
            ChB.Margin = New Thickness(2, 2, 2, 2)
            ChB.BorderThickness = New Thickness(1.0, 1.0, 1.0, 1.0)
            ChB.Background = Brushes.White
            ChB.VerticalAlignment = VerticalAlignment.Center
            ChB.Tag = II
            StackPanelAspekte.Children.Add(ChB)
            _aAspektAktiv(objID_Sonne, II) = ChB.IsChecked

            AddHandler ChB.Click, AddressOf SettingsAspekt_Changed
        Next

        'ASPEKTE Mond
        StackPanelAspekteMond.Children.Clear()
        ' Only main aspects appear. Only IDs 1, 2 and 4 start checked, and every other entry under
        ' `objID_Mond` stays False. `SaveSettings` does not store this list, so it resets each
        ' time the dialog opens.
        For II = 1 To MaxAspektID
            If IsHauptaspekt(II) Then
                Dim ChB As New CheckBox
                If II < 3 Or II = 4 Then
                    ChB.IsChecked = True
                End If
                ChB.Content = AspektName(II)
                ChB.Margin = New Thickness(2, 2, 2, 2)
                ChB.BorderThickness = New Thickness(1.0, 1.0, 1.0, 1.0)
                ChB.Background = Brushes.White
                ChB.VerticalAlignment = VerticalAlignment.Center
                ChB.Tag = II
                StackPanelAspekteMond.Children.Add(ChB)
                _aAspektAktiv(objID_Mond, II) = ChB.IsChecked

                AddHandler ChB.Click, AddressOf SettingsAspekt_Changed
            End If
        Next

        'Zeitspanne
        Me.TextBoxStartDate.Text = ParameterHorGetString(eParameterType.Unspecified, 0, 0, eParameterID.ParIDHor_MondkalenderStart, "1.1.2015")
        Me.TextBoxEndDate.Text = ParameterHorGetString(eParameterType.Unspecified, 0, 0, eParameterID.ParIDHor_MondkalenderEnd, "31.12.2015")

    End Sub

    ''' <summary>
    ''' The parent panel tells the Sun list from the Moon list; `Tag` converts late-bound from
    ''' `Object` to the aspect index.
    ''' </summary>
    Private Sub SettingsAspekt_Changed(sender As Object, e As EventArgs)
        Dim ChB As CheckBox = sender

        If sender.Parent Is StackPanelAspekte Then
            _aAspektAktiv(objID_Sonne, ChB.Tag) = ChB.IsChecked
        Else
            _aAspektAktiv(objID_Mond, ChB.Tag) = ChB.IsChecked
        End If

    End Sub

    ''' <summary>
    ''' Boxes from the first panel set the first-body flags; all others set the second-body ("to")
    ''' flags.
    ''' </summary>
    Private Sub SettingsPlanet_Changed(sender As Object, e As EventArgs)
        Dim ChB As CheckBox = sender

        If sender.parent Is StackPanelAspektePlaneten Then
            _aPlanetAktiv(ChB.Tag) = ChB.IsChecked
        Else
            _aPlanetAktivZu(ChB.Tag) = ChB.IsChecked
        End If

    End Sub


    ''' <summary>
    ''' Runs up to six passes, each gated by its checkbox, and appends events to `_lEvents`
    ''' unsorted. After each pass the progress bar moves on by a seventh, and `DoEvents` repaints
    ''' the window. `_JDStart` and `_JDEnd` must already be set.
    ''' </summary>
    Private Sub CalculateMondkalender()

        Dim Zeichen As Integer
        Dim Grad As Single
        Dim oldZeichen As Integer
        Dim Eintrag As clMKElement
        Dim planetLongitude As Single
        Dim oldPlanetLongitude As Single
        Dim deltaPlanetLongitude As Single
        Dim schritt As Single
        Dim schrittZeit As Double
        Dim Horoskop As New clHoroskop(clHoroskop.eHoroskopType.Radix)

        Horoskop.Zodiac = _zodiac
        ' Positions are computed tropically for `Factual`; the sign assignment still receives
        ' `_zodiac`, so `Factual` is resolved inside `GradToTKZeichenNumber`.
        If _zodiac = eZodiac.Factual Then
            Horoskop.Zodiac = eZodiac.Tropical
        End If

        Logfile("DiaMondkalender/DrawMondkalender", "------- Start", 2)
        ' Saving first also pushes the checked planets and Sun aspects into the moon calendar
        ' horoscope settings before positions are computed.
        SaveSettings()
        _lEvents.Clear()

        ' Samples each active body every half day for the Sun and every quarter day for the
        ' others; a sign change shows as a differing sign number between two samples.
        If CheckBoxZeichenwechsel.IsChecked Then
            For II = 1 To objID_AscendingMoonnode
                If _aPlanetAktiv(II) Then
                    oldZeichen = 0
                    If II = objID_Sonne Then
                        schritt = 0.5
                    Else
                        schritt = 0.25
                    End If
                    ' The step is a `Single`, so the last sample may fall slightly before
                    ' `_JDEnd`.
                    For schrittZeit = _JDStart To _JDEnd Step schritt
                        planetLongitude = CalculateOnePlanet(II, schrittZeit, Horoskop)
                        ' Wraps the motion into -180 to 180, so moving from 359.5 to 0.3 degrees
                        ' counts as +0.8 instead of -359.2.
                        deltaPlanetLongitude = planetLongitude - oldPlanetLongitude
                        If deltaPlanetLongitude < -180 Then deltaPlanetLongitude += 360
                        If deltaPlanetLongitude > 180 Then deltaPlanetLongitude -= 360
                        Zeichen = GradToTKZeichenNumber(planetLongitude, Grad, _zodiac, schrittZeit)

                        ' The first sample records the sign the body starts in, with `Element2` =
                        ' -1. Its JD equals `_JDStart`, so it prints as "- body in sign".
                        If schrittZeit = _JDStart Then
                            Eintrag = New clMKElement
                            Eintrag.JD = schrittZeit
                            Eintrag.MKEvent = eEvents.Zeichenwechsel
                            Eintrag.Planet = II
                            Eintrag.Element1 = Zeichen
                            Eintrag.Element2 = -1
                            _lEvents.Add(Eintrag)
                        ElseIf oldZeichen <> Zeichen Then
                            Eintrag = New clMKElement
                            ' Grad is used as the degrees already travelled into the new sign,
                            ' and deltaPlanetLongitude as the motion over the last step, so
                            ' the crossing lies that fraction of a step back. With step 0.25
                            ' and 0.8 of 3.2 degrees, the crossing is 0.0625 days earlier. One
                            ' minute is then added. Moving backward into the previous sign, the
                            ' crossing is the start of the old sign, so Grad is the old sample's
                            ' degrees in its sign plus the (negative) motion.
                            If deltaPlanetLongitude < 0 Then
                                GradToTKZeichenNumber(oldPlanetLongitude, Grad, _zodiac, schrittZeit - schritt)
                                Grad += deltaPlanetLongitude
                            End If
                            Eintrag.JD = schrittZeit - schritt * Grad / deltaPlanetLongitude + (1 / 24 / 60)   'Korrektur
                            Eintrag.MKEvent = eEvents.Zeichenwechsel
                            Eintrag.Planet = II
                            Eintrag.Element1 = Zeichen
                            Eintrag.Element2 = 0
                            _lEvents.Add(Eintrag)
                        End If
                        oldZeichen = Zeichen
                        oldPlanetLongitude = planetLongitude
                    Next
                End If
            Next
        End If

        ProgressBar1.Value = ProgressBar1.Maximum / 7.0
        Windows.Forms.Application.DoEvents()

        ' Detects the Moon's longitude passing 90 and 270 degrees upward, stored as sign 4 or 10.
        ' The time is interpolated back by the overshoot: old 88, new 91.3 gives a motion of 3.3
        ' and `Grad` 1.3, so JD = t - 0.25 * 1.3 / 3.3 ≈ t - 0.098.
        If CheckBoxAufAbsteigend.IsChecked Then
            schritt = 0.25
            ' The first sample compares with the Moon's own start longitude, not with 0 or the
            ' longitude the sign changes above left behind, so no crossing shows at the start.
            oldPlanetLongitude = CalculateOnePlanet(objID_Mond, _JDStart, Horoskop)
            For schrittZeit = _JDStart To _JDEnd Step schritt
                planetLongitude = CalculateOnePlanet(objID_Mond, schrittZeit, Horoskop)
                deltaPlanetLongitude = planetLongitude - oldPlanetLongitude
                If deltaPlanetLongitude < -180 Then deltaPlanetLongitude += 360
                If deltaPlanetLongitude > 180 Then deltaPlanetLongitude -= 360
                Zeichen = 0

                If oldPlanetLongitude < 90 And planetLongitude >= 90 Then 'Aufsteigend
                    Zeichen = 4
                    Grad = planetLongitude - 90
                ElseIf oldPlanetLongitude < 270 And planetLongitude >= 270 Then 'Absteigend
                    Zeichen = 10
                    Grad = planetLongitude - 270
                End If

                If Zeichen > 0 Then
                    Eintrag = New clMKElement
                    Eintrag.JD = schrittZeit - schritt * Grad / deltaPlanetLongitude
                    Eintrag.MKEvent = eEvents.MondUeberUnter
                    Eintrag.Planet = objID_Mond
                    Eintrag.Element1 = Zeichen
                    Eintrag.Element2 = 0
                    _lEvents.Add(Eintrag)
                End If
                oldZeichen = Zeichen
                oldPlanetLongitude = planetLongitude
            Next
        End If

        ProgressBar1.Value = ProgressBar1.Maximum / 7.0 * 2
        Windows.Forms.Application.DoEvents()

        ' Finds extremes of the Moon's longitude speed. `MOON` takes T in Julian centuries from
        ' J2000.0 and returns the speed. An extreme shows as a sign flip in the speed's change
        ' between samples.
        If CheckBoxPeriApi.IsChecked Then
            Dim planetLongitudeSpeed As Double
            Dim oldPlanetLongitudeSpeed As Double
            Dim deltaPlanetLongitudeSpeed As Double
            Dim oldDeltaPlanetLongitudeSpeed As Double
            Dim DeltaT As Double
            Dim T As Double

            schritt = 0.25
            For schrittZeit = _JDStart To _JDEnd Step schritt
                T = (schrittZeit - 2451545.0) / 36525.0
                MOON(T, planetLongitude, DeltaT, planetLongitudeSpeed)
                deltaPlanetLongitudeSpeed = planetLongitudeSpeed - oldPlanetLongitudeSpeed

                ' Flips are tested only from the third sample on (start + 0.5 days). Before that,
                ' the change values still derive from the zero initial speed.
                If schrittZeit > _JDStart + 1.5 * schritt And Not Math.Sign(oldDeltaPlanetLongitudeSpeed) = Math.Sign(deltaPlanetLongitudeSpeed) Then
                    'Bingo - Eckpunkt gefunden
                    Dim JD As Double = schrittZeit - schritt    'one step backward
                    ' Copying the old change guarantees at least one refinement step.
                    deltaPlanetLongitudeSpeed = oldDeltaPlanetLongitudeSpeed
                    Do While Math.Sign(oldDeltaPlanetLongitudeSpeed) = Math.Sign(deltaPlanetLongitudeSpeed)
                        JD = JD + 0.02
                        T = (JD - 2451545.0) / 36525.0
                        MOON(T, planetLongitude, DeltaT, planetLongitudeSpeed)
                        deltaPlanetLongitudeSpeed = planetLongitudeSpeed - oldPlanetLongitudeSpeed
                        oldPlanetLongitudeSpeed = planetLongitudeSpeed
                    Loop
                    Eintrag = New clMKElement
                    ' Half a refinement step back gives the middle of the last 0.02 day interval.
                    Eintrag.JD = JD - 0.01              '- Korrektur
                    Eintrag.MKEvent = eEvents.MondEntferung
                    Eintrag.Planet = objID_Mond
                    ' A positive value (speed was rising) prints as apogee; anything else prints
                    ' as perigee.
                    Eintrag.Element1 = Math.Sign(oldDeltaPlanetLongitudeSpeed)
                    _lEvents.Add(Eintrag)
                    ' Recomputes the speed at the current coarse sample, so the values kept for
                    ' the next comparison belong to the quarter day grid again.
                    T = (schrittZeit - 2451545.0) / 36525.0
                    MOON(T, planetLongitude, DeltaT, planetLongitudeSpeed)
                    deltaPlanetLongitudeSpeed = planetLongitudeSpeed - oldPlanetLongitudeSpeed
                End If
                oldPlanetLongitudeSpeed = planetLongitudeSpeed
                oldDeltaPlanetLongitudeSpeed = deltaPlanetLongitudeSpeed
            Next
        End If

        ProgressBar1.Value = ProgressBar1.Maximum / 7.0 * 3
        Windows.Forms.Application.DoEvents()


        If CheckBoxEklipsen.IsChecked Then
            Dim Full As Boolean = False
            Dim eclipseJD As Double = 0
            ' CalcMoonEclipse returns the first full or new moon more than 12 days after the time
            ' it is given, so the search starts 12 days before _JDStart.
            schrittZeit = _JDStart - 12
            ' Each result becomes the next search start. Any result not strictly inside the range
            ' ends the loop by pushing `schrittZeit` past `_JDEnd`.
            Do While schrittZeit < _JDEnd
                ' `Full` reports whether the returned time is a full moon; `eclipseJD` is not used
                ' here.
                schrittZeit = CalcMoonEclipse(schrittZeit, 1, True, True, Horoskop.Zodiac, Full, eclipseJD)
                If schrittZeit > _JDStart And schrittZeit < _JDEnd Then
                    Eintrag = New clMKElement
                    Eintrag.JD = schrittZeit
                    Eintrag.MKEvent = eEvents.MondEklipse
                    If Full Then
                        Eintrag.Element1 = 1
                    Else
                        Eintrag.Element1 = 0
                    End If
                    Eintrag.Element2 = 0
                    _lEvents.Add(Eintrag)
                Else
                    schrittZeit = _JDEnd + 1.0
                End If
            Loop
        End If

        ProgressBar1.Value = ProgressBar1.Maximum / 7.0 * 4
        Windows.Forms.Application.DoEvents()

        ' Each unordered pair is tried once, with `planetA` < `planetB`. The first body comes from
        ' the planet list and the second from the "to" list.
        If CheckBoxAspekte.IsChecked Then
            For planetA = 1 To objID_AscendingMoonnode
                If _aPlanetAktiv(planetA) Then
                    For planetB = planetA + 1 To objID_AscendingMoonnode
                        If _aPlanetAktivZu(planetB) Then
                            CalcAspekte(planetA, planetB)
                        End If
                    Next
                End If
            Next
        End If

        ProgressBar1.Value = ProgressBar1.Maximum / 7.0 * 5
        Windows.Forms.Application.DoEvents()

        ' Detects stations: a sign change in a body's motion between successive samples. IDs up to
        ' `objID_Venus` are sampled every half day, later IDs every 5 days.
        If CheckBoxRichtung.IsChecked Then
            Dim oldDeltaPlanetLongitude As Double
            Dim deltaPlanetLongitudeRet As Double
            For planet = objID_Merkur To objID_AscendingMoonnode
                If _aPlanetAktiv(planet) Then
                    If planet <= objID_Venus Then schritt = 0.5 Else schritt = 5
                    ' 99999 marks that no previous motion exists yet. The first motion is
                    ' measured from longitude 0, so it is neither compared nor kept.
                    oldDeltaPlanetLongitude = 99999
                    oldPlanetLongitude = 0
                    For schrittZeit = _JDStart To _JDEnd Step schritt
                        planetLongitude = CalculateOnePlanet(planet, schrittZeit, Horoskop)
                        deltaPlanetLongitudeRet = planetLongitude - oldPlanetLongitude
                        If deltaPlanetLongitudeRet < -180 Then deltaPlanetLongitudeRet += 360
                        If deltaPlanetLongitudeRet > 180 Then deltaPlanetLongitudeRet -= 360
                        If oldDeltaPlanetLongitude < 99999 Then
                            If Not Math.Sign(deltaPlanetLongitudeRet) = Math.Sign(oldDeltaPlanetLongitude) Then
                                'Richtungsaenderung
                                Eintrag = New clMKElement
                                ' The turn is the zero of the motion, interpolated between the
                                ' two steps, each motion standing for the middle of its step.
                                ' Old +0.3, new -0.1 and step 0.5 give 0.5 * 0.1 / 0.4 = 0.125
                                ' days before the middle of the last step, 0.375 days before the
                                ' current sample.
                                Eintrag.JD = schrittZeit - schritt / 2 - schritt * Math.Abs(deltaPlanetLongitudeRet) / (Math.Abs(deltaPlanetLongitudeRet) + Math.Abs(oldDeltaPlanetLongitude))
                                Eintrag.MKEvent = eEvents.Richtungsaenderung
                                Eintrag.Planet = planet
                                ' A negative value means the new motion is backward and prints as
                                ' retrograde; zero or positive prints as direct.
                                Eintrag.Element1 = Math.Sign(deltaPlanetLongitudeRet)
                                Eintrag.Element2 = 0
                                _lEvents.Add(Eintrag)
                            End If
                        End If
                        If schrittZeit > _JDStart Then oldDeltaPlanetLongitude = deltaPlanetLongitudeRet
                        oldPlanetLongitude = planetLongitude
                    Next
                End If
            Next
        End If

        ProgressBar1.Value = ProgressBar1.Maximum / 7.0 * 6
        Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Scans one pair at a fixed step. At each sample it finds the first active aspect whose angle
    ''' lies within 4 degrees of the separation. An event is added when that aspect's signed
    ''' deviation changes sign between two samples. Tropical positions suffice, because a common
    ''' zodiac shift cancels in the difference.
    ''' </summary>
    Private Sub CalcAspekte(pPla1 As Integer, pPla2 As Integer)
        Dim Horoskop As New clHoroskop(clHoroskop.eHoroskopType.Radix)
        Dim schrittZeit, schritt, planetLongitude1, planetLongitude2 As Double
        Dim angle, oldAngle, deltaAngle, ZeittoAspekt As Double
        Dim Aspekt, oldAspekt As Integer
        Dim Val As Boolean
        Dim PlanetCheck As Integer

        Horoskop.Zodiac = eZodiac.Tropical
        AspekteSetHoroskoptyp(Horoskop.HoroskopType)

        schrittZeit = _JDStart

        ' The step follows the faster body: a quarter day with the Moon, 2 days if either ID is
        ' below `objID_Mars`, otherwise 10 days.
        If pPla1 = objID_Mond Or pPla2 = objID_Mond Then
            schritt = 0.25
        ElseIf pPla1 < objID_Mars Or pPla2 < objID_Mars Then
            schritt = 2.0
        Else
            schritt = 10.0
        End If

        ' The Moon aspect list applies only when the Moon is the first body; every other pair uses
        ' the Sun list.
        PlanetCheck = objID_Sonne
        If pPla1 = objID_Mond Then
            PlanetCheck = objID_Mond
        End If

        Do While schrittZeit <= _JDEnd

            planetLongitude1 = CalculateOnePlanet(pPla1, schrittZeit, Horoskop)
            planetLongitude2 = CalculateOnePlanet(pPla2, schrittZeit, Horoskop)
            angle = Math.Abs(planetLongitude1 - planetLongitude2)

            ' Folds large separations (350 becomes 10). Values from 180 to 195 stay unfolded, so
            ' 183 gives +3 and 177 gives -3 from an opposition, and the flip marks exactness.
            If angle > 195 Then angle = 360 - angle

            Val = False
            Aspekt = 1
            ' Aspects are tried in ID order; the first active one within orb wins.
            Do While Not Val And Aspekt <= MaxAspektID
                If _aAspektAktiv(PlanetCheck, Aspekt) Then
                    deltaAngle = angle - AspekteHoroskoptypWinkel(Aspekt)
                    If Math.Abs(deltaAngle) <= 4 Then Val = True
                End If
                If Not Val Then Aspekt = Aspekt + 1
            Loop

            If Val Then
                ' For a conjunction, the unsigned angle never drops below zero, so the signed
                ' longitude difference, wrapped to ±195, supplies the sign change.
                If Aspekt = eAspektIDs.Konjunktion Then
                    deltaAngle = planetLongitude1 - planetLongitude2
                    If deltaAngle > 195 Then deltaAngle = deltaAngle - 360
                    If deltaAngle < -195 Then deltaAngle = deltaAngle + 360
                End If

                ' Linear interpolation. Old deviation -1.5, new +0.5 and step 0.25 give 0.25 / 2.0
                ' * 1.5 = 0.1875, so JD = t - 0.25 + 0.1875 = t - 0.0625.
                If oldAspekt = Aspekt And Not Math.Sign(deltaAngle) = Math.Sign(oldAngle) Then
                    Dim Eintrag As New clMKElement
                    Eintrag.MKEvent = eEvents.Aspekt
                    ZeittoAspekt = schritt / (Math.Abs(deltaAngle) + Math.Abs(oldAngle)) * Math.Abs(oldAngle)
                    Eintrag.JD = schrittZeit - schritt + ZeittoAspekt
                    Eintrag.Planet = pPla1
                    Eintrag.Element1 = pPla2
                    Eintrag.Element2 = Aspekt
                    _lEvents.Add(Eintrag)
                End If
            Else
                ' Resets out of orb, so a later in-orb sample is never paired with a stale aspect.
                Aspekt = 0
                deltaAngle = 0.0
            End If

            oldAspekt = Aspekt
            oldAngle = deltaAngle
            schrittZeit = schrittZeit + schritt
        Loop

    End Sub

    ''' <summary>
    ''' Parses both dates with the current culture and turns them into Julian days. If either fails
    ''' to parse, a message is shown and nothing is calculated.
    ''' </summary>
    Private Sub comCalculate_Click(sender As Object, e As RoutedEventArgs) Handles comCalculate.Click
        Dim date1 As DateTime = Nothing
        Dim aktJD As clDateTime

        '----------  Startdatum bestimmen
        Try
            date1 = Date.Parse(TextBoxStartDate.Text)
        Catch ex As Exception
            MessageBox.Show("Invalid from date")
            Exit Sub
        End Try

        aktJD = New clDateTime
        aktJD.Year = date1.Year
        aktJD.Month = date1.Month
        aktJD.Day = date1.Day
        aktJD.Hour = date1.Hour
        aktJD.Minute = date1.Minute
        aktJD.Second = date1.Second
        ' Any time of day in the text is kept; a date alone gives midnight.
        aktJD.CalcJD()
        _JDStart = aktJD.JD

        '---------- Enddatum bestimmen 
        Try
            date1 = Date.Parse(TextBoxEndDate.Text)
        Catch ex As Exception
            MessageBox.Show("Invalid until date")
            Exit Sub
        End Try

        aktJD.Year = date1.Year
        aktJD.Month = date1.Month
        aktJD.Day = date1.Day
        aktJD.Hour = date1.Hour
        aktJD.Minute = date1.Minute
        aktJD.Second = date1.Second
        aktJD.CalcJD()
        _JDEnd = aktJD.JD

        ' DoEvents below lets clicks through, so the button is off until the print-out is done;
        ' a second run would clear _lEvents while the loop below enumerates it.
        comCalculate.IsEnabled = False
        ProgressBar1.Value = 0.0
        Windows.Forms.Application.DoEvents()

        '----------  Start/Calculate
        CalculateMondkalender()

        ' Orders events by JD through `CompareTo`. `List.Sort` is not stable, so events with equal
        ' JD may come out in any order.
        _lEvents.Sort()
        TextBoxOutput.Text = ""

        'Print-Out
        Dim outString As String, outString2 As String
        Dim Counter As Integer = 0
        Dim lastAsp As Integer, lastPla1 As Integer, lastPla2 As Integer

        For Each itm In _lEvents
            aktJD.JD = itm.JD
            aktJD.OffsetTotal = 0.00                            'Set to 0.0 to recalc caldat (prevent loop of recalculations)
            aktJD.CalcCaldat()
            ' The offset is recomputed per event, because daylight saving depends on the date. The
            ' first `CalcCaldat` gives the universal date that the daylight saving lookup reads.
            aktJD.OffsetTotal = _TimezoneItem.Offset + IsSommerzeit(_OrtItem.CountryCode, aktJD)   'Sommerzeit
            aktJD.CalcCaldat()
            outString = aktJD.StrDate(True, False) & " " & aktJD.StrTime(False) & ":  "
            outString2 = " -> "
            ' Only the starting sign entries carry exactly `_JDStart`; they print without a time.
            If aktJD.JD = _JDStart Then
                outString = "- "
                outString2 = " in "
            End If
            aktJD.StrTime(False)

            If itm.MKEvent = eEvents.Zeichenwechsel Then
                TextBoxOutput.Text = TextBoxOutput.Text + outString + getName(itm.Planet) + outString2 + TkzName(itm.Element1) & vbNewLine
            ElseIf itm.MKEvent = eEvents.MondUeberUnter Then
                If itm.Element1 = 10 Then
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + Txt(eTxt.MsgMoonAscending) & vbNewLine
                Else
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + Txt(eTxt.MsgMoonDescending) & vbNewLine
                End If
            ElseIf itm.MKEvent = eEvents.MondEntferung Then
                If itm.Element1 > 0 Then
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + Txt(eTxt.MsgMoonApogee) & vbNewLine
                Else
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + Txt(eTxt.MsgMoonPerigree) & vbNewLine
                End If
            ElseIf itm.MKEvent = eEvents.MondEklipse Then
                If itm.Element1 = 1 Then
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + Txt(eTxt.DiaFullMoon) & vbNewLine
                Else
                    ' A separator line follows each new moon, dividing the output into lunations.
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + Txt(eTxt.DiaNewMoon) & vbNewLine & "---------------------------------" & vbNewLine
                End If
            ElseIf itm.MKEvent = eEvents.Aspekt Then
                ' Skips an aspect that repeats the last printed one for the same pair, in either
                ' order. Other kinds of events in between do not reset this check.
                If Not (lastAsp = itm.Element2 And ((lastPla1 = itm.Planet And lastPla2 = itm.Element1) Or (lastPla1 = itm.Element1 And lastPla2 = itm.Planet))) Then
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + Txt(eTxt.DiaAspect) & ": " & AspektName(itm.Element2) & " " & getName(itm.Planet) & " " & getName(itm.Element1)
                    lastAsp = itm.Element2 : lastPla1 = itm.Planet : lastPla2 = itm.Element1
                    ' A Sun–Moon aspect with ID 4 gets the quarter moon text appended.
                    If itm.Planet = objID_Sonne And itm.Element1 = objID_Mond And itm.Element2 = 4 Then
                        TextBoxOutput.Text = TextBoxOutput.Text + " - " & Txt(eTxt.MsgViertelmond) & vbNewLine
                    Else
                        TextBoxOutput.Text = TextBoxOutput.Text + vbNewLine
                    End If
                End If
            ElseIf itm.MKEvent = eEvents.Richtungsaenderung Then
                If itm.Element1 < 0 Then
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + getName(itm.Planet) + " " + Txt(eTxt.TxRetrograd) + vbNewLine
                Else
                    TextBoxOutput.Text = TextBoxOutput.Text + outString + getName(itm.Planet) + " " + Txt(eTxt.TxDirect) + vbNewLine
                End If
            End If

            Counter += 1
            ' The last seventh of the bar fills in proportion to the events printed.
            ProgressBar1.Value = ProgressBar1.Maximum / 7.0 * 6 + (ProgressBar1.Maximum / 7.0) * Counter / _lEvents.Count
            Windows.Forms.Application.DoEvents()
        Next

        ProgressBar1.Value = 0.0
        comCalculate.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Stores the date texts, zodiac and option flags; only the final flag write passes True as its
    ''' last argument. The planet boxes and Sun aspect boxes are then applied to the moon calendar
    ''' horoscope type. The "to" list and the Moon aspect list are not stored.
    ''' </summary>
    Private Sub SaveSettings()
        'Save Settings
        ParameterHorWrite(eParameterType.Unspecified, 0, 0, eParameterID.ParIDHor_MondkalenderStart, TextBoxStartDate.Text, False)
        ParameterHorWrite(eParameterType.Unspecified, 0, 0, eParameterID.ParIDHor_MondkalenderEnd, TextBoxEndDate.Text, False)
        ParameterHorWrite(eParameterType.Unspecified, 0, 0, eParameterID.ParIDHor_MondkalenderTierkreisArt, _zodiac, False)

        ParameterHorWrite(eParameterType.Unspecified, 0, 1, eParameterID.ParIDHor_MondkalenderSelection, CBool(CheckBoxAspekte.IsChecked), False)
        ParameterHorWrite(eParameterType.Unspecified, 0, 2, eParameterID.ParIDHor_MondkalenderSelection, CBool(CheckBoxAufAbsteigend.IsChecked), False)
        ParameterHorWrite(eParameterType.Unspecified, 0, 3, eParameterID.ParIDHor_MondkalenderSelection, CBool(CheckBoxEklipsen.IsChecked), False)
        ParameterHorWrite(eParameterType.Unspecified, 0, 4, eParameterID.ParIDHor_MondkalenderSelection, CBool(CheckBoxPeriApi.IsChecked), False)
        ParameterHorWrite(eParameterType.Unspecified, 0, 5, eParameterID.ParIDHor_MondkalenderSelection, CBool(CheckBoxRichtung.IsChecked), False)
        ParameterHorWrite(eParameterType.Unspecified, 0, 6, eParameterID.ParIDHor_MondkalenderSelection, CBool(CheckBoxZeichenwechsel.IsChecked), True)


        'set Planeten-Aspekte
        SetHoroskopTyp(clHoroskop.eHoroskopType.Mondkalender)
        Dim ChB As CheckBox
        For II = 0 To StackPanelAspektePlaneten.Children.Count - 1
            ChB = StackPanelAspektePlaneten.Children(II)
            UpdatePlanetenHoroskoptyp(ChB.Tag, ChB.IsChecked, 3.0, False)
        Next
        UpdatePlanetenHoroskoptyp()

        'Horoskop-Typ setzen und Aspekte aus den Checkboxen aktualisieren
        AspekteSetHoroskoptyp(clHoroskop.eHoroskopType.Mondkalender)
        For II = 0 To StackPanelAspekte.Children.Count - 1
            ChB = StackPanelAspekte.Children(II)
            UpdateAspekteHoroskoptyp(ChB.Tag, ChB.IsChecked, False, 100, False)
        Next
        UpdateAspekteHoroskoptyp(True)

    End Sub

    'Zodiac
    Private Sub radZodiacTropical_Click() Handles RadZodiacTropic.Click
        updateZodiac()
    End Sub

    Private Sub radZodiacSideral_Click() Handles RadZodiacSiderical.Click
        updateZodiac()
    End Sub

    Private Sub radZodiacFactical_Click() Handles RadZodiacFactical.Click
        updateZodiac()
    End Sub

    Private Sub ComboSidericAyanamsa_SelectionChanged() Handles ComboSidericAyanamsa.SelectionChanged
        updateZodiac()
    End Sub

    ''' <summary>
    ''' Derives `_zodiac` from the checked radio button. Setting `SelectedIndex` raises
    ''' `SelectionChanged`, which re-enters this method before it goes on.
    ''' </summary>
    Private Sub updateZodiac()
        If Me.RadZodiacTropic.IsChecked Then
            ComboSidericAyanamsa.Visibility = System.Windows.Visibility.Hidden
            labAyanamsha.Visibility = System.Windows.Visibility.Hidden
            _zodiac = eZodiac.Tropical
        ElseIf RadZodiacSiderical.IsChecked Then
            ComboSidericAyanamsa.Visibility = System.Windows.Visibility.Visible
            labAyanamsha.Visibility = System.Windows.Visibility.Visible
            If ComboSidericAyanamsa.SelectedItem Is Nothing Then
                ComboSidericAyanamsa.SelectedIndex = 0
            End If
            ' Each combo item's `Tag` must hold an `eZodiac` value; it is read late-bound.
            _zodiac = ComboSidericAyanamsa.SelectedItem.tag
        Else
            ComboSidericAyanamsa.Visibility = System.Windows.Visibility.Hidden
            labAyanamsha.Visibility = System.Windows.Visibility.Hidden
            _zodiac = eZodiac.Factual
        End If
    End Sub

    'HOT KEYS
    Private Sub Me_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' F1 opens the help topic for this dialog.
        If e.Key = Windows.Input.Key.F1 Then
            HelpCall("10900")
        End If
    End Sub

    ''' <summary>
    ''' Sets localized captions; the constructor later replaces the `LabOrtInfo` text with one that
    ''' includes the location name.
    ''' </summary>
    Private Sub InitLanguage()

        Title = Txt(eTxt.Head_Mooncalendar)

        'Time-Period
        GroupBox2.Header = Txt(eTxt.DiaTimeperiod)
        labStart.Content = Txt(eTxt.DiaStart)
        labEnd.Content = Txt(eTxt.DiaEnd)

        'Planets
        GroupBox1.Header = Txt(eTxt.DiaMooncalendarPlanets)

        StackPanelAspektePlaneten.ToolTip = Txt(eTxt.DiaMooncalendarPlanets_Tooltip)
        StackPanelAspektePlanetenZu.ToolTip = Txt(eTxt.DiaMooncalendarPlanetsTo_Tooltip)
        StackPanelAspekte.ToolTip = Txt(eTxt.DiaMooncalendarAspects_Tooltip)
        StackPanelAspekteMond.ToolTip = Txt(eTxt.DiaMooncalendarAspectsMoon_Tooltip)
        labAspMoon.Content = Txt(eTxt.DiaMooncalendarAspects)

        CheckBoxEklipsen.Content = Txt(eTxt.DiaEclipses)
        CheckBoxRichtung.Content = Txt(eTxt.DiaRetrospectiveness)
        CheckBoxPeriApi.Content = Txt(eTxt.DiaPeriApo)
        CheckBoxZeichenwechsel.Content = Txt(eTxt.DiaSignchange)
        CheckBoxAspekte.Content = Txt(eTxt.DiaAspects)
        CheckBoxAufAbsteigend.Content = Txt(eTxt.DiaMoonUpDown)

        'Settings...
        LabOrtInfo.Content = Txt(eTxt.DiaMooncalendarLocationinfo1)
        comCalculate.Content = Txt(eTxt.DiaCalculate)

        'Zodiac
        GrpZodiac.Header = Txt(eTxt.DiaZodiac)
        RadZodiacTropic.Content = Txt(eTxt.DiaTropisch)
        RadZodiacSiderical.Content = Txt(eTxt.DiaSiderisch)
        RadZodiacFactical.Content = Txt(eTxt.DiaFaktisch)

    End Sub

End Class
