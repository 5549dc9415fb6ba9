' Imports a comma-separated chart export file back into the horoscope database from a WPF dialog.
' ButtonImport_Click runs ImportHoroskop on the UI thread. ImportHoroskop reads the file row by
' row, switches section on bracketed header rows such as "[Person]" and hands each data row to
' ImportHoroskopV3, which writes persons, date/time, places, folders, notes, Stichwort entries and
' relations through the service modules. File IDs are mapped to new database IDs in two in-memory
' translation lists, so person, folder and Stichwort rows must come before the rows that refer to
' them. Skips, warnings and errors go to an append-mode log that WriteLogfile opens lazily and
' ImportHoroskop closes at the end.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports System.Windows.Input

Public Class DiaExportImport

    ''' <summary>
    ''' Opened by the first WriteLogfile call and set back to Nothing when a call passes pClose, so
    ''' one writer stays open for one import run.
    ''' </summary>
    Private _LogFile As IO.StreamWriter

    ''' <summary>
    ''' Maps a person ID from the import file to the database ID it received. It also keeps the
    ''' row's horoscope type, which section-3 rows read back to decide whether a place lookup is
    ''' done.
    ''' </summary>
    Private Structure HorIDTranslationItem
        Public InterfaceID As Integer
        Public HoroskopType As Integer
        Public NewID As Integer
    End Structure
    ''' <summary>
    ''' Kind tag for the generic list, so a folder and a Stichwort that share a file ID map to
    ''' different targets.
    ''' </summary>
    Private Enum eIDType
        Folder
        Stichwort
    End Enum
    ''' <summary>
    ''' Maps a folder or Stichwort ID from the file to its database ID; lookups must match both
    ''' InterfaceID and Type.
    ''' </summary>
    Private Structure IDTranslationItem
        Public InterfaceID As Integer
        Public TargetID As Integer
        Public Type As eIDType
    End Structure
    Private _Filename As String
    ''' <summary>
    ''' Both translation lists are cleared at the start of each import and filled as section 1, 4
    ''' and 6 rows are read, so the mappings are valid only within one file.
    ''' </summary>
    Private _HorIDTranslationList As List(Of HorIDTranslationItem)
    Private _GenericIDTranslationList As List(Of IDTranslationItem)
    ''' <summary>
    ''' Polled by the read loop, which keeps reading only while this is False.
    ''' </summary>
    Private _Cancel As Boolean

    Private TZ As String = ","      'Trennzeichen
    ''' <summary>
    ''' Set by any WriteLogfile call with isError True and reset at each import start; if set when
    ''' the import ends, the user is offered the log file.
    ''' </summary>
    Private ImportErrors As Boolean

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        InitLanguage()

        AddHandler TextBoxImportDatei.GotFocus, AddressOf TextBox_GotFocus
        _HorIDTranslationList = New List(Of HorIDTranslationItem)
        _GenericIDTranslationList = New List(Of IDTranslationItem)

        _Filename = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 0, _
                 mParameter.eParameterID.PARIDExportFile, My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Horoskope.csv")
        TextBoxImportDatei.Text = _Filename
        ' With the box disabled, the path can be changed only through the file dialog in
        ' ButtonImportFile_Click.
        TextBoxImportDatei.IsEnabled = False
        LabProgressText.Content = ""
        ProgressBar.Value = 0
        ButtonImportClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)
        _Cancel = False
        TextBoxImportDatei.Focus()
    End Sub
    ''' <summary>
    ''' Selects all text of whatever raised GotFocus; sender is typed Object, so these members are
    ''' bound late at run time.
    ''' </summary>
    Private Sub TextBox_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        sender.selectionstart = 0
        sender.selectionlength = sender.text.length

    End Sub

    ''' <summary>
    ''' Runs the whole import synchronously. While it runs, the close button shows the cancel text
    ''' because a click on it sets _Cancel for the read loop.
    ''' </summary>
    Private Sub ButtonImport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonImport.Click
        ButtonImportClose.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
        Cursor = Cursors.Wait

        ImportHoroskop()

        ButtonImportClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)
        Cursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Reads the file named in the text box. Header rows set the current section and its expected
    ''' row count, and data rows go to ImportHoroskopV3. The loop ends at end of file, on cancel or
    ''' on a stopping error. Everything written so far is then committed, the used path is stored
    ''' and the log is closed.
    ''' </summary>
    Private Sub ImportHoroskop()
        Dim FieldAr() As String
        Dim version As Integer
        Dim section As Integer
        Dim line As Integer
        Dim linecounter As Integer
        Dim linesection As Integer
        Dim sectiontextContent = mTexts.Txt(mTexts.eTxt.DiaImportSection)
        Dim ImportedCount As Integer
        Dim filename As String
        Dim result As MessageBoxResult
        result = MessageBoxResult.None

        ' Per-run state is reset so a second import from the same dialog starts with no stale ID
        ' mappings or error flag.
        ImportErrors = False
        _HorIDTranslationList.Clear()
        _GenericIDTranslationList.Clear()
        filename = TextBoxImportDatei.Text
        ' This exit happens before the log is opened, so a missing file leaves no log entry.
        If Not My.Computer.FileSystem.FileExists(filename) Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgFileNotFound) & ": " & filename)
            Exit Sub
        End If
        ' The first write of a run: it opens the log and writes a timestamp separator line before
        ' the text.
        WriteLogfile("Start data import", True, True)

        ' Yes deletes all charts before any row is read, No imports on top of the existing data,
        ' and Cancel closes the log and stops.
        If CheckBoxDeleteAll.IsChecked Then
            result = MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgDeleteAllQuestion), "Import", MessageBoxButton.YesNoCancel)
            If result = MessageBoxResult.Yes Then
                mDBServiceHoroskop.DeleteAllHoroskopes()
                WriteLogfile("Delete all Charts from Database", False)
            ElseIf result = MessageBoxResult.Cancel Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgImportCancelled), "Import", MessageBoxButton.OK)
                WriteLogfile("Import cancelled", False, False, True)
                Exit Sub
            End If
        End If

        ImportedCount = 0
        line = 0
        Dim LastRecOk As Boolean = False
        ' Default used when the file has no [Version] row; below, only the value 2 is handled
        ' specially.
        version = 37
        ' The file is read with the platform's default encoding, and fields are split on TZ.
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename, System.Text.Encoding.Default)
            MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            MyReader.SetDelimiters(TZ)
            ' The stop flag is set when the file ends, a line cannot be parsed or holds a
            ' non-numeric number, a V2 file is met
            ' or ImportHoroskopV3 returns False; _Cancel is set by the Close button, reached
            ' through DoEvents below.
            While Not MyReader.EndOfData And LastRecOk = False And Not _Cancel

                Try
                    FieldAr = MyReader.ReadFields()
                    ' line counts every row read, headers and remarks included, and appears in
                    ' error messages; linesection counts rows since the last header and drives the
                    ' progress bar.
                    line += 1
                    linesection += 1
                    If FieldAr(0) = "REMARK" Then
                        ' Kommentarzeile wird übersprungen
                    ElseIf FieldAr(0) = "[Version]" Then
                        ' For a row "[Version],3", version becomes 3; a non-numeric value throws
                        ' InvalidCastException, which stops the loop.
                        version = CInt(FieldAr(1))
                        WriteLogfile("Interface Version: " & version, False)
                    ElseIf FieldAr(0) = "[Person]" Then
                        ' Each header row carries the row count of its section in column 1, kept
                        ' in linecounter for the progress bar. Both [Person_Ref] and
                        ' [PersonDateTime] select section 2.
                        linecounter = CInt(FieldAr(1))
                        section = 1
                        linesection = 0
                        WriteLogfile("Starting with Section 1", False)
                    ElseIf FieldAr(0) = "[Person_Ref]" Then
                        linecounter = CInt(FieldAr(1))
                        section = 2
                        linesection = 0
                        WriteLogfile("Starting with Section 2 - Version V2", False)
                    ElseIf FieldAr(0) = "[PersonDateTime]" Then
                        linecounter = CInt(FieldAr(1))
                        section = 2
                        linesection = 0
                        WriteLogfile("Starting with Section 2 - Version V3", False)
                    ElseIf FieldAr(0) = "[PersonOrt]" Then
                        linecounter = CInt(FieldAr(1))
                        section = 3
                        linesection = 0
                        WriteLogfile("Starting with Section 3 - Version V3", False)
                    ElseIf FieldAr(0) = "[Folder]" Then
                        linecounter = CInt(FieldAr(1))
                        section = 4
                        linesection = 0
                        WriteLogfile("Starting with Section 4 - Version V3", False)
                    ElseIf FieldAr(0) = "[Note]" Then
                        linecounter = CInt(FieldAr(1))
                        section = 5
                        linesection = 0
                        WriteLogfile("Starting with Section 5 - Version V3", False)
                    ElseIf FieldAr(0) = "[Stichwort]" Then
                        linecounter = CInt(FieldAr(1))
                        section = 6
                        linesection = 0
                        WriteLogfile("Starting with Section 6 - Version V3", False)
                    ElseIf FieldAr(0) = "[PPRelation]" Then
                        linecounter = CInt(FieldAr(1))
                        section = 7
                        linesection = 0
                        WriteLogfile("Starting with Section 7 - Version V3", False)
                    ElseIf version = 2 Then
                        MessageBox.Show("Interface files from Aquarius V2 are not supported", "Import Error")
                        LastRecOk = True
                    ElseIf Not ImportHoroskopV3(section, FieldAr) Then
                        LastRecOk = True
                    ElseIf section = 1 Then
                        ' The count rises for each section-1 row where ImportHoroskopV3 returns
                        ' True, which includes rows it logged and skipped.
                        ImportedCount += 1
                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox(mTexts.Txt(mTexts.eTxt.MsgErrorLine) & " " & CStr(line) & vbNewLine & ex.Message)
                    WriteLogfile("Error in line " & CStr(line) & vbNewLine & ex.Message, True)
                    LastRecOk = True
                Catch ex As InvalidCastException
                    MsgBox(mTexts.Txt(mTexts.eTxt.MsgErrorLine) & " " & CStr(line) & vbNewLine & ex.Message)
                    WriteLogfile("Error in line " & CStr(line) & vbNewLine & ex.Message, True)
                    LastRecOk = True
                End Try
                ' Example: after "[Folder],40" and 10 folder rows, linesection is 10, so the bar
                ' shows 10 / 40 * 100 = 25 and the label reads section "4/7". Before any header,
                ' linecounter is 0 and the division is skipped.
                If linecounter > 0 Then
                    LabProgressText.Content = sectiontextContent & " " & section.ToString & "/7"
                    ProgressBar.Value = linesection / linecounter * 100
                Else
                    ProgressBar.Value = 0
                    LabProgressText.Content = ""
                End If
                System.Windows.Forms.Application.DoEvents()
            End While
            MyReader.Close()
        End Using
        ' The steps from here on run however the loop ended, including cancel and error stops, so
        ' rows written before the stop are still committed.
        MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgNumberImported) & ": " & ImportedCount)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDExportFile, filename, True)
        mPPRelation.commit()
        mDBServiceHoroskop.commit()
        ProgressBar.Value = 0
        LabProgressText.Content = ""
        WriteLogfile("Number of importet Charts: " & ImportedCount, False)
        WriteLogfile("", False, True, True)       'WriteLogfile muss geclosed werden
        ' The offered path matches the one WriteLogfile writes to; Process.Start opens it with the
        ' program associated with .TXT files.
        If ImportErrors Then
            If MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgImportErrorsFound), "Import", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Process.Start(mDatabase.GetDatabaseDir() & "\ImportLogfile.TXT")
            End If
        End If

    End Sub
    ''' <summary>
    ''' First checks the column count for the section, then maps file IDs through the translation
    ''' lists and calls the service modules. Rows with bad values, unknown IDs or unknown places are
    ''' logged and return True. Failed database writes return False, as do short folder, note and
    ''' Stichwort rows.
    ''' </summary>
    Private Function ImportHoroskopV3(pSection As Integer, pRow() As String) As Boolean
        '================================================================================
        'Schreibt einen Datensatz der Importdatei in die Datenbank
        'pSection: 1 = Personendaten; 2 = DateTime; 3 = Ort; 4 = Folder; 5 = Notiz; 6 = Stichwort; 7 = PPRelation
        'False: Import abbrechen
        '=================================================================================
        Dim myPersonItem As New mDBServiceHoroskop.DBHoroskopDateTime
        Dim LocalID As Integer
        Dim NewPersonID As Integer
        Dim HoroskopType As Integer
        Dim myPersonItem2 As New mDBServiceHoroskop.DBHoroskopPersonItem
        Dim RetSave As New mDBServiceHoroskop.DBHoroskopPersonOrt
        Dim LoadedDateTime As mDBServiceHoroskop.DBHoroskopDateTime
        Dim message As String

        If pSection = 1 Then
            ' Section 1 columns: 0 is the file person ID, 1 the horoscope type, 2 the Anrede
            ' value, 3 the first name, 4 the last name and 5 the house system.
            If pRow.Length < 6 Then
                message = "Error in person record; not enough elements; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section1")
                Return True
            End If
            ' The horoscope type must be 1 to 20 and Anrede -1 to 3; for example, type "0" or "21"
            ' is logged and the row is skipped.
            If CInt(pRow(1)) <= 0 Or CInt(pRow(1)) >= 21 Then
                message = "Error in person record; unknown value for horoscope type: " & pRow(1) & "; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section1")
                Return True
            End If
            If CInt(pRow(2)) < -1 Or CInt(pRow(2)) > 3 Then
                message = "Error in person record; unknown value for anrede: " & pRow(2) & "; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section1")
                Return True
            End If
            myPersonItem2.PersonId = 0
            myPersonItem2.Anrede = CInt(pRow(2))
            myPersonItem2.FirstName = pRow(3)
            myPersonItem2.LastName = pRow(4)
            myPersonItem2.HoroscopeType = CInt(pRow(1))
            myPersonItem2.HouseSystem = CInt(pRow(5))
            myPersonItem2.doSync = False
            myPersonItem2.isDeleted = False
            myPersonItem2.LastHorDataUpdate = Date.Now
            myPersonItem2.WebID = 0
            ' The overwrite checkbox state is passed to PersonCheckUnique; only a Duplicate result
            ' skips the row, and every other result goes on to the write.
            Select Case mDBServiceHoroskop.PersonCheckUnique(myPersonItem2.HoroscopeType, myPersonItem2.FirstName,
                                                      myPersonItem2.LastName, NewPersonID, CheckBoxOverwrite.IsChecked)
                Case mDBServiceHoroskop.DBServiceResult.Duplicate
                    WriteLogfile(mTexts.Txt(mTexts.eTxt.MsgImportSkip) & " " & ConcStringArray(pRow), True)
                    Return True
            End Select

            ' NewPersonID starts at 0 and is passed to both service calls; its value after the
            ' write is what gets mapped below.
            If mDBServiceHoroskop.serviceHoroscopeWrite(myPersonItem2, myPersonItem, RetSave, NewPersonID) <> mDBServiceHoroskop.DBServiceResult.Success Then
                WriteLogfile("Error in function PersonWrite; line: " & ConcStringArray(pRow), True)
                MessageBox.Show("Error in function PersonWrite; line: " & ConcStringArray(pRow))
                Return False
            End If

            ' A mapping is recorded only after a successful write, so rows that were skipped leave
            ' their later rows with ID 0.
            HorIDTranslationAdd(pRow(0), NewPersonID, myPersonItem2.HoroscopeType) 'Translate new ID into old ID
        ElseIf pSection = 2 Then
            ' Section 2 columns: 0 is the file person ID, 3 to 12 are the date and time fields,
            ' and 13 is an optional progression direction; columns 1 and 2 are not read.
            If pRow.Length < 13 Then
                message = "Error in person record; not enough elements; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section2")
                Return True
            End If
            ' Returns 0 for file IDs that have no mapping.
            LocalID = HorIDTranslationGetNew(pRow(0), HoroskopType)    'Search for new PersonID
            myPersonItem.PersonID = LocalID
            myPersonItem.Day = pRow(3)
            myPersonItem.Month = pRow(4)
            myPersonItem.Year = pRow(5)
            myPersonItem.Hour = pRow(6)
            myPersonItem.Minute = pRow(7)
            myPersonItem.Second = pRow(8)
            myPersonItem.BeforeChrist = pRow(9)
            myPersonItem.Calendar = pRow(10)
            myPersonItem.DaylightSaving = pRow(11)
            myPersonItem.DaylightSavingActive = pRow(12)
            If pRow.Length > 13 Then
                myPersonItem.ProgressionDirection = CInt(pRow(13))
            End If
            ' Loads the stored person and place so the write below keeps them and replaces only
            ' the date/time; the loaded date/time itself is not used.
            If mDBServiceHoroskop.serviceLoadHoroscope(LocalID, myPersonItem2, LoadedDateTime, RetSave) = False Then             'ID nicht gefunden
                WriteLogfile("Error storing DateTime; horoscope not found; ID: " & LocalID.ToString, True)
                Return True
            End If

            If mDBServiceHoroskop.serviceHoroscopeWrite(myPersonItem2, myPersonItem, RetSave, 0) <> mDBServiceHoroskop.DBServiceResult.Success Then  'Wenn bereits vorhanden; Eintrag überschreiben 
                WriteLogfile("Error in function PersonWrite; line: " & ConcStringArray(pRow), True)
                MessageBox.Show("Error in function PersonWrite; line: " & ConcStringArray(pRow))
                Return False
            End If

        ElseIf pSection = 3 Then
            ' Section 3 columns: 0 is the file person ID, 4 the country name, 5 the country code,
            ' 6 the place ID, 7 the place name, 10 the timezone in hundredths, and 11 and 12 the
            ' manual offset.
            If pRow.Length < 13 Then
                message = "Error in person record; not enough elements; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section2")
                Return True
            End If
            ' HoroskopType comes back through the ByRef parameter; it stays 0 for an unmapped
            ' person, which takes the lookup path below.
            LocalID = HorIDTranslationGetNew(pRow(0), HoroskopType)    'Search for new PersonID
            Dim ort As New System.Collections.ObjectModel.Collection(Of mLocation.OrtItem)
            Dim vortID As Integer
            Dim LandRow As mCountry.LandItem
            Dim RowOrt As mDBServiceHoroskop.DBHoroskopPersonOrt
            ' Horoscope types 4, 5 and 6 skip the place lookup and get the blank place from the
            ' Else branch.
            If HoroskopType <> 6 And HoroskopType <> 4 And HoroskopType <> 5 Then
                ' Landcode für USA austauschen
                If pRow(5) = "US" Then
                    LandRow = New mCountry.LandItem
                    If mCountry.CountryGetName(pRow(4), LandRow) Then
                        pRow(5) = LandRow.CountryCode
                    End If
                End If


                ' Example: "Koeln" with "DE" is searched first with the country restriction, then
                ' without it, and finally as "Köln". Only ort(0) is used afterwards.
                vortID = mLocation.locationFindName(pRow(7), ort, True, pRow(5))
                If vortID < 1 Then          ' Ort not found; try it without the lock for the country
                    vortID = mLocation.locationFindName(pRow(7), ort, False, pRow(5))
                    If vortID < 1 Then      ' Ort not found; try it with replacement of special characters
                        If (pRow(5) = "DE" Or pRow(5) = "AT" Or pRow(5) = "CH") Then
                            vortID = mLocation.locationFindName(pRow(7).Replace("oe", "ö").Replace("ae", "ä").Replace("ue", "ü"), ort, False, pRow(5))
                        End If
                    End If
                End If
                If vortID < 1 Then          'Wenn nicht gefunden
                    WriteLogfile("Error in function PersonWrite. Location/Country not found: " & pRow(7) & "/" & pRow(4) &
                                 "; line " & ConcStringArray(pRow), True)
                    Return True
                End If
                ' A return value above 1 is only logged as a warning; the row is still imported
                ' using ort(0).
                If vortID > 1 Then
                    WriteLogfile("Warning: location/country not unique " & pRow(7) & "/" & pRow(4), True)
                End If
                If ort(0).CountryCode <> pRow(5) Then
                End If
                If ort(0).OrtID <> CInt(pRow(6)) Then
                End If
            Else
                ' A blank place with an empty country code and OrtID 0; its other fields keep the
                ' OrtItem defaults.
                Dim orti As New mLocation.OrtItem
                orti.CountryCode = ""
                orti.OrtID = 0
                ort.Add(orti)
            End If
            ' Column 10 holds hundredths of an hour, so "150" is checked as 1.5. This only
            ' confirms the zone exists; the offset written comes from ort(0).TimezoneOffset.
            If mTimezone.TimezoneGetOffset(CInt(pRow(10)) / 100) = False Then     'Wenn nicht gefunden
                WriteLogfile("Error in function PersonWrite. Timezone not found: " & pRow(10) & "; line " &
                             ConcStringArray(pRow), True)
                Return True
            End If
            RowOrt = New mDBServiceHoroskop.DBHoroskopPersonOrt
            RowOrt.PersonID = LocalID
            RowOrt.CountryCode = ort(0).CountryCode
            RowOrt.OrtID = ort(0).OrtID
            RowOrt.TimezoneOffset = ort(0).TimezoneOffset
            RowOrt.UseManualOffset = pRow(11)
            RowOrt.ManualOffset = pRow(12)
            RowOrt.Latitude = ort(0).Breite
            RowOrt.Longitude = ort(0).Laenge
            RowOrt.OrtName = ort(0).Name

            ' Loads the current person and date/time so the write below replaces only the place
            ' data.
            If mDBServiceHoroskop.serviceLoadHoroscope(LocalID, myPersonItem2, myPersonItem, RetSave) = False Then             'ID nicht gefunden
                WriteLogfile("Error storing Ort; horoscope not found; ID: " & LocalID.ToString, True)
                Return True
            End If

            If mDBServiceHoroskop.serviceHoroscopeWrite(myPersonItem2, myPersonItem, RowOrt, 0) = mDBServiceHoroskop.DBServiceResult.Success Then  'Wenn bereits vorhanden; Eintrag überschreiben 
            Else
                WriteLogfile("Error in function PersonWrite; line: " & ConcStringArray(pRow), True)
                Return False
            End If
        ElseIf pSection = 4 Then    'Folder
            ' Folder columns: 0 is the file folder ID and 2 the folder name. Unlike the person
            ' sections, a short row here stops the import.
            If pRow.Length < 3 Then
                message = "Error in Folder record; not enough elements; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section4")
                Return False
            End If
            Dim NewID As Integer
            NewID = mFolder.folderAdd(pRow(2), True)
            ' A negative ID from folderAdd counts as failure and stops the import; otherwise the
            ' file ID is mapped to it.
            If NewID < 0 Then
                WriteLogfile("Error in function folderAdd; line: " & ConcStringArray(pRow), True)
                Return False
            End If
            IDTranslationAdd(pRow(0), NewID, eIDType.Folder) 'Translate new ID into old ID
        ElseIf pSection = 5 Then    'Notes
            ' Note columns: 0 is the file person ID, 1 is passed to noteWrite as is, and 2 is the
            ' text.
            If pRow.Length < 3 Then
                message = "Error in Note record; not enough elements; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section5")
                Return False
            End If
            Dim TextReplaced As String
            ' Reverses the escapes so a note can hold separators and line breaks: "a<tz>b<crlf>c"
            ' becomes "a,b", a new line, then "c".
            TextReplaced = pRow(2).Replace("<tz>", TZ)
            TextReplaced = TextReplaced.Replace("<crlf>", vbNewLine)
            LocalID = HorIDTranslationGetNew(pRow(0), HoroskopType)
            ' LocalID is 0 when the person had no mapping. A failure here only shows a message,
            ' and the import goes on.
            If mNote.noteWrite(LocalID, pRow(1), TextReplaced, mNote.eNotesType.Notiz) = False Then
                message = "Error in notes record, noteWrite"
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section6")
            End If
        ElseIf pSection = 6 Then    'Stichworte
            ' Stichwort columns: 0 is the file ID and 1 the text; the ID returned by
            ' StichwortImport is mapped without a check.
            If pRow.Length < 2 Then
                message = "Error in Stichwort record; not enough elements; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section6")
                Return False
            End If
            Dim NewID As Integer
            NewID = mNote.StichwortImport(pRow(1))
            IDTranslationAdd(pRow(0), NewID, eIDType.Stichwort) 'Translate new ID into old ID

        ElseIf pSection = 7 Then
            ' Relation columns: 0 is the relation type, 1 the file ID of the source person and 2
            ' the file ID of the target.
            If pRow.Length < 3 Then
                message = "Error in person record; not enough elements; line: " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                MessageBox.Show(message, "Error in ImportHoroskopV3.Section4")
                Return True
            End If
            Dim TypeOfFrom As Integer
            Dim LocalIDFrom, LocalIDto As Integer

            ' Assigning text to these Integer variables converts implicitly, so non-numeric values
            ' throw InvalidCastException to the caller.
            TypeOfFrom = pRow(0)
            LocalIDFrom = pRow(1)
            LocalIDto = 0
            LocalIDFrom = HorIDTranslationGetNew(LocalIDFrom)    'Search for new PersonID
            ' The target list depends on the type: 4 uses the Stichwort map, 2 the folder map and
            ' 1 the person map, while any other type uses column 2 unchanged. For example,
            ' "2,15,3" links mapped person 15 to mapped folder 3.
            If TypeOfFrom = 4 Then
                LocalIDto = IDTranslationGetNew(pRow(2), eIDType.Stichwort)
            ElseIf TypeOfFrom = 2 Then
                LocalIDto = IDTranslationGetNew(pRow(2), eIDType.Folder)
            ElseIf TypeOfFrom = 1 Then
                LocalIDto = HorIDTranslationGetNew(pRow(2))
            Else
                LocalIDto = pRow(2)
            End If
            ' A zero on either side means the referenced row was not imported earlier in this
            ' file; the relation is logged and skipped.
            If LocalIDFrom = 0 Then
                message = "Error in REF-Section; From-ID not found: " & pRow(1) & " in line " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                Return True
            End If
            If LocalIDto = 0 Then
                message = "Error in REF-Section; To-ID not found: " & pRow(2) & " in line " & ConcStringArray(pRow)
                WriteLogfile(message, True)
                Return True
            End If
            If mDBServiceHoroskop.PPRelationWrite(pRow(0), LocalIDFrom, LocalIDto, False) <> mDBServiceHoroskop.DBServiceResult.Success Then
                WriteLogfile("Error in function PPRelationWrite; line " & ConcStringArray(pRow), True)
                MessageBox.Show("Error in function PPRelationWrite; line " & ConcStringArray(pRow))
                Return False
            End If
        Else
            ' Also reached for data rows that come before any header row, where the section is
            ' still 0.
            message = "Error in person record; unknown section; Section-ID: " & CStr(pSection)
            WriteLogfile(message, True)
            MessageBox.Show(message, "Error in ImportHoroskopV3.Section")
            Return True
        End If
        Return True
    End Function
    ''' <summary>
    ''' The comparisons are exact and case-sensitive; any other text, such as "radix", gives
    ''' unknown.
    ''' </summary>
    Private Function TranslateString2Horoskoptype(pTypeString As String) As clHoroskop.eHoroskopType
        Dim typeID As clHoroskop.eHoroskopType = clHoroskop.eHoroskopType.unknown
        If pTypeString = "Radix" Then
            typeID = clHoroskop.eHoroskopType.Radix
        ElseIf pTypeString = "Solar" Then
            typeID = clHoroskop.eHoroskopType.Solar
        ElseIf pTypeString = "Transit" Then
            typeID = clHoroskop.eHoroskopType.Transit
        ElseIf pTypeString = "Synastrie" Then
            typeID = clHoroskop.eHoroskopType.Synastrie
        ElseIf pTypeString = "Combin" Then
            typeID = clHoroskop.eHoroskopType.Combin
        ElseIf pTypeString = "Komposit" Then
            typeID = clHoroskop.eHoroskopType.Komposit
        ElseIf pTypeString = "Progression" Then
            typeID = clHoroskop.eHoroskopType.Progression
        ElseIf pTypeString = "Direktion" Then
            typeID = clHoroskop.eHoroskopType.Direktion
        End If

        Return typeID
    End Function
    ''' <summary>
    ''' Joins the fields for log messages with a comma after each one, so {"a","b"} becomes "a,b,".
    ''' </summary>
    Private Function ConcStringArray(pStrAr() As String) As String
        Dim retstring As String = ""
        For i As Integer = 0 To pStrAr.Length - 1
            retstring &= pStrAr(i) & ","
        Next
        Return retstring
    End Function
    ''' <summary>
    ''' Appends without checking for an existing entry; since lookups return the first match, a file
    ''' ID that appears twice keeps its first mapping.
    ''' </summary>
    Private Sub HorIDTranslationAdd(pInterfaceID As Integer, pNewID As Integer, Optional pHoroskopType As Integer = 0)
        Dim Item As New HorIDTranslationItem
        Item.InterfaceID = pInterfaceID
        Item.NewID = pNewID
        Item.HoroskopType = pHoroskopType
        _HorIDTranslationList.Add(Item)
    End Sub
    ''' <summary>
    ''' Searches linearly from the start, so each lookup costs time in proportion to the number of
    ''' persons imported so far. If the ID is not found, it returns 0 and leaves pHoroskopType
    ''' unchanged.
    ''' </summary>
    Private Function HorIDTranslationGetNew(pInterfaceID As Integer, Optional ByRef pHoroskopType As Integer = 0) As Integer
        Dim i As Integer = 0
        Dim found As Boolean = False

        HorIDTranslationGetNew = 0
        While i < _HorIDTranslationList.Count And found = False
            If _HorIDTranslationList(i).InterfaceID = pInterfaceID Then
                found = True
            Else
                i += 1
            End If
        End While
        If found Then
            HorIDTranslationGetNew = _HorIDTranslationList(i).NewID
            pHoroskopType = _HorIDTranslationList(i).HoroskopType
        End If
    End Function
    ''' <summary>
    ''' Appends without a duplicate check, like HorIDTranslationAdd.
    ''' </summary>
    Private Sub IDTranslationAdd(pInterfaceID As Integer, pNewID As Integer, pType As eIDType)
        Dim Item As New IDTranslationItem
        Item.InterfaceID = pInterfaceID
        Item.TargetID = pNewID
        Item.Type = pType
        _GenericIDTranslationList.Add(Item)
    End Sub
    ''' <summary>
    ''' Both InterfaceID and Type must match; with folder 3 mapped to 10 and Stichwort 3 mapped to
    ''' 20, (3, Folder) gives 10, and an absent pair gives 0.
    ''' </summary>
    Private Function IDTranslationGetNew(pInterfaceID As Integer, pType As eIDType) As Integer
        Dim i As Integer = 0
        Dim found As Boolean = False

        While i < _GenericIDTranslationList.Count And found = False
            If _GenericIDTranslationList(i).InterfaceID = pInterfaceID And _GenericIDTranslationList(i).Type = pType Then
                found = True
            Else
                i += 1
            End If
        End While
        If found Then
            Return _GenericIDTranslationList(i).TargetID
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Appends to ImportLogfile.TXT in the database directory. pTimestamp writes a separator line
    ''' with the current time before the text. pClose closes the writer and clears it, so the next
    ''' call opens a new one in append mode.
    ''' </summary>
    Private Sub WriteLogfile(pText As String, isError As Boolean, Optional pTimestamp As Boolean = False, Optional pClose As Boolean = False)
        If isError Then ImportErrors = True
        If _LogFile Is Nothing Then
            _LogFile = My.Computer.FileSystem.OpenTextFileWriter(mDatabase.GetDatabaseDir & "\ImportLogfile.TXT", True)
        End If
        If pTimestamp Then _LogFile.WriteLine("------------------ " & Now.ToString & " -----------------------")
        _LogFile.WriteLine(pText)

        If pClose Then
            _LogFile.Close()
            _LogFile = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The overwrite option is hidden while delete-all is ticked, but its IsChecked value is still
    ''' passed to PersonCheckUnique.
    ''' </summary>
    Private Sub CheckBoxDeleteAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxDeleteAll.Click
        If CheckBoxDeleteAll.IsChecked Then
            CheckBoxOverwrite.Visibility = Windows.Visibility.Hidden
        Else
            CheckBoxOverwrite.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' The chosen path is shown in the text box and stored as a parameter at once, before any
    ''' import runs.
    ''' </summary>
    Private Sub ButtonImportFile_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonImportFile.Click
        Dim fd = New OpenFileDialog()
        fd.FileName = _Filename
        fd.DefaultExt = ".csv"
        fd.Filter = "Chart Export|*.csv|Textfile|*.txt"
        fd.Title = mTexts.Txt(mTexts.eTxt.DiaExportPath)

        ' Show open file dialog box
        Dim result? As Boolean = fd.ShowDialog()

        ' Process open file dialog box results
        If result Then
            TextBoxImportDatei.Text = fd.FileName
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDExportFile, TextBoxImportDatei.Text, True)
        End If
    End Sub

    ''' <summary>
    ''' Setting _Cancel before closing lets a running read loop see the flag after its next DoEvents
    ''' call.
    ''' </summary>
    Private Sub ButtonImportClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonImportClose.Click
        _Cancel = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Fills all captions from mTexts; the constructor calls it before setting its own initial
    ''' values.
    ''' </summary>
    Private Sub InitLanguage()

        Me.Title = mTexts.Txt(mTexts.eTxt.Head_ExportImport)
        Me.TabItemImport.Header = mTexts.Txt(mTexts.eTxt.DiaImport)
        Me.ButtonImport.Content = mTexts.Txt(mTexts.eTxt.DiaImportStart)
        Me.ButtonImportFile.Content = mTexts.Txt(mTexts.eTxt.DiaImportFileSelect)
        Me.Label1.Content = mTexts.Txt(mTexts.eTxt.DiaImportFile)
        Me.ButtonImportClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)
        Me.CheckBoxOverwrite.Content = mTexts.Txt(mTexts.eTxt.DiaImportOverwrite)
        Me.CheckBoxDeleteAll.Content = mTexts.Txt(mTexts.eTxt.DiaImportDeleteAll)
    End Sub

    Private Sub Me_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' F1 opens the help topic with this ID.
        If e.Key = Key.F1 Then mHelpProvider.HelpCall("90000")
    End Sub
End Class
