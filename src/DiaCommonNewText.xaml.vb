' Dialog that asks for one string, either as visible text or as a password, and hands it back
' through the public fields ResultString and ResultOK. The constructor keeps only one of the two
' input controls in GridMain, presets it and wires the focus handlers. The OK handler reads from
' the same kind of control and accepts the input only when it reaches the minimum length. Callers
' read both fields after the window has closed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DiaCommonNewText
    ' ================================================================================================================
    ' Datenbank
    ' ================================================================================================================
    Public ResultString As String   ' Ergebnis der Abfrage
    ''' <summary>
    ''' Stays False on Cancel or when the window is closed otherwise; only an accepted OK sets it,
    ''' so callers must test it before using ResultString.
    ''' </summary>
    Public ResultOK As Boolean      ' Abfragestatus: false = abgebrochen; true = mit OK bestätigt
    Private _MinLength As Integer   ' minimale Länge der Eingabezeichenfolge
    Private _Title As String        ' Titel des Dialogs
    Private _Name As String         ' Abfragetext
    Private _isPassword As Boolean  ' Passwortfeld

    ' ================================================================================================================
    ' Methoden
    ' ================================================================================================================
    Public Sub New(pMinLength As Integer, pTitle As String, pName As String, Optional pPresetting As String = "", Optional pPasswordBox As Boolean = False)
        ' Pararmeter-Setup
        InitializeComponent()
        Window1.Background = New SolidColorBrush(ColorBackgroundDialog)
        _MinLength = pMinLength
        _Name = pName
        _Title = pTitle
        _isPassword = pPasswordBox

        Title = pTitle
        Label1.Content = pName

        ' The preset is written into the text box only, so a password dialog always starts empty.
        ResultString = pPresetting
        AddHandler TextBoxName.GotFocus, AddressOf TextBoxGotFocus
        AddHandler PasswordBoxName.GotFocus, AddressOf PasswordBoxGotFocus
        If pPasswordBox Then
            GridMain.Children.Remove(TextBoxName)
            PasswordBoxName.Focus()
        Else
            GridMain.Children.Remove(PasswordBoxName)
            TextBoxName.Text = pPresetting
            TextBoxName.Focus()
        End If
        ResultOK = False

    End Sub


    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click
        ' Dialog abbrechen
        Me.Close()
    End Sub

    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        ' alles ok: Eingabe prüfen und dann übernehmen
        If _isPassword Then
            ResultString = PasswordBoxName.Password
        Else
            ResultString = TextBoxName.Text
        End If
        ' Input that is too short keeps the dialog open and empties ResultString, so a later
        ' Cancel returns an empty string instead of the preset; with _MinLength 4, "abc" is
        ' rejected.
        If ResultString.Length < _MinLength Then
            MessageBox.Show(Txt(eTxt.TextMinLength1) & " " & _MinLength & " " & Txt(eTxt.TextMinLength2), _Title)
            ResultString = ""
        Else
            ResultOK = True
            Me.Close()
        End If
    End Sub

    Private Sub TextBoxGotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim tb As TextBox = CType(sender, TextBox)
        ' Selecting the whole text on focus lets the first keystroke replace the preset.
        tb.SelectionStart = 0
        tb.SelectionLength = tb.Text.Length
    End Sub

    Private Sub PasswordBoxGotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The password is cleared each time the box receives focus, so returning to it means
        ' typing it again.
        PasswordBoxName.Clear()
    End Sub

    Private Sub Me_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.F1 Then
            HelpCall("90000")
        End If
    End Sub

End Class
