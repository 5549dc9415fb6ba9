' Dialog that creates a new folder when given ID zero, or renames an existing folder otherwise.
' The constructor sets captions and preselects the name, and OK checks the name and calls the
' folder module. ResultNewName is updated only after a successful add or rename, so callers read
' it once the dialog closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Class DiaMappeNeu
    Public ResultNewName As String
    Private _folderID As Integer

    Public Sub New(ByVal pFolderName As String, ByVal pFolderID As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Window1.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundDialog)


        ' Runs before the label override below, which would otherwise be reset to the folder-name
        ' caption.
        InitLanguage()
        ' Starts as the passed name, so cancelling returns the original name unchanged.
        ResultNewName = pFolderName
        TextBoxName.Text = pFolderName
        _folderID = pFolderID
        ' Only positive IDs switch the label, while comOK_Click sends any nonzero ID down the
        ' rename path.
        If pFolderID > 0 Then
            Label1.Content = mTexts.Txt(mTexts.eTxt.DiaFolderRename)
        End If
        AddHandler TextBoxName.GotFocus, AddressOf TextBoxGotFocus
        TextBoxName.Focus()
    End Sub

    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click
        Me.Close()
    End Sub

    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        ' A one-character name such as "A" shows the message and keeps the dialog open.
        If TextBoxName.Text.Length < 2 Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgFolderName), mTexts.Txt(mTexts.eTxt.Head_FolderNew))
            Exit Sub
        End If

        If _folderID = 0 Then
            ' Add new folder
            If mFolder.folderAdd(TextBoxName.Text, True) < 0 Then
                MessageBox.Show("Error creating folder", "Create folder")
                Exit Sub
            End If
        Else
            ' Rename folder
            If Not mFolder.folderUpdateID(_folderID, TextBoxName.Text, True) Then
                MessageBox.Show("Error renaming folder", "Rename folder")
                Exit Sub
            End If
        End If
        ResultNewName = TextBoxName.Text
        Me.Close()
    End Sub
    Private Sub TextBoxGotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim txtbox As TextBox

        txtbox = sender
        ' Selecting the whole text lets typing replace the old name.
        txtbox.SelectionStart = 0
        txtbox.SelectionLength = txtbox.Text.Length
    End Sub
#Region "Help"
    Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            Case Key.F1
                mHelpProvider.HelpCall("30100")
        End Select
    End Sub
#End Region

#Region "Init"
    Private Sub InitLanguage()
        Title = mTexts.Txt(mTexts.eTxt.Head_FolderNew)
        comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
        Label1.Content = mTexts.Txt(mTexts.eTxt.DiaFolderName)
    End Sub
#End Region
End Class
