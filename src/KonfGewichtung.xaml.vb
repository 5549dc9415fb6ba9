' Edits two weights from 0 to 20 for each chart object, one for the object in a sign and one for
' it in a house, read from and written back to mGewichtung. ReadPlanets builds one Grid row per
' available object, with a label and two text boxes, and keeps the row's PlanetItem in the Grid's
' Tag. SaveAll and IsChanges walk StackPanelPlaneten and read the boxes back through that Tag.
' IsChanges compares a checksum of the current box values with _ChangesHash, which ReadPlanets and
' a successful SaveAll reset, so Cancel only offers to save after edits. OK closes the window only
' when every box is valid, and a successful save raises RedrawAll.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Public Class DiaConfGewichtung

    ''' <summary>
    ''' Raised only after SaveAll has committed the new weights.
    ''' </summary>
    Public Event RedrawAll()

    Private _ParseError As Boolean
    ''' <summary>
    ''' Baseline checksum from the last IsChanges(True) call, compared with the current checksum to
    ''' detect unsaved edits.
    ''' </summary>
    Private _ChangesHash As Double


    ''' <summary>
    ''' Only holds references to a row's controls and object ID; it is stored in the row Grid's Tag
    ''' and never added to the visual tree.
    ''' </summary>
    Private Class PlanetItem
        Inherits UIElement

        Friend PlanetID As Integer
        Friend Name As Label
        Friend WeightSign As TextBox
        Friend WeightHouse As TextBox

    End Class

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        ReadPlanets()
    End Sub

    Private Sub InitLanguage()

        title = mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype)
        grpMain.Header = mTexts.Txt(mTexts.eTxt.WeightsSignHouse)
        labPlanet.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet)
        labGewZeichen.Content = mTexts.Txt(mTexts.eTxt.DiaValueSign)
        labGewHaus.Content = mTexts.Txt(mTexts.eTxt.DiaValueHouse)

        comRestore.ToolTip = mTexts.Txt(mTexts.eTxt.DiaRestoreStandardvalues)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)

    End Sub

    Private Sub ReadPlanets()

        Dim Planet As PlanetItem
        Dim Eintrag As Grid
        Dim colDef1 As ColumnDefinition
        Dim colDef2 As ColumnDefinition
        Dim colDef3 As ColumnDefinition

        ' zuerst alle löschen
        StackPanelPlaneten.Children.Clear()

        ' Object IDs run from 1 up to objID_PointOfFortune, and IDs that isObjectAvailable rejects
        ' get no row, so row index and PlanetID need not match.
        For p = 1 To mObjects.objID_PointOfFortune
            If mObjects.isObjectAvailable(p) Then
                Planet = New PlanetItem

                Eintrag = New Grid
                colDef1 = New ColumnDefinition
                colDef2 = New ColumnDefinition
                colDef3 = New ColumnDefinition
                ' Fixed widths keep the name, sign weight and house weight columns aligned under
                ' the header labels across all rows.
                colDef1.Width = New GridLength(170)    'labelWidth
                colDef2.Width = New GridLength(100)    'buttonWidth
                colDef3.Width = New GridLength(60)    'buttonWidth
                Eintrag.ColumnDefinitions.Add(colDef1)
                Eintrag.ColumnDefinitions.Add(colDef2)
                Eintrag.ColumnDefinitions.Add(colDef3)
                Planet.PlanetID = p
                Planet.WeightSign = New TextBox
                Planet.WeightSign.Text = mGewichtung.GewGet(mGewichtung.eGewTyp.PlanetImZeichen, p).ToString()

                Planet.WeightHouse = New TextBox
                Planet.WeightHouse.Text = mGewichtung.GewGet(mGewichtung.eGewTyp.PlanetImHaus, p).ToString()
                Planet.Name = New Label
                Planet.Name.Content = mObjects.getName(p)
                Planet.Name.Margin = New Thickness(5, 0, 0, 0)
                Planet.Name.VerticalAlignment = VerticalAlignment.Center
                Planet.WeightSign.VerticalAlignment = VerticalAlignment.Center
                Planet.WeightSign.BorderThickness = New Thickness(0, 0, 0, 0)
                Planet.WeightHouse.VerticalAlignment = VerticalAlignment.Center
                Planet.WeightHouse.BorderThickness = New Thickness(0, 0, 0, 0)

                AddHandler Planet.WeightSign.GotFocus, AddressOf WeightGotFocus
                AddHandler Planet.WeightHouse.GotFocus, AddressOf WeightGotFocus
                AddHandler Planet.WeightSign.LostFocus, AddressOf WeightLostFocus
                AddHandler Planet.WeightHouse.LostFocus, AddressOf WeightLostFocus

                Eintrag.Children.Add(Planet.Name)
                Grid.SetColumn(Planet.Name, 0)
                Eintrag.Children.Add(Planet.WeightSign)
                Grid.SetColumn(Planet.WeightSign, 1)
                Eintrag.Children.Add(Planet.WeightHouse)
                Grid.SetColumn(Planet.WeightHouse, 2)
                Eintrag.Background = Brushes.White
                Eintrag.Margin = New Thickness(2, 2, 0, 0)

                ' The Tag is the only link back from the row to its PlanetItem for SaveAll and
                ' IsChanges.
                Eintrag.Tag = Planet

                StackPanelPlaneten.Children.Add(Eintrag)

            End If
        Next

        ' Taking the freshly loaded values as the baseline makes a just-built list count as
        ' unchanged.
        IsChanges(True)

    End Sub

    ''' <summary>
    ''' Selecting all text on focus lets a typed value replace the old weight instead of being
    ''' appended.
    ''' </summary>
    Private Sub WeightGotFocus(sender As Object, e As EventArgs)
        DirectCast(sender, Controls.TextBox).SelectAll()
    End Sub

    Private Sub WeightLostFocus(sender As Object, e As EventArgs)

    End Sub

    Private Function ValidateWeight(pWeightBox As TextBox) As Boolean

        Dim Result As Boolean = False

        Try
            Dim w As Single
            ' CInt rounds a decimal entry and throws on empty or non-numeric text, which lands in
            ' the Catch as invalid; "20" passes, "21" and "-1" fail the range check below.
            w = CInt(pWeightBox.Text)
            Result = True
            If w > 20 Or w < 0 Then
                Result = False
            End If

        Catch ex As Exception
            Result = False
        End Try

        Return Result

    End Function
   
    Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
        ' A failed validation leaves the window open with focus on the offending box.
        If SaveAll() Then Close()
    End Sub

    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click

        ' IsChanges(False) checks for edits without moving the baseline. Close runs unless a
        ' requested save fails.
        If IsChanges(False) Then
            If MessageBox.Show(mTexts.Txt(mTexts.eTxt.DiaSaveChanges), mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype), MessageBoxButton.YesNo) = MessageBoxResult.Yes AndAlso Not SaveAll() Then Exit Sub
        End If

        Close()

    End Sub

    Private Function SaveAll() As Boolean

        Dim Eintrag As Grid
        Dim PlanetItm As PlanetItem
        Dim wS As Integer
        Dim wH As Integer

        ' Validation stops at the first invalid box; rows before it have already been handed to
        ' GewSet, but Commit is not reached.
        For i = 0 To StackPanelPlaneten.Children.Count - 1
            Eintrag = DirectCast(StackPanelPlaneten.Children(i), Grid)
            PlanetItm = DirectCast(Eintrag.Tag, PlanetItem)

            If PlanetItm.WeightSign IsNot Nothing Then
                If Not ValidateWeight(PlanetItm.WeightSign) Then

                    MessageBox.Show(mTexts.Txt(mTexts.eTxt.ErrInvalidValueWeight) + " 0 .. 20", mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype))

                    ' Child index 1 is the sign box and index 2 the house box, matching the order
                    ' they were added in ReadPlanets.
                    With DirectCast(Eintrag.Children(1), TextBox)
                        .Focus()
                        .SelectAll()
                    End With
                    Return False
                Else
                    wS = CInt(PlanetItm.WeightSign.Text)
                End If
            End If

            If PlanetItm.WeightHouse IsNot Nothing Then
                If Not ValidateWeight(PlanetItm.WeightHouse) Then

                    MessageBox.Show(mTexts.Txt(mTexts.eTxt.ErrInvalidValueWeight) + " 0 .. 20", mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype))

                    With DirectCast(Eintrag.Children(2), TextBox)
                        .Focus()
                        .SelectAll()
                    End With
                    Return False
                Else
                    wH = CInt(PlanetItm.WeightHouse.Text)
                End If
            End If

            mGewichtung.GewSet(mGewichtung.eGewTyp.PlanetImZeichen, PlanetItm.PlanetID, wS)
            mGewichtung.GewSet(mGewichtung.eGewTyp.PlanetImHaus, PlanetItm.PlanetID, wH)
        Next

        mGewichtung.Commit(False)

        ' The saved values become the new baseline, so a later Cancel sees no changes.
        IsChanges(True)

        RaiseEvent RedrawAll()

        Return True

    End Function

    Private Function IsChanges(ByVal pReset As Boolean) As Boolean

        Dim PlanetItm As PlanetItem
        Dim temp As Double
        Dim Result As Double = 0
        Dim Changes As Boolean = False

        ' temp is not cleared between rows, so each row adds the running total of all rows so far
        ' to Result; e.g. rows contributing 100 and 50 add 100 and then 150.
        For i = 0 To StackPanelPlaneten.Children.Count - 1
            PlanetItm = DirectCast(DirectCast(StackPanelPlaneten.Children(i), Grid).Tag, PlanetItem)

            If Not ValidateWeight(PlanetItm.WeightSign) Then
                ' An invalid box still moves the checksum, by a negative term tied to the object
                ' ID; e.g. an invalid sign box for PlanetID 2 adds -20.
                temp += -1 * PlanetItm.PlanetID * 10
            Else
                ' Valid values are weighted by 10 for sign and 100 for house, times the ID; e.g.
                ' PlanetID 2 with sign 5 and house 3 adds 100 + 600 = 700.
                temp += (CInt(PlanetItm.WeightSign.Text) * 10 * PlanetItm.PlanetID)
            End If

            If Not ValidateWeight(PlanetItm.WeightHouse) Then
                temp += -1 * PlanetItm.PlanetID * 100
            Else
                temp += (CInt(PlanetItm.WeightHouse.Text) * 100 * PlanetItm.PlanetID)
            End If

            Result += temp
        Next

        ' Any difference from the baseline counts as a change, including edits that were later
        ' typed back to the original values but still shift the checksum.
        If Result <> _ChangesHash Then Changes = True

        If pReset Then _ChangesHash = Result
        Return Changes

    End Function

    Private Sub comRestore_Click(sender As Object, e As RoutedEventArgs) Handles comRestore.Click
        If MessageBox.Show(mTexts.Txt(mTexts.eTxt.DiaRestoreStandardvalues), mTexts.Txt(mTexts.eTxt.HeadRestoreDefaults), MessageBoxButton.YesNo) = MessageBoxResult.No Then _
            Exit Sub
        ' ReadPlanets then rebuilds the rows from the defaults and resets the change baseline, so
        ' Cancel afterwards sees no edits.
        mGewichtung.GewSetDefault()
        ReadPlanets()
    End Sub

    Private Sub Me_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' F1 opens the help topic for this dialog.
        If e.Key = Input.Key.F1 Then
            mHelpProvider.HelpCall("20110")
        End If
    End Sub

End Class
