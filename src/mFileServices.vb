' Keeps one backup copy beside a data file and converts text fields for the program's readers and
' writers. prepareForWrite moves the current file to the same path with "_bck" appended, so the
' caller can write a fresh file. FileExistsRestore puts that backup back under the original name
' when the fresh file is absent. Errors are logged through mDebug, and shown in a message box when
' mLicense.isDevelopmentVersion is set. The functions then return False or 0 instead of throwing.
Imports System.IO

Module mFileServices

    ''' <summary>
    ''' Source name passed to mDebug.Logfile and used as the message box caption.
    ''' </summary>
    Private _module As String = "mFileServices"

#Region "files"

    ''' <summary>
    ''' create a backup-file and empty the origianl-file
    ''' the original-file will be newly witten
    ''' the backup-file will be restored if the original-file not exists by calling FileExistsRestore
    ''' </summary>
    ''' <param name="pFilename"></param>
    ''' <returns></returns>
    Friend Function prepareForWrite(pFilename As String) As Boolean

        ' Example: C:\data\folder.csv gives the backup C:\data\folder.csv_bck. Any older backup is
        ' deleted first because RenameFile fails when its target already exists.
        Dim backup As String = pFilename & "_bck"

        Try
            ' A missing backup is the normal case and is ignored. Any other failure returns False
            ' with the original still in place.
            My.Computer.FileSystem.DeleteFile(backup, FileIO.UIOption.OnlyErrorDialogs,
                                                                   FileIO.RecycleOption.DeletePermanently)

        Catch ex As FileNotFoundException
            ' everthing tgut
        Catch ex As Exception
            mDebug.Logfile(_module, "internal error1: " & ex.Message, 0)
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show(ex.Message, _module)
            End If
            Return False
        End Try

        ' RenameFile takes only the new name, not a path, so the backup stays in the original's
        ' folder.
        Dim backupFilename As String = Path.GetFileName(backup)

        Try
            ' A missing original is ignored too, so True means the path is free to be written,
            ' whether or not there was anything to back up.
            My.Computer.FileSystem.RenameFile(pFilename, backupFilename)

        Catch ex As FileNotFoundException
            ' everthing tgut
        Catch ex As Exception
            mDebug.Logfile(_module, "internal error1: " & ex.Message, 0)
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show(ex.Message, _module)
            End If
            Return False
        End Try

        Return True

    End Function ' prepareForWrite

    ''' <summary>
    ''' Returns True at once when pFilename exists, so a caller replacing a broken file must delete
    ''' it first. Otherwise, with pRestore set, it renames pFilename_bck to pFilename and returns
    ''' True only if that succeeds. Without pRestore, or when the backup is missing or cannot be
    ''' moved, it returns False.
    ''' </summary>
    Friend Function FileExistsRestore(pFilename As String,
                                      pRestore As Boolean) As Boolean

        If File.Exists(pFilename) Then Return True

        mDebug.Logfile("mFileServices\FileExistsRestore", "file not found: " & pFilename, 0)
        If Not pRestore Then Return False

        Dim backup As String = pFilename & "_bck"

        mDebug.Logfile("mFileServices\FileExistsRestore", "    -> try to restore backup: " & backup, 0)

        Try
            ' Frees the original path for the rename below; normally nothing is there, since
            ' File.Exists just failed.
            My.Computer.FileSystem.DeleteFile(pFilename, FileIO.UIOption.OnlyErrorDialogs,
                                                                   FileIO.RecycleOption.DeletePermanently)

        Catch ex As FileNotFoundException
            ' everthing tgut
        Catch ex As Exception
            mDebug.Logfile("mFileServices\FileExistsRestore", "internal error1: " & ex.Message, 0)
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show(ex.Message, "mFileServices\FileExistsRestore")
            End If
            Return False
        End Try

        Dim backupFilename As String = Path.GetFileName(pFilename)

        Try
            ' Moves pFilename_bck back under pFilename's name in the same folder. A missing backup
            ' is logged apart from other errors.
            My.Computer.FileSystem.RenameFile(backup, backupFilename)

        Catch ex As FileNotFoundException
            mDebug.Logfile("mFileServices\FileExistsRestore", "error, backup-file not found: " & backup, 0)
            Return False
        Catch ex As Exception
            mDebug.Logfile("mFileServices\FileExistsRestore", "internal error1: " & ex.Message, 0)
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show(ex.Message, "mFileServices\FileExistsRestore")
            End If
            Return False
        End Try

        mDebug.Logfile("mFileServices\FileExistsRestore", "    Success!", 0)
        Return True

    End Function ' FileExistsRestore

#End Region ' files

#Region "Converting"

    ''' <summary>
    ''' Converts with CInt and returns 0 on any failure, so the result cannot tell a bad value from
    ''' "0". The line argument only labels the log text. CInt rounds halves to the even integer, so
    ''' "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    Friend Function myCInt(s As String,
                           line As Integer) As Integer

        Try
            Return CInt(s)

        Catch ex As Exception
            mDebug.Logfile(_module, "Error string2Integer in line " & line.ToString & ": " & ex.Message, 0)
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show("Error string2Integer '" & s & "' in line " & line.ToString & ": " & ex.Message, _module)
            End If
            Return 0
        End Try

    End Function ' myCInt

    ''' <summary>
    ''' Same as myCInt for Long: a failure logs the string with the caller's line number and returns
    ''' 0.
    ''' </summary>
    Friend Function myCLng(s As String,
                           line As Integer) As Long

        Try
            Return CLng(s)

        Catch ex As Exception
            mDebug.Logfile(_module, "Error string2Long; string: '" & s & "' in line " & line.ToString & ": " & ex.Message, 0)
            If mLicense.isDevelopmentVersion Then
                System.Windows.MessageBox.Show("Error string2Long '" & s & "' in line " & line.ToString & ": " & ex.Message, _module)
            End If
            Return 0
        End Try

    End Function ' myCLng

    ''' <summary>
    ''' A text field for the tab-separated files: quoted, with inner quotes doubled, so that a tab,
    ''' quote or line break stays inside the field when TextFieldParser reads it back.
    ''' </summary>
    Friend Function quoteField(pValue As Object) As String
        ' Example: the value a"b is written as "a""b" including the enclosing quotes. A DBNull
        ' value gives two quote characters, an empty field.
        Return """" & pValue.ToString.Replace("""", """""") & """"
    End Function ' quoteField

#End Region ' Converting

End Module
