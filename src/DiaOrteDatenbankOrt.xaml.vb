' Implements a WPF dialog that edits one location record (names, latitude, longitude, time zone,
' region and priority) and writes it back through locationUpdate, or through locationAdd for a new
' record. A constructor sets the ID or pre-filled values. The Loaded handler then fills the fields
' from the stored record, or with defaults when no record is found and no data was handed over.
' SomethingChanged(True) takes a snapshot of the fields, and SomethingChanged(False) compares the
' fields against it. comSave saves only when that comparison reports a difference, and SaveAll
' turns the hemisphere radio buttons into signed coordinates.
Imports System.Windows
Imports System.Windows.Input
Public Class DiaOrteDatenbankOrt

    ''' <summary>
    ''' Also receives the ID returned by locationAdd once a new record is saved, so the caller can
    ''' read it after the dialog closes.
    ''' </summary>
    Public SelectedOrtID As Integer 'ID of the location. If it is 0, a new record will be created
    ''' <summary>
    ''' Set after saving from the result of the database call, so the caller can tell whether the
    ''' record was actually written.
    ''' </summary>
    Public Changed As Boolean

    ''' <summary>
    ''' Passed unchanged to locationUpdate and locationAdd; Init only warns when it is empty and
    ''' does not stop.
    ''' </summary>
    Private _CountryCode As String 'always check, no empty string must remain ! e.g. ""NO"
    'Txtboxes..and RadioButton
    Private _Name As String
    Private _NameAlt As String
    Private _Breite As String
    Private _BreiteNord As Boolean
    Private _Laenge As String
    Private _LaengeEast As Boolean
    Private _TimezoneOffset As Single
    Private _Region As String
    Private _Priority As String
    ''' <summary>
    ''' Either 0 (opened by ID) or -1 (opened with values); -1 stops the Loaded handler from
    ''' overwriting the passed values with defaults when the ID lookup finds nothing.
    ''' </summary>
    Private _DataHandedOver As Integer 'if the data is handed over, we must not load them as well..

    Sub New(pSelectedOrt As Integer, pCountryCode As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        InitLanguage()

        _CountryCode = pCountryCode
        Init(pSelectedOrt, pCountryCode)
        ' Set after Init, so the Loaded handler, which runs later, sees 0 and may apply defaults.
        _DataHandedOver = 0 'if =0 then we can set defaultvalues if location with ID is not found

    End Sub

    Sub New(pName As String, pNameAlt As String, pRegion As String, pLen As Single, pBreite As Single, pCountryCode As String, pTimezoneOffset As Single)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        InitLanguage()

        ' ID 0 marks the record as new, so SaveAll will call locationAdd.
        Init(0, pCountryCode)
        TimezoneFillCombo(ComboTimezone, pTimezoneOffset)
        ' The snapshot is taken before the text boxes are filled, so the handed-over values differ
        ' from it and comSave treats them as changes to be saved.
        SomethingChanged(True)

        TextBoxOrtName.Text = pName
        TextBoxOrtNameAlt.Text = pNameAlt
        TextBoxOrtRegion.Text = pRegion
        SetLenBreite(pLen, pBreite)
        TextBoxPriority.Text = "0"

        _DataHandedOver = -1 'to speed up opening , we don'T wait for the load procedure....
    End Sub

    Private Sub Init(pSelectedOrt As Integer, pCountryCode As String)

        ' The priority field is only shown in a development build; otherwise it keeps its loaded
        ' or default value.
        If mLicense.isDevelopmentVersion = False Then
            TextBoxPriority.Visibility = Windows.Visibility.Hidden
            LabelPriority.Visibility = Windows.Visibility.Hidden
        End If

        If pCountryCode.Length = 0 Then
            MessageBox.Show("No countryCode specified, internal error", "DiaOrteDatenbankOrt.New")
        End If
        SelectedOrtID = pSelectedOrt
        _CountryCode = pCountryCode
        Changed = False

        ' Together with the GotFocus handler below, the name is fully selected when the dialog
        ' opens.
        TextBoxOrtName.Focus()

    End Sub

    Private Sub DiaOrteDatenbankOrt_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim a As New OrtItem

        ' A positive result means the record was found; with ID 0 this branch is skipped and one
        ' of the other two paths applies.
        If OrtGetID(SelectedOrtID, a) > 0 Then
            TextBoxOrtName.Text = a.Name
            TextBoxOrtNameAlt.Text = a.AltName
            SetLenBreite(a.Laenge, a.Breite)
            TimezoneFillCombo(ComboTimezone, a.TimezoneOffset)
            TextBoxOrtRegion.Text = a.Region
            TextBoxPriority.Text = a.Priority.ToString
            ' Marks the freshly loaded values as unchanged, so pressing Save without edits just
            ' closes.
            SomethingChanged(True) 'with true will be only reset(no sumthing changed)
        ElseIf _DataHandedOver <> -1 Then
            'das ist der fall wenn wir eine neue anlegen
            SelectedOrtID = 0

            TextBoxOrtName.Text = ""
            TextBoxOrtNameAlt.Text = ""
            TextBoxOrtBreite.Text = "0° 0'"
            RadioButtonNord.IsChecked = True
            TextBoxOrtLaenge.Text = "0° 0'"
            RadioButtonEast.IsChecked = True
            TimezoneFillCombo(ComboTimezone, 0)
            TextBoxOrtRegion.Text = ""
            TextBoxPriority.Text = "0"
            SomethingChanged(True) 'with true will be only reset(no sumthing changed)
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the window may close, including when the database call failed (Changed
    ''' then stays False). Returns False when validation fails or the user declines to save a zero
    ''' coordinate.
    ''' </summary>
    Private Function SaveAll() As Boolean

        Dim vRueckgabe = False 'soll das Fenster geschlossen werden ?
        Dim Len, Breite As Single
        Dim Prio As Integer
        Dim a As TimeZoneItem
        Dim vRet As Boolean

        'Die Daten werden nur Dann gespeichert, wenn der Benutzer alles richtig eingegeben hat !

        If TextBoxOrtName.Text.Length = 0 Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgNoName), "DiaOrteDatenbankOrt.SaveAll()")
            Return False
        End If


        Try
            ' An unparsable coordinate is reported and replaced by 0, which then triggers the
            ' zero-value question below.
            Len = ConvStringToGrad(TextBoxOrtLaenge.Text)
        Catch
            MessageBox.Show(mTexts.Txt(eTxt.MsgLocImportLongitudeError))
            Len = 0
        End Try

        Try
            Breite = ConvStringToGrad(TextBoxOrtBreite.Text)
        Catch
            MessageBox.Show(mTexts.Txt(eTxt.MsgLocImportLatitudeError))
            Breite = 0
        End Try

        'afterparse, show user the correct format:
        TextBoxOrtLaenge.Text = GradMinuteString(Len)
        TextBoxOrtBreite.Text = GradMinuteString(Breite)

        ' Answering No jumps to weiter with vRueckgabe still False, so the dialog stays open
        ' without saving.
        If Len = 0 AndAlso MessageBox.Show(mTexts.Txt(eTxt.DiaLaengeZero) & vbNewLine & mTexts.Txt(eTxt.DiaSaveAnyway), mTexts.Txt(eTxt.DiaHeadOrtDetails), MessageBoxButton.YesNo) = MessageBoxResult.No Then GoTo Weiter
        If Breite = 0 AndAlso MessageBox.Show(mTexts.Txt(eTxt.DiaBreiteZero) & vbNewLine & mTexts.Txt(eTxt.DiaSaveAnyway), mTexts.Txt(eTxt.DiaHeadOrtDetails), MessageBoxButton.YesNo) = MessageBoxResult.No Then GoTo Weiter

        ' East and south are stored as negative values; e.g. 10.5 entered with East checked is
        ' saved as -10.5. SetLenBreite reverses this when loading.
        If RadioButtonEast.IsChecked Then Len = -System.Math.Abs(Len)
        If RadioButtonSouth.IsChecked Then Breite = -System.Math.Abs(Breite)
        If TextBoxOrtName.Text.Length = 0 Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_EmptyField), mTexts.Txt(eTxt.DiaHeadOrtDetails))
            TextBoxOrtName.Focus()
            Return False
        End If

        Try
            ' Non-numeric text makes CInt throw, and the user is sent back to the field.
            Prio = CInt(TextBoxPriority.Text)
        Catch
            MessageBox.Show(mTexts.Txt(eTxt.Err_EmptyField), mTexts.Txt(eTxt.DiaHeadOrtDetails))
            TextBoxPriority.Focus()
            Return False
        End Try
        ' SomethingChanged has already forced a selection when none existed, so SelectedItem is
        ' set here.
        a = ComboTimezone.SelectedItem

        Me.Cursor = System.Windows.Input.Cursors.Wait
        ' Lets the wait cursor appear before the database call blocks the UI thread.
        System.Windows.Forms.Application.DoEvents()

        If SelectedOrtID > 0 Then
            'Update:
            vRet = locationUpdate(SelectedOrtID, TextBoxOrtName.Text, TextBoxOrtNameAlt.Text, _CountryCode, Breite, Len, a.Offset, Prio, TextBoxOrtRegion.Text, True)
        Else
            'new
            SelectedOrtID = locationAdd(TextBoxOrtName.Text, TextBoxOrtNameAlt.Text, _CountryCode, Breite, Len, a.Offset, Prio, TextBoxOrtRegion.Text, True, False, False)
            ' locationAdd returns the new ID; a value of 0 or below counts as failure.
            vRet = SelectedOrtID > 0
        End If
        Me.Cursor = System.Windows.Input.Cursors.Arrow

        Changed = vRet
        vRueckgabe = True

weiter:


        Return vRueckgabe


    End Function

    ''' <summary>
    ''' With pReset True, stores the current control values and returns False. Otherwise returns
    ''' True if any field, radio button or time zone offset differs from the stored values.
    ''' </summary>
    Private Function SomethingChanged(pReset As Boolean) As Boolean
        'called when something changed or save button pressed
        Dim vRueckgabe As Boolean = False

        ' Selecting the first entry ensures the late-bound SelectedItem.offset reads below always
        ' have an item.
        If ComboTimezone.SelectedItem Is Nothing Then
            ComboTimezone.SelectedIndex = 0
        End If

        If pReset Then
            'reset values.....
            _Name = TextBoxOrtName.Text
            _NameAlt = TextBoxOrtNameAlt.Text
            _Breite = TextBoxOrtBreite.Text
            _BreiteNord = RadioButtonNord.IsChecked
            _Laenge = TextBoxOrtLaenge.Text
            _LaengeEast = RadioButtonEast.IsChecked

            _TimezoneOffset = ComboTimezone.SelectedItem.offset
            _Region = TextBoxOrtRegion.Text  'alte textbox
            _Priority = TextBoxPriority.Text

        Else
            ' Text is compared as entered. Typing 10° 0' where 10°0' was stored counts as a
            ' change, but the LostFocus reformatting usually normalises the text first.
            vRueckgabe = ((_Name <> TextBoxOrtName.Text) Or (_NameAlt <> TextBoxOrtNameAlt.Text) Or (_Breite <> TextBoxOrtBreite.Text) Or _BreiteNord <> RadioButtonNord.IsChecked Or (_Laenge <> TextBoxOrtLaenge.Text) OrElse _LaengeEast <> RadioButtonEast.IsChecked) Or _TimezoneOffset <> ComboTimezone.SelectedItem.offset Or (_Region <> TextBoxOrtRegion.Text) Or (_Priority <> TextBoxPriority.Text)
        End If
        Return vRueckgabe

    End Function

    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click

        Me.Close()
    End Sub

    Private Sub comSave_Click(sender As Object, e As RoutedEventArgs) Handles comSave.Click
        'Speichern der vorgenommenen Änderungen :

        If SomethingChanged(False) = False Then
            Me.Close()
        Else
            ' When SaveAll returns False the dialog stays open so the user can correct the input.
            If SaveAll() = False Then
            Else
                Me.Close()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Selecting all text on focus lets typing replace the old value; the next four handlers do the
    ''' same for their boxes.
    ''' </summary>
    Private Sub TextBoxOrtName_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxOrtName.GotFocus
        TextBoxOrtName.SelectionStart = 0
        TextBoxOrtName.SelectionLength = TextBoxOrtName.Text.Length
    End Sub

    Private Sub TextBoxOrtNameAlt_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxOrtNameAlt.GotFocus
        TextBoxOrtNameAlt.SelectionStart = 0
        TextBoxOrtNameAlt.SelectionLength = TextBoxOrtNameAlt.Text.Length
    End Sub

    Private Sub TextBoxOrtBreite_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxOrtBreite.GotFocus
        TextBoxOrtBreite.SelectionStart = 0
        TextBoxOrtBreite.SelectionLength = TextBoxOrtBreite.Text.Length
    End Sub

    Private Sub TextBoxOrtLaenge_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxOrtLaenge.GotFocus
        TextBoxOrtLaenge.SelectionStart = 0
        TextBoxOrtLaenge.SelectionLength = TextBoxOrtLaenge.Text.Length
    End Sub

    Private Sub TextBoxOrtRegion_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxOrtRegion.GotFocus
        TextBoxOrtRegion.SelectionStart = 0
        TextBoxOrtRegion.SelectionLength = TextBoxOrtRegion.Text.Length
    End Sub

    ''' <summary>
    ''' Rewrites the latitude in the canonical degree-minute form as soon as the user leaves the
    ''' box. Invalid text is reported and reset to zero.
    ''' </summary>
    Private Sub TextBoxOrtBreite_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxOrtBreite.LostFocus
        Try
            TextBoxOrtBreite.Text = GradMinuteString(ConvStringToGrad(TextBoxOrtBreite.Text))
        Catch
            MessageBox.Show(mTexts.Txt(eTxt.MsgLocImportLatitudeError))
            TextBoxOrtBreite.Text = "0° 0'"
        End Try
    End Sub

    ''' <summary>
    ''' Same normalisation as for latitude, applied to the longitude box.
    ''' </summary>
    Private Sub TextBoxOrtLaenge_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxOrtLaenge.LostFocus
        Try
            TextBoxOrtLaenge.Text = GradMinuteString(ConvStringToGrad(TextBoxOrtLaenge.Text))
        Catch
            MessageBox.Show(mTexts.Txt(eTxt.MsgLocImportLongitudeError))
            TextBoxOrtLaenge.Text = "0° 0'"
        End Try
    End Sub

    ''' <summary>
    ''' F1 opens the help topic with the fixed ID "40200".
    ''' </summary>
    Private Sub Me_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown

        If e.Key = Key.F1 Then HelpCall("40200")

    End Sub

    ''' <summary>
    ''' Shows the absolute values as text and encodes the sign in the radio buttons. Latitude 0 or
    ''' above selects North; longitude 0 or below selects East. So -10.5 shows as 10° 30' East, and
    ''' 0 defaults to North/East, matching SaveAll's sign convention.
    ''' </summary>
    Private Sub SetLenBreite(pLen As Single, pBreite As Single)

        TextBoxOrtBreite.Text = GradMinuteString(System.Math.Abs(pBreite)) 'global conv files sub

        If pBreite >= 0 Then
            RadioButtonNord.IsChecked = True
        Else
            RadioButtonSouth.IsChecked = True
        End If

        TextBoxOrtLaenge.Text = GradMinuteString(System.Math.Abs(pLen))

        If pLen <= 0 Then
            RadioButtonEast.IsChecked = True
        Else
            RadioButtonWest.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' Fills every caption from mTexts in the current language; it is called before Init so the
    ''' labels are set before the dialog is shown.
    ''' </summary>
    Private Sub InitLanguage()

        Title = mTexts.Txt(eTxt.Head_LocationDetails)
        labLocationDetails.Content = mTexts.Txt(mTexts.eTxt.DiaOrtDetail)
        LabOrtName.Content = mTexts.Txt(mTexts.eTxt.DiaName)
        LabOrtNameAlt.Content = mTexts.Txt(mTexts.eTxt.DiaNameAlt)
        LabOrtBreite.Content = mTexts.Txt(mTexts.eTxt.DiaBreite)
        RadioButtonNord.Content = mTexts.Txt(mTexts.eTxt.DiaNorth)
        RadioButtonSouth.Content = mTexts.Txt(mTexts.eTxt.DiaSouth)
        LabOrtLaenge.Content = mTexts.Txt(mTexts.eTxt.DiaLaenge)
        RadioButtonEast.Content = mTexts.Txt(mTexts.eTxt.DiaOst)
        RadioButtonWest.Content = mTexts.Txt(mTexts.eTxt.DiaWest)
        LabOrtZeitzone.Content = mTexts.Txt(mTexts.eTxt.DiaTimezone)
        LabOrtRegion.Content = mTexts.Txt(eTxt.DiaRegion)
        comSave.Content = mTexts.Txt(eTxt.DiaOK)
        comCancel.Content = mTexts.Txt(eTxt.DiaCancel)
        LabelPriority.Content = mTexts.Txt(eTxt.DiaPriority)

    End Sub
End Class
