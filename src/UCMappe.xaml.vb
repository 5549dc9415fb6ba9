' Shows the stored folders as a clickable list and, for the selected folder, the horoscopes
' assigned to it, with actions to create, rename and delete folders and to add or remove
' horoscopes. LoadDataMappe builds one label per folder with the folder ID in Tag. A click stores
' that label in _lastMappe and fills the content panel through LoadHoroskope and AddToList.
' Folder-scoped actions read the folder ID from _lastMappe and return early when it is Nothing.
' Most changes raise selectionChanged so listeners can refresh.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports Aquarius3.mDBServiceHoroskop
Imports Aquarius3.mFolder

Public Class UCMappe
    ''' <summary>
    ''' The folder label currently highlighted. Its Tag holds the folder ID used by every
    ''' folder-scoped action, and Nothing means no folder is selected.
    ''' </summary>
    Private _lastMappe As Label

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Me.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)
        StackPanelSelection.Background = New SolidColorBrush(mGrafikConf.ColorMainBackground)
        ' The folder list shares the content panel's brush, so MappeKlick can un-highlight a label
        ' by copying its parent panel's background back onto it.
        StackPanelMappe.Background = StackPanelSelection.Background

        Call InitLanguage()

        ' The list is filled once at construction, and no folder counts as selected until the user
        ' clicks one.
        LoadDataMappe("")
    End Sub
    ''' <summary>
    ''' Clears the panel before adding labels, so calling this again after a create, rename or
    ''' delete does not duplicate entries.
    ''' </summary>
    Private Sub LoadDataMappe(ByVal pSelectedName As String)

        Dim aMappeCol As New Collection(Of mFolder.FolderItem)

        Call mFolder.folderGetAll(aMappeCol)


        StackPanelMappe.Children.Clear()

        For Each mappe As mFolder.FolderItem In aMappeCol
            Dim aLabelMappe As New Label
            aLabelMappe.Padding = New Thickness(2, 2, 2, 2)
            aLabelMappe.Content = mappe.FolderName
            ' The folder ID kept in Tag is what LoadHoroskope, comDelete, comEdit and the add and
            ' remove actions read back from _lastMappe.
            aLabelMappe.Tag = mappe.FolderID

            StackPanelMappe.Children.Add(aLabelMappe)

            AddHandler aLabelMappe.MouseDown, AddressOf MappeKlick

            If mappe.FolderName = pSelectedName Then
            End If
        Next

    End Sub

    ''' <summary>
    ''' Highlights the clicked label in blue with white text, restores the previous label's colours,
    ''' remembers the new label and reloads its contents.
    ''' </summary>
    Private Sub MappeKlick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        sender.Background = Brushes.Blue
        sender.foreground = Brushes.White

        ' The identity check stops a repeated click on the same folder from undoing the highlight
        ' it just applied. In that case only the contents are reloaded.
        If _lastMappe IsNot Nothing AndAlso _lastMappe IsNot sender Then
            _lastMappe.Background = sender.parent.background
            _lastMappe.Foreground = Brushes.Black

        End If

        _lastMappe = sender

        Call LoadHoroskope()
    End Sub


    ''' <summary>
    ''' Gets the person IDs linked to the selected folder and loads each horoscope, listing only
    ''' those not marked as deleted. An ID that fails to load shows a message, and the loop goes on.
    ''' One Horoskop instance is reused for every load.
    ''' </summary>
    Private Sub LoadHoroskope()
        Dim aHoroskopListe As New Collection(Of Integer)
        Dim Horoskop As New mDBServiceHoroskop.DBHoroskopPersonItem

        If _lastMappe IsNot Nothing Then
            Dim aFolderID As Integer = _lastMappe.Tag
            StackPanelSelection.Children.Clear()

            mDBServiceHoroskop.FolderGetPersonID(aFolderID, aHoroskopListe, False)

            For i As Integer = 0 To aHoroskopListe.Count - 1

                If mDBServiceHoroskop.serviceLoadHoroscope(aHoroskopListe(i), Horoskop) Then
                    If Not Horoskop.isDeleted Then
                        Call AddToList(mDBServiceHoroskop.PersonItemString(Horoskop, False), Horoskop.PersonId)
                    End If
                Else
                    MessageBox.Show("Horoskop not found? PersonID: " & aHoroskopListe(i), "UCDBPanel.TreeNodeExpand")
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Adds one row: a Grid with the name on the left and a trash button on the right. The Grid's
    ''' Tag holds the person ID that AddHoroskop2oMappe checks for duplicates. The button's Tag
    ''' holds the person ID that RemoveSelection_Click uses.
    ''' </summary>
    Private Sub AddToList(ByVal pName As String, ByVal pID As Integer)
        Dim aLabel As New Label
        Dim aButton As New Button
        Dim DockPanelAll As New Grid

        Dim ImageDelete As New Image
        Dim IconDelete As New BitmapImage()
        IconDelete.BeginInit()
        IconDelete.UriSource = New Uri("Images\Trash.gif", UriKind.Relative)
        IconDelete.EndInit()
        ImageDelete.Source = IconDelete

        aLabel.Content = pName
        aLabel.HorizontalAlignment = HorizontalAlignment.Left

        DockPanelAll.Children.Add(aLabel)

        aButton.Content = ImageDelete
        aButton.Name = "RemoveSelection"
        aButton.HorizontalAlignment = HorizontalAlignment.Right
        aButton.VerticalAlignment = VerticalAlignment.Top
        aButton.Height = 22
        aButton.Tag = pID
        aButton.ToolTip = mTexts.Txt(mTexts.eTxt.DiaFolderRemove)

        DockPanelAll.Tag = pID
        DockPanelAll.Children.Add(aButton)
        StackPanelSelection.Children.Add(DockPanelAll)

        AddHandler aButton.Click, AddressOf RemoveSelection_Click
    End Sub

    ''' <summary>
    ''' Deletes the link between the person in the button's Tag and the selected folder. It then
    ''' removes the button's parent Grid, which is the whole row.
    ''' </summary>
    Private Sub RemoveSelection_Click(sender As Object, e As RoutedEventArgs)

        If _lastMappe IsNot Nothing Then
            mDBServiceHoroskop.PPRelationDelete(sender.tag, _lastMappe.Tag, 2, True)
            StackPanelSelection.Children.Remove(sender.parent)

            RaiseEvent selectionChanged()
        End If

    End Sub



    ''' <summary>
    ''' Nothing changes unless a folder is selected and the user confirms. If folderDeleteID fails,
    ''' the method stops before any relation is touched.
    ''' </summary>
    Private Sub comDelete_Click(sender As Object, e As RoutedEventArgs) Handles comDelete.Click

        If _lastMappe Is Nothing Then
            Exit Sub
        End If

        Dim result As MessageBoxResult = MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgFolderDelete) + " " + _lastMappe.Content, mTexts.Txt(mTexts.eTxt.DiaFolderDelete_Tooltip), System.Windows.MessageBoxButton.YesNo)
        If result = MessageBoxResult.No Then
            Exit Sub
        End If

        Dim aMappeID As Integer
        aMappeID = _lastMappe.Tag

        If mFolder.folderDeleteID(aMappeID, True) = False Then
            MessageBox.Show("Error deleting folder", "Delete folder")
            Exit Sub
        End If

        mDBServiceHoroskop.PPRelationDelete(-1, aMappeID, 2, True)

        ' The deleted label no longer exists, so the list is rebuilt, the contents are cleared and
        ' the selection is reset.
        LoadDataMappe("")
        StackPanelSelection.Children.Clear()
        _lastMappe = Nothing

        RaiseEvent selectionChanged()

    End Sub

    ''' <summary>
    ''' Opens the dialog with an empty name and ID 0. The list is rebuilt and the event raised
    ''' whatever the dialog did.
    ''' </summary>
    Private Sub comNew_Click(sender As Object, e As RoutedEventArgs) Handles comNew.Click
        Dim aMappeNeu As New DiaMappeNeu("", 0)

        aMappeNeu.ShowDialog()

        LoadDataMappe(aMappeNeu.ResultNewName)

        RaiseEvent selectionChanged()

    End Sub

    Private Sub comEdit_Click(sender As Object, e As RoutedEventArgs) Handles comEdit.Click

        If _lastMappe Is Nothing Then
            Exit Sub
        End If

        ' The same dialog is used for renaming, given the current name and folder ID.
        Dim aMappeEditieren As New DiaMappeNeu(_lastMappe.Content, _lastMappe.Tag)

        aMappeEditieren.ShowDialog()
        LoadDataMappe(aMappeEditieren.ResultNewName)

        RaiseEvent selectionChanged()

    End Sub

    ''' <summary>
    ''' Needs a selected folder. Duplicates are found only by scanning the visible rows' Tags. The
    ''' event is raised after a failed relation write too, but not when the horoscope is already
    ''' listed.
    ''' </summary>
    Public Sub AddHoroskop2oMappe(ByVal pPersonID As Integer)

        If _lastMappe Is Nothing Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgFolderSelect), mTexts.Txt(mTexts.eTxt.MsgFolderAdd))
            Return
        End If

        Dim ueber As Boolean

        For i As Integer = 0 To StackPanelSelection.Children.Count - 1
            Dim aGrid As Grid
            ' Every child is expected to be a Grid created by AddToList.
            aGrid = StackPanelSelection.Children(i)
            If aGrid.Tag = pPersonID Then
                ueber = True
                Exit For
            End If
        Next

        If ueber = False Then

            Dim Horoskop As mDBServiceHoroskop.DBHoroskopPersonItem
            If Not mDBServiceHoroskop.serviceLoadHoroscope(pPersonID, Horoskop) Then
                MessageBox.Show("Horoscop not found? PersonID: " & pPersonID, "DiaMappe.Click")
                Exit Sub
            End If

            If mDBServiceHoroskop.PPRelationWrite(mPPRelation.eRefHoroskopType.ToFolder, pPersonID, _lastMappe.Tag, False) <> 0 Then
                MessageBox.Show("Error assigning of horoscope to folder", "DiaMappe.Click")
            Else
                Call AddToList(mDBServiceHoroskop.PersonItemString(Horoskop, False), Horoskop.PersonId)
            End If

            RaiseEvent selectionChanged()
        End If


    End Sub
    ''' <summary>
    ''' Fills headers and tooltips from mTexts. The constructor calls it, and it can be called again
    ''' within the assembly.
    ''' </summary>
    Friend Sub InitLanguage()
        comClose.ToolTip = mTexts.Txt(mTexts.eTxt.DiaClose)
        labHeadFolder.Content = mTexts.Txt(mTexts.eTxt.DiaFolder)
        labHeadContent.Content = mTexts.Txt(mTexts.eTxt.DiaFolderContent)

        comDelete.ToolTip = mTexts.Txt(mTexts.eTxt.DiaFolderDelete_Tooltip)
        comNew.ToolTip = mTexts.Txt(mTexts.eTxt.DiaFolderNew_Tooltip)
        comEdit.ToolTip = mTexts.Txt(mTexts.eTxt.DiaFolderRename_Tooltip)

    End Sub

    ''' <summary>
    ''' The event carries no data, so listeners must query the current state themselves.
    ''' </summary>
    Event selectionChanged()

End Class
