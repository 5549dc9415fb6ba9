Imports System.IO
Imports System.Windows
Public Class DiaDBReset

    ''' <summary>
    ''' Set only after every file was deleted. The caller reads it after Close.
    ''' </summary>
    Friend RestartMe As Boolean

    Friend Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        TextBlockDBPath.Text = mDatabase.GetDatabaseDir()

    End Sub

    Private Sub comClose_Click(sender As Object, e As RoutedEventArgs) Handles comClose.Click
        Me.Close()
    End Sub

    Private Sub comReset_Click(sender As Object, e As RoutedEventArgs) Handles comReset.Click

        If MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgResetQuestion), "Reset", MessageBoxButton.OKCancel) = MessageBoxResult.Cancel Then Exit Sub

        Logfile("DiaDBReset/comReset", "Delete all Files in: " & mDatabase.DatabaseDir, 0)

        ' GetFiles lists only files directly in the directory, so subfolders stay. A failing
        ' delete shows its message and leaves before RestartMe is set.
        Try
            For Each tmp In Directory.GetFiles(mDatabase.DatabaseDir)
                File.Delete(tmp)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Reset")
            Exit Sub
        End Try

        MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgResetDone))
        RestartMe = True

        Me.Close()

    End Sub

    Private Sub InitLanguage()

        Title = mTexts.Txt(mTexts.eTxt.Head_DBReset)
        labDBPath.Content = mTexts.Txt(mTexts.eTxt.DiaDBPath)
        comClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)
        comReset.Content = mTexts.Txt(mTexts.eTxt.DiaDoReset)
        labResetWarning.Content = mTexts.Txt(mTexts.eTxt.MsgResetWarning)

    End Sub

End Class
