#Region "AppLogger Class"

Namespace Logger

    ''' <summary>
    ''' Application Logger Class
    ''' </summary>
    <CLSCompliant(True)> _
    Public NotInheritable Class AppLogger

        ''' <summary>
        ''' Private storage for list of individual loggers
        ''' </summary>
        Private Shared mLoggers As List(Of Logger)

        ''' <summary>
        ''' Constructor (static)
        ''' </summary>
        Shared Sub New()
            mLoggers = New List(Of Logger)
            ' Seeds the list with a DebugLogger at LogLevel.Error, so a logger is registered
            ' before any Add. Clear removes this default as well.
            mLoggers.Add(New DebugLogger(LogLevel.Error))
        End Sub

        ''' <summary>
        ''' Clear the list of loggers
        ''' </summary>
        Public Shared Sub Clear()
            SyncLock mLoggers
                mLoggers.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Register a Logger object
        ''' </summary>
        ''' <param name="Logger">Instance of a Logger object</param>
        Public Shared Sub Add(ByVal Logger As Logger)
            ' Skips a logger already in the list, so it does not receive each message twice.
            SyncLock mLoggers
                If Not mLoggers.Contains(Logger) Then
                    mLoggers.Add(Logger)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unregister a Logger object
        ''' </summary>
        ''' <param name="Logger">Instance of a Logger object</param>
        Public Shared Sub Remove(ByVal Logger As Logger)
            SyncLock mLoggers
                If mLoggers.Contains(Logger) Then
                    mLoggers.Remove(Logger)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Log a message to all registered Logger objects
        ''' </summary> 
        ''' <param name="Level">Level at which message is logged</param>
        ''' <param name="Fmt">Message format string</param>
        ''' <param name="Params">Format specifiers</param>
        Public Shared Sub LogMsg( _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object _
            )
            ' The lock is held while every logger writes, so one slow logger delays every other
            ' thread that logs. A logger that calls Add or Remove from inside its own LogMsg
            ' changes the list during this loop, and the enumerator then throws.
            SyncLock mLoggers
                For Each Logger As Logger In mLoggers
                    Logger.LogMsg(Level, Fmt, Params)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Log a message to all registered Logger objects
        ''' </summary> 
        ''' <param name="Level">Level at which message is logged</param>
        ''' <param name="Fmt">Message format string</param>
        ''' <param name="Params">Format specifiers</param>
        ''' <remarks>No Trap Variant</remarks>
        Public Shared Sub LogMsgUncond( _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object _
            )
            ' Same locking and loop rules as LogMsg.
            SyncLock mLoggers
                For Each Logger As Logger In mLoggers
                    Logger.LogMsgUncond(Level, Fmt, Params)
                Next
            End SyncLock
        End Sub

    End Class

End Namespace

#End Region
