Imports System.Windows.Threading
Imports System.Windows

Public Class DiaUpdate

    ''' <summary>
    ''' One-shot two-second timer that delays the version check so the window can appear first; the
    ''' Initialized handler starts it, and it is stopped on its first tick and again on close.
    ''' </summary>
    Private StartTimer As New DispatcherTimer

    Friend Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        InitLanguage()
        labVersion.Content = mTexts.Txt(mTexts.eTxt.ActualVersion) & ": " & mUpdate.GetMainVersion
    End Sub

    Private Sub DiaUpdate_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        ' Lets pending UI messages run before the checking message is shown.
        System.Windows.Forms.Application.DoEvents()
        TextBoxOutput.Text = mTexts.Txt(mTexts.eTxt.MsgCheckVersion) & " ..."

        StartTimer.Interval = New System.TimeSpan(0, 0, 2)
        AddHandler StartTimer.Tick, AddressOf StartTimer_Tick
        StartTimer.Start()

        ' The close button stays disabled until the timer fires, so the window cannot be closed
        ' while waiting for the check.
        comCancelClose.IsEnabled = False
    End Sub

    Private Sub StartTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Stopping first makes the check run only once.
        StartTimer.Stop()
        comCancelClose.IsEnabled = True
        Dim NewVersion As String = ""
        ' True means a newer version was found and NewVersion is shown as the latest; False leads
        ' to the up-to-date message.
        If mUpdate.ReadVersions(NewVersion) Then
            TextBoxOutput.Text &= vbCrLf & vbCrLf & mTexts.Txt(mTexts.eTxt.LatestVersion) & ": " & NewVersion
            System.Windows.Forms.Application.DoEvents()
            Dim Result As MessageBoxResult = MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgOnlineUpdateQuestion), mTexts.Txt(mTexts.eTxt.Head_Update), MessageBoxButton.YesNo)
            ' Any answer other than No opens the setup download and closes this dialog; on No the
            ' dialog stays open with the version text.
            If Result <> MessageBoxResult.No Then
                System.Diagnostics.Process.Start("https://www.update-server.example/data38/Aquarius3UpdateSetup.exe")
                Me.Close()
            End If


        Else
            ' Plain assignment replaces the checking message instead of appending to it.
            TextBoxOutput.Text = mTexts.Txt(mTexts.eTxt.MsgVersionUpToDate)

        End If
    End Sub

    Private Sub comCancelClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCancelClose.Click
        Me.Close()
    End Sub

    Private Sub DiaUpdate_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        StartTimer.Stop()
        ' The handler is detached so the stopped timer keeps no reference to the closed window.
        RemoveHandler StartTimer.Tick, AddressOf StartTimer_Tick
    End Sub

    Private Sub InitLanguage()

        Title = mTexts.Txt(mTexts.eTxt.Head_Update)
        comCancelClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)

    End Sub

End Class
