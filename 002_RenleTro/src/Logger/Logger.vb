Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Diagnostics
Imports System.Windows.Forms


Namespace Logger



''' <summary>
''' Logger that shows log messages as rows in a ListView, colored by log level.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)> Public Class GUILogger : Inherits Logger

    ''' <summary>
    ''' Trimming runs before each add and stops at this count, so the list settles at MAX_ENTRIES +
    ''' 1 rows, e.g. 200 kept plus the new one gives 201.
    ''' </summary>
    Const MAX_ENTRIES As Integer = 200

    ''' <summary>
    ''' Set by the constructor; while it is Nothing, HandleLogMessage drops every message.
    ''' </summary>
    Dim lv As ListView

    ''' <summary>
    ''' Logs messages at or above Level into the rows of ListView.
    ''' </summary>
    Public Sub New(ByVal LogLevel As LogLevel, ByVal ListView As ListView)
        MyBase.New(LogLevel)
        lv = ListView
    End Sub

    Public Sub Clear()
        lv.Items.Clear()
    End Sub

    Protected Delegate Sub LogMessageDelegate( _
             ByVal Timestamp As Date, _
             ByVal Level As LogLevel, _
             ByVal Message As String _
    )

    ''' <summary>
    ''' Formatting and display errors are swallowed, so a bad Fmt or argument list loses the message
    ''' silently instead of throwing into the caller.
    ''' </summary>
    Protected Friend Overrides Sub LogMessage( _
            ByVal Timestamp As Date, _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object)

        Try
            Dim Message As String = String.Format(Fmt, Params)
            HandleLogMessage(Timestamp, Level, Message)
        Catch ex As Exception

            Exit Sub
        End Try
    End Sub


    Protected Friend Sub HandleLogMessage( _
            ByVal Timestamp As Date, _
            ByVal Level As LogLevel, _
            ByVal Message As String)

        Try

            If lv Is Nothing Then Exit Sub

            ' A ListView may be touched only on its UI thread. BeginInvoke queues the same call
            ' there and returns at once, so worker threads never wait for the UI, and rows appear
            ' in the order they were posted.
            If (lv.InvokeRequired) Then
                lv.BeginInvoke(New LogMessageDelegate(AddressOf HandleLogMessage), _
                               Timestamp, Level, Message)
                Exit Sub
            End If

            ' The oldest rows sit at index 0, so they are removed first.
            Do While lv.Items.Count > MAX_ENTRIES
                lv.Items.RemoveAt(0)
            Loop

            Dim cr As Color

            ' Critical and Error share one color, as do Information, Configuration and any other
            ' level.
            Select Case Level
                Case LogLevel.Critical : cr = Color.LightPink
                Case LogLevel.Error : cr = Color.LightPink
                Case LogLevel.Warning : cr = Color.LightGoldenrodYellow
                Case LogLevel.Information : cr = Color.White
                Case LogLevel.Configuration : cr = Color.White
                Case Else : cr = Color.White
            End Select

            Dim li As ListViewItem

            li = New ListViewItem(New String() {Timestamp.ToString(mTimestampFormat), Level.ToString, Message})


            li.BackColor = cr


            lv.Items.Add(li)

            ' Scrolls the list so the newest row is visible.
            lv.TopItem = li


        Catch ex As Exception

            Exit Sub
        End Try

    End Sub

End Class


''' <summary>
''' Base class for derived Loggers. Contains attributes/properties and methods common to all loggers
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)> Public MustInherit Class Logger

    ''' <summary>
    ''' Default (suggested) log level
    ''' </summary>
    ''' <remarks></remarks>
    Const DEFAULT_LOG_LEVEL As LogLevel = LogLevel.Error

    ''' <summary>
    ''' Default (suggested) timestamp format
    ''' </summary>
    ''' <remarks></remarks>
    Const DEFAULT_TIMESTAMP_FORMAT As String = "yyyy/MM/dd HH:mm:ss"

    ''' <summary>
    ''' Holds the current log level
    ''' </summary>
    ''' <remarks></remarks>
    Protected mCurrentLogLevel As LogLevel = DEFAULT_LOG_LEVEL

    ''' <summary>
    ''' Holds the formatting string that is used to show timestamps on log messages
    ''' </summary>
    ''' <remarks></remarks>
    Protected mTimestampFormat As String = DEFAULT_TIMESTAMP_FORMAT


    ''' <summary>
    ''' Sub defined by derived classes to actually log message with arguments
    ''' </summary>
    ''' <param name="Timestamp"></param>
    ''' <param name="Level"></param>
    ''' <param name="Fmt"></param>
    ''' <param name="Params"></param>
    ''' <remarks></remarks>
    Protected Friend MustOverride Sub LogMessage( _
            ByVal Timestamp As Date, _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object)

    ''' <summary>
    ''' Constructor with NO provided log level, else use default level
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        CurrentLogLevel = DEFAULT_LOG_LEVEL
    End Sub

    ''' <summary>
    ''' Constructor with log level provided
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal LogLevel As LogLevel)
        CurrentLogLevel = LogLevel
    End Sub


    ''' <summary>
    ''' Property to get or set the current log level
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CurrentLogLevel() As LogLevel
        Get
            Return mCurrentLogLevel
        End Get
        Set(ByVal Value As LogLevel)

            mCurrentLogLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Property to set the format for timestamps displayed at logging time 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TimestampFormat() As String
        Get
            Return mTimestampFormat
        End Get
        Set(ByVal Value As String)
            mTimestampFormat = Value
        End Set
    End Property


    ''' <summary>
    ''' This public sub logs the message if mCurrentLogLevel is at least equal to Level
    ''' </summary>
    ''' <param name="Level"></param>
    ''' <param name="Fmt"></param>
    ''' <param name="Params"></param>
    ''' <remarks></remarks>
    Public Sub LogMsg( _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object)

        Try
            ' A message passes when its level value is at or below the current level, so the
            ' filter depends on the numeric order of LogLevel. Exceptions from the derived
            ' LogMessage are swallowed here.
            If Level <= mCurrentLogLevel _
               Then LogMessage(DateTime.Now, Level, Fmt, Params)

        Catch ex As Exception

            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' This public sub logs the message unconditionally
    ''' </summary>
    ''' <param name="Level"></param>
    ''' <param name="Fmt"></param>
    ''' <param name="Params"></param>
    ''' <remarks></remarks>
    Public Sub LogMsgUncond( _
             ByVal Level As LogLevel, _
             ByVal Fmt As String, _
             ByVal ParamArray Params() As Object)

        Try
            ' Skips the level filter; exceptions from the derived LogMessage are still swallowed.
            LogMessage(DateTime.Now, Level, Fmt, Params)
        Catch ex As Exception

            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' This function FORMATS a message with arguments, returning the resulting string
    ''' </summary>
    ''' <param name="Timestamp"></param>
    ''' <param name="Level"></param>
    ''' <param name="Fmt"></param>
    ''' <param name="Params"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function FormatMessage( _
            ByVal Timestamp As Date, _
            ByVal Level As LogLevel, _
            ByVal Fmt As String, _
            ByVal ParamArray Params() As Object) As String

        Dim Message As String = ""


        Try
            Message = String.Format(Fmt, Params)

        Catch ex As Exception

            ' A bad format string still yields a line that names the level and the raw Fmt, so the
            ' entry is not lost.
            Message = String.Format("Invalid string format (level={0} fmt={1})", Level, Fmt)

        End Try


        ' The result is the timestamp, one space, the level name, two spaces, then the message.
        Return String.Format("{0} {1}  {2}", _
                             Timestamp.ToString(mTimestampFormat), _
                             Level, _
                             Message)
    End Function
End Class

''' <summary>
''' Writes entries to the Windows event log through an event source. The event log adds its own
''' timestamp, so Timestamp is not written.
''' </summary>
<CLSCompliant(True)> Public Class WindowsEventLogLogger
    Inherits Logger


    ''' <summary>
    ''' Default name of System Event Log to be used if no other is provided by caller
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DEFAULT_SYSTEM_EVENT_LOG_NAME As String = "Application"

    ''' <summary>
    ''' Event log object this logger will attach to
    ''' </summary>
    ''' <remarks></remarks>
    Protected mEventLog As New EventLog()

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitEventLog()
    End Sub


    ''' <summary>
    ''' Construtor w/Log Level
    ''' </summary>
    ''' <param name="LogLevel"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LogLevel As LogLevel)
        ' The base constructor sets the level before the event source is registered.
        MyBase.New(LogLevel)
        InitEventLog()
    End Sub


    ''' <summary>
    ''' Construtor w/log level and event source as string
    ''' </summary>
    ''' <param name="LogLevel"></param>
    ''' <param name="Source"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LogLevel As LogLevel, ByVal Source As String)
        MyBase.New(LogLevel)
        SetEventSource(Source)
    End Sub

    ''' <summary>
    ''' Property to set the system event source to be used by this logger
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Source() As String
        Get
            Return mEventLog.Source
        End Get
        Set(ByVal Value As String)
            SetEventSource(Value)
        End Set
    End Property


    ''' <summary>
    ''' Sub to configure the application event log source name
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <remarks></remarks>
    Public Sub SetEventSource(ByVal Source As String)
        Try
            ' Registering a source under the Application log normally needs administrative rights.
            ' If the lookup or registration fails, the exception is swallowed and the previous
            ' source stays in place.
            If Not EventLog.SourceExists(Source) _
            Then EventLog.CreateEventSource(Source, DEFAULT_SYSTEM_EVENT_LOG_NAME)

            mEventLog.Source = Source
        Catch ex As Exception

            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Derived Loggers must implement LogMessage called by base class
    ''' </summary>
    ''' <param name="Timestamp"></param>
    ''' <param name="Level"></param>
    ''' <param name="Fmt"></param>
    ''' <param name="Params"></param>
    ''' <remarks></remarks>
    Protected Friend Overrides Sub LogMessage( _
                        ByVal Timestamp As Date, _
                        ByVal Level As LogLevel, _
                        ByVal Fmt As String, _
                        ByVal ParamArray Params() As Object)

        ' Timestamps automatically gets added by Eventlog system
        mEventLog.WriteEntry(String.Format(Fmt, Params), _
                             LogLevelToEventLogEntryType(Level), _
                             0, _
                             CShort(Level))

    End Sub

    ''' <summary>
    ''' This function maps our application log levels to the system event log entry types
    ''' </summary>
    ''' <param name="Level"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function LogLevelToEventLogEntryType(ByVal Level As LogLevel) As EventLogEntryType

        ' The event log has no Critical or Configuration entry type, so Critical maps to Error,
        ' and Configuration and unknown levels map to Information.
        Select Case Level
            Case LogLevel.Critical : LogLevelToEventLogEntryType = EventLogEntryType.Error
            Case LogLevel.Error : LogLevelToEventLogEntryType = EventLogEntryType.Error
            Case LogLevel.Warning : LogLevelToEventLogEntryType = EventLogEntryType.Warning
            Case LogLevel.Information : LogLevelToEventLogEntryType = EventLogEntryType.Information
            Case LogLevel.Configuration : LogLevelToEventLogEntryType = EventLogEntryType.Information
            Case Else : LogLevelToEventLogEntryType = EventLogEntryType.Information
        End Select
    End Function


    Protected Sub InitEventLog()
        ' The assembly name serves as the event source name.
        SetEventSource(My.Application.Info.AssemblyName)
    End Sub
End Class

End Namespace
