' Lets the user edit a horoscope record's person name, salutation, birth date and time, calendar,
' daylight saving, place, time zone and house system, and writes the values back into the passed
' clHoroskop only when OK passes its checks. The constructor fills every control while
' _LoadInProgress is true, so the change and LostFocus handlers return early during loading. It
' then clears the flag and runs FillTimeZoneItem and UpdateDatFields once. After that, almost
' every edit ends in UpdateDatFields. It rebuilds the total offset from the DST hours plus either
' the zone or the manual offset (taken from _TimeZoneItem), recomputes _DateTime, and writes the
' normalized values back into the controls. ResultOK tells the caller whether the record was
' accepted.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input

Partial Public Class DiaDatainput

    ''' <summary>
    ''' Working date and time edited by the dialog. Handlers read and change it, UpdateDatFields
    ''' recomputes it, and comOK_Click assigns it to the horoscope's DateTime.
    ''' </summary>
    Private _DateTime As clDateTime
    ''' <summary>
    ''' Rebuilt by FillTimeZoneItem from the zone combo's selected item, or from a new item when
    ''' nothing is selected. The manual-offset flag and value come from the radio buttons and the
    ''' offset text box. UpdateDatFields and comOK_Click read it.
    ''' </summary>
    Private _TimeZoneItem As mTimezone.TimeZoneItem

    Private _Horoskop As clHoroskop   ' Horoskop
    ''' <summary>
    ''' True when the constructor received a horoscope with a nonzero PersonID. It decides whether
    ''' controls are filled from the record or from defaults.
    ''' </summary>
    Private _LoadHoroskop As Boolean
    ''' <summary>
    ''' While set, UpdateDatFields and the LostFocus and change handlers return immediately, so
    ''' events raised while combos are being filled do not validate or recompute half-filled data.
    ''' </summary>
    Private _LoadInProgress As Boolean    ' If true -> nicht überprüfen im LostFocus
    ''' <summary>
    ''' Set to True only at the end of comOK_Click, after every check has passed. It stays False
    ''' when the window is cancelled or closed.
    ''' </summary>
    Public ResultOK As Boolean            ' MainWindow pürft könnten Datensatz übernimmt


    '--------------------- Init Window --------------------------------------------------------------------------------------------------
    Public Sub New(ByVal pHoroskop As clHoroskop)

        Dim itHouseSystem As mHouse.eHouseSystem

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        mDebug.Logfile("DiaDatainput\New", "---- Start", 2)

        '.......................... Window background color
        Window1.Background = New Media.SolidColorBrush(mGrafikConf.ColorBackgroundDialog)

        ' Set before any control is filled. It is cleared only after all controls hold their
        ' initial values.
        _LoadInProgress = True
        _Horoskop = pHoroskop

        ' Every text box selects its whole content on focus, so typing replaces the old value.
        AddHandler TextBoxTag.GotFocus, AddressOf TextBox_GotFocus
        AddHandler TextBoxJahr.GotFocus, AddressOf TextBox_GotFocus
        AddHandler TextBoxZeit.GotFocus, AddressOf TextBox_GotFocus
        AddHandler TextBoxVorname.GotFocus, AddressOf TextBox_GotFocus
        AddHandler TextBoxZuname.GotFocus, AddressOf TextBox_GotFocus
        AddHandler TextBoxVerschieung.GotFocus, AddressOf TextBox_GotFocus
        AddHandler TextBoxJD.GotFocus, AddressOf TextBox_GotFocus
        AddHandler TextBoxSommerzeitStd.GotFocus, AddressOf TextBox_GotFocus

        '....................................... Sprache
        InitLanguage()

        ResultOK = False

        ' PersonID 0 means a new, unsaved record. The properties button stays disabled because
        ' comEigenschaften_Click rejects PersonID <= 0 anyway.
        If (_Horoskop.PersonID = 0) Then
            _LoadHoroskop = False

            ' If new Horoskop -> Button enable isn't necessary
            comEigenschaften.IsEnabled = False


        Else
            _LoadHoroskop = True
            TextBoxVorname.Text = _Horoskop.FirstName
            TextBoxZuname.Text = _Horoskop.LastName
        End If

        '---------------------------------------------------- Anrede
        Dim itAnredeNR As Integer = 0
        Dim itAnrede As String

        Dim itContinue As Boolean = False

        ComboAnrede.Items.Clear()

        ' Salutations are read by index from 0 until the text table returns "EOF", so a combo
        ' index equals the Anrede number stored on the horoscope. For example, if indexes 0 to 2
        ' exist and index 3 yields "EOF", three items are added.
        While (itContinue = False)
            itAnrede = mTexts.STxt(eTxt.Anrede, itAnredeNR)
            If itAnrede = "EOF" Then
                itContinue = True
            Else
                ComboAnrede.Items.Add(itAnrede)
            End If
            itAnredeNR = itAnredeNR + 1
        End While

        If _LoadHoroskop Then
            ' A new record gets no salutation selection, so OK stores SelectedIndex -1 for it.
            ComboAnrede.SelectedIndex = pHoroskop.Anrede
        End If

        _DateTime = New clDateTime()

        If _LoadHoroskop Then
            _DateTime = _Horoskop.DateTime

            TextBoxTag.Text = _DateTime.Day.ToString
            TextBoxJahr.Text = _DateTime.Year.ToString
            TextBoxZeit.Text = _DateTime.StrTime(True)
        Else
            ' A new record defaults to today's date in the AD era; the time is left as the new
            ' clDateTime has it.
            _DateTime.vorChr = False

            _DateTime.Year = Date.Now.Year
            _DateTime.Month = Date.Now.Month
            _DateTime.Day = Date.Now.Day
        End If
        '---------------------------------Kalender
        clDateTime.KalenderMonthnameFillCombo(ComboMonat, _DateTime.Month - 1)
        clDateTime.KalenderFillCombo(ComboKalender, _DateTime.Kalender)

        RadioButtonVChr.IsChecked = _DateTime.vorChr

        '------------------------------------------Sommerzeit
        CheckBoxSommerzeit.IsChecked = True

        ' Default state: automatic DST on and the hours box read-only. A loaded record then
        ' restores its own flag and hours.
        TextBoxSommerzeitStd.IsEnabled = False

        If _LoadHoroskop Then
            CheckBoxSommerzeit.IsChecked = _DateTime.SommerzeitAutomatik
            TextBoxSommerzeitStd.Text = _DateTime.Sommerzeit.ToString

            If _DateTime.SommerzeitAutomatik Then
                TextBoxSommerzeitStd.IsEnabled = False
            Else
                TextBoxSommerzeitStd.IsEnabled = True
            End If
        End If

        ' Without the SommerzeitAutomatik license, automatic DST is forced off and the hours box
        ' made editable, whatever the record stored. A new record starts at "0" hours.
        If mLicense.LicenseIsAllowed(mLicense.eFeature.SommerzeitAutomatik) = False Then
            CheckBoxSommerzeit.IsChecked = False
            TextBoxSommerzeitStd.IsEnabled = True

            If _LoadHoroskop = False Then
                TextBoxSommerzeitStd.Text = "0"
            End If

        End If

        '------------------------------------------- Land und Ort 
        If _LoadHoroskop Then
            ' For a loaded record, the country and place combos are preselected from the record's
            ' country code and OrtID.
            mCountry.CountryFillCombo(ComboLand, _Horoskop.LandItem.CountryCode)
            mOrte.OrtFillCombo(_Horoskop.LandItem.CountryCode, ComboOrt, CInt(_Horoskop.OrtItem.OrtID))
        Else
            ' Default location
            Dim itOrtItem As New mLocation.OrtItem()
            ' Default place: the OrtDefaultOrtID parameter, or, when it is <= 0, the first hit of
            ' a name search for "Wien" in "AT". OrtGetID then loads the full item so its country
            ' code can drive both combos.
            itOrtItem.OrtID = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_OrtDefaultOrtID, 0)

            If itOrtItem.OrtID <= 0 Then
                Dim itOrtColl As New Collection(Of mLocation.OrtItem)
                If mLocation.locationFindName("Wien", itOrtColl, True, "AT") > 0 Then
                    itOrtItem.OrtID = itOrtColl(0).OrtID
                End If
            End If

            mOrte.OrtGetID(CInt(itOrtItem.OrtID), itOrtItem)
            mCountry.CountryFillCombo(ComboLand, itOrtItem.CountryCode)
            mOrte.OrtFillCombo(itOrtItem.CountryCode, ComboOrt, CInt(itOrtItem.OrtID))
        End If

        ' Called directly so the zone combo, coordinate label and DST hours match the preselected
        ' place, whether or not filling the combo raised the event. Its own UpdateDatFields call
        ' is still skipped here because of _LoadInProgress.
        ComboOrt_SelectionChanged(Me, Nothing)

        '-------------------------------------------- Zeitzone und Verschiebung
        If _LoadHoroskop Then

            ' The offset text is set first, because the click handler below parses it.
            TextBoxVerschieung.Text = _DateTime.StrTime(_Horoskop.OrtItem.ManualOffset)

            ' Setting IsChecked from code does not raise Click, so the click handlers are called
            ' directly to set which of the offset box and zone combo is enabled.
            If _Horoskop.OrtItem.UseManualOffset Then

                RadioButtonZZbeliebig.IsChecked = True
                RadioButtonZZbeliebig_Click(Nothing, Nothing)

                ExpanderZeitzone.IsExpanded = True

            Else

                RadioButtonZonenzeit.IsChecked = True
                RadioButtonZonenzeit_Click(Nothing, Nothing)

            End If

            ' Looks up _TimeZoneItem by the zone offset stored on the record's place.
            mTimezone.TimezoneGetOffset(_Horoskop.OrtItem.TimezoneOffset, _TimeZoneItem)

        Else
            ' A new record starts in zone-time mode with a zero manual offset.
            RadioButtonZonenzeit.IsChecked = True
            TextBoxVerschieung.Text = "00:00:00"

        End If

        '-------------------------------------------- Haeuser und Haeusersystem
        ' Default HouseSystem
        itHouseSystem = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_HouseDefaultHouseSystem, 0)

        ' A stored HouseSystem >= 0 means houses are on with that system. A negative value, which
        ' OK writes when houses are unchecked, means houses are off, and the combo then preselects
        ' the default system from the parameter.
        If _LoadHoroskop Then
            If _Horoskop.HouseSystem >= 0 Then

                itHouseSystem = CType(_Horoskop.HouseSystem, mHouse.eHouseSystem)

                CheckBoxHaeuser.IsChecked = True
            Else
                CheckBoxHaeuser.IsChecked = False
            End If
        Else
            ' For a new record, whether houses are on comes from a parameter, defaulting to True.
            CheckBoxHaeuser.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_HouseDefaultActive, True)
        End If

        mHouse.HousesFillCombo(ComboHouseSystem, False, itHouseSystem)
        ' The house-system combo is editable only while houses are checked, here and in
        ' CheckBoxHaeuser_Click.
        ComboHouseSystem.IsEnabled = CheckBoxHaeuser.IsChecked

        TextBoxVorname.Focus()

        ' From here on, UpdateDatFields and the LostFocus handlers do their work.
        _LoadInProgress = False

        ' Order matters: UpdateDatFields reads _TimeZoneItem, so it must be rebuilt from the
        ' now-complete controls first.
        FillTimeZoneItem()

        UpdateDatFields()

        '................................. Sternenuhr
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Then

            ' A star-clock horoscope always shows the current moment at the default place. The
            ' personal and date groups are locked and the Now button hidden, so the user cannot
            ' change them.
            TextBoxVorname.Text = ""
            TextBoxZuname.Text = mTexts.Txt(eTxt.Sternenuhr)
            setJetzt()

            GroupPersonal.IsEnabled = False
            GroupDateTime.IsEnabled = False
            comJetzt.Visibility = Visibility.Hidden
        End If

        mDebug.Logfile("DiaDatainput\New", "---- Exit", 2)
    End Sub

    ''' <summary>
    ''' Sets every caption and tooltip from the text table for the current language. It runs before
    ''' the controls are filled with data.
    ''' </summary>
    Private Sub InitLanguage()

        Title = mTexts.Txt(eTxt.DiaHeadDatainput)

        LabVorname.Content = mTexts.Txt(eTxt.DiaFirstName)
        LabZuname.Content = mTexts.Txt(eTxt.DiaLastName)

        comEigenschaften.Content = mTexts.Txt(eTxt.DiaEigenschaften)

        LabTag.Content = mTexts.Txt(eTxt.DiaDay)              ' Tag
        labDateAndTime.Content = mTexts.Txt(eTxt.DateAndTime) '  Datum und Zeit
        LabMonat.Content = mTexts.Txt(eTxt.DiaMonth)          ' Monat
        LabJahr.Content = mTexts.Txt(eTxt.DiaYear)            ' Jahr
        LabZeit.Content = mTexts.Txt(eTxt.DiaTime)            ' Zeit

        ExpanderDate.Header = mTexts.Txt(eTxt.DiaExtended)        ' Erweitert 
        ExpanderZeitzone.Header = mTexts.Txt(eTxt.DiaExtended)    ' Erweitert 
        RadioButtonNChr.Content = mTexts.Txt(eTxt.DiaAC)
        RadioButtonVChr.Content = mTexts.Txt(eTxt.DiaBC)

        RadioButtonVChr.ToolTip = mTexts.Txt(eTxt.DiaBCTooltip)
        RadioButtonNChr.ToolTip = mTexts.Txt(eTxt.DiaACTooltip)

        CheckBoxJD.Content = mTexts.Txt(eTxt.DiaJulianDateshort)
        CheckBoxJD.ToolTip = mTexts.Txt(eTxt.DiaJulianDate)
        CheckBoxCal.Content = mTexts.Txt(eTxt.DiaCalendarManshort)
        CheckBoxCal.ToolTip = mTexts.Txt(eTxt.DiaCalendarMan)

        LabOrt.Content = mTexts.Txt(eTxt.DiaPlace)                              ' Ort
        LabLand.Content = mTexts.Txt(eTxt.DiaCountry)                           ' Land
        labhOrt.Content = mTexts.Txt(eTxt.DiaPlace)                             ' Ort
        LabZeitzone.Content = mTexts.Txt(eTxt.DiaTimezone)                      ' Zeitzone
        LabSommerzeit.Content = mTexts.Txt(eTxt.DiaDaylightSaving)              ' Sommerzeit
        LabSommerzeit1.Content = mTexts.Txt(eTxt.DiaAutomatically)              ' automatisch
        LabSommerzeitStd.Content = mTexts.Txt(eTxt.DiaHours)                     ' Stunden
        comOrtSuchen.ToolTip = mTexts.Txt(eTxt.DiaSearchPlace)           '  Ort suchen
        comButtonLokalzeit.Content = mTexts.Txt(eTxt.DiaLocalTime)              ' - Lokalzeit
        RadioButtonZonenzeit.Content = mTexts.Txt(eTxt.DiaSelectedTimezone)     ' ausgewählte Zonenzeit
        RadioButtonZZbeliebig.Content = mTexts.Txt(eTxt.DiaManualDelay)         ' beliebige Verschiebung
        labHouses.Content = mTexts.Txt(eTxt.DiaHouses)                          'Häuser
        CheckBoxHaeuser.Content = mTexts.Txt(eTxt.DiaHouses)                    'Häuser
        comCancel.Content = mTexts.Txt(eTxt.DiaCancel)                          ' Abbrechen
        comJetzt.Content = mTexts.Txt(eTxt.DiaNow)                              ' Jetzt

    End Sub

    ''' <summary>
    ''' A new country refills the place list with OrtID 0, so no particular place is requested for
    ''' preselection.
    ''' </summary>
    Private Sub ComboLand_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ComboLand.SelectionChanged

        Dim itLandItem As mCountry.LandItem
        itLandItem = ComboLand.SelectedItem

        If itLandItem IsNot Nothing Then
            mOrte.OrtFillCombo(itLandItem.CountryCode, ComboOrt, 0)
        End If
    End Sub


    ''' <summary>
    ''' For the selected place, refills the zone combo preselected by the place's zone offset and
    ''' builds the coordinate label. When automatic DST is on, it recomputes the DST hours for the
    ''' selected country and current date. It then runs UpdateDatFields and FillTimeZoneItem.
    ''' </summary>
    Private Sub ComboOrt_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ComboOrt.SelectionChanged

        Dim itOrtItem As mLocation.OrtItem
        Dim itText As String
        Dim itLand As mCountry.LandItem
        Dim itDLS As Single

        itOrtItem = ComboOrt.SelectedItem

        If itOrtItem IsNot Nothing Then

            mTimezone.TimezoneFillCombo(ComboZeitzone, itOrtItem.TimezoneOffset)

            ' Coordinates
            itText = mOrte.GradMinuteString(Math.Abs(itOrtItem.Laenge))

            ' Sign convention used here: negative Laenge is shown as East and positive as West;
            ' positive Breite is North, and zero or negative is South. For example, Laenge -16.5
            ' shows the degree-minute text of 16.5 followed by the East label.
            If itOrtItem.Laenge < 0 Then
                itText = itText & " " & mTexts.Txt(eTxt.DiaOst)      ' East
            Else
                itText = itText & " " & mTexts.Txt(eTxt.DiaWest)     ' West
            End If


            itText = itText & "; " & mOrte.GradMinuteString(Math.Abs(itOrtItem.Breite))

            If itOrtItem.Breite > 0 Then
                itText = itText & " " & mTexts.Txt(eTxt.DiaNorth)    ' North
            Else
                itText = itText & " " & mTexts.Txt(eTxt.DiaSouth)    ' South
            End If

            LabKoordinaten.Content = itText

        End If

        '------------------------------------- Sommerzeit
        itLand = ComboLand.SelectedItem

        If itLand IsNot Nothing Then
            ' IsChecked is a nullable Boolean; an If treats Nothing as False.
            If CheckBoxSommerzeit.IsChecked Then

                itDLS = mDLS.IsSommerzeit(itLand.CountryCode, _DateTime)
                ' The Single result is converted implicitly to text; UpdateDatFields later
                ' converts this text back into the offset.
                TextBoxSommerzeitStd.Text = itDLS

            End If
        End If

        UpdateDatFields()
        FillTimeZoneItem()
    End Sub

    ''' <summary>
    ''' Returns False without a message when day or year is empty. Otherwise it checks day, month
    ''' and year together with the time already in _DateTime. On failure or any exception it shows
    ''' the invalid-date message and returns False. On success it refreshes the automatic DST hours
    ''' and runs UpdateDatFields.
    ''' </summary>
    Private Function ValidateDateTime() As Boolean
        Dim itDLS As Single
        Dim itResult As Boolean, itValidateDateTime As Boolean
        Dim itLand As mCountry.LandItem

        If TextBoxTag.Text = "" Then Return False
        If TextBoxJahr.Text = "" Then Return False

        Try
            ' SelectedIndex + 1 turns the zero-based combo index into month 1 to 12.
            itValidateDateTime = _DateTime.DateTimeIsDateTime(TextBoxTag.Text, ComboMonat.SelectedIndex + 1, TextBoxJahr.Text, _DateTime.Hour, _DateTime.Minute, _DateTime.Second, True)

            If itValidateDateTime = False Then
                ' Ungültiges Datum
                MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidDateFormat), mTexts.Txt(eTxt.Head_Datainput))
                itResult = False
            Else

                '---- if Land Sommerzeit  -> update sommerzeit
                itLand = ComboLand.SelectedItem
                ' DST can change with the date, so automatic hours are recomputed after each valid
                ' date edit.
                If CheckBoxSommerzeit.IsChecked Then
                    itDLS = mDLS.IsSommerzeit(itLand.CountryCode, _DateTime)
                    TextBoxSommerzeitStd.Text = itDLS
                End If

                UpdateDatFields()

                itResult = True
            End If

        Catch ex As Exception
            itResult = False
            MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidDateFormat), mTexts.Txt(eTxt.Head_Datainput))

        End Try


        Return itResult
    End Function

    ''' <summary>
    ''' The sender is late-bound, so one handler serves every text box wired up in the constructor.
    ''' </summary>
    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Select all text in TextBox

        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length

    End Sub
    ''' <summary>
    ''' Enter runs the same validation as leaving the field, without moving focus.
    ''' </summary>
    Private Sub TextBoxTag_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxTag.KeyDown

        If (e.Key = Key.Enter) Then
            TextBoxTag_LostFocus(sender, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Skipped during loading. A valid date leads to refreshed fields; an invalid one has already
    ''' shown its message inside ValidateDateTime.
    ''' </summary>
    Private Sub TextBoxTag_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTag.LostFocus
        If _LoadInProgress Then Exit Sub

        If ValidateDateTime() Then
            UpdateDatFields()
        End If
    End Sub

    Private Sub TextBoxJahr_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxJahr.KeyDown

        If (e.Key = Key.Enter) Then
            TextBoxJahr_LostFocus(sender, Nothing)
        End If
    End Sub

    Private Sub TextBoxJahr_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxJahr.LostFocus
        If _LoadInProgress Then Exit Sub

        If ValidateDateTime() Then
            UpdateDatFields()
        End If
    End Sub

    ''' <summary>
    ''' An invalid combination returns focus to the month combo. For example, day 31 with April
    ''' selected (index 3, month 4) fails validation.
    ''' </summary>
    Private Sub ComboMonat_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ComboMonat.SelectionChanged
        If _LoadInProgress Then Exit Sub

        If ValidateDateTime() = False Then
            ComboMonat.Focus()
            Exit Sub
        End If

        UpdateDatFields()

    End Sub

    Private Sub CheckBoxHaeuser_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxHaeuser.Click
        ComboHouseSystem.IsEnabled = CheckBoxHaeuser.IsChecked
    End Sub

    ''' <summary>
    ''' Without the license, the info dialog is shown and the box is forced back to unchecked.
    ''' Checked makes the hours box read-only and fills it from mDLS for the selected country and
    ''' current date. Unchecked makes it editable and keeps its current value.
    ''' </summary>
    Private Sub CheckBoxSommerzeit_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxSommerzeit.Click
        Dim itLand As mCountry.LandItem

        If mLicense.LicenseIsAllowed(mLicense.eFeature.SommerzeitAutomatik) = False Then
            Dim itDia As New DiaLiteMsg(False)
            itDia.ShowDialog()
            CheckBoxSommerzeit.IsChecked = False
            Exit Sub
        End If

        If CheckBoxSommerzeit.IsChecked Then
            TextBoxSommerzeitStd.IsEnabled = False

            itLand = ComboLand.SelectedItem
            If itLand IsNot Nothing Then
                TextBoxSommerzeitStd.Text = mDLS.IsSommerzeit(itLand.CountryCode, _DateTime)

            End If

        Else
            TextBoxSommerzeitStd.IsEnabled = True
        End If

        UpdateDatFields()
    End Sub

    Private Sub TextBoxZeit_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxZeit.KeyDown
        If (e.Key = Key.Enter) Then
            TextBoxZeit_LostFocus(sender, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' An invalid time shows a message and leaves _DateTime unrecomputed. Otherwise UpdateDatFields
    ''' rewrites the time box from _DateTime in its normalized form.
    ''' </summary>
    Private Sub TextBoxZeit_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZeit.LostFocus
        If _LoadInProgress Then Exit Sub

        If _DateTime.DateTimeIsTimeString(TextBoxZeit.Text, True) = False Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidTimeFormat), mTexts.Txt(eTxt.Head_Datainput))
            Exit Sub
        End If

        UpdateDatFields()
    End Sub
    ''' <summary>
    ''' In JD mode only the JD box is editable. UpdateDatFields checks the same box to choose
    ''' between computing the calendar date from JD and computing JD from the date.
    ''' </summary>
    Private Sub CheckBoxJD_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxJD.Click

        TextBoxJD.IsEnabled = CheckBoxJD.IsChecked
        TextBoxTag.IsEnabled = Not CheckBoxJD.IsChecked
        ComboMonat.IsEnabled = Not CheckBoxJD.IsChecked
        TextBoxJahr.IsEnabled = Not CheckBoxJD.IsChecked
        TextBoxZeit.IsEnabled = Not CheckBoxJD.IsChecked
        RadioButtonNChr.IsEnabled = Not CheckBoxJD.IsChecked
        RadioButtonVChr.IsEnabled = Not CheckBoxJD.IsChecked

    End Sub
    ''' <summary>
    ''' A user choice is honored only when the calendar is set manually (AutoKalender False, via
    ''' CheckBoxCal).
    ''' </summary>
    Private Sub ComboKalender_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboKalender.SelectionChanged
        If _DateTime.AutoKalender = False Then

            _DateTime.Kalender = ComboKalender.SelectedIndex

            UpdateDatFields()
        End If

    End Sub

    ''' <summary>
    ''' Handles Click despite its name. Checking it enables manual calendar selection and turns
    ''' automatic calendar choice off.
    ''' </summary>
    Private Sub CheckBoxCal_Checked(sender As Object, e As RoutedEventArgs) Handles CheckBoxCal.Click

        ComboKalender.IsEnabled = CheckBoxCal.IsChecked
        _DateTime.AutoKalender = Not CheckBoxCal.IsChecked

        UpdateDatFields()
    End Sub

    Private Sub TextBoxJD_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxJD.KeyDown
        If (e.Key = Key.Enter) Then
            TextBoxJD_LostFocus(sender, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Acts only in JD mode; an indeterminate check counts as unchecked. The text converts
    ''' implicitly to JD; a failed conversion throws and shows the invalid-JD message without
    ''' recomputing.
    ''' </summary>
    Private Sub TextBoxJD_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxJD.LostFocus

        If _LoadInProgress Then Exit Sub
        If Not CheckBoxJD.IsChecked.GetValueOrDefault() Then Exit Sub

        Try
            _DateTime.JD = TextBoxJD.Text
            UpdateDatFields()

        Catch ex As Exception
            MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidJDFormat), mTexts.Txt(eTxt.Head_Datainput))

        End Try

    End Sub

    ''' <summary>
    ''' Central recompute step shared by nearly every handler. It rebuilds OffsetTotal, derives
    ''' either JD or the calendar date, and writes all date controls, the era radios, the JD box and
    ''' the weekday label back from _DateTime.
    ''' </summary>
    Private Sub UpdateDatFields()

        If _LoadInProgress Then Exit Sub

        _DateTime.OffsetTotal = 0

        ' The DST hours text converts implicitly to the number that starts the total offset.
        _DateTime.OffsetTotal = TextBoxSommerzeitStd.Text

        ' A manual offset replaces the zone offset. For example, 1 DST hour plus a zone offset of
        ' 1 gives OffsetTotal 2.
        If _TimeZoneItem.UseManualOffset Then
            _DateTime.OffsetTotal += _TimeZoneItem.ManualOffset
        Else
            _DateTime.OffsetTotal += _TimeZoneItem.Offset
        End If

        ' Date mode computes JD from the calendar fields; JD mode computes the calendar fields
        ' from JD.
        If Not CheckBoxJD.IsChecked Then    ' Wenn kein JD benutzt wird
            _DateTime.CalcJD()
        Else
            _DateTime.CalcCaldat()
        End If


        TextBoxTag.Text = _DateTime.Day
        TextBoxJahr.Text = _DateTime.Year
        ' _DateTime months are 1-based, while the combo index is 0-based.
        ComboMonat.SelectedIndex = _DateTime.Month - 1
        TextBoxZeit.Text = _DateTime.StrTime(True)
        ComboKalender.SelectedIndex = _DateTime.Kalender

        RadioButtonVChr.IsChecked = _DateTime.vorChr
        RadioButtonNChr.IsChecked = Not _DateTime.vorChr

        TextBoxJD.Text = _DateTime.JD

        LabWeekday.Content = _DateTime.GetDayname(False)

    End Sub

    Private Sub RadioButtonVChr_Click(sender As Object, e As RoutedEventArgs) Handles RadioButtonVChr.Click
        VorNachChr()
    End Sub

    Private Sub RadioButtonNChr_Click(sender As Object, e As RoutedEventArgs) Handles RadioButtonNChr.Click
        VorNachChr()
    End Sub


    ''' <summary>
    ''' Both era radio buttons route here; the era is taken from the BC button alone.
    ''' </summary>
    Private Sub VorNachChr()
        ' -----------------------------------------------------
        _DateTime.vorChr = RadioButtonVChr.IsChecked

        UpdateDatFields()

    End Sub

    ''' <summary>
    ''' Setting the last name to the "here and now" text also satisfies OK's check that the last
    ''' name is not empty.
    ''' </summary>
    Private Sub comJetzt_Click(sender As Object, e As RoutedEventArgs) Handles comJetzt.Click
        TextBoxVorname.Text = ""
        TextBoxZuname.Text = mTexts.Txt(eTxt.DiaHierUndJetzt)

        setJetzt()

    End Sub

    ''' <summary>
    ''' Loads the current local system date and time, then the default place chosen the same way as
    ''' in the constructor. It preselects the zone by that place's offset, or 0 when no place could
    ''' be selected, and turns houses on. It does not change the DST setting or the offset mode
    ''' before recomputing.
    ''' </summary>
    Private Sub setJetzt()

        Dim iOrtItem As mLocation.OrtItem

        ' --------------------------------- Berechne Date/Time
        _DateTime.vorChr = False

        _DateTime.Year = Date.Now.Year
        _DateTime.Month = Date.Now.Month
        _DateTime.Day = Date.Now.Day

        _DateTime.Hour = Date.Now.Hour
        _DateTime.Minute = Date.Now.Minute
        _DateTime.Second = Date.Now.Second

        '------------------------------------ Berechne Ort und Zeitzone
        iOrtItem = New mLocation.OrtItem()
        iOrtItem.OrtID = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_OrtDefaultOrtID, 0)
        If iOrtItem.OrtID <= 0 Then
            Dim itOrtColl As New Collection(Of mLocation.OrtItem)
            If mLocation.locationFindName("Wien", itOrtColl, True, "AT") > 0 Then
                iOrtItem.OrtID = itOrtColl(0).OrtID
            End If
        End If
        mOrte.OrtGetID(CInt(iOrtItem.OrtID), iOrtItem)

        mCountry.CountryFillCombo(ComboLand, iOrtItem.CountryCode)
        mOrte.OrtFillCombo(iOrtItem.CountryCode, ComboOrt, CInt(iOrtItem.OrtID))

        ' OrtFillCombo may leave no selection, for example when no default place was found; the
        ' zone combo then falls back to offset 0.
        If ComboOrt.SelectedItem IsNot Nothing Then
            iOrtItem = ComboOrt.SelectedItem
            mTimezone.TimezoneFillCombo(ComboZeitzone, iOrtItem.TimezoneOffset)
        Else
            mTimezone.TimezoneFillCombo(ComboZeitzone, 0.0F)
        End If

        '------------------------------------ Haeuser
        CheckBoxHaeuser.IsChecked = True
        ComboHouseSystem.IsEnabled = True

        FillTimeZoneItem()

        UpdateDatFields()
    End Sub


    ''' <summary>
    ''' Closes without writing to the horoscope; ResultOK stays False.
    ''' </summary>
    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click

        mDebug.Logfile("DiaDatainput\comCancel_Click", "---- Exit; Cancel clicked", 2)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Only rebuilds _TimeZoneItem and labels the zone radio with the zone's short name. The dates
    ''' are recomputed at the next UpdateDatFields call.
    ''' </summary>
    Private Sub ComboZeitzone_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboZeitzone.SelectionChanged

        FillTimeZoneItem()
        RadioButtonZonenzeit.Content = mTexts.Txt(eTxt.DiaSelectedTimezone) & ": " & _TimeZoneItem.ShortName
    End Sub

    ''' <summary>
    ''' Both radio handlers compute the enable states from the manual-offset button, so either one
    ''' sets the pair consistently.
    ''' </summary>
    Private Sub RadioButtonZZbeliebig_Click(sender As Object, e As RoutedEventArgs) Handles RadioButtonZZbeliebig.Click
        TextBoxVerschieung.IsEnabled = RadioButtonZZbeliebig.IsChecked
        ComboZeitzone.IsEnabled = Not RadioButtonZZbeliebig.IsChecked

        FillTimeZoneItem()
    End Sub

    Private Sub RadioButtonZonenzeit_Click(sender As Object, e As RoutedEventArgs) Handles RadioButtonZonenzeit.Click
        TextBoxVerschieung.IsEnabled = RadioButtonZZbeliebig.IsChecked
        ComboZeitzone.IsEnabled = Not RadioButtonZZbeliebig.IsChecked

        FillTimeZoneItem()
    End Sub


    Private Sub TextBoxSommerzeitStd_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxSommerzeitStd.KeyDown

        If (e.Key = Key.Enter) Then
            TextBoxSommerzeitStd_LostFocus(sender, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' If the text does not convert, the box is reset to the last accepted DST value.
    ''' </summary>
    Private Sub TextBoxSommerzeitStd_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxSommerzeitStd.LostFocus
        If _LoadInProgress Then Exit Sub

        Try
            _DateTime.Sommerzeit = TextBoxSommerzeitStd.Text

            UpdateDatFields()
        Catch ex As Exception
            TextBoxSommerzeitStd.Text = _DateTime.Sommerzeit

        End Try
    End Sub

    ''' <summary>
    ''' FillTimeZoneItem returns False only for an unreadable manual offset. Focus is then held in
    ''' the box and no recompute happens.
    ''' </summary>
    Private Sub TextBoxVerschieung_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxVerschieung.LostFocus
        If _LoadInProgress Then Exit Sub

        If Not FillTimeZoneItem() Then
            TextBoxVerschieung.Focus()
            ' Textbox nicht verlassen wenn Fehler!!
            Exit Sub
        End If

        UpdateDatFields()
    End Sub

    ''' <summary>
    ''' Local-mean-time shortcut: converts the place's longitude to a time offset and switches to
    ''' manual-offset mode. Without a selected place the offset is zero.
    ''' </summary>
    Private Sub comButtonLokalzeit_Click(sender As Object, e As RoutedEventArgs) Handles comButtonLokalzeit.Click
        If _LoadInProgress Then Exit Sub

        Dim itOrtItem As mLocation.OrtItem
        itOrtItem = ComboOrt.SelectedItem

        If itOrtItem IsNot Nothing Then
            TextBoxVerschieung.Text = mOrte.OrtLength_to_Timestring(itOrtItem.Laenge)
        Else
            TextBoxVerschieung.Text = "00:00:00"
        End If

        ComboZeitzone.IsEnabled = False
        RadioButtonZZbeliebig.IsChecked = True
        TextBoxVerschieung.IsEnabled = True

        FillTimeZoneItem()
        UpdateDatFields()
    End Sub

    ''' <summary>
    ''' Checks run in this order: non-empty last name, duplicate name (new records only), time
    ''' format, date validity, selected place. Only after all pass are the values copied into
    ''' _Horoskop.
    ''' </summary>
    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click

        mDebug.Logfile("DiaDatainput\comOK_Click", "---- Start, OK clicked", 2)

        If TextBoxZuname.Text.Length <= 0 Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_FamiliennameLeer), mTexts.Txt(eTxt.DiaHeadDatainput))
            TextBoxZuname.Focus()
            Exit Sub
        End If

        ' duplicate check only if new person
        If _Horoskop.PersonID = 0 Then
            Dim DbPersonID As Integer
            ' Only a Duplicate result blocks saving; any other service result lets the check pass.
            If mDBServiceHoroskop.PersonCheckUnique(_Horoskop.HoroskopType, TextBoxVorname.Text, TextBoxZuname.Text, DbPersonID, False) = mDBServiceHoroskop.DBServiceResult.Duplicate Then
                MessageBox.Show(mTexts.Txt(eTxt.Err_DuplicateName), mTexts.Txt(eTxt.Head_Datainput))
                TextBoxVorname.Focus()
                Exit Sub
            End If
        End If

        If _DateTime.DateTimeIsTimeString(TextBoxZeit.Text, True) = False Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidTimeFormat), mTexts.Txt(eTxt.Head_Datainput))
            Exit Sub
        End If

        If Not ValidateDateTime() Then
            TextBoxTag.Focus()
            Exit Sub
        End If

        If ComboOrt.SelectedIndex < 0 Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_OrtLeer), mTexts.Txt(eTxt.Head_Datainput))
            ComboLand.Focus()
            Exit Sub
        End If

        With _Horoskop
            .Anrede = ComboAnrede.SelectedIndex
            .FirstName = TextBoxVorname.Text
            .LastName = TextBoxZuname.Text

            .DateTime = _DateTime

            .LandItem = ComboLand.SelectedItem
            .OrtItem = ComboOrt.SelectedItem

            If CheckBoxSommerzeit.IsChecked Then
                .DateTime.SommerzeitAutomatik = True
            Else
                .DateTime.SommerzeitAutomatik = False
            End If

            .DateTime.Sommerzeit = TextBoxSommerzeitStd.Text

            If CheckBoxHaeuser.IsChecked Then
                ' Combo items expose the house-system value late-bound through TAG. Unchecked
                ' houses store -1, which the constructor reads back as houses off.
                .HouseSystem = ComboHouseSystem.SelectedItem.TAG
            Else
                .HouseSystem = -1
            End If

            ' The zone offset and manual-offset settings from _TimeZoneItem are stored on the
            ' place item of the record.
            .OrtItem.TimezoneOffset = _TimeZoneItem.Offset
            .OrtItem.UseManualOffset = _TimeZoneItem.UseManualOffset
            .OrtItem.ManualOffset = _TimeZoneItem.ManualOffset

        End With


        ' JD is recomputed from the calendar fields just before closing.
        _Horoskop.DateTime.CalcJD()

        ' The combo's house system is saved as the new default even when houses are unchecked; the
        ' next new record preselects it.
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_HouseDefaultHouseSystem, ComboHouseSystem.SelectedItem.TAG, False)

        ResultOK = True

        mDebug.Logfile("DiaDatainput\comOK_Click", "---- Exit, OK clicked", 2)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns True except in manual mode when the offset text is not a valid time. Then it shows a
    ''' message and Exit Function returns the default False, leaving the manual values on the fresh
    ''' item unset.
    ''' </summary>
    Private Function FillTimeZoneItem() As Boolean
        Dim itStunden As Integer
        Dim itMinuten As Integer
        Dim itSecunden As Integer
        Dim itReplyOK As Boolean = False

        _TimeZoneItem = ComboZeitzone.SelectedItem

        If _TimeZoneItem Is Nothing Then
            _TimeZoneItem = New mTimezone.TimeZoneItem()
        End If

        If RadioButtonZZbeliebig.IsChecked Then

            If _DateTime.DateTimeIsTimeString(TextBoxVerschieung.Text, itStunden, itMinuten, itSecunden) = False Then
                MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidTimeFormat), mTexts.Txt(eTxt.Head_Datainput))
                Exit Function
            End If

            _TimeZoneItem.UseManualOffset = True

            ' Hours are taken unsigned, and the sign comes from the text. For example, "-05:30:00"
            ' gives 5 + 30/60 = 5.5, then -5.5. For "-00:30:00" the hours carry no sign, so the
            ' StartsWith check is what makes the result -0.5.
            _TimeZoneItem.ManualOffset = Math.Abs(itStunden) + itMinuten / 60 + itSecunden / 3600

            If TextBoxVerschieung.Text.StartsWith("-") Then
                _TimeZoneItem.ManualOffset = -_TimeZoneItem.ManualOffset
            End If

        Else
            ' Zone mode clears the manual values, so UpdateDatFields and OK fall back to the
            ' zone's own offset.
            _TimeZoneItem.UseManualOffset = False
            _TimeZoneItem.ManualOffset = 0

        End If

        itReplyOK = True

        Return itReplyOK

    End Function

    ''' <summary>
    ''' Opens the place database at the current country and place, or at an empty code and ID 0 when
    ''' nothing is selected. The combos are refilled only when the dialog reports changes.
    ''' </summary>
    Private Sub comOrtSuchen_Click(sender As Object, e As RoutedEventArgs) Handles comOrtSuchen.Click
        Dim itLandItem As New mCountry.LandItem()
        Dim itOrtItem As mLocation.OrtItem
        Dim itOrtID As Integer
        Dim itCountryCode As String

        itLandItem = ComboLand.SelectedItem

        If itLandItem IsNot Nothing Then
            itCountryCode = itLandItem.CountryCode
        Else
            itCountryCode = ""
        End If

        itOrtItem = ComboOrt.SelectedItem

        If itOrtItem IsNot Nothing Then
            itOrtID = CInt(itOrtItem.OrtID)
        Else
            itOrtID = 0
        End If

        ' Aufruf Ortsdatenbank
        Dim itDia As New DiaOrteDatenbank(itCountryCode, itOrtID)
        itDia.ShowDialog()

        If itDia.Changes Then
            mCountry.CountryFillCombo(ComboLand, itDia.SelectedCountryCode)
            mOrte.OrtFillCombo(itDia.SelectedCountryCode, ComboOrt, itDia.SelectedOrtID)
        End If
    End Sub

    ''' <summary>
    ''' F1 anywhere in the window opens this dialog's help topic.
    ''' </summary>
    Private Sub Me_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If (e.Key = Key.F1) Then
            mHelpProvider.HelpCall("10200")
        End If
    End Sub

    ''' <summary>
    ''' Opens the help topic for date and time input.
    ''' </summary>
    Private Sub comInfoDateTime_Click(sender As Object, e As RoutedEventArgs) Handles comInfoDateTime.Click
        mHelpProvider.HelpCall("10800")
    End Sub

    ''' <summary>
    ''' Opens the help topic for time zones.
    ''' </summary>
    Private Sub comZeitzoneInfo_Click(sender As Object, e As RoutedEventArgs) Handles comZeitzoneInfo.Click
        mHelpProvider.HelpCall("40300")
    End Sub


    ''' <summary>
    ''' Properties can only be edited for a saved person, meaning a horoscope with PersonID &gt; 0.
    ''' </summary>
    Private Sub comEigenschaften_Click(sender As Object, e As RoutedEventArgs) Handles comEigenschaften.Click
        If _Horoskop Is Nothing Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_NoHoroskopSelected))
            Exit Sub
        Else
            If _Horoskop.PersonID <= 0 Then
                MessageBox.Show(mTexts.Txt(eTxt.Err_NoHoroskopSelected))
                Exit Sub
            End If
        End If

        ' Aufruf Diastichworte
        Dim itDia As New DiaStichworte(_Horoskop)
        itDia.ShowDialog()

    End Sub


End Class
