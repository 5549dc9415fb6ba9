' Shows a combo of languages and, on OK, keeps the chosen one in selectedLanguage.
Imports System.Windows
Imports System.Windows.Controls

Public Class DiaLanguageSelection

    Friend selectedLanguage As String

    Public Sub New()
        InitializeComponent()
        mTexts.fillLanguageCombo(comboLanguage)

    End Sub

    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        ' Language numbers start at 1, so combo index 0 maps to language 1.
        selectedLanguage = mTexts.getLanguageByNumber(comboLanguage.SelectedIndex + 1)
        Me.Close()
    End Sub

End Class
