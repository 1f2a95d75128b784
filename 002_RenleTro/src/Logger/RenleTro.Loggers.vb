Imports System.IO

Namespace Logger

#Region "DebugLogger class"

    ''' <summary>
    ''' Debug File Logger Class
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class DebugLogger
        Inherits Logger

        ''' <summary>
        ''' Class Constructor
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Class Constructor
        ''' </summary>
        ''' <param name="LogLevel">Logging level</param>
        Public Sub New(ByVal LogLevel As LogLevel)
            MyBase.new(LogLevel)
        End Sub

        ''' <summary>
        ''' Method called by framework for message logging
        ''' </summary>
        ''' <param name="Timestamp">Timestamp</param>
        ''' <param name="Level">Level</param>
        ''' <param name="Fmt">Message format string</param>
        ''' <param name="Params">Message format specifiers</param>
        Protected Friend Overrides Sub LogMessage( _
            ByVal Timestamp As Date, _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object _
            )
            System.Diagnostics.Debug.WriteLine(FormatMessage(Timestamp, Level, Fmt, Params))
        End Sub
    End Class

#End Region

#Region "FileLogger Class"

    ''' <summary>
    ''' File Logger Class
    ''' </summary>
    <CLSCompliant(True)> _
    Public Class FileLogger
        Inherits Logger

        ''' <summary>
        ''' Storage for LogFilePath property
        ''' </summary>
        Protected mLogFileDir As String = Nothing

        ''' <summary>
        ''' Storage for LogFileNamePrefix property
        ''' </summary>
        Protected mLogFileNamePrefix As String = Nothing

        ''' <summary>
        ''' Lock object for synchronizing access to the log file
        ''' </summary>
        Protected mLogFileLockObj As Object = New Object()

        ''' <summary>
        ''' Class Constructor
        ''' </summary>
        Public Sub New()

            ' Field initializers have run by the time InitLogFilePath is called. If the directory
            ' cannot be set, mLogFileDir stays Nothing.
            MyBase.New()

            ' Attempt to construct log file dir from executable file
            InitLogFilePath()
            ' By default, use the calling EXE or DLL file name for the log file
            mLogFileNamePrefix = My.Application.Info.AssemblyName

        End Sub

        ''' <summary>
        ''' Class Constructor
        ''' </summary>
        ''' <param name="LogLevel">Logging level</param>
        Public Sub New(ByVal LogLevel As LogLevel)

            MyBase.new(LogLevel)

            ' Attempt to construct log file dir from executable file
            InitLogFilePath()
            ' By default, use the calling EXE or DLL file name for the log file
            mLogFileNamePrefix = My.Application.Info.AssemblyName

        End Sub

        ''' <summary>
        ''' Class Constructor
        ''' </summary>
        ''' <param name="LogLevel">LogLevel</param>
        ''' <param name="LogFileDir">Log File directory</param>
        ''' <param name="LogFileNamePrefix">Log file name</param>
        Public Sub New( _
            ByVal LogLevel As LogLevel, _
            ByVal LogFileDir As String, _
            ByVal LogFileNamePrefix As String _
        )

            MyBase.new(LogLevel)

            ' Explicitly set log file dir and name
            SetLogFileDirectory(LogFileDir)
            ' If SetLogFileDirectory failed above, mLogFileDir is still Nothing. Every later write
            ' then fails inside the catch of LogMessageToFile and the message is dropped without
            ' notice.
            mLogFileNamePrefix = LogFileNamePrefix

        End Sub

#Region "Properties"

        ''' <summary>
        ''' Log File Path
        ''' </summary>
        ''' <value>Log file Directory path</value>
        ''' <returns>Log file Directory path</returns>
        Public Property LogFilePath() As String
            Get
                Return mLogFileDir
            End Get
            Set(ByVal value As String)
                SetLogFileDirectory(value)
            End Set
        End Property

        ''' <summary>
        ''' Log FileName Prefix
        ''' </summary>
        ''' <value>Log file name Prefix</value>
        ''' <returns>Log file name Prefix</returns>
        Public ReadOnly Property LogFileNamePrefix() As String
            Get
                Return mLogFileNamePrefix
            End Get
        End Property

        ''' <summary>
        ''' Current log file name
        ''' </summary>
        ''' <value>Log File name</value>
        ''' <returns>Log File name</returns>
        Public ReadOnly Property CurrentLogFileName() As String
            Get
                ' This uses the current clock, whereas messages choose their file from their own
                ' timestamp. Around midnight it can therefore name a different file than the one
                ' just written.
                Return BuildLogFileName(DateTime.Now)
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Create the specified directory
        ''' </summary>
        ''' <param name="Dir">Directory name</param>
        Public Sub SetLogFileDirectory(ByVal Dir As String)
            ' Relative paths are resolved against the process's current directory. On any failure
            ' the previous directory is kept, because mLogFileDir is assigned only after the
            ' directory exists.
            Try
                Dir = Path.GetFullPath(Dir)
                If Not Directory.Exists(Dir) Then
                    Directory.CreateDirectory(Dir)
                End If
                mLogFileDir = Dir
            Catch e As Exception
                ' Swallow everything
            End Try
        End Sub

        ''' <summary>
        ''' Method called by framework for message logging
        ''' </summary>
        ''' <param name="Timestamp">Timestamp</param>
        ''' <param name="Level">Level</param>
        ''' <param name="Fmt">Message format string</param>
        ''' <param name="Params">Message format specifiers</param>
        Protected Friend Overrides Sub LogMessage( _
            ByVal Timestamp As Date, _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object _
            )

            ' The file is chosen from the message's timestamp, not the time of writing, so a
            ' message stamped before midnight lands in that day's file.
            LogMessageToFile(Timestamp, FormatMessage(Timestamp, Level, Fmt, Params))

        End Sub

#End Region

#Region "Protected Methods"

        ''' <summary>
        ''' Build a valid log file name.
        ''' </summary>
        ''' <returns>Log File Name</returns>
        Protected Function BuildLogFileName(ByVal dt As Date) As String
            ' One file per calendar day, named <dir>\<prefix>.Log.yyyyMMdd.txt, with the date
            ' taken from the value passed in.
            Return Path.Combine( _
                mLogFileDir, _
                mLogFileNamePrefix & _
                ".Log." & dt.ToString("yyyyMMdd") & _
                ".txt" _
                )
        End Function

        ''' <summary>
        ''' Log the specified message and timestamp to this logger
        ''' </summary>
        ''' <param name="Timestamp">Timestamp</param>
        ''' <param name="Message">Message</param>
        Protected Sub LogMessageToFile( _
            ByVal Timestamp As Date, _
            ByVal Message As String _
            )

            ' Every failure is swallowed, so logging never throws back into the caller, and a
            ' message that cannot be written is lost. The directory is checked on every write, so
            ' one removed after construction is recreated. The lock belongs to this instance and
            ' orders only the writes made through it.
            Try
                ' Create the log file directory if it doesn't exist
                If Not Directory.Exists(mLogFileDir) Then Directory.CreateDirectory(mLogFileDir)

                ' Do locking here
                SyncLock mLogFileLockObj
                    ' Create the log file name
                    Dim LogFileName As String = BuildLogFileName(Timestamp)
                    ' Append the message to the file
                    Using logfile As StreamWriter = New StreamWriter(LogFileName, True, System.Text.Encoding.UTF8)
                        ' The file is opened in append mode and closed after each line. Every
                        ' message is therefore on disk when the call returns, and no handle is
                        ' held from one day to the next. Encoding.UTF8 writes its byte-order mark
                        ' only into an empty file, so each daily file starts with exactly one
                        ' mark.
                        logfile.WriteLine(Message)
                    End Using
                End SyncLock
            Catch e As Exception
                ' Swallow everything
            End Try

        End Sub

        ''' <summary>
        ''' Initialize the directory to be used for the logger file from the running executable's
        ''' directory path.
        ''' </summary>
        Protected Sub InitLogFilePath()
            ' Attempt to create log file directory path from executable file directory
            Dim ExeDirPath As String = My.Application.Info.DirectoryPath
            ' A failure here leaves mLogFileDir as Nothing, because SetLogFileDirectory keeps the
            ' previous value.
            SetLogFileDirectory(ExeDirPath)
        End Sub

#End Region

    End Class

#End Region

End Namespace
