Imports System.IO
Imports System.Net.Sockets
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID.Impinj.LLRP

' In the global namespace, outside the root namespace, so that "Imports LLRPControl" (frmMain.OrderScanning,
' frmMain.HandHeldAndMenus) finds it and brings its nested types in unqualified.
Namespace Global

''' <summary>
''' Drives the Impinj reader over LLRP 1.0.1 (TCP 5084) in its own thread. Start connects (and
''' connects again after a lost link until Shutdown), reads the reader's power and sensitivity
''' tables, and raises ConnectionStatusChanged. The RF settings and antenna configuration go to
''' the reader as one ROSpec; EnableRead starts it, DisableRead stops it, and each tag report
''' is raised as TagsObserved with an ArrayList of TagActivity.
''' </summary>
Public Class LLRPControl
    Inherits ThreadManager

    ''' <summary>
    ''' TCP port Connect dials at the address given to the constructor.
    ''' </summary>
    Public Const LLRP_PORT As Integer = 5084
    ''' <summary>
    ''' The only ROSpec created here. Start, stop, delete and enable all name this ID.
    ''' </summary>
    Private Const ROSPEC_ID As UInteger = 1
    ''' <summary>
    ''' The reader is asked for a KEEPALIVE at this period. RunSession treats 3 * 5000 = 15000 ms of
    ''' silence as a dead link.
    ''' </summary>
    Private Const KEEPALIVE_MS As UInteger = 5000
    ''' <summary>
    ''' Bounds the connect wait, each blocking read on the stream, and Command's wait for its
    ''' response.
    ''' </summary>
    Private Const RESPONSE_TIMEOUT_MS As Integer = 5000
    ''' <summary>
    ''' Pause between one connection ending and the next attempt. A shutdown signalled during the
    ''' pause ends the thread.
    ''' </summary>
    Private Const RECONNECT_DELAY_MS As Integer = 2000
    Private Const LOG_PREFIX As String = "[LLRPControl] "

    ''' <summary>
    ''' EnableRead takes this but does not use it.
    ''' </summary>
    Public Enum CtrlEventId
        EnableRead
    End Enum

    ''' <summary>
    ''' Running only after the reader accepted START_ROSPEC. Every other path sets Idle.
    ''' </summary>
    Public Enum CtrlState
        Idle
        Running
    End Enum

    ''' <summary>The reader's RF mode, Gen2 session and Impinj search mode.</summary>
    Public Class RFIDMode
        Public Enum RFIDModeIdentifier
            MaxThroughput = 0
            HybridMode = 1
            DenseReader_M4 = 2
            DenseReader_M8 = 3
            MaxMiller = 4
            AutoSet = 1000
            AutoSet_Statid = 1002
            AutoSet_Static_Fast = 1003
            AutoSet_Static_DRM = 1004
        End Enum

        Public Enum RFIDSearchMode
            Reader_Selected = 0
            Single_Target = 1
            Dual_Target = 2
            Single_Target_With_Suppression = 3
        End Enum

        Public Enum RFIDSession
            Session0 = 0
            Session1 = 1
            Session2 = 2
            Session3 = 3
        End Enum

        Public ReaderMode As RFIDModeIdentifier = RFIDModeIdentifier.AutoSet
        Public SearchMode As RFIDSearchMode = RFIDSearchMode.Single_Target
        Public Session As RFIDSession = RFIDSession.Session1
    End Class

    ''' <summary>
    ''' Caller's values in dBm. ApplyConfiguration turns them into the nearest table indices of the
    ''' connected reader.
    ''' </summary>
    Private Class AntennaSetting
        Public Enabled As Boolean
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Double
    End Class

    ''' <summary>
    ''' All three events are raised on the connection thread, not the caller's.
    ''' </summary>
    Public Event ConnectionStatusChanged(ByVal Connected As Boolean)
    Public Event StatusChange(ByVal sender As LLRPControl, ByVal state As CtrlState)
    Public Event TagsObserved(ByVal sender As Object, ByVal tags As ArrayList)

    Private ReadOnly mIPAddress As String
    Private ReadOnly mMode As New RFIDMode
    ''' <summary>
    ''' Sorted by antenna number, so the ROSpec lists antennas in ascending order.
    ''' </summary>
    Private ReadOnly mAntennas As New SortedDictionary(Of Integer, AntennaSetting)
    ''' <summary>
    ''' Guards mMode, mAntennas and mConfigChanged, which the caller's thread writes and the
    ''' connection thread reads.
    ''' </summary>
    Private ReadOnly mLock As New Object
    ''' <summary>
    ''' Set by each setter and by Connect. RunSession clears it under the lock and then resends the
    ''' whole configuration.
    ''' </summary>
    Private mConfigChanged As Boolean
    ''' <summary>
    ''' The read state the caller wants. RunSession starts or stops the ROSpec to match it. Connect,
    ''' Disconnect and a refused start reset it to False.
    ''' </summary>
    Private mReadWanted As Boolean

    Private mClient As TcpClient
    Private mStream As NetworkStream
    Private mConnected As Boolean
    Private mState As CtrlState = CtrlState.Idle
    ''' <summary>
    ''' Each Command takes the next ID, and its response is recognised by that ID.
    ''' </summary>
    Private mNextId As Integer
    ''' <summary>
    ''' Refreshed by every message received. RunSession's keepalive check measures silence from
    ''' here.
    ''' </summary>
    Private mLastReceived As DateTime
    ''' <summary>
    ''' A failure with the same text as the previous one is not logged again. Cleared after a
    ''' successful connect.
    ''' </summary>
    Private mLastError As String
    ' Capability tables: index -> transmit power (dBm x 100) / receive sensitivity (dB)
    Private mPowerTable As New Dictionary(Of Integer, Integer)
    Private mSensitivityTable As New Dictionary(Of Integer, Integer)

    Public Sub New(ByVal IPAddress As String)
        mIPAddress = IPAddress
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "LLRPControl"
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mConnected
        End Get
    End Property

    Public Sub SetRFIDConfig(ByVal ReaderMode As RFIDMode.RFIDModeIdentifier, ByVal Session As RFIDMode.RFIDSession, ByVal SearchMode As RFIDMode.RFIDSearchMode)
        SyncLock mLock
            mMode.ReaderMode = ReaderMode
            mMode.Session = Session
            mMode.SearchMode = SearchMode
            ' The new mode only reaches the reader when RunSession next sees this flag, while
            ' connected.
            mConfigChanged = True
        End SyncLock
    End Sub

    ''' <summary>Forgets every antenna setting; until antennas are set again the reader uses all its antennas.</summary>
    Public Sub ClearAntennaConfiguration()
        SyncLock mLock
            mAntennas.Clear()
            mConfigChanged = True
        End SyncLock
    End Sub

    Public Sub SetAntennaConfiguration(ByVal Antenna As Integer, ByVal Enabled As Boolean, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Double)
        SyncLock mLock
            ' Replaces any earlier entry for that antenna. A disabled entry still counts, so the
            ' dictionary is no longer empty and antenna ID 0, meaning every antenna, is no longer
            ' sent.
            mAntennas(Antenna) = New AntennaSetting With {.Enabled = Enabled, .TxPower_dBm = TxPower_dBm, .RxSensitivity_dBm = RxSensitivity_dBm}
            mConfigChanged = True
        End SyncLock
    End Sub

    ''' <summary>Starts the inventory; StatusChange(Running) follows once the reader has started it.</summary>
    Public Sub EnableRead(ByVal EventId As CtrlEventId)
        ' Only records the wish; the connection thread starts the ROSpec on its next pass. Connect
        ' clears it, so a call made while disconnected is dropped.
        mReadWanted = True
    End Sub

    Public Sub DisableRead()
        mReadWanted = False
    End Sub

#Region "Connection thread"

    Protected Overrides Sub ThreadMain()
        ' Does not keep the process alive on exit.
        System.Threading.Thread.CurrentThread.IsBackground = True
        ' Each pass connects, runs the session until a failure or shutdown, always disconnects,
        ' then waits. Exception types other than the four caught ones leave the loop and end the
        ' thread.
        Do
            Try
                If Connect() Then RunSession()
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse
                                       TypeOf ex Is InvalidDataException OrElse TypeOf ex Is ObjectDisposedException
                ' A reader that stays away is logged once, not at every attempt.
                If ex.Message <> mLastError Then AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX & "{0}: {1}", mIPAddress, ex.Message)
                mLastError = ex.Message
            End Try
            ' Runs after a failed connect as well as after a session, so a half-opened socket is
            ' closed and the state is reset either way.
            Disconnect()
        Loop Until ShutdownEvent.WaitOne(RECONNECT_DELAY_MS, False)
    End Sub

    ''' <summary>
    ''' Returns False on a connect timeout, a wrong first message or a refusal. Socket errors from
    ''' EndConnect or the reads propagate to ThreadMain.
    ''' </summary>
    Private Function Connect() As Boolean
        mClient = New TcpClient()
        Dim ar = mClient.BeginConnect(mIPAddress, LLRP_PORT, Nothing, Nothing)
        If Not ar.AsyncWaitHandle.WaitOne(RESPONSE_TIMEOUT_MS, False) Then Return False
        mClient.EndConnect(ar)
        mStream = mClient.GetStream()
        ' Later blocking reads fail with an IOException after this long instead of hanging.
        mStream.ReadTimeout = RESPONSE_TIMEOUT_MS

        ' The reader announces whether it accepts the connection.
        Dim ntf = LlrpMessage.ReadFrom(mStream)
        ' The reader's first message must be a READER_EVENT_NOTIFICATION carrying a
        ' ConnectionAttemptEvent.
        If ntf Is Nothing OrElse ntf.Type <> MessageType.READER_EVENT_NOTIFICATION Then Return False
        Dim data = ntf.Parameters().FirstOrDefault(Function(p) p.Type = ParameterType.ReaderEventNotificationData)
        Dim attempt = If(data Is Nothing, Nothing, data.SubParameters(0).FirstOrDefault(Function(p) p.Type = ParameterType.ConnectionAttemptEvent))
        ' The event starts with a 16-bit status. Any value other than 0 is taken as a refusal.
        If attempt Is Nothing OrElse attempt.Reader().ReadUInt16() <> 0 Then
            AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX & "{0} refused the connection", mIPAddress)
            Return False
        End If
        mLastReceived = DateTime.Now

        ' The order matters. The capability tables must be filled before ApplyConfiguration maps
        ' dBm to indices. The vendor extensions are enabled next, then every ROSpec is deleted (ID
        ' 0), then periodic keepalives are requested.
        ReadCapabilities(Command(MessageType.GET_READER_CAPABILITIES, MessageType.GET_READER_CAPABILITIES_RESPONSE, LlrpFields.Pack(CByte(0))))
        Command(MessageType.CUSTOM_MESSAGE, MessageType.CUSTOM_MESSAGE, LlrpFields.Pack(LlrpFields.ImpinjVendorId, CByte(ImpinjSubtype.EnableExtensions), 0UI))
        Command(MessageType.DELETE_ROSPEC, MessageType.DELETE_ROSPEC_RESPONSE, LlrpFields.Pack(0UI))
        Command(MessageType.SET_READER_CONFIG, MessageType.SET_READER_CONFIG_RESPONSE, LlrpFields.Pack(CByte(0)),
                LlrpFields.Tlv(ParameterType.KeepaliveSpec, LlrpFields.Pack(CByte(1), KEEPALIVE_MS)))

        ' The fresh connection has no ROSpec, so any earlier read wish is dropped. The full
        ' configuration is sent on the first RunSession pass.
        mReadWanted = False
        mConfigChanged = True
        mConnected = True
        mLastError = Nothing
        AppLogger.LogMsg(LogLevel.Information, LOG_PREFIX & "Connected to {0}", mIPAddress)
        RaiseEvent ConnectionStatusChanged(True)
        Return True
    End Function

    ''' <summary>Handles the reader's messages and the caller's requests until the link fails or Shutdown.</summary>
    Private Sub RunSession()
        Do
            ' Shutdown is checked first on each pass. A running inventory is stopped and the
            ' reader is asked to close before returning normally.
            If ShutdownEvent.WaitOne(0, False) Then
                If mState = CtrlState.Running Then StopInventory()
                Command(MessageType.CLOSE_CONNECTION, MessageType.CLOSE_CONNECTION_RESPONSE)
                Return
            End If

            Dim changed As Boolean
            ' The flag is copied and cleared under the lock. A setter that runs after this sets it
            ' again and is applied on the next pass.
            SyncLock mLock
                changed = mConfigChanged
                mConfigChanged = False
            End SyncLock
            If changed Then ApplyConfiguration()
            ' ApplyConfiguration may already have set mReadWanted, so a running inventory restarts
            ' on the same pass.
            If mReadWanted AndAlso mState <> CtrlState.Running Then
                StartInventory()
            ElseIf Not mReadWanted AndAlso mState = CtrlState.Running Then
                StopInventory()
            End If

            ' Poll's timeout is in microseconds: 100000 is 100 ms, so caller requests are seen
            ' about ten times a second.
            If mClient.Client.Poll(100000, SelectMode.SelectRead) Then
                Dim msg = LlrpMessage.ReadFrom(mStream)
                If msg Is Nothing Then Throw New IOException("Connection closed by the reader")
                Dispatch(msg)
            ElseIf (DateTime.Now - mLastReceived).TotalMilliseconds > 3 * KEEPALIVE_MS Then
                Throw New IOException("No keepalive from the reader")
            End If
        Loop
    End Sub

    Private Sub Disconnect()
        Try
            ' Closing may fail on a socket already broken; that exception is ignored so cleanup
            ' continues.
            If mClient IsNot Nothing Then mClient.Close()
        Catch ex As SocketException
        End Try
        mClient = Nothing
        mStream = Nothing
        mReadWanted = False
        SetState(CtrlState.Idle)
        ' ConnectionStatusChanged(False) is raised only when Connect had completed, so failed
        ' attempts raise nothing.
        If mConnected Then
            mConnected = False
            AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX & "Disconnected from {0}", mIPAddress)
            RaiseEvent ConnectionStatusChanged(False)
        End If
    End Sub

    Private Sub SetState(ByVal State As CtrlState)
        ' StatusChange is raised only on a real change.
        If mState <> State Then
            mState = State
            RaiseEvent StatusChange(Me, State)
        End If
    End Sub

    ''' <summary>Handles a message the reader sent on its own (or a response no one waits for).</summary>
    Private Sub Dispatch(ByVal Msg As LlrpMessage)
        ' Keeps the keepalive check in RunSession from firing while messages arrive.
        mLastReceived = DateTime.Now
        Select Case Msg.Type
            Case MessageType.RO_ACCESS_REPORT
                Dim tags = Msg.TagReports()
                ' An empty report raises nothing. Each report raises with a new ArrayList.
                If tags.Count > 0 Then RaiseEvent TagsObserved(Me, New ArrayList(tags))
            Case MessageType.KEEPALIVE
                ' The ACK echoes the KEEPALIVE's message ID.
                Send(New LlrpMessage(MessageType.KEEPALIVE_ACK, Msg.Id))
            Case MessageType.READER_EVENT_NOTIFICATION
                Dim data = Msg.Parameters().FirstOrDefault(Function(p) p.Type = ParameterType.ReaderEventNotificationData)
                ' The IOException ends the session like a lost link, so ThreadMain reconnects
                ' after the delay.
                If data IsNot Nothing AndAlso data.SubParameters(0).Any(Function(p) p.Type = ParameterType.ConnectionCloseEvent) Then
                    Throw New IOException("The reader closes the connection")
                End If
            Case Else
                AppLogger.LogMsg(LogLevel.Debug, LOG_PREFIX & "Message {0} ({1}) ignored", Msg.Type, Msg.Status())
        End Select
    End Sub

    Private Sub Send(ByVal Msg As LlrpMessage)
        Dim bytes = Msg.ToBytes()
        mStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>Sends a message and waits for its response (or ERROR_MESSAGE), handling what else arrives meanwhile.</summary>
    Private Function Command(ByVal Type As MessageType, ByVal ResponseType As MessageType, ByVal ParamArray Parts As Byte()()) As LlrpMessage
        mNextId += 1
        Dim id = CUInt(mNextId)
        Send(New LlrpMessage(Type, id, Parts))
        Dim deadline = DateTime.Now.AddMilliseconds(RESPONSE_TIMEOUT_MS)
        Do
            ' Each read blocks up to the stream's ReadTimeout. The deadline is checked only after
            ' a message arrives; a silent reader ends the wait with the read's own IOException.
            Dim msg = LlrpMessage.ReadFrom(mStream)
            If msg Is Nothing Then Throw New IOException("Connection closed by the reader")
            ' An ERROR_MESSAGE with the same ID also ends the wait.
            If msg.Id = id AndAlso (msg.Type = ResponseType OrElse msg.Type = MessageType.ERROR_MESSAGE) Then
                mLastReceived = DateTime.Now
                Dim status = msg.Status()
                ' A failure is only logged. The message is still returned, and StartInventory is
                ' the only caller that checks it.
                If status Is Nothing OrElse Not status.IsSuccess Then
                    AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX & "{0} failed: {1}", Type, If(status Is Nothing, msg.Type.ToString(), status.ToString()))
                End If
                Return msg
            End If
            ' Tag reports and keepalives that arrive while waiting are handled in order, so none
            ' are lost.
            Dispatch(msg)
        Loop Until DateTime.Now > deadline
        Throw New IOException("No response to " & Type.ToString())
    End Function

    Private Shared Function Succeeded(ByVal Response As LlrpMessage) As Boolean
        Dim status = Response.Status()
        ' A response without a status counts as a failure.
        Return status IsNot Nothing AndAlso status.IsSuccess
    End Function

    Private Sub StartInventory()
        If Succeeded(Command(MessageType.START_ROSPEC, MessageType.START_ROSPEC_RESPONSE, LlrpFields.Pack(ROSPEC_ID))) Then
            SetState(CtrlState.Running)
        Else
            ' Clearing the wish stops RunSession from resending START_ROSPEC on every pass. The
            ' caller must call EnableRead again.
            mReadWanted = False
        End If
    End Sub

    Private Sub StopInventory()
        Command(MessageType.STOP_ROSPEC, MessageType.STOP_ROSPEC_RESPONSE, LlrpFields.Pack(ROSPEC_ID))
        ' The state goes to Idle whatever the response says.
        SetState(CtrlState.Idle)
    End Sub

#End Region

#Region "Configuration"

    Private Sub ReadCapabilities(ByVal Response As LlrpMessage)
        ' Cleared so the tables hold only what the connected reader reports.
        mPowerTable.Clear()
        mSensitivityTable.Clear()
        For Each p In Response.Parameters()
            Select Case p.Type
                Case ParameterType.GeneralDeviceCapabilities
                    ' MaxNumberOfAntennaSupported, flags, manufacturer, model, then the firmware version (utf8v)
                    Dim skip = 12 + 2 + p.Reader(12).ReadUInt16()
                    For Each e In p.SubParameters(skip).Where(Function(x) x.Type = ParameterType.ReceiveSensitivityTableEntry)
                        Dim r = e.Reader()
                        ' Each entry is a 16-bit index followed by a signed 16-bit sensitivity.
                        mSensitivityTable(r.ReadUInt16()) = r.ReadInt16()
                    Next
                Case ParameterType.RegulatoryCapabilities
                    For Each band In p.SubParameters(4).Where(Function(x) x.Type = ParameterType.UHFBandCapabilities)
                        For Each e In band.SubParameters(0).Where(Function(x) x.Type = ParameterType.TransmitPowerLevelTableEntry)
                            Dim r = e.Reader()
                            ' Entries from every UHF band go into one table, keyed by index, with
                            ' power in dBm x 100.
                            mPowerTable(r.ReadUInt16()) = r.ReadInt16()
                        Next
                    Next
            End Select
        Next
    End Sub

    ''' <summary>The index of the table entry nearest to Value; 0 when the table is empty.</summary>
    Private Shared Function NearestIndex(ByVal Table As Dictionary(Of Integer, Integer), ByVal Value As Double) As Integer
        If Table.Count = 0 Then Return 0
        ' For example, the table {1: 1000, 2: 1500, 3: 2000} with 17 dBm (1700) has differences
        ' 700, 200 and 300, giving index 2. Ties go to the lower index.
        Return Table.OrderBy(Function(e) Math.Abs(e.Value - Value)).ThenBy(Function(e) e.Key).First().Key
    End Function

    ''' <summary>Sends the antenna power and sensitivity, then replaces the ROSpec (antennas, mode, session, search mode).</summary>
    Private Sub ApplyConfiguration()
        Dim antennas As List(Of KeyValuePair(Of Integer, AntennaSetting))
        Dim mode As RFIDMode.RFIDModeIdentifier, session As RFIDMode.RFIDSession, search As RFIDMode.RFIDSearchMode
        SyncLock mLock
            ' A snapshot, so the caller can change settings while the messages are built and sent.
            antennas = mAntennas.ToList()
            mode = mMode.ReaderMode : session = mMode.Session : search = mMode.SearchMode
        End SyncLock

        Dim config As New List(Of Byte())
        config.Add(LlrpFields.Pack(CByte(0)))
        ' Only enabled antennas get an AntennaConfiguration. Disabled ones are left out of the
        ' message.
        For Each a In antennas.Where(Function(x) x.Value.Enabled)
            Dim parts As New List(Of Byte())
            parts.Add(LlrpFields.Pack(CUShort(a.Key)))
            Dim sensitivity = NearestIndex(mSensitivityTable, a.Value.RxSensitivity_dBm)
            ' An index of 0 means no table entry. The parameter is then left out and the reader
            ' keeps its current value.
            If sensitivity <> 0 Then parts.Add(LlrpFields.Tlv(ParameterType.RFReceiver, LlrpFields.Pack(CUShort(sensitivity))))
            ' Scaled to the table's units: 30 dBm becomes 3000.
            Dim power = NearestIndex(mPowerTable, a.Value.TxPower_dBm * 100)
            If power <> 0 Then parts.Add(LlrpFields.Tlv(ParameterType.RFTransmitter, LlrpFields.Pack(1US, 1US, CUShort(power))))
            config.Add(LlrpFields.Tlv(ParameterType.AntennaConfiguration, parts.ToArray()))
        Next
        Command(MessageType.SET_READER_CONFIG, MessageType.SET_READER_CONFIG_RESPONSE, config.ToArray())

        ' Deleting the ROSpec stops any inventory, so whether it was running is remembered first.
        Dim wasRunning = (mState = CtrlState.Running)
        Command(MessageType.DELETE_ROSPEC, MessageType.DELETE_ROSPEC_RESPONSE, LlrpFields.Pack(ROSPEC_ID))
        SetState(CtrlState.Idle)
        Dim ids = antennas.Where(Function(x) x.Value.Enabled).Select(Function(x) CUShort(x.Key)).ToList()
        ' No settings at all give antenna 0, meaning every antenna. With antennas {1 enabled, 2
        ' disabled} the list is [1]; with every entry disabled it stays empty.
        If antennas.Count = 0 Then ids.Add(0US)  ' 0: all antennas
        Command(MessageType.ADD_ROSPEC, MessageType.ADD_ROSPEC_RESPONSE, BuildROSpec(ids, mode, session, search))
        Command(MessageType.ENABLE_ROSPEC, MessageType.ENABLE_ROSPEC_RESPONSE, LlrpFields.Pack(ROSPEC_ID))
        ' RunSession's check later on the same pass starts the new ROSpec.
        If wasRunning Then mReadWanted = True
    End Sub

    Private Shared Function BuildROSpec(ByVal Antennas As List(Of UShort), ByVal Mode As RFIDMode.RFIDModeIdentifier,
                                        ByVal Session As RFIDMode.RFIDSession, ByVal Search As RFIDMode.RFIDSearchMode) As Byte()
        ' Start and stop only on START_ROSPEC / STOP_ROSPEC (Null triggers).
        Dim boundary = LlrpFields.Tlv(ParameterType.ROBoundarySpec,
                           LlrpFields.Tlv(ParameterType.ROSpecStartTrigger, LlrpFields.Pack(CByte(0))),
                           LlrpFields.Tlv(ParameterType.ROSpecStopTrigger, LlrpFields.Pack(CByte(0), 0UI)))
        ' The session goes in the top two bits of the byte: Session2 gives 2 << 6 = 128.
        Dim inventoryCommand = LlrpFields.Tlv(ParameterType.C1G2InventoryCommand, LlrpFields.Pack(CByte(0)),
                           LlrpFields.Tlv(ParameterType.C1G2RFControl, LlrpFields.Pack(CUShort(Mode), 0US)),
                           LlrpFields.Tlv(ParameterType.C1G2SingulationControl, LlrpFields.Pack(CByte(CInt(Session) << 6), 32US, 0UI)),
                           LlrpFields.Impinj(ImpinjSubtype.InventorySearchMode, LlrpFields.Pack(CUShort(Search))))
        ' The antenna count comes before the antenna IDs. The inner AntennaConfiguration uses
        ' antenna ID 0, which applies the inventory command to every antenna of this AISpec.
        Dim ai = LlrpFields.Tlv(ParameterType.AISpec, LlrpFields.Pack(CUShort(Antennas.Count)),
                           LlrpFields.Pack(Antennas.Cast(Of Object).ToArray()),
                           LlrpFields.Tlv(ParameterType.AISpecStopTrigger, LlrpFields.Pack(CByte(0), 0UI)),
                           LlrpFields.Tlv(ParameterType.InventoryParameterSpec, LlrpFields.Pack(1US, CByte(1)),
                               LlrpFields.Tlv(ParameterType.AntennaConfiguration, LlrpFields.Pack(0US), inventoryCommand)))
        ' Report each tag as it is seen, with its antenna, peak RSSI, first-seen time, seen count and serialized TID.
        Dim report = LlrpFields.Tlv(ParameterType.ROReportSpec, LlrpFields.Pack(CByte(1), 1US),
                           LlrpFields.Tlv(ParameterType.TagReportContentSelector, LlrpFields.Pack(CUShort(&H1000 Or &H400 Or &H200 Or &H80))),
                           LlrpFields.Impinj(ImpinjSubtype.TagReportContentSelector,
                               LlrpFields.Impinj(ImpinjSubtype.EnableSerializedTID, LlrpFields.Pack(1US))))
        ' The ROSpec is added in state 0 with priority 0. ApplyConfiguration enables it with
        ' ENABLE_ROSPEC before START_ROSPEC can run it.
        Return LlrpFields.Tlv(ParameterType.ROSpec, LlrpFields.Pack(ROSPEC_ID, CByte(0), CByte(0)), boundary, ai, report)
    End Function

#End Region

End Class

End Namespace
