' A WPF dialog for browsing, creating and deleting RTF texts, each keyed by five numbers:
' horoscope type, text category, from, to and aspect index. Each combo handler stores the chosen
' item's Tag in a _Selected field and calls SelectionChanged. That method shows the controls the
' category needs, refills the dependent combos, bolds entries that already have a text, and loads
' the matching document into RTBox. _InitDone is False during construction, during
' SelectionChanged and while the text-set list is refilled, so combo changes made by code do not
' start nested reloads. The buttons create a placeholder text, delete it, open it in WordPad, or
' add and remove text sets, then refresh through loadText and highlightExisting or
' SelectionChanged.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class diaTexteEdit

    ''' <summary>
    ''' The five selection fields hold Tag values of the chosen combo items and start at 1. They are
    ''' always passed to mDBTexte in the order type, category, from, to, index.
    ''' </summary>
    Dim _SelectedCategory As Integer = 1
    Dim _SelectedFrom As Integer = 1
    Dim _SelectedTo As Integer = 1
    Dim _SelectedIndex As Integer = 1
    Dim _SelectedHoroskopType As Integer = 1
    Dim _SelectedTextType As mDBTexte.eTextCategory
    ''' <summary>
    ''' Re-entrancy guard: while False, every combo SelectionChanged handler and SelectionChanged
    ''' itself return without doing anything.
    ''' </summary>
    Dim _InitDone As Boolean
    ''' <summary>
    ''' Reset in loadText before the document lookup it is passed to, and read by comWordPad_Click
    ''' to decide whether a plain copy must be written before WordPad starts.
    ''' </summary>
    Dim _isEncrypted As Boolean = False
    ''' <summary>
    ''' Module name written with each log entry from this dialog.
    ''' </summary>
    Dim _Module As String = "diaTexteEdit"

    Friend Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Insert code required on object creation below this point.
        InitLanguage()
        ' Everything is filled while _InitDone is still False, so the fills trigger no reloads;
        ' one explicit SelectionChanged at the end then builds the first view.
        ComboHoroskoptyp.Items.Clear()
        ' Only types 1 to 9 and 18 get an entry, and each Tag carries the type number, so list
        ' position and type differ past 9. For example, index 9 holds Tag 18. Index 0 is type 1,
        ' which matches the default of _SelectedHoroskopType.
        For i As Integer = 1 To 21
            If i <= 9 Or i = 18 Then
                Dim NewLabel As New Label
                NewLabel.Padding = New Thickness(1)
                NewLabel.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, i)
                NewLabel.Tag = i
                ComboHoroskoptyp.Items.Add(NewLabel)
            End If
        Next i
        ComboHoroskoptyp.SelectedIndex = 0
        fillComboTextSet()
        mDBTexte.fillComboTextCategory(ComboCategory, 0)
        mPlaneten.FillComboName(ComboFrom, _SelectedFrom, False)
        _InitDone = True
        SelectionChanged()
    End Sub
    ''' <summary>
    ''' Scans slots 1 to 100 and lists each slot with a non-empty set name, using the slot number as
    ''' Tag. Slots left empty by deleted sets are skipped. Only the active set's entry gets
    ''' selected.
    ''' </summary>
    Private Sub fillComboTextSet()
        Dim label1 As Label
        Dim textSetName As String
        Dim textsetIndex, foundTag, i As Integer

        ComboTextset.Items.Clear()
        textsetIndex = mDBTexte.activeText()
        foundTag = -1
        For i = 1 To 100
            textSetName = mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetName, i, 0, "")
            If (textSetName.Length > 0) Then
                label1 = New Label
                label1.Content = textSetName
                label1.Padding = New Thickness(1)
                label1.Tag = i
                ComboTextset.Items.Add(label1)
                If textsetIndex = i Then
                    ' IndexOf gives the list position, not the slot. For example, sets in slots 1,
                    ' 2 and 5 with slot 5 active give position 2.
                    foundTag = ComboTextset.Items.IndexOf(label1)
                End If
            End If
        Next i
        ' If the active slot is not listed, the combo is left with no selection after Clear, and
        ' loadText then shows the placeholder with Create disabled.
        If foundTag >= 0 Then
            ComboTextset.SelectedIndex = foundTag
        End If
    End Sub
    ''' <summary>
    ''' Switching the set changes which stored documents are read, so the active set is updated
    ''' first and the whole view is rebuilt.
    ''' </summary>
    Private Sub ComboTextset_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboTextset.SelectionChanged
        If _InitDone Then
            mDBTexte.setActiveTextSet(ComboTextset.SelectedItem.tag)
            SelectionChanged()
        End If
    End Sub
    Private Sub ComboCategory_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboCategory.SelectionChanged
        If _InitDone Then
            ' When the selection is cleared, for example during a refill, the previous category is
            ' kept.
            If sender.SelectedItem IsNot Nothing Then
                _SelectedCategory = sender.SelectedItem.tag
            End If
            SelectionChanged()
        End If
    End Sub
    ''' <summary>
    ''' The from value is shared by categories 2 to 6 and survives category changes.
    ''' </summary>
    Private Sub ComboFrom_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboFrom.SelectionChanged
        If _InitDone Then
            If sender.selecteditem IsNot Nothing Then
                _SelectedFrom = sender.selecteditem.tag
            End If
            SelectionChanged()
        End If
    End Sub
    ''' <summary>
    ''' ComboTo holds signs, houses or planets depending on the category, and _SelectedTo keeps its
    ''' number across those switches.
    ''' </summary>
    Private Sub ComboTo_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboTo.SelectionChanged
        If _InitDone Then
            If sender.selecteditem IsNot Nothing Then
                _SelectedTo = sender.selecteditem.tag
            End If
            SelectionChanged()
        End If
    End Sub
    ''' <summary>
    ''' The aspect index is used as the fifth key part only when category 6 shows this combo.
    ''' Otherwise it still holds its last value.
    ''' </summary>
    Private Sub ComboAspekt_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboAspekt.SelectionChanged
        If _InitDone Then
            If (sender.selecteditem IsNot Nothing) Then
                _SelectedIndex = sender.selecteditem.tag
            End If
            SelectionChanged()
        End If
    End Sub
    ''' <summary>
    ''' Changing the type also changes the from/to captions for categories 4 and 6, so the full
    ''' rebuild is needed.
    ''' </summary>
    Private Sub ComboHoroskoptyp_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboHoroskoptyp.SelectionChanged
        If _InitDone Then
            If sender.selecteditem IsNot Nothing Then
                _SelectedHoroskopType = sender.SelectedItem.Tag
            End If
            SelectionChanged()
        End If
    End Sub
    ''' <summary>
    ''' _InitDone is cleared for the whole run because refilling ComboTo and ComboAspekt raises
    ''' their SelectionChanged events. It is set again only after the text is loaded.
    ''' </summary>
    Private Sub SelectionChanged()
        If _InitDone Then
            _InitDone = False
            ' Every optional control is hidden and the from/to captions are reset to planet/house,
            ' then each category turns on only what it needs.
            ComboHoroskoptyp.Visibility = Visibility.Hidden
            ComboFrom.Visibility = Visibility.Hidden
            ComboTo.Visibility = Visibility.Hidden
            ComboAspekt.Visibility = Visibility.Hidden
            labHoroskopType.Visibility = Visibility.Hidden
            labFrom.Visibility = Visibility.Hidden
            labTo.Visibility = Visibility.Hidden
            labAspect.Visibility = Visibility.Hidden
            labTo.Content = mTexts.Txt(mTexts.eTxt.DiaHouse)
            labFrom.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet)
            ' Category 1 needs only the type, 2 and 5 add a planet in ComboFrom, 3 pairs the
            ' planet with a zodiac sign, 4 with a house, and 6 with a second planet plus an
            ' aspect.
            If _SelectedCategory = 1 Then
                labHoroskopType.Visibility = Visibility.Visible
                ComboHoroskoptyp.Visibility = Visibility.Visible
            ElseIf _SelectedCategory = 2 Then
                labHoroskopType.Visibility = Visibility.Visible
                ComboHoroskoptyp.Visibility = Visibility.Visible
                labFrom.Visibility = Visibility.Visible
                ComboFrom.Visibility = Visibility.Visible
            ElseIf _SelectedCategory = 3 Then
                labHoroskopType.Visibility = Visibility.Visible
                ComboHoroskoptyp.Visibility = Visibility.Visible
                labFrom.Visibility = Visibility.Visible
                ComboFrom.Visibility = Visibility.Visible
                labTo.Content = mTexts.Txt(mTexts.eTxt.ZodiacSign)
                labTo.Visibility = Visibility.Visible
                mTierkreis.FillComboName(ComboTo, _SelectedTo, False)
                ComboTo.Visibility = Visibility.Visible
            ElseIf _SelectedCategory = 4 Then
                labHoroskopType.Visibility = Visibility.Visible
                ComboHoroskoptyp.Visibility = Visibility.Visible
                labFrom.Visibility = Visibility.Visible
                ComboFrom.Visibility = Visibility.Visible
                ' For types 7, 8, 9 and 18 the captions read as a transiting planet in a house of
                ' type 1. Type 6 labels the planet with type 1 "1" and the house with type 1 "2".
                ' Any other type keeps the defaults set above.
                If _SelectedHoroskopType = 7 Or _SelectedHoroskopType = 8 _
                    Or _SelectedHoroskopType = 9 Or _SelectedHoroskopType = 18 Then
                    labTo.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, 1) + " " + mTexts.Txt(mTexts.eTxt.DiaHouse)
                    labFrom.Content = mTexts.Txt(mTexts.eTxt.DiaTransitingPlanet)
                ElseIf _SelectedHoroskopType = 6 Then
                    labFrom.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet) + " " + mTexts.STxt(mTexts.eTxt.HoroskopType, 1) + " 1"
                    labTo.Content = mTexts.Txt(mTexts.eTxt.DiaHouse) + " " + mTexts.STxt(mTexts.eTxt.HoroskopType, 1) + " 2"
                End If
                labTo.Visibility = Visibility.Visible
                ' ComboTo is refilled on every rebuild, so its items switch to house numbers
                ' whenever category 4 is chosen.
                mHouse.HousesFillComboNumber(ComboTo, _SelectedTo)
                ComboTo.Visibility = Visibility.Visible
            ElseIf _SelectedCategory = 5 Then
                labHoroskopType.Visibility = Visibility.Visible
                ComboHoroskoptyp.Visibility = Visibility.Visible
                labFrom.Visibility = Visibility.Visible
                ComboFrom.Visibility = Visibility.Visible
            ElseIf _SelectedCategory = 6 Then
                labHoroskopType.Visibility = Visibility.Visible
                ComboHoroskoptyp.Visibility = Visibility.Visible
                ' Same caption choice as category 4, with "Planet 1" / "Planet 2" used for all
                ' remaining types.
                If _SelectedHoroskopType = 7 Or _SelectedHoroskopType = 8 _
                    Or _SelectedHoroskopType = 9 Or _SelectedHoroskopType = 18 Then
                    labTo.Content = mTexts.Txt(mTexts.eTxt.DiaRadixPlanet)
                    labFrom.Content = mTexts.Txt(mTexts.eTxt.DiaTransitingPlanet)
                ElseIf _SelectedHoroskopType = 6 Then
                    labFrom.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet) + " " + mTexts.STxt(mTexts.eTxt.HoroskopType, 1) + " 1"
                    labTo.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet) + " " + mTexts.STxt(mTexts.eTxt.HoroskopType, 1) + " 2"
                Else
                    labFrom.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet) + " 1"
                    labTo.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet) + " 2"
                End If
                labFrom.Visibility = Visibility.Visible
                ComboFrom.Visibility = Visibility.Visible
                labTo.Visibility = Visibility.Visible
                mPlaneten.FillComboName(ComboTo, _SelectedTo, False)
                ComboTo.Visibility = Visibility.Visible
                labAspect.Visibility = Visibility.Visible
                mAspekte.AspektFillCombo(ComboAspekt, _SelectedIndex)
                ComboAspekt.Visibility = Visibility.Visible
            ElseIf _SelectedCategory = 7 Or _SelectedCategory = 8 Or _SelectedCategory = 9 Then
                ' no further selection needed
            End If
            ' Highlighting runs before loading so both see the selection fields exactly as this
            ' rebuild left them.
            highlightExisting()
            loadText()
            _InitDone = True
        End If
    End Sub
    ''' <summary>
    ''' Looks up the document for the current five-part key and sets the Create, Delete and WordPad
    ''' buttons from whether it exists. It then loads the RTF, or an italic not-found placeholder,
    ''' into RTBox.
    ''' </summary>
    Private Sub loadText()
        Dim MemoryStream1 As IO.MemoryStream
        Dim myEncoding As New System.Text.UTF8Encoding
        Dim str As String

        _isEncrypted = False
        ' Without a selected text set there is nothing to look up, so the placeholder is shown and
        ' Create stays disabled.
        If ComboTextset.SelectedItem IsNot Nothing Then
            str = mDBTexte.textGetDocument(_SelectedHoroskopType, _SelectedCategory, _SelectedFrom, _SelectedTo, _SelectedIndex, _isEncrypted)
        Else
            str = ""
        End If
        If (str.Length = 0) Then ' TextFile leer
            ' The closing brace ends the RTF group opened by minRTFHeader, as in comCreate_Click.
            str = mRTFManipulate.minRTFHeader() + "\i " + mTexts.Txt(mTexts.eTxt.MsgTextNotFound) + " \i0}"
            If ComboTextset.SelectedItem IsNot Nothing Then
                comCreate.IsEnabled = True
            End If
            comDeleteText.IsEnabled = False
            comWordPad.IsEnabled = False
        Else ' File vorhanden, Create sperren, löschen aktivieren
            comCreate.IsEnabled = False
            comDeleteText.IsEnabled = True
            comWordPad.IsEnabled = True
        End If
        ' Categories 12 and 13 are exempt from the licence lock. Set 1 needs isJalnorix. Set 2
        ' needs isJalnorix or isValviRel. Other sets are not restricted. This runs after the
        ' existence check, so it overrides the button states set there.
        If Not (_SelectedCategory = 12 Or _SelectedCategory = 13) Then
            If Not mLicense.isJalnorix And mDBTexte.activeText = 1 Then
                comCreate.IsEnabled = False
                comDeleteText.IsEnabled = False
                comWordPad.IsEnabled = False
            End If
            If Not mLicense.isValviRel And Not mLicense.isJalnorix And mDBTexte.activeText = 2 Then
                comCreate.IsEnabled = False
                comDeleteText.IsEnabled = False
                comWordPad.IsEnabled = False
            End If
        End If
        Dim MyContent As Byte()

        ' TextRange.Load reads from a stream, so the RTF string is encoded to UTF-8 bytes and
        ' wrapped in a MemoryStream.
        MyContent = myEncoding.GetBytes(str)
        MemoryStream1 = New IO.MemoryStream(MyContent)

        Try
            ' The range spans the whole document, so loading replaces all existing content. A load
            ' failure is shown and logged rather than thrown.
            Dim selection As New TextRange(RTBox.Document.ContentStart, RTBox.Document.ContentEnd)
            selection.Load(MemoryStream1, DataFormats.Rtf)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "diaTexteEdit\comLoad_Click")
            mDebug.Logfile(_Module, "comLoad exception: " + ex.Message, 1)
        End Try

    End Sub
    ''' <summary>
    ''' Opens the current text in WordPad. If the stored text was read as encrypted, it is first
    ''' written to the generated filename as a plain document.
    ''' </summary>
    Private Sub comWordPad_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comWordPad.Click
        Dim ret As String
        Dim myProcessStartInfo As System.Diagnostics.ProcessStartInfo

        ' Repeats at click time the set-1 licence rule that loadText applies to the button states.
        If Not (_SelectedCategory = 12 Or _SelectedCategory = 13) AndAlso (mDBTexte.activeText = 1 _
            And Not mLicense.isJalnorix) Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextEditNotAllowed), mTexts.Txt(mTexts.eTxt.HeadTextEditor))
            Exit Sub
        End If
        ' The generated name has no extension, since ".rtf" is appended when WordPad is started.
        ret = mDBTexte.textGetFilename(_SelectedHoroskopType, _SelectedCategory, _SelectedFrom, _SelectedTo, _SelectedIndex, True)
        If _isEncrypted Then ' Write Decrypted Text for Wordpad
            Dim tDoc As String
            tDoc = mDBTexte.textGetDocument(_SelectedHoroskopType, _SelectedCategory, _SelectedFrom, _SelectedTo, _SelectedIndex, _isEncrypted)
            If tDoc.Length > 0 Then
                ' An empty filename stops the click here, before a plain copy would be written.
                If ret.Length = 0 Then
                    MessageBox.Show("Internal Error generating Filename", "Filename Error")
                    Exit Sub
                End If
                mDBTexte.textWriteDocument(tDoc, ret, False)
            End If
        End If
        ' The path is wrapped in quotes so that a directory containing spaces reaches WordPad as
        ' one argument.
        myProcessStartInfo = New System.Diagnostics.ProcessStartInfo("wordpad.exe", """" + ret + ".rtf""")
        Try
            System.Diagnostics.Process.Start(myProcessStartInfo)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "diaTexteEdit\comWordPad_Click")
            mDebug.Logfile(_Module, "comWordPad exception: " + ex.Message, 1)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a text set in the first free slot from 2 upward. For example, with slots 1 to 3 used,
    ''' the new set gets slot 4. Its name and path are stored, its folder is created under
    ''' DatabaseDir\text\, it becomes active, and the list is rebuilt.
    ''' </summary>
    Private Sub comNewSet_Click(sender As Object, e As RoutedEventArgs) Handles comNewSet.Click
        Dim dia As DiaTextsNewSet = New DiaTextsNewSet
        Dim textsetID As Integer
        Dim textsetName As String
        Dim textPath As String
        Dim textDir As String

        dia.ShowDialog()
        ' Nothing happens unless the dialog returned both a non-empty name and a non-empty path.
        If Not (dia.TSname.Length <= 0 Or dia.path.Length <= 0) Then
            textsetID = 2 ' Default can't be deleted
            Do While mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetName, textsetID, 0, "").Length > 0
                textsetID += 1
            Loop
            ' fillComboTextSet scans only slots 1 to 100, so a set in slot 101 could never be
            ' listed and is refused.
            If textsetID > 100 Then
                MessageBox.Show("To many Text Set, no space left", "diaTexteEdit\comNewSet_Click")
                Exit Sub
            End If
            textsetName = dia.TSname
            textPath = dia.path
            mDBTexte.textSetParameter(mDBTexte.eTextParameter.textSetName, textsetID, 0, 0, textsetName)
            mDBTexte.textSetParameter(mDBTexte.eTextParameter.textSetPath, textsetID, 0, 0, textPath)
            textDir = mDatabase.DatabaseDir + "\text\" + textPath
            If Not System.IO.Directory.Exists(textDir) Then
                System.IO.Directory.CreateDirectory(textDir)
            End If
            mDBTexte.setActiveTextSet(textsetID)
            ' textRefCreateFile runs after setActiveTextSet, once the new set is active.
            mDBTexte.textRefCreateFile()
            ' The refill selects the new entry, so _InitDone is dropped to stop that selection
            ' from triggering a reload; one explicit SelectionChanged follows.
            _InitDone = False
            fillComboTextSet()
            _InitDone = True
            SelectionChanged()
        End If
    End Sub
    ''' <summary>
    ''' Deletes the set selected in the combo after confirmation by removing its name and path
    ''' parameters. That frees the slot for comNewSet and drops it from the list.
    ''' </summary>
    Private Sub comDeleteSet_Click(sender As Object, e As RoutedEventArgs) Handles comDeleteSet.Click
        Dim l1 As Label
        Dim form1 As String
        Dim path1 As String

        l1 = ComboTextset.SelectedItem
        If l1 IsNot Nothing Then
            ' The licence checks look at the active set, while the deletion acts on the Tag of the
            ' selected combo item.
            If mDBTexte.activeText = 1 And Not mLicense.isJalnorix Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextSetDeleteNotAllowed), mTexts.Txt(mTexts.eTxt.MsgHeadDeleteTextSet))
                Exit Sub
            End If
            If mDBTexte.activeText = 2 And Not mLicense.isJalnorix And Not mLicense.isValviRel Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextSetDeleteNotAllowed), mTexts.Txt(mTexts.eTxt.MsgHeadDeleteTextSet))
                Exit Sub
            End If

            ' Slots 1 and 2 are never removed; the click ends silently for them and for an entry
            ' with empty content.
            If l1.Content.length <= 0 Or l1.Tag < 3 Then ' Default or empty TextSet kann nicht gelöscht werden
                Exit Sub
            End If
            form1 = mTexts.Txt(mTexts.eTxt.MsgDeleteTextSet) + vbCrLf + l1.Content
            If MessageBox.Show(form1, mTexts.Txt(mTexts.eTxt.MsgHeadDeleteTextSet), MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                ' The path is read before the parameters are deleted, with "default" as the
                ' fallback when none is stored.
                path1 = mDatabase.DatabaseDir + "\text\" + mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetPath, l1.Tag, 0, "default")
                mDebug.Logfile(_Module, "Delete Textdirectory: " + path1, 0)
                mDBTexte.textDeleteParameter(mDBTexte.eTextParameter.textSetName, l1.Tag, 0, 0)
                mDBTexte.textDeleteParameter(mDBTexte.eTextParameter.textSetPath, l1.Tag, 0, 0)
                _InitDone = False
                fillComboTextSet()
                _InitDone = True
                SelectionChanged()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uses the same licence gates as the button states in loadText, with categories 12 and 13
    ''' exempt.
    ''' </summary>
    Private Sub comDeleteText_Click(sender As Object, e As RoutedEventArgs) Handles comDeleteText.Click
        If Not (_SelectedCategory = 12 Or _SelectedCategory = 13) Then
            If mDBTexte.activeText = 1 And Not mLicense.isJalnorix Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextEditNotAllowed), mTexts.Txt(mTexts.eTxt.HeadTextEditor))
                Exit Sub
            End If
            If mDBTexte.activeText = 2 And Not mLicense.isJalnorix And Not mLicense.isValviRel Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextEditNotAllowed), mTexts.Txt(mTexts.eTxt.HeadTextEditor))
                Exit Sub
            End If
        End If
        mDBTexte.textDeleteDocument(_SelectedHoroskopType, _SelectedCategory, _SelectedFrom, _SelectedTo, _SelectedIndex)
        ' Reloading shows the placeholder and re-enables Create, and re-highlighting drops the
        ' bold marker of the deleted text.
        loadText()
        highlightExisting()
    End Sub
    ''' <summary>
    ''' Writes a one-paragraph heading as the new text and then reloads it. The heading is the type
    ''' name followed by the visible combo captions for the category. For example, category 6 with
    ''' from A, to B and aspect C gives header + type + " A B C\par}".
    ''' </summary>
    Private Sub comCreate_Click(sender As Object, e As RoutedEventArgs) Handles comCreate.Click
        Dim line As String
        Dim lblFrom As Label
        Dim lblto, lblAspekt As Object
        Dim tName, tTo, tAspekt As String
        Dim filename As String

        If Not (_SelectedCategory = 12 Or _SelectedCategory = 13) Then
            If mDBTexte.activeText = 1 And Not mLicense.isJalnorix Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgTextEditNotAllowed), mTexts.Txt(mTexts.eTxt.HeadTextEditor))
                Exit Sub
            End If
        End If
        line = mRTFManipulate.minRTFHeader + mTexts.STxt(mTexts.eTxt.HoroskopType, _SelectedHoroskopType) + " "
        lblFrom = ComboFrom.SelectedItem
        lblto = ComboTo.SelectedItem
        lblAspekt = ComboAspekt.SelectedItem
        tTo = ""
        tName = ""
        tAspekt = ""
        ' Each caption stays empty when its combo has no selection, so the heading is still built.
        If lblFrom IsNot Nothing Then
            tName = lblFrom.Content
        End If
        If lblto IsNot Nothing Then
            tTo = lblto.Content
        End If
        If lblAspekt IsNot Nothing Then
            tAspekt = lblAspekt.Content
        End If
        Select Case _SelectedCategory
            Case 1
                line = line + mTexts.STxt(mTexts.eTxt.TextCategory, _SelectedCategory)
            Case 2
                line = line + mTexts.STxt(mTexts.eTxt.TextCategory, _SelectedCategory) + " " + tName
            Case 3
                line = line + tName + " " + tTo
            Case 4
                line = line + tName + " " + tTo
            Case 6
                line = line + tName + " " + tTo + " " + tAspekt
            Case 5
                line = line + tName + " " + mTexts.Txt(mTexts.eTxt.TxRetrograd)
            ' Categories 12 and 13 restart the heading from the header, so it carries only the
            ' category name and no type. Categories without a case keep just the type name.
            Case 12, 13
                line = mRTFManipulate.minRTFHeader + mTexts.STxt(mTexts.eTxt.TextCategory, _SelectedCategory)
        End Select
        ' "\par}" ends the paragraph and closes the RTF group opened by the header.
        line += "\par}"
        filename = mDBTexte.textGetFilename(_SelectedHoroskopType, _SelectedCategory, _SelectedFrom, _SelectedTo, _SelectedIndex, True)
        If filename.Length = 0 Then
            MessageBox.Show("Internal Error generating Filename", "Filename Error")
            Exit Sub
        End If
        ' New texts are always written unencrypted, and the flag is reset to match.
        _isEncrypted = False
        mDBTexte.textWriteDocument(line, filename, _isEncrypted)
        loadText()
        highlightExisting()
    End Sub
    ''' <summary>
    ''' Sets every item in the four combos to normal weight, then bolds the items that already have
    ''' a text. This happens only in the combo that varies for the current category: types for 1,
    ''' from for 2 and 5, to for 3 and 4, aspects for 6. The other key parts use the current
    ''' selections or 0.
    ''' </summary>
    Private Sub highlightExisting()
        Dim i As Integer
        Dim l1 As Label
        Dim temp As Boolean

        For i = 0 To ComboHoroskoptyp.Items.Count - 1
            l1 = ComboHoroskoptyp.Items(i)
            l1.FontWeight = FontWeights.Normal
            If _SelectedCategory = 1 Then
                ' temp only receives the second result of textFileExisting and is never read.
                If mDBTexte.textFileExisting(l1.Tag, _SelectedCategory, 0, 0, 0, temp) Then
                    l1.FontWeight = FontWeights.Bold
                End If
            End If
        Next i
        For i = 0 To ComboFrom.Items.Count - 1
            l1 = ComboFrom.Items(i)
            l1.FontWeight = FontWeights.Normal
            If _SelectedCategory = 2 Or _SelectedCategory = 5 Then
                If mDBTexte.textFileExisting(_SelectedHoroskopType, _SelectedCategory, l1.Tag, 0, 0, temp) Then
                    l1.FontWeight = FontWeights.Bold
                End If
            End If
        Next i
        For i = 0 To ComboTo.Items.Count - 1
            l1 = ComboTo.Items(i)
            l1.FontWeight = FontWeights.Normal
            If _SelectedCategory = 3 Or _SelectedCategory = 4 Then
                If mDBTexte.textFileExisting(_SelectedHoroskopType, _SelectedCategory, _SelectedFrom, l1.Tag, 0, temp) Then
                    l1.FontWeight = FontWeights.Bold
                End If
            End If
        Next i
        For i = 0 To ComboAspekt.Items.Count - 1
            l1 = ComboAspekt.Items(i)
            l1.FontWeight = FontWeights.Normal
            If _SelectedCategory = 6 Then
                If mDBTexte.textFileExisting(_SelectedHoroskopType, _SelectedCategory, _SelectedFrom, _SelectedTo, l1.Tag, temp) Then
                    l1.FontWeight = FontWeights.Bold
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Reads the current document again without rebuilding the combos, so changes saved outside the
    ''' dialog, for example from WordPad, become visible.
    ''' </summary>
    Private Sub comUpdate_Click(sender As Object, e As RoutedEventArgs) Handles comUpdate.Click
        loadText()
    End Sub

    ''' <summary>
    ''' F1 opens the help topic for this dialog.
    ''' </summary>
    Private Sub Me_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.F1 Then
            mHelpProvider.HelpCall("85100")
        End If
    End Sub

    ''' <summary>
    ''' Sets the window title, group headers, labels and button captions from mTexts. The from/to
    ''' captions set here are overwritten by SelectionChanged according to the category.
    ''' </summary>
    Private Sub InitLanguage()
        Me.Title = mTexts.Txt(mTexts.eTxt.HeadTextEditor)
        grpTextSet.Header = mTexts.Txt(mTexts.eTxt.TextSet)
        labHoroskopType.Content = mTexts.Txt(mTexts.eTxt.DiaHoroskopType)
        labTextCategory.Content = mTexts.Txt(mTexts.eTxt.TextCategoryString)
        labFrom.Content = mTexts.Txt(mTexts.eTxt.DiaPlanet)
        labTo.Content = mTexts.Txt(mTexts.eTxt.DiaTo)
        labAspect.Content = mTexts.Txt(mTexts.eTxt.DiaAspect)
        grpMain.Header = mTexts.Txt(mTexts.eTxt.DiaConstellation)
        comCreate.Content = mTexts.Txt(mTexts.eTxt.DiaCreateText)
        comWordPad.Content = mTexts.Txt(mTexts.eTxt.DiaStartWordpad)
        comNewSet.Content = mTexts.Txt(mTexts.eTxt.DiaNewTextSet)
        comDeleteSet.Content = mTexts.Txt(mTexts.eTxt.DiaDeleteTextSet)
        comDeleteText.Content = mTexts.Txt(mTexts.eTxt.DiaDeleteText)
        comUpdate.Content = mTexts.Txt(mTexts.eTxt.DiaUpdate)
    End Sub

End Class
