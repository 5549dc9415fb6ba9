' A user control that gathers the two horoscope charts for a multi-print. Each chosen person
' becomes a Grid row in StackPanelSelection, holding a name label and a trash button, with the
' person ID kept in the Grid's Tag. AddHoroskop builds these rows and RemoveSelection_Click
' removes them. comOK_Click accepts the selection only when exactly two rows exist.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class UCSeriendruck

    ''' <summary>
    ''' Set by comOK_Click and read by the caller; it is True only when exactly two charts are
    ''' listed.
    ''' </summary>
    Public ResultOK As Boolean


    Public Sub New(pPersonID As Integer)
        InitializeComponent()


        'das Init-Language anpassen!
        InitLanguage()

        Background = New SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)
        StackPanelSelection.Background = New SolidColorBrush(mGrafikConf.ColorMainBackground)

        'irgend ein Layout wählen!
        ComboBoxLayout.Items.Add(mTexts.Txt(mTexts.eTxt.MultiPrintLayout2Charts))
        ' Only one layout entry exists, so it is preselected and the box is locked.
        ComboBoxLayout.SelectedIndex = 0
        ComboBoxLayout.IsEnabled = False

        ' 1. Chart einfügen
        If pPersonID > 0 Then AddHoroskop(pPersonID)

    End Sub

#Region "controlbox"

    ''' <summary>
    ''' Closes nothing itself; it only sets ResultOK and warns when the count is not two.
    ''' </summary>
    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        'test, ob zwei Horoskope ausgewählt
        ResultOK = (StackPanelSelection.Children.Count = 2)
        If Not ResultOK Then MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgMultiPrint2Charts), mTexts.Txt(mTexts.eTxt.MultiPrint))
    End Sub

#End Region

    Public Sub AddHoroskop(pPersonID As Integer)
        Dim tmpGrid As Grid
        Dim ok As Boolean = False

        ' Scans the existing rows for the same person ID held in each Grid's Tag.
        For lCount As Integer = 0 To StackPanelSelection.Children.Count - 1
            tmpGrid = CType(StackPanelSelection.Children(lCount), Grid)
            If pPersonID = tmpGrid.Tag Then ok = True : Exit For
        Next

        If Not ok Then    'Person kann nur einmal eingefügt werden

            ' A Count above 1 means two charts are already listed, so a third is refused with a
            ' message.
            If StackPanelSelection.Children.Count > 1 Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_Only2Horoscopes), mTexts.Txt(mTexts.eTxt.Head_Datainput))
            Else
                Dim HPPerson As New mDBServiceHoroskop.DBHoroskopPersonItem
                ' If the load fails, no row is added and no message is shown.
                If mDBServiceHoroskop.serviceLoadHoroscope(pPersonID, HPPerson) Then
                    Dim lLabel As New Label
                    Dim lButton As New Button
                    tmpGrid = New Grid

                    Dim img As New Image, imgSource As New BitmapImage()

                    imgSource.BeginInit()
                    imgSource.UriSource = New Uri("Images\Trash.gif", UriKind.Relative)
                    imgSource.EndInit()
                    img.Source = imgSource
                    lButton.Content = img
                    lButton.Name = "RemoveSelection"
                    lButton.HorizontalAlignment = HorizontalAlignment.Right
                    lButton.VerticalAlignment = VerticalAlignment.Top
                    lButton.ToolTip = mTexts.Txt(mTexts.eTxt.MsgRemoveChart)
                    lButton.Width = 22 : lButton.Height = 22
                    lLabel.Content = mDBServiceHoroskop.PersonItemString(HPPerson, False)
                    lLabel.HorizontalAlignment = HorizontalAlignment.Left
                    tmpGrid.Children.Add(lLabel)
                    tmpGrid.Children.Add(lButton)
                    ' The Tag is the person ID that the duplicate scan above compares against.
                    tmpGrid.Tag = pPersonID

                    StackPanelSelection.Children.Add(tmpGrid)
                    AddHandler lButton.Click, New RoutedEventHandler(AddressOf RemoveSelection_Click)
                End If
            End If

        End If

    End Sub


    Private Sub RemoveSelection_Click(sender As Object, e As RoutedEventArgs)
        ' The button's parent is its row Grid, so the whole row (label and button) is removed at
        ' once.
        Me.StackPanelSelection.Children.Remove(sender.parent)
    End Sub

    'Das ist für die Multisprach-Fähigkeit vererbt.
    'Die Routine soll in allen Child-Formularen die Sprach-Umschaltung durchführen.

    Friend Sub InitLanguage()
        labSeriendruck.Content = mTexts.Txt(mTexts.eTxt.MultiPrint)
        labLayout.Content = mTexts.Txt(mTexts.eTxt.DiaLayout)
        labSelectedCharts.Content = mTexts.Txt(mTexts.eTxt.SelectedCharts)
        comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
    End Sub

End Class
