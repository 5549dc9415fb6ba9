' Lets the user pick a country from a combo box filled by mCountry.CountryFillCombo. After the
' window closes, the caller reads SelectedCountryCode and Changes. Changes is True only when OK is
' pressed on an item with a non-empty country code.
Imports System.Windows
Imports System.Windows.Controls

Public Class DiaGMapLand
    Inherits Window

    Public SelectedCountryCode As String
    Public Changes As Boolean

    Friend Sub New()
        InitializeComponent()
        InitLanguage()

        mCountry.CountryFillCombo(ComboLand, 0)
        SelectedCountryCode = ""
        Changes = False

    End Sub

    Private Sub comCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCancel.Click
        Changes = False
        Me.Close()
    End Sub

    Private Sub comOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comOK.Click
        Dim pItem As mCountry.LandItem
        pItem = ComboLand.SelectedItem
        ' With nothing selected, OK does nothing and the window stays open, so both public fields
        ' keep their current values.
        If pItem Is Nothing Then Exit Sub
        ' An item with an empty code acts like Cancel: it clears the selection and reports no
        ' change.
        If pItem.CountryCode.Length = 0 Then
            Changes = False
            SelectedCountryCode = ""
        Else
            Changes = True
            SelectedCountryCode = pItem.CountryCode
        End If
        Me.Close()
    End Sub

    Private Sub InitLanguage()

        Title = mTexts.Txt(mTexts.eTxt.Head_GmapLand)

        labNote1.Content = mTexts.Txt(mTexts.eTxt.DiaGmapLandNote1)
        labNote2.Content = mTexts.Txt(mTexts.eTxt.DiaGmapLandNote2)

        comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)

    End Sub


End Class
