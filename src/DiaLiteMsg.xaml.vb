' Shows a small window with four localised labels and a close button, and clicking the link label
' launches a fixed web address. The constructor first fills every label from mTexts, then, when
' pTexte is True, overwrites the first two labels with alternative texts.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

#End Region ' Imports

Public Class DiaLiteMsg

#Region "Initialisation"
    Public Sub New(Optional pTexte As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitLanguage()

        ' This override works only because it runs after InitLanguage, which has already set
        ' Label1 and Label2.
        If pTexte Then
            Label1.Content = mTexts.Txt(mTexts.eTxt.MsgLiteText1)
            Label2.Content = mTexts.Txt(mTexts.eTxt.MsgLiteText2)
        End If

    End Sub

    Private Sub comClose_Click(sender As Object, e As RoutedEventArgs) Handles comClose.Click
        Close()
    End Sub

    Private Sub LabURL_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles LabURL.MouseDown
        ' The address is handed to the shell, which opens it in the default handler.
        Process.Start("http://www.product-site.example")
    End Sub

#End Region ' Initialisation


#Region "Language"
    Private Sub InitLanguage()
        comClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)

        Label1.Content = mTexts.Txt(mTexts.eTxt.MsgLite1)
        Label2.Content = mTexts.Txt(mTexts.eTxt.MsgLite2)
        Label3.Content = mTexts.Txt(mTexts.eTxt.MsgLite3)
        Label4.Content = mTexts.Txt(mTexts.eTxt.MsgLite4)
    End Sub
#End Region ' Language

End Class
