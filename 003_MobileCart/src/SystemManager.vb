' Runs a mobile cart's RFID station as an event-driven state machine on its own worker thread,
' tying together an LLRP RFID reader, an I/O board link and a SQL database manager. Callers and
' reader callbacks never change state directly; they post SysEvent objects to a blocking queue,
' and ThreadMain drains it through SM_ProcessEvent. The handlers only record an error and a
' requested next state, and both are acted on after the handler returns. Between batches the loop
' queues ReaderOffLine or DatabaseClosed when a link is down, and on each wait timeout CheckDB
' probes and reconnects the database. Results reach the outside through the TagRead, StateChanged,
' EventProcessed, EventFailed and DBCheck events.
Option Explicit On

Imports System.Threading
Imports RenleTro
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.RFID
Imports RenleTro.RFID.Impinj
Imports RenleTro.Logger
Imports RenleTro.Utility.BC
Imports System.Data.SqlClient

Public Class SystemManager
    Inherits ThreadManager

    ''' <summary>
    ''' Subscribers get the tag list exactly as the reader delivered it, raised from tagsObserved
    ''' inside the reader's callback.
    ''' </summary>
    Public Delegate Sub TagReadDelegate(ByVal TagActivity As ArrayList)
    ''' <summary>
    ''' OldState and NewState may be equal; for example, a ReInitialize handled in Idle requests
    ''' Idle again and still raises StateChanged(Idle, Idle).
    ''' </summary>
    Public Delegate Sub StateChangedDelegate(ByVal SysMgr As SystemManager, ByVal OldState As SysState, ByVal NewState As SysState)
    Public Delegate Sub EventProcessedDelegate(ByVal SysMgr As SystemManager, ByVal CurState As SysState, ByVal Ev As SysEvent)
    ''' <summary>
    ''' CurState is the state the event was handled in; any requested change is applied only after
    ''' this event has been raised.
    ''' </summary>
    Public Delegate Sub EventFailedDelegate(ByVal SysMgr As SystemManager, ByVal CurState As SysState, ByVal Ev As SysEvent, ByVal ErrMsg As String)
    ''' <summary>
    ''' RestartDB is True only when the CheckDB pass that raised the event had to create and open a
    ''' fresh DBManager.
    ''' </summary>
    Public Delegate Sub DBCheckDelegate(ByVal SysMgr As SystemManager, ByVal RestartDB As Boolean)

    ''' <summary>
    ''' Fires when the tag array changes
    ''' </summary>
    Public Event TagRead As TagReadDelegate

    ''' <summary>
    ''' Fires when the state changes
    ''' </summary>
    Public Event StateChanged As StateChangedDelegate
    ''' <summary>
    ''' Fires after an event is processed successfully
    ''' </summary>
    Public Event EventProcessed As EventProcessedDelegate
    ''' <summary>
    ''' Fires when an event fails
    ''' </summary>
    Public Event EventFailed As EventFailedDelegate

    ''' <summary>
    ''' Raised by CheckDB only when connectivity flips relative to mDBcon, not on every probe.
    ''' </summary>
    Public Event DBCheck As DBCheckDelegate

    ''' <summary>
    ''' Milliseconds ThreadMain waits for an event before running CheckDB. CheckDB sets it to 30000
    ''' after a successful probe and back to 10000 after a failed one, so a down database is retried
    ''' more often.
    ''' </summary>
    Private mDBCheckInterval As Integer = 10000

    ''' <summary>
    ''' Identifies the station in the DB tables (for logging tag activity)
    ''' </summary>
    Private mStationId As String

    ''' <summary>
    ''' Holds the reference to the system state
    ''' </summary>
    Private mState As SysState = SysState.Startup
    ''' <summary>
    ''' State held before the most recent SMChangeState. While in Fault it is the state the fault
    ''' interrupted, which ErrorStateResetFaultEvent uses to decide where to return.
    ''' </summary>
    Private mLastState As SysState = SysState.Startup

    ''' <summary>
    ''' The requested next state (when an event requires a state change)
    ''' </summary>
    Private mNextState As StateChangeRequest = Nothing
    ''' <summary>
    ''' Holds the error info for the event currently being processed
    ''' </summary>
    Private mError As EventError = Nothing

    ''' <summary>
    ''' Reference to the RFID -> I/O driver
    ''' </summary>
    Private mRabbit As RabbitIO

    ''' <summary>
    ''' IP Address for the RabbitIO box
    ''' </summary>
    Private mRabbitIOIPAddress As String

    ''' <summary>
    ''' SQL Connection string (specific to the SQL driver - in this case MS SQL)
    ''' </summary>
    Private mSQLConnectionString As String = Nothing
    ''' <summary>
    ''' CheckDB replaces this when a probe finds it missing or closed and sets it to Nothing when a
    ''' probe fails, so code reading it must allow for Nothing.
    ''' </summary>
    Private mDB As DBManager
    ''' <summary>
    ''' Connectivity last reported through DBCheck. It starts False, so the first successful CheckDB
    ''' after startup raises DBCheck once to announce the initial connection.
    ''' </summary>
    Private mDBcon As Boolean = False

    ''' <summary>
    ''' Reference to the Impinj (RFID) reader object
    ''' </summary>
    Public WithEvents mImpinj As LLRPControl

    Private mTagList As List(Of String)

    Private mImpinjCtrlState As LLRPControl.CtrlState
    Private mImpinjIPAddress As String
    ''' <summary>
    ''' SetReaderAntennaConfiguration applies this to all four antennas; a new value reaches the
    ''' reader only when that method runs again, such as on the next reader connect.
    ''' </summary>
    Private mImpinjTxPower_dBm As Double = 0.0

    ''' <summary>
    ''' Set to true when reader is scanning
    ''' </summary>
    Private mScanning As Boolean = False

    ''' <summary>
    ''' Startup_RFIDReader sets it and ShutdownReader resets it, then waits on it through the
    ''' mStateChanged alias.
    ''' </summary>
    Private mStateChangedEvent As ManualResetEvent = New ManualResetEvent(False)
    Private mStateChanged As WaitHandle

    ''' <summary>
    ''' A thread safe event queue
    ''' </summary>
    Private mEventQueue As BlockingQueue(Of SysEvent)

    Private mOrderRec As OrderRecord
    Private mPalletTotals As PalletStatus
    Private mPalletTotals2 As PalletStatus

    Private ProgError As Boolean = True
    Private mTagCommission As TagCommissionRecord

    Private MonitorState As StateManager = New StateManager
    Private ScanState As StateManager = New StateManager

    ''' <summary>
    ''' Create an instance of the system manager. The ThreadState is set to Unstarted at that point. Use
    ''' Start() to start the system manager running.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Posted by the public order methods, the main loop's health checks and
    ''' ConnectionStatusChanged, then handled per state in SM_ProcessEvent.
    ''' </summary>
    Public Enum SysEventCode
        Initialize
        ReInitialize
        StartOrder
        StopOrder
        TagRead
        ReaderOffLine
        DatabaseClosed
        ResetFault
        SingleRead
    End Enum

    Public Enum SysState
        Startup
        Idle
        Scanning
        Fault
        Waiting
        SingleRead
    End Enum

    ''' <summary>
    ''' Results of Initialize: no reader object, reader not connected.
    ''' </summary>
    Public Enum eInitErrMsg
        ''' <summary>
        ''' The numeric values line up with the plain Integer codes 0, 1 and 2 that Initialize
        ''' returns; Initialize never produces 3.
        ''' </summary>
        InitESuccess = 0
        InitEApexFail = 1
        InitELLRPFail = 2
        InitEUnknown = 3
    End Enum

    Public Property StationId As String
        Get
            Return mStationId
        End Get
        Set(ByVal value As String)
            ' The compare ignores case, so a value that differs only in letter case is not stored.
            If String.Compare(mStationId, value, True) <> 0 Then
                mStationId = value
            End If
        End Set
    End Property

    Public Property SQLConnectionString As String
        Get
            Return mSQLConnectionString
        End Get
        Set(ByVal value As String)

            ' Changes are refused while Scanning. In Idle a ReInitialize is queued; in every other
            ' state, including Startup before the queue exists, the value is just stored and used
            ' the next time the database is opened or probed.
            If String.Compare(mSQLConnectionString, value, True) <> 0 Then
                If mState <> SysState.Scanning Then
                    mSQLConnectionString = value
                    If mState = SysState.Idle Then CreateEvent(SysEventCode.ReInitialize)
                End If
            End If

        End Set
    End Property

    Public Property ImpinjIPAddress As String
        Get
            Return mImpinjIPAddress
        End Get
        Set(ByVal value As String)

            ' Same rule as SQLConnectionString: ignored while Scanning, and queues ReInitialize
            ' only in Idle. The new address is used the next time Startup_RFIDReader creates the
            ' reader.
            If String.Compare(mImpinjIPAddress, value, True) <> 0 Then
                If mState <> SysState.Scanning Then
                    mImpinjIPAddress = value
                    If mState = SysState.Idle Then CreateEvent(SysEventCode.ReInitialize)
                End If
            End If

        End Set
    End Property

    Public Property ImpinjTxPower_dBm As Double
        Get
            Return mImpinjTxPower_dBm
        End Get
        Set(ByVal value As Double)

            ' Compares the values after TxPowerdBmToByte conversion, so a new dBm value that maps
            ' to the same byte as the current one is not stored. Unlike the address setters, no
            ' ReInitialize is queued.
            If (Mach1Misc.TxPowerdBmToByte(ImpinjTxPower_dBm) <> Mach1Misc.TxPowerdBmToByte(value)) Then
                mImpinjTxPower_dBm = value
            End If

        End Set
    End Property


    Public Property RabbitIOIPAddress As String
        Get
            Return mRabbitIOIPAddress
        End Get
        Set(ByVal value As String)

            ' Same rule as the other address setters; the stored address is used the next time the
            ' I/O link connects, at startup or in ErrorStateResetFaultEvent.
            If String.Compare(mRabbitIOIPAddress, value, True) <> 0 Then
                If mState <> SysState.Scanning Then
                    mRabbitIOIPAddress = value
                    If mState = SysState.Idle Then CreateEvent(SysEventCode.ReInitialize)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property IsScanning As Boolean
        Get
            ' Follows the reader's own Running status from ReaderStatusChanged, not SysState, so
            ' it can differ from mState being Scanning.
            Return mScanning
        End Get
    End Property

    Public ReadOnly Property IsReady As Boolean
        Get
            ' Only Idle counts; Waiting, Scanning and Fault all return False.
            Return (mState = SysState.Idle)
        End Get
    End Property

    Public ReadOnly Property ReaderIsOnLine As Boolean
        Get
            ' AndAlso short-circuits, so a missing reader reports offline instead of throwing;
            ' DatabaseIsConnected works the same way for mDB.
            Return (Not (mImpinj Is Nothing)) AndAlso _
                   (mImpinj.IsConnected)
        End Get
    End Property

    Public ReadOnly Property DatabaseIsConnected As Boolean
        Get
            Return (Not (mDB Is Nothing)) AndAlso _
                                        mDB.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Get the system manager name 
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return ("SystemManager")
        End Get
    End Property

    ''' <summary>
    ''' Handled asynchronously on the worker thread, and acted on only in Idle. The outcome arrives
    ''' through EventProcessed or EventFailed and then StateChanged. ThreadMain creates the queue,
    ''' so this requires the manager to have started.
    ''' </summary>
    Public Sub StartOrder(ByVal OrderRec As OrderRecord)
        CreateEvent(SysEventCode.StartOrder, OrderRec)
    End Sub

    Public Sub StopOrder()
        CreateEvent(SysEventCode.StopOrder, Nothing)
    End Sub

    ''' <summary>
    ''' Acted on only in Fault. In Startup, Idle, Scanning and Waiting the event is dropped without
    ''' an error, and in SingleRead it is reported as ignored.
    ''' </summary>
    Public Sub ResetFault()
        CreateEvent(SysEventCode.ResetFault, Nothing)
    End Sub

    ''' <summary>
    ''' Lamp outputs of the I/O board: one output per state, 1 Idle, 2 Waiting, 3 Scanning, 4 Fault
    ''' (output 0 is the board's system-ready line).
    ''' </summary>
    Public Sub SetStateOutputs(ByVal State As SysState)
        ' A local copy is checked and then used, so clearing the field on another thread between
        ' the check and the writes cannot cause a null reference.
        Dim rabbit As RabbitIO = mRabbit
        If rabbit Is Nothing OrElse Not rabbit.IsConnected Then Exit Sub
        ' At most one of the four lamps is on; Startup and SingleRead turn all four off.
        rabbit.Output(1) = (State = SysState.Idle)
        rabbit.Output(2) = (State = SysState.Waiting)
        rabbit.Output(3) = (State = SysState.Scanning)
        rabbit.Output(4) = (State = SysState.Fault)
    End Sub

    Protected Overrides Sub ThreadMain()
        ' Creates the reader, I/O link, database manager and event queue before anything is
        ' queued, because CreateEvent needs the queue to exist.
        Initialize_System_Manager()
        CreateEvent(SysEventCode.Initialize)

        ' WaitAny returns 0 for shutdown or 1 when the queue signals an item. It returns
        ' WaitTimeout when mDBCheckInterval elapses with neither.
        Dim H(1) As WaitHandle
        H(0) = Me.ShutdownEvent
        H(1) = Me.mEventQueue.WaitDequeue

        Dim Done As Boolean = False

        Do
            Try
                ' Drains every queued event, including ones that handlers queue during this pass,
                ' before the health checks run.
                While Not (Me.mEventQueue.IsEmpty)
                    SM_ProcessEvent(Me.mEventQueue.Dequeue)
                End While

                ' Health events are not queued while in Fault, which stops the loop from
                ' re-queuing ReaderOffLine on every pass. The reader is checked before the
                ' database, so at most one health event is queued per pass.
                If (mState <> SysState.Fault) Then
                    If mImpinj Is Nothing OrElse Not mImpinj.IsConnected Then
                        CreateEvent(SysEventCode.ReaderOffLine)
                    ElseIf mDB Is Nothing OrElse Not (mDB.IsOpen) Then
                        CreateEvent(SysEventCode.DatabaseClosed)
                    End If
                End If

                ' A zero-timeout check, so a shutdown signaled while events were being processed
                ' ends the loop without waiting. A shutdown that wakes WaitAny at index 0 is
                ' caught by this same check on the next pass.
                If Me.ShutdownEvent.WaitOne(0, False) Then
                    Done = True  ' Got shutdown event, exit.
                Else
                    ' Only the timeout does work here; a queue signal just loops back to drain the
                    ' queue.
                    Select Case WaitHandle.WaitAny(H, mDBCheckInterval, False)
                        Case WaitHandle.WaitTimeout
                            CheckDB()
                    End Select
                End If
            Catch ex As Exception
                ' Logs the exception and keeps looping, so one failing event or check does not
                ' stop the worker thread.
                AppLogger.LogMsg(LogLevel.Fault, ActionResults.UnHandledException, ex)
            End Try
        Loop Until Done

        ' Runs on the worker thread once the loop has ended.
        Util_ShutdownApp()
    End Sub

    Private Sub Initialize_System_Manager()
        AppLogger.LogMsgUncond(LogLevel.Debug, ActionResults.StartupInfo)

        'Create and start the impinj reader        
        Startup_RFIDReader()
        AppLogger.LogMsg(LogLevel.Debug, ActionResults.StartupInfo)

        ' Create the I/O board link
        mRabbit = New RabbitIO
        mRabbit.Connect(mRabbitIOIPAddress)

        ' Create the Database Manager
        mDB = New DBManager
        AppLogger.LogMsgUncond(LogLevel.Debug, ActionResults.StartupInfo)

        ' Opened with the connection string set before Start. If the database is not open
        ' afterwards, the main loop's DatabaseClosed check and CheckDB take over.
        mDB.OpenDatabase(mSQLConnectionString, 15)
        AppLogger.LogMsgUncond(LogLevel.Debug, ActionResults.StartupInfo)

        Thread.Sleep(250)

        'setup the internal event queue
        mEventQueue = New BlockingQueue(Of SysEvent)(50)
    End Sub

    Private Sub Util_ShutdownApp()
        ' Releases the reader, then the I/O link, then the database. Each field is cleared so the
        ' properties and reconnect paths treat the links as missing.
        If Not (mImpinj Is Nothing) Then
            ShutdownReader()
        End If
        mImpinj = Nothing

        If Not (mRabbit Is Nothing) Then
            mRabbit.Disconnect()
        End If
        mRabbit = Nothing

        ' Close the database
        If Not (mDB Is Nothing) AndAlso mDB.IsOpen Then
            mDB.CloseDatabase()
        End If
        mDB = Nothing

        ' The settings are cleared, so they must be set again before the manager is started anew.
        mSQLConnectionString = Nothing
        mStationId = Nothing

        AppLogger.LogMsg(LogLevel.Debug, ActionResults.ShutDownInfo)
    End Sub

    Public Sub Startup_RFIDReader()
        Try
            'Wait handle for the reader scan loop (an extra precaution)
            mStateChanged = mStateChangedEvent
            'Set the flag so the scan loop thread will start scanning (this is the default state when scanning is restarted).
            mStateChangedEvent.Set()

            'If the LLRP reader exists, shut it down.

            If Not (mImpinj Is Nothing) Then
                ' Handlers are detached before the old reader is shut down, so its late callbacks
                ' cannot reach this manager or arrive twice once the new reader's handlers are
                ' attached.
                RemoveHandler mImpinj.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
                RemoveHandler mImpinj.StatusChange, AddressOf ReaderStatusChanged
                RemoveHandler mImpinj.TagsObserved, AddressOf tagsObserved
                mImpinj.Shutdown()
                mImpinj = Nothing
            End If

            AppLogger.LogMsg(LogLevel.Debug, ActionResults.SystemInfo, My.Settings.ImpinjIPAddress)
            mImpinj = New LLRPControl(mImpinjIPAddress)
            Dim RfidMode As New LLRPControl.RFIDMode

            ' Unrecognised or empty setting values fall back to AutoSet. The search mode below
            ' falls back to Single_Target and the session to Session1.
            Select Case My.Settings.RFID_ReaderMode
                Case "MaxThroughput"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.MaxThroughput
                Case "HybridMode"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.HybridMode
                Case "DenseReader_M4"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.DenseReader_M4
                Case "DenseReader_M8"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.DenseReader_M8
                Case "MaxMiller"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.MaxMiller
                Case "AutoSet"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet
                Case "AutoSet_Static"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Statid
                Case "AutoSet_Static_Fast"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Static_Fast
                Case "AutoSet_Static_DRM"
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Static_DRM
                Case Else
                    RfidMode.ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet
            End Select

            Select Case My.Settings.RFID_SearchMode
                Case "Reader_Selected"
                    RfidMode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Reader_Selected
                Case "Single_Target"
                    RfidMode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target
                Case "Dual_Target"
                    RfidMode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Dual_Target
                Case "Single_Target_With_Suppression"
                    RfidMode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
                Case Else
                    RfidMode.SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target
            End Select

            Select Case My.Settings.RFID_Session
                Case "Session_0"
                    RfidMode.Session = LLRPControl.RFIDMode.RFIDSession.Session0
                Case "Session_1"
                    RfidMode.Session = LLRPControl.RFIDMode.RFIDSession.Session1
                Case "Session_2"
                    RfidMode.Session = LLRPControl.RFIDMode.RFIDSession.Session2
                Case "Session_3"
                    RfidMode.Session = LLRPControl.RFIDMode.RFIDSession.Session3
                Case Else
                    RfidMode.Session = LLRPControl.RFIDMode.RFIDSession.Session1
            End Select

            ' Configuration is applied and handlers are attached before Start, so the first
            ' connection change already reaches ConnectionStatusChanged and triggers antenna
            ' setup.
            mImpinj.SetRFIDConfig(RfidMode.ReaderMode, RfidMode.Session, RfidMode.SearchMode)
            AddHandler mImpinj.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
            AddHandler mImpinj.StatusChange, AddressOf ReaderStatusChanged
            AddHandler mImpinj.TagsObserved, AddressOf tagsObserved
            mImpinj.Start()

        Catch ex As Exception
            ' Errors are logged rather than rethrown, so the caller continues as if startup had
            ' returned normally.
            AppLogger.LogMsgUncond(LogLevel.Error, ActionResults.StartError, getFullErrorMessage(ex))
        End Try
    End Sub

    Public Sub ShutdownReader()
        Try
            ' Reading is disabled first so no more tags are reported while the reader shuts down.
            If mImpinj.IsConnected AndAlso mImpinj.IsRunning Then mImpinj.DisableRead()

            'Halt the excess reader loop 
            mStateChangedEvent.Reset()

            If Not (mImpinj Is Nothing) Then
                RemoveHandler mImpinj.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
                RemoveHandler mImpinj.StatusChange, AddressOf ReaderStatusChanged
                RemoveHandler mImpinj.TagsObserved, AddressOf tagsObserved

                'Shutdown the reader
                mImpinj.ShutdownWithWait(200)

                'Wait for the reader to complete the shutdown
                mStateChanged.WaitOne(2000, False)
                ' Clearing the field makes ReaderIsOnLine and the main loop treat the reader as
                ' offline.
                mImpinj = Nothing
            End If

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, ActionResults.StartError, getFullErrorMessage(ex))
        End Try
    End Sub

    Public Function SetReaderAntennaConfiguration() As Integer
        If Not (mImpinj Is Nothing) Then
            mImpinj.ClearAntennaConfiguration()

            ' Enables antennas 1 to 4 with the same transmit power and -70 as the last argument,
            ' after clearing any earlier antenna configuration.
            mImpinj.SetAntennaConfiguration(1, True, mImpinjTxPower_dBm, -70)
            mImpinj.SetAntennaConfiguration(2, True, mImpinjTxPower_dBm, -70)
            mImpinj.SetAntennaConfiguration(3, True, mImpinjTxPower_dBm, -70)
            mImpinj.SetAntennaConfiguration(4, True, mImpinjTxPower_dBm, -70)

        End If

    End Function

    Private Sub ReaderStatusChanged(ByVal Sender As LLRPControl, ByVal state As LLRPControl.CtrlState)
        'Reader status changed event handler
        Try
            ' Any status other than Running counts as not scanning.
            If state = LLRPControl.CtrlState.Running Then
                mScanning = True
            Else
                mScanning = False
            End If

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, ActionResults.RFidError, getFullErrorMessage(ex))
        End Try
    End Sub

#Region "Tag Read Driver"

    Private Sub ConnectionStatusChanged(ByVal Connected As Boolean)

        Try
            If Connected Then

                ' Antennas are reconfigured on every connect, so the power and antenna settings
                ' carry over when the reader reconnects.
                SetReaderAntennaConfiguration()

                ' The change is queued as a ReInitialize, so it runs on the worker thread through
                ' SM_ProcessEvent and its lock. A lost connection does nothing here; the main loop
                ' queues ReaderOffLine instead.
                If Not (mEventQueue Is Nothing) Then CreateEvent(SysEventCode.ReInitialize)

            End If

            Application.DoEvents()

        Catch excep As Exception
            AppLogger.LogMsg(LogLevel.Fault, ActionResults.ConnectionError, excep.Message)
        End Try
    End Sub

    Private Sub tagsObserved(ByVal sender As Object, ByVal taglist As ArrayList)

        Try
            ' The list is passed on as delivered, with no filtering or queueing; subscribers run
            ' before the reader's callback returns.
            RaiseEvent TagRead(taglist)

        Catch excep As Exception
            ' Subscriber exceptions are shown and logged here so they do not propagate back into
            ' the reader's callback.
            MsgBox(excep.Message)
            AppLogger.LogMsgUncond(LogLevel.Error, ActionResults.Exception, getFullErrorMessage(excep))

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Walks the exception and then each InnerException in turn, appending one block per level; an
    ''' exception with one inner exception yields two blocks. ex must not be Nothing, since its
    ''' TargetSite is read before any check.
    ''' </summary>
    Public Shared Function getFullErrorMessage(ByVal ex As Exception) As String
        Dim errorMessage As String = String.Empty
        Dim thisException As Exception = ex
        Do
            ' Levels that have a TargetSite name the declaring type and method; the others get the
            ' shorter nested-exception form.
            If thisException.TargetSite IsNot Nothing Then
                ' Will not give accurate error message if an error occurs immediately prior to construction of another exception.
                errorMessage &= "Exception encountered in " & thisException.TargetSite.ReflectedType.FullName & "." & thisException.TargetSite.Name & " method: " & vbCrLf & thisException.GetType.Name & " - " & thisException.Message & vbCrLf
            Else
                ' Exceptions from project only include exception type and message.
                errorMessage &= vbCrLf & "Subsequent nested exception: " & thisException.GetType.Name & " - " & thisException.Message & vbCrLf
            End If
            thisException = thisException.InnerException
        Loop While Not (thisException Is Nothing)
        thisException = Nothing
        Return (errorMessage)
    End Function

#Region "State Manager"

    ''' <summary>
    ''' Processes one event from the queue according to the current state
    ''' </summary>
    Private Sub SM_ProcessEvent(Ev As SysEvent)
        ' Static locals in an instance method belong to the instance, so every call on this
        ' manager shares the same lock object.
        Static SMLock As Object = New Object

        Try
            ' Both are cleared for each event so one handler's error or state request never
            ' carries into the next event.
            mNextState = Nothing
            mError = Nothing

            SyncLock SMLock
                ' Events not listed under a state fall through silently and still count as
                ' processed. Only SingleRead reaches Case Else, which reports them as ignored.
                Select Case mState
                    Case SysState.Startup
                        Select Case Ev.EventCode
                            ' Startup reacts only to Initialize, which ThreadMain queues once
                            ' after setup.
                            Case SysEventCode.Initialize
                                CartInitializeEvent()
                        End Select

                    Case SysState.Idle
                        Select Case Ev.EventCode
                            Case SysEventCode.ReInitialize
                                CartInitializeEvent()
                            Case SysEventCode.StartOrder
                                IdleSubStartOrderEvent(TryCast(Ev.Data, OrderRecord))
                            ' A link failure in Idle, Scanning or Waiting moves to Fault; while in
                            ' Fault the main loop stops queuing these events.
                            Case SysEventCode.ReaderOffLine, SysEventCode.DatabaseClosed
                                SMRequestStateChange(SysState.Fault)
                        End Select

                    Case SysState.Scanning
                        Select Case Ev.EventCode
                            Case SysEventCode.StopOrder
                                ScanningSubStopOrderEvent()
                            Case SysEventCode.TagRead
                                ScanningSubTagReadEvent()
                            Case SysEventCode.ReaderOffLine, SysEventCode.DatabaseClosed
                                SMRequestStateChange(SysState.Fault)
                        End Select

                    Case SysState.Fault
                        Select Case Ev.EventCode
                            ' ReInitialize reruns the reader checks, so the system can leave Fault
                            ' without a ResetFault, for example when the reader reports a new
                            ' connection and ConnectionStatusChanged queues ReInitialize.
                            Case SysEventCode.ReInitialize
                                CartInitializeEvent()
                            Case SysEventCode.ResetFault
                                ErrorStateResetFaultEvent()
                        End Select

                    Case SysState.Waiting
                        Select Case Ev.EventCode
                            Case SysEventCode.StopOrder
                                ScanningSubStopOrderEvent()
                            Case SysEventCode.ReaderOffLine, SysEventCode.DatabaseClosed
                                SMRequestStateChange(SysState.Fault)
                        End Select

                    Case Else
                        CommonStateGlobal(Ev)
                End Select
            End SyncLock

            ' The outcome is reported while mState is still the pre-change state; StateChanged
            ' follows afterwards.
            If mError Is Nothing Then
                RaiseEvent EventProcessed(Me, mState, Ev)
            Else
                RaiseEvent EventFailed(Me, mState, Ev, mError.Message)
            End If

            ' The change is applied after the lock is released and after EventProcessed or
            ' EventFailed, so subscribers to those events see the old state.
            If mNextState IsNot Nothing Then
                SMChangeState(mNextState.NextState)
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Fault, ActionResults.UnHandledException, ex)
        End Try
    End Sub

#Region "State Manager"

    ''' <summary>
    ''' This is the event context class
    ''' </summary>
    Public Class SysEvent
        Public ReadOnly Property EventCode As SysEventCode
            Get
                Return mEventCode
            End Get
        End Property
        Private mEventCode As SysEventCode

        Public ReadOnly Property Data As Object
            Get
                Return mData
            End Get
        End Property
        Private mData As Object

        ''' <summary>
        ''' The event cannot be changed after construction. Data carries the payload, such as the
        ''' OrderRecord for StartOrder, and is Nothing for the other codes queued here.
        ''' </summary>
        Public Sub New(EventCode As SysEventCode,
                        Optional Data As Object = Nothing)
            Me.mEventCode = EventCode
            Me.mData = Data
        End Sub

        ''' <summary>
        ''' Creates a string representation of the event for output
        ''' to logging, trace, etc.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Result As String

            ' Example: StopOrder without data gives "SysEvent StopOrder". With data, the data's
            ' own ToString is appended. CommonStateGlobal puts this text into its error message.
            If (Me.mData Is Nothing) Then
                Result = String.Format("SysEvent {0}", Me.mEventCode)
            Else
                Result = String.Format("SysEvent {0} with data {1}", Me.mEventCode, Me.mData)
            End If

            Return (Result)

        End Function
    End Class

    ''' <summary>
    ''' Holds a start value and a current value, with a switch choosing which one State reports,
    ''' plus a saved snapshot for change detection.
    ''' </summary>
    Private Class StateManager
        Private _startState As Boolean
        Private _currentState As Boolean
        Private usingCurrentState As Boolean
        Private _previousState As Boolean

        Public Sub New()

        End Sub

        Public ReadOnly Property State As Boolean
            Get
                ' Example: StartState True with UsingCurrent False reports True; setting
                ' UsingCurrent True while CurrentState is False then reports False.
                Return If(usingCurrentState, _currentState, _startState)
            End Get
        End Property

        Public Property StartState As Boolean
            Get
                Return _startState
            End Get
            Set(value As Boolean)
                _startState = value
            End Set
        End Property

        Public Property UsingCurrent As Boolean
            Get
                Return usingCurrentState
            End Get
            Set(value As Boolean)
                usingCurrentState = value
            End Set
        End Property

        Public Property CurrentState As Boolean
            Get
                Return _currentState
            End Get
            Set(value As Boolean)
                _currentState = value
            End Set
        End Property

        Public ReadOnly Property PreviousState As Boolean
            Get
                Return _previousState
            End Get
        End Property

        Public Sub SaveState()
            ' Snapshot of the value State reports now; hasStateChanged compares later reports
            ' against it.
            _previousState = State
        End Sub

        Public Function hasStateChanged() As Boolean
            ' Continuing the example: calling SaveState while True is reported, then switching to
            ' the False current value, makes this return True.
            Return _previousState <> State
        End Function
    End Class

    ''' <summary>
    ''' Request class that requests a state change to occur
    ''' </summary>
    Private Class StateChangeRequest
        ''' <summary>
        ''' Wrapping the target lets mNextState be Nothing for "no change requested", which a bare
        ''' SysState cannot express because Startup is 0.
        ''' </summary>
        Private mNextState As SysState

        Public Sub New(NextState As SysState)
            mNextState = NextState
        End Sub

        Public ReadOnly Property NextState As SysState
            Get
                Return mNextState
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return (mNextState.ToString)
        End Function
    End Class

    Private Class EventError
        Private mErrMsg As String

        Public Sub New(PresetMessage As String, ByVal ParamArray Params As Object())
            ' PresetMessage is a composite format string, so any literal braces must be doubled or
            ' String.Format throws FormatException.
            mErrMsg = String.Format(PresetMessage, Params)
        End Sub

        Public ReadOnly Property Message As String
            Get
                Return (mErrMsg)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return (mErrMsg)
        End Function
    End Class

#End Region

#Region "State Manager Methods"

    ''' <summary>
    ''' Request a change to the specified state once the current event
    ''' has been processed.
    ''' </summary>
    Private Sub SMRequestStateChange(NewState As SysState)
        ' A later request made while handling the same event replaces an earlier one, and the
        ' request takes effect after the event finishes.
        mNextState = New StateChangeRequest(NewState)
    End Sub

    ''' <summary>
    ''' Set the error context to be passed when the current event
    ''' has been processed.
    ''' </summary>
    Private Sub SMSetError(PresetMessage As String, ByVal ParamArray Params As Object())
        ' As with SMRequestStateChange, a later call while handling the same event replaces the
        ' earlier error.
        mError = New EventError(PresetMessage, Params)
    End Sub

    Private Sub SMChangeState(State As SysState)
        Try

            ' End the current state.
            SMEndState()

            ' Recorded before the switch so StartState and StateChanged both see the old and new
            ' pair; ErrorStateResetFaultEvent reads it later.
            mLastState = mState
            ' Change state.
            mState = State

            ' Update to new state.
            StartState()

            ' Raise the state changed event.
            RaiseEvent StateChanged(Me, mLastState, mState)

        Catch e As Exception
            ' Logged rather than rethrown; if a StateChanged subscriber throws, mState has already
            ' changed.
            AppLogger.LogMsg(LogLevel.Fault, ActionResults.UnHandledExceptionWhileChangingState, e)
        End Try
    End Sub

    Private Sub StartState()
        Try
            Select Case Me.mState
                '--------------------------------------
                Case SysState.Idle
                    ' Reading is stopped only if the reader is scanning, connected and running;
                    ' otherwise entering Idle or Fault changes nothing on the reader.
                    If mScanning Then
                        If mImpinj.IsConnected AndAlso mImpinj.IsRunning Then mImpinj.DisableRead()
                    End If

                '--------------------------------------
                Case SysState.Scanning

                    Application.DoEvents()
                    ' Entering Scanning starts tag reading, after which TagRead events flow from
                    ' tagsObserved.
                    mImpinj.EnableRead(LLRPControl.CtrlEventId.EnableRead)

                '--------------------------------------
                Case SysState.Fault

                    If mScanning Then
                        If mImpinj.IsConnected AndAlso mImpinj.IsRunning Then mImpinj.DisableRead()
                    End If

                Case SysState.Startup

            End Select
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Fault, ActionResults.UnHandledException, ex)
        End Try
    End Sub

    Private Sub SMEndState()
        Try
            Select Case Me.mState

                Case SysState.Startup

                Case SysState.Idle

                Case SysState.Scanning

                Case SysState.Fault

            End Select
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Fault, ActionResults.UnHandledException, ex)
        End Try
    End Sub

#End Region

#Region "State Factory"

    Private Sub CreateEvent(Code As SysEventCode, _
                            Optional Data As Object = Nothing)

        ' The queue exists only after Initialize_System_Manager, so this must not be reached
        ' before the worker thread has started. The public setters avoid it by queueing only in
        ' Idle.
        Me.mEventQueue.Enqueue(New SysEvent(Code, Data))

    End Sub

    Private Sub CreateEvent(Ev As SysEvent)

        Me.mEventQueue.Enqueue(Ev)

    End Sub

#End Region

#Region "State Manager drivers"

#Region "Common State Handlers"

    Private Sub CommonStateGlobal(e As SysEvent)
        ' e is formatted with SysEvent.ToString, e.g. "Event SysEvent StopOrder is ignored in the
        ' current state", and the error turns the outcome into EventFailed.
        SMSetError("Event {0} is ignored in the current state",
                   e)
    End Sub

#End Region

    ''' <summary>
    ''' Initialize state handler
    ''' </summary>
    Private Sub CartInitializeEvent()

        ' Example: a reader object that exists but is not connected gives 2, which produces "No
        ' I/O connected. Error code 2." and a move to Fault.
        Dim perr As Integer = Initialize()

        If (perr <> 0) Then
            SMSetError("No I/O connected. Error code {0}.", perr)
            SMRequestStateChange(SysState.Fault)
            Exit Sub
        End If

        perr = SetReaderAntennaConfiguration()
        If (perr <> 0) Then
            SMSetError("System Power configuration failed - {0}.", perr)
            SMRequestStateChange(SysState.Fault)
            Exit Sub
        End If

        ' Reached from Startup, Idle or Fault, so a ReInitialize handled in Idle ends with
        ' StateChanged(Idle, Idle).
        SMRequestStateChange(SysState.Idle)
    End Sub

    Public Function Initialize() As Integer
        Dim result As Integer

        ' Only the reader is checked here: 0 means connected, 1 no reader object, 2 not connected.
        ' The I/O board and database are not checked.
        If (mImpinj Is Nothing) Then
            result = 1
        ElseIf (mImpinj.IsConnected = False) Then
            result = 2
        Else
            result = 0

        End If

        Return result
    End Function

#End Region

#Region "State Manager Drivers"

    Private Sub IdleSubStartOrderEvent(OrderRec As OrderRecord)

        Try
            ' TryCast turns a missing or wrongly typed payload into Nothing, so both cases end
            ' here, and the error leaves the state at Idle.
            If (OrderRec Is Nothing) Then
                SMSetError("Cannot start work order. No scheduled orders for this cart.")
                Exit Sub
            End If

            If Not (mDB.IsOpen) Then
                SMSetError("Database connection lost.")
                Exit Sub
            End If

            ' The target is Waiting, not Scanning; a StopOrder from Waiting returns to Idle.
            SMRequestStateChange(SysState.Waiting)    'SM goes to waiting

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Fault, ActionResults.Exception, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by Scanning and Waiting, which both return to Idle on StopOrder; StartState then
    ''' stops reading if the reader is running.
    ''' </summary>
    Private Sub ScanningSubStopOrderEvent()
        Try
            SMRequestStateChange(SysState.Idle)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Fault, ActionResults.Exception, ex)
        End Try
    End Sub

    Private Sub ScanningSubTagReadEvent()
    End Sub

    Private Sub ErrorStateResetFaultEvent()

        ' Each link is retried only if it is down; connected links are left alone.
        If Not mImpinj.IsConnected Then
            Startup_RFIDReader()
        End If
        If Not mRabbit.IsConnected Then
            mRabbit.Connect(mRabbitIOIPAddress)
        End If
        If Not mDB.IsOpen Then
            mDB.OpenDatabase(mSQLConnectionString, 15)
        End If
        ' All three links must be up. Otherwise no change is requested and no error is set, so the
        ' state stays Fault and ResetFault can simply be sent again.
        If (mImpinj.IsConnected And mRabbit.IsConnected And mDB.IsOpen) Then
            ' Example: while Scanning, the reader drops and Fault is entered with mLastState =
            ' Scanning. A successful ResetFault then returns to Scanning and StartState re-enables
            ' reading. From any other prior state it returns to Idle.
            If mLastState = SysState.Scanning Then
                SMRequestStateChange(SysState.Scanning)
            Else
                SMRequestStateChange(SysState.Idle)
            End If
        End If
    End Sub

#End Region

#End Region

#Region "Start Work Order: TimeOut Control"
    Public Function LookUpProductByID(OrderNumber As String) As List(Of ProductRecord)
        Dim tempList As List(Of ProductRecord)
        Try
            tempList = mDB.LookupOrderById(OrderNumber)
        Catch ex As Exception
            ' Rethrowing as a plain Exception keeps only the message; callers do not receive the
            ' original type, stack trace or inner exception.
            Throw New Exception(ex.Message)
        End Try

        Return (tempList)
    End Function

    Public Function InsertTagAssociationRecord(TCR As TagCommissionRecord) As Boolean
        Try
            ' Returns LogTagCommission's result directly; failures reach the caller the same way
            ' as in LookUpProductByID.
            Return (mDB.LogTagCommission(TCR))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "DB Check"

    Public Sub CheckDB()
        ' Probes connectivity with a throwaway SqlConnection on the stored connection string, so
        ' the result does not depend on the state of mDB.
        Dim str As String = mSQLConnectionString

        Dim RestartDB As Boolean = False
        Try
            Using SqlConn As New SqlConnection
                SqlConn.ConnectionString = (str)
                SqlConn.Open()
                SqlConn.Close()
            End Using

            ' Reached only if the probe opened. mDB is recreated when missing or closed, and
            ' RestartDB records this for DBCheck subscribers.
            If ((mDB Is Nothing) Or ((Not mDB Is Nothing) AndAlso Not mDB.IsOpen)) Then
                ' if database closed
                mDB = New DBManager
                mDB.OpenDatabase(mSQLConnectionString, 15)
                RestartDB = True
            End If

            mDBCheckInterval = 30000

        Catch e As SqlException
            ' Any failure, SQL or otherwise, shortens the interval and drops mDB, so the main loop
            ' queues DatabaseClosed on its next pass unless already in Fault.
            mDBCheckInterval = 10000
            If Not (mDB Is Nothing) AndAlso mDB.IsOpen Then mDB.CloseDatabase()
            mDB = Nothing
        Catch exc As Exception
            mDBCheckInterval = 10000
            If Not (mDB Is Nothing) AndAlso mDB.IsOpen Then mDB.CloseDatabase()
            mDB = Nothing
        End Try

        ' Example: with mDBcon True, a failed probe leaves mDB as Nothing and raises
        ' DBCheck(False). At the next successful probe mDB is rebuilt, mDBcon becomes True and
        ' DBCheck(True) fires.
        If (mDB Is Nothing) And mDBcon Then
            'Database is disconnected
            mDBcon = False
            RaiseEvent DBCheck(Me, RestartDB)

        ElseIf (Not mDB Is Nothing) AndAlso (mDB.IsOpen And Not mDBcon) Then
            mDBcon = True
            'Database was Connected
            RaiseEvent DBCheck(Me, RestartDB)
        End If

    End Sub
#End Region

End Class

''' <summary>
''' Log message formats of the system manager.
''' </summary>
Friend NotInheritable Class ActionResults
    ''' <summary>
    ''' Format strings passed to AppLogger; the entries containing {0} take one argument, while
    ''' StartupInfo and ShutDownInfo take none.
    ''' </summary>
    Public Const StartupInfo As String = "System manager: starting up"
    Public Const ShutDownInfo As String = "System manager: shut down"
    Public Const SystemInfo As String = "System manager: starting the RFID reader at {0}"
    Public Const StartError As String = "RFID reader start/stop failed: {0}"
    Public Const RFidError As String = "RFID reader status change failed: {0}"
    Public Const ConnectionError As String = "RFID reader connection change failed: {0}"
    Public Const Exception As String = "System manager exception: {0}"
    Public Const UnHandledException As String = "System manager: unhandled exception {0}"
    Public Const UnHandledExceptionWhileChangingState As String = "System manager: unhandled exception while changing state {0}"
End Class
