Namespace Logger

    ''' <summary>
    ''' Severity of a log message. A logger passes a message when its level is at or below the
    ''' logger's CurrentLogLevel, so more severe levels have smaller values. Alias names share the
    ''' value of the level they stand for.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Enum LogLevel As Integer
        Fatal = 0
        Critical = 1
        Fault = 2
        Alert = 3
        [Error] = 4
        Errors = [Error]
        Log_Error = [Error]
        ERR = [Error]
        ERRR = [Error]
        Warning = 5
        Warn = Warning
        WRN = Warning
        Information = 6
        Info = Information
        Configuration = 7
        Debug = 8
    End Enum

End Namespace
