Imports System.Threading
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.DalmeLix.L400

''' <summary>
''' Class that continuously performs RFID operations
''' </summary>
''' <remarks></remarks>
Partial Public Class L400Control
    Inherits ThreadManager

    ''' <summary>
    ''' Polling interval between tag event checks in scan mode
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TAGPOLLINTERVAL As Integer = 250

    ''' <summary>
    ''' Name of the thread
    ''' </summary>
    ''' <remarks></remarks>
    Private Const THREADNAME As String = "L400 Control"

    ''' <summary>
    ''' Maximum thread wait time between checks for shutdown (10 seconds)
    ''' </summary>
    ''' <remarks></remarks>
    Private Const MAXWAITTIME As Integer = 10000

    ''' <summary>
    ''' Sleep interval (60 seconds)
    ''' </summary>
    ''' <remarks></remarks>
    Private Const STATUSPOLLINTERVAL As Integer = 60000

    ''' <summary>
    ''' Interval to sleep before retrying a failed connection/command
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SLEEPONERRORINTERVAL As Integer = 10000

    ''' <summary>
    ''' Delegate for new RFID scans becoming available
    ''' </summary>
    ''' <param name="sender">Reference to this class</param>
    ''' <param name="TagList">List of available RFIDs</param>
    ''' <remarks></remarks>
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As L400Control, ByVal TagList As List(Of TagEvent))

    ''' <summary>
    ''' Delegates to call upon new RFID scans becoming available
    ''' </summary>
    ''' <remarks></remarks>
    Public Event RFIDTagsRead As RFIDTagsReadDelegate

    ''' <summary>
    ''' Delegate for when the RFID reader changes modes
    ''' </summary>
    ''' <param name="sender">Reference to this class</param>
    ''' <param name="Status">Current state of reader</param>
    ''' <remarks></remarks>
    Public Delegate Sub StatusChangeDelegate(ByVal sender As L400Control, ByVal Status As ReaderTask)

    ''' <summary>
    ''' Delegate to call when the RFID reader changes modes
    ''' </summary>
    ''' <remarks></remarks>
    Public Event StatusChange As StatusChangeDelegate

    ''' <summary>
    ''' Delegate for when the RFID reader firmware object containing status information changes
    ''' </summary>
    ''' <param name="sender">Self reference</param>
    ''' <param name="ReaderInfo">Reader status object</param>
    ''' <remarks></remarks>
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As L400Control, ByVal ReaderInfo As SystemInformation)

    ''' <summary>
    ''' Delegate to call when the RFID reader firmware object containing status information changes
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate

    ''' <summary>
    ''' Commands that can be entered into the queue
    ''' <para>This determines what the control thread does when it is otherwise idle</para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ControlCommands As Integer
        AutoScanStart
        AutoScanStop
        EventPoll
        GetReaderStatus
    End Enum

    ''' <summary>
    ''' Class that gets passed to the control thread to buffer values
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ThreadTask
        ''' <summary>
        ''' Task
        ''' </summary>
        ''' <remarks></remarks>
        Public Task As ReaderTask = ReaderTask.Idle

        ''' <summary>
        ''' Incoming parameter value
        ''' </summary>
        ''' <remarks></remarks>
        Public DataToWrite() As Byte

        ''' <summary>
        ''' Incoming option flag
        ''' </summary>
        ''' <remarks></remarks>
        Public WriteOptionFlag As Boolean

        ''' <summary>
        ''' Incoming ID byte or bytes
        ''' </summary>
        ''' <remarks></remarks>
        Public UID() As Byte = Nothing

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Constructor for setting the task
        ''' </summary>
        ''' <param name="Task">Task</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Task As ReaderTask)
            Me.Task = Task
        End Sub
    End Class

    ''' <summary>
    ''' Interval to wait between reader status polls
    ''' </summary>
    ''' <remarks></remarks>
    Private mnSleepInterval As Integer

    ''' <summary>
    ''' Current task stored for caller querying
    ''' </summary>
    ''' <remarks></remarks>
    Private mCfgTask As ThreadTask

    ''' <summary>
    ''' Queue for passing requests to the control thread
    ''' </summary>
    ''' <remarks></remarks>
    Private mtqCmdQueue As BlockingQueue(Of ControlCommands)

    ''' <summary>
    ''' Indicates when we're connected to the reader
    ''' </summary>
    ''' <remarks></remarks>
    Private mbConnected As Boolean

    ''' <summary>
    ''' Indicates if we're automatically scanning
    ''' </summary>
    ''' <remarks></remarks>
    Private mbAutoScan As Boolean

    ''' <summary>
    ''' Control thread control
    ''' </summary>
    ''' <remarks></remarks>
    Private mthdControl As System.Threading.Thread

    ''' <summary>
    ''' Pauses the control thread when the reader is inactive
    ''' </summary>
    ''' <remarks></remarks>
    Private mrstEvtBlock As ManualResetEvent

    ''' <summary>
    ''' Signal event to pause the reader for external command access
    ''' </summary>
    ''' <remarks></remarks>
    Private mrstIdle As ManualResetEvent

    ''' <summary>
    ''' Task queue
    ''' </summary>
    ''' <remarks></remarks>
    Private mqueueTaskList As Queue(Of ThreadTask)

    ''' <summary>
    ''' Current task pending
    ''' </summary>
    ''' <remarks></remarks>
    Private mTaskPending As ThreadTask

    ''' <summary>
    ''' L400 communications object
    ''' </summary>
    ''' <remarks></remarks>
    Private mRFID As L400Comm

    ''' <summary>
    ''' Reader IP address
    ''' </summary>
    ''' <remarks></remarks>
    Private mstrIPAddress As String

    ''' <summary>
    ''' Error code
    ''' </summary>
    ''' <remarks></remarks>
    Private mnErrCode As Integer

    ''' <summary>
    ''' RF Configuration
    ''' </summary>
    ''' <remarks></remarks>
    Private mcfgRFConfig As RFConfiguration

    ''' <summary>
    ''' Multiplexer patterns
    ''' </summary>
    ''' <remarks></remarks>
    Private mcfgPatterns() As MuxPattern

    ''' <summary>
    ''' Error message
    ''' </summary>
    ''' <remarks></remarks>
    Private mstrErrMsg As String

    ''' <summary>
    ''' Reader error code
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property LastErrorCode() As Integer
        Get
            ' Set when the timed status check in ThreadMain fails. The tag poll and
            ' GetReaderStatus failures here do not update it.
            Return mnErrCode
        End Get
    End Property

    ''' <summary>
    ''' Reader error message
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property LastErrorMessage() As String
        Get
            Return mstrErrMsg
        End Get
    End Property

    ''' <summary>
    ''' TRUE if we're connected to a functional reader
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property IsConnected() As Boolean
        Get
            Return mbConnected
        End Get
    End Property

    Readonly Property CurrentTask() As ReaderTask
        Get
            Return mCfgTask.Task
        End Get
    End Property

    ''' <summary>
    ''' Automatic scanning state
    ''' </summary>
    ''' <remarks>Allows the thread to auto-scan for new tags</remarks>
    Property AutoScanning() As Boolean
        Get
            Return mbAutoScan
        End Get
        Set(ByVal value As Boolean)
            ' The setter only queues a command, and mbAutoScan changes later on the control
            ' thread. Reading AutoScanning straight after setting it can still return the old
            ' value, and a failed start or stop leaves it unchanged.
            If value Then
                mtqCmdQueue.Enqueue(ControlCommands.AutoScanStart)
            Else
                mtqCmdQueue.Enqueue(ControlCommands.AutoScanStop)
            End If
       End Set
    End Property

    ''' <summary>
    ''' Returns the name of the thread
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return THREADNAME
        End Get
    End Property

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal IPAddress As String)
        Me.New()
        mstrIPAddress = IPAddress
    End Sub

    ''' <summary>
    ''' Constructor with configuration
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal IPAddress As String, ByVal RFConfig As RFConfiguration)
        Me.New(IPAddress)
        ' The configuration is copied here, so later changes to the caller's object have no
        ' effect.
        mcfgRFConfig = New RFConfiguration(RFConfig)
    End Sub

    ''' <summary>
    ''' Constructor with multiplexing
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal IPAddress As String, ByVal MuxPattern() As MuxPattern)
        Me.New(IPAddress)
        ' The array is stored as given, not copied. Changes to it or to its patterns are picked up
        ' at the next InitializeReader.
        mcfgPatterns = MuxPattern
    End Sub

    ''' <summary>
    ''' RF configuration get/set
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RFConfig() As RFConfiguration
        Get
            Return mcfgRFConfig
        End Get
        Set(ByVal value As RFConfiguration)
            ' The setter stores the reference without copying. The value is sent to the reader
            ' only in InitializeReader, so a change takes effect after the next reconnection.
            mcfgRFConfig = value
        End Set
    End Property

    ''' <summary>
    ''' Reader IP address
    ''' </summary>
    ''' <remarks></remarks>
    Property IPAddress() As String
        Set(ByVal value As String)
            ' Changing the address clears mbConnected, so the control thread reconnects to the new
            ' address on its next pass. Assigning the same address keeps the current connection.
            If value <> mstrIPAddress Then
                mstrIPAddress = value
                mbConnected = False
            End If
        End Set
        Get
            Return mstrIPAddress
        End Get
    End Property

    ''' <summary>
    ''' Processes a queued control command
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessCommand(ByVal Cmd As ControlCommands)

        ' WaitOne(0) tests the shutdown signal without blocking. Once the signal is set, queued
        ' commands are dropped without being executed.
        If Not ShutdownEvent.WaitOne(0) Then
            Select Case Cmd

            Case ControlCommands.AutoScanStart
                ' AutoScanStart is ignored while mbAutoScan is already True. The RF field goes on
                ' before reading starts. If either step fails, the command is dropped with
                ' mbAutoScan still False, so a later AutoScanStart tries again.
                If Not mbAutoScan Then
                    'Turn on the RF field
                    If Not mRFID.TurnRFOn() Then
                        Exit Sub
                    End If

                    'Start auto-scanning
                    If Not mRFID.ReadStart() Then
                        Exit Sub
                    End If

                    mbAutoScan = True
                    RaiseEvent StatusChange(Me, ReaderTask.AutoInventory)
                    ' The block is set last, so ThreadMain's fast polling starts only after the
                    ' reader accepted both steps.
                    mrstEvtBlock.Set()
                End If

            Case ControlCommands.AutoScanStop
                ' The block is reset first and unconditionally, so the loop falls back to its slow
                ' wait even if ReadStop or TurnRFOff then fails. In that case mbAutoScan stays
                ' True and ThreadMain keeps polling tags on every pass.
                mrstEvtBlock.Reset()

                If mbAutoScan Then
                    'Stop auto-scanning
                    If Not mRFID.ReadStop() Then
                        Exit Sub
                    End If

                    'Turn off the RF field
                    If Not mRFID.TurnRFOff() Then
                        Exit Sub
                    End If

                    mbAutoScan = False
                    RaiseEvent StatusChange(Me, ReaderTask.Idle)
                End If

            Case ControlCommands.EventPoll
                PollTagEvents()

            Case ControlCommands.GetReaderStatus
                GetReaderStatus()

            End Select
        End If
    End Sub

    Protected Overrides Sub ThreadMain()

        If Not ShutdownEvent.WaitOne(0) Then
            Dim bShutdown As Boolean

            'Prime the event loop handles
            Dim loopHdl(2) As WaitHandle
            loopHdl(0) = ShutdownEvent
            loopHdl(1) = mtqCmdQueue.WaitDequeue()
            loopHdl(2) = mrstEvtBlock

            bShutdown = False
            Do
                Try
                    If Not mbConnected Then
                        'Connect to the reader
                        InitializeReader()
                    Else
                        ' Queued commands are acted on only while connected. Requests made while
                        ' the reader is being initialized stay queued until a later pass finds
                        ' mbConnected True. The whole queue is drained in FIFO order before the
                        ' tag poll.
                        Do While (Not mtqCmdQueue.IsEmpty)
                            'Process all of the queued up events
                            ProcessCommand(mtqCmdQueue.Dequeue())
                        Loop

                        ' Tag polling is driven by mbAutoScan, not by mrstEvtBlock. The block only
                        ' decides how long the wait below lasts.
                        If mbAutoScan Then
                            'On a timed poll, poll for events
                            PollTagEvents()
                        End If
                    End If

                    'Wait for commands or an exit request
                    If ShutdownEvent.WaitOne(100, False) Then
                        ' A shutdown request stops the scan here before leaving the loop. The
                        ' results of ReadStop and TurnRFOff are not checked, because the reader is
                        ' disconnected afterwards regardless.
                        If mbAutoScan Then
                            mrstEvtBlock.Reset()
                            Me.mRFID.ReadStop()
                            Me.mRFID.TurnRFOff()
                        End If

                        bShutdown = True
                    Else
                        ' While auto-scanning, mrstEvtBlock stays set, so WaitAny returns at once.
                        ' Each pass is then paced by the 100 ms shutdown wait above, which gives
                        ' about ten tag polls a second. When the block is reset, the pass waits up
                        ' to mnSleepInterval for a command or a shutdown. Only a timeout runs the
                        ' status check below.
                        If WaitHandle.WaitAny(loopHdl, mnSleepInterval, False) = WaitHandle.WaitTimeout Then
                            'On a timed poll, get the system status
                            Dim oSysInfo As SystemInformation = Nothing
                            If Not mRFID.SystemGetInformation(oSysInfo) Then
                                mnErrCode = mRFID.LastStatusCode
                                mstrErrMsg = mRFID.LastStatusMessage
                                RaiseEvent StatusChange(Me, ReaderTask.Errored)
                                ' Clearing mbConnected makes the next pass call InitializeReader,
                                ' which drops the old link and rebuilds the whole configuration.
                                mbConnected = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An exception does not end the loop or clear mbConnected, so the next pass
                    ' carries on with the same connection state.
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    AppLogger.LogMsg(LogLevel.Critical, "L400 Control Thread Aborted: {0}", ex.Message())
                End Try
            Loop Until bShutdown

            'Mark disconnected
            mbConnected = False

            'Shutdown and disconnect everything
            Dim bStat As Boolean = False

            'Stop reading if we're activelty reading
            If Me.mRFID.ReadIsReading(bStat) Then
                If bStat Then
                    Me.mRFID.ReadStop()
                    Me.mRFID.TurnRFOff()
                End If
            Else
                ' If the reading state cannot be queried, the RF field is still checked and turned
                ' off on its own before disconnecting.
                If Me.mRFID.RFIsOn(bStat) Then
                    If bStat Then
                        Me.mRFID.TurnRFOff()
                    End If
                End If
            End If

            'Disconnect from the reader
            Me.mRFID.Disconnect()

            'Notify that we're no longer connected
            RaiseEvent StatusChange(Me, ReaderTask.Stopped)
        End If
    End Sub

    ''' <summary>
    ''' Connects to the reader and configures it for automatic scanning
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeReader()

        If Not ShutdownEvent.WaitOne(0) Then
            Dim bStat As Boolean
            Dim eMode As LCDMode

            ' Each setup step runs only if every step before it succeeded. After the first failure
            ' the rest are skipped and mbConnected stays False.
            Dim bSucceed As Boolean = False

            RaiseEvent StatusChange(Me, ReaderTask.Initializing)

            'If we are already connected to the reader (but not in a working state), then disconnect so we can rebuild
            If Me.mRFID.IsConnected Then
                ' A link left open from a failed session is closed, so the connection and
                ' configuration are rebuilt from scratch.
                Me.mRFID.Disconnect()
            End If

            'For now, we always connect by TCP/IP
            Me.mRFID.ConnectEthernet(mstrIPAddress, 4000)
            bStat = Me.mRFID.IsConnected()

            'Attempt to get system information
            If Me.mRFID.SystemGetInformation() Then
                'Update state
                RaiseEvent ReaderInformationChange(Me, mRFID.ReaderSystemInformation)
                bSucceed = True
            End If

            'Scroll the LCD if we can
            If bSucceed Then
                bSucceed = Me.mRFID.LCDGetMode(eMode)
            End If

            ' The LCD steps are skipped when the display is already in UserMessage mode. A failure
            ' of LCDGetMode or of any LCD write still clears bSucceed and fails the whole
            ' initialization.
            If bSucceed And (eMode <> LCDMode.UserMessage) Then
                If bSucceed Then
                    bSucceed = Me.mRFID.LCDSetMode(LCDMode.UserMessage)
                End If

                If bSucceed Then
                    bSucceed = Me.mRFID.LCDDisplayMessage(LCDLine.FirstLine, "Initializing")
                End If

                If bSucceed Then
                    bSucceed = Me.mRFID.LCDDisplayMessage(LCDLine.SecondLine, "API ready")
                End If
            End If

            'Stop reading if we're activelty reading
            Dim bIsReading As Boolean = False
            Dim eModeMasks As ReadModeMask = ReadModeMask.None

            ' Any scan still running from an earlier session is stopped, so the reader is not
            ' reading while patterns and parameters are changed. Auto-scan ends with it, so a later
            ' AutoScanStart starts it again.
            mbAutoScan = False
            mrstEvtBlock.Reset()
            If bSucceed Then
                bSucceed = Me.mRFID.ReadIsReading(bIsReading)
            End If

            If bSucceed Then
                If bIsReading Then
                    bSucceed = Me.mRFID.ReadStop()
                End If
            End If

            'Turn off the RF field
            If bSucceed Then
                ' The TurnRFOff result is ignored, so failing to turn the field off does not stop
                ' initialization.
                Me.mRFID.TurnRFOff()
            End If

            'Clear out existing patterns
            If bSucceed Then
                ' Clearing first keeps a reconnect from adding the same multiplexer patterns a
                ' second time.
                bSucceed = Me.mRFID.MuxClearPatterns()
            End If

            'Set the RF configuration
            If bSucceed And (mcfgRFConfig IsNot Nothing) Then
                ' With no RF configuration set, this step is skipped and the reader keeps whatever
                ' RF settings it already has.
                bSucceed = Me.mRFID.RFSetConfig(mcfgRFConfig)
            End If

            If bSucceed And (mcfgPatterns IsNot Nothing) Then
                For Each cfgPattern As MuxPattern In mcfgPatterns
                    bSucceed = Me.mRFID.MuxAddPattern(cfgPattern)
                    If Not bSucceed Then
                        Exit For
                    End If
                Next

                ' The Multiplexer mode bit is set whenever a pattern array exists, even an empty
                ' one that adds no patterns.
                eModeMasks = eModeMasks Or ReadModeMask.Multiplexer
            End If

            'Set the tag event mask for all events
            If bSucceed Then
                bSucceed = Me.mRFID.EventSetMask(RenleTro.RFID.DalmeLix.L400.TagEventMask.TagNew)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.ReadSetModeMask(eModeMasks)
            End If

            ' Tag parameters are sent one at a time in this fixed order. The first one rejected
            ' stops the rest, and initialization fails.
            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C370, 2, 1)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C370, 3, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C370, 0, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C370, 1, 6)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 10, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 8, 65535)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 6, 4)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 7, 28)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 9, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 4, 1)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 3, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 0, 1)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 1, 1)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.ISO15693, 11, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C270, 3, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C270, 0, 1)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C270, 2, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C270, 4, 0)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C270, 5, 2)
            End If

            If bSucceed Then
                bSucceed = Me.mRFID.TagSetParam(TagType.C270, 1, 16)
            End If

            If bSucceed Then
                'Connected to the reader!
                mbConnected = True
                RaiseEvent StatusChange(Me, ReaderTask.Idle)
            Else
                'If this was a bad error, the shutdown
                If mRFID.LastStatusCode < 0 Then
                    ' A negative status code calls Shutdown and reports Errored. Any other failure
                    ' leaves mbConnected False, so ThreadMain retries on its next pass.
                    Shutdown()
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls the reader for new tag events
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PollTagEvents()

        If ShutdownEvent.WaitOne(0) Then Exit Sub

        'Get the current events
        Dim LstTags As New List(Of RenleTro.RFID.DalmeLix.L400.TagEvent)

        Try
            'Check the read for "empty" errors
            'Since I don't know if these will occur after the first scan, specifically ignore them
            Dim bBufferEmpty As Boolean
            If Not Me.mRFID.EventsPoll(LstTags, bBufferEmpty) Then
                ' A failed poll with status code 0 is treated as no events rather than as an
                ' error.
                If CInt(Me.mRFID.LastStatusCode) <> 0 Then
                    RaiseEvent StatusChange(Me, ReaderTask.Errored)
                    mbConnected = False
                End If
            End If
        Catch ex As Exception
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mbConnected = False
            AppLogger.LogMsg(LogLevel.Critical, "Tag polling failed: {0}", ex.Message)
        End Try

        ' RFIDTagsRead is raised after every poll, even when the poll failed or found nothing, so
        ' handlers must accept an empty list.
        RaiseEvent RFIDTagsRead(Me, LstTags)
    End Sub

    ''' <summary>
    ''' Polls for the system status
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetReaderStatus()

        ' Failure only marks the link lost, and ThreadMain then reinitializes on its next pass.
        ' LastErrorCode and LastErrorMessage are not updated here.
        If Not mRFID.SystemGetInformation() Then
            RaiseEvent StatusChange(Me, ReaderTask.Errored)
            mbConnected = False
        Else
            'Update state
            RaiseEvent ReaderInformationChange(Me, mRFID.ReaderSystemInformation)
        End If
    End Sub

    ''' <summary>
    ''' Enumerates the possible reader tasts
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ReaderTask As Byte
        ''' <summary>
        ''' No task running
        ''' </summary>
        ''' <remarks></remarks>
        Idle = 0

        ''' <summary>
        ''' Reader is initializing
        ''' </summary>
        ''' <remarks></remarks>
        Initializing = 1

        ''' <summary>
        ''' Reader is auto-scanning for tags
        ''' </summary>
        ''' <remarks></remarks>
        AutoInventory = 4

        ''' <summary>
        ''' Reader is writing tag data
        ''' </summary>
        ''' <remarks></remarks>
        WriteTagData = 5

        ''' <summary>
        ''' Performs an ICode1 auto-inventory
        ''' </summary>
        ''' <remarks></remarks>
        ICode1AutoInventory = 6

        ''' <summary>
        ''' Gets the system status
        ''' </summary>
        ''' <remarks></remarks>
        GetReaderStatus = 8

        ''' <summary>
        ''' Reader task has stopped entirely
        ''' </summary>
        ''' <remarks>Reader has shutdown gracefully</remarks>
        Stopped = 254

        ''' <summary>
        ''' An error has occurred; reader task returns to IDLE
        ''' </summary>
        ''' <remarks></remarks>
        Errored = 255
    End Enum

    ''' <summary>
    ''' Attempts to detect and initialize the reader
    ''' </summary>
    ''' <param name="ComPort">COM port of the reader</param>
    ''' <param name="BaudRate">Baud rate to connect to</param>
    ''' <returns>True if the reader responds through the specified CC and baud rate, false if not</returns>
    ''' <remarks></remarks>
    Public Shared Function DetectReader(ByVal ComPort As String, Optional ByVal BaudRate As Integer = 115200) As Boolean
        Dim bRC As Boolean = False
        ' A separate L400Comm over a serial port is used, independent of any instance's Ethernet
        ' link. A reader counts as present only if it answers SystemGetInformation, and any
        ' exception yields False.
        Dim objComm As New L400Comm

        Try
            'Attempt to connect; if we can't get a response, get the heck off the line
            objComm.ConnectSerial(ComPort, BaudRate)

            If objComm.IsConnected Then
                If objComm.SystemGetInformation() Then
                    bRC = True
                Else
                    bRC = False
                End If
            Else
                bRC = False
            End If

            objComm.Disconnect()
            objComm = Nothing
        Catch ex As Exception
            'If we failed, then we're gone
            bRC = False

            ' Close the com port so it stays useable for later attempts.
            If objComm IsNot Nothing Then
                Try
                    objComm.Disconnect()
                Catch
                End Try
            End If
        End Try

        Return bRC
    End Function
End Class

''' <summary>
''' Implements an RFID tag class
''' </summary>
''' <remarks></remarks>
Public Class TagEvent
    ''' <summary>
    ''' Event type
    ''' </summary>
    ''' <remarks></remarks>
    Private mTagEvt As TagEventType

    ''' <summary>
    ''' Timestamp
    ''' </summary>
    ''' <remarks></remarks>
    Private mnTimeStamp As ULong

    ''' <summary>
    ''' Channel of interest
    ''' </summary>
    ''' <remarks></remarks>
    Private mnChannel As Byte

    ''' <summary>
    ''' Tag type of interest
    ''' </summary>
    ''' <remarks></remarks>
    Private mTagType As TagType

    ''' <summary>
    ''' Signal level + foreign tag flag
    ''' </summary>
    ''' <remarks></remarks>
    Private mnTagSignal As Byte

    ''' <summary>
    ''' Tag info
    ''' </summary>
    ''' <remarks></remarks>
    Private mnTagInfo As UShort

    ''' <summary>
    ''' Raw tag data received
    ''' </summary>
    ''' <remarks></remarks>
    Private mraTagData() As Byte

    ''' <summary>
    ''' The type of tag event
    ''' </summary>
    ''' <remarks></remarks>
    Property EventType() As TagEventType
        Get
            Return mTagEvt
        End Get
        Set(ByVal value As TagEventType)
            mTagEvt = value
        End Set
    End Property

    ''' <summary>
    ''' Actual timestamp value of the tag read (milliseconds from 1/1/1980)
    ''' </summary>
    ''' <remarks></remarks>
    Property TimeStamp() As ULong
        Get
            Return mnTimeStamp
        End Get
        Set(ByVal value As ULong)
            mnTimeStamp = value
        End Set
    End Property

    ''' <summary>
    '''  The time that the tag was read on the L400, in UTC
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    ReadOnly Property TimeStampAsDate() As DateTime
        Get
            ' New DateTime(1980, 1, 1) has DateTimeKind.Unspecified. The ULong milliseconds are
            ' added as a Double, so for example 86,400,000 gives one day after the base. A count
            ' that passes DateTime.MaxValue throws ArgumentOutOfRangeException.
            Dim tsCreation As New DateTime(1980, 1, 1)
            Return tsCreation.AddMilliseconds(mnTimeStamp)
        End Get
    End Property

    ''' <summary>
    ''' The channel that the tag resides on
    ''' </summary>
    ''' <remarks></remarks>
    Property Channel() As Byte
        Get
            Return mnChannel
        End Get
        Set(ByVal value As Byte)
            mnChannel = value
        End Set
    End Property

    ''' <summary>
    ''' Tag type, see the Tags table for details
    ''' </summary>
    ''' <remarks></remarks>
    Property TagType() As TagType
        Get
            Return mTagType
        End Get
        Set(ByVal value As TagType)
            mTagType = value
        End Set
    End Property

    ''' <summary>
    ''' Tag signal strength scaled from 0 to 100%
    ''' </summary>
    ''' <remarks></remarks>
    Property TagSignal() As Byte
        Get
            Return mnTagSignal
        End Get
        Set(ByVal value As Byte)
            mnTagSignal = value
        End Set
    End Property

    ''' <summary>
    ''' Tag signal represented as a percentage
    ''' </summary>
    ''' <value></value>
    ''' <remarks>This is the format intended for display and should be treated as a String</remarks>
    ReadOnly Property TagSignalAsPercentage() As String
        Get
            ' The / operator divides as Double, so a raw 75 gives 0.75. The decimal separator
            ' follows the current culture.
            Return (Me.mnTagSignal / 100).ToString("0.00")
        End Get
    End Property

    ''' <summary>
    ''' Tag info
    ''' </summary>
    ''' <remarks></remarks>
    Property TagInfo() As UShort
        Get
            Return Me.mnTagInfo
        End Get
        Set(ByVal value As UShort)
            Me.mnTagInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Raw tag data
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property TagData() As Byte()
        Get
            ' Returns the stored array itself, so changes made through it alter this event.
            Return mraTagData
        End Get
    End Property

    ''' <summary>
    ''' ToString override
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ToString() As String
        Return DecodeTagId()
    End Function

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Value-type constructor
    ''' </summary>
    ''' <param name="Value">Value to clone</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Value As TagEvent)
        ' The source must have tag data set, since SetTagData copies it and fails on Nothing.
        Me.mnChannel = Value.Channel
        Me.mnTimeStamp = Value.TimeStamp
        Me.mTagEvt = Value.EventType
        Me.mTagType = Value.TagType
        Me.mnTagInfo = Value.TagInfo
        Me.mnTagSignal = Value.TagSignal

        'Set the tag data
        SetTagData(Value.TagData)
    End Sub

    ''' <summary>
    ''' Populates TagData
    ''' </summary>
    ''' <param name="TagData">TagData</param>
    ''' <remarks></remarks>
    Public Sub GetTagData(ByRef TagData() As Byte)
        ReDim TagData(mraTagData.Length - 1)
        Array.Copy(mraTagData, TagData, mraTagData.Length)
    End Sub

    ''' <summary>
    ''' Copies a byte array into this object
    ''' </summary>
    ''' <param name="TagData">Tag data</param>
    ''' <remarks></remarks>
    Public Sub SetTagData(ByVal TagData As Byte())
        ' The data is copied, so the caller may reuse its array. A zero-length array gives empty
        ' tag data, and Nothing throws.
        ReDim mraTagData(TagData.Length - 1)
        Array.Copy(TagData, mraTagData, TagData.Length)
    End Sub

    ''' <summary>
    ''' ToString calls this, so it fails on short data in the same way. Tag types other than
    ''' ISO15693 and C270 give an empty string.
    ''' </summary>
    Public Function DecodeTagId() As String

        Dim sTagId As String = ""

        Select Case mTagType
            Case TagType.ISO15693, TagType.C270
                ' Only the first 8 bytes are used. ISO15693 or C270 data shorter than 8 bytes
                ' throws IndexOutOfRangeException.
                For nIdx As Integer = 0 To 7
                    sTagId += mraTagData(nIdx).ToString("X2")
                Next

        End Select

        Return sTagId

    End Function

    Public Function DecodeTagData() As String

        Dim sTagData As String = ""

        Select Case mTagType
            Case TagType.C370
                ' C370 text starts after the first 8 bytes. Exactly 8 bytes gives an empty string,
                ' and fewer throws. Bytes above 127 decode as question marks under ASCII.
                sTagData = System.Text.Encoding.ASCII.GetString(mraTagData, 8, mraTagData.Length - 8)

        End Select

        Return sTagData

    End Function


End Class

''' <summary>
''' System status information as reported by the L400
''' </summary>
''' <remarks></remarks>
Public Class SystemInformation
    Public HardwareReference As String
    Public HardwareVersion As String
    Public FirmwareReference As String
    Public FirmwareVersion As String
    Public ReaderName As String
    Public ReaderDescription As String
    Public ReaderLocation As String
    Public ContactEmailAddress As String
    Public ReaderUptimeSeconds As UInt32

    ReadOnly Property ReaderUptime() As TimeSpan
        Get
            ' For example, 3600 seconds gives a one-hour TimeSpan.
            Return TimeSpan.FromSeconds(ReaderUptimeSeconds)
        End Get
    End Property

    '''<summary>Constructor</summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Extracts a SystemInfo object out of an L400Response object
    ''' </summary>
    ''' <param name="Response">Response to parse</param>
    ''' <returns>SystemInfo object, or Nothing on error</returns>
    ''' <remarks></remarks>
    Friend Shared Function TryParse(ByVal Response As L400Response) As SystemInformation
        Try
            Return Parse(Response)
        Catch ex As Exception
            'Swallow exceptions
        End Try
        ' Any parse exception ends here, so callers must check for Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Extracts a SystemInfo object out of an L400Response object
    ''' </summary>
    ''' <param name="Response">Response to parse</param>
    ''' <returns>SystemInfo object</returns>
    ''' <remarks>Throws on error</remarks>
    Friend Shared Function Parse(ByVal Response As L400Response) As SystemInformation
        Dim sysInfo As New SystemInformation
        ' Every field is read through the one nOffset in the order listed below, so the calls must
        ' stay in reply order.
        Dim nOffset As Integer = 0

        'Reply data is:
        'HW Ref:len(1 bytes), HW Ref Data:up to 251 bytes
        'HW Version: 8 bytes
        'FW Ref:len(1 bytes), FW Ref Data: up to 251 bytes
        'FW Version: 8 bytes
        'Reader name: len(1 byte), Reader Name data: up to 251 bytes
        'Reader Desc: len(1 byte), Reader Desc data: up to 251 bytes
        'Reader Loc: len(1 byte), Reader Loc data: up to 251 bytes
        'Contact email: len(1 byte), Contact Email data: Up to 251 bytes
        'Reader uptime: 4 bytes

        sysInfo.HardwareReference = Response.ParseString(nOffset)
        sysInfo.HardwareVersion = Response.ParseVersionShort(nOffset).AsString("", "")
        sysInfo.FirmwareReference = Response.ParseString(nOffset)
        sysInfo.FirmwareVersion = Response.ParseVersionLong(nOffset).AsString("", "")
        sysInfo.ReaderName = Response.ParseString(nOffset)
        sysInfo.ReaderDescription = Response.ParseString(nOffset)
        sysInfo.ReaderLocation = Response.ParseString(nOffset)
        sysInfo.ContactEmailAddress = Response.ParseString(nOffset)
        sysInfo.ReaderUptimeSeconds = Response.ParseUInt32(nOffset)

        Return sysInfo
    End Function

End Class

''' <summary>
''' RF configuration for the L400 reader
''' </summary>
''' <remarks></remarks>
Public Class RFConfiguration
    ''' <summary> Sets or gets the current tag type configuration in progress. This value
    ''' should always be set to an OR of the Tags bytes. Only one tag type
    ''' can be configured at a time.</summary>
    Public RFTagType As TagType

    ''' <summary> Sets or gets the current channels to be configured under the * specified
    ''' tag type. This value should always be set to an OR of the Channels
    ''' bytes. Note that if the current </summary>
    Public EmitChannelMask As UInt32

    ''' <summary> Receive channels Sets or gets  to be activated. Note that if the RF power is on, 
    ''' and that the you exit this mode w/o reconfiguring the RF power emitter, the RF power emitter will reestablish the previous tag type and channels. 
    ''' This value should always be set to an OR of the Channels
    ''' bytes</summary>
    Public RcvChannelMask As UInt32

    ''' <summary>When RF power is on, this sets or gets the RF power value for transmission. 
    ''' This parameter specifies the output power in milliwatts from a 
    ''' minimum of 50 to a maximum of 2000</summary>
    Public OutPutPower_mW As UInt16

    Public Sub New()
        ' Defaults are ISO15693 on the first channel bit for both emit and receive, at 1000 mW,
        ' inside the stated 50 to 2000 mW range.
        Me.RFTagType = TagType.ISO15693
        Me.EmitChannelMask = &H1UI
        Me.RcvChannelMask = &H1UI
        Me.OutPutPower_mW = 1000US
    End Sub

    Public Sub New(ByVal RFConfig As RFConfiguration)
        ' This is a field-by-field copy, and passing Nothing throws NullReferenceException.
        Me.RFTagType = RFConfig.RFTagType
        Me.EmitChannelMask = RFConfig.EmitChannelMask
        Me.RcvChannelMask = RFConfig.RcvChannelMask
        Me.OutPutPower_mW = RFConfig.OutPutPower_mW
    End Sub

    ''' <summary>
    ''' Initializes the RF configuration structure
    ''' </summary>
    ''' <param name="RFTagType">Tag type. This value should always be set to an OR of the Tags bytes. Only one tag type
    ''' can be configured at a time.</param>
    ''' <param name="EmittingChannelMask">Channel mask OR list. This value should always be set to an OR of the Channels
    ''' bytes. Note that if the current </param>
    ''' <param name="ReceivingChannelMask">Receive channels Sets or gets  to be activated. Note that if the RF power is on, 
    ''' and that the you exit this mode w/o reconfiguring the RF power emitter, the RF power emitter will reestablish the previous tag type and channels. 
    ''' This value should always be set to an OR of the Channels
    ''' bytes</param>
    ''' <param name="OutPutPower_mW">RF power value for transmission. 
    ''' This parameter specifies the output power in milliwatts from a 
    ''' minimum of 50 to a maximum of 2000</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal RFTagType As TagType, ByVal EmittingChannelMask As UInt32, ByVal ReceivingChannelMask As UInt32, ByVal OutPutPower_mW As UInt16)
        Me.RFTagType = RFTagType
        Me.EmitChannelMask = EmittingChannelMask
        Me.RcvChannelMask = ReceivingChannelMask
        Me.OutPutPower_mW = OutPutPower_mW
    End Sub

    ''' <summary>
    ''' Extracts an RFConfiguration object from an L400Response object
    ''' </summary>
    ''' <param name="Response">Response to parse</param>
    ''' <returns>RFConfiguration object</returns>
    ''' <remarks>Returns Nothing on error</remarks>
    Friend Shared Function TryParse(ByVal Response As L400Response) As RFConfiguration
        Try
            Return Parse(Response)
        Catch ex As Exception
            'Swallow exception

        End Try

        ' Any parse exception ends here, so callers must check for Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Extracts an RFConfiguration object from an L400Response object
    ''' </summary>
    ''' <param name="Response">Response to parse</param>
    ''' <returns>RFConfiguration object</returns>
    ''' <remarks>Throws on error</remarks>
    Friend Shared Function Parse(ByVal Response As L400Response) As RFConfiguration
        'Passed data is
        'Tag Type: 1 byte
        'Transmitting Channels: 4 bytes
        'Receiving Channels: 4 bytes
        'Phase shift mask: 4 bytes (not kept)
        'Output Power: 2 bytes

        Dim cfgRF As New RFConfiguration()

        cfgRF.RFTagType = Response.GetUInt8(0)
        cfgRF.EmitChannelMask = Response.GetUInt32(1)
        cfgRF.RcvChannelMask = Response.GetUInt32(5)
        cfgRF.OutPutPower_mW = Response.GetUInt16(13)

        Return cfgRF
    End Function

End Class

''' <summary>
''' RF multiplexer pattern
''' </summary>
''' <remarks></remarks>
Public Class MuxPattern

    ''' <summary> Sets or gets the current tag type configuration in progress. This value
    ''' should always be set to an OR of the Tags bytes. Only one tag type
    ''' can be configured at a time.</summary>
    Public RFTagType As TagType

    ''' <summary> Sets or gets the current channels to be configured under the * specified
    ''' tag type. This value should always be set to an OR of the Channels
    ''' bytes. Note that if the current </summary>
    Public EmitChannelMask As UInt32

    ''' <summary> Receive channels Sets or gets  to be activated. Note that if the RF power is on, 
    ''' and that the you exit this mode w/o reconfiguring the RF power emitter, the RF power emitter will reestablish the previous tag type and channels. 
    ''' This value should always be set to an OR of the Channels
    ''' bytes</summary>
    Public RcvChannelMask As UInt32

    ''' <summary>Specifies the first channel through which the RF signal will emit in Multiplexer Mode.</summary>
    Public PhaseShiftMask As UInt32

    ''' <summary>This parameter specifies the output power in milliwatts from a minimum of 50 to a maximum
    ''' of 2000 milliwatts.</summary>
    Public OutPutPower_mW As UInt16

    ''' <summary>Specifies the maximum time that an emitting channel group (pattern) will be used 
    ''' if the appropriate criteria are met. 
    ''' Note that this value is expressed in milliseconds and should not go below 16 ms
    ''' or above 65536 ms. </summary>
    Public MaxTime_ms As UInt16

    ''' <summary>Specifies the maximum time that an emitting channel group (pattern) will be used 
    ''' if the appropriate criteria are met. 
    ''' Note that this value is expressed as the number of rounds, and should not go below 1
    ''' or above 65536.</summary>
    Public MaxRounds As UInt16

    ''' <summary>Constructor</summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Extracts a MuxPattern object from an L400Response
    ''' </summary>
    ''' <param name="Response">L400 Response to parse</param>
    ''' <returns>MuxPattern object</returns>
    ''' <remarks>Returns Nothing on error</remarks>
    Friend Shared Function TryParse(ByVal Response As L400Response) As MuxPattern
        Try
            Return Parse(Response)
        Catch ex As Exception
            'Swallow exception
        End Try

        ' Any parse exception ends here, so callers must check for Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Extracts a MuxPattern object from an L400Response
    ''' </summary>
    ''' <param name="Response">L400 Response to parse</param>
    ''' <returns>MuxPattern object</returns>
    ''' <remarks>Throws on error</remarks>
    Friend Shared Function Parse(ByVal Response As L400Response) As MuxPattern
        'Passed data is
        'Tag Type: 1 bytes
        'Transmitting Channels: 4 bytes
        'Receiving Channels: 4 bytes
        'Phase shift mask: 4 bytes
        'Output power: 2 bytes
        'Max time: 2 bytes
        'Max rounds: 2 bytes

        Dim cfgPat As New MuxPattern

        ' Offsets follow the layout above: 1 + 4 + 4 + 4 + 2 + 2 + 2 = 19 bytes, with MaxRounds at
        ' bytes 17 and 18.
        cfgPat.RFTagType = Response.GetUInt8(0)
        cfgPat.EmitChannelMask = Response.GetUInt32(1)
        cfgPat.RcvChannelMask = Response.GetUInt32(5)
        cfgPat.PhaseShiftMask = Response.GetUInt32(9)
        cfgPat.OutPutPower_mW = Response.GetUInt16(13)
        cfgPat.MaxTime_ms = Response.GetUInt16(15)
        cfgPat.MaxRounds = Response.GetUInt16(17)

        Return cfgPat
    End Function
End Class

End Namespace
