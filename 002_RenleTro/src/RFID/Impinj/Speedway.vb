' Drives an RFID reader that speaks the Mach1 frame protocol over one TCP socket. Public methods
' build a Mach1Frame command, ExecuteCommand sends it and blocks until the response frame with the
' same message id arrives, and each method then reads the response's first data byte or parameters
' and records an outcome in mLastCommandStatusCode. Incoming bytes are handled on the socket's
' asynchronous receive callback, which reassembles frames and routes responses to one shared
' single-slot event and notifications to per-command NtfEvent objects, the inventory queue or the
' public events. Connect must succeed first, because ExecuteCommand throws while the socket is not
' connected.
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.Utility
Imports RenleTro.Logger

Namespace RFID.Impinj

    Public Class Speedway

#Region "Types"

        ''' <summary>
        ''' Per-receive state handed to BeginReceive and returned through IAsyncResult.AsyncState,
        ''' so ReceiveCallback can find the buffer the bytes were written into.
        ''' </summary>
        Private Class StateObject
            ''' <summary>
            ''' Sized from BufferSize; VB arrays take an upper bound, hence the minus one, giving
            ''' exactly 8192 bytes.
            ''' </summary>
            Public Buffer As Byte() = New Byte(BufferSize - 1) {}
            Public Const BufferSize As Integer = 8192
            Public WorkSocket As Socket = Nothing
        End Class

        ''' <summary>
        ''' Single slot for the most recent response frame. ProcessReceivedData fills it from the
        ''' receive thread, and DataReceive waits on it from the command thread.
        ''' </summary>
        Private Class RxFrameEvent
            ''' <summary>
            ''' Manual-reset, so it stays signaled after a frame arrives until DataTransmit resets
            ''' it before the next command is sent.
            ''' </summary>
            Public FrameReceived As ManualResetEvent = New ManualResetEvent(False)
            Public Frame As Mach1Frame = Nothing

            ''' <summary>
            ''' Stores the frame before signaling, so a waiter woken by Set reads this frame and not
            ''' an older one.
            ''' </summary>
            Public Sub SetFrame(ByVal RxFrame As Mach1Frame)
                Frame = RxFrame
                FrameReceived.Set()
            End Sub

            Public ReadOnly Property Data() As Byte()
                Get
                    Return Frame.Data
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Holds the latest notification of one kind plus a manual-reset signal. A later
        ''' notification of that kind overwrites LastNtf, and the signal stays set until Reset is
        ''' called, so repeated waits return immediately unless the caller resets between them.
        ''' </summary>
        Private Class NtfEvent
            ''' <summary>
            ''' Starts unsignaled; each command that expects a notification creates a fresh
            ''' NtfEvent, which discards any earlier signal.
            ''' </summary>
            Public NtfReceived As New ManualResetEvent(False)
            Public LastNtf As Mach1Ntf = Nothing

            Public ReadOnly Property Ntf() As Mach1Ntf
                Get
                    Return LastNtf
                End Get
            End Property
            ''' <summary>
            ''' Returns the ManualResetEvent.Reset result. Callers that wait in a loop call this
            ''' after each wait so the next wait blocks until a new notification arrives.
            ''' </summary>
            Public Function Reset() As Boolean
                Return NtfReceived.Reset
            End Function
            ''' <summary>
            ''' Called on the receive thread by ProcessNotification; the value is stored before Set
            ''' so the woken waiter sees it.
            ''' </summary>
            Public Sub SetNtf(ByVal Ntf As Mach1Ntf)
                LastNtf = Ntf
                NtfReceived.Set()
            End Sub
            ''' <summary>
            ''' Blocks the caller for up to Timeout_ms. A timeout of 0 only tests whether a
            ''' notification is already there.
            ''' </summary>
            Public Function WaitForNtf(ByVal Timeout_ms As Integer) As Boolean
                Return NtfReceived.WaitOne(Timeout_ms, False)
            End Function
        End Class

        ''' <summary>
        ''' Raised on the socket receive thread from ProcessNotification; the next BeginReceive is
        ''' issued only after handlers return, so a slow handler delays all further responses and
        ''' notifications.
        ''' </summary>
        Public Delegate Sub AccumulationStatusDelegate(ByVal sender As Speedway, ByVal Ntf As AccumulationStatusNtf)
        Public Event AccumulationStatus As AccumulationStatusDelegate

        Public Delegate Sub AntennaAlertDelegate(ByVal sender As Speedway, ByVal Ntf As AntennaAlertNtf)
        Public Event AntennaAlert As AntennaAlertDelegate

        Public Const DefaultIPAddress As String = "192.168.127.254"
        Public Const DefaultPort As Integer = 49380

        ''' <summary>
        ''' Filters for the halt inventory are limited to 256 bits, checked in
        ''' InventoryWithHaltFilterA.
        ''' </summary>
        Public Const MaxFilterLengthInBits As Integer = 256
        ''' <summary>
        ''' Integer division: 256 \ 8 = 32 bytes, the largest Mask or Value array accepted.
        ''' </summary>
        Public Const MaxFilterLengthInBytes As Integer = MaxFilterLengthInBits \ 8

#End Region

#Region "Constants"
        ''' <summary>
        ''' Used for the socket send and receive timeouts, for the wait on BeginConnect, and by the
        ''' constructor as the inventory queue capacity (1000).
        ''' </summary>
        Private Const LastCommandSyncTimeout_ms As Integer = 1000

        Private Const InvalidCommandTimeout_ms As Integer = 500
        ''' <summary>
        ''' How long ExecuteCommand waits for the response frame after sending; CheckAntennaWithWait
        ''' reuses it for its notification wait.
        ''' </summary>
        Private Const DefaultResponseWaitTimeout_ms As Integer = 500
        ''' <summary>
        ''' ConnectAndWait waits this long for the reader's socket connection status notification
        ''' after the TCP connect.
        ''' </summary>
        Private Const DefaultSocketConnectionNtfWaitTimeout_ms As Integer = 3000
        ''' <summary>
        ''' Applies to each wait inside BootModemAndWait's loop, so several BootInProgress
        ''' notifications can stretch the total well past 8 seconds.
        ''' </summary>
        Private Const DefaultBootModemWaitTimeout_ms As Integer = 8000
        ''' <summary>
        ''' Wait for the region change notification in SetRegulatoryRegionAndWait.
        ''' </summary>
        Private Const DefaultCommandNtfWaitTimeout_ms As Integer = 8000
        ''' <summary>
        ''' Applies to each wait in ModemStopAndWait's loop.
        ''' </summary>
        Private Const DefaultStopWaitTimeout_ms As Integer = 2000
#End Region

#Region "Private Variables"
        Private mIPAddress As String = "192.168.127.252"
        Private mPort As Integer = DefaultPort

        Private MySocket As Socket
        ''' <summary>
        ''' Leftover bytes of an incomplete frame from earlier receives. ProcessReceivedData
        ''' prepends them to the next chunk so that frames split across TCP reads are still parsed
        ''' whole.
        ''' </summary>
        Private RxAssemblyBuffer As Byte() = New Byte() {}

        ''' <summary>
        ''' Outcome of the latest command, exposed through LastCommandReturnCode and
        ''' LastCommandReturnMessage. Success together with a False return means the reader answered
        ''' but reported a non-zero result; other codes mean the exchange itself failed.
        ''' </summary>
        Private mLastCommandStatusCode As CommandStatusCodes

        ''' <summary>
        ''' Filled by the receive thread with parsed inventory notifications and drained by
        ''' GetNextInventoryNtf.
        ''' </summary>
        Private InventoryNtfQueue As BlockingQueue(Of InventoryNtf)
        Private InventoryNtfQueueLength As Integer

        ''' <summary>
        ''' These events are Nothing until the command that expects the matching notification
        ''' creates them. A notification that arrives while its field is Nothing fails inside
        ''' ProcessNotification's Try and is dropped.
        ''' </summary>
        Private InvalidCommandNtfEvent As NtfEvent
        Private SocketConnectionStatusNtfEvent As NtfEvent
        Private BootModemNtfEvent As NtfEvent
        Private SetRegulatoryRegionNtfEvent As NtfEvent
        Private TagReadNtfEvent As NtfEvent
        Private TagWriteNtfEvent As NtfEvent
        Private TagLockNtfEvent As NtfEvent
        Private TagKillNtfEvent As NtfEvent
        Private TagCustomNtfEvent As NtfEvent
        Private CheckAntennaNtfEvent As NtfEvent
        Private ModemStoppedNtfEvent As NtfEvent
        ''' <summary>
        ''' Shared by every command. Only one command may be outstanding at a time, because a second
        ''' sender would reset the event and could receive the other's response.
        ''' </summary>
        Private ResponseFrameEvent As RxFrameEvent

#End Region

#Region "Constructors / Destructors"

        ''' <summary>
        ''' Only the response event and inventory queue are created here. The socket is created by
        ''' Connect, and each NtfEvent by the command that uses it.
        ''' </summary>
        Public Sub New()
            ' The queue capacity takes the value of LastCommandSyncTimeout_ms, giving 1000
            ' entries.
            Me.InventoryNtfQueueLength = LastCommandSyncTimeout_ms
            Me.ResponseFrameEvent = New RxFrameEvent()
            InventoryNtfQueue = New BlockingQueue(Of InventoryNtf)(Me.InventoryNtfQueueLength)
        End Sub

#End Region

#Region "Public Methods"

        Public Sub ClearQueue()
            InventoryNtfQueue.Clear()
        End Sub

        ''' <summary>
        ''' Uses DefaultPort 49380.
        ''' </summary>
        Public Sub Connect(ByVal IPAddress As String)
            Me.Connect(IPAddress, DefaultPort)
        End Sub

        ''' <summary>
        ''' Ignored entirely while already connected, so the address and port cannot change under a
        ''' live socket. The address is not validated here, unlike the IPAddress property.
        ''' </summary>
        Public Sub Connect(ByVal IPAddress As String, ByVal Port As Integer)
            If Me.IsConnected = False Then
                Me.mIPAddress = IPAddress
                Me.mPort = Port

                ' Returns after the TCP connect finishes or times out (up to 1000 ms); the
                ' reader's own connection status arrives later as a notification.
                Call ModemConnectAsync()
            End If
        End Sub

        Public Function ConnectAndWait(ByVal IPAddress As String) As Boolean
            Return Me.ConnectAndWait(IPAddress, DefaultPort)
        End Function

        ''' <summary>
        ''' Returns True only when the TCP connect worked and the reader then reported
        ''' SuccessfulConnection within 3000 ms. Any exception is logged and reported as False
        ''' rather than thrown.
        ''' </summary>
        Public Function ConnectAndWait(ByVal IPAddress As String, ByVal Port As Integer) As Boolean
            Try
                Dim ConnectionStatus As SocketConnectionStatusNtf.StatusCode

                Call Connect(IPAddress, Port)
                ' ModemConnectAsync creates SocketConnectionStatusNtfEvent before connecting, so a
                ' notification sent right after the connection is accepted is not lost.
                If WaitForSocketConnectionStatus(ConnectionStatus) Then
                    Return (ConnectionStatus = SocketConnectionStatusNtf.StatusCode.SuccessfulConnection)
                Else
                    Return False
                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Critical, "Speedway exception: {0}", ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends a stop command first so the reader halts before the socket goes away. Every
        ''' failure is swallowed, including the InvalidOperationException raised when not connected
        ''' and an exception when MySocket was never created.
        ''' </summary>
        Public Sub Disconnect()
            Try
                Try
                    ' Sends StopModem without waiting for the ModemStopped notification.
                    Call ModemStop()
                Catch
                End Try

                ' Shutdown before Close lets pending data in both directions end cleanly on the
                ' TCP connection.
                MySocket.Shutdown(SocketShutdown.Both)
                MySocket.Close()
            Catch ex As Exception
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Setting the property has no effect while connected or when the text does not parse as an
        ''' IP address. A rejected value is silently dropped, so read the property back to confirm a
        ''' change.
        ''' </summary>
        Public Property IPAddress() As String
            Get
                Return mIPAddress
            End Get
            Set(ByVal value As String)
                ' Changing the address while connected would leave mIPAddress describing a
                ' different endpoint from the live socket.
                If Not IsConnected Then
                    Dim IPAddressString As String = value
                    Dim tmp As System.Net.IPAddress = Nothing

                    ' TryParse accepts IPv4 and IPv6 literals; host names fail and are ignored.
                    If System.Net.IPAddress.TryParse(IPAddressString, tmp) Then
                        mIPAddress = value
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Socket.Connected reflects the last socket operation, so it can stay True for a short
        ''' time after the reader drops the link.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return ((MySocket IsNot Nothing) AndAlso (MySocket.Connected = True))
            End Get
        End Property

        Public ReadOnly Property LastCommandReturnMessage() As String
            Get
                Return GetCommandStatusMessage(mLastCommandStatusCode)
            End Get
        End Property

        ''' <summary>
        ''' Numeric value of the CommandStatusCodes enum for the last command.
        ''' </summary>
        Public ReadOnly Property LastCommandReturnCode() As Integer
            Get
                Return CInt(mLastCommandStatusCode)
            End Get
        End Property

        ''' <summary>
        ''' Waits up to 3000 ms for the reader's connection notification. Status is written only
        ''' when True is returned; otherwise it keeps the caller's value.
        ''' </summary>
        Public Function WaitForSocketConnectionStatus(ByRef Status As SocketConnectionStatusNtf.StatusCode) As Boolean
            If SocketConnectionStatusNtfEvent.WaitForNtf(DefaultSocketConnectionNtfWaitTimeout_ms) Then
                ' Reset after a successful wait, so a later call blocks until a fresh notification
                ' instead of returning the same one.
                SocketConnectionStatusNtfEvent.Reset()
                If TypeOf SocketConnectionStatusNtfEvent.Ntf() Is SocketConnectionStatusNtf Then
                    Status = DirectCast(SocketConnectionStatusNtfEvent.Ntf(), SocketConnectionStatusNtf).Status
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Default timeout 0 makes this a non-blocking poll. Returns Nothing when no notification
        ''' arrives within the timeout.
        ''' </summary>
        Public Function GetNextInventoryNtf(Optional ByVal Timeout_ms As Integer = 0) As InventoryNtf
            ' Waits on the queue's WaitDequeue handle first and only then calls Dequeue.
            If InventoryNtfQueue.WaitDequeue.WaitOne(Timeout_ms, False) Then
                Return InventoryNtfQueue.Dequeue
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' MCSVersion is set to "Unknown" up front so callers get a defined string even when False
        ''' is returned.
        ''' </summary>
        Public Function GetMCSVersion(ByRef MCSVersion As String) As Boolean
            Dim ReturnValue As Boolean = False

            MCSVersion = "Unknown"

            Dim GetVersionCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, ManagementCmdCodes.GetMCSVersion)
            Dim GetVersionResponse As Mach1Frame = Nothing

            If ExecuteCommand(GetVersionCommand, GetVersionResponse) Then
                Try
                    Dim GetVersionResponseParams As New Mach1ParamReader(GetVersionResponse.Data)

                    ' The response carries one mandatory fixed UInt32, which Mach1Misc formats as
                    ' a version string.
                    MCSVersion = Mach1Misc.UInt32ToVersionStr(GetVersionResponseParams.ReadManFixUInt32, False)
                    Me.mLastCommandStatusCode = CommandStatusCodes.Success
                    ReturnValue = True
                Catch
                    ' Any parse exception, such as a response too short for a UInt32, is reported
                    ' as InvalidResponse and returns False.
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' ReaderInfo is replaced with a new instance before sending, so on failure the caller gets
        ''' an object with default field values, never the old one.
        ''' </summary>
        Public Function GetReaderInfo(ByRef ReaderInfo As ReaderInformation) As Boolean
            Dim ReturnValue As Boolean = False

            ReaderInfo = New ReaderInformation

            Dim GetReaderInfoCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, ManagementCmdCodes.GetReaderInfo)
            Dim GetReaderInfoResponse As Mach1Frame = Nothing

            If ExecuteCommand(GetReaderInfoCommand, GetReaderInfoResponse) Then
                Try
                    Dim GetReaderInfoResponseParams As New Mach1ParamReader(GetReaderInfoResponse.Data)
                    ' The four mandatory UInt32 fields are read in fixed order: software, firmware
                    ' and FPGA versions, then uptime. Changing the order would misassign them.
                    ReaderInfo.SoftwareVersion = GetReaderInfoResponseParams.ReadManFixUInt32
                    ReaderInfo.FirmwareVersion = GetReaderInfoResponseParams.ReadManFixUInt32
                    ReaderInfo.FPGAVersion = GetReaderInfoResponseParams.ReadManFixUInt32
                    ReaderInfo.Uptime = GetReaderInfoResponseParams.ReadManFixUInt32

                    Me.mLastCommandStatusCode = CommandStatusCodes.Success
                    ReturnValue = True
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' State defaults to Off so a failed query still yields a defined value.
        ''' </summary>
        Public Function GetState(ByRef State As ModemStates) As Boolean
            Dim ReturnValue As Boolean = False

            State = ModemStates.Off

            Dim GetStateCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, ManagementCmdCodes.GetModemState)
            Dim GetStateResponse As Mach1Frame = Nothing

            If ExecuteCommand(GetStateCommand, GetStateResponse) Then
                Try
                    ' The first data byte is the state. An empty response raises an index
                    ' exception, which is caught and mapped to InvalidResponse.
                    State = CType(GetStateResponse.Data(0), ModemStates)
                    Me.mLastCommandStatusCode = CommandStatusCodes.Success

                    ReturnValue = True
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Completes only the command and response exchange; the boot outcome arrives later as a
        ''' BootModem notification. Use BootModemAndWait, or wait on that notification yourself.
        ''' </summary>
        Public Function BootModem() As Boolean
            Dim BootModemCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, ManagementCmdCodes.BootModem)

            ' The event is created before sending so that a notification arriving right after the
            ' response is captured in this instance and not dropped.
            BootModemNtfEvent = New NtfEvent()

            ' Nothing is passed for the ByRef response, so the response frame is received but
            ' discarded.
            Return ExecuteCommand(BootModemCommand, Nothing)
        End Function

        ''' <summary>
        ''' Returns True only after a BootSuccessful notification. If any single wait of 8000 ms
        ''' expires, it returns False with CommandNtfNotReceived.
        ''' </summary>
        Public Function BootModemAndWait() As Boolean
            Dim ReturnValue As Boolean = False

            If BootModem() Then
                Dim BootModemNtf As BootModemNtf = Nothing

                While True
                    ' Each iteration waits again because the reader may send several
                    ' BootInProgress notifications before the final result.
                    If BootModemNtfEvent.WaitForNtf(DefaultBootModemWaitTimeout_ms) Then
                        ' Clears the signal so the next iteration blocks for a new notification
                        ' rather than seeing this one again.
                        BootModemNtfEvent.Reset()

                        BootModemNtf = TryCast(BootModemNtfEvent.Ntf, BootModemNtf)
                        If BootModemNtf IsNot Nothing Then
                            ' BootInProgress keeps the loop waiting; success and every other
                            ' reason end it. A notification that is not a BootModemNtf is skipped
                            ' and the loop waits again.
                            Select Case BootModemNtf.BootReason
                                Case BootModemNtf.BootReasonCode.BootSuccessful
                                    Exit While

                                Case BootModemNtf.BootReasonCode.BootInProgress
                                    'Do nothing.

                                Case Else
                                    Exit While
                            End Select
                        End If
                    Else
                        Me.mLastCommandStatusCode = CommandStatusCodes.CommandNtfNotReceived
                        Return ReturnValue
                    End If
                End While

                ' BootModemNtf is non-null here because the loop only exits through the two Exit
                ' While branches, which follow a successful TryCast.
                Select Case BootModemNtf.BootReason
                    Case BootModemNtf.BootReasonCode.BootSuccessful
                        Me.mLastCommandStatusCode = CommandStatusCodes.Success
                        ReturnValue = True

                    ' A boot failure reported by the reader is a valid answer, so the status stays
                    ' Success while the method returns False.
                    Case BootModemNtf.BootReasonCode.BootFailedDueToInvalidFirmware, _
                         BootModemNtf.BootReasonCode.BootFailedDueToHardwareComTimeout, _
                         BootModemNtf.BootReasonCode.BootFailedDueToUnknownHardware
                        Me.mLastCommandStatusCode = CommandStatusCodes.Success
                        ReturnValue = False

                    Case Else
                        Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                        ReturnValue = False
                End Select
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Only the response to the shutdown command is checked; no notification is awaited.
        ''' </summary>
        Public Function ShutdownModem() As Boolean
            Dim ShutdownCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, ManagementCmdCodes.ShutdownModem)

            Return ExecuteCommand(ShutdownCommand, Nothing)
        End Function

        ''' <summary>
        ''' Enable is sent as an optional fixed parameter with id 1: True gives 1, False gives 0.
        ''' </summary>
        Public Function SetStatusReport(ByVal Enable As Boolean) As Boolean
            ' IIf returns Object, so CByte converts the boxed Integer back to a byte.
            Dim EnableFlag As Byte = CByte(IIf(Enable, 1, 0))

            Dim SetStatusReportCommandParams As New Mach1ParamWriter
            SetStatusReportCommandParams.WriteOptFix(1, EnableFlag)

            Dim SetStatusReportCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, _
                                                         ManagementCmdCodes.SetStatusReport, _
                                                         SetStatusReportCommandParams.Data)
            Return ExecuteCommand(SetStatusReportCommand, Nothing)
        End Function

        ''' <summary>
        ''' Returns True only when the response byte is 0, which this method records as the flush
        ''' being disabled; 1 returns False with Success, and any other byte returns False with
        ''' InvalidResponse.
        ''' </summary>
        Public Function SetTCPConnectionOptions(ByVal MessageFlushBehavior As Byte) As Boolean
            Dim BufferFlushDisabled As Boolean = False

            Dim SetFlushCommandParams As New Mach1ParamWriter
            SetFlushCommandParams.WriteOptFix(1, MessageFlushBehavior)

            Dim SetFlushCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, _
                                                  ManagementCmdCodes.SetTCPConnectionOptions, _
                                                  SetFlushCommandParams.Data)
            Dim SetFlushResponse As Mach1Frame = Nothing
            If ExecuteCommand(SetFlushCommand, SetFlushResponse) Then
                Try
                    ' An empty response throws here and is caught below as InvalidResponse.
                    Select Case SetFlushResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            BufferFlushDisabled = True
                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            BufferFlushDisabled = False
                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            BufferFlushDisabled = False
                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            ' The return value is the flush state read from the response, not whether the command
            ' ran; a False can mean success with byte 1 or a failure, so check
            ' LastCommandReturnCode.
            Return BufferFlushDisabled
        End Function

        ''' <summary>
        ''' MessageFlushBehavior stays 0 when the response lacks optional parameter 1.
        ''' </summary>
        Public Function GetTCPConnectionOptions(ByRef MessageFlushBehavior As Byte) As Boolean
            Dim ReturnValue As Boolean = False

            MessageFlushBehavior = 0

            Dim GetFlushCommand As New Mach1Frame(CommandSetCodes.ManagementCmdSet, _
                                                  ManagementCmdCodes.GetTCPConnectionOptions)
            Dim GetFlushResponse As Mach1Frame = Nothing
            If ExecuteCommand(GetFlushCommand, GetFlushResponse) Then
                Try
                    Dim GetFlushResponseParams As New Mach1ParamReader(GetFlushResponse.Data)

                    ' Walks the optional parameters by id. An unknown id ends the loop, so any
                    ' parameters after it are ignored and the call still counts as a success.
                    Do While Not GetFlushResponseParams.EndOfData
                        Select Case GetFlushResponseParams.PeekOptParamId
                            Case 1
                                MessageFlushBehavior = GetFlushResponseParams.ReadOptFixUInt8
                            ' Exit Do stops the loop instead of skipping the unknown parameter,
                            ' which would need knowledge of its length.
                            Case Else : Exit Do
                        End Select
                    Loop

                    Me.mLastCommandStatusCode = CommandStatusCodes.Success
                    ReturnValue = True
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Same shape as GetMCSVersion, but uses the operating command set.
        ''' </summary>
        Public Function GetOCSVersion(ByRef OCSVersion As String) As Boolean
            Dim ReturnValue As Boolean = False

            OCSVersion = "Unknown"

            Dim GetVersionCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.GetOCSVersion)
            Dim GetVersionResponse As Mach1Frame = Nothing

            If ExecuteCommand(GetVersionCommand, GetVersionResponse) Then
                Try
                    Dim GetVersionResponseParams As New Mach1ParamReader(GetVersionResponse.Data)

                    OCSVersion = Mach1Misc.UInt32ToVersionStr(GetVersionResponseParams.ReadManFixUInt32, False)
                    Me.mLastCommandStatusCode = CommandStatusCodes.Success

                    ReturnValue = True
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' TxPower is always sent as the mandatory byte. The per-antenna array goes as optional
        ''' parameter 1 only when it is not Nothing.
        ''' </summary>
        Public Function SetTxPower(ByVal TxPower As Byte, ByVal TxPowerPerAntenna As Byte()) As Boolean
            Dim ReturnValue As Boolean = False

            Dim SetTxPowerCommandParams As New Mach1ParamWriter()
            ' WriteManFix overloads pick the wire size from the argument type, so TxPower is
            ' written as one byte.
            SetTxPowerCommandParams.WriteManFix(TxPower)

            If TxPowerPerAntenna IsNot Nothing Then
                SetTxPowerCommandParams.WriteOptVar(1, TxPowerPerAntenna)
            End If

            Dim SetTxPowerCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                    OperationCmdCodes.SetTxPower, _
                                                    SetTxPowerCommandParams.Data)
            Dim SetTxPowerResponse As Mach1Frame = Nothing
            If ExecuteCommand(SetTxPowerCommand, SetTxPowerResponse) Then
                Try
                    ' Response byte 0 means accepted. Bytes 1 and 2 are refusals from the reader,
                    ' so they keep Success with a False return; any other byte is InvalidResponse.
                    Select Case SetTxPowerResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True
                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False
                        Case 2
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False
                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False
                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        Public Function SetTxPower(ByVal TxPower As Byte) As Boolean
            Return SetTxPower(TxPower, Nothing)
        End Function

        ''' <summary>
        ''' Sends Antenna1 as the overall power and all four values as the per-antenna array. For
        ''' example 30, 25, 25, 20 sends mandatory 30 plus {30, 25, 25, 20}.
        ''' </summary>
        Public Function SetTxPower(ByVal Antenna1 As Byte, ByVal Antenna2 As Byte, ByVal Antenna3 As Byte, ByVal Antenna4 As Byte) As Boolean
            Return SetTxPower(Antenna1, New Byte() {Antenna1, Antenna2, Antenna3, Antenna4})
        End Function

        ''' <summary>
        ''' Defaults of 0 and an empty array are set before sending, so callers get defined outputs
        ''' on failure.
        ''' </summary>
        Public Function GetTxPower(ByRef ConfiguredTxPower As Byte, ByRef TxPowerPerAntenna As Byte()) As Boolean
            Dim ReturnValue As Boolean = False

            ConfiguredTxPower = 0
            TxPowerPerAntenna = New Byte() {}

            Dim GetTxPowerCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.GetTxPower)
            Dim GetTxPowerResponse As Mach1Frame = Nothing
            If ExecuteCommand(GetTxPowerCommand, GetTxPowerResponse) Then
                Try
                    Dim GetTxPowerResponsetParams As New Mach1ParamReader(GetTxPowerResponse.Data)

                    ' The configured power is mandatory and precedes any optional parameters in
                    ' the response.
                    ConfiguredTxPower = GetTxPowerResponsetParams.ReadManFixUInt8
                    ' The per-antenna array is present only when the reader reports one (optional
                    ' id 1); otherwise TxPowerPerAntenna stays empty.
                    Do While Not GetTxPowerResponsetParams.EndOfData
                        Select Case GetTxPowerResponsetParams.PeekOptParamId
                            Case 1
                                TxPowerPerAntenna = GetTxPowerResponsetParams.ReadOptVarUInt8
                            Case Else : Exit Do
                        End Select
                    Loop

                    Me.mLastCommandStatusCode = CommandStatusCodes.Success
                    ReturnValue = True
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        Public Function GetTxPower(ByRef TxPower As Byte) As Boolean
            Return GetTxPower(TxPower, Nothing)
        End Function

        ''' <summary>
        ''' All four outputs are zeroed first so a failed query leaves no stale values.
        ''' </summary>
        Public Function GetTxPower(ByRef Antenna1 As Byte, ByRef Antenna2 As Byte, ByRef Antenna3 As Byte, ByRef Antenna4 As Byte) As Boolean
            Antenna1 = 0
            Antenna2 = 0
            Antenna3 = 0
            Antenna4 = 0

            Dim ConfiguredTxPower As Byte = 0
            Dim TxPowerPerAntenna As Byte() = Nothing

            If GetTxPower(ConfiguredTxPower, TxPowerPerAntenna) Then
                ' Only an array of exactly four entries is treated as per-antenna values.
                If (TxPowerPerAntenna IsNot Nothing) AndAlso (TxPowerPerAntenna.Length = 4) Then
                    Antenna1 = TxPowerPerAntenna(0)
                    Antenna2 = TxPowerPerAntenna(1)
                    Antenna3 = TxPowerPerAntenna(2)
                    Antenna4 = TxPowerPerAntenna(3)

                    Return True
                Else
                    ' Without a four-entry array, every antenna reports the configured power; for
                    ' example configured 30 and an empty array give 30, 30, 30, 30.
                    Antenna1 = ConfiguredTxPower
                    Antenna2 = ConfiguredTxPower
                    Antenna3 = ConfiguredTxPower
                    Antenna4 = ConfiguredTxPower

                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Antennas is a bit mask with bit n for antenna n+1. Response byte 0 means accepted, 1 is
        ''' a refusal reported with Success and a False return.
        ''' </summary>
        Public Function SetAntenna(ByVal Antennas As Byte) As Boolean
            Dim ReturnValue As Boolean = False

            Dim SetAntennaCommandParams As New Mach1ParamWriter()
            SetAntennaCommandParams.WriteManFix(Antennas)

            Dim SetAntennaCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                    OperationCmdCodes.SetAntenna, _
                                                    SetAntennaCommandParams.Data)
            Dim SetAntennaResponse As Mach1Frame = Nothing
            If ExecuteCommand(SetAntennaCommand, SetAntennaResponse) Then
                Try
                    Select Case SetAntennaResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True
                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False
                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False
                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Builds the mask from a Boolean array. For example {True, False, True} sets bits 0 and 2,
        ''' giving 5. An array passed as Nothing throws on Length before anything is sent.
        ''' </summary>
        Public Function SetAntenna(ByVal AntennaStates As Boolean()) As Boolean
            Dim AntennaCount As Integer = AntennaStates.Length
            ' Only the first four entries are used; extra entries are ignored.
            If AntennaCount > 4 Then
                AntennaCount = 4
            End If

            Dim Antennas As Byte = 0
            ' Bit Antennanum is set for each True entry, so index 0 maps to the least significant
            ' bit.
            For Antennanum As Integer = 0 To AntennaCount - 1
                If AntennaStates(Antennanum) = True Then
                    Antennas = Antennas Or CByte(1 << Antennanum)
                End If
            Next

            Return SetAntenna(Antennas)
        End Function

        ''' <summary>
        ''' The first data byte of the response is the antenna mask; an empty response is caught as
        ''' InvalidResponse.
        ''' </summary>
        Public Function GetAntenna(ByRef Antennas As Byte) As Boolean
            Dim ReturnValue = False

            Antennas = 0

            Dim GetAntennaCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.GetAntenna)
            Dim GetAntennaResponse As Mach1Frame = Nothing
            If ExecuteCommand(GetAntennaCommand, GetAntennaResponse) Then
                Try
                    Antennas = GetAntennaResponse.Data(0)
                    Me.mLastCommandStatusCode = CommandStatusCodes.Success

                    ReturnValue = True
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Expands the mask into four Booleans. For example mask 5 gives {True, False, True,
        ''' False}. Higher bits of the mask are ignored.
        ''' </summary>
        Public Function GetAntenna(ByRef Antennas As Boolean()) As Boolean
            Dim Antennastates As Byte = 0

            If GetAntenna(Antennastates) Then
                ' ReDim with upper bound 3 allocates four elements and replaces the caller's
                ' array.
                ReDim Antennas(3)

                For Antennanum As Integer = 0 To 3
                    ' Tests bit Antennanum of the mask.
                    Antennas(Antennanum) = (Antennastates And CByte(1 << Antennanum)) <> 0
                Next

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Starts the region change; the final result comes as a SetRegulatoryRegion notification,
        ''' awaited by SetRegulatoryRegionAndWait.
        ''' </summary>
        Public Function SetRegulatoryRegion(ByVal Region As RegulatoryRegion) As Boolean
            Dim ReturnValue As Boolean = False

            Dim SetRegulatoryRegionCommandParams As New Mach1ParamWriter()
            ' The region enum value is sent as a two-byte mandatory parameter.
            SetRegulatoryRegionCommandParams.WriteManFix(CType(Region, UInt16))

            Dim SetRegulatoryRegionCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                             OperationCmdCodes.SetRegulatoryRegion, _
                                                             SetRegulatoryRegionCommandParams.Data)
            Dim SetRegulatoryRegionResponse As Mach1Frame = Nothing
            ' Created before sending so that a notification that follows the response immediately
            ' is kept in this instance.
            SetRegulatoryRegionNtfEvent = New NtfEvent()
            If ExecuteCommand(SetRegulatoryRegionCommand, SetRegulatoryRegionResponse) Then
                Try
                    Select Case SetRegulatoryRegionResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True
                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False
                        Case 2
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False
                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False
                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Succeeds only when the response accepted the region and then a Successful notification
        ''' arrived within 8000 ms.
        ''' </summary>
        Public Function SetRegulatoryRegionAndWait(ByVal Region As RegulatoryRegion) As Boolean
            Dim SetRegulatoryRegionNtf As SetRegulatoryRegionNtf
            Dim ReturnValue As Boolean

            ReturnValue = False

            If SetRegulatoryRegion(Region) Then
                ' No Reset is needed here, because SetRegulatoryRegion has just replaced the event
                ' with a fresh unsignaled one.
                If SetRegulatoryRegionNtfEvent.WaitForNtf(DefaultCommandNtfWaitTimeout_ms) Then
                    SetRegulatoryRegionNtf = TryCast(SetRegulatoryRegionNtfEvent.Ntf, SetRegulatoryRegionNtf)
                    If SetRegulatoryRegionNtf IsNot Nothing Then
                        Select Case SetRegulatoryRegionNtf.Result
                            Case SetRegulatoryRegionNtf.ResultCode.Successful
                                Me.mLastCommandStatusCode = CommandStatusCodes.Success
                                ReturnValue = True

                            Case SetRegulatoryRegionNtf.ResultCode.NotValidRegulatoryCalibration
                                Me.mLastCommandStatusCode = CommandStatusCodes.Success
                                ReturnValue = False

                            Case SetRegulatoryRegionNtf.ResultCode.ErrorSettingRegulatoryRegion
                                Me.mLastCommandStatusCode = CommandStatusCodes.Success
                                ReturnValue = False

                            Case Else
                                Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                                ReturnValue = False
                        End Select
                    Else
                        Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                    End If
                Else
                    Me.mLastCommandStatusCode = CommandStatusCodes.CommandNtfNotReceived
                End If
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Session and AutoSet are sent as the two mandatory bytes; the shared private overload
        ''' sends the frame and interprets the response.
        ''' </summary>
        Public Function SetGen2Params(ByVal Session As SessionCode, ByVal AutoSet As AutoSetCode) As Boolean
            Dim CommandParamWriter As New Mach1ParamWriter

            CommandParamWriter.WriteManFix(CType(Session, Byte))
            CommandParamWriter.WriteManFix(CType(AutoSet, Byte))

            Return SetGen2Params(CommandParamWriter.Data)
        End Function

        ''' <summary>
        ''' ModeID goes as optional id 9 with two bytes and InventorySearchMode as optional id 10
        ''' with one byte, after the mandatory pair.
        ''' </summary>
        Public Function SetGen2Params(ByVal Session As SessionCode, ByVal AutoSet As AutoSetCode, ByVal ModeID As ModeIdCode, ByVal InventorySearchMode As InventorySearchModeCode) As Boolean
            Dim CommandParamWriter As New Mach1ParamWriter

            CommandParamWriter.WriteManFix(CType(Session, Byte))
            CommandParamWriter.WriteManFix(CType(AutoSet, Byte))
            ' CByte on the id and the UInt16 conversion choose the two-byte WriteOptFix overload,
            ' so ModeID takes two bytes on the wire.
            CommandParamWriter.WriteOptFix(CByte(9), CType(ModeID, UInt16))
            CommandParamWriter.WriteOptFix(10, CType(InventorySearchMode, Byte))

            Return SetGen2Params(CommandParamWriter.Data)
        End Function

        ''' <summary>
        ''' The antenna result comes as a CheckAntenna notification; the event is created before
        ''' sending so it is captured.
        ''' </summary>
        Public Function CheckAntenna() As Boolean
            Dim CheckAntennaCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.CheckAntenna)

            CheckAntennaNtfEvent = New NtfEvent()

            Return ExecuteCommand(CheckAntennaCommand, Nothing)
        End Function

        ''' <summary>
        ''' Copies the reader's per-antenna status bytes into AntennaStatus. The output starts
        ''' empty, so a failure yields an empty array and not Nothing.
        ''' </summary>
        Public Function CheckAntennaWithWait(ByRef AntennaStatus As Byte()) As Boolean
            Dim CheckAntennaNtf As CheckAntennaNtf

            AntennaStatus = New Byte() {}

            If Me.CheckAntenna() Then
                ' Waits only 500 ms for the notification, the same as the command response wait.
                If CheckAntennaNtfEvent.WaitForNtf(DefaultResponseWaitTimeout_ms) Then
                    CheckAntennaNtf = TryCast(CheckAntennaNtfEvent.Ntf, CheckAntennaNtf)
                    If CheckAntennaNtf IsNot Nothing Then
                        ' A copy is returned so the caller cannot change the array held by the
                        ' notification object.
                        ReDim AntennaStatus(CheckAntennaNtf.AntennaStatus.Length - 1)
                        Array.Copy(CheckAntennaNtf.AntennaStatus, 0, AntennaStatus, 0, CheckAntennaNtf.AntennaStatus.Length)

                        Me.mLastCommandStatusCode = CommandStatusCodes.Success
                        Return True
                    Else
                        Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                    End If
                Else
                    Me.mLastCommandStatusCode = CommandStatusCodes.CommandNtfNotReceived
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Folds the status array into a bit mask with bit n for entry n, setting the bit only when
        ''' the status byte equals 1. For example {1, 0, 1, 1} gives 1 + 4 + 8 = 13. Antennas is
        ''' left unchanged when the check fails.
        ''' </summary>
        Public Function CheckAntennaWithWait(ByRef Antennas As Byte) As Boolean
            Dim ReturnValue As Boolean = False
            Dim AntennaStatus As Byte() = Nothing

            If CheckAntennaWithWait(AntennaStatus) Then
                Dim AntennaMask As Byte = 1
                Antennas = 0

                ' Status values other than 1 leave the bit clear.
                For Each Status As Byte In AntennaStatus
                    If Status = 1 Then
                        Antennas = Antennas Or AntennaMask
                    End If
                    AntennaMask = AntennaMask << 1
                Next

                ReturnValue = True
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' &amp;HFF in any optional argument means "omit this parameter", so the reader keeps its
        ''' current setting for it. Only InventoryStatusReporting is always sent.
        ''' </summary>
        Public Function SetInventoryReport(ByVal InventoryStatusReporting As Byte, _
                                           ByVal InventoryReportingMode As Byte, _
                                           ByVal AddBehavior As Byte, _
                                           ByVal InventoryAttemptCountReporting As Byte, _
                                           ByVal DropBehavior As Byte, _
                                           ByVal BufferFullBehavior As Byte, _
                                           ByVal InventoryAttemptCountNtfReporting As Byte) As Boolean
            Dim ReturnValue As Boolean = False

            Dim CommandParamWriter As New Mach1ParamWriter()
            CommandParamWriter.WriteManFix(InventoryStatusReporting)

            ' Optional ids 1 to 6 follow the argument order.
            If (InventoryReportingMode <> &HFF) Then
                CommandParamWriter.WriteOptFix(1, InventoryReportingMode)
            End If

            If (AddBehavior <> &HFF) Then
                CommandParamWriter.WriteOptFix(2, AddBehavior)
            End If

            If (InventoryAttemptCountReporting <> &HFF) Then
                CommandParamWriter.WriteOptFix(3, InventoryAttemptCountReporting)
            End If

            If (DropBehavior <> &HFF) Then
                CommandParamWriter.WriteOptFix(4, DropBehavior)
            End If

            If (BufferFullBehavior <> &HFF) Then
                CommandParamWriter.WriteOptFix(5, BufferFullBehavior)
            End If

            If (InventoryAttemptCountNtfReporting <> &HFF) Then
                CommandParamWriter.WriteOptFix(6, InventoryAttemptCountNtfReporting)
            End If

            Dim SetInventoryReportCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                            OperationCmdCodes.SetInventoryReport, _
                                                            CommandParamWriter.Data)
            Dim SetInventoryReportResponse As Mach1Frame = Nothing
            If ExecuteCommand(SetInventoryReportCommand, SetInventoryReportResponse) Then
                Try
                    Select Case SetInventoryReportResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True

                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False

                    End Select
                Catch ex As Exception
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' StatusNotifications True sends 0 and False sends 1, and every optional setting is
        ''' omitted.
        ''' </summary>
        Public Function SetInventoryReport(ByVal StatusNotifications As Boolean) As Boolean
            ' IIf returns Object; CByte converts it back to a byte.
            Dim InventoryStatusReporting As Byte = CByte(IIf(StatusNotifications, 0, 1))

            Return SetInventoryReport(InventoryStatusReporting, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF)
        End Function

        ''' <summary>
        ''' Without accumulated reporting only the status byte is sent. With it, reporting mode 1
        ''' and add, drop and buffer-full behaviors 0 are sent; attempt-count settings are always
        ''' omitted.
        ''' </summary>
        Public Function SetInventoryReport(ByVal StatusNotifications As Boolean, ByVal AccumulatedReporting As Boolean) As Boolean
            Dim InventoryStatusReporting As Byte = 0
            Dim InventoryReportingMode As Byte = &HFF
            Dim AddBehavior As Byte = &HFF
            Dim InventoryAttemptCountReporting As Byte = &HFF
            Dim DropBehavior As Byte = &HFF
            Dim BufferFullBehavior As Byte = &HFF
            Dim InventoryAttemptCountNtfReporting As Byte = &HFF

            If (StatusNotifications = False) Then
                InventoryStatusReporting = 1
            End If

            ' Accumulated reporting makes the reader raise AccumulationStatus notifications, which
            ' ProcessNotification passes on through the AccumulationStatus event.
            If (AccumulatedReporting = True) Then
                InventoryReportingMode = 1
                AddBehavior = 0
                DropBehavior = 0
                BufferFullBehavior = 0
            End If

            Return SetInventoryReport(InventoryStatusReporting, InventoryReportingMode, AddBehavior, InventoryAttemptCountReporting, DropBehavior, BufferFullBehavior, InventoryAttemptCountNtfReporting)
        End Function

        ''' <summary>
        ''' Sensitivities are written only when RxSensitivityMode is 1; for other modes the array is
        ''' ignored.
        ''' </summary>
        Public Function SetRxConfig(ByVal RxSensitivityMode As Byte, Optional ByVal Sensitivities As SByte() = Nothing) As Boolean
            Dim ReturnValue As Boolean = False

            Dim CommandParamWriter As New Mach1ParamWriter()
            CommandParamWriter.WriteManFix(RxSensitivityMode)
            ' Passing mode 1 with no Sensitivities hands Nothing to WriteOptVar.
            If RxSensitivityMode = 1 Then
                CommandParamWriter.WriteOptVar(1, Sensitivities)
            End If

            Dim SetRxConfigCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                     OperationCmdCodes.SetRxConfig, _
                                                     CommandParamWriter.Data)
            Dim SetRxConfigResponse As Mach1Frame = Nothing
            If ExecuteCommand(SetRxConfigCommand, SetRxConfigResponse) Then
                Try
                    Select Case SetRxConfigResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True

                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False

                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Starts inventory with no parameters, so the reader uses its current settings.
        ''' </summary>
        Public Function Inventory() As Boolean
            Return StartInventory(Nothing)
        End Function

        ''' <summary>
        ''' Sends halt 0, filter length 0 and compare 0 with no mask or value, using the same option
        ''' ids as the filtered halt inventory below.
        ''' </summary>
        Public Function InventoryWithHaltOnAny() As Boolean
            Dim CommandParamWriter As New Mach1ParamWriter()

            Dim Halt As Byte = 0
            Dim FilterLength As UInt16 = 0
            Dim FilterCompare As Byte = 0
            ' Option 18 (length) needs two bytes, so CByte on the id selects the WriteOptFix
            ' overload that takes the UInt16 value.
            CommandParamWriter.WriteOptFix(15, Halt)
            CommandParamWriter.WriteOptFix(CByte(18), FilterLength)
            CommandParamWriter.WriteOptFix(21, FilterCompare)

            Return StartInventory(CommandParamWriter.Data)
        End Function

        ''' <summary>
        ''' Word-based form: the offset is given in 16-bit words and the filter covers one word. For
        ''' example WordOffset 2 becomes BitOffset 32 with Length 16.
        ''' </summary>
        Public Function InventoryWithHaltFilterA(ByVal Membank As Byte, _
                                                 ByVal WordOffset As Integer, _
                                                 ByVal Mask As UInt16, _
                                                 ByVal Value As UInt16, _
                                                 ByVal Compare As Byte) As Boolean
            ' CUShort throws an OverflowException when WordOffset * 16 falls outside 0 to 65535,
            ' for example a negative WordOffset.
            Return InventoryWithHaltFilterA(Membank, CUShort(WordOffset * 16), 16, Mask, Value, Compare)
        End Function

        ''' <summary>
        ''' Turns the 16-bit Mask and Value into two-byte arrays before validation.
        ''' </summary>
        Public Function InventoryWithHaltFilterA(ByVal Membank As Byte, _
                                                 ByVal BitOffset As UInt16, _
                                                 ByVal Length As UInt16, _
                                                 ByVal Mask As UInt16, _
                                                 ByVal Value As UInt16, _
                                                 ByVal Compare As Byte) As Boolean
            ' BitConverter uses host byte order; on a little-endian host 0x1234 gives {0x34,
            ' 0x12}.
            Dim MaskBytes As Byte() = BitConverter.GetBytes(Mask)
            Dim ValueBytes As Byte() = BitConverter.GetBytes(Value)

            ' Reversing puts the most significant byte first on a little-endian host, so 0x1234 is
            ' sent as {0x12, 0x34}.
            Array.Reverse(MaskBytes)
            Array.Reverse(ValueBytes)

            Return InventoryWithHaltFilterA(Membank, BitOffset, Length, MaskBytes, ValueBytes, Compare)
        End Function

        ''' <summary>
        ''' Validates the filter, then starts a halt inventory with options 15 to 21: halt, memory
        ''' bank, bit offset, length, mask, value and compare. An invalid argument throws before
        ''' anything is sent.
        ''' </summary>
        Public Function InventoryWithHaltFilterA(ByVal Membank As Byte, _
                                                 ByVal BitOffset As UInt16, _
                                                 ByVal Length As UInt16, _
                                                 ByVal Mask As Byte(), _
                                                 ByVal Value As Byte(), _
                                                 ByVal Compare As Byte) As Boolean
            Dim CommandParamWriter As Mach1ParamWriter

            ' Only memory banks 1, 2 and 3 are accepted.
            If (Membank <> 1 AndAlso Membank <> 2 AndAlso Membank <> 3) Then
                Throw New ArgumentOutOfRangeException("Membank", Membank, "Membank must be 1=EPC, 2=TID or 3=User")
            End If

            ' The offset must lie inside the 256-bit filter range and on a byte boundary, since
            ' the mask and value are whole bytes.
            If BitOffset >= MaxFilterLengthInBits Then
                Throw New ArgumentOutOfRangeException("BitOffset", BitOffset, String.Format("Must be less than {0}", MaxFilterLengthInBits))
            End If

            If (BitOffset Mod 8 <> 0) Then
                Throw New ArgumentOutOfRangeException("BitOffset", BitOffset, "Must be on byte boundary (divisible by 8).")
            End If

            ' A length of exactly 256 passes here; the combined check below still limits offset
            ' plus length.
            If Length > MaxFilterLengthInBits Then
                Throw New ArgumentOutOfRangeException("Length", Length, String.Format("Must be less than {0}", MaxFilterLengthInBits))
            End If

            If (Length Mod 8 <> 0) Then
                Throw New ArgumentOutOfRangeException("Length", Length, "Must be a multiple of 8 bits.")
            End If

            ' For example BitOffset 240 with Length 24 gives 264, which exceeds 256 and is
            ' rejected, while 32 plus 16 gives 48 and passes.
            If (BitOffset + Length) > MaxFilterLengthInBits Then
                Throw New ArgumentException(String.Format("BitOffset + Length must be greater than {0}", MaxFilterLengthInBits))
            End If

            ' Mask and Value are each limited to 32 bytes and must match in length; their length
            ' is not checked against Length.
            If (Mask.Length > MaxFilterLengthInBytes) Then
                Throw New ArgumentException(String.Format("Mask length must be less than {0} bytes", MaxFilterLengthInBytes))
            End If

            If (Value.Length > MaxFilterLengthInBytes) Then
                Throw New ArgumentException(String.Format("Mask length must be less than {0} bytes", MaxFilterLengthInBytes))
            End If

            ' Mask and Value are compared byte for byte, so they must be the same length.
            If (Mask.Length <> Value.Length) Then
                Throw New ArgumentException("Mask and Value must be the same length")
            End If

            CommandParamWriter = New Mach1ParamWriter()

            ' Halt is sent as 0.
            Dim Halt As Byte = 0
            CommandParamWriter.WriteOptFix(15, Halt)
            CommandParamWriter.WriteOptFix(16, Membank)
            CommandParamWriter.WriteOptFix(CByte(17), BitOffset)
            CommandParamWriter.WriteOptFix(CByte(18), Length)
            CommandParamWriter.WriteOptVar(19, Mask)
            CommandParamWriter.WriteOptVar(20, Value)
            CommandParamWriter.WriteOptFix(21, Compare)

            Return StartInventory(CommandParamWriter.Data)
        End Function

        ''' <summary>
        ''' Sends InventoryContinue. Response byte 0 means accepted, 1 is a refusal reported with
        ''' Success, and anything else is InvalidResponse.
        ''' </summary>
        Public Function InventoryContinue() As Boolean
            Dim ReturnValue As Boolean = False

            Dim InventoryContinueCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                           OperationCmdCodes.InventoryContinue)
            Dim InventoryContinueResponse As Mach1Frame = Nothing
            If ExecuteCommand(InventoryContinueCommand, InventoryContinueResponse) Then
                Try
                    Select Case InventoryContinueResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True

                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False
                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' The ModemStopped notification arrives later; the event is created before sending so it
        ''' is captured. Disconnect calls this and ignores the result.
        ''' </summary>
        Public Function ModemStop() As Boolean
            Dim StopCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.StopModem)

            ModemStoppedNtfEvent = New NtfEvent()

            Return ExecuteCommand(StopCommand, Nothing)
        End Function

        ''' <summary>
        ''' Returns True when the reader reports it stopped because of the command or to meet
        ''' regulation. A hardware error returns False with Success. Any single 2000 ms wait that
        ''' expires gives CommandNtfNotReceived.
        ''' </summary>
        Public Function ModemStopAndWait() As Boolean
            Dim ModemStoppedNtf As ModemStoppedNtf
            Dim ReturnValue As Boolean

            ReturnValue = False

            If ModemStop() Then
                ' The loop waits again whenever the stored notification is not a ModemStoppedNtf.
                ' It ends only on a valid notification or a timeout.
                Do
                    If ModemStoppedNtfEvent.WaitForNtf(DefaultStopWaitTimeout_ms) Then
                        ModemStoppedNtfEvent.Reset()
                        ModemStoppedNtf = TryCast(ModemStoppedNtfEvent.Ntf, ModemStoppedNtf)
                    Else
                        Me.mLastCommandStatusCode = CommandStatusCodes.CommandNtfNotReceived
                        Return ReturnValue
                    End If

                Loop While ModemStoppedNtf Is Nothing

                ' ModemStoppedNtf is non-null here because the loop condition guarantees it.
                Select Case ModemStoppedNtf.ModemStopReason()
                    Case ModemStoppedNtf.ModemStopReasonCode.ResultOfCommand
                        Me.mLastCommandStatusCode = CommandStatusCodes.Success
                        ReturnValue = True

                    ' A stop forced by regulation still leaves the reader stopped, so it counts as
                    ' success.
                    Case ModemStoppedNtf.ModemStopReasonCode.ToMeetRegulation
                        Me.mLastCommandStatusCode = CommandStatusCodes.Success
                        ReturnValue = True

                    Case ModemStoppedNtf.ModemStopReasonCode.HardwareError
                        Me.mLastCommandStatusCode = CommandStatusCodes.Success
                        ReturnValue = False

                    Case Else
                        Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                        ReturnValue = False

                End Select
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Status is assigned only when the response parses; on failure the caller's value is left
        ''' unchanged.
        ''' </summary>
        Public Function ReportInventory(ByRef Status As ReportInventoryResult) As Boolean
            Dim ReturnValue As Boolean = False

            Dim ReportInventoryCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                         OperationCmdCodes.ReportInventory)
            Dim ReportInventoryResponse As Mach1Frame = Nothing
            If ExecuteCommand(ReportInventoryCommand, ReportInventoryResponse) Then
                Try
                    ' The first data byte is cast to ReportInventoryResult; an empty response is
                    ' caught as InvalidResponse.
                    Status = CType(ReportInventoryResponse.Data(0), ReportInventoryResult)
                    Me.mLastCommandStatusCode = CommandStatusCodes.Success
                    ReturnValue = True

                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse

                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Starts a tag read of Length words at WordAddress. The data arrives as a TagRead
        ''' notification, which GetTagReadNtf picks up.
        ''' </summary>
        Public Function TagRead(ByVal Membank As Byte, ByVal WordAddress As UInt16, ByVal Length As Byte, ByVal Gen2AccessPassword As UInt32) As Boolean
            Dim CommandParamWriter As New Mach1ParamWriter()
            CommandParamWriter.WriteManFix(Membank)
            CommandParamWriter.WriteManFix(WordAddress)
            CommandParamWriter.WriteManFix(Length)

            ' A password of 0 means no password: optional parameter 1 is left out, so a real
            ' password of 0 cannot be sent.
            If Gen2AccessPassword <> 0 Then
                CommandParamWriter.WriteOptFix(CByte(1), Gen2AccessPassword)
            End If

            Return StartTagRead(CommandParamWriter.Data)
        End Function

        ''' <summary>
        ''' Must follow TagRead, which creates TagReadNtfEvent. Returns Nothing on timeout or when
        ''' the stored notification is not a TagReadNtf. The event is not reset, so calling again
        ''' returns the same notification.
        ''' </summary>
        Public Function GetTagReadNtf(ByVal Timeout_ms As Integer) As TagReadNtf
            If TagReadNtfEvent.WaitForNtf(Timeout_ms) Then
                Return TryCast(TagReadNtfEvent.Ntf, TagReadNtf)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Writes one word with cover coding 1 and no password.
        ''' </summary>
        Public Function TagWrite(ByVal Membank As Byte, ByVal WordAddress As UInt16, ByVal Data As UInt16) As Boolean
            Return TagWrite(Membank, WordAddress, New UInt16() {Data}, 1, 0)
        End Function

        Public Function TagWrite(ByVal Membank As Byte, ByVal WordAddress As UInt16, ByVal Data As UInt16, ByVal CoverCoding As Byte, ByVal Gen2AccessPassword As UInt32) As Boolean
            Return TagWrite(Membank, WordAddress, New UInt16() {Data}, CoverCoding, Gen2AccessPassword)
        End Function

        Public Function TagWrite(ByVal Membank As Byte, ByVal WordAddress As UInt16, ByVal Data As UInt16()) As Boolean
            Return TagWrite(Membank, WordAddress, Data, 1, 0)
        End Function

        ''' <summary>
        ''' Data goes as a mandatory variable-length parameter followed by the cover coding byte. A
        ''' nonzero password is added as optional parameter 1.
        ''' </summary>
        Public Function TagWrite(ByVal Membank As Byte, ByVal WordAddress As UInt16, ByVal Data As UInt16(), ByVal CoverCoding As Byte, ByVal Gen2AccessPassword As UInt32) As Boolean
            Dim CommandParamWriter As New Mach1ParamWriter()

            CommandParamWriter.WriteManFix(Membank)
            CommandParamWriter.WriteManFix(WordAddress)
            ' WriteManVar puts a length before the words so the reader knows how many follow.
            CommandParamWriter.WriteManVar(Data)
            CommandParamWriter.WriteManFix(CoverCoding)

            ' As in TagRead, 0 leaves the password out.
            If Gen2AccessPassword <> 0 Then
                CommandParamWriter.WriteOptFix(CByte(1), Gen2AccessPassword)
            End If

            Return StartTagWrite(CommandParamWriter.Data)
        End Function

        ''' <summary>
        ''' Must follow a TagWrite call, which creates TagWriteNtfEvent. Returns Nothing on timeout
        ''' or a notification of another type.
        ''' </summary>
        Public Function GetTagWriteNtf(ByVal Timeout_ms As Integer) As TagWriteNtf
            If TagWriteNtfEvent.WaitForNtf(Timeout_ms) Then
                Return TryCast(TagWriteNtfEvent.Ntf, TagWriteNtf)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Payload is sent as a four-byte mandatory parameter; a nonzero password becomes optional
        ''' parameter 1.
        ''' </summary>
        Public Function TagLock(ByVal Payload As UInt32, ByVal Gen2AccessPassword As UInt32) As Boolean
            Dim CommandParamWriter As New Mach1ParamWriter()
            CommandParamWriter.WriteManFix(Payload)

            If Gen2AccessPassword <> 0 Then
                CommandParamWriter.WriteOptFix(CByte(1), Gen2AccessPassword)
            End If

            Return StartTagLock(CommandParamWriter.Data)
        End Function

        ''' <summary>
        ''' Must follow TagLock, which creates TagLockNtfEvent.
        ''' </summary>
        Public Function GetTagLockNtf(ByVal Timeout_ms As Integer) As TagLockNtf
            If TagLockNtfEvent.WaitForNtf(Timeout_ms) Then
                Return TryCast(TagLockNtfEvent.Ntf, TagLockNtf)
            Else
                Return Nothing
            End If
        End Function
#End Region

        ''' <summary>
        ''' Creates the socket, connects with a 1000 ms wait, and on success starts the receive
        ''' loop. Failures are logged and leave IsConnected False rather than throwing.
        ''' </summary>
        Private Sub ModemConnectAsync()
            Dim State As New StateObject()

            Try
                ' Created first so the connection status notification, which can arrive as soon as
                ' receiving starts, has somewhere to go.
                SocketConnectionStatusNtfEvent = New NtfEvent()

                ' A new socket replaces any previous one. Send and receive timeouts of 1000 ms
                ' apply to blocking calls. NoDelay turns off Nagle batching so small command
                ' frames go out at once.
                MySocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                MySocket.ReceiveTimeout = LastCommandSyncTimeout_ms
                MySocket.SendTimeout = LastCommandSyncTimeout_ms
                MySocket.NoDelay = True

                ' BeginConnect accepts the address string and resolves it; the wait below turns it
                ' into a connect with a bounded time.
                Dim ConnectResult As IAsyncResult = MySocket.BeginConnect(mIPAddress, mPort, Nothing, Nothing)

                If ConnectResult IsNot Nothing Then
                    ' EndConnect runs only after the handle signals, and it rethrows a refused or
                    ' failed connection as a SocketException, caught below.
                    If ConnectResult.AsyncWaitHandle.WaitOne(LastCommandSyncTimeout_ms, False) Then
                        MySocket.EndConnect(ConnectResult)

                        ' The first receive; ReceiveCallback issues each later one, keeping
                        ' exactly one receive pending at a time.
                        MySocket.BeginReceive(State.Buffer, 0, _
                                              StateObject.BufferSize, _
                                              SocketFlags.None, _
                                              AddressOf ReceiveCallback, _
                                              State)
                    Else
                        ' On timeout the socket is closed, so IsConnected reports False.
                        MySocket.Close()
                    End If
                End If

            Catch sockEx As SocketException
                AppLogger.LogMsg(LogLevel.Critical, "Speedway exception: {0}", sockEx)


            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Critical, "Speedway exception: {0}", ex)
                ' Non-socket exceptions close the socket as well; socket exceptions are only
                ' logged.
                MySocket.Close()

            End Try
        End Sub

        ''' <summary>
        ''' Shared by both public SetGen2Params overloads. Response byte 0 means accepted. Bytes 1
        ''' to 4 are refusals kept as Success with a False return, and any other byte is
        ''' InvalidResponse.
        ''' </summary>
        Private Function SetGen2Params(ByVal CommandParams As Byte()) As Boolean
            Dim ReturnValue As Boolean = False

            Dim SetGen2ParamsCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                       OperationCmdCodes.SetGen2Params, _
                                                       CommandParams)
            Dim SetGen2ParamsResponse As Mach1Frame = Nothing
            If ExecuteCommand(SetGen2ParamsCommand, SetGen2ParamsResponse) Then
                Try
                    ' An empty response throws here and is reported below as InvalidResponse.
                    Select Case SetGen2ParamsResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True

                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case 2
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case 3
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case 4
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False

                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Shared by every inventory start. CommandParams may be Nothing for a plain inventory.
        ''' Response byte 0 means started, 1 to 4 are refusals, and anything else is
        ''' InvalidResponse. Results arrive later through InventoryNtfQueue.
        ''' </summary>
        Private Function StartInventory(ByVal CommandParams As Byte()) As Boolean
            Dim ReturnValue As Boolean = False

            Dim StartInventoryCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                        OperationCmdCodes.StartInventory, _
                                                        CommandParams)
            Dim StartInventoryResponse As Mach1Frame = Nothing
            If ExecuteCommand(StartInventoryCommand, StartInventoryResponse) Then
                Try
                    Select Case StartInventoryResponse.Data(0)
                        Case 0
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = True

                        Case 1
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case 2
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case 3
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case 4
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            ReturnValue = False

                        Case Else
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                            ReturnValue = False
                    End Select
                Catch
                    Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                End Try
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Only the command exchange is checked here; the read result comes through
        ''' TagReadNtfEvent.
        ''' </summary>
        Private Function StartTagRead(ByVal CommandParams As Byte()) As Boolean
            Dim TagReadCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                 OperationCmdCodes.TagRead, _
                                                 CommandParams)

            ' A fresh event discards the signal from any earlier read, so GetTagReadNtf cannot
            ' return a previous result.
            TagReadNtfEvent = New NtfEvent()

            Return ExecuteCommand(TagReadCommand, Nothing)
        End Function

        Private Function StartTagWrite(ByVal CommandParams As Byte()) As Boolean
            Dim TagWriteCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                  OperationCmdCodes.TagWrite, _
                                                  CommandParams)

            TagWriteNtfEvent = New NtfEvent()

            Return ExecuteCommand(TagWriteCommand, Nothing)
        End Function

        Private Function StartTagLock(ByVal CommandParams As Byte()) As Boolean
            Dim TagLockCommand As New Mach1Frame(CommandSetCodes.OperatingCmdSet, _
                                                 OperationCmdCodes.TagLock, _
                                                 CommandParams)

            TagLockNtfEvent = New NtfEvent()

            Return ExecuteCommand(TagLockCommand, Nothing)
        End Function

        ''' <summary>
        ''' Sends one frame and waits for the response with the same message id. On timeout it
        ''' checks for an invalid command notification that matches this frame's header. True means
        ''' only that a matching response arrived; callers interpret its content.
        ''' </summary>
        Private Function ExecuteCommand(ByVal CommandFrame As Mach1Frame, ByRef ResponseFrame As Mach1Frame) As Boolean
            ' Throws, rather than returning False, so a call made without a connection is visible
            ' to the caller.
            If Me.IsConnected = False Then
                Throw New InvalidOperationException("Attempted to execute command when not connected to modem.")
            End If

            Dim ReturnValue As Boolean = False

            ResponseFrame = Nothing

            Try
                ' A fresh event ensures the check below sees only an invalid command notification
                ' raised for this command.
                InvalidCommandNtfEvent = New NtfEvent()

                ' DataTransmit resets the response event before sending, so the wait below cannot
                ' return the previous command's frame.
                If DataTransmit(CommandFrame) Then
                    ' Waits up to 500 ms; the frame comes from the receive thread through
                    ' ResponseFrameEvent.
                    ResponseFrame = DataReceive(DefaultResponseWaitTimeout_ms)
                    If ResponseFrame IsNot Nothing Then
                        ' Matching on message id rejects a late response to an earlier command.
                        If ResponseFrame.MessageId = CommandFrame.MessageId Then
                            Me.mLastCommandStatusCode = CommandStatusCodes.Success
                            Return True
                        Else
                            ' A response for another message id ends with False, even though it
                            ' arrived in time.
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidResponse
                        End If
                    Else
                        ' With no response, the reader may have rejected the frame with a protocol
                        ' error notification instead.
                        Dim InvalidCommandNtf As InvalidCommandNtf = Nothing
                        ' A timeout of 0 only checks whether the notification has already arrived
                        ' during the 500 ms response wait.
                        If InvalidCommandNtfEvent.WaitForNtf(0) Then
                            InvalidCommandNtf = TryCast(InvalidCommandNtfEvent.Ntf, InvalidCommandNtf)
                        End If

                        ' The header comparison ties the rejection to this command and not to one
                        ' sent earlier.
                        If (InvalidCommandNtf IsNot Nothing) AndAlso (InvalidCommandNtf.RxHeader = CommandFrame.Header) Then
                            Me.mLastCommandStatusCode = CommandStatusCodes.InvalidCommand

                            ' A StopModem rejected while the reader is already Idle is still
                            ' reported as InvalidCommand, but it is not logged; this covers
                            ' Disconnect stopping a reader that was not running.
                            Dim ignoredStopModemCommand As UInt16 = Mach1Misc.BuildFrameHeader(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.StopModem)
                            Dim ignoreInvalidCommand As Boolean = ((InvalidCommandNtf.RxHeader = ignoredStopModemCommand) And (InvalidCommandNtf.State = ModemStates.Idle))

                            If Not ignoreInvalidCommand Then
                                AppLogger.LogMsg(LogLevel.Error, "Speedway invalid command (message id {0}): {1}", CommandFrame.MessageId, InvalidCommandNtf)
                            End If
                        Else
                            ' Neither a response nor a matching rejection arrived.
                            Me.mLastCommandStatusCode = CommandStatusCodes.ResponseTimeout
                            AppLogger.LogMsg(LogLevel.Error, "Speedway response timeout (message id {0})", CommandFrame.MessageId)
                        End If
                    End If
                Else
                    ' DataTransmit returns False when the send threw or wrote fewer bytes than the
                    ' frame holds.
                    Me.mLastCommandStatusCode = CommandStatusCodes.CommandFailed
                    AppLogger.LogMsg(LogLevel.Error, "Speedway command transmit failure (message id {0})", CommandFrame.MessageId)
                End If

            Catch ex As Exception
                ' An exception is logged and gives False; mLastCommandStatusCode keeps whatever
                ' value it had before the exception.
                AppLogger.LogMsg(LogLevel.Critical, "Speedway exception: {0}", ex)
            End Try

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Returns True only when Send reports every frame byte written. Exceptions, including the
        ''' 1000 ms send timeout, give False.
        ''' </summary>
        Private Function DataTransmit(ByVal Frame As Mach1Frame) As Boolean
            Try
                ' Reset happens before sending, because a response could arrive and signal the
                ' event before control returns from Send.
                Me.ResponseFrameEvent.FrameReceived.Reset()

                Dim FrameBytes As Byte() = Frame.GetFrameBytes
                Dim BytesSent As Integer = MySocket.Send(FrameBytes)
                ' A partial send returns False, since the reader cannot parse a truncated frame.
                If BytesSent = FrameBytes.Length Then

                    Return True
                End If

            Catch ex As Exception
            End Try

            Return False
        End Function

        ''' <summary>
        ''' With the default timeout of -1 this waits without limit; ExecuteCommand passes 500.
        ''' </summary>
        Private Function DataReceive(Optional ByVal Timeout_ms As Integer = -1) As Mach1Frame
            If Me.ResponseFrameEvent.FrameReceived.WaitOne(Timeout_ms, False) Then
                Return Me.ResponseFrameEvent.Frame
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Runs on a thread pool thread for each completed receive. It parses the bytes, then
        ''' starts the next receive, so all notifications and events are handled in order on this
        ''' chain.
        ''' </summary>
        Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
            Try
                ' Once the socket is disconnected or closed, no further receive is started and the
                ' chain ends.
                If MySocket.Connected Then
                    Dim State As StateObject = TryCast(ar.AsyncState, StateObject)

                    If State IsNot Nothing Then
                        Dim ErrorCode As SocketError
                        ' The overload with an error code returns the error as a value instead of
                        ' throwing it for socket-level errors.
                        Dim bytesRead As Integer = MySocket.EndReceive(ar, ErrorCode)
                        ' Zero bytes means the peer closed the connection. The chain stops here,
                        ' and no further responses or notifications are received.
                        If bytesRead > 0 And ErrorCode = SocketError.Success Then
                            ProcessReceivedData(State.Buffer, bytesRead)
                            ' Each receive gets a fresh array rather than reusing the one just
                            ' parsed.
                            State.Buffer = New Byte(8192) {}
                            MySocket.BeginReceive(State.Buffer, 0, _
                                                  StateObject.BufferSize, _
                                                  SocketFlags.None, _
                                                  AddressOf ReceiveCallback, _
                                                  State)
                        End If
                    End If
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Critical, "Speedway exception: {0}", ex)

            End Try
        End Sub

        ''' <summary>
        ''' Joins the leftover bytes with the new chunk, then extracts every complete frame.
        ''' Responses go to ResponseFrameEvent and all other frames to ProcessNotification.
        ''' </summary>
        Private Sub ProcessReceivedData(ByVal Data As Byte(), ByVal Length As Integer)
            ' Only the first Length bytes of Data are valid; the rest of the receive buffer is
            ' unused space.
            Dim Buffer As Byte() = ArrayEx.Join(RxAssemblyBuffer, RxAssemblyBuffer.Length, Data, Length)
            ' Buffer must shrink with each parsed frame for this loop to end. Whatever remains
            ' when TryParse returns Nothing is an incomplete frame kept for the next chunk.
            While Buffer.Length > 0
                Dim Frame As Mach1Frame = Mach1Frame.TryParse(Buffer)

                ' Not enough bytes for a whole frame; wait for more data.
                If Frame Is Nothing Then
                    Exit While

                ElseIf Frame.IsResponse = True Then
                    ' Only the latest response is kept; a second response in the same chunk
                    ' replaces the first before the waiter reads it.
                    ResponseFrameEvent.SetFrame(Frame)

                Else
                    ' Runs on the receive thread, so the next frame is not handled until this
                    ' returns.
                    ProcessNotification(Frame)
                End If
            End While

            ' Stores the unparsed tail; an empty array means every byte was consumed.
            RxAssemblyBuffer = Buffer
        End Sub

        ''' <summary>
        ''' Routes a notification by command set and message id. The whole body is wrapped in a Try
        ''' with an empty Catch, so a parse failure or a NtfEvent field that is still Nothing drops
        ''' the notification silently instead of ending the receive loop.
        ''' </summary>
        Private Sub ProcessNotification(ByVal Frame As Mach1Frame)
            Try
                ' The operating and management sets use separate message id enums, so the category
                ' decides how MID is cast.
                Select Case Frame.Category
                    Case CommandSetCodes.OperatingCmdSet
                        Select Case CType(Frame.MID, OperationNtfCodes)
                            Case OperationNtfCodes.AccumulationStatus
                                Dim AccumulationStatusData As AccumulationStatusNtf = AccumulationStatusNtf.Parse(Frame.Data)
                                If AccumulationStatusData IsNot Nothing Then
                                    ' Raised synchronously on the receive thread; further receives
                                    ' wait until handlers return.
                                    RaiseEvent AccumulationStatus(Me, AccumulationStatusData)
                                End If

                            Case OperationNtfCodes.AntennaAlert
                                Dim AntennaAlertData As AntennaAlertNtf = AntennaAlertNtf.Parse(Frame.Data)
                                If AntennaAlertData IsNot Nothing Then
                                    RaiseEvent AntennaAlert(Me, AntennaAlertData)
                                End If

                            Case OperationNtfCodes.CheckAntenna
                                Dim CheckAntennaNtf As CheckAntennaNtf = CheckAntennaNtf.Parse(Frame.Data)
                                ' CheckAntennaNtfEvent exists only after CheckAntenna has been
                                ' called; before that the SetNtf call throws and the notification
                                ' is dropped.
                                CheckAntennaNtfEvent.SetNtf(CheckAntennaNtf)

                            Case OperationNtfCodes.Inventory
                                Dim InventoryNtf As InventoryNtf = InventoryNtf.Parse(Frame.Data)
                                If InventoryNtf IsNot Nothing Then
                                    ' Unparseable inventory notifications are skipped rather than
                                    ' queued.
                                    InventoryNtfQueue.Enqueue(InventoryNtf)
                                End If

                            ' Parsed only; the result is not stored or raised.
                            Case OperationNtfCodes.InventoryStatus
                                InventoryStatusNtf.Parse(Frame.Data)

                            Case OperationNtfCodes.ModemStopped
                                Dim ModemStoppedNtf As ModemStoppedNtf = ModemStoppedNtf.Parse(Frame.Data)
                                ' Stored even when Parse returns Nothing; ModemStopAndWait's
                                ' TryCast then yields Nothing and it waits again.
                                ModemStoppedNtfEvent.SetNtf(ModemStoppedNtf)

                            Case OperationNtfCodes.RFSurvey
                                RFSurveyNtf.Parse(Frame.Data)

                            Case OperationNtfCodes.SetRegulatoryRegion
                                Dim SetRegulatoryRegionNtf As SetRegulatoryRegionNtf = SetRegulatoryRegionNtf.Parse(Frame.Data)
                                ' A Nothing parse result is stored here as well, and
                                ' SetRegulatoryRegionAndWait reports it as InvalidResponse.
                                SetRegulatoryRegionNtfEvent.SetNtf(SetRegulatoryRegionNtf)

                            Case OperationNtfCodes.TagRead
                                Dim TagReadNtf As TagReadNtf = TagReadNtf.Parse(Frame.Data)
                                TagReadNtfEvent.SetNtf(TagReadNtf)

                            Case OperationNtfCodes.TagWrite
                                Dim TagWriteNtf As TagWriteNtf = TagWriteNtf.Parse(Frame.Data)
                                TagWriteNtfEvent.SetNtf(TagWriteNtf)

                            Case OperationNtfCodes.TagLock
                                Dim TagLockNtf As TagLockNtf = TagLockNtf.Parse(Frame.Data)
                                TagLockNtfEvent.SetNtf(TagLockNtf)

                            Case OperationNtfCodes.TagKill
                                Dim TagKillNtf As TagKillNtf = TagKillNtf.Parse(Frame.Data)
                                TagKillNtfEvent.SetNtf(TagKillNtf)

                            Case OperationNtfCodes.TagCustom
                                Dim TagCustomNtf As TagCustomNtf = TagCustomNtf.Parse(Frame.Data)
                                TagCustomNtfEvent.SetNtf(TagCustomNtf)
                        End Select

                    Case CommandSetCodes.ManagementCmdSet
                        Select Case CType(Frame.MID, ManagementNtfCodes)
                            Case ManagementNtfCodes.SocketConnectionStatus
                                Dim SocketConnectionStatus As SocketConnectionStatusNtf = SocketConnectionStatusNtf.Parse(Frame.Data)
                                ' SocketConnectionStatusNtfEvent is created by ModemConnectAsync
                                ' before the socket connects, so this notification always has an
                                ' event to go to.
                                SocketConnectionStatusNtfEvent.SetNtf(SocketConnectionStatus)

                            Case ManagementNtfCodes.SystemError
                                ' System error, temperature, GPI and status report notifications
                                ' are parsed but their results are not kept.
                                SystemErrorNtf.Parse(Frame.Data)

                            Case ManagementNtfCodes.BootModem
                                Dim BootModemNtf As BootModemNtf = BootModemNtf.Parse(Frame.Data)
                                BootModemNtfEvent.SetNtf(BootModemNtf)

                            Case ManagementNtfCodes.TemperatureAlert
                                TemperatureAlertNtf.Parse(Frame.Data)

                            Case ManagementNtfCodes.GPIAlert
                                GPIAlertNtf.Parse(Frame.Data)

                            Case ManagementNtfCodes.StatusReport
                                StatusReportNtf.Parse(Frame.Data)

                        End Select

                    ' Protocol errors are handed to ExecuteCommand through InvalidCommandNtfEvent,
                    ' where the header is matched against the command just sent.
                    Case CommandSetCodes.Mach1ProtocolError
                        Dim InvalidCommand As InvalidCommandNtf = InvalidCommandNtf.Parse(Frame.Data)
                        If InvalidCommand IsNot Nothing Then
                            Dim ignoredStopModemCommand As UInt16 = Mach1Misc.BuildFrameHeader(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.StopModem)
                            Dim IgnoreInvalidCommand As Boolean = ((InvalidCommand.RxHeader = ignoredStopModemCommand) And (InvalidCommand.State = ModemStates.Idle))

                            ' Replaces any earlier rejection; ExecuteCommand creates a new event
                            ' for each command, so only the current command's rejection is seen.
                            InvalidCommandNtfEvent.SetNtf(InvalidCommand)
                        End If
                End Select

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Maps the last status code to text. Codes without their own case are formatted with the
        ''' enum name, for example InvalidCommand becomes "Error InvalidCommand".
        ''' </summary>
        Private Function GetCommandStatusMessage(ByVal StatusCode As CommandStatusCodes) As String
            Select Case StatusCode
                Case CommandStatusCodes.Success
                    Return "Success"
                Case CommandStatusCodes.InvalidResponse
                    Return "Invalid response"
                Case CommandStatusCodes.ResponseTimeout
                    Return "Timeout"
                Case CommandStatusCodes.CommandNtfNotReceived
                    Return "Command notification not received"
                Case Else
                    Return String.Format("Error {0}", StatusCode)
            End Select
        End Function

    End Class

End Namespace
