' Dialog for entering the name and short path of a new text set. OK validates both inputs against
' length rules and against the names and paths already stored in text-set slots 1 to 100. On
' failure it refocuses the faulty box. Only when every check passes are TSname and path filled
' before closing. Cancel clears both fields, so callers can treat an empty TSname as no new set.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls

Partial Public Class DiaTextsNewSet

    ''' <summary>
    ''' Both stay empty unless OK succeeds; the caller reads them after the dialog closes.
    ''' </summary>
    Friend TSname = ""
    Friend path = ""

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        InitLanguage()
        AddHandler TextBoxName.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPath.GotFocus, AddressOf TextBoxGotFocus
    End Sub

    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click
        TSname = ""
        path = ""
        Me.Close()
    End Sub

    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        ' check for valid TextSet Name
        If TextBoxName.Text.Length <= 5 Then
            ' A name needs at least six characters, e.g. "Texts1" passes but "Texts" is rejected.
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextSetNameInvalid), mTexts.Txt(mTexts.eTxt.HeadCreateTextSet))
            TextBoxName.Focus()
            Exit Sub
        End If
        ' Check if Name is unique
        For i As Integer = 1 To 100
            ' Empty slots return an empty string and are skipped, so an unused slot never counts
            ' as a match.
            If mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetName, i, 0, "").Length > 0 And mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetName, i, 0, "") = TextBoxName.Text Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextSetNameDuplicate), mTexts.Txt(mTexts.eTxt.HeadCreateTextSet))
                TextBoxName.Focus()
                Exit Sub
            End If
        Next
        ' check for valid TextSet path
        If TextBoxPath.Text.Length < 5 Or TextBoxPath.Text.Length > 10 Or ContainsSpecialChar(TextBoxPath.Text) Then
            ' Paths must be 5 to 10 letters or digits, e.g. "abc12" is accepted, "ab_12" is not.
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextSetPathInvalid), mTexts.Txt(mTexts.eTxt.HeadCreateTextSet))
            TextBoxPath.Focus()
            Exit Sub
        End If
        ' Check if path is unique
        For i As Integer = 1 To 100
            If mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetPath, i, 0, "").Length > 0 And mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetPath, i, 0, "") = TextBoxPath.Text Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextSetNameDuplicate), mTexts.Txt(mTexts.eTxt.HeadCreateTextSet))
                TextBoxPath.Focus()
                Exit Sub
            End If
        Next
        ' Alles OK, also get name and path
        TSname = TextBoxName.Text
        path = TextBoxPath.Text
        Me.Close()
    End Sub

    Private Sub TextBoxGotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim box As TextBox = CType(sender, TextBox)
        ' Selecting the whole text on focus lets a refocused invalid entry be overtyped directly.
        box.SelectionStart = 0
        box.SelectionLength = box.Text.Length
    End Sub

    Private Function ContainsSpecialChar(pText As String) As Boolean
        Dim Buchstaben As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        For i As Integer = 0 To pText.Length - 1
            ' Any character outside ASCII letters and digits, including spaces and umlauts, counts
            ' as special.
            If Not Buchstaben.IndexOf(pText.Substring(i, 1)) >= 0 Then Return True
        Next
        Return False
    End Function

    Private Sub Me_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then mHelpProvider.HelpCall("85100")
    End Sub

    Private Sub InitLanguage()
        Me.Title = mTexts.Txt(mTexts.eTxt.HeadCreateTextSet)
        labName.Content = mTexts.Txt(mTexts.eTxt.NewTextSetName)
        labPath.Content = mTexts.Txt(mTexts.eTxt.TextSetShortname)
        comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
    End Sub
End Class
