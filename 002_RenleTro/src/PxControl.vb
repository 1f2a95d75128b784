' Runs one RFID reader from a dedicated background thread and reaches it over a serial port
' through the PxComm object. Callers start the thread, queue ThreadTask requests or toggle the
' auto-scan properties. The loop in ControlThreadMain connects the reader, reconnects after
' errors, carries out the current task and reports back through the RFIDTagsRead, StatusChange and
' ReaderInformationChange events, which are raised on that worker thread. Callers and the worker
' share the request queue under a lock, while the auto-scan flags reach the worker through
' manual-reset events that Start recreates. Stop and StopWithWait end the loop through the
' shutdown flag and event.
Imports System.Threading
Imports RenleTro.Logger

Partial Public Class PxControl
    ''' <summary>
    ''' Milliseconds the idle branch waits on the shutdown event on each pass, which paces the loop
    ''' and makes the 20-pass keep-alive run roughly every 5 seconds.
    ''' </summary>
    Private Const PollLimiter As Integer = 250
    ''' <summary>
    ''' A request for the worker thread: Task picks the action, and OutputState carries the value
    ''' used by a SetOutput task.
    ''' </summary>
    Public Class ThreadTask
        Public InputstoMonitor As Byte
        Public OutputState As Boolean
        Public TimeOut As Integer = 0
        Public Task As ReaderTask

        Public Sub New()
            MyBase.New()
            Me.Task = ReaderTask.Idle
        End Sub

        Public Sub New(ByVal Task As ReaderTask)
            MyBase.New()
            Me.Task = Task
        End Sub
    End Class

    ''' <summary>
    ''' Stopped and Errored sit at the top of the byte range, apart from the sequential working
    ''' tasks, and in this class they are only reported through StatusChange, never queued as work.
    ''' </summary>
    Public Enum ReaderTask As Byte
        Idle = 0
        Initializing
        C270Inventory
        ISOInventory
        C270AutoInventory
        ISOAutoInventory
        SetOutput
        GetIO
        GetReaderStatus
        AutoScanning
        Stopped = 254
        Errored = 255
    End Enum

    Private mIPAddress As String
    Private mIPPort As Integer
    Private mUserName As String
    Private mPassword As String

    ''' <summary>
    ''' All reader I/O in this class goes through this object on the worker thread, except
    ''' DetectReader, which makes its own instance.
    ''' </summary>
    Private WithEvents mP101 As RFID.DalmeLix.Px.PxComm

	Private mComPort As String

	Private mName As String
    ''' <summary>
    ''' The task the loop carries out on every pass; it stays in place until a dequeued request
    ''' replaces it, so an inventory task repeats on each pass.
    ''' </summary>
    Private mCurrentRequest As ThreadTask

    Private mIsRunning As Boolean
    Private mIsConnected As Boolean
    Private mShutdown As Boolean

    ''' <summary>
    ''' Auto-scan flags; each setter mirrors its flag into the matching manual-reset event below so
    ''' the worker can test it without blocking.
    ''' </summary>
    Private mC270AutoScanning As Boolean
    Private mISOAutoScanning As Boolean
    Private mAutoScanning As Boolean

    Private mThread As Thread

    Private mShutdownEvent As ManualResetEvent
    Private mTagWriteEvent As ManualResetEvent

    Private mC270AutoScanEvent As ManualResetEvent
    Private mISOAutoScanEvent As ManualResetEvent
    Private mAutoScanEvent As ManualResetEvent

    ''' <summary>
    ''' Shared between callers and the worker thread, so every access goes through SyncLock on the
    ''' queue itself.
    ''' </summary>
    Private mRequests As Queue(Of ThreadTask)
    ''' <summary>
    ''' Request object the loop reuses to fall back to idle or an auto mode; the same instance is
    ''' enqueued each time, so changing its Task also changes any earlier queued reference to it.
    ''' </summary>
    Private mIdleRequest As ThreadTask

    Private mMonitoredInputs As Byte

    Public Sub New(ByVal IPAddress As String, ByVal Port As Integer, ByVal Name As String)
        Me.New()
        mIPAddress = IPAddress
        mIPPort = Port
        mName = Name
    End Sub

	Public Sub New(ByVal IPAddress As String, ByVal IPPort As Integer, ByVal UserName As String, ByVal Password As String, ByVal Name As String)
        Me.New()
        mIPAddress = IPAddress
        mIPPort = IPPort
        mUserName = UserName
        mPassword = Password
        mName = Name
    End Sub

    ''' <summary>
    ''' Serial-port constructor; DoInitReader connects through mComPort.
    ''' </summary>
    Public Sub New(ByVal ComPort As String, ByVal Name As String)
        Me.New()
        mName = Name
        mComPort = ComPort
    End Sub

    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As PxControl, ByVal TagList As List(Of ULong))
    Public Delegate Sub StatusChangeDelegate(ByVal sender As PxControl, ByVal Status As ReaderTask)
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As PxControl, ByVal ReaderInfo As String)

    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate

    ''' <summary>
    ''' Does nothing while running, because mIsRunning is set before the thread starts. The queue is
    ''' created once and kept across restarts. Each event is recreated from the current flag value,
    ''' so auto-scan settings chosen while stopped take effect on the next run, and old handles are
    ''' closed first.
    ''' </summary>
    Public Sub Start(ByVal StartTask As PxControl.ThreadTask)
        If mIsRunning = False Then
            If mRequests Is Nothing Then mRequests = New Queue(Of ThreadTask)
            EnqueueRequest(StartTask)
            If mShutdownEvent IsNot Nothing Then mShutdownEvent.Close()
            mShutdownEvent = New ManualResetEvent(False)
            If mISOAutoScanEvent IsNot Nothing Then mISOAutoScanEvent.Close()
            mISOAutoScanEvent = New ManualResetEvent(mISOAutoScanning)
            If mC270AutoScanEvent IsNot Nothing Then mC270AutoScanEvent.Close()
            mC270AutoScanEvent = New ManualResetEvent(mC270AutoScanning)
            If mAutoScanEvent IsNot Nothing Then mAutoScanEvent.Close()
            mAutoScanEvent = New ManualResetEvent(mAutoScanning)
            mThread = New Thread(AddressOf ControlThreadMain)
            mThread.Name = My.Resources.ThreadName & mName
            mIsRunning = True
            mThread.Start()
        End If
    End Sub
    Public Sub Start()
        Start(New ThreadTask(ReaderTask.Idle))
    End Sub

    Public Property InputsToMonitor() As Byte
        Get
            Return mMonitoredInputs
        End Get
        Set(ByVal value As Byte)
            mMonitoredInputs = value
            mTagWriteEvent.Set()
        End Set
    End Property

    Public Property IPAddress() As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal value As String)
            mIPAddress = value
        End Set
    End Property

    Public Property IPPort() As Integer
        Get
            Return mIPPort
        End Get
        Set(ByVal value As Integer)
            mIPPort = value
        End Set
    End Property

    Public Property ComPort() As String
        Get
            Return mComPort
        End Get
        Set(ByVal value As String)
            mComPort = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal value As String)
            mUserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property

    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return mIsRunning
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return mIsConnected
        End Get
    End Property

    Public ReadOnly Property CurrentTask() As ReaderTask
        Get
            Return mCurrentRequest.Task
        End Get
    End Property

    Public Property C270AutoScanning() As Boolean
        Get
            Return mC270AutoScanning
        End Get
        Set(ByVal value As Boolean)
            ' Setting the event makes the worker run a C270 inventory on every pass; resetting it
            ' stops that.
            mC270AutoScanning = value
            If mC270AutoScanning = True Then
                mC270AutoScanEvent.Set()
            Else
                mC270AutoScanEvent.Reset()
            End If
        End Set
    End Property

    Public Property ISOAutoScanning() As Boolean
        Get
            Return mISOAutoScanning
        End Get
        Set(ByVal value As Boolean)
            mISOAutoScanning = value
            If mISOAutoScanning = True Then
                mISOAutoScanEvent.Set()
            Else
                mISOAutoScanEvent.Reset()
            End If
        End Set
    End Property

    Public Property AutoScanning() As Boolean
        Get
            Return mAutoScanning
        End Get
        Set(ByVal value As Boolean)
            mAutoScanning = value
            If mAutoScanning Then
                mAutoScanEvent.Set()
            Else
                mAutoScanEvent.Reset()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Worker loop. Each pass either reconnects or runs the enabled auto scans, takes at most one
    ''' queued request, performs the current task, then queues the task the auto-scan flags call
    ''' for. Any exception ends the loop and is reported as Errored, and the cleanup after the Try
    ''' runs in either case.
    ''' </summary>
    Private Sub ControlThreadMain()
        Dim PollMsgSendCounter As Integer = 0
        Dim ResumeRequest As ThreadTask = Nothing
        Try
            While mShutdown = False
                If mIsConnected = False Then
                    ' Remembers the interrupted task so it resumes after reconnecting; an
                    ' Initializing task is not saved, so a failed init never becomes the task to
                    ' resume.
                    If mCurrentRequest.Task <> ReaderTask.Initializing Then ResumeRequest = mCurrentRequest
                    mCurrentRequest = New ThreadTask(ReaderTask.Initializing)
                    ' On failure nothing waits in this branch, so connection attempts repeat back
                    ' to back until one succeeds or shutdown is signalled.
                    DoInitReader()
                    If mIsConnected AndAlso ResumeRequest IsNot Nothing Then mCurrentRequest = ResumeRequest
                Else
                    ' WaitOne(0) only tests the event, so each enabled auto mode runs one scan per
                    ' pass without blocking.
                    If mC270AutoScanEvent.WaitOne(0, False) = True Then
                        DoC270Inventory()
                    End If
                    If mISOAutoScanEvent.WaitOne(0, False) = True Then
                        DoISOInventory()
                    End If
                    If mAutoScanEvent.WaitOne(0, False) = True Then
                        DoAutoScan()
                    End If
                    Dim NextRequest As ThreadTask = Nothing
                    SyncLock mRequests
                        ' Only one request is taken per pass; any others wait for later passes.
                        If mRequests.Count > 0 Then NextRequest = mRequests.Dequeue
                    End SyncLock
                    If NextRequest IsNot Nothing Then
                        mCurrentRequest = NextRequest
                        RaiseEvent StatusChange(Me, mCurrentRequest.Task)
                    End If
                    ' C270AutoInventory and ISOAutoInventory have no case here; their scanning
                    ' comes from the event checks above.
                    Select Case mCurrentRequest.Task
                        Case ReaderTask.C270Inventory
                            DoC270Inventory()
                        Case ReaderTask.ISOInventory
                            DoISOInventory()
                        Case ReaderTask.GetReaderStatus
                            DoLastStatus()
                        Case ReaderTask.SetOutput
                            ' Runs on every pass while this task is current; the fallback below
                            ' queues Idle, so the task is normally replaced on the next pass.
                            mP101.SetIO(mCurrentRequest.OutputState)
                        Case ReaderTask.Idle
                            ' The 250 ms wait serves as both the loop delay and an early exit on
                            ' shutdown.
                            If mShutdownEvent.WaitOne(PollLimiter, False) = True Then Exit While
                            PollMsgSendCounter += 1
                            ' Keep-alive: after 20 idle passes the reader info is polled, and a
                            ' failure marks the reader disconnected so the next pass reconnects.
                            If PollMsgSendCounter >= 20 Then
								If mP101.UpdateReaderInfo = False Then
									RaiseEvent StatusChange(Me, ReaderTask.Errored)
									mIsConnected = False
                                End If
                                PollMsgSendCounter = 0
                            End If
                        Case ReaderTask.AutoScanning
						    'do nothing
                    End Select
                    ' Picks the background task by priority: AutoScanning, then C270, then ISO,
                    ' else Idle, and queues it only when the current task differs. Example: after
                    ' a SetOutput request with no auto flag set, Idle is queued here and becomes
                    ' current on the next pass.
                    If mAutoScanning Then
                        If mCurrentRequest.Task <> ReaderTask.AutoScanning Then
                            mIdleRequest.Task = ReaderTask.AutoScanning
                            EnqueueRequest(mIdleRequest)
                        End If
                    Else
                        If mC270AutoScanning Then
                            If mCurrentRequest.Task <> ReaderTask.C270AutoInventory Then
                                mIdleRequest.Task = ReaderTask.C270AutoInventory
                                EnqueueRequest(mIdleRequest)
                            End If
                        Else
                            If mISOAutoScanning Then
                                If mCurrentRequest.Task <> ReaderTask.ISOAutoInventory Then
                                    mIdleRequest.Task = ReaderTask.ISOAutoInventory
                                    EnqueueRequest(mIdleRequest)
                                End If
                            Else
                                If mCurrentRequest.Task <> ReaderTask.Idle Then
                                    mIdleRequest.Task = ReaderTask.Idle
                                    EnqueueRequest(mIdleRequest)
                                End If
                            End If
                        End If
                    End If
                End If
                'exit the thread loop if we are shutting down
                If mShutdownEvent.WaitOne(0, False) = True Then
                    Exit While
                End If
            End While

        Catch ex As Exception
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            AppLogger.LogMsg(LogLevel.Error, ex.Message)
        End Try
        ' Resets state so Start can launch a fresh thread; mShutdown is cleared so the next run's
        ' loop does not exit at once.
        mIsConnected = False
        mIsRunning = False
        mShutdown = False
        mP101.Disconnect()
        RaiseEvent StatusChange(Me, ReaderTask.Stopped)
    End Sub

    ''' <summary>
    ''' Connects at a fixed 38400 baud, reads identification and firmware, then turns the RF field
    ''' on; the reader counts as connected only if both reader calls succeed.
    ''' </summary>
    Private Sub DoInitReader()
        Dim result As Boolean = False
        Dim Inputs(7) As Boolean
        Dim Outputs(7) As Boolean
        mP101.Connect(mComPort, 38400)
        result = mP101.UpdateReaderInfo
        If result = True Then
            RaiseEvent ReaderInformationChange(Me, mP101.ReaderIdentification & ControlChars.NewLine & mP101.FirmWareVersion)
            result = mP101.TurnRFOn
        End If
        If result = True Then
            mIsConnected = True
        Else
            Dim ErrorCode As Integer
            ErrorCode = mP101.LastStatusCode
        End If
    End Sub

    ''' <summary>
    ''' Runs an ISO inventory and reports the tags; when not connected it still raises RFIDTagsRead,
    ''' with an empty list.
    ''' </summary>
    Private Sub DoAutoScan()
        Dim TagIDList As New List(Of ULong)
        Dim oldData As New List(Of ULong)
        oldData.AddRange(TagIDList)
        If mIsConnected = True Then
            Try
                If mP101.ISOInventory(TagIDList) = False Then
                    If mP101.LastStatusCode <> 0 Then
                        RaiseEvent StatusChange(Me, ReaderTask.Errored)
                        mIsConnected = False
                    End If
                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, ex.Message)
                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                mIsConnected = False
            End Try
            oldData.AddRange(TagIDList)
        End If
        RaiseEvent RFIDTagsRead(Me, oldData)
    End Sub
    ''' <summary>
    ''' A False result counts as a failure only with a nonzero status code. Tags are reported even
    ''' after a failure, with whatever the list holds.
    ''' </summary>
    Private Sub DoC270Inventory()
        Dim tagIDList As New List(Of ULong)
        Try
            If mP101.C270Inventory(tagIDList) = False Then
                If mP101.LastStatusCode <> 0 Then
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    mIsConnected = False
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, ex.Message)
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mIsConnected = False
        End Try
        RaiseEvent RFIDTagsRead(Me, tagIDList)
    End Sub

    ''' <summary>
    ''' Same flow as DoC270Inventory but with the ISO inventory command.
    ''' </summary>
    Private Sub DoISOInventory()
        Dim tagIDList As New List(Of ULong)
        Try
            If mP101.ISOInventory(tagIDList) = False Then
                If mP101.LastStatusCode <> 0 Then
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    mIsConnected = False
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, ex.Message)
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mIsConnected = False
        End Try

        RaiseEvent RFIDTagsRead(Me, tagIDList)
    End Sub

    ''' <summary>
    ''' Refreshes reader info and reports identification and firmware joined by a newline; a failure
    ''' drops the connection for the loop to re-establish.
    ''' </summary>
    Private Sub DoLastStatus()
        Dim inputs(7) As Boolean
        Dim outputs(7) As Boolean
        If mP101.UpdateReaderInfo = False Then
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mIsConnected = False
        Else
            RaiseEvent ReaderInformationChange(Me, mP101.ReaderIdentification & ControlChars.NewLine & mP101.FirmWareVersion)
        End If
    End Sub

    ''' <summary>
    ''' Signals shutdown without waiting. Only AutoScanning is cleared, so the C270 and ISO flags
    ''' carry over as initial event states on the next Start.
    ''' </summary>
    Public Sub [Stop]()
        If mIsRunning = True Then
            AutoScanning = False
            mShutdown = True
            mShutdownEvent.Set()
        End If
    End Sub

    'stop the background thread and wait for it to complete
    Public Sub StopWithWait()
        If mIsRunning Then
            AutoScanning = False
            ISOAutoScanning = False
            C270AutoScanning = False
            mShutdown = True
            mShutdownEvent.Set()
            ' Blocks until the worker has done its cleanup and raised Stopped; calling this from
            ' the worker thread or from one of its event handlers would make Join wait on itself.
            mThread.Join()
        End If
    End Sub


    ''' <summary>
    ''' Requests are accepted only once Start has created the queue, and are dropped before that.
    ''' Queued tasks survive a stop and run after the next Start.
    ''' </summary>
    Public Sub StartTask(ByVal Task As ThreadTask)
        If mRequests IsNot Nothing Then
            EnqueueRequest(Task)
        End If
    End Sub

    Private Sub EnqueueRequest(ByVal Task As ThreadTask)
        SyncLock mRequests
            mRequests.Enqueue(Task)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queued as a SetOutput task; the worker passes OutputState to SetIO.
    ''' </summary>
    Public Sub SetOutput(ByVal OutputState As Boolean)

		Dim Task As ThreadTask
		Task = New PxControl.ThreadTask(PxControl.ReaderTask.SetOutput)
		Task.OutputState = OutputState
        StartTask(Task)

    End Sub


    'detect reader status - connect, get status and disconnect
    Public Shared Function DetectReader(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 115200) As Boolean

        ' Uses its own temporary reader object, independent of any running instance, so a port can
        ' be probed before a controller is set up. Any exception counts as not detected, and
        ' Finally always disconnects.
        Dim detected As Boolean = False
        'Create com object instance
        Dim newPx As New RFID.DalmeLix.Px.PxComm

        'connect to the com port
        Try
            newPx.Connect(ComPort, BaudRate)
            If newPx.IsConnected Then
                'request reader information
                If newPx.UpdateReaderInfo Then
                    detected = True
                Else
                    detected = False
                End If
            Else
                detected = False
            End If

        Catch ex As Exception
            detected = False
        Finally
            'disconnect
            newPx.Disconnect()
            newPx = Nothing
        End Try

        'return result
        Return detected

    End Function
End Class
