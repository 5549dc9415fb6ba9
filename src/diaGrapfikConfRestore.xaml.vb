' Asks which basic preset a graphic configuration should be reset to, showing the configuration's
' name and offering three radio choices. The constructor fills the labels and preselects the
' standard choice. The reset button stores the choice in BasisConfig and sets ResultOK, while
' cancel clears ResultOK; the caller reads both fields after the window closes.
Imports System.Windows
Imports System.Windows.Controls

Public Class diaGrapfikConfRestore
    Friend ResultOK As Boolean
    ''' <summary>
    ''' Chosen preset: 0 for radStandard, 1 for radAussenplaneten, 2 for radSternzeichen. It has
    ''' meaning only when ResultOK is True.
    ''' </summary>
    Friend BasisConfig As Integer

    Sub New(pConfigID As Integer)

        ' This call is required by the designer.
        Me.InitializeComponent()

        '================================================================================
        ' 1. Sprache einstellen
        SetLanguage()

        '================================================================================
        ' 2. Daten füllen

        labConfigName.Content = mGrafikConf.getGraphicConfigName(pConfigID)
        radStandard.IsChecked = True

    End Sub
    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click
        Me.ResultOK = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Wired to comReset. Starting at 0 covers the standard choice without its own test; a nullable
    ''' IsChecked of Nothing counts as unchecked.
    ''' </summary>
    Private Sub comRestore_Click(sender As Object, e As RoutedEventArgs) Handles comReset.Click
        ResultOK = True
        BasisConfig = 0
        If radAussenplaneten.IsChecked Then BasisConfig = 1
        If radSternzeichen.IsChecked Then BasisConfig = 2
        Me.Close()
    End Sub

    Private Sub SetLanguage()
        Title = mTexts.Txt(mTexts.eTxt.ResetSettings)
        labInfo.Content = mTexts.Txt(mTexts.eTxt.DiaResetGrafikDescription)
        labHead.Content = mTexts.Txt(mTexts.eTxt.DiaResetGrafikBaseHead)
        ' The radio labels come from one text array by index 0 to 2, matching the values stored in
        ' BasisConfig.
        radStandard.Content = mTexts.STxt(mTexts.eTxt.ArrResetGrafikBase, 0)
        radAussenplaneten.Content = mTexts.STxt(mTexts.eTxt.ArrResetGrafikBase, 1)
        radSternzeichen.Content = mTexts.STxt(mTexts.eTxt.ArrResetGrafikBase, 2)
        comReset.Content = mTexts.Txt(mTexts.eTxt.ResetSettings)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
    End Sub

End Class
