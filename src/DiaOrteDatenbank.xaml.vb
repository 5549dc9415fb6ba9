' Lets the user pick a place from the location database, filtered by country, and also create,
' edit, delete or search places. The constructor stores the starting country and place ID. Once
' the window has rendered, the country combo and place list are filled, and each later action
' (country change, find, reset, edit, new, delete, map dialog) rebuilds the list through
' FillOrteListLand or FillOrteList. Every list row is a Grid whose Tag carries an OrtItemLocal
' with the place ID, country code and name label, which selection, typing and the buttons read
' back. OK copies the chosen country and place into the public fields and sets Changes before
' closing, while Close leaves Changes False.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class DiaOrteDatenbank
    ''' <summary>
    ''' While False, ComboLand_SelectionChanged does nothing, so filling the combo in
    ''' ContentRendered does not trigger a list reload before the wanted place is selected.
    ''' </summary>
    Private UpdateOrtelist As Boolean = False      'Flag obStraßenliste geupdated werden soÄ
    ''' <summary>
    ''' The starting country on entry and the chosen country after OK. comOrtFindreset also reloads
    ''' from this field rather than from the combo.
    ''' </summary>
    Public SelectedCountryCode As String    'Land welches gefunden wurde zurückgeben
    ''' <summary>
    ''' The place ID to preselect on entry and the chosen place after OK. Zero means no particular
    ''' place, so the first row gets selected.
    ''' </summary>
    Public SelectedOrtID As Integer      'Ort welches gefunden wurde zurückgeben
    ''' <summary>
    ''' Set to True only by comOK_Click, so it tells whether the window was confirmed or just
    ''' closed.
    ''' </summary>
    Public Changes As Boolean

    Public Sub New(ByVal pSelectedCountryCode As String, ByVal pSelectedOrt As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        '' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Window1.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundSidebar) '  Systemeinstellung

        ' InitLanguage needs the controls created by InitializeComponent, so it must follow that
        ' call.
        InitLanguage()
        ' Only stored here. The lists are filled in ContentRendered.
        SelectedCountryCode = pSelectedCountryCode
        SelectedOrtID = pSelectedOrt
        Changes = False
    End Sub

    Private Sub DiaOrteDatenbank_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Me.Cursor = Cursors.Wait

        ' Suppress the SelectionChanged reload while the combo is filled, then re-enable it for
        ' user changes.
        UpdateOrtelist = False
        CountryFillCombo(ComboLand, SelectedCountryCode)
        UpdateOrtelist = True

        ' One explicit load selects the requested place, which a reload triggered by the combo
        ' (always with ID 0) would not do.
        FillOrteListLand(SelectedCountryCode, SelectedOrtID)

        Me.Cursor = Cursors.Arrow

    End Sub

    'OrtEditSub ========================================================================================================
    Private Sub comOrtEdit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comOrtEdit.Click
        Dim lRow As Grid
        Dim lCol As OrtItemLocal
        Dim dlg As DiaOrteDatenbankOrt

        lRow = ListBoxOrt.SelectedItem
        If lRow IsNot Nothing Then
            ' Tag holds the boxed structure, so this is a copy. Its label fields still refer to
            ' the row's live labels.
            lCol = CType(lRow.Tag, OrtItemLocal)
            ' Opens the place editor for the selected row's own ID and country, which can differ
            ' from the combo's country after a name search.
            dlg = New DiaOrteDatenbankOrt(lCol.OrtID, lCol.CountryCode)
            dlg.ShowDialog()

            If (dlg.Changed) Then
                ' Reloads the edited place's country and selects the ID the editor reports back.
                FillOrteListLand(lCol.CountryCode, dlg.SelectedOrtID)
            End If
        End If

    End Sub

    'FillOrteListLand ========================================================================================================
    Private Sub FillOrteListLand(ByVal pSelectedCountryCode As String, ByVal pSelectedOrt As Integer)
        Dim lOrtItemColl As New Collection(Of OrtItem)

        ' Fills the collection with the places of that country, which FillOrteList then turns into
        ' rows.
        LocationGetCountryCode(pSelectedCountryCode, lOrtItemColl)
        FillOrteList(lOrtItemColl, pSelectedOrt)
    End Sub

    'ComboLand_SelectionChanged ========================================================================================================
    Private Sub ComboLand_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboLand.SelectionChanged
        ' Skipped while the combo is being filled programmatically during ContentRendered.
        If UpdateOrtelist Then
            Dim lLandItem As New LandItem
            lLandItem = CType(ComboLand.SelectedItem, LandItem)
            If lLandItem IsNot Nothing Then
                Me.Cursor = Cursors.Wait
                ' A new country has no wanted place, so 0 selects the first row.
                FillOrteListLand(lLandItem.CountryCode, 0)
                Me.Cursor = Cursors.Arrow
            End If
        End If
    End Sub

    'ListBoxOrt_KeyDown ========================================================================================================
    Private Sub ListBoxOrt_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ListBoxOrt.KeyDown
        Dim ortFound As Boolean = False
        Dim a As String
        Dim r As Integer
        Dim lCol As OrtItemLocal

        ' Key names such as A give one letter. Longer names such as Down or D1 never equal a
        ' single character, so those keys change nothing here.
        a = e.Key.ToString()
        r = 0
        While (Not ortFound) And (r < ListBoxOrt.Items.Count)
            lCol = CType(CType(ListBoxOrt.Items.Item(r), Grid).Tag, OrtItemLocal)

            ' Case-insensitive test of the name's first character against the key, so pressing b
            ' selects the first row whose name starts with B or b.
            If (String.Compare(lCol.LabOrt.Content.ToString.Substring(0, 1), a, True) = 0) Then
                ortFound = True
                ListBoxOrt.SelectedIndex = r
            End If
            r = r + 1
        End While
        ' Scrolls to whatever is selected, whether or not a match was found.
        ListBoxOrt.ScrollIntoView(ListBoxOrt.SelectedItem)
    End Sub

    'TextBoxOrt_TextChanged ========================================================================================================
    Private Sub TextBoxOrt_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxOrt.TextChanged
        Dim ortFound As Boolean = False
        Dim lStr As String
        Dim r = 0

        Dim lCol As OrtItemLocal

        While (Not ortFound) And (r < ListBoxOrt.Items.Count)
            lCol = CType(CType(ListBoxOrt.Items.Item(r), Grid).Tag, OrtItemLocal)

            lStr = TextBoxOrt.Text
            ' Compares only as many leading characters as were typed (capped at the name length),
            ' using text comparison. With "Ber" typed, Berlin matches, but Be gives "Be" versus
            ' "Ber" and does not. Empty text matches the first row.
            If (StrComp(lCol.LabOrt.Content.ToString.Substring(0, Math.Min(TextBoxOrt.Text.Length, lCol.LabOrt.Content.ToString.Length)), lStr, CompareMethod.Text) = 0) Then
                ortFound = True
                ListBoxOrt.SelectedIndex = r
            End If
            r = r + 1

        End While
        ListBoxOrt.ScrollIntoView(ListBoxOrt.SelectedItem)

        ' The database search button needs at least two typed characters, so "B" leaves it
        ' disabled and "Be" enables it.
        If (TextBoxOrt.Text.Length >= 2) Then
            comOrtFind.IsEnabled = True
        Else
            comOrtFind.IsEnabled = False
        End If

    End Sub

    'comOrtFind_Click ========================================================================================================
    Private Sub comOrtFind_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comOrtFind.Click
        Dim lOrtItemColl As New Collection(Of OrtItem)

        ' Places whose name starts with the typed text replace the list; 0 selects the first row.
        locationFindName(TextBoxOrt.Text & "*", lOrtItemColl, False, "")
        FillOrteList(lOrtItemColl, 0)
        ListBoxOrt.ScrollIntoView(ListBoxOrt.SelectedItem)
    End Sub

    'FillOrteList ========================================================================================================
    Private Sub FillOrteList(ByVal pOrteColl As Collection(Of OrtItem), ByVal pSelectedOrt As Integer)
        Dim i As Integer
        Dim rowItem As Grid
        Dim lCol As OrtItemLocal
        Dim lLabOrt As Label
        Dim lLabCountry As Label
        Dim lLabAltName As Label
        Dim lColDef1 As ColumnDefinition
        Dim lColDef2 As ColumnDefinition
        Dim lColDef3 As ColumnDefinition
        Dim lSelectedIndex As Integer
        Dim lCountry As New LandItem


        ' Rows are rebuilt from scratch, so any previous selection is lost until it is set again
        ' below.
        ListBoxOrt.Items.Clear()

        For i = 0 To pOrteColl.Count - 1
            rowItem = New Grid
            lColDef1 = New ColumnDefinition
            lColDef2 = New ColumnDefinition
            lColDef3 = New ColumnDefinition
            ' The name and country columns each get the list's rendered width divided by 2.6, and
            ' the alternate name takes the rest. For example, 520 gives 200, 200 and the
            ' remainder.
            lColDef1.Width = New GridLength(ListBoxOrt.ActualWidth / 2.6)
            lColDef2.Width = New GridLength(ListBoxOrt.ActualWidth / 2.6)
            lColDef3.Width = New GridLength(40, GridUnitType.Star)
            rowItem.ColumnDefinitions.Add(lColDef1)
            rowItem.ColumnDefinitions.Add(lColDef2)
            rowItem.ColumnDefinitions.Add(lColDef3)

            lLabOrt = New Label
            lLabOrt.Width = ListBoxOrt.Width / 2
            lLabOrt.Content = pOrteColl(i).Name
            lLabOrt.HorizontalAlignment = Windows.HorizontalAlignment.Left
            lLabOrt.Padding = New Thickness(1, 1, 1, 1)
            rowItem.Children.Add(lLabOrt)
            Grid.SetColumn(lLabOrt, 0)

            ' lCountry is reused for every row and refilled with the country of the current place,
            ' whose name is shown in the second column.
            CountryGetCode(pOrteColl(i).CountryCode, lCountry)
            lLabCountry = New Label
            lLabCountry.Width = ListBoxOrt.ActualWidth - lLabOrt.ActualWidth
            lLabCountry.Content = lCountry.Name
            lLabCountry.HorizontalAlignment = Windows.HorizontalAlignment.Left
            lLabCountry.Padding = New Thickness(5, 1, 1, 1)
            lLabCountry.Margin = New Thickness(lLabOrt.ActualWidth, 0, 0, 0)
            rowItem.Children.Add(lLabCountry)
            Grid.SetColumn(lLabCountry, 1)

            lLabAltName = New Label
            lLabAltName.Width = ListBoxOrt.Width / 2
            lLabAltName.Content = pOrteColl(i).AltName
            lLabAltName.HorizontalAlignment = Windows.HorizontalAlignment.Left
            lLabAltName.Padding = New Thickness(5, 1, 1, 1)
            lLabAltName.FontStyle = FontStyles.Italic
            rowItem.Children.Add(lLabAltName)
            Grid.SetColumn(lLabAltName, 2)

            lCol = New OrtItemLocal
            lCol.OrtID = pOrteColl(i).OrtID
            lCol.CountryCode = pOrteColl(i).CountryCode
            lCol.LabOrt = lLabOrt
            lCol.LabCountry = lLabCountry
            ' Tag links the visual row back to its place ID and country for every handler that
            ' reads the selection.
            rowItem.Tag = lCol

            ListBoxOrt.Items.Add(rowItem)
            ' When an ID occurs more than once, the last matching row wins because the index is
            ' overwritten.
            If (pSelectedOrt = pOrteColl(i).OrtID) Then
                lSelectedIndex = ListBoxOrt.Items.IndexOf(rowItem)
            End If

        Next

        ' A nonzero index counts as True. No match and a match in row 0 both lead to index 0, so
        ' either way the first row is selected.
        If (lSelectedIndex) Then
            ListBoxOrt.SelectedIndex = lSelectedIndex
        Else
            ListBoxOrt.SelectedIndex = 0
        End If
        ListBoxOrt.ScrollIntoView(ListBoxOrt.SelectedItem)

    End Sub

    'comOrtNew_Click ========================================================================================================
    Private Sub comOrtNew_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comOrtNew.Click
        Dim lCountry As New LandItem
        Dim dlg As DiaOrteDatenbankOrt

        lCountry = CType(ComboLand.SelectedItem, LandItem)
        ' A new place needs a target country, so nothing happens without a combo selection.
        If lCountry Is Nothing Then Exit Sub

        ' ID 0 asks the editor for a new place in the combo's country.
        dlg = New DiaOrteDatenbankOrt(0, lCountry.CountryCode)
        dlg.ShowDialog()

        If (dlg.Changed) Then
            FillOrteListLand(lCountry.CountryCode, dlg.SelectedOrtID)
        End If
    End Sub

    'comOrtDelete_Click ========================================================================================================
    Private Sub comOrtDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comOrtDelete.Click
        Dim lCol As OrtItemLocal
        Dim lCountry As LandItem

        If ListBoxOrt.SelectedItem Is Nothing Then Exit Sub

        lCol = CType(CType(ListBoxOrt.SelectedItem, Grid).Tag, OrtItemLocal)
        ' Any answer other than No proceeds with the delete. The prompt appends the place name
        ' from the row's label.
        If (MessageBox.Show(Txt(eTxt.DiaDeleteOrt) & (lCol.LabOrt.Content), Txt(eTxt.DiaHeadOrtDetails), MessageBoxButton.YesNo) <> MessageBoxResult.No) Then
            Me.Cursor = Cursors.Wait
            ' Pumps pending window messages so the wait cursor shows before the delete runs.
            System.Windows.Forms.Application.DoEvents()
            locationDeleteID(lCol.OrtID, True)
            Me.Cursor = Cursors.Arrow

            ' The name is still read from the row's label, which outlives the deleted database
            ' entry.
            MessageBox.Show(Txt(eTxt.DiaOrtDeleted) & (lCol.LabOrt.Content), Txt(eTxt.DiaHeadOrtDetails))
            lCountry = New LandItem
            If Not (ComboLand.SelectedItem Is Nothing) Then
                lCountry = CType(ComboLand.SelectedItem, LandItem)
                ' Reloads the combo's country and selects the first row.
                FillOrteListLand(lCountry.CountryCode, 0)
            End If
        End If
    End Sub

    'comClose_Click ========================================================================================================
    Private Sub comClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comClose.Click
        Close()
    End Sub

    'comOK_Click ========================================================================================================
    Private Sub comOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comOK.Click
        Dim lCountry As New LandItem
        Dim lListbox As Grid
        Dim lCol As OrtItemLocal


        lCountry = CType(ComboLand.SelectedItem, LandItem)
        If lCountry IsNot Nothing Then
            ' The combo's country applies only when no row is selected, because a selected row
            ' overrides it below.
            SelectedCountryCode = lCountry.CountryCode
        End If

        lListbox = ListBoxOrt.SelectedItem
        If lListbox IsNot Nothing Then
            lCol = CType(lListbox.Tag, OrtItemLocal)
            SelectedOrtID = lCol.OrtID
            SelectedCountryCode = lCol.CountryCode
        End If
        ' Set even when no row was selected, in which case SelectedOrtID keeps its previous value.
        Changes = True

        Close()
    End Sub

    'comOrtFindreset_Click ========================================================================================================
    Private Sub comOrtFindreset_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comOrtFindreset.Click
        Me.Cursor = Cursors.Wait
        ' Uses the stored SelectedCountryCode, not the combo's current choice, and selects the
        ' first row.
        FillOrteListLand(SelectedCountryCode, 0)
        Me.Cursor = Cursors.Arrow
    End Sub


    'sndHelp ============================================================================================
    Private Sub Me_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' KeyDown bubbles from child controls, so F1 also opens help while the list or text box
        ' has focus.
        If e.Key = Windows.Input.Key.F1 Then
            HelpCall("40000")
        End If
    End Sub


    'comGoogleMaps_Click ========================================================================================================
    Private Sub comGoogleMaps_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comGoogleMaps.Click
        Dim dlg As DiaGMap

        dlg = New DiaGMap()
        dlg.ShowDialog()

        ' Only a confirmed map dialog replaces the selection.
        If (dlg.Changes) Then
            SelectedCountryCode = dlg.SelectedCountryCode
            SelectedOrtID = dlg.SelectedOrtID
            ' UpdateOrtelist is True here, so a combo selection change may reload the list with ID
            ' 0. The next line then reloads it with the chosen place.
            CountryFillCombo(ComboLand, SelectedCountryCode)
            FillOrteListLand(SelectedCountryCode, SelectedOrtID)

        End If


    End Sub

#Region "Language"
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'InitLanguage ==========================================================================================
    Private Sub InitLanguage()

        ' Every caption and tooltip comes from the Txt lookup so the dialog follows the active
        ' language.
        Me.Title = Txt(eTxt.Head_LocationDB)
        labLand.Content = Txt(eTxt.DiaCountry)
        labOrt.Content = Txt(eTxt.DiaPlace)

        comOrtFind.ToolTip = Txt(eTxt.DiaLocationFind_Tooltip)
        comOrtFindreset.ToolTip = Txt(eTxt.DiaLocationFindReset_Tooltip)
        comOrtDelete.ToolTip = Txt(eTxt.DiaLocationDelete_Tooltip)
        comOrtNew.ToolTip = Txt(eTxt.DiaLocationNew_Tooltip)
        comOrtEdit.ToolTip = Txt(eTxt.DiaLocationEdit_Tooltip)
        comGoogleMaps.ToolTip = Txt(eTxt.DiaGoogleMaps_Tooltip)

        comClose.Content = Txt(eTxt.DiaClose)
        comOK.Content = Txt(eTxt.DiaOK)

    End Sub


#End Region


#Region "local Types"
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'OrtItem ==========================================================================================
    Private Structure OrtItemLocal
        ''' <summary>
        ''' Long, although the selection fields are Integer. comOK_Click converts it when assigning.
        ''' </summary>
        Dim OrtID As Long
        Dim CountryCode As String
        ''' <summary>
        ''' Keeps the name label so key and text search can read the displayed name directly.
        ''' </summary>
        Dim LabOrt As Label
        Dim LabCountry As Label
    End Structure

#End Region

End Class
