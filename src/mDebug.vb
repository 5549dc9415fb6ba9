' Writes timestamped diagnostic lines to a log file named by day and keeps simple elapsed-time
' accumulators. Logfile calls InitLogfile. On its first call, InitLogfile sets LogLevel and
' LogfileEnabled once, from an application parameter or else a registry value. It then opens the
' file for appending when the line's level qualifies. Close follows each written line, so every
' line reopens the file. ShowMessage also reads LogLevel, and the performance-point routines share
' the PerformancePoint array, gated by PPEnabled.
Imports System.Windows

Module mDebug
    Public LogfileEnabled As Boolean = False
    Dim _fileopen As Boolean = False
    Dim _logfilename As String = ""
    Friend Initialized As Boolean
    Friend LogLevel As Integer
    Dim file As IO.StreamWriter
    ''' <summary>
    ''' Log levels for Logfile: a line is written when its level is at most LogLevel.
    ''' </summary>
    Friend Enum eDebugReportType
        Warning = 0
        NormalLog = 1
        NormalLog2 = 2
    End Enum
    Friend Enum eLogType
        Warnings = 0
        Full = 2
    End Enum
    ''' <summary>
    ''' Rebuilds the name from the database directory and the current date on each call, so a run
    ''' that spans midnight writes to a new file from the next opened line.
    ''' </summary>
    Friend Function LogfileName() As String
        _logfilename = mDatabase.GetDatabaseDir & "\AQ3Logfile"
        _logfilename = _logfilename & Date.Now.ToString("yyyyMMdd") & ".log"
        Return _logfilename
    End Function
    Private Function InitLogfile(ByVal pLogLevel As Integer) As Boolean
        Dim RetVal As Boolean = False
        'Logfile aktiv und LogLevel des Ereignisses hoch genug, dann öffnen 
        'die Prozedur gibt den Status zurück. Das Handle ist _fileopen. 
        'Wenn FALSE, wird NICHTS in das Logfile geschrieben!
        If Not Initialized Then
            _logfilename = LogfileName()
            LogLevel = 0
            ' The parameter takes priority: a value of 1 enables full logging at level 2, and the
            ' registry is not read.
            If mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDSet_Logging, 0) = 1 Then
                LogfileEnabled = True
                LogLevel = 2
            Else
                Dim RegKey = mLicense.MyOpenSubkey("Software\Aquarius3\Application", True)
                Dim entry As String
                If RegKey Is Nothing Then
                    entry = False
                Else
                    entry = RegKey.GetValue("Log")
                    ' Registry values other than the ones tested here leave LogfileEnabled
                    ' unchanged and LogLevel at 0.
                    If entry Is Nothing Or entry = "" Then
                        LogfileEnabled = False
                    ElseIf entry = "F" Or entry = "F0" Then
                        LogLevel = 0
                        LogfileEnabled = True
                    ElseIf entry = "F1" Then
                        LogLevel = 1
                        LogfileEnabled = True
                    ElseIf entry = "F2" Then
                        LogLevel = 2
                        LogfileEnabled = True
                    End If
                End If
            End If
            Initialized = True
        End If
        ' Example: with LogLevel 1, a level-2 line returns False and nothing is written, while
        ' level-0 or level-1 lines open the file.
        If pLogLevel <= LogLevel AndAlso LogfileEnabled Then
            If _fileopen Then
                RetVal = True
            Else
                If file Is Nothing Then
                    _logfilename = LogfileName()
                    ' Opened in append mode, so lines already written to the same day's file are
                    ' kept.
                    file = My.Computer.FileSystem.OpenTextFileWriter(_logfilename, True)
                    _fileopen = True
                End If
                RetVal = True
            End If
        End If
        Return RetVal
    End Function
    Friend Sub Logfile(ByVal pModule As String, ByVal Text As String, Optional ByVal pLogLevel As Integer = 0)
        ''' <summary>
        ''' Eine Zeile in das Logfile schreiben
        ''' </summary>
        ''' <param name="Text"></param>
        ''' <remarks></remarks>

        If InitLogfile(pLogLevel) Then

            ' The line holds the local timestamp, then the level between asterisks, then module
            ' and text separated by a semicolon.
            Dim s As String = Date.Now.ToString & "*" & pLogLevel & "* " & pModule & "; " & Text
            file.WriteLine(s)
            ' Closing after every line puts it on disk at once; the next call opens the file
            ' again.
            Close()
        End If
    End Sub
    Friend Sub Logfile(ByVal Text As String, Optional ByVal pLogLevel As Integer = 0)
        ''' <summary>
        ''' Eine Zeile in das Logfile schreiben
        ''' </summary>
        ''' <param name="Text"></param>
        ''' <remarks></remarks>

        Logfile("", Text, pLogLevel)
    End Sub

    ''' <summary>
    ''' Setting file to Nothing lets InitLogfile create a new writer on the next call.
    ''' </summary>
    Friend Sub Close()
        If _fileopen Then
            file.Close()
        End If
        _fileopen = False
        file = Nothing
    End Sub

    ''' <summary>
    ''' Shows the box only when LogLevel is 2 and otherwise returns OK without asking the user. It
    ''' does not run InitLogfile, so LogLevel is still 0 until Logfile has been called.
    ''' </summary>
    Friend Function ShowMessage(ByVal pModule As String, ByVal pMessage As String, Optional ByVal pButton As MessageBoxButton = MessageBoxButton.OK) As MessageBoxResult
        If LogLevel < 2 Then
            Return MessageBoxResult.OK
        Else
            Return MessageBox.Show(pMessage, pModule, pButton)
        End If
    End Function


    Friend Sub MessageOnly(ByVal pModule As String, ByVal pText As String)
        Dim s As String = Date.Now.ToString
    End Sub
    Structure sPP
        Dim PPStart As Long
        Dim PPDeltaSum As Long
        Dim Name As String
    End Structure
    Private PPEnabled As Boolean
    ''' <summary>
    ''' Holds slots 0 through 100, and every point index passed to the routines below must stay in
    ''' that range.
    ''' </summary>
    Public PerformancePoint(100) As sPP

    ''' <summary>
    ''' Runs whatever PPEnabled is, unlike Init, Start and End, which do nothing while disabled.
    ''' </summary>
    Public Sub PerformancePointsClear()
        Dim p As Integer = 0
        While p <= 100
            PerformancePoint(p).Name = ""
            PerformancePoint(p).PPStart = 0
            PerformancePoint(p).PPDeltaSum = 0
            p = p + 1
        End While
    End Sub
    Public Sub PerformanceEnable(ByVal pEnable As Boolean)
        PPEnabled = pEnable
    End Sub
    Public Sub PerformancePointInit(ByVal pPoint As Integer, ByVal pName As String)
        If PPEnabled Then
            PerformancePoint(pPoint).Name = pName
            PerformancePoint(pPoint).PPStart = 0
            PerformancePoint(pPoint).PPDeltaSum = 0
        End If
    End Sub
    Public Sub PerformancePointStart(ByVal pPoint As Integer)
        If PPEnabled Then
            Dim actdatetime As New DateTime
            actdatetime = Date.Now
            PerformancePoint(pPoint).PPStart = actdatetime.Ticks
        End If
    End Sub
    Public Sub PerformancePointEnd(ByVal pPoint As Integer)
        If PPEnabled Then
            Dim actdatetime As New DateTime
            actdatetime = Date.Now
            ' Adds the ticks (100 ns each) since the last start, then restarts the point, so
            ' repeated End calls add back-to-back intervals; for example, a start at 1000 and an
            ' end at 1500 add 500 ticks.
            PerformancePoint(pPoint).PPDeltaSum += (actdatetime.Ticks - PerformancePoint(pPoint).PPStart)
            PerformancePointStart(pPoint)
        End If
    End Sub

End Module
