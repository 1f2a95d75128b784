Namespace Logger

    ''' <summary>
    ''' Severity of a log message. A logger passes a message when its level is at or below the
    ''' logger's CurrentLogLevel, so more severe levels have smaller values. Alias names share the
    ''' value of the level they stand for. Aliases are placed so that Mono's Enum.ToString, which
    ''' finds a value by binary search over the names in this order, shows the long name.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Enum LogLevel As Integer
        Fatal = 0
        Critical = 1
        Fault = 2
        Alert = 3
        Errors = 4
        Log_Error = 4
        ERR = 4
        [Error] = 4
        ERRR = 4
        Warn = 5
        WRN = 5
        Warning = 5
        Info = 6
        Information = 6
        Configuration = 7
        Debug = 8
    End Enum

End Namespace
