' Sets up the on-disk data directory at program start. It finds that directory in the registry or
' falls back to the parent of the all-users application data folder, then fills it from the
' application folder with configuration, geography and horoscope files. It also makes a numbered
' backup of the horoscope file, trims the older backups and prepares the interpretation text
' folders. InitDatabase drives this sequence and must call GetDatabaseDir first, because every
' copy helper builds its paths from DatabaseDir and ApplDir and _numberBackupFiles is only loaded
' there. The backup count is shared by GetDatabaseDir, the cleanup step and
' NumberOfAutoDatabaseBackup, and each of them clamps it to 0..maxNumberBackupFiles.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32

Module mDatabase
    '-------------------------------------------------------------------
    '--- DB should be protected from misuse by the user 
    '-------------------------------------------------------------------
    ' Aquarius Zielverzeichnis: frei wählbar, aber fix und unabhängig von 
    ' Laufwerksbuchstaben oder Installationsverzeichnis
    ' Zur Vermeidung unerwünschter Automatismen (Cloud File-Sync, Virus-Scan)
    '   was im AppData Verzeichnis problematisch sein kann
    '-------------------------------------------------------------------
    Private _module As String = "mDatabase"
    ''' <summary>
    ''' Number of horoscope backups to keep. GetDatabaseDir reads it from the registry value
    ''' NumberBackupFiles, writing a default of 20 when that value is absent, and clamps it to
    ''' 0..maxNumberBackupFiles.
    ''' </summary>
    Private _numberBackupFiles As Integer
    ''' <summary>
    ''' Caps both the kept count and the range of backup suffixes copyBackupfile may use: _x000001
    ''' up to _x000300.
    ''' </summary>
    Friend Const maxNumberBackupFiles As Integer = 300
    '-------------------------------------------------------------------
    Friend DatabaseDir As String = ""
    ''' <summary>
    ''' Set by InitDatabase to DatabaseDir\text; copyFromAppldirText and copyTextSet build their
    ''' destination paths from it, so they rely on InitDatabase having run that far.
    ''' </summary>
    Friend DatabaseDirText As String = ""
    ''' <summary>
    ''' Source folder for every copy; the helpers treat it as the folder that holds the shipped data
    ''' files.
    ''' </summary>
    Friend ApplDir As String = ""
    '-------------------------------------------------------------------
    Public Sub InitDatabase()
        ' GetDatabaseDir must run before any copy, since an empty DatabaseDir would turn every
        ' destination into a path starting at the drive root.
        mDebug.Logfile(_module, "Start", 2)
        'get the DB directory from the registry
        GetDatabaseDir()

        'Get the Applicaton directory - this is the directory where the AQ3 exe file is stored
        ' everything is to be copied from here to the installation directory DB and Text dir
        ApplDir = My.Application.Info.DirectoryPath

        '-------------------------------------------------------------------
        'Configuration files in /xml
        '-------------------------------------------------------------------
        mDebug.Logfile(_module, "Copy configuration", 2)

        ' Aspects
        If Not copyFromAppldir(mAspekte.AspectConfigFilename) Then
            ' copyFromAppldir either returns True, ends the process itself when the source is
            ' missing, or throws if the copy fails, so this branch only guards the False result.
            Environment.Exit(0)
        End If
        ' Aspects horoscope type dependent data
        If Not copyFromAppldir(mAspekte.AspektConfigHoroskoptypFilename) Then
            Environment.Exit(0)
        End If
        ' weighting factors
        If Not copyFromAppldir(mGewichtung.WeightFileName) Then
            Environment.Exit(0)
        End If
        ' folder
        If Not copyFromAppldir(mFolder.FolderConfigFilename) Then
            Environment.Exit(0)
        End If
        ' parameter
        If Not copyFromAppldir(mParameter.ParameterFilename) Then
            Environment.Exit(0)
        End If
        ' graphic parameter
        If Not copyFromAppldir(mGrafikConf.GrafikParameterFilename) Then
            Environment.Exit(0)
        End If
        ' planet config data
        If Not copyFromAppldir(mPlaneten.PlanetConfigFilename) Then
            Environment.Exit(0)
        End If
        '-------------------------------------------------------------------
        'countries and places are part of the application
        '-------------------------------------------------------------------
        mDebug.Logfile(_module, "Copy countries and places", 2)

        ' Unlike the files above, these four are copied over the existing ones on every start, so
        ' the directory always holds the application's current border, country, timezone and DLS
        ' data; a missing source file still counts as success.
        If Not copyFromAppldir_always(mBorder.borderFileName) Then
            Environment.Exit(0)
        End If
        If Not copyFromAppldir_always(mCountry.countryFileName) Then
            Environment.Exit(0)
        End If
        If Not copyFromAppldir_always(mTimezone.timezoneFileName) Then
            Environment.Exit(0)
        End If
        If Not copyFromAppldir_always(mDLS.dlsFileName) Then
            Environment.Exit(0)
        End If
        ' The location file goes through copyFromAppldir rather than the overwriting copy, so a
        ' location file already in DatabaseDir is kept as it is.
        If Not copyFromAppldir(mLocation.locationFileName) Then
            Environment.Exit(0)
        End If

        '-------------------------------------------------------------------
        'Horoscope files
        '-------------------------------------------------------------------
        mDebug.Logfile(_module, "Copy horoscope files", 2)

        ' notes
        If Not copyFromAppldir(mNote.NotesFilename) Then
            Environment.Exit(0)
        End If
        ' Partner-Partner relations
        If Not copyFromAppldir(mPPRelation.PPRelationFilename) Then
            Environment.Exit(0)
        End If
        ' horoscope
        If Not copyFromAppldir(mDBServiceHoroskop.HoroscopeFilename) Then
            Environment.Exit(0)
        End If
        '-------------------------------------------------------------------
        'copy backup file before initialisation
        '-------------------------------------------------------------------
        ' Horoscope data file
        If _numberBackupFiles > 0 Then
            copyBackupfile(DatabaseDir, mDBServiceHoroskop.HoroscopeFilename)
        End If
        ' Runs after the new backup, so the backup just made counts toward the number kept.
        cleanupBackupfile(DatabaseDir, mDBServiceHoroskop.HoroscopeFilename, _numberBackupFiles)

        '-------------------------------------------------------------------
        'interpretation texts
        '-------------------------------------------------------------------
        mDebug.Logfile(_module, "Init interpretation texts", 2)

        ' The text tree is fixed below the data directory: text holds the parameter file, and the
        ' subfolders psych and classic hold one text set each.
        DatabaseDirText = DatabaseDir & "\text"

        If Not System.IO.Directory.Exists(DatabaseDirText) Then
            System.IO.Directory.CreateDirectory(DatabaseDirText)
        End If

        ' The parameter file is only copied when it is absent; when its source is missing too,
        ' copyFromAppldirText shows a message and the process ends here.
        If Not System.IO.File.Exists(DatabaseDirText & "\" & mDBTexte.textParFileName) _
        AndAlso _
        Not copyFromAppldirText(mDBTexte.textParFileName) Then
            Environment.Exit(0)
        End If

        'basic texts
        If Not System.IO.Directory.Exists(DatabaseDirText & "\" & "psych") Then
            System.IO.Directory.CreateDirectory(DatabaseDirText & "\" & "psych")
        End If

        ' A set counts as installed when its folder holds textRefFileName. If copyTextSet fails, a
        ' message is shown and InitDatabase returns early, skipping the classic set and the exit
        ' log, while the program keeps running.
        If Not System.IO.File.Exists(DatabaseDirText & "\psych\" & mDBTexte.textRefFileName) _
        AndAlso _
        Not copyTextSet("psych") Then
            System.Windows.MessageBox.Show("Initialization error; copy textfile psych")
            Exit Sub
        End If

        If Not System.IO.Directory.Exists(DatabaseDirText & "\" & "classic") Then
            System.IO.Directory.CreateDirectory(DatabaseDirText & "\" & "classic")
        End If

        If Not System.IO.File.Exists(DatabaseDirText & "\classic\" & mDBTexte.textRefFileName) _
        AndAlso _
        Not copyTextSet("classic") Then
            System.Windows.MessageBox.Show("Initialization error; copy textfile classic")
            Exit Sub
        End If
        '-------------------------------------------------------------------
        mDebug.Logfile(_module, "Exit", 2)
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Friend Function GetDatabaseDir() As String
        ' Cached result: calls after the first return at once, so _numberBackupFiles is not
        ' reloaded from the registry.
        If DatabaseDir.Length > 0 Then
            Return DatabaseDir
        End If
        '-------------------------------------------------------------------
        'open or create registry key
        Dim keyDBdir As Microsoft.Win32.RegistryKey
        ' The Aquarius3 key is probed read-only first; if the probe throws or returns Nothing, the
        ' key is created through a writable handle on Software.
        Try
            keyDBdir = mLicense.MyOpenSubkey("Software\Aquarius3", False)
        Catch ex As Exception
            keyDBdir = Nothing
        End Try
        If keyDBdir Is Nothing Then
            keyDBdir = mLicense.MyOpenSubkey("Software", True)
            keyDBdir.CreateSubKey("Aquarius3")
        End If
        keyDBdir.Close()
        '
        Try
            ' The Database subkey is made sure to exist the same way, so the writable open below
            ' can find it.
            keyDBdir = mLicense.MyOpenSubkey("Software\Aquarius3\Database", True)
        Catch ex As Exception
            keyDBdir = Nothing
        End Try
        If keyDBdir Is Nothing Then
            keyDBdir = mLicense.MyOpenSubkey("Software\Aquarius3", True)
            keyDBdir.CreateSubKey("Database")
        End If
        keyDBdir.Close()
        'The key must be available - read it
        keyDBdir = mLicense.MyOpenSubkey("Software\Aquarius3\Database", True)
        ' A missing Path value turns into Nothing; a path whose folder no longer exists is treated
        ' the same as a missing value, so the fallback below takes over.
        DatabaseDir = CStr(keyDBdir.GetValue("Path"))
        If DatabaseDir IsNot Nothing AndAlso Not System.IO.Directory.Exists(DatabaseDir) Then
            DatabaseDir = ""
        End If

        ' Fallback: the loop scans back from the end for the last backslash and cuts the path just
        ' before it, so C:\A\B\C becomes C:\A\B; without any backslash the path is left unchanged.
        ' The result is stored in the registry so later starts reuse it.
        If DatabaseDir Is Nothing Or DatabaseDir = "" Then
            DatabaseDir = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
            Dim i As Integer = DatabaseDir.Length - 1
            Dim found As Boolean = False
            While i >= 0 And Not found
                If DatabaseDir.Substring(i, 1) = "\" Then
                    found = True
                Else
                    i -= 1
                End If
            End While
            If found Then
                DatabaseDir = DatabaseDir.Substring(0, i)
            End If
            keyDBdir.SetValue("Path", DatabaseDir)
        End If
        '-------------------------------------------------------------------
        If keyDBdir.GetValue("NumberBackupFiles") Is Nothing Then
            _numberBackupFiles = 20
            keyDBdir.SetValue("NumberBackupFiles", _numberBackupFiles)
        Else
            _numberBackupFiles = CType(keyDBdir.GetValue("NumberBackupFiles"), Integer)
        End If

        ' Registry values outside 0..maxNumberBackupFiles are clamped here, e.g. -5 becomes 0 and
        ' 1000 becomes 300.
        If _numberBackupFiles < 0 Then _numberBackupFiles = 0
        If _numberBackupFiles > maxNumberBackupFiles Then _numberBackupFiles = maxNumberBackupFiles
        '-------------------------------------------------------------------
        keyDBdir.Close()
        Return DatabaseDir
    End Function
    '-------------------------------------------------------------------------------------------------------
    Private Sub SetFileAccess(ByVal pFilename)
        ' Adds an Allow Modify rule for the Everyone SID to the file's existing access list, so
        ' every local user can change files that one account copied.
        Dim fs As FileSecurity = File.GetAccessControl(pFilename)
        Dim sid As New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
        Dim fsa As FileSystemAccessRule = New FileSystemAccessRule(sid, FileSystemRights.Modify, AccessControlType.Allow)
        fs.AddAccessRule(fsa)
        File.SetAccessControl(pFilename, fs)
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Private Function copyFromAppldir(ByRef pFile As String) As Boolean
        ' Lookup order: a file already in DatabaseDir wins, then mFileServices.FileExistsRestore
        ' gets a chance to report it available, and only then is the file copied from ApplDir.
        If File.Exists(DatabaseDir & "\" & pFile) Then
            Return True
        Else
            If mFileServices.FileExistsRestore(DatabaseDir & "\" & pFile, True) Then
                Return True
            End If

            mDebug.Logfile(_module & "\" & "copyFromAppldir", "copy file " & pFile, 2)
            ' Dir returns an empty string when no normal file of that name exists in ApplDir.
            If Microsoft.VisualBasic.FileSystem.Dir(ApplDir & "\" & pFile, Microsoft.VisualBasic.FileAttribute.Normal) = "" Then
                System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgFileNotFound) & " " & pFile & " (" & ApplDir & ")")
                Environment.Exit(0)
                Return False
            Else
                ' Copies without overwrite, which holds because the destination was found absent
                ' above; the Modify rule is then granted on the new copy.
                File.Copy(ApplDir & "\" & pFile, DatabaseDir & "\" & pFile)
                SetFileAccess(DatabaseDir & "\" & pFile)
                Return True
            End If
        End If
    End Function
    '-------------------------------------------------------------------------------------------------------
    Private Function copyFromAppldir_always(ByRef pFile As String) As Boolean
        ' A missing source is not an error: the function skips the copy, returns True and leaves
        ' whatever copy DatabaseDir already holds.
        Dim srcFile As String = ApplDir & "\" & pFile

        If File.Exists(srcFile) Then
            Try
                mDebug.Logfile(_module & "\" & "copyFromAppldir_always", "copy file " & pFile, 2)
                ' Overwrites the destination; any copy or access-control exception is logged and
                ' reported as False, which ends the process in InitDatabase.
                File.Copy(srcFile, DatabaseDir & "\" & pFile, True)
                SetFileAccess(DatabaseDir & "\" & pFile)
            Catch ex As Exception
                mDebug.Logfile(_module & "\" & "copyFromAppldir_always", "error copying " & pFile & ": " & ex.Message, 0)
                Return False
            End Try
        End If
        Return True
    End Function
    '-------------------------------------------------------------------------------------------------------
    Private Function copyFromAppldirText(ByRef pFile As String) As Boolean
        ' Copies into DatabaseDirText without overwrite and without granting extra access;
        ' InitDatabase calls it only when the destination is absent.
        mDebug.Logfile(_module & "\" & "copyFromAppldirText", "copy file " & pFile, 2)
        If Microsoft.VisualBasic.FileSystem.Dir(ApplDir & "\" & pFile, Microsoft.VisualBasic.FileAttribute.Normal) = "" Then
            System.Windows.MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgFileNotFound) & " " & pFile & " (" & ApplDir & ")")
            Return False
        Else
            System.IO.File.Copy(ApplDir & "\" & pFile, DatabaseDirText & "\" & pFile)
            Return True
        End If
    End Function
    '-------------------------------------------------------------------------------------------------------
    Friend Function copyTextSet(ByVal tsPath As String) As Boolean
        Static ms As String = "mDatabase/copyTextset: " & tsPath
        Dim vdestFile As String = ""
        Dim fn As String
        Dim fns() As String
        Dim v As String
        '-------------------------------------------------------------------
        If Not Directory.Exists(ApplDir & "\text\" & tsPath) Then
            mDebug.Logfile(ms, "copy textfiles from ApplDir: " & ApplDir & "\" & tsPath, 2)
            Return False
        End If
        '-------------------------------------------------------------------
        ApplDir = My.Application.Info.DirectoryPath

        If Not Directory.Exists(DatabaseDirText & "\" & tsPath) Then
            Try
                Directory.CreateDirectory(DatabaseDirText & "\" & tsPath)
            Catch ex As Exception
                mDebug.Logfile(ms, "Error create text directory for " & tsPath & ": " & vbNewLine & ex.Message, 1)
                Return False
            End Try
        End If

        fn = ""
        Dim srcPath As String = ApplDir & "\text\" & tsPath
        ' Only files whose names start with the set name are taken, e.g. psych* from the psych
        ' folder.
        fns = Directory.GetFiles(ApplDir & "\text\" & tsPath & "\", tsPath & "*")

        Try
            For Each v In fns
                fn = v
                ' The destination comes from swapping the ApplDir prefix for DatabaseDir, e.g.
                ' ApplDir\text\psych\psychX.csv becomes DatabaseDir\text\psych\psychX.csv.
                ' Collapsing \\ removes the doubled separator left by the trailing backslash in
                ' the GetFiles path.
                vdestFile = v.Replace(ApplDir, DatabaseDir).Replace("\\", "\")
                mDebug.Logfile(ms, "Textfile copy: " & v & "  -> " & vdestFile, 2)
                ' Existing files are overwritten; the first failure stops the loop, and the
                ' message names the file it failed on.
                File.Copy(v, vdestFile, True)
            Next
        Catch ex As Exception
            mDebug.Logfile(ms, "Error: " & ex.Message, 1)
            System.Windows.MessageBox.Show("Error; copy textfile; " & fn & "  ->  " & vdestFile & vbNewLine & ex.Message)
            Return False
        End Try

        ' Needs <set>textRef.csv to have been among the files copied above; if it was not, the
        ' copy throws and the set is reported as failed.
        Try
            ' Copies the set-specific "<set>textRef.csv" to a plain "textRef.csv" in the same
            ' folder, replacing an older one.
            File.Copy(DatabaseDirText & "\" & tsPath & "\" & tsPath & "textRef.csv", DatabaseDirText & "\" & tsPath & "\" & "textRef.csv", True)
        Catch ex As Exception
            mDebug.Logfile(ms, "Error copy textRef.csv: " & ex.Message, 1)
            System.Windows.MessageBox.Show("Error; copy and rename textref.csv: " & tsPath & "textRef.csv" & vbNewLine & ex.Message)
            Return False
        End Try

        Return True

    End Function
    '-------------------------------------------------------------------------------------------------------
    Private Sub copyBackupfile(ByVal pPath As String, ByVal pFilename As String)
        Dim fn As String

        fn = pPath & "\" & pFilename
        mDebug.Logfile(_module, "copyBackupfile: " & fn & " - start Sub", 2)
        If File.Exists(fn) Then
            ' do not backup it empty
            If System.IO.File.ReadAllLines(fn).Length < 2 Then
                mDebug.Logfile(_module, "    empty horoskop file; no action", 2)
                Exit Sub
            End If
            ' get next free number
            Dim l As Integer = 1
            ' Finds the lowest unused suffix: with _x000001 and _x000002 present, l ends at 3 and
            ' the backup becomes _x000003.
            While l <= maxNumberBackupFiles _
            And _
            File.Exists(fn & "_x" & l.ToString("000000"))
                l = l + 1
            End While
            If l > maxNumberBackupFiles Then
                ' nothing found -> out of range
                mDebug.Logfile(_module, "    Error create backup of: " & fn & ": number range full", 0)
                Exit Sub
            End If
            mDebug.Logfile(_module, "    create backup of: " & fn & "; backup-filenumber: " & l.ToString, 2)
            Try
                ' A failed copy is only logged; startup goes on without this backup.
                File.Copy(fn, fn & "_x" & l.ToString("000000"))
            Catch ex As Exception
                mDebug.Logfile(_module, "    Error create backup of: " & fn & " to " & fn & "_x" & l.ToString("000000") & ": copy error:" & ex.Message, 0)
            End Try
        End If

    End Sub
    '-------------------------------------------------------------------------------------------------------
    Private Sub cleanupBackupfile(ByVal pPath As String, ByVal pFilename As String, ByVal pRemaining As Integer)
        Dim arrFiles() As String

        ' The six-digit zero padding makes name order match number order; the renumbering below
        ' relies on the names coming back in ascending order.
        arrFiles = Directory.GetFiles(pPath, pFilename & "_x*")
        mDebug.Logfile(_module, "cleanupBackupfile: " & pFilename & " - start Sub; number files to keep: " & pRemaining.ToString & " ; number files found: " & arrFiles.Length.ToString, 2)
        ' With fewer backups than pRemaining nothing is deleted or renamed.
        If arrFiles.Length >= pRemaining Then
            Dim l As Integer = 0
            Try
                ' Example with pRemaining 20 and backups _x000001 to _x000023: indices 0 to 2 are
                ' deleted, then _x000004 moves to _x000001 and so on up to _x000023 moving to
                ' _x000020. Each target name was freed before the move, so the kept backups become
                ' 1..20 and the next free slot is 21.
                For l = 0 To arrFiles.Length - pRemaining - 1
                    File.Delete(arrFiles(l))
                    mDebug.Logfile(_module, "    copyBackupfile - delete: " & arrFiles(l), 2)
                Next
                For l = arrFiles.Length - pRemaining To arrFiles.Length - 1
                    File.Move(arrFiles(l), arrFiles(l - (arrFiles.Length - pRemaining)))
                Next
            Catch ex As Exception
                mDebug.Logfile(_module, "    Error cleanup backup of: " & pPath & "\" & pFilename & ": " & ex.Message, 0)
            End Try

        End If
    End Sub
    '-------------------------------------------------------------------
    Friend Property NumberOfAutoDatabaseBackup As Integer
        Get
            Return _numberBackupFiles
        End Get
        Set(ByVal value As Integer)
            ' Values are clamped the same way as in GetDatabaseDir.
            If value < 0 Then value = 0
            If value > maxNumberBackupFiles Then value = maxNumberBackupFiles
            mDebug.Logfile(_module, "NumberOfAutoDatabaseBackup - Property Set; new value: " & value.ToString, 0)
            ' The in-memory count changes before the registry write, so it stays changed for this
            ' session even if storing it fails.
            _numberBackupFiles = value
            ' Store to registry
            Dim keyConf As Microsoft.Win32.RegistryKey
            keyConf = Nothing
            Try
                keyConf = mLicense.MyOpenSubkey("Software\Aquarius3\Database", True)
            Catch ex As Exception
                mDebug.Logfile(_module, "NumberOfAutoDatabaseBackup - Property Set; MyOpenSubkey Software\Aquarius3\Database: " & ex.Message, 0)
                If keyConf IsNot Nothing Then keyConf.Close()
                Exit Property
            End Try
            Try
                keyConf.SetValue("NumberBackupFiles", _numberBackupFiles)
            Catch ex As Exception
                mDebug.Logfile(_module, "NumberOfAutoDatabaseBackup - Property Set; SetValue NumberBackupFiles: " & ex.Message, 0)
                keyConf.Close()
                Exit Property
            End Try
            keyConf.Close()
        End Set
    End Property
End Module
