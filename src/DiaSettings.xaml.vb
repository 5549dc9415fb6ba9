' Edits the business-card text lines and the default home location of a settings dialog, reading
' and saving them through the ParameterHor helpers. The constructor sets localized captions, makes
' the five text boxes select their text on focus, and disables both group boxes when the license
' check fails. The Loaded handler fills every field from stored values or fallback defaults.
' Picking a new location saves it at once and reruns the Loaded handler; OK saves the texts,
' Cancel closes without saving them.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class DiaSettings
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent ()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage ()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler TextBoxName1.GotFocus , AddressOf TextBox_GotFocus
        AddHandler TextBoxName2.GotFocus , AddressOf TextBox_GotFocus
        AddHandler TextBoxAdresse1.GotFocus , AddressOf TextBox_GotFocus
        AddHandler TextBoxAdresse2.GotFocus , AddressOf TextBox_GotFocus
        AddHandler TextBoxAdresse3.GotFocus , AddressOf TextBox_GotFocus

        ' A failed check keeps the lite notice visible; a passing one only hides the notice.
        If Not LicenseIsAllowed (eFeature.DiaSettings) Then
            GroupBoxVisitenkarte.IsEnabled = False
            GroupBoxHauptstandort.IsEnabled = False
        Else
            labLite.Visibility = Visibility.Hidden
        End If

        TextBoxName1.Focus ()
    End Sub

    Private Sub DiaSettings_Loaded (sender As Object , e As RoutedEventArgs) Handles Me.Loaded
        ' Load data
        '==========

        TextBoxName1.Text = ParameterHorGetString (eParameterType.Unspecified , 0 , 1 , eParameterID.ParIDSet_Name , "Aquarius")
        TextBoxName2.Text = ParameterHorGetString (eParameterType.Unspecified , 0 , 2 , eParameterID.ParIDSet_Name , "Astrologie Software")
        TextBoxAdresse1.Text = ParameterHorGetString (eParameterType.Unspecified , 0 , 1 , eParameterID.ParIdSet_Address , "Example Software")
        TextBoxAdresse2.Text = ParameterHorGetString (eParameterType.Unspecified , 0 , 2 , eParameterID.ParIdSet_Address , "Wien")
        TextBoxAdresse3.Text = ParameterHorGetString (eParameterType.Unspecified , 0 , 3 , eParameterID.ParIdSet_Address , "office@astro-software.example")

        Dim Location As New OrtItem
        Dim Land As New LandItem

        Location.OrtID = ParameterHorGetInteger (eParameterType.Unspecified , 0 , 0 , eParameterID.ParIDHor_OrtDefaultOrtID , 0)
        ' An ID of zero or less means no home location is stored; the first search hit for "Wien"
        ' in "AT" is used instead, and the ID stays as it was if nothing is found.
        If Location.OrtID <= 0 Then
            Dim Locations As New Collection(Of OrtItem)
            If locationFindName ("Wien" , Locations , True , "AT") > 0 Then
                Location.OrtID = Locations (0).OrtID
            End If
        End If
        ' OrtGetID fills Location, including the country code that CountryGetCode then uses to
        ' fill Land.
        OrtGetID (Location.OrtID , Location)
        CountryGetCode (Location.CountryCode , Land)

        LabelLandText.Content = Land.Name
        ' The Tags keep the current country code and place ID for the picker opened by
        ' ButtonChangeOrt_Click.
        LabelLandText.Tag = Land.CountryCode
        LabelOrtText.Content = Location.Name
        LabelOrtText.Tag = Location.OrtID
    End Sub

    Private Sub ButtonChangeOrt_Click (sender As Object , e As RoutedEventArgs) Handles ButtonChangeOrt.Click

        Dim NewLoc As New DiaOrteDatenbank (LabelLandText.Tag , LabelOrtText.Tag)
        NewLoc.ShowDialog ()

        ' Nothing is saved unless the picker reports changes; only the last write passes True, as
        ' in ComOK_Click. The reload also refills the text boxes from storage, replacing any
        ' unsaved edits.
        If NewLoc.Changes Then
            ParameterHorWrite (eParameterType.Unspecified , 0 , 0 , eParameterID.ParIDHor_OrtDefaultCountryCode , NewLoc.SelectedCountryCode , False)
            ParameterHorWrite (eParameterType.Unspecified , 0 , 0 , eParameterID.ParIDHor_OrtDefaultOrtID , NewLoc.SelectedOrtID , True)
            DiaSettings_Loaded (Me , Nothing)
        End If
    End Sub

    Private Sub ComOK_Click (sender As Object , e As RoutedEventArgs) Handles ComOK.Click
        ParameterHorWrite (eParameterType.Unspecified , 0 , 1 , eParameterID.ParIDSet_Name , TextBoxName1.Text , False)
        ParameterHorWrite (eParameterType.Unspecified , 0 , 2 , eParameterID.ParIDSet_Name , TextBoxName2.Text , False)
        ParameterHorWrite (eParameterType.Unspecified , 0 , 1 , eParameterID.ParIdSet_Address , TextBoxAdresse1.Text , False)
        ParameterHorWrite (eParameterType.Unspecified , 0 , 2 , eParameterID.ParIdSet_Address , TextBoxAdresse2.Text , False)
        ParameterHorWrite (eParameterType.Unspecified , 0 , 3 , eParameterID.ParIdSet_Address , TextBoxAdresse3.Text , True)

        Close ()
    End Sub
    Private Sub ComCancel_Click (sender As Object , e As RoutedEventArgs) Handles ComCancel.Click
        Close ()
    End Sub

    Private Sub TextBox_GotFocus (sender As Object , e As RoutedEventArgs)
        ' sender is typed Object, so these late-bound calls compile only with Option Strict off
        ' and work only when it is a TextBox.
        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length
    End Sub

    Private Sub Me_KeyDown (sender As Object , e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            Case Key.F1
                HelpCall ("20000")
        End Select
    End Sub

    Private Sub InitLanguage ()
        Title = Txt (eTxt.DiaSettings)
        labVisitenkarte.Content = Txt (eTxt.Visitenkarte)
        labAdresse.Content = Txt (eTxt.Adresse)
        labHomelocation.Content = Txt (eTxt.HomeLocation)
        labLand.Content = Txt (eTxt.DiaCountry)
        labLocation.Content = Txt (eTxt.DiaPlace)
        ButtonChangeOrt.ToolTip = Txt (eTxt.ChangeLocation_Tooltip)
        ComOK.Content = Txt (eTxt.DiaOK)
        ComCancel.Content = Txt (eTxt.DiaCancel)

        ' The text is set in every case; whether it shows is decided in the constructor.
        labLite.Content = Txt (eTxt.MsgSettingsLite)
    End Sub
End Class
