''' <summary>
''' Shows the string given to the constructor in a message window, which the OK button closes.
''' </summary>
Public Class DiaCommonMessage
    Sub New(ByVal t As String)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        TextBoxMessage.Text = t

    End Sub

    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        Me.Close()
    End Sub
End Class
