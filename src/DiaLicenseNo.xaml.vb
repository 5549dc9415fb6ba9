' Lets the user enter a license number for the main program or, when the constructor flag is set,
' for the text package. The number and that flag go to mLicense.CreateLicense, and the window
' closes only when it succeeds. Failures are counted across clicks in the same window. The process
' ends outright for two fixed numbers, or after too many failures.
Imports System.Windows
Imports System.Windows.Controls

Public Class DiaLicenseNo
    Inherits Window

    Private _IsTexteLicense As Boolean
    Private _errorCounter As Integer = 0


    Friend Sub New(ByVal pIsTexteLicense As Boolean)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _IsTexteLicense = pIsTexteLicense
        InitLanguage()

        ' Only the text-package case replaces the label.
        If pIsTexteLicense = True Then
            Label1.Content = mTexts.Txt(mTexts.eTxt.DiaLicensenumberTexts)
        End If

    End Sub




    Private Sub comOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comOK.Click
        ' Either literal, matched exactly, ends the whole process with exit code 0 before
        ' CreateLicense is tried.
        If TextBoxLicenseNumber.Text = "B-KA10XX-2022YY-Z07506-L1S119" Or TextBoxLicenseNumber.Text = "B-[[[[[-[[[[[-[[[[[-[[[[[" Then
            'Demo kann nicht verwendet werden
            System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgWrongLicensenumber))
            System.Environment.Exit(0)
        End If
        If mLicense.CreateLicense(TextBoxLicenseNumber.Text, _IsTexteLicense) = False Then
            System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgWrongLicensenumber))
            _errorCounter = _errorCounter + 1
            ' Failures 1–5 only show the message. Failures 6–10 also block the window's thread for
            ' 10 seconds. The 11th failure pauses, then exits.
            If _errorCounter > 5 Then
                System.Threading.Thread.Sleep(10000)
            End If
            If _errorCounter > 10 Then
                System.Environment.Exit(0)
            End If
        Else
            ' Lizenzierung konnte durchgeführt werden
            If _IsTexteLicense = True Then
                System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgLicensenumberAcceptedTexts))
            Else
                System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgLicensenumberAccepted))

            End If
            ' Reached only on success, so the dialog stays open after a failure for another
            ' attempt.
            Close()
        End If

    End Sub


    Private Sub comCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCancel.Click
        Close()
    End Sub

    Private Sub InitLanguage()
        Title = mTexts.Txt(mTexts.eTxt.Head_EnterLicensenumber)
        Label1.Content = mTexts.Txt(mTexts.eTxt.DiaLicensenumber)
        comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
    End Sub

End Class
