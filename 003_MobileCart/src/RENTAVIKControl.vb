' Keeps a TCP link to one remote end point (port 14220 unless another is given) and exchanges
' comma-separated ASCII packets with it. Start launches a background thread that connects, sets
' TCP keep-alive, sends a "v" packet and raises StatusChanged. That thread then feeds each
' received chunk through a byte-at-a-time parser whose state survives between chunks, so a packet
' may arrive split across reads. Completed packets go to ProcessRxPacket, which raises
' DataReceived for nonzero channels. After each connection attempt or lost link the thread tries
' again until Stop or StopWithWait sets stopEvent, and both events are raised on that thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports RenleTro.Logger
Imports System.Runtime.CompilerServices

Public Class RENTAVIKControl

    ''' <summary>
    ''' Fields of one parsed packet, filled in step by step by HandleRxData; chanNum, seqNum and
    ''' payloadLen are not cleared by reset and are simply overwritten by the next packet.
    ''' </summary>
    Public Class RxPacket
        Public type As String
        Public chanNum As Byte
        Public seqNum As Byte
        Public payloadLen As Integer
        Public payload As String
    End Class

    ''' <summary>
    ''' Parser state carried across Receive calls: state is the current step (0 to 4, or 6), and
    ''' dataBuf collects the characters of the field being read.
    ''' </summary>
    Public Class RxPacketState
        Public state As Integer
        Public dataBuf As StringBuilder
        Public packet As RxPacket
        Public Sub New()
            Me.state = 0
            Me.dataBuf = New StringBuilder
            Me.packet = New RxPacket
        End Sub
        ''' <summary>
        ''' Clears only type and payload, so a zero-length packet reaches ProcessRxPacket with
        ''' payload Nothing.
        ''' </summary>
        Public Sub reset()
            Me.state = 0
            Me.dataBuf.Length = 0
            Me.packet.type = Nothing
            Me.packet.payload = Nothing
        End Sub
    End Class


    ''' <summary>
    ''' &amp;H378C is 14220.
    ''' </summary>
    Public Const DefaultPortNum As Integer = &H378C
    Private Const ReceiveBufferSize As Integer = &H800
    Private m_remoteEndPoint As IPEndPoint
    Private stopEvent As ManualResetEvent
    Private ioThread As Thread
    Private tcpSocket As Socket = Nothing
    Private txSocketError As SocketError
    Private rxSocketError As SocketError
    ''' <summary>
    ''' In VB the bound is the highest index, so the buffer holds ReceiveBufferSize + 1 = 2049
    ''' bytes, and Receive asks for up to rxBuf.Length bytes.
    ''' </summary>
    Private rxBuf() As Byte = New Byte(ReceiveBufferSize) {}
    ''' <summary>
    ''' Counter that SendPacket writes into each outgoing packet, wrapping from 255 back to 0.
    ''' </summary>
    Private seqNum As Byte = 0
    ''' <summary>
    ''' Passed to SetKeepAliveTimeout: 20000 ms before the first probe and 5000 ms between probes.
    ''' </summary>
    Private Const DefaultKeepAliveDelay As UInt32 = &H4E20
    Private Const DefaultKeepAliveInterval As UInt32 = &H1388
    ''' <summary>
    ''' Shared across calls to HandleRxData, so a packet interrupted at the end of one chunk resumes
    ''' in the next.
    ''' </summary>
    Private rxState As RxPacketState = New RxPacketState

    ''' <summary>
    ''' Both delegates are invoked synchronously on the io thread, so handlers block further
    ''' receiving until they return.
    ''' </summary>
    Public Delegate Sub DataReceivedDelegate(ByVal sender As RENTAVIKControl, ByVal type As String, ByVal chanNum As Integer, ByVal payload As String)
    Public Delegate Sub StatusChangedDelegate(ByVal sender As RENTAVIKControl, ByVal isConnected As Boolean)

    Public Event StatusChanged As StatusChangedDelegate
    Public Event DataReceived As DataReceivedDelegate

#Region " public properties "

    '
    ' Return connection status
    '
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Socket.Connected reflects the outcome of the last socket operation, so it can still
            ' read True after the peer has gone until a Receive or Send notices.
            If (tcpSocket IsNot Nothing) Then
                Return (tcpSocket.Connected())
            End If
            Return False
        End Get
    End Property

    '
    ' Return remote end point information
    '
    Public ReadOnly Property RemoteEndPoint() As IPEndPoint
        Get
            Return Me.m_remoteEndPoint
        End Get
    End Property

    '
    ' Return IP address of remote end point
    '
    Public ReadOnly Property RemoteIPAddress() As IPAddress
        Get
            If (Me.m_remoteEndPoint IsNot Nothing) Then
                Return Me.m_remoteEndPoint.Address
            End If
            ' IPAddress.None stands for no end point; the constructors always set one, so this
            ' path is only reachable if m_remoteEndPoint is cleared.
            Return IPAddress.None
        End Get
    End Property

    '
    ' Return TCP port number of remote end point
    '
    Public ReadOnly Property RemotePort() As Integer
        Get
            If (Me.m_remoteEndPoint IsNot Nothing) Then
                Return Me.m_remoteEndPoint.Port
            End If
            Return -1
        End Get
    End Property

#End Region

#Region " public functions "

    Public Sub New(ByVal IPAddress As System.Net.IPAddress)
        Me.m_remoteEndPoint = New IPEndPoint(IPAddress, DefaultPortNum)
        AppLogger.LogMsg(LogLevel.INFO, "RENTAVIK remote end point is at {0}", Me.RemoteIPAddress.ToString)
    End Sub

    Public Sub New(ByVal IPAddress As System.Net.IPAddress, ByVal PortNum As Integer)
        Me.m_remoteEndPoint = New IPEndPoint(IPAddress, PortNum)
        AppLogger.LogMsg(LogLevel.INFO, "RENTAVIK remote end point is at {0}", Me.RemoteIPAddress.ToString)
    End Sub

    ''' <summary>
    ''' Must run before Stop or StopWithWait, because stopEvent and ioThread are created here and
    ''' both of those methods use them.
    ''' </summary>
    Public Sub Start()
        AppLogger.LogMsg(LogLevel.INFO, "Starting RENTAVIK container at {0}", Me.RemoteIPAddress.ToString)
        Me.stopEvent = New ManualResetEvent(False)
        Me.ioThread = New Thread(AddressOf Me.ThreadProc)
        Me.ioThread.Name = "RENTAVIKContainer." + Me.RemoteIPAddress.ToString
        Me.ioThread.Start()
    End Sub

    Public Sub [Stop]()
        AppLogger.LogMsg(LogLevel.INFO, "Stopping RENTAVIK container at {0}", Me.RemoteIPAddress.ToString)
        Me.StopInternal()
    End Sub

    ''' <summary>
    ''' Join blocks the caller until ThreadProc has left its reconnect loop, so it must not be
    ''' called from a DataReceived or StatusChanged handler, which runs on that same thread.
    ''' </summary>
    Public Sub StopWithWait()
        AppLogger.LogMsg(LogLevel.INFO, "Stopping RENTAVIK container at {0}", Me.RemoteIPAddress.ToString)
        Me.StopInternal()
        Me.ioThread.Join()
    End Sub

#End Region

#Region " private functions "

    '
    ' Packet format is:
    '
    '   +--------------+---------------+------------+----------------+---//--+
    '   | Packet Type  |  Channel Num. |   SeqNum   |  Payload Len.  |  Pay- |
    '   | (alpha text) | (ascii digit) | (#Braces)  | (# Octets)     |  load |
    '   +--------------+---------------+------------+----------------+---//--+
    '  ASCII             ASCII          ASCII        ASCII
    '
    ' The packet type, channel number, sequence number, and payload length
    ' are coded in ASCII and separated by a comma (hex 0x2C). The
    ' packet type is a string of letters (a..z, A..Z). The channel
    ' number is an ASCII digit (0..9). The sequence number is an ASCII
    ' digit (0..9, etc.) The payload length is an ASCII number giving
    ' the length of the payload in octets. The payload itself is then
    ' optionally present. The length of the payload may be specified
    ' as zero in which case no data is to be expected in the payload.
    '
    Public Sub SendPacket(ByVal type As String, ByVal chanNum As Integer, ByVal payload As String)
        ' With seqNum 0, SendPacket("v", 0, "EOM") sends "@v,0,0,3,EOM"; the length is counted in
        ' characters, which equals the byte count only for ASCII text.
        Me.SendASCII("@" + type + "," + CStr(chanNum) + "," + CStr(seqNum) + "," + CStr(payload.Length) + "," + payload)
        ' The sum is computed as an Integer, so 255 + 1 = 256 becomes 0 through Mod rather than
        ' overflowing the Byte.
        seqNum = CByte((seqNum + 1) Mod 256)
    End Sub

    Private Sub ThreadProc()
        Try
            AppLogger.LogMsg(LogLevel.INFO, "Io thread started for RENTAVIK container at {0}", Me.RemoteIPAddress.ToString)

            ' Loop While checks stopEvent only after each attempt, so at least one connect is
            ' tried and a stop takes effect once the current connection ends.
            Do ' re-connect
                Try
                    ' A fresh socket is created for every attempt, and IsConnected and
                    ' StopInternal always act on the latest one.
                    tcpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    tcpSocket.Connect(Me.m_remoteEndPoint)

                    If (tcpSocket.Connected) Then

                        AppLogger.LogMsg(LogLevel.INFO, "RENTAVIK connection established at {0}", Me.RemoteIPAddress.ToString)

                        SetKeepAliveTimeout(tcpSocket, DefaultKeepAliveDelay, DefaultKeepAliveInterval)
                        ' A timeout of 0 makes Receive wait indefinitely; the loop ends when the
                        ' peer closes or StopInternal shuts the socket down.
                        tcpSocket.ReceiveTimeout = 0
                        Try
                            ' The "v" packet goes out before StatusChanged(True), so listeners
                            ' only hear of the link once it has been used.
                            Me.SendPacket("v", 0, "EOM")
                            RaiseEvent StatusChanged(Me, True)

                            Do While tcpSocket.Connected()
                                Dim numBytes As Integer = tcpSocket.Receive(rxBuf, 0, rxBuf.Length, SocketFlags.None, rxSocketError)
                                If (rxSocketError = SocketError.Success) Then
                                    If (numBytes >= 0) Then
                                        If (0 < numBytes) Then
                                            HandleRxData(rxBuf, numBytes)
                                        Else
                                            ' A zero-byte read means the other side closed the
                                            ' stream in an orderly way.
                                            Exit Do ' the board closed the connection
                                        End If
                                    Else
                                        AppLogger.LogMsg(LogLevel.INFO, "Socket.Receive unexpectedly returned a negative value")
                                    End If
                                Else
                                    AppLogger.LogMsg(LogLevel.WARN, "Socket.Receive returned error. SocketError = {0}", rxSocketError)
                                End If
                            Loop
                            ' Only reached when the receive loop ends normally; if an exception
                            ' ends the connection, it is logged below and no StatusChanged(False)
                            ' is raised.
                            RaiseEvent StatusChanged(Me, False)
                        Catch ex As System.Net.Sockets.SocketException
                            AppLogger.LogMsg(LogLevel.ERRR, "SocketException, {0}, {1}", ex.ErrorCode, ex.Message)
                        Catch ex As System.Exception
                            AppLogger.LogMsg(LogLevel.ERRR, "Exception, {0}", ex.Message)
                        End Try
                        AppLogger.LogMsg(LogLevel.INFO, "RENTAVIK connection lost at {0}", Me.RemoteIPAddress.ToString)
                    Else
                        ' Avoids a tight retry loop when Connect returns without an exception but
                        ' also without a connection.
                        Thread.Sleep(1000)
                    End If

                Catch ex As System.Net.Sockets.SocketException
                    ' Error code 10060 is passed over without a log entry; every other code is
                    ' logged, and all codes lead to the same one-second pause.
                    Select Case ex.ErrorCode
                        Case 10060
                        Case Else
                            AppLogger.LogMsg(LogLevel.ERRR, "SocketException, {0}, {1}", ex.ErrorCode, ex.Message)
                    End Select
                    ' A refused connect fails at once, so pause as after a failed attempt.
                    Thread.Sleep(1000)

                Catch ex As System.Exception
                    AppLogger.LogMsg(LogLevel.ERRR, "Exception, {0}", ex.Message)
                End Try
            Loop While stopEvent.WaitOne(0, False) = False

            AppLogger.LogMsg(LogLevel.INFO, "Io thread exiting for RENTAVIK container at {0}", Me.RemoteIPAddress.ToString)

        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.ERRR, "Exception, {0}", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Setting stopEvent first ensures that, once the shutdown ends the current receive loop, the
    ''' Loop While test sees the stop request and does not reconnect.
    ''' </summary>
    Private Sub StopInternal()
        Me.stopEvent.Set()

        If (tcpSocket IsNot Nothing) AndAlso (tcpSocket.Connected) Then
            tcpSocket.Shutdown(SocketShutdown.Both)
        End If
    End Sub

    Private Sub SendASCII(ByVal str As String)
        Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes(str)
        Me.SendBytes(data, 0, data.Length)
    End Sub

    Private Sub SendBytes(ByVal data() As Byte, ByVal startIdx As Integer, ByVal numBytes As Integer)
        ' With this overload, a socket error is written to txSocketError instead of being thrown.
        Me.tcpSocket.Send(data, startIdx, numBytes, SocketFlags.None, txSocketError)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)> _
    Private Sub HandleRxData(ByVal data() As Byte, ByVal numBytes As Integer)
        Try
            Dim cc As Char

            ' Each byte is mapped to a Char by its code, and one byte is consumed per iteration.
            ' For "@i,2,7,3,abc" the states run 0→1 at '@', type "i" at the first ',', chanNum 2,
            ' seqNum 7, payloadLen 3, then state 6 collects "abc" and dispatches the packet.
            For Ix As Integer = 0 To numBytes - 1
                cc = Chr(data(Ix))
                Select Case rxState.state
                    ' Bytes between packets are dropped here while the parser stays in state 0.
                    Case 0 ' looking for '@'
                        If (cc = "@") Then
                            rxState.dataBuf.Length = 0
                            rxState.state = 1
                        Else
                            rxState.reset()
                        End If
                    Case 1 ' read until ','
                        If (Char.IsLetter(cc)) Then
                            rxState.dataBuf.Append(cc)
                        ElseIf (cc = ",") Then
                            rxState.packet.type = rxState.dataBuf.ToString()
                            rxState.dataBuf.Length = 0
                            rxState.state = 2
                        Else
                            AppLogger.LogMsg(LogLevel.WARN, "RENTAVIK rx packet parse abort; state #{0}; unexpected character '{1}'", rxState.state, Asc(cc).ToString("X2"))
                            rxState.reset()
                        End If
                    Case 2 ' read until ','
                        If (Char.IsDigit(cc)) Then
                            rxState.dataBuf.Append(cc)
                        ElseIf (cc = ",") Then
                            ' The digit run is converted to a Byte; an empty run or a value above
                            ' 255 throws, and the catch at the end of this method then skips the
                            ' rest of the chunk while rxState keeps its current step.
                            rxState.packet.chanNum = CType(rxState.dataBuf.ToString(), Byte)
                            rxState.dataBuf.Length = 0
                            rxState.state = 3
                        Else
                            AppLogger.LogMsg(LogLevel.WARN, "RENTAVIK rx packet parse abort; state #{0}; unexpected character '{1}'", rxState.state, Asc(cc).ToString("X2"))
                            rxState.reset()
                        End If
                    Case 3 ' read until ','
                        If (Char.IsDigit(cc)) Then
                            rxState.dataBuf.Append(cc)
                        ElseIf (cc = ",") Then
                            rxState.packet.seqNum = CType(rxState.dataBuf.ToString, Byte)
                            rxState.dataBuf.Length = 0
                            rxState.state = 4
                        Else
                            AppLogger.LogMsg(LogLevel.WARN, "RENTAVIK rx packet parse abort; state #{0}; unexpected character '{1}'", rxState.state, Asc(cc).ToString("X2"))
                            rxState.reset()
                        End If
                    Case 4 ' read until ','
                        If (Char.IsDigit(cc)) Then
                            rxState.dataBuf.Append(cc)
                        ElseIf (cc = ",") Then
                            ' The payload follows this ',' directly (as SendPacket writes it); the
                            ' length decides whether one follows.
                            rxState.packet.payloadLen = CType(rxState.dataBuf.ToString, Integer)
                            ' A zero length completes the packet at this ',', so the next byte is
                            ' looked for as a new '@'.
                            If (rxState.packet.payloadLen > 0) Then
                                rxState.dataBuf.Length = 0
                                rxState.state = 6
                            Else
                                rxState.dataBuf.Length = 0
                                ProcessRxPacket(rxState.packet)
                                rxState.reset()
                            End If
                        Else
                            AppLogger.LogMsg(LogLevel.WARN, "RENTAVIK rx packet parse abort; state #{0}; unexpected character '{1}'", rxState.state, Asc(cc).ToString("X2"))
                            rxState.reset()
                        End If
                    ' Payload bytes are taken as they come, including '@' and ','; the packet is
                    ' dispatched as soon as payloadLen characters are held.
                    Case 6
                        If (rxState.dataBuf.Length < rxState.packet.payloadLen) Then
                            rxState.dataBuf.Append(cc)
                        End If
                        If (rxState.dataBuf.Length = rxState.packet.payloadLen) Then
                            rxState.packet.payload = rxState.dataBuf.ToString()
                            ProcessRxPacket(rxState.packet)
                            rxState.reset()
                        End If
                    ' Only reached if state holds a value outside the steps above, such as 5.
                    Case Else
                        AppLogger.LogMsg(LogLevel.WARN, "RENTAVIK rx packet parse abort; state #{0}; unexpected character '{1}'", rxState.state, Asc(cc).ToString("X2"))
                        rxState.reset()
                End Select
            Next

        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.ERRR, "Exception, {0}", ex.Message)
        End Try

    End Sub

    Private Sub ProcessRxPacket(ByVal packet As RxPacket)
        Try
            ' Channel 0 packets of type i, v or p are accepted without raising any event; only
            ' other channels are passed to DataReceived listeners.
            If (packet.chanNum = 0) Then
                Select Case packet.type
                    Case "i", "v", "p"

                    Case Else
                        AppLogger.LogMsg(LogLevel.WARN, "Unexpected packet type '{0}' on channel 0", packet.type)
                End Select
            Else
                Select Case packet.type
                    Case "i", "v", "p"
                        RaiseEvent DataReceived(Me, packet.type, packet.chanNum, packet.payload)
                    Case Else
                        AppLogger.LogMsg(LogLevel.WARN, "Unexpected packet type '{0}' on channel 0", packet.type)
                End Select
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERRR, "Exception {0}", ex.Message)
        End Try
    End Sub

    Private Sub SetKeepAliveTimeout(ByVal sock As Socket, ByVal delay As UInt32, ByVal interval As UInt32)
        ' Twelve bytes holding three UInt32 values in order: enable flag, delay and interval, as
        ' expected by the KeepAliveValues control code.
        Dim inOptionValues(11) As Byte
        Dim kaEnable As UInt32
        ' Keep-alive is switched on only when both delay and interval are nonzero; with the
        ' defaults the flag is 1, the delay is 20000 and the interval is 5000.
        If (delay <> CType(0, UInt32)) And (interval <> CType(0, UInt32)) Then
            kaEnable = CType(1, UInt32)
        Else
            kaEnable = CType(0, UInt32)
        End If
        ' BitConverter writes in the machine's byte order.
        Array.Copy(BitConverter.GetBytes(kaEnable), 0, inOptionValues, 0, 4)
        Array.Copy(BitConverter.GetBytes(delay), 0, inOptionValues, 4, 4)
        Array.Copy(BitConverter.GetBytes(interval), 0, inOptionValues, 8, 4)
        Dim outOptionValues() As Byte = New Byte(3) {}
        sock.IOControl(IOControlCode.KeepAliveValues, inOptionValues, outOptionValues)
    End Sub

#End Region

End Class
