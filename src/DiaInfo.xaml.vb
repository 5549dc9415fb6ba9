' Shows the serial number, license, version and a logging checkbox. InitLanguage sets default
' captions, and Initialize then fills them from mLicense, mUpdate and mParameter. One button
' either resets the license or opens DiaLicenseNo, depending on the license type found by
' Initialize. After DiaLicenseNo closes, Initialize runs again. The checkbox saves the logging
' setting and clears mDebug.Initialized.
Imports System.Windows
Imports System.Windows.Controls

Public Class DiaInfo
    Inherits Window

    ''' <summary>
    ''' Initialize sets this to True for full, beta and full-text licenses, and nothing in this
    ''' window clears it.
    ''' </summary>
    Private LicenseResetButton As Boolean

    Public Sub New()
        InitializeComponent()
        InitLanguage()
        Initialize()
    End Sub

    Private Sub comClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comClose.Click
        Me.Close()
    End Sub

    Private Sub comEnterLizenznr_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comEnterLizenznr.Click
        If LicenseResetButton Then
            mLicense.ResetLicense()
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgLicenseResetted))
            Me.Close()
        Else
            ' Initialize runs again after the dialog closes, so the labels and the button mode
            ' show any license number just entered.
            Dim pDia As New DiaLicenseNo(False)
            pDia.ShowDialog()
            Initialize()
        End If
    End Sub


    Private Sub Initialize()
        LabelSeriennummer.Content = mTexts.Txt(mTexts.eTxt.DiaSerialnumber) & ": " & mLicense.Seriennummer
        ' Beta and expired beta licenses show their end date as day.month.four-digit year instead
        ' of the license name.
        If mLicense.LicenseType = mLicense.eLicense.Beta Or mLicense.LicenseType = mLicense.eLicense.BetaExpired Then
            LabelLizenz.Content = mTexts.Txt(mTexts.eTxt.MsgBetaUntil) & " " & mLicense.BetaEnddate.ToString("dd.MM.yyyy")
        Else
            LabelLizenz.Content = mLicense.LicenseName()
        End If
        LabelVersion.Content = mTexts.Txt(mTexts.eTxt.DiaVersion) & ": " & mUpdate.GetMainVersion()
        ' BetaExpired is not in this list, so an expired beta keeps the button for entering a
        ' license number.
        If mLicense.LicenseType = mLicense.eLicense.FullVersion Or mLicense.LicenseType = mLicense.eLicense.Beta Or mLicense.LicenseType = mLicense.eLicense.FullVersionText Then
            comEnterLizenznr.Content = mTexts.Txt(mTexts.eTxt.DiaResetLicense)
            LicenseResetButton = True
        End If
        ' Only a stored value of 1 ticks the box; any other value leaves the unchecked caption set
        ' by InitLanguage.
        If mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDSet_Logging, 0) = 1 Then
            chkLogfile.IsChecked = True
            chkLogfile.Content = mTexts.Txt(mTexts.eTxt.Logfile) & ": " & vbCrLf & mDebug.LogfileName()
        End If
    End Sub

    Private Sub chkLogfile_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkLogfile.Click
        If chkLogfile.IsChecked Then
            chkLogfile.Content = mTexts.Txt(mTexts.eTxt.Logfile) & ": " & vbCrLf & mDebug.LogfileName()
            ' The setting is saved first. The enable branch clears mDebug.Initialized before
            ' writing the log line, while the disable branch writes the line and then clears it.
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDSet_Logging, 1, False)
            mDebug.Initialized = False
            mDebug.Logfile("Info", "Logging enabled to logfile " & mDebug.LogfileName, 2)
        Else
            chkLogfile.Content = mTexts.Txt(mTexts.eTxt.ExtendedLogging)
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDSet_Logging, 0, False)
            mDebug.Logfile("Info", "Logging disabled", 2)
            mDebug.Initialized = False
        End If
    End Sub

    Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.F1 Then
            mHelpProvider.HelpCall("90000")
        End If
    End Sub


    Private Sub InitLanguage()

        Title = mTexts.Txt(mTexts.eTxt.Head_Info)
        ' Initialize runs right after this method and overwrites all three label captions. The
        ' button and checkbox captions stay unless the license type or the logging setting
        ' replaces them.
        LabelVersion.Content = mTexts.Txt(mTexts.eTxt.DiaVersion)
        LabelSeriennummer.Content = mTexts.Txt(mTexts.eTxt.DiaSerialnumber)
        LabelLizenz.Content = mTexts.Txt(mTexts.eTxt.DiaLicense)

        comEnterLizenznr.Content = mTexts.Txt(mTexts.eTxt.DiaEnterLicenseNo)
        comClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)
        chkLogfile.Content = mTexts.Txt(mTexts.eTxt.ExtendedLogging)

    End Sub

End Class
