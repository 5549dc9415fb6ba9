' Implements a WPF side panel that lists stored charts from the database and lets the user open,
' delete, drag, filter and sort them across three tabs: a flat list, a folder tree and a
' multi-select list. The flat list is built by LoadDataList from PersonFindName, sorted by
' ListViewSort and turned into labels by AddToList. Each label's Tag carries the person ID, which
' clicks, drags, context menus and SetActiveHoroskop read back. The folder tree is rebuilt by
' ShowFolderTree, which keeps the expanded folder IDs in _TreeViewExanded across rebuilds. An
' extended search loads every chart in full and passes it through CheckExtendedSearch, a chain of
' keyword, sign, house, aspect and energy filters, while opening or deleting a chart is reported
' to the host through events.
Imports Aquarius3.mDBServiceHoroskop
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class UCDBPanel
    ''' <summary>
    ''' Raised with the person ID taken from a list label's or tree item's Tag, either on a click or
    ''' when Open is chosen in the context menu; the host decides what opening means.
    ''' </summary>
    Public Event HoroskopClick(ByVal pPersonID As Integer)
    ''' <summary>
    ''' Raised only after the user has confirmed a deletion and the chart and its derived charts
    ''' have been removed and the list reloaded.
    ''' </summary>
    Public Event HoroskopRemove(ByVal pPersonId As Integer)
    ''' <summary>
    ''' One slice of a 30-degree span, shown in the house-part combo through toString. A bound
    ''' outside 0 to 30 is ignored and its default of 0 or 30 is kept, so New(x, -5, 40) yields the
    ''' full span.
    ''' </summary>
    Private Class clInRange
        Private rangeFrom As Single = 0
        Private rangeTo As Single = 30
        Private text As String

        Friend Sub New(ByVal pTitle As String, ByVal pLbound As Single, ByVal pUbound As Single)
            If pLbound >= 0 And pLbound <= 30 Then
                rangeFrom = pLbound
            End If
            If pUbound >= 0 And pUbound <= 30 Then
                rangeTo = pUbound
            End If
            text = pTitle
        End Sub

        ''' <summary>
        ''' Both ends are inclusive, so with the slices 0 to 15 and 15 to 30, a value of exactly 15
        ''' matches both.
        ''' </summary>
        Friend Function checkInRangeSign(ByVal pValue As Single) As Boolean
            If pValue >= rangeFrom And pValue <= rangeTo Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Scales a position inside a house of any size onto the 0 to 30 scale before testing. For
        ''' example, 12 degrees into a 24-degree house gives 12 * 30 / 24 = 15, which falls in both
        ''' the first and the second half. A pHouseSize of zero gives an infinite or NaN Single, and
        ''' that value fails both comparisons, so no slice matches.
        ''' </summary>
        Friend Function checkInRangeHouse(ByVal pValue As Single, ByVal pHouseSize As Single) As Boolean
            Return checkInRangeSign(pValue * 30 / pHouseSize)
        End Function

        ''' <summary>
        ''' WPF displays ToString for items that are not UI elements, so this text is the caption
        ''' the combo box shows.
        ''' </summary>
        Public Overrides Function toString() As String
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Sort keys used by ListViewSort. The integer values are stored through ParameterHorWrite and
    ''' read back at startup, so renumbering them changes how a stored setting is interpreted.
    ''' </summary>
    Private Enum eSortOption
        FirstName = 0
        LastName = 1
        HoroskopType = 2
        Lastused = 3
    End Enum

    ''' <summary>
    ''' LastName is both the initial value and the default passed when the stored sort setting is
    ''' read.
    ''' </summary>
    Private _SortOption As eSortOption = eSortOption.LastName
    ''' <summary>
    ''' Text of the list search box, wrapped in % wildcards for PersonFindName. It stays Nothing
    ''' until the box first changes, and the flat list and the multi-select tab both use it.
    ''' </summary>
    Private _SearchString As String
    Private _AllowDragDrop As Boolean
    ''' <summary>
    ''' Overlay created by HideUnhide; it is non-Nothing exactly while the panel is covered.
    ''' </summary>
    Private _HideCanvas As Canvas
    ''' <summary>
    ''' True while the extended search row is open. LoadDataList checks it so that a last-used
    ''' resort does not overwrite extended search results.
    ''' </summary>
    Private _ExtendedSearchActive As Boolean
    ''' <summary>
    ''' Gate for LoadData. It stays False during construction until _AllowDragDrop has been set, so
    ''' no list is built with the wrong mouse handlers.
    ''' </summary>
    Private _DataLoadActive As Boolean
    ''' <summary>
    ''' Holds the last ID passed to AutoExpandTree.
    ''' </summary>
    Private _ActiveHoroskopID As Integer

    ' Bei Dragabble objects definieren wir einen Startpunkt auf die capured wird, um klar zu machen 
    ' dass der "drag" begonnen wird, und dann danach wenn der user die MouseUp Methode aufruft
    Private StartPoint As Point = New Point(0, 0)

    ''' <summary>
    ''' Folder IDs (the Tags of tree items) of folders the user has expanded, kept up to date by
    ''' TreeNodeExpand and TreeNodeCollapse. The list outlives the tree items, so ShowFolderTree can
    ''' reopen the same folders after a rebuild.
    ''' </summary>
    Private _TreeViewExanded As New List(Of Integer)


    ''' <summary>
    ''' Order matters here. InitLanguage fills the combos that LoadDataList and
    ''' searchBoxesVisibility read. SetSortOption calls LoadData while _DataLoadActive is still
    ''' False, so that call only stores the sort key; the real load happens after _AllowDragDrop is
    ''' set.
    ''' </summary>
    Public Sub New(ByVal pAllowDragDrop As Boolean, ByVal pEnableFolderTree As Boolean)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        mObjects.init()
        ' This leaves the type combo on its last entry, the all-types item, which LoadDataList
        ' treats as no type filter.
        InitLanguage()
        _DataLoadActive = False
        ' Die Progressbar muss immer von oben nach unten laufen
        ProgressBarSearch.Value = 0
        ' Stellt sicher dass die Extendet Search bar geschlossen ist
        ExtendedSearchOpenClose(False)
        ' Die Folder Tree Reiter können deaktiviert werden.
        TabCtrlDBPanelMappe.IsEnabled = pEnableFolderTree
        InitService()
        'Äußere Grenzen müssen passend gesetzt sein
        UCDBPanelMainGrid.Background = New System.Windows.Media.SolidColorBrush(ColorBackgroundSidebar)
        Me.BorderBrush = Brushes.Black
        Me.BorderThickness = New Thickness(1)
        LeftScrollViewerListe.Background = New System.Windows.Media.SolidColorBrush(ColorMainBackground)

        ' Restores the stored sort key, defaulting to LastName. SetSortOption also writes the key
        ' back and marks it bold in the sort menu.
        SetSortOption(ParameterHorGetInteger(eParameterType.Unspecified, Nothing, Nothing, eParameterID.ParIDHor_SortDBPanel, eSortOption.LastName))
        ' Variable initialisieren da ansonsten der speicher den wert behält und auch noch setting für andere charakteristiken gesetzt werden.
        _TreeViewExanded.Clear()

        ' Drag and drop (nur  für Basischarts aktiv)
        _AllowDragDrop = pAllowDragDrop

        'Daten nur laden wenn von außen mit load die Aktivierung erfolgt.
        _DataLoadActive = True
        ' First real load. Unless the folder tab is selected, ShowFolderTree returns at once and
        ' only the flat list is built.
        LoadData()

        'Init der Zodiak Controles
        textZeichenGradVon.Text = Format(0, "0.0")
        ' Each degree box selects all its text on focus and is clamped to 0 to 30 by validateGrad
        ' when focus leaves.
        AddHandler textZeichenGradVon.GotFocus, AddressOf Me.textGradInput_GotFocus
        AddHandler textZeichenGradVon.LostFocus, AddressOf Me.textGradInput_LostFocus
        textZeichenGradBis.Text = Format(30, "0.0")
        AddHandler textZeichenGradBis.GotFocus, AddressOf Me.textGradInput_GotFocus
        AddHandler textZeichenGradBis.LostFocus, AddressOf Me.textGradInput_LostFocus
        textHausZeichenGradVon.Text = Format(0, "0.0")
        AddHandler textHausZeichenGradVon.GotFocus, AddressOf Me.textGradInput_GotFocus
        AddHandler textHausZeichenGradVon.LostFocus, AddressOf Me.textGradInput_LostFocus
        textHausZeichenGradBis.Text = Format(30, "0.0")
        AddHandler textHausZeichenGradBis.GotFocus, AddressOf Me.textGradInput_GotFocus
        AddHandler textHausZeichenGradBis.LostFocus, AddressOf Me.textGradInput_LostFocus
        'Einblenden der Boxen und Combos nach auswahl
        searchBoxesVisibility()
        ' The house-part combo starts on its first entry, the whole house, so the house check
        ' accepts any position until the user narrows it.
        fillHouseRangeCombobox(comboPlanetinHausTeil)
    End Sub

    Public Sub SetSize(ByVal pWidth As Single, ByVal pHeight As Single)
        Me.Width = pWidth
        Me.Height = pHeight
    End Sub

    ''' <summary>
    ''' Data Folder tree and Datalist
    ''' </summary>
    ''' <param name="pOnlyBasishoroskope"></param>
    ''' <remarks></remarks>
    Public Sub LoadData(Optional ByVal pOnlyBasishoroskope As Boolean = False)
        ' While the gate is False, as it is during construction, the call does nothing. The
        ' MessageOnly calls bracket the two steps.
        If _DataLoadActive Then
            MessageOnly("UCDBPanel", "LoadData 1")
            LoadDataList(pOnlyBasishoroskope)
            MessageOnly("UCDBPanel", "LoadData 2")
            ShowFolderTree()
            MessageOnly("UCDBPanel", "LoadData 3")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the flat list from the database, applying the search text, the sort order and the
    ''' type combo. With pOnlyResortLastUsed set, the list is rebuilt only when it is sorted by last
    ''' use and the extended search is closed, because only then can a changed usage time move
    ''' entries. In every other case that call leaves the list untouched.
    ''' </summary>
    Public Sub LoadDataList(Optional ByVal pOnlyBasishoroskope As Boolean = False, Optional ByVal pOnlyResortLastUsed As Boolean = False)
        Dim Index As Integer
        Dim Horoskop As mDBServiceHoroskop.DBHoroskopPersonItem
        Dim AddToListOptional As Boolean
        Dim pPersonenColl As New Collection

        'Alles löschen
        ' Wenn wir bereits in lastUsed sind brauchen wir das nicht neu sortieren
        If Not pOnlyResortLastUsed OrElse (_SortOption = eSortOption.Lastused AndAlso Not _ExtendedSearchActive) Then
            StackPanelListe.Children.Clear()
            ' The search text may match anywhere in the name; typing "ab" searches for "%ab%".
            PersonFindName("%" + _SearchString + "%", pPersonenColl, False)

            Call ListViewSort(pPersonenColl)

            For Index = 1 To pPersonenColl.Count
                Horoskop = pPersonenColl.Item(Index)
                'Laden bestimmter Listen am Anfang
                AddToListOptional = False
                ' The last combo entry is the all-types item added in InitLanguage, so selecting
                ' it applies no type filter.
                If ComboHoroskoptyp.SelectedIndex = ComboHoroskoptyp.Items.Count - 1 Then
                    AddToListOptional = True
                Else
                    Dim comSelected As Label = ComboHoroskoptyp.SelectedItem
                    If comSelected.Tag = Horoskop.HoroscopeType Then
                        AddToListOptional = True
                    End If

                    ' Spezialfall, auch "nomalen Radix" listen
                    If comSelected.Tag = clHoroskop.eHoroskopType.Radix And Horoskop.HoroscopeType = 19 Then
                        AddToListOptional = True
                    End If
                End If


                'Ausfiltern der Ableitungschart für das andere Programm
                If pOnlyBasishoroskope And Not (Horoskop.HoroscopeType = 1) And Not (Horoskop.HoroscopeType = 4) Then
                    AddToListOptional = False
                End If

                If AddToListOptional Then
                    AddToList(Horoskop)
                End If
            Next Index
        End If
    End Sub

    ''' <summary>
    ''' Builds one label per chart: the short person string as its content, the long one as its
    ''' tooltip, and the person ID in Tag, which every handler below reads back. The context menu
    ''' items point to this label through their own Tag, so they reach the ID in two steps.
    ''' </summary>
    Private Sub AddToList(ByVal pRiH As DBHoroskopPersonItem)
        Dim myLabel As New Label
        myLabel.Content = PersonItemString(pRiH, True)
        myLabel.ToolTip = PersonItemString(pRiH, False)
        myLabel.Tag = pRiH.PersonId
        myLabel.Background = StackPanelListe.Background
        myLabel.Foreground = New System.Windows.Media.SolidColorBrush(ColorHoroskoptypeText(pRiH.HoroscopeType))
        myLabel.Padding = New Thickness(10, 2, 2, 2)

        'Add Contextmenu
        Dim myCtxMen As New ContextMenu
        Dim myCtxMenOpen As New Label
        Dim myCtxMenDelete As New Label
        myCtxMenOpen.Content = Txt(eTxt.DiaOpen)
        myCtxMenOpen.Name = "CtxMenOpen"
        myCtxMenOpen.Tag = myLabel
        myCtxMenDelete.Content = Txt(eTxt.DiaDelete)
        myCtxMenDelete.Name = "CtxMenDelete"
        myCtxMenDelete.Tag = myLabel
        myCtxMen.Items.Add(myCtxMenOpen)
        myCtxMen.Items.Add(myCtxMenDelete)
        myLabel.ContextMenu = myCtxMen

        StackPanelListe.Children.Add(myLabel)
        AddHandler myLabel.MouseEnter, AddressOf Me.HighlightElementOn
        AddHandler myLabel.MouseLeave, AddressOf Me.HighlightElementOff
        AddHandler myCtxMenOpen.MouseDown, AddressOf Me.CtxMenOpen
        AddHandler myCtxMenDelete.MouseDown, AddressOf Me.CtxMenDelete
        'drag and drop, wort muss von aussen freigegeben werden
        If _AllowDragDrop Then
            ' With drag-drop on, opening waits for the button release, so a press that starts a
            ' drag does not open the chart. Without drag-drop, every mouse-down goes to
            ' ClickElement, which acts only on the left button.
            AddHandler myLabel.PreviewMouseLeftButtonDown, AddressOf myPreviewMouseLeftDown
            AddHandler myLabel.PreviewMouseMove, AddressOf Me.myPreviewMouseMove
            AddHandler myLabel.MouseDoubleClick, AddressOf Me.ClickElement
            AddHandler myLabel.MouseLeftButtonUp, AddressOf Me.ClickElement
        Else
            AddHandler myLabel.MouseDown, AddressOf Me.ClickElement
        End If
    End Sub

    ''' <summary>
    ''' sender is late bound, so any element with a Background property works here.
    ''' </summary>
    Private Sub HighlightElementOn(ByVal sender As Object, ByVal e As RoutedEventArgs)
        sender.Background = Brushes.Wheat
    End Sub

    Private Sub HighlightElementOff(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Restores the parent's background. An element already removed from its panel has no
        ' parent and keeps its highlight.
        If sender.parent IsNot Nothing Then
            sender.Background = sender.parent.Background
        End If
    End Sub

    ''' <summary>
    ''' e is cast to MouseButtonEventArgs, which every event wired to this handler supplies. In drag
    ''' mode, MouseLeftButtonUp opens the chart because the button is then released. A double-click
    ''' arrives with the button still pressed, so it does not open it. Outside drag mode, any
    ''' left-button MouseDown opens the chart.
    ''' </summary>
    Private Sub ClickElement(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim myMouseEvent As MouseButtonEventArgs = e
        If myMouseEvent.ChangedButton = MouseButton.Left And (myMouseEvent.LeftButton = MouseButtonState.Released Or Not _AllowDragDrop) Then
            Dim myID As Integer = sender.Tag
            RaiseEvent HoroskopClick(myID)
        End If
    End Sub

    Private Sub CtxMenOpen(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' sender is the context menu label. Its Tag is the list label, and that label's Tag is the
        ' person ID.
        Dim myID As Integer = CType(sender.tag, Label).Tag
        RaiseEvent HoroskopClick(myID)
    End Sub

    Private Sub CtxMenDelete(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim myID As Integer = CType(sender.tag, Label).Tag
        HoroskopDBLoeschen(myID)
    End Sub

    ''' <summary>
    ''' Löschen aus der DB
    ''' </summary>
    ''' <param name="pPersonID"></param>
    ''' <remarks></remarks>
    Public Sub HoroskopDBLoeschen(ByVal pPersonID As Integer)
        ' Asks for confirmation. On Yes, it deletes the chart and its derived charts, reloads the
        ' list and the tree, then raises HoroskopRemove; on No, nothing happens.
        If MessageBox.Show(Txt(eTxt.MsgDeleteChartQuestion), _
            Txt(eTxt.MsgDeleteChart), _
            MessageBoxButton.YesNo) = MessageBoxResult.Yes Then

            DeleteOneHoroskop(pPersonID)
            'Reload chart list
            LoadData()
            RaiseEvent HoroskopRemove(pPersonID)
        End If
    End Sub

    Private Sub ComboHoroskoptyp_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboHoroskoptyp.SelectionChanged
        ' Any change of the type filter rebuilds the list and, if its tab is selected, the folder
        ' tree.
        LoadData()
    End Sub

    ''' <summary>
    ''' Öffnen ds Sortmenus
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub comSort_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comSort.Click
        ' The sort choices live in the button's context menu and are handled by the
        ' Sort..._MouseDown handlers.
        comSort.ContextMenu.IsOpen = True
        comSort.ContextMenu.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the folder tree from scratch, but only while the folder tab is selected; the
    ''' tab-change handler calls it again when that tab is opened. Each folder first gets a dummy
    ''' child so WPF shows an expander, and TreeNodeFill then replaces the dummy with the folder's
    ''' charts.
    ''' </summary>
    Private Sub ShowFolderTree()
        If Not TabCtrlDBPanelMappe.IsSelected Then
            Exit Sub
        End If

        Me.Cursor = Cursors.Wait
        Dim myFolderItems As New System.Collections.ObjectModel.Collection(Of FolderItem)
        'alles löschen
        TreeView1.Items.Clear()
        ' Clearing the panel detaches TreeView1 as well, so it is added back once the folders are
        ' built.
        StackPanelMappe.Children.Clear()

        folderGetAll(myFolderItems)

        'Einrichten der einzelnen ordner
        For Each txtFolderElement As FolderItem In myFolderItems
            Dim txtTreeViewItem As System.Windows.Controls.TreeViewItem = New System.Windows.Controls.TreeViewItem
            txtTreeViewItem.Header = txtFolderElement.FolderName
            txtTreeViewItem.Tag = txtFolderElement.FolderID
            ' Placeholder child; TreeNodeFill clears it before adding the real entries.
            txtTreeViewItem.Items.Add("")
            AddHandler txtTreeViewItem.Expanded, AddressOf Me.TreeNodeExpand
            AddHandler txtTreeViewItem.Collapsed, AddressOf Me.TreeNodeCollapse
            TreeView1.Items.Add(txtTreeViewItem)
        Next

        ' Einen eigenen ordner erstellen
        Dim txtSonstigeTreeViewItem As System.Windows.Controls.TreeViewItem = New System.Windows.Controls.TreeViewItem
        ' This catch-all folder has Tag 0. TreeNodeFill always includes subfolders for it and
        ' skips charts already shown in another folder.
        txtSonstigeTreeViewItem.Name = "FolderSonstiges"
        txtSonstigeTreeViewItem.Header = Txt(eTxt.TxOther)
        'Id 0 definiert
        txtSonstigeTreeViewItem.Tag = 0
        txtSonstigeTreeViewItem.Items.Add("")
        AddHandler txtSonstigeTreeViewItem.Expanded, AddressOf Me.TreeNodeExpand
        AddHandler txtSonstigeTreeViewItem.Collapsed, AddressOf Me.TreeNodeCollapse
        ' It is added last, so by the time it is filled the named folders already hold their
        ' charts and findItemInTree can find them.
        TreeView1.Items.Add(txtSonstigeTreeViewItem)
        StackPanelMappe.Children.Add(TreeView1)

        ' Fills every folder right away, in tree order, then reopens folders whose IDs were
        ' remembered. Setting IsExpanded raises Expanded, and TreeNodeExpand ignores IDs that are
        ' already in the list.
        For index As Integer = 0 To TreeView1.Items.Count - 1
            TreeNodeFill(TreeView1.Items(index), Nothing)
            ' Checkt ob wir ein vorher offen stehenden ordner aktualisieren müssen
            Dim FolderID As Integer = TreeView1.Items(index).tag
            Dim tn As New System.Windows.Controls.TreeViewItem
            tn = TreeView1.Items(index)
            If FindFolderID(FolderID) Then
                TreeView1.Items(index).IsExpanded = True
            End If
        Next
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' setzen der liste auf das angegeben horoskop
    ''' </summary>
    ''' <param name="pPersonID"></param>
    ''' <remarks></remarks>
    Public Sub SetActiveHoroskop(ByVal pPersonID As Integer)
        ' Walks the flat list until a label's Tag equals pPersonID and gives that label keyboard
        ' focus. When no label matches, for instance because a filter hides the chart, nothing
        ' happens. Each child is cast to Label, which holds for lists built by AddToList.
        Dim Stop_ As Boolean = False
        Dim index As Integer = 0
        While index < StackPanelListe.Children.Count And Not Stop_
            If CType(StackPanelListe.Children(index), System.Windows.Controls.Label).Tag = pPersonID Then
                Stop_ = True
            Else
                index += 1
            End If
        End While
        If Stop_ Then
            StackPanelListe.Children(index).Focus()
        End If
    End Sub

    ''' <summary>
    ''' Replaces the items of one folder node (sender) with its charts. It skips IDs of zero or
    ''' less, charts that fail to load and charts marked deleted. Each chart item gets the same
    ''' highlight, click and drag handlers as the flat list, keyed by the person ID in Tag.
    ''' </summary>
    Private Sub TreeNodeFill(ByVal sender As Object, ByVal e As EventArgs)
        Dim FolderID As Integer
        Dim ReturnColl As System.Collections.ObjectModel.Collection(Of Integer) = New System.Collections.ObjectModel.Collection(Of Integer)
        ' One item is reused for every load; its fields are read right after each successful load.
        Dim PersonItem As DBHoroskopPersonItem = New DBHoroskopPersonItem()
        Dim SearchSubitoms As Boolean

        FolderID = sender.tag

        'Sub menüpunkte resetten da sometimes durch einfügen ds doubles kommt
        sender.items.clear()
        ' The checkbox decides whether charts in subfolders are included; the catch-all folder
        ' always includes them.
        SearchSubitoms = CheckBoxTreeAll.IsChecked.Value
        'Spezialfall alle chats
        If FolderID = 0 Then
            SearchSubitoms = True
        End If

        'Laden der entsprechenden Charts
        FolderGetPersonID(FolderID, ReturnColl, SearchSubitoms)

        For index As Integer = 0 To ReturnColl.Count - 1
            ' AndAlso keeps serviceLoadHoroscope from running for IDs of zero or less.
            If ReturnColl(index) > 0 AndAlso serviceLoadHoroscope(ReturnColl(index), PersonItem) AndAlso Not PersonItem.isDeleted Then
                ' The check runs against the tree as it stands, so a chart already placed in any
                ' folder, or earlier in this one, is not added again.
                If FolderID = 0 Then  ' For Sonstiges 
                    ' Check if item has already been added
                    If findItemInTree(ReturnColl(index)) Then
                        Continue For
                    End If
                End If

                ' Add Item
                Dim ThisSubItem As System.Windows.Controls.TreeViewItem = New System.Windows.Controls.TreeViewItem()
                ' The Name combines a fixed prefix with the person ID.
                ThisSubItem.Name = "Detail" & ReturnColl(index)
                ThisSubItem.Header = PersonItemString(PersonItem, True)
                ThisSubItem.ToolTip = PersonItemString(PersonItem, False)
                ThisSubItem.Tag = ReturnColl(index)
                ThisSubItem.Foreground = New System.Windows.Media.SolidColorBrush(ColorHoroskoptypeText(PersonItem.HoroscopeType))
                AddHandler ThisSubItem.MouseEnter, AddressOf Me.HighlightElementOn
                AddHandler ThisSubItem.MouseLeave, AddressOf Me.HighlightElementOff
                sender.Items.Add(ThisSubItem)
                'Drag and drop aktivierung
                If _AllowDragDrop Then
                    'dragg and drop möglichkeit
                    AddHandler ThisSubItem.PreviewMouseLeftButtonDown, AddressOf Me.myPreviewMouseLeftDown
                    AddHandler ThisSubItem.PreviewMouseMove, AddressOf Me.myPreviewMouseMove
                    AddHandler ThisSubItem.MouseDoubleClick, AddressOf Me.ClickElement
                    AddHandler ThisSubItem.MouseLeftButtonUp, AddressOf Me.ClickElement
                Else
                    AddHandler ThisSubItem.MouseDown, AddressOf Me.ClickElement
                End If
            End If
        Next index

    End Sub

    ''' <summary>
    ''' Searches one level deep, looking only at the direct children of each top-level folder, for
    ''' an item whose Tag equals PersonID. Each child is cast to TreeViewItem, which holds once
    ''' TreeNodeFill has replaced that folder's placeholder.
    ''' </summary>
    Private Function findItemInTree(ByVal PersonID As Integer) As Boolean
        Dim indInd As Integer = 0
        Dim index As Integer = 0

        While index < TreeView1.Items.Count
            Dim currenttv As System.Windows.Controls.TreeViewItem = CType(TreeView1.Items(index), System.Windows.Controls.TreeViewItem)
            indInd = 0
            While indInd < currenttv.Items.Count
                If CType(currenttv.Items(indInd), System.Windows.Controls.TreeViewItem).Tag = PersonID Then
                    Return True
                End If
                indInd += 1
            End While
            index += 1
        End While

        Return False
    End Function


    ''' <summary>
    ''' Records the folder so that ShowFolderTree can reopen it; the Contains check keeps the list
    ''' free of duplicates.
    ''' </summary>
    Private Sub TreeNodeExpand(ByVal sender As Object, ByVal e As EventArgs)
        Dim FolderID As Integer = sender.tag
        If Not _TreeViewExanded.Contains(FolderID) Then
            _TreeViewExanded.Add(FolderID)
        End If
    End Sub

    ''' <summary>
    ''' Remove drops the first match and does nothing when the ID is not in the list.
    ''' </summary>
    Private Sub TreeNodeCollapse(ByVal sender As Object, ByVal e As EventArgs)
        Dim FolderID As Integer = sender.tag
        _TreeViewExanded.Remove(FolderID)
    End Sub

    ''' <summary>
    ''' Sorts the collection in place by the current sort key with a bubble sort. Passes over
    ''' neighbouring pairs repeat until one pass swaps nothing, so equal keys keep their order.
    ''' Names and types sort ascending and LastUsed sorts descending. For example, last names Meyer,
    ''' Adler, Bauer become Adler, Bauer, Meyer after the first pass, and a second pass confirms no
    ''' change.
    ''' </summary>
    Private Sub ListViewSort(ByVal pPersItemColl As Collection)
        Dim PersItemLocalList As New List(Of DBHoroskopPersonItem)

        PersItemLocalList.Clear()

        For Each pPersItem As DBHoroskopPersonItem In pPersItemColl
            PersItemLocalList.Add(pPersItem)
        Next

        Dim Changed As Boolean = True
        While Changed
            Changed = False
            For Index As Integer = 0 To PersItemLocalList.Count - 2
                Dim currentPerson As DBHoroskopPersonItem = PersItemLocalList(Index)
                Dim nextPerson As DBHoroskopPersonItem = PersItemLocalList(Index + 1)
                Dim ChangeIt As Boolean = False

                Select Case _SortOption
                Case eSortOption.FirstName
                    ' String.Compare here uses the current culture's rules.
                    If String.Compare(currentPerson.FirstName, nextPerson.FirstName) > 0 Then ChangeIt = True
                Case eSortOption.LastName
                    If String.Compare(currentPerson.LastName, nextPerson.LastName) > 0 Then ChangeIt = True
                Case eSortOption.HoroskopType
                    If currentPerson.HoroscopeType > nextPerson.HoroscopeType Then ChangeIt = True
                Case eSortOption.Lastused
                    ' Swapping when the current entry is older puts the most recently used chart
                    ' first.
                    If (currentPerson.LastUsed < nextPerson.LastUsed) Then ChangeIt = True
                End Select

                If ChangeIt Then
                    PersItemLocalList.Item(Index) = nextPerson
                    PersItemLocalList.Item(Index + 1) = currentPerson
                    Changed = True
                End If
            Next Index
        End While

        ' The caller's Collection is emptied and refilled in sorted order, so the caller's
        ' reference sees the new order.
        pPersItemColl.Clear()
        For index As Integer = 0 To PersItemLocalList.Count - 1
            pPersItemColl.Add(PersItemLocalList.Item(index))
        Next index

    End Sub

    Private Sub comAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadData()
    End Sub

    ''' <summary>
    ''' Marks only the chosen sort entry bold, stores the key as an integer, keeps it in _SortOption
    ''' and reloads. During construction the reload is skipped by LoadData's gate.
    ''' </summary>
    Private Sub SetSortOption(ByVal pSortOption As eSortOption)
        SortFirstname.FontWeight = FontWeights.Normal
        SortLastname.FontWeight = FontWeights.Normal
        SortHoroskopTyp.FontWeight = FontWeights.Normal
        SortLastUsed.FontWeight = FontWeights.Normal

        Select Case pSortOption
        Case eSortOption.FirstName
            SortFirstname.FontWeight = FontWeights.Bold
        Case eSortOption.LastName
            SortLastname.FontWeight = FontWeights.Bold
        Case eSortOption.HoroskopType
            SortHoroskopTyp.FontWeight = FontWeights.Bold
        Case eSortOption.Lastused
            SortLastUsed.FontWeight = FontWeights.Bold
        End Select
        Call ParameterHorWrite(eParameterType.Unspecified, Nothing, Nothing, eParameterID.ParIDHor_SortDBPanel, CType(pSortOption, Integer), False)
        _SortOption = pSortOption
        LoadData()
    End Sub

    Private Sub SortFirstname_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles SortFirstname.MouseDown
        SetSortOption(eSortOption.FirstName)
    End Sub
    Private Sub SortLastname_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles SortLastname.MouseDown
        SetSortOption(eSortOption.LastName)
    End Sub
    Private Sub SortHoroskopTyp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles SortHoroskopTyp.MouseDown
        SetSortOption(eSortOption.HoroskopType)
    End Sub
    Private Sub SortLastused_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles SortLastUsed.MouseDown
        SetSortOption(eSortOption.Lastused)
    End Sub

    ''' <summary>
    ''' Searching waits for a second letter. A single character changes nothing, while two or more
    ''' letters, or clearing the box, reload the list with the new text.
    ''' </summary>
    Private Sub TextBoxSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxSearchListe.TextChanged
        ' Starte suche erst wenn auch ein zweiter buchstabe eingetragen wurde
        If TextBoxSearchListe.Text.Length <> 1 Then
            _SearchString = TextBoxSearchListe.Text
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Drag and Drop sachen........--------------------------------------------------------------------
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub myPreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Starts a drag once the pointer, with the left button held, has moved more than the
        ' system minimum away from StartPoint on either axis; both points are measured relative to
        ' this panel. The payload is the person ID from the element's Tag, as text, offered as a
        ' Move. DoDragDrop does not return until the drop ends.
        Dim MousePos As New Point(0, 0)
        Dim MouseMove As New System.Windows.Vector(0, 0)

        MousePos = e.GetPosition(Me)
        MouseMove = StartPoint - MousePos

        ' Either axis must exceed the system drag distance to start a drag.
        If (e.LeftButton = MouseButtonState.Pressed) And
            ((Math.Abs(MouseMove.X) > SystemParameters.MinimumHorizontalDragDistance) Or
            (Math.Abs(MouseMove.Y) > SystemParameters.MinimumVerticalDragDistance)) Then
            'get the drag data and put it in a DataObject, in in this case it is a string data
            Dim dragData As DataObject = New DataObject("Text", sender.Tag.ToString)
            DragDrop.DoDragDrop(sender, dragData, DragDropEffects.Move)
        End If
    End Sub
    ''' <summary>
    ''' Records where the press happened. PreviewMouseLeftButtonDown reaches this handler before the
    ''' element's own handlers.
    ''' </summary>
    Private Sub myPreviewMouseLeftDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        StartPoint = e.GetPosition(Me)
    End Sub


    ''' <summary>
    ''' 'Verbergen und anzeigen der Suchliste' da wenn kein record in der DB ist
    ''' </summary>
    ''' <param name="pHide"></param>
    ''' <remarks></remarks>
    Public Sub HideUnhide(ByVal pHide As Boolean)
        ' Covers the panel with a canvas in the grid's background colour, sized to the grid's size
        ' at that moment. Repeated hide calls keep the single existing canvas, and unhiding
        ' removes it.
        If pHide Then
            If _HideCanvas Is Nothing Then
                _HideCanvas = New Canvas
                _HideCanvas.Background = UCDBPanelMainGrid.Background
                _HideCanvas.Width = UCDBPanelMainGrid.ActualWidth
                _HideCanvas.Height = UCDBPanelMainGrid.ActualHeight
                UCDBPanelMainGrid.Children.Add(_HideCanvas)
            End If
        Else
            If Not _HideCanvas Is Nothing Then
                UCDBPanelMainGrid.Children.Remove(_HideCanvas)
                _HideCanvas = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Für das Anzeigen ob nur auswahl oder alle entleg.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CheckBoxTreeAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxTreeAll.Click
        ' Rebuilding the tree applies the new subfolder setting to every folder at once.
        ShowFolderTree()
    End Sub

    ''' <summary>
    ''' Für das zeichnen nach FolderID in der Liste evtl. offene order
    ''' </summary>
    ''' <param name="pFolderID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindFolderID(ByVal pFolderID As Integer) As Boolean
        ' Linear search of the expanded-folder list that stops at the first match of pFolderID.
        Dim Index As Integer = 0
        Dim Stop_ As Boolean = False
        While Index < _TreeViewExanded.Count And Not Stop_
            If pFolderID = _TreeViewExanded(Index) Then
                Stop_ = True
            End If
            Index += 1
        End While
        Return Stop_
    End Function

    ''' <summary>
    ''' Für das Suchen ob wir das chart geöffnet haben und den ordner anzeigen sollen das wir grade offen haben
    ''' </summary>
    ''' <param name="pPersonID"></param>
    ''' <remarks></remarks>
    Public Sub AutoExpandTree(ByVal pPersonID As Integer)
        ' Opens each named folder (Tag > 0) that directly contains the chart; the catch-all folder
        ' is never expanded here. A chart filed in several folders opens all of them.
        _ActiveHoroskopID = pPersonID
        For ind As Integer = 0 To TreeView1.Items.Count - 1
            Dim treeCurrent As System.Windows.Controls.TreeViewItem = TreeView1.Items(ind)
            'Alle eigenen Folder searchen und ersetzen
            If treeCurrent.Tag > 0 Then
                For index As Integer = 0 To treeCurrent.Items.Count - 1
                    If CType(treeCurrent.Items(index), System.Windows.Controls.TreeViewItem).Tag = pPersonID Then
                        treeCurrent.IsExpanded = True
                        ' Pushing the loop variable past the end stops the inner loop after the
                        ' first match.
                        index = treeCurrent.Items.Count + 1
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Die reiter im linken bereich einschränken auf möglichkeit des umschaltens 
    ''' </summary>
    ''' <param name="pActive"></param>
    ''' <remarks></remarks>
    Public Sub SetHoroskopListActive(ByVal pActive As Boolean)
        ' When deactivating, focus first moves to the list tab, so the folder tab is not left
        ' selected while it is disabled.
        If pActive Then
            TabCtrlDBPanelMappe.IsEnabled = True
        Else
            'Aktivierten Tab auf liste setzen, da ansonsten nur tree distbaled ist.
            TabCtrlDBPanelList.Focus()
            TabCtrlDBPanelMappe.IsEnabled = False
        End If
    End Sub
    Public Sub updateTree()
        ShowFolderTree()
    End Sub

    '----------------------------------------------------------- Extended Search
    Private Sub comCloseExtendedSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCloseExtendedSearch.Click
        ExtendedSearchOpenClose(False)
    End Sub

    ''' <summary>
    ''' Opening gives grid row 2 a fixed height of 320; closing sets it to 0. Closing also rebuilds
    ''' the flat list directly through LoadDataList, which skips the _DataLoadActive gate, so any
    ''' extended search results are replaced.
    ''' </summary>
    Friend Sub ExtendedSearchOpenClose(ByVal pOpen As Boolean)
        If pOpen Then
            GridListe.RowDefinitions(2).Height = New GridLength(320)
            _ExtendedSearchActive = True
        Else
            GridListe.RowDefinitions(2).Height = New GridLength(0)
            _ExtendedSearchActive = False
            ' False bei LoadDataList führt dazu dass Änderung von sort
            ' und sonstigem auch in der extendet search list sichtbar ist.
            LoadDataList(False)
        End If
    End Sub

    ''' <summary>
    ''' Runs the extended search over every chart in the database, ignoring the search box. Each
    ''' chart that passes the type filter is loaded in full into one reused clHoroskop and listed
    ''' only if CheckExtendedSearch accepts it. The progress bar's maximum is the count returned by
    ''' PersonFindName, and the bar advances by one per chart.
    ''' </summary>
    Private Sub comExtendedFinden_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comExtendedFinden.Click
        Dim Index As Integer
        Dim ShowInList As Boolean = False
        Dim Horoskop As DBHoroskopPersonItem
        Dim pPersonenColl As New Collection
        Dim Horoskop1 As New clHoroskop(clHoroskop.eHoroskopType.unknown)
        Dim Count As Integer

        StackPanelListe.Children.Clear()

        Count = PersonFindName("%", pPersonenColl, False)
        ProgressBarSearch.Maximum = CDbl(Count)
        Call ListViewSort(pPersonenColl)

        For Index = 1 To pPersonenColl.Count
            Dim myLabel As New Label
            ShowInList = False
            Horoskop = pPersonenColl.Item(Index)
            'Laden bestimmter Listen am Anfang
            If ComboHoroskoptyp.SelectedIndex = ComboHoroskoptyp.Items.Count - 1 Then
                ShowInList = True
            Else
                Dim comSelected As Label = ComboHoroskoptyp.SelectedItem
                If comSelected.Tag = Horoskop.HoroscopeType Then
                    ShowInList = True
                End If

                ' Spezialfall, auch "nomalen Radix" listen
                If comSelected.Tag = clHoroskop.eHoroskopType.Radix And Horoskop.HoroscopeType = 19 Then
                    ShowInList = True
                End If
            End If

            ' Checken ob überhaupt Typ übereinstimmt.
            If ShowInList Then
                ' Horoskop einlesen um es zu checken
                ' Wir würden vieleicht ncht alles benötigen, aber ist doch nciht so viel Aufwand und man hat alles ready da wenn man es verändert....
                Horoskop1.LoadFromDB(Horoskop.PersonId, False)
                If CheckExtendedSearch(Horoskop1) Then
                    AddToList(Horoskop)
                End If
            End If
            ProgressBarSearch.Value = CDbl(Index)
            ' Lets the window repaint the progress bar and the labels added so far during this
            ' long loop; other input is processed meanwhile as well.
            System.Windows.Forms.Application.DoEvents()
        Next Index
        ' Reset so that the next search starts from an empty bar.
        ProgressBarSearch.Value = 0
    End Sub

    ''' <summary>
    ''' Aufgrund der auswahl checken wir ob das horoskop passt
    ''' </summary>
    ''' <param name="pHor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckExtendedSearch(ByVal pHor As clHoroskop) As Boolean
        ' Applies each active filter in turn and returns False at the first one the chart fails. A
        ' filter whose combo sits on index 0 (the "*" or empty entry) is skipped. A chart that
        ' passes every active filter returns True, and so does any chart when no filter is active.
        Dim RetValue As Boolean = False
        Dim Planet As Integer, TkNr As Integer, Sign As Single
        Dim Planet1 As Integer, Planet2 As Integer
        Dim House As Single

        ' Keyword filter: the chart needs a keyword relation whose target ID equals the chosen
        ' keyword's Tag. A chart with no such relations at all fails at once.
        If comboKeywords.SelectedIndex > 0 Then
            Dim PPRelationColl As New Collection
            If GetPPRelation(pHor.PersonID, PPRelationColl, True, False, eRefHoroskopType.ToStichwort) <= 0 Then
                Return False
            Else
                RetValue = False
                For index As Integer = 1 To PPRelationColl.Count
                    Dim pPRelationElement As DBHoroskopPPRelation
                    pPRelationElement = PPRelationColl.Item(index)
                    If pPRelationElement.ToPersonID = CType(comboKeywords.SelectedItem, Label).Tag Then
                        RetValue = True
                    End If
                Next index
                If Not RetValue Then
                    Return False
                End If
            End If
        End If

        'Zeichen horoskop check (Aktuelles aufzählung mit zeichen gemeint due am anrainer sind sind)---------------------

        ' Zeichencheck die grade vorhandenen planeten in den checks addieren
        If comboPlanet.SelectedIndex > 0 Then
            ' Planet filter. The sign check and the house check each apply only when their
            ' checkbox is ticked and a target is chosen.
            Planet = comboPlanet.SelectedItem.tag

            'Pushen von zeichen in tierkreiszeichen abfrage
            If chkPlanetInZeichen.IsChecked And comboPlanetinZeichen.SelectedItem IsNot Nothing Then
                TkNr = comboPlanetinZeichen.SelectedItem.tag

                ' Sign, as set by this call, holds the degree within the sign and is tested
                ' against the inclusive range in the two degree boxes. With a range of 10.0 to
                ' 20.0, for example, a planet at 25.3 degrees in the right sign is still rejected.
                If GradToTKZeichenNumber(pHor.Planets(Planet).Length, Sign, eZodiac.Tropical, 0) <> TkNr Then
                    Return False
                End If
                If Sign < CSng(textZeichenGradVon.Text) Or Sign > CSng(textZeichenGradBis.Text) Then
                    Return False
                End If
            End If

            'Pushen von planten in house abfrage
            If chkPlanetInHaus.IsChecked And comboPlanetinHaus.SelectedItem IsNot Nothing Then
                TkNr = comboPlanetinHaus.SelectedItem.tag
                Dim pHouseSize As Single
                ' inHouseDetail returns the house number and supplies the position within the
                ' house and the house size. The chosen clInRange slice then rescales that position
                ' to the 0 to 30 scale.
                If inHouseDetail(pHor, pHor.Planets(Planet).Length, House, pHouseSize) <> TkNr Then
                    Return False
                End If
                If Not CType(comboPlanetinHausTeil.SelectedItem, clInRange).checkInRangeHouse(House, pHouseSize) Then
                    Return False
                End If
            End If
        End If


        ' Haus abfragen 
        If comboHaus.SelectedIndex > 0 And comboHausInZeichen.SelectedItem IsNot Nothing Then
            'Spezialfall wenn die planetpostion abgefragt wurde, muss man evetuell eine spezielle secterinberechnung machen
            If pHor.HouseSystem < 0 Then
                Return False
            End If

            ' House filter. It needs a house system (HouseSystem >= 0), and charts without one
            ' fail. The cusp of the chosen house must then lie in the chosen sign, within the
            ' degree range of the house boxes.
            TkNr = comboHausInZeichen.SelectedItem.tag
            If GradToTKZeichenNumber(pHor.Houses(comboHaus.SelectedItem.tag), Sign, eZodiac.Tropical, 0) <> TkNr Then
                Return False
            End If
            If Sign < CSng(textHausZeichenGradVon.Text) Or Sign > CSng(textHausZeichenGradBis.Text) Then
                Return False
            End If
        End If

        'Aspekt abfrage checken
        If comboAspekteVon.SelectedIndex > 0 Then
            RetValue = False
            Planet1 = comboAspekteVon.SelectedItem.tag

            If comboAspekteArt.SelectedItem.tag = AspektTypUnaspektiert Then
                For Planet2 = mObjects.getObjectID("P_SUN") To mObjects.getObjectID("S_CHIRON")
                    If (Not (Planet2 = mObjects.getObjectID("H_AC")) And Not (Planet2 = mObjects.getObjectID("H_MC"))) Or pHor.HouseSystem >= 0 Then
                        ' The aspect table may hold the pair in either order, so when the first
                        ' entry has type 0 the reverse entry is used.
                        Dim AspektCurrent As Integer = pHor.Aspects(Planet1, Planet2, 0).AspectType
                        Dim OrbCurrent As Single = pHor.Aspects(Planet1, Planet2, 0).Orbis
                        If AspektCurrent = 0 Then
                            AspektCurrent = pHor.Aspects(Planet2, Planet1, 0).AspectType
                            OrbCurrent = pHor.Aspects(Planet2, Planet1, 0).Orbis
                        End If
                        If Not AspekteHoroskoptypActive(AspektCurrent) Then
                            AspektCurrent = 0
                        End If
                        If AspektCurrent > 0 Then
                            Dim Var As Single
                            ' The allowed orb is the mean of both planets' orbs scaled by the
                            ' aspect's percentage. For example, orbs 10 and 6 at 50 percent give 8
                            ' * 0.5 = 4, so an actual orb of 3.5 counts as an aspect and rejects
                            ' the chart.
                            Var = ((GetPlanetOrbis(Planet1) + GetPlanetOrbis(Planet2)) / 2) * (AspekteHoroskoptypOrbisPercent(AspektCurrent) / 100)
                            If Var >= OrbCurrent Then
                                Return False
                            End If
                        End If
                    End If
                Next Planet2
            Else
                ' For a specific pair, the aspect must exist and lie within the allowed orb. It
                ' must also match the chosen kind: the exact type, AspektTypAllgemein (accepts any
                ' aspect), AspektTypHarmonisch or AspektTypSpannung (per AspektIsHarmonisch), or
                ' AspektTypHauptaspekt (per IsHauptaspekt).
                Planet2 = comboAspekteZu.SelectedItem.tag
                Dim AspektCurrent As Integer = pHor.Aspects(Planet1, Planet2, 0).AspectType
                Dim OrbCurrent As Single = pHor.Aspects(Planet1, Planet2, 0).Orbis
                If AspektCurrent = 0 Then
                    AspektCurrent = pHor.Aspects(Planet2, Planet1, 0).AspectType
                    OrbCurrent = pHor.Aspects(Planet2, Planet1, 0).Orbis
                End If
                If AspektCurrent > 0 Then
                    Dim Var1 As Single
                    Var1 = ((GetPlanetOrbis(Planet1) + GetPlanetOrbis(Planet2)) / 2) * (AspekteHoroskoptypOrbisPercent(AspektCurrent) / 100)
                    If Var1 < OrbCurrent Then
                        Return False
                    End If
                    If comboAspekteArt.SelectedItem.tag = AspektCurrent Then RetValue = True
                    If comboAspekteArt.SelectedItem.tag = AspektTypAllgemein Then RetValue = True
                    If comboAspekteArt.SelectedItem.tag = AspektTypHarmonisch And AspektIsHarmonisch(AspektCurrent, 0, 0) Then RetValue = True
                    If comboAspekteArt.SelectedItem.tag = AspektTypSpannung And Not AspektIsHarmonisch(AspektCurrent, 0, 0) Then RetValue = True
                    If comboAspekteArt.SelectedItem.tag = AspektTypHauptaspekt And IsHauptaspekt(AspektCurrent) Then RetValue = True
                    If Not RetValue Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

        End If

        ' Engergieverteilung UTF8(L-5)
        If comboEnergie1.SelectedIndex > 0 Then
            ' Energy filter. At least three energy relations must exist, and one of the top three
            ' must join the values chosen in comboEnergie1 and comboEnergie2, in either order. Any
            ' exception while computing counts as no match.
            Try
                RetValue = False
                If EnergieBezCalculate(pHor, 0) < 3 Then
                    Logfile("UCDBpanel/CheckExtendedSearch", "Not enough values for energy relations", 0)
                    Return False
                End If

                For index As Integer = 0 To 2
                    Dim retPlanet1 As Integer, retPlanet2 As Integer
                    GetEnergieBeziehungItem(index, retPlanet1, retPlanet2, TkNr)
                    If (retPlanet1 = comboEnergie1.SelectedItem.tag And retPlanet2 = comboEnergie2.SelectedItem.tag) Or (retPlanet1 = comboEnergie2.SelectedItem.tag And retPlanet2 = comboEnergie1.SelectedItem.tag) Then
                        RetValue = True
                    End If
                Next index
                If Not RetValue Then
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Gives the aspect kind combo a default selection, because searchBoxesVisibility reads that
    ''' combo's Tag.
    ''' </summary>
    Private Sub comboAspekteVon_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboAspekteVon.SelectionChanged
        If comboAspekteArt.SelectedItem Is Nothing Then
            comboAspekteArt.SelectedIndex = 14
        End If
        searchBoxesVisibility()
    End Sub
    ''' <summary>
    ''' Sets a default target planet. Any exception raised while updating visibility is swallowed.
    ''' </summary>
    Private Sub comboAspekteArt_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboAspekteArt.SelectionChanged
        Try
            If comboAspekteZu.SelectedItem Is Nothing Then
                comboAspekteZu.SelectedIndex = 0
            End If
            searchBoxesVisibility()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub comboPlanet_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboPlanet.SelectionChanged
        searchBoxesVisibility()
    End Sub

    Private Sub ComboHaus_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboHaus.SelectionChanged
        searchBoxesVisibility()
    End Sub

    Private Sub chkPlanetInZeichen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkPlanetInZeichen.Click
        ' The target combo is enabled only while its checkbox is ticked. The IsVisibleChanged
        ' handlers below reapply this whenever the combo is shown again.
        comboPlanetinZeichen.IsEnabled = chkPlanetInZeichen.IsChecked
        searchBoxesVisibility()
    End Sub
    Private Sub chkPlanetInHaus_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkPlanetInHaus.Click
        comboPlanetinHaus.IsEnabled = chkPlanetInHaus.IsChecked
        searchBoxesVisibility()
    End Sub
    Private Sub comboPlanetinZeichen_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles comboPlanetinZeichen.IsVisibleChanged
        comboPlanetinZeichen.IsEnabled = chkPlanetInZeichen.IsChecked
    End Sub
    Private Sub comboPlanetinhaus_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles comboPlanetinHaus.IsVisibleChanged
        comboPlanetinHaus.IsEnabled = chkPlanetInHaus.IsChecked
    End Sub

    Private Sub ComboEnergie1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboEnergie1.SelectionChanged
        searchBoxesVisibility()
    End Sub

    ''' <summary>
    ''' The extended search is available only when LicenseIsAllowed permits HoroskopTypeDirektion.
    ''' Otherwise DiaLiteMsg is shown and the search row stays as it is.
    ''' </summary>
    Private Sub comSucheErweitert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comSucheErweitert.Click
        If Not LicenseIsAllowed(eFeature.HoroskopTypeDirektion) Then
            Dim myDia As New DiaLiteMsg(False)
            myDia.ShowDialog()
            Exit Sub

        End If
        ExtendedSearchOpenClose(Not _ExtendedSearchActive)
    End Sub

    ''' <summary>
    ''' Fills the keyword combo with a leading "*" entry (Tag 0, no keyword filter) followed by
    ''' every keyword, each with its ID in Tag. If StichworteGetAll fails, the combo stays empty
    ''' with SelectedIndex -1, and CheckExtendedSearch skips the keyword filter.
    ''' </summary>
    Friend Sub FillStichworteCombo()
        Dim myStichwortColl As New List(Of clStichwortElement)

        comboKeywords.Items.Clear()

        If StichworteGetAll(myStichwortColl) Then
            Dim cbLbl As New Label
            cbLbl.Content = "*"
            cbLbl.Tag = 0
            cbLbl.Padding = New Thickness(0)
            comboKeywords.Items.Add(cbLbl)
            For Index As Integer = 0 To myStichwortColl.Count - 1
                cbLbl = New Label
                cbLbl.Content = myStichwortColl(Index).StichwortText
                cbLbl.HorizontalAlignment = Windows.HorizontalAlignment.Left
                cbLbl.Tag = myStichwortColl(Index).StichwortID
                cbLbl.Padding = New Thickness(0)
                comboKeywords.Items.Add(cbLbl)
            Next Index
            comboKeywords.SelectedIndex = 0
        End If
    End Sub


    ''' <summary>
    ''' Shared by single and multiple deletion. It shows no prompt, so callers ask for confirmation
    ''' first.
    ''' </summary>
    Private Sub DeleteOneHoroskop(ByRef pPersonID As Integer)
        'Erst einmal die source items der horoskope löschen....
        Dim pPersonenColl As New Collection

        ' Charts derived from this chart (ToRadix relations pointing at it) are deleted before the
        ' chart itself.
        GetPPRelation(pPersonID, pPersonenColl, False, True, eRefHoroskopType.ToRadix)
        For Index As Integer = 1 To pPersonenColl.Count
            Dim pPRelationElement As DBHoroskopPPRelation
            pPRelationElement = pPersonenColl.Item(Index)
            DeleteAllPersonID(pPRelationElement.FromPersonID, True)
        Next Index
        DeleteAllPersonID(pPersonID, True)

    End Sub

    ''' <summary>
    ''' SelectionChanged is a routed event, so it can also arrive from combo boxes inside the tabs.
    ''' The handler only checks which tab is selected and rebuilds the folder tree or the
    ''' multi-select list accordingly.
    ''' </summary>
    Private Sub TabCtrlDBPanel_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabCtrlDBPanel.SelectionChanged
        If TabCtrlDBPanelMappe.IsSelected Then
            ShowFolderTree()
        ElseIf TabCtrlDBPanelMultiview.IsSelected Then
            ShowMultiview()
        End If
    End Sub


    '-------------------------------------------------------------------------------------------------------------- Multiselect stuff

    Private Sub ShowMultiview()
        ' Builds one checkbox per chart found with the current search text and sort order, without
        ' the type filter. The person ID sits in Tag for comMultidelete.
        Dim Index As Integer
        Dim Horoskop As mDBServiceHoroskop.DBHoroskopPersonItem
        Dim pPersonenColl As New Collection


        StackPanelMultiview.Children.Clear()

        PersonFindName("%" + _SearchString + "%", pPersonenColl, False)

        Call ListViewSort(pPersonenColl)

        For Index = 1 To pPersonenColl.Count
            Horoskop = pPersonenColl.Item(Index)

            Dim myCheckBox As New CheckBox
            myCheckBox.Content = PersonItemString(Horoskop, True)
            myCheckBox.Tag = Horoskop.PersonId
            myCheckBox.Background = StackPanelListe.Background
            myCheckBox.Foreground = New System.Windows.Media.SolidColorBrush(ColorHoroskoptypeText(Horoskop.HoroscopeType))
            myCheckBox.Padding = New Thickness(10, 2, 2, 2)

            StackPanelMultiview.Children.Add(myCheckBox)

        Next Index
    End Sub

    ''' <summary>
    ''' Counts the ticked boxes first; if there are none, it shows a message and stops. Otherwise it
    ''' asks once for the whole batch. Deletion walks the same checkboxes, which stay in place until
    ''' ShowMultiview rebuilds them after the loop, and LoadData then refreshes the list and the
    ''' tree. Each child is treated as a CheckBox, which holds because ShowMultiview adds nothing
    ''' else.
    ''' </summary>
    Private Sub comMultidelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comMultidelete.Click
        Dim Index As Integer

        Dim myCheckbox As CheckBox
        Dim SelectedCount As Integer = 0

        For Index = 0 To StackPanelMultiview.Children.Count - 1
            myCheckbox = StackPanelMultiview.Children(Index)
            If myCheckbox.IsChecked Then
                SelectedCount += 1
            End If
        Next Index

        If SelectedCount = 0 Then
            MessageBox.Show(Txt(eTxt.Err_NoHoroskopSelected), Txt(eTxt.Head_Multiselect))
            Exit Sub
        End If

        If MessageBox.Show(Txt(eTxt.MsgWantYou) + " " + SelectedCount.ToString + " " + Txt(eTxt.MsgChartsDelete) + "?", _
            Txt(eTxt.Head_Multiselect), _
            MessageBoxButton.YesNo) = MessageBoxResult.Yes Then

            Me.Cursor = Cursors.Wait
            ' Lets the wait cursor appear before the deletions start.
            System.Windows.Forms.Application.DoEvents()
            For Index = 0 To StackPanelMultiview.Children.Count - 1
                myCheckbox = StackPanelMultiview.Children(Index)
                If myCheckbox.IsChecked Then
                    DeleteOneHoroskop(myCheckbox.Tag)
                End If
            Next Index

            ShowMultiview()
            Me.Cursor = Cursors.Arrow

            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Initialisierung der sprache
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub InitLanguage()
        'Liste
        'Zuerst mal die Tooplatip in die einzelnen Texte schreiben.
        imgListe.ToolTip = Txt(eTxt.ListView)
        ' Sets every caption through Txt and fills the search combos. The constructor runs this
        ' before any data is loaded, because LoadDataList and searchBoxesVisibility read these
        ' combos.
        comSort.Content = Txt(eTxt.DiaSort)
        SortFirstname.Content = Txt(eTxt.DiaFirstName)
        SortLastname.Content = Txt(eTxt.DiaLastName)
        SortHoroskopTyp.Content = Txt(eTxt.DiaHoroskopType)
        SortLastUsed.Content = Txt(eTxt.DiaLatestUsed)
        comSucheErweitert.Content = Txt(eTxt.DiaSelection)
        labType.Content = Txt(eTxt.DiaType)
        labSucheListe.Content = Txt(eTxt.DiaSearch)
        comExtendedFinden.ToolTip = Txt(eTxt.DiaStartSearch)
        comCloseExtendedSearch.ToolTip = Txt(eTxt.DiaCloseSearch)
        grpBoxKeyword.Header = Txt(eTxt.Keyword)
        grpBoxAspect.Header = Txt(eTxt.DiaAspect)
        grpBoxPlanet.Header = Txt(eTxt.PlanetInSignAndHouse)
        chkPlanetInZeichen.Content = Txt(eTxt.DiaIn)
        chkPlanetInHaus.Content = Txt(eTxt.DiaInHouse)
        grpBoxHouse.Header = Txt(eTxt.DiaHouse)
        labIn.Content = Txt(eTxt.DiaIn)
        grpBoxTopEnergyRelation.Header = Txt(eTxt.DiaTopEnergyRelations)
        'Mapper
        imgFolder.ToolTip = Txt(eTxt.FolderView)
        CheckBoxTreeAll.Content = Txt(eTxt.ShowSubchartsInFolder)
        'Multiview
        imagebild.ToolTip = Txt(eTxt.MultiSelect)
        comMultidelete.ToolTip = Txt(eTxt.DeleteSelectedCharts)

        ' Von Planetname in languages fieleln
        clHoroskop.HoroskopartFillCombo(ComboHoroskoptyp, True, 1)
        ' The all-types entry is added last and selected. LoadDataList and the extended search
        ' both treat the last index as no type filter.
        ComboHoroskoptyp.Items.Add(Txt(eTxt.SelectAll))
        ComboHoroskoptyp.SelectedIndex = ComboHoroskoptyp.Items.Count - 1

        'Fillcombos
        mPlaneten.FillComboName(comboAspekteVon, 0, True)
        mPlaneten.FillComboName(comboAspekteZu, 0, False)
        mPlaneten.FillComboName(comboPlanet, 0, True)
        mTierkreis.FillComboName(comboPlanetinZeichen, 1, False)
        mTierkreis.FillComboName(comboEnergie1, 0, True)
        mTierkreis.FillComboName(comboEnergie2, 0, False)
        mTierkreis.FillComboName(comboHausInZeichen, 1, False)
        AspektFillCombo(comboAspekteArt, 0)

        labZeichenGradVon.Content = Txt(eTxt.From)
        labZeichenGradBis.Content = Txt(eTxt.DiaTo)
        textZeichenGradVon.ToolTip = Txt(eTxt.DegreeRangeSign_ToolTip)
        textZeichenGradBis.ToolTip = Txt(eTxt.DegreeRangeSign_ToolTip)
        textHausZeichenGradVon.ToolTip = Txt(eTxt.DegreeRangeSign_ToolTip)
        textHausZeichenGradBis.ToolTip = Txt(eTxt.DegreeRangeSign_ToolTip)
        comboPlanetinHausTeil.ToolTip = Txt(eTxt.HouseRange_ToolTip)

        ' comboHaus gets a "*" entry (Tag 0) and then houses 1 to 12, while comboPlanetinHaus gets
        ' only 1 to 12, so its index 0 is house 1. Each combo needs its own Label objects, because
        ' a WPF element can have only one parent.
        comboHaus.Items.Clear()
        Dim comHausLeer As New Label
        comHausLeer.Padding = New Thickness(0)
        comHausLeer.Content = "*"
        comHausLeer.Tag = 0
        comboHaus.Items.Add(comHausLeer)
        For index As Integer = 1 To 12
            Dim lbl As New Label
            lbl.Padding = New Thickness(0)
            lbl.Content = CStr(index)
            lbl.Tag = index
            comboHaus.Items.Add(lbl)
            Dim lbl1 As New Label
            lbl1.Padding = New Thickness(0)
            lbl1.Content = CStr(index)
            lbl1.Tag = index
            comboPlanetinHaus.Items.Add(lbl1)
        Next index
        comboHaus.SelectedIndex = 0
        comboPlanetinHaus.SelectedIndex = 0

        'Add Stichworte
        FillStichworteCombo()
    End Sub

    ''' <summary>
    ''' Initalisierung das das gesamet feild ausgewählt wird bei focus.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub textGradInput_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        sender.selectall()
    End Sub
    Private Sub textGradInput_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        validateGrad(sender)
    End Sub
    ''' <summary>
    ''' Clamps a degree box to 0 to 30. For example, "45" becomes "30.0", "-3" becomes "0.0", and
    ''' text that cannot convert to Single becomes "0.0". A value already in range keeps the user's
    ''' text unformatted.
    ''' </summary>
    Private Sub validateGrad(ByVal tb As TextBox)
        Try
            Dim myvalue As Single
            myvalue = tb.Text
            If myvalue > 30 Then
                tb.Text = Format(30, "0.0")
            End If
            If myvalue < 0 Then
                tb.Text = Format(0, "0.0")
            End If
        Catch ex As Exception
            tb.Text = Format(0, "0.0")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the house-part combo with 28 clInRange slices of the 0 to 30 scale. They are the whole
    ''' house (selected), two halves of 15, three of 10, four of 7.5, six of 5 and twelve of 2.5,
    ''' with captions from STxt. Each slice's bounds come from its index; the third 5-degree slice,
    ''' for example, runs from 10 to 15.
    ''' </summary>
    Private Sub fillHouseRangeCombobox(ByVal cm As ComboBox)
        cm.Items.Clear()

        Dim mycombo As clInRange

        mycombo = New clInRange(Txt(eTxt.DiaFullHouse), 0, 30)
        cm.Items.Add(mycombo)
        cm.SelectedIndex = 0

        mycombo = New clInRange(STxt(eTxt.ArrHalf, 1), 0, 15)
        cm.Items.Add(mycombo)
        mycombo = New clInRange(STxt(eTxt.ArrHalf, 2), 15, 30)
        cm.Items.Add(mycombo)

        'Dritteln
        For index As Integer = 1 To 3
            mycombo = New clInRange(index.ToString + ". " + STxt(eTxt.ArrPIHTeil, 4), (index - 1) * 10, index * 10)
            cm.Items.Add(mycombo)
        Next
        'Sechstel
        For index As Integer = 1 To 4
            mycombo = New clInRange(index.ToString + ". " + STxt(eTxt.ArrPIHTeil, 3), (index - 1) * 7.5, index * 7.5)
            cm.Items.Add(mycombo)
        Next
        'Zwölftel
        For index As Integer = 1 To 6
            mycombo = New clInRange(index.ToString + ". " + STxt(eTxt.ArrPIHTeil, 1), (index - 1) * 5, index * 5)
            cm.Items.Add(mycombo)
        Next
        'Vierundzwanzig tel
        For index As Integer = 1 To 12
            mycombo = New clInRange(index.ToString + ". " + STxt(eTxt.ArrPIHTeil, 0), (index - 1) * 2.5, index * 2.5)
            cm.Items.Add(mycombo)
        Next
    End Sub

    ''' <summary>
    ''' Shows only the inputs that belong to the filters in use. Hidden, unlike Collapsed, keeps
    ''' each control's space in the layout, so the search area does not shift. The aspect target
    ''' combo stays hidden for the unaspected kind, which needs no second planet.
    ''' </summary>
    Private Sub searchBoxesVisibility()
        'Aspekt
        If comboAspekteVon.SelectedIndex = 0 Then
            comboAspekteArt.Visibility = Visibility.Hidden
            comboAspekteZu.Visibility = Visibility.Hidden
        Else
            comboAspekteArt.Visibility = Visibility.Visible
            ' This reads the kind combo's Tag, so an item must be selected;
            ' comboAspekteVon_SelectionChanged sets a default first.
            If comboAspekteArt.SelectedItem.Tag <> AspektTypUnaspektiert Then
                comboAspekteZu.Visibility = Visibility.Visible
            Else
                comboAspekteZu.Visibility = Visibility.Hidden
            End If
        End If

        ' Zu suchender Planet in Zeichen angeben soll eingabenfelder einblennden
        If comboPlanet.SelectedIndex = 0 Then
            chkPlanetInZeichen.Visibility = Visibility.Hidden
            comboPlanetinZeichen.Visibility = Visibility.Hidden
            labZeichenGradVon.Visibility = Visibility.Hidden
            labZeichenGradBis.Visibility = Visibility.Hidden
            textZeichenGradVon.Visibility = Visibility.Hidden
            labZeichenGradVonGrad.Visibility = Visibility.Hidden
            textZeichenGradBis.Visibility = Visibility.Hidden
            labZeichenGradBisGrad.Visibility = Visibility.Hidden
            chkPlanetInHaus.Visibility = Visibility.Hidden
            comboPlanetinHaus.Visibility = Visibility.Hidden
            comboPlanetinHausTeil.Visibility = Visibility.Hidden
        Else
            chkPlanetInZeichen.Visibility = Visibility.Visible
            comboPlanetinZeichen.Visibility = Visibility.Visible
            If chkPlanetInZeichen.IsChecked Then
                labZeichenGradVon.Visibility = Visibility.Visible
                labZeichenGradBis.Visibility = Visibility.Visible
                textZeichenGradVon.Visibility = Visibility.Visible
                labZeichenGradVonGrad.Visibility = Visibility.Visible
                textZeichenGradBis.Visibility = Visibility.Visible
                labZeichenGradBisGrad.Visibility = Visibility.Visible
            Else
                labZeichenGradVon.Visibility = Visibility.Hidden
                labZeichenGradBis.Visibility = Visibility.Hidden
                textZeichenGradVon.Visibility = Visibility.Hidden
                labZeichenGradVonGrad.Visibility = Visibility.Hidden
                textZeichenGradBis.Visibility = Visibility.Hidden
                labZeichenGradBisGrad.Visibility = Visibility.Hidden
            End If
            chkPlanetInHaus.Visibility = Visibility.Visible
            If chkPlanetInHaus.IsChecked Then
                comboPlanetinHaus.Visibility = Visibility.Visible
                comboPlanetinHausTeil.Visibility = Visibility.Visible
            Else
                comboPlanetinHaus.Visibility = Visibility.Hidden
                comboPlanetinHausTeil.Visibility = Visibility.Hidden
            End If
        End If

        'Sign Von in comboHausInZeichen
        If comboHaus.SelectedIndex = 0 Then
            comboHausInZeichen.Visibility = System.Windows.Visibility.Hidden
            textHausZeichenGradVon.Visibility = Visibility.Hidden
            textHausZeichenGradBis.Visibility = Visibility.Hidden
            labHausZeichenGradVonGrad.Visibility = Visibility.Hidden
            labHausZeichenGradBisGrad.Visibility = Visibility.Hidden
            labHausZeichenGradStrich.Visibility = Visibility.Hidden
        Else
            comboHausInZeichen.Visibility = System.Windows.Visibility.Visible
            textHausZeichenGradVon.Visibility = Visibility.Visible
            textHausZeichenGradBis.Visibility = Visibility.Visible
            labHausZeichenGradVonGrad.Visibility = Visibility.Visible
            labHausZeichenGradBisGrad.Visibility = Visibility.Visible
            labHausZeichenGradStrich.Visibility = Visibility.Visible
        End If

        'TOP ENERGIE
        If comboEnergie1.SelectedIndex > 0 Then
            comboEnergie2.Visibility = Visibility.Visible
        Else
            comboEnergie2.Visibility = Visibility.Hidden
        End If

    End Sub

End Class
