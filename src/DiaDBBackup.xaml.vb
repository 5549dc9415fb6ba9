' Runs a dialog that backs up and restores the application's database files, and optionally a text
' folder, between the database directory and a folder the user picks. It also sets how many
' automatic local database backups are kept. Both backup and restore copy every file whose path
' contains ".sdf" or ".csv", on the UI thread, calling DoEvents so the progress bar repaints. The
' chosen folder is stored as a parameter only once the database files have copied (backup) or
' before copying starts (restore). A successful restore sets RestartMe and closes the window.
Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Interaktionslogik für DiaDBBackup.xaml
''' </summary>
Partial Public Class DiaDBBackup
    Inherits System.Windows.Window

    ''' <summary>
    ''' Set to True only at the end of a successful restore, so the code that opened the dialog can
    ''' read it after the window closes.
    ''' </summary>
    Friend RestartMe As Boolean

#Region "Init"

    ''' <summary>
    ''' Stays False while the constructor fills the combo box, so the SelectionChanged fired by
    ''' setting SelectedItem does not write the value straight back.
    ''' </summary>
    Private _initialized As Boolean = False
    Friend Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        ' The constructor fills the labels and paths, lists the database files, and builds the
        ' backup-count choices; InitLanguage must run after InitializeComponent because it sets
        ' texts on the named controls.
        ProgressBar1.Value = 0

        'Daten eintragen
        TextBlockDBPath.Text = GetDatabaseDir()

        'Database Files anzeigen
        Dim lFiles() As String = System.IO.Directory.GetFiles(GetDatabaseDir)
        ' The list only shows files; the backup loop has no name filter and also copies the files
        ' skipped here, such as Texte.sdf.
        TextBlockDBName.Text = ""
        For Each tFile As String In lFiles
            If tFile.IndexOf(".sdf") >= 0 Or tFile.IndexOf(".csv") >= 0 Then
                ' Skips the text databases and csv_bck files in the displayed list only.
                If tFile.IndexOf("Texte.sdf") < 0 And tFile.IndexOf("Texte_klassisch.sdf") <= 0 And tFile.IndexOf("csv_bck") <= 0 Then
                    ' Removing the directory prefix leaves just the file name part for display,
                    ' one per line.
                    TextBlockDBName.Text &= tFile.Replace(GetDatabaseDir(), "") & vbNewLine
                End If
            End If
        Next

        'TexteHauptpfad anzeigen
        TextBoxTextePath.Text = mDBTexte.textMainPath
        ' The text path and its label stay hidden and unchecked until the user ticks
        ' chkTexteBackup.
        TextBoxTextePath.Visibility = Windows.Visibility.Hidden
        chkTexteBackup.IsChecked = False
        labTextePath.Visibility = Windows.Visibility.Hidden

        ' The last argument is passed as the value to use for the backup directory parameter; the
        ' restore tab starts from the same folder.
        TextBoxTargetPath.Text = mParameter.ParameterHorGetString(eParameterType.Unspecified, 0, 0, eParameterID.ParIDAppl_BackupDirectory, "c:\AquariusBackup")
        TextBoxRestorePath.Text = TextBoxTargetPath.Text

        'Defaultwert Anzahl Local Datenbank-Backup festlegen
        Dim lValue As Integer = mDatabase.NumberOfAutoDatabaseBackup / 10
        ' The division by 10 gives a Double that VB converts to Integer with banker's rounding,
        ' e.g. 30 becomes 3 and selects "30", while 25 becomes 2.
        Dim lLabel As Windows.Controls.Label
        comboNumberLocalBackup.Items.Clear()
        For i As Integer = 0 To 30
            lLabel = New Windows.Controls.Label
            lLabel.Content = (i * 10).ToString
            ' Tag holds the numeric count that SelectionChanged writes back; Content is only the
            ' shown text.
            lLabel.Tag = i * 10
            comboNumberLocalBackup.Items.Add(lLabel)

            If lValue = i Then
                comboNumberLocalBackup.SelectedItem = lLabel
            End If
        Next

        _initialized = True
    End Sub

    Private Sub comboNumberLocalBackup_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboNumberLocalBackup.SelectionChanged
        If _initialized = True Then
            ' Writes the chosen count, e.g. the "50" item sets NumberOfAutoDatabaseBackup to 50.
            mDatabase.NumberOfAutoDatabaseBackup = comboNumberLocalBackup.SelectedItem.Tag
        End If
    End Sub

    Private Sub comClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comClose.Click
        Close()
    End Sub

    Private Sub comBackupPath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comBackupPath.Click
        'Verzeichnis wechseln
        Dim lFolderSelect As New Windows.Forms.FolderBrowserDialog

        lFolderSelect.ShowDialog()

        ' Whatever SelectedPath the dialog returns goes into the target box; the checks happen
        ' only when the backup starts.
        TextBoxTargetPath.Text = lFolderSelect.SelectedPath

    End Sub

    Private Sub comBackupStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comBackupStart.Click
        Dim lTgtPath As String = TextBoxTargetPath.Text
        If lTgtPath.Length = 0 Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgSelectDBPath))
            Exit Sub
        End If
        If Not System.IO.Directory.Exists(lTgtPath) Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgSelectDBPath))
            Exit Sub
        End If
        ' An exact string comparison; the same folder spelled with different case or a trailing
        ' backslash passes this check.
        If lTgtPath = mDatabase.GetDatabaseDir() Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgBackupPathEqual))
            Exit Sub
        End If
        'Datenbanken schreiben bei Änderungen
        mParameter.Flush2DB(True)
        mNote.noteFlush2DB()
        mDBServiceHoroskop.commit()
        mPPRelation.commit()

        'Check if Backup file exists
        If Dir(lTgtPath & "\Horoskop3.sdf", FileAttribute.Normal).Length > 0 Or Dir(lTgtPath & "\Orte3.sdf", FileAttribute.Normal).Length > 0 Or Dir(lTgtPath & "\location.csv", FileAttribute.Normal).Length > 0 Then
            If MessageBox.Show(mTexts.Txt(eTxt.MsgBackupOverwrite), "Backup", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                MessageBox.Show(mTexts.Txt(eTxt.MsgBackupCancelled))
                Exit Sub
            End If
        End If

        'Database Files laden
        Dim lFiles() As String = System.IO.Directory.GetFiles(GetDatabaseDir())
        Dim lTo As String
        ' Maximum counts every file in the folder, and Value advances for skipped ones too, so the
        ' bar ends full.
        ProgressBar1.Maximum = lFiles.Length
        ProgressBar1.Value = 0

        Try
            For Each tFile As String In lFiles
                If tFile.IndexOf(".sdf") >= 0 Or tFile.IndexOf(".csv") >= 0 Then
                    ' Swaps the database directory prefix for the target folder and collapses a
                    ' doubled backslash, e.g. with a target of "D:\Bck\" the result
                    ' "D:\Bck\\Horoskop3.sdf" becomes "D:\Bck\Horoskop3.sdf".
                    lTo = tFile.Replace(GetDatabaseDir(), lTgtPath).Replace("\\", "\")
                    Logfile("DiaDBBackup/comBackupStart", "Backup: " & tFile & "  -> " & lTo, 1)
                    System.IO.File.Copy(tFile, lTo, True)
                End If

                ProgressBar1.Value += 1
                System.Windows.Forms.Application.DoEvents()
            Next
        Catch ex As Exception
            Logfile("DiaDBBackup/comBackupStart", "Error: " & ex.Message, 1)
            MessageBox.Show(mTexts.Txt(eTxt.MsgBackupError) & ": " & ex.Message)
            ' Files copied before the error stay in the target, and the path is not saved.
            Exit Sub
        End Try

        ' Saving the folder here, after all database files copied, makes it the default for both
        ' tabs next time.
        SavePath(lTgtPath)

        'Texte sichern?
        If chkTexteBackup.IsChecked = True Then
            Dim lTextPath As String = TextBoxTextePath.Text
            ' Texts go into a "text" subfolder of the backup, which is where restore looks for
            ' them.
            lTgtPath &= "\text\"
            lTgtPath = lTgtPath.Replace("\\", "\")
            If System.IO.Directory.Exists(lTgtPath) = False Then
                System.IO.Directory.CreateDirectory(lTgtPath)
            End If

            ' The number of text entries is not known beforehand, so a fixed maximum is used and
            ' DeepDirectoryCopy adds one per entry.
            ProgressBar1.Maximum = 2000
            ProgressBar1.Value = 0
            If DeepDirectoryCopy(lTextPath, lTgtPath) < 0 Then
                MessageBox.Show(mTexts.Txt(eTxt.MsgBackupTextPath))
                Exit Sub
            End If
        End If

        MessageBox.Show(mTexts.Txt(eTxt.MsgBackupSuccess))
        ProgressBar1.Value = 0
    End Sub

    ''' <summary>
    ''' Returns -1 when destination equals source or contains it as a substring, which also stops
    ''' endless recursion into itself, or when a folder cannot be read or a file cannot be copied,
    ''' also in a subfolder; otherwise 0.
    ''' </summary>
    Private Function DeepDirectoryCopy(ByVal sourcePath As String, ByVal destinationPath As String) As Integer

        Dim lDiSource = New System.IO.DirectoryInfo(sourcePath)

        ' Both checks are plain string comparisons, so e.g. source "C:\Texte" and destination
        ' "C:\Texte\bak" returns -1 before anything is created.
        If sourcePath = destinationPath Then
            Return -1
        ElseIf destinationPath.Contains(sourcePath) Then
            'The destination contains the source path, this would cause an infinite loop, so we won't be continuing with the rest of the code.
            Return -1
        End If

        Try
        If Not System.IO.Directory.Exists(destinationPath) Then System.IO.Directory.CreateDirectory(destinationPath)

        'here we copy all of our files to the new directory
        For Each fileToCopy As System.IO.FileSystemInfo In lDiSource.GetFileSystemInfos
            ' The destination keeps each entry's name, so subfolders are rebuilt with the same
            ' tree under destinationPath.
            Dim destinationFilePath As String = System.IO.Path.Combine(destinationPath, fileToCopy.Name)
            ' Counts every file and folder entry at each level against the fixed maximum set by
            ' the caller.
            ProgressBar1.Value += 1
            System.Windows.Forms.Application.DoEvents()

            If TypeOf fileToCopy Is System.IO.FileInfo Then
                System.IO.File.Copy(fileToCopy.FullName, destinationFilePath, True)
            Else
                'This code section would be for subdirectories -- if they exist we simply recursively call this method
                If DeepDirectoryCopy(fileToCopy.FullName, destinationFilePath) < 0 Then Return -1
            End If
        Next
        Catch ex As Exception
            ' Any exception, including one raised in a nested call, is logged here and turned into
            ' -1 at that level.
            Logfile("DiaDBBackup/DeepDirectoryCopy", "Error: " & ex.Message, 1)
            Return -1
        End Try
        ' Nothing converts to 0 for an Integer result, which callers read as success.
        Return Nothing

    End Function


    Private Sub comRestorePath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comRestorePath.Click
        'Verzeichnis wechseln
        Dim lFolderSelect As New Windows.Forms.FolderBrowserDialog
        lFolderSelect.ShowDialog()

        'Check if DB-files exists
        If Dir(lFolderSelect.SelectedPath & "\HoroscopeData.csv", FileAttribute.Normal).Length = 0 Or Dir(lFolderSelect.SelectedPath & "\location.csv", FileAttribute.Normal).Length = 0 And Dir(lFolderSelect.SelectedPath & "\location.csv", FileAttribute.Normal).Length = 0 Then
            If MessageBox.Show(mTexts.Txt(eTxt.MsgRestoreUncomplete), "Restore", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                MessageBox.Show(mTexts.Txt(eTxt.MsgRestoreCancelled))
                Exit Sub
            End If
        End If
        ' Reached only if the check passed or the user accepted the warning.
        TextBoxRestorePath.Text = lFolderSelect.SelectedPath

    End Sub

    Private Sub SavePath(pPath As String)
        ' Persists the folder as the backup directory parameter, then mirrors it into both path
        ' boxes.
        mParameter.ParameterHorWrite(eParameterType.Unspecified, 0, 0, eParameterID.ParIDAppl_BackupDirectory, pPath, True)

        TextBoxRestorePath.Text = pPath
        TextBoxTargetPath.Text = pPath
    End Sub

    Private Sub comRestoreStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comRestoreStart.Click

        Dim C_ownName As String = "DiaDBBackup\comRestoreStart"
        Dim lTgtPath As String = TextBoxRestorePath.Text
        If lTgtPath.Length = 0 Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgRestorePath))
            Exit Sub
        End If
        If Not System.IO.Directory.Exists(lTgtPath) Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgRestorePath))
            Exit Sub
        End If

        ' Restore overwrites the live database files, so it asks for confirmation first.
        If MessageBox.Show(mTexts.Txt(eTxt.MsgRestoreStart), mTexts.Txt(eTxt.DiaRestore), MessageBoxButton.YesNo) = MessageBoxResult.No Then
            MessageBox.Show(mTexts.Txt(eTxt.MsgRestoreCancelled))
            Exit Sub
        End If

        ' Stored before the copy, so the restored parameter file is not overwritten afterwards.
        SavePath(lTgtPath)

        'Database Files laden
        Dim lFiles() As String = System.IO.Directory.GetFiles(lTgtPath)
        Dim lTo As String
        ProgressBar1.Maximum = lFiles.Length
        ProgressBar1.Value = 0

        Try
            For Each tFile As String In lFiles
                If tFile.IndexOf(".sdf") >= 0 Or tFile.IndexOf(".csv") >= 0 Then
                    ' The reverse of the backup mapping: the backup folder prefix is replaced by
                    ' the database directory.
                    lTo = tFile.Replace(lTgtPath, GetDatabaseDir()).Replace("\\", "\")
                    mDebug.Logfile(C_ownName, "Restore: " & tFile & "  -> " & lTo, 1)
                    System.IO.File.Copy(tFile, lTo, True)
                End If
                ProgressBar1.Value += 1
                System.Windows.Forms.Application.DoEvents()
            Next
        Catch ex As Exception
            mDebug.Logfile(C_ownName, "Error: " & ex.Message, 1)
            MessageBox.Show(mTexts.Txt(eTxt.MsgRestoreError) & ": " & ex.Message)
            Exit Sub
        End Try

        'Texte zurückspielen?
        If chkTexteBackup.IsChecked = True Then
            ' Texts are restored into a "text" folder under the database directory, not into the
            ' path shown in TextBoxTextePath.
            Dim lTextPath As String = GetDatabaseDir() & "\text\"
            lTextPath = lTextPath.Replace("\\", "\")
            ProgressBar1.Maximum = 2000
            ProgressBar1.Value = 0
            If System.IO.Directory.Exists(lTextPath) = False Then
                System.IO.Directory.CreateDirectory(lTextPath)
            End If
            ' Reads from the "text" subfolder that the backup writes.
            Dim lSourcePath As String = lTgtPath & "\text\"
            lSourcePath = lSourcePath.Replace("\\", "\")
            If DeepDirectoryCopy(lSourcePath, lTextPath) < 0 Then
                MessageBox.Show(mTexts.Txt(eTxt.MsgBackupTextPath))
                Exit Sub
            End If
        End If

        MessageBox.Show(mTexts.Txt(eTxt.MsgRestoreSuccess))
        ProgressBar1.Value = 0

        ' The window closes right after a restore so the caller can react to RestartMe.
        RestartMe = True
        Me.Close()

    End Sub

#End Region

#Region "Dialog"
    ''' <summary>
    ''' Every visible caption comes from mTexts, so the dialog follows the current language.
    ''' </summary>
    Private Sub InitLanguage()
        Me.Title = mTexts.Txt(eTxt.Head_DBBackup)
        Me.labDBPath.Content = mTexts.Txt(eTxt.DiaDBPath)
        Me.labDBs.Content = mTexts.Txt(eTxt.DiaDBs)

        'TabItemBackup
        Me.labBackupPath.Content = mTexts.Txt(eTxt.DiaBackupPath)
        Me.comBackupPath.Content = mTexts.Txt(eTxt.DiaBackupPathChange)
        Me.comBackupStart.Content = mTexts.Txt(eTxt.DiaBackupStart)
        Me.TabItemBackup.Header = mTexts.Txt(eTxt.DiaBackup)

        'TabItemRestore
        Me.TabItemRestore.Header = mTexts.Txt(eTxt.DiaRestore)
        Me.lab1BackupPath.Content = mTexts.Txt(eTxt.DiaBackupPath)
        Me.comRestorePath.Content = mTexts.Txt(eTxt.DiaBackupPathChange)
        Me.comRestoreStart.Content = mTexts.Txt(eTxt.DiaRestoreStart)

        Me.comClose.Content = mTexts.Txt(eTxt.DiaClose)

        Me.chkTexteBackup.Content = mTexts.Txt(eTxt.DiaBackupTexts)
        Me.labTextePath.Content = mTexts.Txt(eTxt.DiaTextsPath)

        Me.TabItemSettings.Header = mTexts.Txt(eTxt.DiaSettings)
        Me.labNumberLocalBackup.Content = mTexts.Txt(eTxt.DiaNumberLocalBackup)
    End Sub

    ''' <summary>
    ''' The checkbox is shared by both tabs; Hidden keeps the layout space of the label and box
    ''' while invisible.
    ''' </summary>
    Private Sub chkTexteBackup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkTexteBackup.Click
        If chkTexteBackup.IsChecked = True Then
            labTextePath.Visibility = Windows.Visibility.Visible
            TextBoxTextePath.Visibility = Windows.Visibility.Visible
        Else
            labTextePath.Visibility = Windows.Visibility.Hidden
            TextBoxTextePath.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

#End Region

End Class
