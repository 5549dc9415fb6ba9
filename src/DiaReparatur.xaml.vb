' A window for choosing stored person charts and adding them as sub-charts to the horoscope passed
' to the constructor. The left list is rebuilt from a name search at construction and whenever the
' search text changes. Clicking an entry copies it into the selection panel, up to a limit that
' depends on the horoscope's type. Each selection row is a Grid whose Tag holds the Label that
' carries the person id. The OK handler reads that id to load each chart and add it to the
' horoscope.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DiaReparatur: Inherits System.Windows.Window

    ''' <summary>
    ''' Travels in a list label's Tag so ClickElement can build a selection row from it without
    ''' another lookup.
    ''' </summary>
    Private Class tag_element
        Public PersonID As Integer
        Public Name As String
    End Class

    Private _Horoskop As clHoroskop
    Private _Init As Boolean
    ''' <summary>
    ''' The constructor leaves this unset, so the first LoadDataList call searches with only the
    ''' wildcards.
    ''' </summary>
    Private _SearchString As String

    Public Sub New(pHoroskop As clHoroskop)
       
        ' This call is required by the designer.
        InitializeComponent()
        InitLanguage()
        _Init = False
        _Horoskop = pHoroskop
        _Init = True
        Call LoadDataList()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Sub LoadDataList()
        
        Dim i As Integer
        Dim my_rec As DBHoroskopPersonItem
        Dim my_collection As New Collection
            
        ' Clearing first makes each search replace the list rather than append to it.
        StackPanelListe.Children.Clear()
        PersonFindName("%" & _SearchString & "%", my_collection, False)
        ' The VB Collection is 1-based, hence the loop from 1 to Count.
        For i = 1 To my_collection.Count()
            my_rec = CType(my_collection(i), DBHoroskopPersonItem)
            ' Only entries with HoroscopeType 1 or 4 are offered; all others are dropped.
            If my_rec.HoroscopeType = 1 Or my_rec.HoroscopeType = 4 Then
                AddToList(my_rec)
            End If

        Next

    End Sub

    Private Sub AddToList(pRiH As mDBServiceHoroskop.DBHoroskopPersonItem)
        
        Dim my_lab As New Label()
        Dim my_rec As New tag_element

        ' Trim removes the joining space when one name part is empty, e.g. "" and "Meier" gives
        ' "Meier".
        my_rec.Name = (pRiH.FirstName & " " & pRiH.LastName).Trim
        my_rec.PersonID = pRiH.PersonId
        my_lab.Content = PersonItemString(pRiH, True)
        my_lab.ToolTip = PersonItemString(pRiH, False)
        my_lab.Tag = my_rec
        ' The label takes the panel's background so HighlightElementOff can restore it from the
        ' parent.
        my_lab.Background = StackPanelListe.Background
        my_lab.Foreground = New SolidColorBrush(ColorHoroskoptypeText(pRiH.HoroscopeType))
        my_lab.Padding = New Thickness(10, 2, 2, 2)
        StackPanelListe.Children.Add(my_lab)
        AddHandler my_lab.MouseEnter, AddressOf HighlightElementOn
        AddHandler my_lab.MouseLeave, AddressOf HighlightElementOff
        AddHandler my_lab.MouseDown, AddressOf ClickElement

    End Sub

    Private Sub HighlightElementOn(sender As Object, e As RoutedEventArgs)
       
        sender.Background = Brushes.Wheat

    End Sub

    Private Sub HighlightElementOff(sender As Object, e As RoutedEventArgs)
       
        ' A label removed by a reload while under the mouse has no parent, so there is nothing to
        ' restore from.
        If sender.parent IsNot Nothing Then
            sender.Background = sender.parent.Background
        End If

    End Sub

    Private Sub ClickElement(sender As Object, e As RoutedEventArgs)
        
        Dim my_basechart_num As Integer
        Dim my_lab As Label = sender

        ' Casting to MouseEventArgs relies on this handler being attached only to MouseDown.
        If CType(e, System.Windows.Input.MouseEventArgs).LeftButton Then
            ' Limits: 1 for these types, 2 for Synastrie, 99 for Combin and Komposit. Any other
            ' type leaves the limit at 0, so every click shows the message. For example, Synastrie
            ' with two rows gives 2 >= 2 and is refused.
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _
                _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Or _
                _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or _
                _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _
                _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit Then

                my_basechart_num = 1

            ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then

                my_basechart_num = 2

            ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Combin Or _
                _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then

                my_basechart_num = 99

            End If
            If StackPanelSelection.Children.Count >= my_basechart_num Then
                MessageBox.Show(Txt(eTxt.MsgNoMoreBaseCharts))
                Exit Sub
            End If
            ' A person who is already selected is ignored without a message, matched by the id on
            ' each row's label.
            For i = 0 To StackPanelSelection.Children.Count - 1
                If CType(CType(StackPanelSelection.Children.Item(i), Grid).Tag, Label).Tag = sender.tag.PersonID Then
                        Exit Sub
                End If
            Next
            Call AddToList(sender.tag.Name, sender.tag.PersonID)
        End If
            
    End Sub

    ''' <summary>
    ''' Builds a selection row: the name label sits on the left and a remove button on the right,
    ''' both tagged with the id. The grid's Tag points to the label for the duplicate check and for
    ''' comOK_Click.
    ''' </summary>
    Private Sub AddToList(pName As String, pStichwortID As Integer)
       
        Dim my_lab As New Label()
        Dim my_but As New Button()
        Dim my_grid As New Grid()

        my_lab.Content = pName
        my_lab.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        my_lab.Tag = pStichwortID
        my_grid.Children.Add(my_lab)

        my_but.Content = "X"
        my_but.Name = "RemoveSelection"
        my_but.ToolTip = Txt(eTxt.MsgRemoveBaseChart)
        my_but.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
        my_but.Tag = pStichwortID
        my_grid.Tag = my_lab
        my_grid.Children.Add(my_but)
        StackPanelSelection.Children.Add(my_grid)

        AddHandler my_but.Click, AddressOf RemoveSelection_Click

    End Sub

    Private Sub RemoveSelection_Click(sender As Object, e As RoutedEventArgs)

        ' The button's parent is the row grid, so the whole row goes.
        StackPanelSelection.Children.Remove(sender.parent)

    End Sub

    Private Sub TextBoxSearch_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxSearch.TextChanged

        ' A single character does not trigger a search; clearing the box reloads the list with the
        ' bare wildcards.
        If TextBoxSearch.Text.Length <> 1 Then
            _SearchString = TextBoxSearch.Text
            Call LoadDataList()
        End If

    End Sub

    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click

        Dim my_grid As Grid
        Dim my_lab As Label
        Dim i As Integer

        For i = 0 To StackPanelSelection.Children.Count - 1
            my_grid = CType(StackPanelSelection.Children.Item(i), Grid)
            my_lab = CType(my_grid.Tag, Label)
            Dim my_horoskop As New clHoroskop(clHoroskop.eHoroskopType.unknown)
            my_horoskop.LoadFromDB(my_lab.Tag, True)
            ' The flag is True only for the first row, so the order of selection decides which
            ' chart is passed with it.
            _Horoskop.AddSubHoroskop(my_horoskop, i = 0)
        Next

        Me.Close()
    End Sub

    Private Sub InitLanguage()

        Window1.Title = Txt(eTxt.Head_Repair)
        labBaseChart.Content = Txt(eTxt.BaseCharts)
        labSelectedChart.Content = Txt(eTxt.SelectedCharts)
        comOK.Content = Txt(eTxt.Finished)

    End Sub

End Class
