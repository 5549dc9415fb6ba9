Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    ''' <summary>
    ''' Log levels for mDebug.Logfile: a line is written when its level is at most the level set.
    ''' </summary>
    Public Enum eLogLevel
        Normal = 0
        Interpretaion = 1
        Detail = 2
    End Enum

End Class
