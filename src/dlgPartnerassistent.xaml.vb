' Dialog that hosts one UCPartnerAssistent, passes its HoroskopClick IDs on and closes only when
' the control's CleanUp returns True.
Imports System.Windows.Controls
Public Class dlgPartnerassistent

    Public Event HoroskopClick(pPersonID As Integer)

    Sub New(pHoroskop As clHoroskop)

        InitializeComponent()
        InitLanguage()

        Dim lUControl As New UCPartnerAssistent(pHoroskop)
        AddHandler lUControl.HoroskopClick, AddressOf dlgHoroskopClick

        Grid.SetRow(lUControl, 1)
        Grid.SetColumn(lUControl, 1)
        ' Inserted at index 0 because cmdClose_Click retrieves the control as Children(0).
        Me.GridMain.Children.Insert(0, lUControl)

    End Sub

    Private Sub dlgHoroskopClick(pPersonID As Integer)
        RaiseEvent HoroskopClick(pPersonID)
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click

        ' Cancel in CleanUp's question returns False and keeps the dialog open.
        If CType(Me.GridMain.Children(0), UCPartnerAssistent).CleanUp Then
            Me.Close()
        End If

    End Sub

    Friend Sub InitLanguage()
        cmdClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)
    End Sub

End Class
