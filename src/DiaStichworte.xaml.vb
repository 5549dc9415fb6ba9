' Lets the user manage a global keyword list and assign keywords to one horoscope, or, when no
' horoscope is given, only edit the list. The constructor sets up the horoscope-dependent
' controls, and ContentRendered then builds two stack panels: all keywords on the left, assigned
' ones on the right. Each row is a Grid whose Tag is its Label; the Label's Tag holds the keyword
' ID. Clicking a left row stores a relation and adds a right row. A right row's "X" deletes that
' relation, and a left row's "X" deletes the keyword itself and rebuilds both panels.
Imports System.Windows
Imports System.Windows.Controls

Public Class DiaStichworte			'Stichworte beim Horoskop setzen
    ''' <summary>
    ''' Stays Nothing in keyword-only mode, and most handlers check for that before using it.
    ''' </summary>
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' Any checkbox Click that arrives before the constructor finishes is ignored, so loading
    ''' stored values never writes them back.
    ''' </summary>
    Private _Init As Boolean
    '===============================================================================================================
    Sub New(pHoroskop As clHoroskop)
        Me.InitializeComponent()
        ' Runs before the branch below, so captions are set even in keyword-only mode.
        Me.InitLanguage()

        _Init = False
        _Horoskop = pHoroskop

        If _Horoskop Is Nothing Then
            ' With no horoscope the window shrinks to the keyword group plus margins; for example,
            ' a left margin of 10 and a group width of 300 give 370. The settings tab and both
            ' checkboxes are switched off.
            Me.Width = GroupStichworte.Margin.Left * 7 + GroupStichworte.Width
            chkGeburtstagskalender.IsChecked = False
            chkGeburtstagskalender.IsEnabled = False
            TabItemSettings.Visibility = Visibility.Hidden
            chkdoSync.IsEnabled = False
            chkdoSync.IsChecked = False
        Else
            LabelHoroskopName.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType) & ": " & _Horoskop.FirstName & " " & _Horoskop.LastName
            ScrollViewerSelection.Background = New System.Windows.Media.SolidColorBrush(mGrafikConf.ColorMainBackground)

            ' The birthday-calendar and sync options only apply to a Radix horoscope; other types
            ' show both unchecked and disabled.
            If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Radix Then
                chkGeburtstagskalender.IsEnabled = True
                ' Reads the stored flag for this person and uses True when none has been saved.
                chkGeburtstagskalender.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, pHoroskop.PersonID, 0, mParameter.eParameterID.ParIDHor_InGeburtstagskalenderAufnehmen, True)
            Else
                chkGeburtstagskalender.IsChecked = False
                chkGeburtstagskalender.IsEnabled = False
            End If
            If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Radix Then
                chkdoSync.IsEnabled = True
                chkdoSync.IsChecked = pHoroskop.doSync
            Else
                chkdoSync.IsEnabled = False
                chkdoSync.IsChecked = False
            End If
        End If
        Window1.Background = New System.Windows.Media.SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)
        ScrollViewerStichworte.Background = New System.Windows.Media.SolidColorBrush(mGrafikConf.ColorMainBackground)
        _Init = True
    End Sub
    '===============================================================================================================
    Private Sub DiaStichworte_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        Me.Cursor = Input.Cursors.Wait
        ' The full list must be built first, because FillSelectedList takes keyword names from the
        ' rows of StackPanelStichworte.
        FillStichwortList()
        If _Horoskop IsNot Nothing Then FillSelectedList()
        Me.Cursor = Input.Cursors.Arrow
    End Sub
    '===============================================================================================================
    Private Sub TextBoxStichwort_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxStichwort.TextChanged
        Dim pWaitCursor As Boolean = False
    End Sub
    '===============================================================================================================
    Private Sub comStichwortNew_Click(sender As Object, e As RoutedEventArgs) Handles comStichwortNew.Click
        Dim pGrid As Grid
        Dim pLabel As Label


        ' Keywords shorter than three characters are rejected, and focus returns to the text box
        ' so the user can correct the entry.
        If TextBoxStichwort.Text.Length < 3 Then
            System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgKeywordLength), mTexts.Txt(mTexts.eTxt.MsgAddKeyword))
            TextBoxStichwort.Focus()
            Exit Sub
        End If

        'avoid doubles
        For i As Integer = 0 To StackPanelStichworte.Children.Count - 1
            pGrid = StackPanelStichworte.Children(i)
            pLabel = pGrid.Tag
            If CStr(pLabel.Content) = TextBoxStichwort.Text Then Exit Sub
        Next

        ' On failure a message appears, but the list is still rebuilt from the store.
        If mNote.StichwortWrite(0, TextBoxStichwort.Text) = False Then
            MessageBox.Show("Error creating Keyword", mTexts.Txt(mTexts.eTxt.MsgAddKeyword))
        End If
        FillStichwortList()
    End Sub
    '===============================================================================================================
    Private Sub comClose_Click(sender As Object, e As RoutedEventArgs) Handles comClose.Click
        Me.Close()
    End Sub
    '===============================================================================================================
    Private Sub Me_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.F1 Then mHelpProvider.HelpCall("20200")
    End Sub
    '===============================================================================================================
    Private Sub FillStichwortList()
        Dim pList As List(Of mNote.clStichwortElement) = New List(Of mNote.clStichwortElement)

        ' Clearing and recreating every row is how all edits show up; the rows are never patched
        ' in place.
        StackPanelStichworte.Children.Clear()

        If mNote.StichworteGetAll(pList) Then
            For i As Integer = 0 To pList.Count - 1
                Dim pLabel As Label = New Label
                Dim pButton As Button = New Button
                Dim pGrid As Grid = New Grid

                'Grid anlegen
                pLabel.Content = pList(i).StichwortText
                pLabel.HorizontalAlignment = HorizontalAlignment.Left
                ' The label keeps the keyword ID and the Grid keeps the label, so a handler on the
                ' Grid reaches the ID via sender.Tag.Tag.
                pLabel.Tag = pList(i).StichwortID
                pGrid.Children.Add(pLabel)
                pButton.Content = "X"
                pButton.Name = "RemoveStichwort"
                pButton.ToolTip = mTexts.Txt(mTexts.eTxt.KeywordDelete)
                pButton.HorizontalAlignment = HorizontalAlignment.Right
                pButton.Tag = pList(i).StichwortID
                pGrid.Tag = pLabel
                pGrid.Children.Add(pButton)
                StackPanelStichworte.Children.Add(pGrid)

                'Events
                AddHandler pButton.Click, AddressOf DeleteStichwort_Click
                AddHandler pGrid.MouseEnter, AddressOf StichwortListHighlightOn
                AddHandler pGrid.MouseLeave, AddressOf StichwortListHighlightOff
                ' Clicking anywhere on the row assigns the keyword (StichwortClick), while the
                ' button's own click deletes the keyword.
                AddHandler pGrid.MouseDown, AddressOf StichwortClick
            Next i
        End If
    End Sub
    '===============================================================================================================
    Private Sub FillSelectedList()
        Dim pSelected As Microsoft.VisualBasic.Collection = New Collection
        Dim pLabel As Label
        Dim pJ As Integer

        If _Horoskop Is Nothing Then Exit Sub

        StackPanelSelection.Children.Clear()
        ' Loads only keyword-type relations for this person, and runs the loop only when the call
        ' reports more than zero.
        If mDBServiceHoroskop.GetPPRelation(_Horoskop.PersonID, pSelected, True, False, mPPRelation.eRefHoroskopType.ToStichwort) > 0 Then
            ' The VB Collection is 1-based, so the loop runs from 1 to Count.
            For pI As Integer = 1 To pSelected.Count
                Dim pRelation As mPPRelation.DBHoroskopPPRelation = pSelected(pI)
                For pJ = 0 To StackPanelStichworte.Children.Count - 1
                    pLabel = CType(CType(StackPanelStichworte.Children(pJ), Grid).Tag, Label)
                    ' A relation's ToPersonID holds the keyword ID that StichwortClick wrote. A
                    ' relation whose keyword no longer appears in the left panel gets no row.
                    If pRelation.ToPersonID = pLabel.Tag Then
                        AddToList(CStr(pLabel.Content), CInt(pLabel.Tag))
                        ' Setting the counter to Count ends the inner loop after the first match,
                        ' because Next then moves it past the upper bound.
                        pJ = StackPanelStichworte.Children.Count
                    End If
                Next pJ
            Next pI
        End If
    End Sub
    '===============================================================================================================
    Private Sub StichwortListHighlightOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pGrid As Grid
        pGrid = CType(sender, Grid)
        pGrid.Background = Media.Brushes.Wheat
    End Sub
    '===============================================================================================================
    Private Sub StichwortListHighlightOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim pGrid As Grid
        pGrid = CType(sender, Grid)
        ' Late-bound Parent access; a row already taken out of its panel has no parent, so there
        ' is no background to restore.
        If sender.parent Is Nothing Then Return
        ' Restores the row to its panel's background rather than a fixed colour.
        pGrid.Background = sender.parent.Background
    End Sub
    '===============================================================================================================
    Private Sub StichwortClick(sender As Object, e As RoutedEventArgs)
        Dim pLabel As Label


        If _Horoskop Is Nothing Then Exit Sub
        For pI As Integer = 0 To StackPanelSelection.Children.Count - 1
            pLabel = CType(CType(StackPanelSelection.Children(pI), Grid).Tag, Label)
            ' The sender is the row Grid, so sender.tag.tag is the keyword ID; if a right-hand row
            ' already has that ID, nothing is written.
            If pLabel.Tag = sender.tag.tag Then Exit Sub
        Next

        ' A non-zero result is treated as failure and stops before a row is added, so the panel
        ' only shows relations that were stored.
        If mDBServiceHoroskop.PPRelationWrite(mPPRelation.eRefHoroskopType.ToStichwort, _Horoskop.PersonID, CInt(sender.tag.tag), False) <> 0 Then
            MessageBox.Show("Error assigning to horoscope", "DiaMappe.Click")
            Exit Sub
        End If
        AddToList(sender.tag.content, CInt(sender.tag.Tag))
    End Sub
    '===============================================================================================================
    Private Sub AddToList(pName As String, pStichwortID As Integer)
        Dim pLabel As Label = New Label
        Dim pButton As Button = New Button
        Dim pGrid As Grid = New Grid

        'Grid anlegen
        pLabel.Content = pName
        pLabel.HorizontalAlignment = HorizontalAlignment.Left
        pLabel.Tag = pStichwortID
        pGrid.Children.Add(pLabel)
        pButton.Content = "X"
        pButton.Name = "RemoveSelection"
        pButton.ToolTip = mTexts.Txt(mTexts.eTxt.KeywordRemove)
        pButton.HorizontalAlignment = HorizontalAlignment.Right
        pButton.Tag = pStichwortID
        pGrid.Tag = pLabel
        pGrid.Children.Add(pButton)
        StackPanelSelection.Children.Add(pGrid)

        'Events
        AddHandler pButton.Click, AddressOf RemoveSelection_Click
    End Sub
    '===============================================================================================================
    Private Sub RemoveSelection_Click(sender As Object, e As RoutedEventArgs)
        Dim pTag As Integer = sender.tag
        ' The row is removed from the panel before the stored relation is deleted, whatever that
        ' call returns.
        StackPanelSelection.Children.Remove(sender.parent)
        If _Horoskop IsNot Nothing Then Call mDBServiceHoroskop.PPRelationDelete(_Horoskop.PersonID, pTag, 4, True)
    End Sub
    '===============================================================================================================
    Private Sub DeleteStichwort_Click(sender As Object, e As RoutedEventArgs)
        Dim pAnswer As MessageBoxResult
        Dim pTxt As String


        pTxt = mTexts.Txt(mTexts.eTxt.MsgKeywordDelete1) & vbNewLine & mTexts.Txt(mTexts.eTxt.MsgKeywordDelete2)
        pAnswer = System.Windows.MessageBox.Show(pTxt, mTexts.Txt(mTexts.eTxt.KeywordDelete), MessageBoxButton.YesNo)
        ' Any answer other than No, including closing the box, goes ahead with the deletion.
        If pAnswer = MessageBoxResult.No Then Exit Sub

        StackPanelStichworte.Children.Remove(sender.parent)
        Call mNote.StichwortDelete(CInt(sender.tag))
        ' Both panels are rebuilt, so a deleted keyword also disappears from the assigned list,
        ' since FillSelectedList only adds keywords still in the left panel.
        FillStichwortList()
        FillSelectedList()
    End Sub
    '===============================================================================================================
    Private Sub chkGeburtstagskalender_Click(sender As Object, e As RoutedEventArgs) Handles chkGeburtstagskalender.Click
        Dim pFlag As Boolean


        If _Init = False Then Exit Sub
        pFlag = CBool(chkGeburtstagskalender.IsChecked)
        ' Saved right away on each click; there is no separate save step.
        Call mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, _Horoskop.PersonID, 0, mParameter.eParameterID.ParIDHor_InGeburtstagskalenderAufnehmen, pFlag, True)
    End Sub
    '===============================================================================================================
    Private Sub chkdoSync_Click(sender As Object, e As RoutedEventArgs) Handles chkdoSync.Click
        If _Init = False Then Return
        ' Updates the in-memory horoscope and the stored flag together, so both hold the same
        ' value.
        _Horoskop.doSync = chkdoSync.IsChecked
        mDBServiceHoroskop.setDoSync(_Horoskop.PersonID, chkdoSync.IsChecked, False)
    End Sub
    '===============================================================================================================
    Private Sub InitLanguage()
        ' Any exception is swallowed, so a failure leaves the remaining captions at their XAML
        ' defaults.
        Try
            'texts
            Me.Title = mTexts.Txt(mTexts.eTxt.Head_HoroscopeSettings)

            'tabitem
            Me.TabItemStichworte.Header = mTexts.Txt(mTexts.eTxt.Keywords)
            labKeywordList.Content = mTexts.Txt(mTexts.eTxt.KeywordList)
            comStichwortNew.ToolTip = mTexts.Txt(mTexts.eTxt.AddNewKeyword_Tooltip)
            labKeywordsSelected.Content = mTexts.Txt(mTexts.eTxt.KeywordsSelected)           'Label zugewiesene

            Me.TabItemSettings.Header = mTexts.Txt(mTexts.eTxt.DiaSettings)
            chkGeburtstagskalender.Content = mTexts.Txt(mTexts.eTxt.DiaAddBirthdaycalendar)  'Checkbox in Birthdaycalendar aufnhemen
            chkdoSync.Content = mTexts.Txt(mTexts.eTxt.IncludeInSync)                        'Checkbox in Synchronisation aufnehmen

            'button
            Me.comClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)                           'comClose

        Catch ex As Exception
        End Try

    End Sub
End Class
