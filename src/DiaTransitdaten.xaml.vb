' A WPF dialog that edits the date, time, place and time zone of a transit, direction or
' progression chart whose first reference entry supplies the base chart. The constructor either
' keeps the passed chart's values or seeds a new one from today and the base chart. It fills the
' combos while _LoadinProgress keeps the change handlers inert, then clears the flag and calls
' UpdateDatFields to push the chart's date into the controls. Date edits are checked and the
' fields repainted from the chart's DateTime; place changes refresh the coordinates and
' _TimeZoneItem. OK writes location and offsets back and sets ResultOK, while Cancel reloads an
' existing chart to drop in-place edits.
Imports System
Imports System.Data.SqlClient
Imports System.IO.Path
Imports System.Windows
Imports System.Windows.Media


Public Class DiaTransitdaten
    ''' <summary>
    ''' The chart being edited; it is changed in place, so the caller sees every assignment made
    ''' here.
    ''' </summary>
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' While True, UpdateDatFields and most change handlers do nothing; it is set during
    ''' construction and while useRadixLocation refills the country combo.
    ''' </summary>
    Private _LoadinProgress As Boolean
    ''' <summary>
    ''' True when the chart has no PersonID above zero; it decides seeding, the unique-name check
    ''' and whether Cancel reloads from the database.
    ''' </summary>
    Private _NewHoroskop As Boolean
    ''' <summary>
    ''' The base chart from RefHoroskopList(0), used as the source for the name, house system and
    ''' "same as radix" location.
    ''' </summary>
    Private _SubHoroskop As clHoroskop
    ''' <summary>
    ''' Rebuilt by FillTimeZoneItem after every place change; comOK_Click reads its Offset for both
    ''' the place and the total offset.
    ''' </summary>
    Private _TimeZoneItem As mTimezone.TimeZoneItem
    ''' <summary>
    ''' Becomes True only after comOK_Click passes every check.
    ''' </summary>
    Public ResultOK As Boolean

    Sub New(ByVal pHoroskop As clHoroskop)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        _Horoskop = pHoroskop
        InitLanguage()

        AddHandler TextBoxJahr.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxName.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxTag.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZeit.GotFocus, AddressOf TextBoxGotFocus

        Me.Window1.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundDialog)

        ResultOK = False
        ' Set before any combo is filled, so the SelectionChanged handlers raised by filling do
        ' not repaint or refill other combos.
        _LoadinProgress = True

        If pHoroskop.PersonID > 0 Then
            Me._NewHoroskop = False
        Else
            Me._NewHoroskop = True
        End If

        If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Transit And pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Direktion And pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Progression Then
            MessageBox.Show("Transit-,Direction oder Progression Chart has to be supplied", "DiaTransitdaten.New")
            Me.Close()
        End If

        ' On this early return _LoadinProgress stays True, so UpdateDatFields and the
        ' flag-checking handlers remain inert.
        If pHoroskop.RefHoroskopList.Count <= 0 Then
            MessageBox.Show("No Basehoroscope found", "DiaTransitdaten.New")
            Exit Sub
        End If

        Me._SubHoroskop = pHoroskop.RefHoroskopList.Item(0).RefHoroskop

        ' A new chart gets the base chart's last and first name, today's date at midnight, direct
        ' direction and the base house system.
        If Me._NewHoroskop Then
            _Horoskop.LastName = _SubHoroskop.LastName + " " + _SubHoroskop.FirstName
            _Horoskop.DateTime = New clDateTime
            _Horoskop.DateTime.vorChr = False
            _Horoskop.DateTime.Year = Date.Now.Year
            _Horoskop.DateTime.Month = Date.Now.Month
            _Horoskop.DateTime.Day = Date.Now.Day
            _Horoskop.DateTime.Hour = 0
            _Horoskop.DateTime.Minute = 0
            _Horoskop.DateTime.Second = 0
            _Horoskop.DateTime.ProgressionRichtung = 1
            _Horoskop.HouseSystem = Me._SubHoroskop.HouseSystem
        End If

        TextBoxName.Text = pHoroskop.LastName
        ' The month combo is zero-based, so month 3 preselects index 2.
        clDateTime.KalenderMonthnameFillCombo(ComboMonat, _Horoskop.DateTime.Month - 1)
        ' Only direction and progression charts have a direction, so the radio buttons and their
        ' label are hidden for transits.
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
            RadioButtonDirekt.Visibility = Windows.Visibility.Visible
            RadioButtonRegressiv.Visibility = Windows.Visibility.Visible
            labRichtung.Visibility = Windows.Visibility.Visible
        Else
            RadioButtonDirekt.Visibility = Windows.Visibility.Hidden
            RadioButtonRegressiv.Visibility = Windows.Visibility.Hidden
            labRichtung.Visibility = Windows.Visibility.Hidden
        End If

        ' Automatic daylight saving is the default; an existing chart restores its stored setting
        ' and hours, and the hours box is editable only when automatic is off.
        CheckBoxSommerzeit.IsChecked = True
        TextBoxSommerzeitStd.IsEnabled = False
        If Not Me._NewHoroskop Then
            CheckBoxSommerzeit.IsChecked = _Horoskop.DateTime.SommerzeitAutomatik
            TextBoxSommerzeitStd.Text = _Horoskop.DateTime.Sommerzeit.ToString
            If _Horoskop.DateTime.SommerzeitAutomatik Then
                TextBoxSommerzeitStd.IsEnabled = False
            Else
                TextBoxSommerzeitStd.IsEnabled = True
            End If
        End If

        ' Without the automatic daylight-saving feature, the automatic option is forced off, the
        ' hours become editable, and a new chart starts at "0".
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.SommerzeitAutomatik) Then
            CheckBoxSommerzeit.IsChecked = False
            TextBoxSommerzeitStd.IsEnabled = True
            If Me._NewHoroskop Then
                TextBoxSommerzeitStd.Text = "0"
            End If
        End If

        ' An existing chart, or any chart without the location feature, shows the chart's own
        ' stored place; the "same as radix" box is ticked when its OrtID equals the base chart's.
        If Not Me._NewHoroskop Or Not mLicense.LicenseIsAllowed(mLicense.eFeature.LocationForTransites) Then
            mCountry.CountryFillCombo(ComboLand, _Horoskop.LandItem.CountryCode)
            mOrte.OrtFillCombo(_Horoskop.LandItem.CountryCode, ComboOrt, CInt(_Horoskop.OrtItem.OrtID))
            If Me._SubHoroskop.OrtItem.OrtID = _Horoskop.OrtItem.OrtID Then
                CheckBoxSameLocationAsRadix.IsChecked = True
            Else
                CheckBoxSameLocationAsRadix.IsChecked = False
            End If
        Else
            useRadixLocation()
            CheckBoxSameLocationAsRadix.IsChecked = True
        End If

        ' Called directly because loading suppressed the normal flow; it fills the time-zone combo
        ' and coordinates and builds _TimeZoneItem, while its UpdateDatFields call is still a
        ' no-op here.
        ComboOrt_SelectionChanged(Me, Nothing)
        TextBoxName.Focus()

        ' Only after the flag is cleared does UpdateDatFields copy the chart's date, direction and
        ' houses into the controls.
        _LoadinProgress = False
        UpdateDatFields()
    End Sub

    ''' <summary>
    ''' Checks the place, the name and the numeric hours in that order, stopping at the first
    ''' failure with focus on the offending control, then writes everything into the chart.
    ''' </summary>
    Private Sub comOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comOK.Click
        Dim Result As mDBServiceHoroskop.DBServiceResult
        Dim ID As Integer

        If ComboOrt.SelectedItem Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_OrtLeer), mTexts.Txt(mTexts.eTxt.DiaHeadDatainput))
            CheckBoxSameLocationAsRadix.IsChecked = False
            ComboOrt.Focus()
            Exit Sub
        End If

        If TextBoxName.Text.Length <= 0 Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_FamiliennameLeer), mTexts.Txt(mTexts.eTxt.DiaHeadDatainput))
            TextBoxName.Focus()
            Exit Sub
        End If

        If Not IsNumeric(TextBoxSommerzeitStd.Text) Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidTimeFormat), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            TextBoxSommerzeitStd.Focus()
            Exit Sub
        End If

        _Horoskop.FirstName = ""
        _Horoskop.LastName = TextBoxName.Text
        ' With houses ticked, the base chart's system is copied; a negative base value falls back
        ' to the default house-system parameter. -1 stores "no houses".
        If CheckBoxHaeuser.IsChecked Then
            If Me._SubHoroskop.HouseSystem >= 0 Then
                _Horoskop.HouseSystem = Me._SubHoroskop.HouseSystem
            Else
                _Horoskop.HouseSystem = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_HouseDefaultHouseSystem, 0)
            End If
        Else
            _Horoskop.HouseSystem = -1
        End If
        _Horoskop.LandItem = ComboLand.SelectedItem
        _Horoskop.OrtItem = ComboOrt.SelectedItem
        _Horoskop.DateTime.SommerzeitAutomatik = CheckBoxSommerzeit.IsChecked
        _Horoskop.DateTime.Sommerzeit = TextBoxSommerzeitStd.Text
        ' The manual offset is cleared so that the offset from the selected time zone applies.
        _Horoskop.OrtItem.UseManualOffset = 0
        _Horoskop.OrtItem.TimezoneOffset = _TimeZoneItem.Offset
        If _Horoskop.OrtItem.OrtID = 0 Then
            MessageBox.Show("debug: no ort-item")
        End If

        'check unique name
        If Me._NewHoroskop Then
            Result = mDBServiceHoroskop.PersonCheckUnique(_Horoskop.HoroskopType, _Horoskop.FirstName, _Horoskop.LastName, ID, False)
            If Result = mDBServiceHoroskop.DBServiceResult.Duplicate Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_DuplicateName), mTexts.Txt(mTexts.eTxt.Head_Datainput))
                TextBoxName.Focus()
                Exit Sub
            End If
        End If

        ' Total offset is daylight-saving hours plus zone offset; for example, "1" with a zone
        ' offset of 1 gives 2 before CalcJD is called.
        _Horoskop.DateTime.OffsetTotal = TextBoxSommerzeitStd.Text
        _Horoskop.DateTime.OffsetTotal += _TimeZoneItem.Offset
        _Horoskop.DateTime.CalcJD()
        ResultOK = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Edits were written straight into the existing chart, so reloading it from the database
    ''' restores the stored values; a new chart is left as edited.
    ''' </summary>
    Private Sub comCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCancel.Click
        'If this is a existing chart, loadHoroskop to discarge all changes
        If Not Me._NewHoroskop Then
            _Horoskop.LoadFromDB(_Horoskop.PersonID, False)
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Unlike the constructor's midnight seed, this takes the current local hour, minute and second
    ''' as well.
    ''' </summary>
    Private Sub comJetzt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comJetzt.Click
        _Horoskop.DateTime.vorChr = False
        _Horoskop.DateTime.Year = Date.Now.Year
        _Horoskop.DateTime.Month = Date.Now.Month
        _Horoskop.DateTime.Day = Date.Now.Day
        _Horoskop.DateTime.Hour = Date.Now.Hour
        _Horoskop.DateTime.Minute = Date.Now.Minute
        _Horoskop.DateTime.Second = Date.Now.Second
        UpdateDatFields()
    End Sub

    ''' <summary>
    ''' Returns False without a message when day or year is empty; non-numeric text makes CInt
    ''' throw, which is caught and reported as an invalid date. The chart's current time of day is
    ''' passed along.
    ''' </summary>
    Private Function ValidateDateTime() As Boolean
        Dim IsOK As Boolean
        If TextBoxTag.Text <> "" And TextBoxJahr.Text <> "" Then
            Try
                IsOK = _Horoskop.DateTime.DateTimeIsDateTime(CInt(TextBoxTag.Text), ComboMonat.SelectedIndex + 1, CInt(TextBoxJahr.Text), _Horoskop.DateTime.Hour, _Horoskop.DateTime.Minute, _Horoskop.DateTime.Second, True)
                If IsOK = False Then
                    MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidDateFormat), mTexts.Txt(mTexts.eTxt.Head_Datainput))
                Else
                    UpdateDatFields()
                End If
            Catch ex As Exception
                IsOK = False
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidDateFormat), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            End Try
        End If
        Return IsOK
    End Function

    ''' <summary>
    ''' Repaints from the chart only when not loading. Setting ComboMonat.SelectedIndex can raise
    ''' ComboMonat_SelectionChanged, which validates and repaints again when the index actually
    ''' changes.
    ''' </summary>
    Private Sub UpdateDatFields()
        Dim Land As mCountry.LandItem
        Dim Offset As Single

        If Not _LoadinProgress Then
            TextBoxTag.Text = _Horoskop.DateTime.Day
            TextBoxJahr.Text = _Horoskop.DateTime.Year
            ComboMonat.SelectedIndex = _Horoskop.DateTime.Month - 1
            TextBoxZeit.Text = _Horoskop.DateTime.StrTime(True)

            ' A direction of 0 counts as direct; setting the radio raises its Checked handler,
            ' which writes 1 back, so 0 becomes 1.
            RadioButtonDirekt.IsChecked = (_Horoskop.DateTime.ProgressionRichtung >= 0)
            RadioButtonRegressiv.IsChecked = Not RadioButtonDirekt.IsChecked

            CheckBoxHaeuser.IsChecked = (_Horoskop.HouseSystem >= 0)

            Land = ComboLand.SelectedItem
            If Land IsNot Nothing Then
                ' With automatic daylight saving on, the hours are recomputed for the selected
                ' country and the chart's date, overwriting any typed value.
                If CheckBoxSommerzeit.IsChecked Then
                    Offset = mDLS.IsSommerzeit(Land.CountryCode, _Horoskop.DateTime)
                    TextBoxSommerzeitStd.Text = Offset
                End If
            End If

            setOrtFieldActive()
        End If
    End Sub

    ''' <summary>
    ''' ValidateDateTime already repaints on success, so the fields are refreshed twice.
    ''' </summary>
    Private Sub TextBoxTag_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TextBoxTag.LostFocus
        If Not _LoadinProgress Then
            If Me.ValidateDateTime Then UpdateDatFields()
        End If
    End Sub

    Private Sub TextBoxJahr_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TextBoxJahr.LostFocus
        If Not _LoadinProgress Then
            If Me.ValidateDateTime Then UpdateDatFields()
        End If
    End Sub

    ''' <summary>
    ''' An invalid date returns focus to the month combo so it can be corrected.
    ''' </summary>
    Private Sub ComboMonat_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboMonat.SelectionChanged
        If Not _LoadinProgress Then
            If Me.ValidateDateTime Then
                UpdateDatFields()
            Else
                ComboMonat.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects all text on entry; sender is late-bound, so it works for any control with these
    ''' members.
    ''' </summary>
    Private Sub TextBoxGotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length
    End Sub

    ''' <summary>
    ''' The time text is checked with DateTimeIsTimeString; only a valid time repaints the fields.
    ''' </summary>
    Private Sub TextBoxZeit_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TextBoxZeit.LostFocus
        If Not _LoadinProgress Then
            If Not _Horoskop.DateTime.DateTimeIsTimeString(TextBoxZeit.Text, True) Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidTimeFormat), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            Else
                UpdateDatFields()
            End If
        End If
    End Sub

    ''' <summary>
    ''' F1 opens help topic "10400".
    ''' </summary>
    Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.F1 Then
            mHelpProvider.HelpCall("10400")
        End If
    End Sub

    ''' <summary>
    ''' The Nothing guard covers Checked events raised before _Horoskop is assigned, as during
    ''' InitializeComponent.
    ''' </summary>
    Private Sub RadioButtonDirekt_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonDirekt.Checked
        If _Horoskop IsNot Nothing Then
            _Horoskop.DateTime.ProgressionRichtung = 1
        End If
    End Sub

    Private Sub RadioButtonRegressiv_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RadioButtonRegressiv.Checked
        If _Horoskop IsNot Nothing Then
            _Horoskop.DateTime.ProgressionRichtung = -1
        End If
    End Sub

    ''' <summary>
    ''' A new country refills the places with no preselection (0); this is skipped while loading and
    ''' when useRadixLocation sets the country.
    ''' </summary>
    Private Sub ComboLand_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboLand.SelectionChanged
        Dim Land As mCountry.LandItem
        If Not _LoadinProgress Then
            Land = ComboLand.SelectedItem
            If Land IsNot Nothing Then
                mOrte.OrtFillCombo(Land.CountryCode, ComboOrt, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one also runs while loading. A negative longitude is
    ''' labelled east and any other value west; a positive latitude is north and zero or below
    ''' south, so -8.5 shows as east.
    ''' </summary>
    Private Sub ComboOrt_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboOrt.SelectionChanged
        Dim Ort As mLocation.OrtItem
        Dim sGeoPos As String

        Ort = ComboOrt.SelectedItem
        If Ort IsNot Nothing Then
            'Fill combo with corresponding time zone
            mTimezone.TimezoneFillCombo(ComboZeitzone, Ort.TimezoneOffset)

            'Show Lon / Lat
            sGeoPos = mOrte.GradMinuteString(Math.Abs(Ort.Laenge))
            If Ort.Laenge < 0 Then
                sGeoPos = sGeoPos + " " + mTexts.Txt(mTexts.eTxt.DiaOst)
            Else
                sGeoPos = sGeoPos + " " + mTexts.Txt(mTexts.eTxt.DiaWest)
            End If
            sGeoPos = sGeoPos + "; " + mOrte.GradMinuteString(Math.Abs(Ort.Breite))
            If Ort.Breite > 0 Then
                sGeoPos = sGeoPos + " " + mTexts.Txt(mTexts.eTxt.DiaNorth)
            Else
                sGeoPos = sGeoPos + " " + mTexts.Txt(mTexts.eTxt.DiaSouth)
            End If
            LabKoordinaten.Content = sGeoPos
        End If

        UpdateDatFields()
        ' FillTimeZoneItem runs after the time-zone combo has been refilled above, so it picks up
        ' the place's zone.
        FillTimeZoneItem()
    End Sub

    ''' <summary>
    ''' Without the location feature, the lite notice is shown and the box is forced back on; when
    ''' ticked, the base chart's place is reapplied.
    ''' </summary>
    Private Function CheckBoxSameLocationAsRadix_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Object Handles CheckBoxSameLocationAsRadix.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.LocationForTransites) Then
            Dim DiaLite As DiaLiteMsg
            DiaLite = New DiaLiteMsg(False)
            DiaLite.ShowDialog()
            CheckBoxSameLocationAsRadix.IsChecked = True
        End If

        If CheckBoxSameLocationAsRadix.IsChecked Then
            useRadixLocation()
        End If

        UpdateDatFields()
    End Function

    ''' <summary>
    ''' Without the automatic feature, the notice is shown and automatic is forced off; the hours
    ''' box is editable exactly when automatic is off.
    ''' </summary>
    Private Function CheckBoxSommerzeit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) As Object Handles CheckBoxSommerzeit.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.SommerzeitAutomatik) Then
            Dim DiaLite As DiaLiteMsg
            DiaLite = New DiaLiteMsg(False)
            DiaLite.ShowDialog()
            CheckBoxSommerzeit.IsChecked = False
        End If

        TextBoxSommerzeitStd.IsEnabled = Not CheckBoxSommerzeit.IsChecked
        UpdateDatFields()
    End Function

    ''' <summary>
    ''' Filling the country combo under the flag stops its handler from refilling places with no
    ''' selection. The previous flag value is restored rather than False, so calls during
    ''' construction stay suppressed.
    ''' </summary>
    Private Sub useRadixLocation()
        Dim OldLoad As Boolean

        OldLoad = _LoadinProgress
        _LoadinProgress = True
        mCountry.CountryFillCombo(ComboLand, _SubHoroskop.LandItem.CountryCode)
        _LoadinProgress = OldLoad
        ' Filling the places with the base OrtID raises ComboOrt_SelectionChanged, which updates
        ' coordinates and the time zone.
        mOrte.OrtFillCombo(_SubHoroskop.LandItem.CountryCode, ComboOrt, CInt(_SubHoroskop.OrtItem.OrtID))
    End Sub

    ''' <summary>
    ''' Falls back to a new default item when no zone is selected, clears any manual offset, and
    ''' always returns True.
    ''' </summary>
    Private Function FillTimeZoneItem() As Boolean
        Dim Result As Boolean = False
        _TimeZoneItem = ComboZeitzone.SelectedItem
        If _TimeZoneItem Is Nothing Then
            _TimeZoneItem = New mTimezone.TimeZoneItem
        End If
        _TimeZoneItem.UseManualOffset = False
        _TimeZoneItem.ManualOffset = 0.0!
        Result = True
        Return Result
    End Function

    ''' <summary>
    ''' Opens the place search with the current country and place, passing an empty code and 0 when
    ''' none is selected; the combos are refilled only if the search reports changes.
    ''' </summary>
    Private Sub comOrtSuchen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comOrtSuchen.Click
        Dim Land As New mCountry.LandItem
        Dim Ort As mLocation.OrtItem
        Dim LandCode As String
        Dim OrtID As Integer
        Dim DiaOrt As DiaOrteDatenbank

        Land = ComboLand.SelectedItem
        If Land IsNot Nothing Then
            LandCode = Land.CountryCode
        Else
            LandCode = ""
        End If

        Ort = ComboOrt.SelectedItem
        If Ort IsNot Nothing Then
            OrtID = CInt(Ort.OrtID)
        Else
            OrtID = Nothing
        End If

        DiaOrt = New DiaOrteDatenbank(LandCode, OrtID)
        DiaOrt.ShowDialog()
        If DiaOrt.Changes Then
            mCountry.CountryFillCombo(ComboLand, DiaOrt.SelectedCountryCode)
            mOrte.OrtFillCombo(DiaOrt.SelectedCountryCode, ComboOrt, DiaOrt.SelectedOrtID)
            UpdateDatFields()
        End If
    End Sub

    ''' <summary>
    ''' Ticking "same as radix" disables every place control, including the automatic
    ''' daylight-saving box; the hours box still follows only the daylight-saving checkbox.
    ''' </summary>
    Private Sub setOrtFieldActive()
        Dim IsActive As Boolean

        IsActive = Not CheckBoxSameLocationAsRadix.IsChecked

        ComboLand.IsEnabled = IsActive
        ComboOrt.IsEnabled = IsActive
        ComboZeitzone.IsEnabled = IsActive
        comOrtSuchen.IsEnabled = IsActive
        CheckBoxSommerzeit.IsEnabled = IsActive
        TextBoxSommerzeitStd.IsEnabled = Not CheckBoxSommerzeit.IsChecked


    End Sub

    ''' <summary>
    ''' Must run after _Horoskop is set, because the place heading appends the chart's type string.
    ''' </summary>
    Private Sub InitLanguage()

        Me.Title = mTexts.Txt(mTexts.eTxt.Head_Transitdata)

        labName.Content = mTexts.Txt(mTexts.eTxt.DiaName)
        labTag.Content = mTexts.Txt(mTexts.eTxt.DiaDay)
        labMonat.Content = mTexts.Txt(mTexts.eTxt.DiaMonth)
        labJahr.Content = mTexts.Txt(mTexts.eTxt.DiaYear)
        labZeit.Content = mTexts.Txt(mTexts.eTxt.DiaTime)
        labRichtung.Content = mTexts.Txt(mTexts.eTxt.ProgressionDirection)
        RadioButtonDirekt.Content = mTexts.Txt(mTexts.eTxt.DirectionDirect)
        RadioButtonRegressiv.Content = mTexts.Txt(mTexts.eTxt.DirectionReverse)
        comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
        comJetzt.Content = mTexts.Txt(mTexts.eTxt.DiaNow)
        CheckBoxHaeuser.Content = mTexts.Txt(mTexts.eTxt.DiaHouses)

        labhOrt.Content = mTexts.Txt(mTexts.eTxt.DiaPlace) + " " + mTexts.Txt(mTexts.eTxt.DiaFor) + " " + _Horoskop.HoroskopTypeStr
        CheckBoxSameLocationAsRadix.Content = mTexts.Txt(mTexts.eTxt.DiaSameAsRadix)
        LabLand.Content = mTexts.Txt(mTexts.eTxt.DiaCountry)
        LabOrt.Content = mTexts.Txt(mTexts.eTxt.DiaPlace)
        LabZeitzone.Content = mTexts.Txt(mTexts.eTxt.DiaTimezone)
        LabSommerzeit.Content = mTexts.Txt(mTexts.eTxt.DiaDaylightSaving)
        LabSommerzeit1.Content = mTexts.Txt(mTexts.eTxt.DiaAutomatically)
        LabSommerzeitStd.Content = mTexts.Txt(mTexts.eTxt.DiaHours)
        comOrtSuchen.ToolTip = mTexts.Txt(mTexts.eTxt.DiaSearchPlace)

    End Sub

End Class
