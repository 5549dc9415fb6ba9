' Shows the text folder of the active language and encrypts or decrypts all text files through
' mDBTexte.
Imports System.Windows

Class diaTextetool

    Friend Sub New()
        InitializeComponent()
        Dim ActiveSprache = activeText()
        ' The path joins DatabaseDir, "text" and the language's text-set parameter, which defaults
        ' to "default".
        Me.myLabel.Content = DatabaseDir & "\text\" & mDBTexte.textGetParameterStr(eTextParameter.textSetPath, ActiveSprache, 0, "default")
    End Sub

    Private Sub comEncryptAllFiles_Click(sender As Object, e As RoutedEventArgs) Handles comEncryptAllFiles.Click
        Call mDBTexte.textEncryptDecryptAllFiles(True)
    End Sub

    Private Sub comDecryptAllFiles_Click(sender As Object, e As RoutedEventArgs) Handles comDecryptAllFiles.Click
        Call mDBTexte.textEncryptDecryptAllFiles(False)
    End Sub
End Class
