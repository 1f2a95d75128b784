Option Strict On
Option Explicit On
Option Infer Off

Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Text
Imports RenleTro.Logger

Namespace RENTAVIK

<CLSCompliant(True)> _
Public Class Session

    ''' <summary>
    ''' TCP port used by every factory method below when the caller gives none.
    ''' </summary>
    Public Const DefaultPort As Integer = 14220
    ''' <summary>
    ''' Highest channel number a session hands out; channel numbers travel as a single Byte, and
    ''' GetNextChannelNumber wraps around once it would pass this value.
    ''' </summary>
    Public Const MaxChannelNumber As Byte = 255
    ''' <summary>
    ''' Milliseconds CreateInitiator waits for the connect to finish before giving up on the host.
    ''' </summary>
    Private Const WaitTime As Integer = 5000

    Private m_Socket As Socket = Nothing
    Private m_RemoteEP As IPEndPoint
    Private m_RxThread As Thread
    Private m_ChannelZero As Channel
    ''' <summary>
    ''' Open data channels keyed by channel number; channel zero is held apart in m_ChannelZero and
    ''' is never stored here. The table is wrapped with Hashtable.Synchronized in the constructor
    ''' because the receive thread and callers both change it.
    ''' </summary>
    Private m_Channels As Hashtable
    ''' <summary>
    ''' Next channel number this side will propose. The initiator starts at 1 and the listener at 2,
    ''' and each step adds 2, so one side only uses odd numbers and the other only even ones.
    ''' </summary>
    Private m_NextChanNum As Byte
    ''' <summary>
    ''' Set to True by the receive thread once it starts, and set to False by Close or Terminate; it
    ''' stops the receive loop and makes any later Close or Terminate do nothing.
    ''' </summary>
    Private m_Running As Boolean
    Private Shared m_SyncObject As New Object()

    Public Delegate Sub ChannelClosedDelegate(ByVal Channel As Channel)
    Public Delegate Sub ChannelStartedDelegate(ByVal Channel As Channel)
    Public Delegate Sub ClosedDelegate(ByVal Session As Session)

    Public Event Closed As ClosedDelegate
    Public Event ChannelStarted As ChannelStartedDelegate
    Public Event ChannelClosed As ChannelClosedDelegate

    ' **************************************************************************
    ' Shared members

    Public Shared Function CreateInitiator(ByVal Host As String,
                                           Optional ByVal Port As Integer = DefaultPort
                                          ) As Session

        Try
            ' Create a socket connection
            Dim RemoteAddr As IPAddress = IPAddress.Parse(Host)
            Dim RemoteEP As New IPEndPoint(RemoteAddr, Port)
            Dim Skt As Socket = New Socket(RemoteEP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            Dim Result As IAsyncResult = Skt.BeginConnect(RemoteEP, Nothing, Nothing)
            If Result IsNot Nothing Then
                ' A host that does not answer in time is given up: closing the socket ends the
                ' pending connect, so EndConnect throws at once instead of waiting.
                If Not Result.AsyncWaitHandle.WaitOne(WaitTime, False) Then Skt.Close()
                ' EndConnect raises any connect failure, which the Catch below absorbs, so every
                ' failure path ends with the method returning Nothing.
                Skt.EndConnect(Result)
            End If
            If Skt.Connected Then
                ' The session is returned unstarted: the caller must call Start before channels
                ' can be opened.
                Return New Session(Skt, True)
            End If
        Catch ex As Exception
            ' Do nothing
        End Try

        Return Nothing

    End Function

    Public Shared Function CreateListener(Optional ByVal Port As Integer = DefaultPort) As Session

        Try
            ' Create a listening socket
            Dim ListenerSkt As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ListenerSkt.Bind(New IPEndPoint(IPAddress.Any, Port))
            ' Backlog of 10, but only the first connection accepted is used, because the listening
            ' socket is closed right after it.
            ListenerSkt.Listen(10)
            ' Create an asynchronous wait for connection
            Dim Result As IAsyncResult = ListenerSkt.BeginAccept(Nothing, Nothing)
            ' Wait indefinitely
            Dim Skt As Socket = Nothing
            ' This blocks the calling thread until a peer connects; Thread.Interrupt on that
            ' thread arrives as the ThreadInterruptedException handled below.
            If Result IsNot Nothing AndAlso Result.AsyncWaitHandle.WaitOne(Timeout.Infinite, False) Then
                Skt = ListenerSkt.EndAccept(Result)
            End If
            ' Close the listening socket
            ListenerSkt.Close()
            If Skt IsNot Nothing AndAlso Skt.Connected Then
                ' Keep-alive probes begin after 30000 ms of idle time and repeat every 5000 ms, so
                ' a dead peer is noticed while the receive thread sits blocked in Receive.
                ConfigureKeepAlive(Skt, 30000, 5000)
                Return New Session(Skt, False)
            End If
        Catch ex As System.Threading.ThreadInterruptedException
            Return Nothing
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Listener error: {0}", ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Unlike CreateListener, this returns the listening socket itself, so the caller can keep it
    ''' open and pass it to ListenerWait again for each new peer.
    ''' </summary>
    Public Shared Function ListenerCreate(Optional ByVal Port As Integer = DefaultPort) As Socket

        Try
            ' Create a listening socket
            Dim ListenerSkt As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ListenerSkt.Bind(New IPEndPoint(IPAddress.Any, Port))
            ListenerSkt.Listen(10)
            Return ListenerSkt
        Catch ex As System.Threading.ThreadInterruptedException
            ' Do nothing
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Listener error: {0}", ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the accepted socket, or Nothing when Timeout milliseconds pass with no connection or
    ''' when the accept fails; the listening socket stays open either way.
    ''' </summary>
    Public Shared Function ListenerWait(ByVal Listener As Socket, Optional ByVal Timeout As Integer = System.Threading.Timeout.Infinite) As Socket

        Try
            ' Create an asynchronous wait for connection
            Dim Result As IAsyncResult = Listener.BeginAccept(Nothing, Nothing)
            ' Wait up to Timeout (indefinitely by default)
            Dim Skt As Socket = Nothing
            If Result IsNot Nothing AndAlso Result.AsyncWaitHandle.WaitOne(Timeout, False) Then
                Skt = Listener.EndAccept(Result)
            End If
            Return Skt
        Catch ex As System.Threading.ThreadInterruptedException
            ' Do nothing
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Listener error: {0}", ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Wraps an already accepted socket as the listening side of a session (even channel numbers)
    ''' with the same keep-alive settings as CreateListener; a null or unconnected socket gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function ListenerConnect(ByVal LSocket As Socket) As Session

        If LSocket Is Nothing Then
            Return Nothing
        End If

        If LSocket.Connected Then
            ConfigureKeepAlive(LSocket, 30000, 5000)
            Return New Session(LSocket, False)
        End If

        Return Nothing

    End Function

    Public Shared Function ListenerWaitAndConnect(ByVal Listener As Socket,
                                                  Optional ByVal Timeout As Integer = System.Threading.Timeout.Infinite
                                                 ) As Session
        ' A timeout in ListenerWait yields Nothing, which ListenerConnect passes straight through
        ' as a Nothing session.
        Return ListenerConnect(ListenerWait(Listener, Timeout))
    End Function

    ' **************************************************************************
    ' Public Members

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return ((m_Socket IsNot Nothing) AndAlso m_Socket.Connected)
        End Get
    End Property

    Public ReadOnly Property RemoteEndPoint As IPEndPoint
        Get
            If m_RemoteEP IsNot Nothing Then
                Return m_RemoteEP
            Else
                ' When the constructor could not read an IPEndPoint from the socket, callers get
                ' IPAddress.None with port 0 instead of Nothing.
                Return New IPEndPoint(IPAddress.None, 0)
            End If
        End Get
    End Property

    Public ReadOnly Property RemoteIPAddress As IPAddress
        Get
            Dim IPEP As IPEndPoint = RemoteEndPoint
            If IPEP IsNot Nothing Then
                Return IPEP.Address
            Else
                Return IPAddress.None
            End If
        End Get
    End Property

    Public ReadOnly Property RemotePort() As Integer
        Get
            If RemoteEndPoint IsNot Nothing Then
                Return RemoteEndPoint.Port
            Else
                Return -1
            End If
        End Get
    End Property

    Public Sub Close()

        ' The m_Running check makes repeated calls harmless, and it also means a Close made before
        ' the receive thread has started does nothing.
        If m_Running Then
            ' A copy, since each Close takes its channel out of m_Channels
            For Each Ch As Channel In New ArrayList(m_Channels.Values)
                Ch.Close()
            Next
            ' Clears any channel whose Close did not take itself out of the table.
            m_Channels.Clear()
            If m_ChannelZero IsNot Nothing Then
                m_ChannelZero.Close()
                m_ChannelZero = Nothing
            End If
            ' Cleared before the socket is shut down, so the receive thread sees the failing
            ' Receive while m_Running is False and leaves its loop without calling Terminate.
            m_Running = False
            If IsConnected Then
                Try
                    m_Socket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                End Try
                Try
                    m_Socket.Close()
                Catch ex As Exception
                End Try
            End If
            ' Raised only on the first effective Close, because the m_Running check above gates
            ' the whole body.
            RaiseEvent Closed(Me)
        End If

    End Sub

    Public Function StartChannel() As Channel
        Return NewChannel()
    End Function

    ' **************************************************************************
    ' Protected Members

    Protected Friend Sub CloseChannel(ByVal Channel As Channel, ByVal Code As Integer)

        ' Build the CRX message
        Dim Msg As String = CloseMsg(Channel.Number, Code)
        ' The CRX goes out on channel zero, and the channel is removed from the table below
        ' whether or not the peer's RPY arrives within the 10000 ms wait.
        Dim Reply As New Reply()
        ' Send the CRX message
        m_ChannelZero.SendMSG(Msg, Reply)
        ' Wait for the matching RPY
        If Not Reply.WaitForReply(10000, False) Then
            AppLogger.LogMsg(LogLevel.Error, "Timeout waiting for RPY for CRX message")
        End If
        m_Channels.Remove(Channel.Number)
        ' Channel zero is not announced through ChannelClosed; its end is reported by the Closed
        ' event instead.
        If Channel.Number <> 0 Then
            RaiseEvent ChannelClosed(Channel)
        End If
    End Sub

    ''' <summary>
    ''' Callers run on their own threads while the receive thread owns reading, so this only writes
    ''' to the shared socket. True means one Send call accepted every byte; a lost connection or any
    ''' exception gives False.
    ''' </summary>
    Protected Friend Function SendFrame(ByVal f As Frame) As Boolean

        If IsConnected Then

            Try
                ' Trace the outgoing frame
                TraceFrame(">"c, f)

                ' Get the bytes to send
                Dim bytes() As Byte = f.GetBytes()
                Return (m_Socket.Send(bytes, 0, bytes.Length, SocketFlags.None) = bytes.Length)

            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Ends the session after a socket or protocol failure without sending any close messages. It
    ''' wakes every channel that is waiting for a reply, announces each channel as closed, then
    ''' raises Closed.
    ''' </summary>
    Protected Sub Terminate(ByVal Reason As String)

        If m_Running Then
            AppLogger.LogMsg(LogLevel.Critical, "Protocol error: {0}", Reason)
            ' Signal all Channels that we terminated
            For Each Ch As Channel In m_Channels.Values
                Ch.AbortPendingReply()
                RaiseEvent ChannelClosed(Ch)
            Next
            m_Channels.Clear()
            ' m_ChannelZero is dropped without being closed, because the connection is already
            ' unusable.
            m_ChannelZero = Nothing
            m_Running = False
            If m_Socket IsNot Nothing Then
                Try
                    m_Socket.Close()
                Catch ex As Exception
                End Try
                ' With m_Socket set to Nothing, IsConnected and SendFrame report the session as
                ' disconnected from here on.
                m_Socket = Nothing
            End If
            RaiseEvent Closed(Me)
        End If

    End Sub

    ' **************************************************************************
    ' Private Members

    Private Sub New(ByVal s As Socket, ByVal IsInitiator As Boolean)
        Me.m_Socket = s
        ' The peer's endpoint is captured once here, so the RemoteEndPoint property keeps working
        ' after the socket has been closed and released.
        Me.m_RemoteEP = TryCast(s.RemoteEndPoint, IPEndPoint)
        Me.m_ChannelZero = Nothing
        ' Synchronized so that additions made by the receive thread (AcceptChannel) and by callers
        ' (NewChannel) do not corrupt the table.
        Me.m_Channels = Hashtable.Synchronized(New Hashtable())
        ' The initiator proposes odd channel numbers (1, 3, 5, ...) and the listener even ones (2,
        ' 4, ...), so both sides can start channels without the numbers ever colliding.
        Me.m_NextChanNum = CByte(IIf(IsInitiator, 1, 2))
    End Sub

    Public Sub Start()
        StartSession()
    End Sub

    Private Sub StartSession()

        Dim res As New Reply()

        ' res is the Reply that channel zero completes when the peer's greeting arrives;
        ' StartSession waits on it at the end.
        m_ChannelZero = Channel.CreateChannelZero(Me, res)
        AddHandler m_ChannelZero.MSGReceived, AddressOf ChannelZeroMSGReceived
        ' The receive thread must be running before the greeting goes out, or the peer's greeting
        ' could arrive with nobody reading the socket.
        StartRxThread()
        SendGreeting()

        ' A timeout here is only logged: the session keeps running, and Start returns either way.
        If Not res.WaitForReply(10000, False) Then
            AppLogger.LogMsg(LogLevel.Error, "Timeout authenticating session")
        End If

    End Sub

    Private Sub StartRxThread()
        Me.m_RxThread = New Thread(AddressOf RxThreadProc)
        Me.m_RxThread.IsBackground = True
        ' The thread name includes the peer's endpoint, so each session's receive thread can be
        ' told apart in a debugger.
        Me.m_RxThread.Name = "RENTAVIK Thread - " + Me.m_Socket.RemoteEndPoint.ToString()
        Me.m_RxThread.Start()
    End Sub

    Private Sub RxThreadProc()

        Try
            ' Allocate buffer to receive incoming data
            Dim buf(8191) As Byte

            ' Set here rather than in StartSession, so m_Running only becomes True once the loop
            ' is actually running.
            m_Running = True
            ' Main loop
            While m_Running
                If m_Socket.Connected Then
                    Try
                        ' Receive will block until some data is available
                        Dim AvailBytes As Integer = m_Socket.Receive(buf, 0, buf.Length, SocketFlags.None)
                        ' Received bytes feed the parser, which keeps its state between calls, so
                        ' a frame can be split across several reads.
                        If AvailBytes > 0 Then
                            ReceiveBytes(buf, AvailBytes)
                        ElseIf m_Running And m_Channels.Count > 0 Then
                            Terminate("Socket disconnected while channels open")
                        Else
                            Exit While ' the peer closed the socket: nothing more will arrive
                        End If
                    Catch ex As SocketException
                        If m_Running Then
                            ' Terminate sets m_Running to False, so the loop ends after this pass;
                            ' when Close has already cleared m_Running, the error is ignored.
                            Terminate(String.Format("Socket error: {0}: {1}", ex.ErrorCode, ex.Message))
                        End If
                    Catch ex As Exception
                        If m_Running Then
                            Terminate(String.Format("Unhandled socket exception:: {0}", ex.Message))
                        End If
                    End Try
                Else
                    ' Terminate clears m_Running, so this branch runs at most once before the loop
                    ' ends.
                    Terminate("Socket disconnected")
                End If
            End While
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Receive thread error: {0}", ex.Message)
        End Try

    End Sub

    Private Sub ChannelZeroMSGReceived(ByVal Channel As Channel, ByVal Message As Message)

        ' The only type of message received on channel zero should be XML command frames

        Try

            ' Load the XML in the message payload
            Dim d As New XmlDocument()
            ' With no resolver, external DTDs and entities that the peer's XML refers to are never
            ' fetched.
            d.XmlResolver = Nothing
            d.LoadXml(Message.Payload)

            Dim n As XmlElement = d.DocumentElement
            If n IsNot Nothing Then

                ' Dispatch is on the root element name, lowercased, so "<Start>" and "<start>" are
                ' handled alike; any other name is ignored.
                Select Case n.Name.ToLower
                    Case "greeting"
                        ' Nothing to do
                    Case "start" ' Profile Exchange: the peer starts a channel (StartMsg)
                        ' Check the profile supported is TRANSFER
                        Dim val As Byte = 0
                        Try
                            ' A missing attribute gives an empty string, and CByte then throws, as
                            ' does any value above 255; both cases become 0, which is refused as
                            ' an invalid profile.
                            val = CByte(n.GetAttribute("number"))
                        Catch ex As Exception
                            val = 0
                        End Try
                        If val > 0 Then
                            ' Check that the NUMBER of the profile is supported
                            If (val And &H1) = (m_NextChanNum And &H1) Then
                                Dim str As String = IIf((val And &H1) = 0, "TRANSFER.", "INFO.").ToString
                                Message.SendRPY(ErrorMsg(501, "Profile not supported: " + str))
                            Else
                                AcceptChannel(Message, val)
                            End If
                        Else
                            Message.SendRPY(ErrorMsg(501, "Profile not supported"))
                        End If
                    Case "close" ' CloseMsg: a channel, or the session when no number is given
                        ' Get the NUMBER attribute
                        Dim val As Byte = 0
                        Try
                            ' A close without a number attribute gives 0, which GetChannel maps to
                            ' channel zero, and HandleCloseRequest then treats that as a request
                            ' to close the whole session.
                            val = CByte(n.GetAttribute("number"))
                        Catch ex As Exception
                            val = 0
                        End Try
                        ' Get the CODE attribute
                        Dim cde As Integer = 0
                        Try
                            cde = CInt(n.GetAttribute("code"))
                        Catch ex As Exception
                            cde = 0
                        End Try
                        ' GetChannel only finds channel zero or channels in m_Channels, so a close
                        ' for an unknown number gets a 553 error reply.
                        If GetChannel(val) IsNot Nothing Then
                            HandleCloseRequest(Message, val, cde)
                        Else
                            Message.SendRPY(ErrorMsg(553, "Invalid channel number"))
                        End If
                End Select
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Error handling channel zero message: {0}", ex.Message)
        End Try

    End Sub

    Private Function SendGreeting() As Boolean
        ' The greeting is sent as an RPY to a made-up MSG with number 0 on channel zero; the
        ' peer's side completes the Reply that StartSession waits on.
        Dim m As New Message(m_ChannelZero, MessageType.MSG, CByte(0), Nothing)
        m.SendRPY(GreetingMsg())
    End Function

    ''' <summary>
    ''' Proposes a new channel to the peer on channel zero and waits up to 10000 ms for the RPY. The
    ''' channel is created, registered and announced whether or not that reply arrives in time.
    ''' </summary>
    Private Function NewChannel() As Channel

        ' Get an available channel number
        Dim ChanNum As Byte = GetNextChannelNumber()
        ' Build a String message to send
        Dim ms As String = StartMsg(ChanNum)
        Dim r As New Reply()
        m_ChannelZero.SendMSG(ms, r)
        If Not r.WaitForReply(10000, False) Then
            AppLogger.LogMsg(LogLevel.Error, "Timeout waiting for RPY")
        End If

        Dim c As New Channel(Me, ChanNum)
        m_Channels.Add(c.Number, c)

        RaiseEvent ChannelStarted(c)

        Return c

    End Function

    ''' <summary>
    ''' The channel is registered before the empty RPY goes out, so frames the peer sends as soon as
    ''' it sees the reply find the channel in m_Channels.
    ''' </summary>
    Private Sub AcceptChannel(ByVal m As Message, ByVal ChanNum As Byte)
        Dim Ch As New Channel(Me, ChanNum)
        m_Channels.Add(Ch.Number, Ch)
        m.SendRPY("")
        RaiseEvent ChannelStarted(Ch)
    End Sub

    Private Sub HandleCloseRequest(ByVal m As Message, ByVal ChanNum As Byte, ByVal CloseCode As Integer)
        ' Number 0 in a close request means the whole session, as CloseMsg produces when it omits
        ' the number.
        If ChanNum = 0 Then
            CloseSessionByPeer(m)
        Else
            Dim Ch As Channel = TryCast(m_Channels(ChanNum), Channel)
            If Ch IsNot Nothing Then
                ' The empty RPY confirms the close. The code attribute passed in as CloseCode
                ' plays no part here.
                m.SendRPY("")
                m_Channels.Remove(ChanNum)
                RaiseEvent ChannelClosed(Ch)
            End If
        End If
    End Sub

    Private Sub CloseSessionByPeer(ByVal m As Message)

        ' The channels are announced and cleared before Close runs, so Close finds the table empty
        ' and sends no CRX for them.
        For Each Ch As Channel In m_Channels.Values
            RaiseEvent ChannelClosed(Ch)
        Next
        m_Channels.Clear()
        m.SendRPY("")
        ' Clearing channel zero before Close stops Close from closing it in turn, so no close
        ' message goes back for a session the peer is already ending.
        m_ChannelZero = Nothing
        Close()

    End Sub

    ''' <summary>
    ''' Returns the current m_NextChanNum and moves it forward by 2. For example, from 253 it moves
    ''' to 255; from 255 it wraps to 1, and from 254 to 2, so each side keeps its parity.
    ''' </summary>
    Private Function GetNextChannelNumber() As Byte
        Dim m As Byte = Me.m_NextChanNum
        ' Past MaxChannelNumber the numbers start again at this side's first (1 or 2), passing over
        ' channels that are still open
        Do
            If Me.m_NextChanNum <= MaxChannelNumber - 2 Then
                Me.m_NextChanNum += CByte(2)
            Else
                Me.m_NextChanNum = CByte(2 - (Me.m_NextChanNum And &H1))
            End If
        Loop While m_Channels.ContainsKey(Me.m_NextChanNum) AndAlso Me.m_NextChanNum <> m
        Return m
    End Function

    Private Function GreetingMsg() As String
        Return "<greeting />"
    End Function

    Private Function StartMsg(ByVal b As Byte) As String
        Return "<start number='" + b.ToString + "'/>"
    End Function

    ''' <summary>
    ''' For example, CloseMsg(3, 200) gives "&lt;close number='3' code='200'/&gt;", and CloseMsg(0,
    ''' 200) gives "&lt;close code='200'/&gt;", which the peer reads as a close of the whole
    ''' session.
    ''' </summary>
    Private Function CloseMsg(ByVal b As Byte, ByVal i As Integer) As String

        Dim ms As String = "<close"
        If b <> 0 Then
            ms += " number='" + b.ToString + "'"
        End If
        ms += " code='" + i.ToString + "'"
        ms = ms + "/>"

        Return ms

    End Function

    ''' <summary>
    ''' Builds the body of an error reply sent on channel zero, with b as the numeric code: 501 for
    ''' a refused start, 553 for a close of an unknown channel.
    ''' </summary>
    Private Function ErrorMsg(ByVal b As Integer, ByVal msg As String) As String

        msg = msg.Replace(">", "&amp;gt;")
        msg = msg.Replace("<", "&amp;lt;")
        msg = msg.Replace("&", "&amp;amp;")
        msg = msg.Replace("""", "&amp;quot;")
        msg = msg.Replace("'", "&amp;apos;")

        ' Build the error message
        Return "<error code='" + b.ToString + "'>" + msg + "</error>"

    End Function

    ' Receive raw bytes into state buffer.
    Private Sub ReceiveBytes(ByVal b() As Byte, ByVal c As Integer)

        ' Frames have the form "<TYPE channel msgno size>", then CR LF, then size payload bytes.
        ' For example, "<MSG 3 7 5>\r\nhello" goes through states 1 to 6 and posts a frame for
        ' channel 3, message 7, with payload "hello".
        Try
            For i As Integer = 0 To c - 1
                ' State 0: wait for '<'. 1: letters of the type. 2: channel digits. 3: message
                ' digits. 4: size digits. 5: the line end. 6: the payload.
                Select Case (m_RxState.State)
                    Case 0
                        If Chr(b(i)) = "<" Then
                            ' Any byte other than '<' between frames is dropped without being
                            ' logged.
                            m_RxState.DataBuf.Length = 0
                            m_RxState.State = 1
                        Else
                            m_RxState.Reset()
                        End If
                    Case 1
                        Dim c2 As Char = Chr(b(i))
                        If Char.IsLetter(c2) Then
                            m_RxState.DataBuf.Append(c2)
                        ElseIf c2 = " " Then
                            m_RxState.Type = m_RxState.DataBuf.ToString
                            m_RxState.DataBuf.Length = 0
                            m_RxState.State = 2
                        Else
                            LogPacketError(m_RxState.State, c2)
                            m_RxState.Reset()
                        End If
                    Case 2
                        Dim c2 As Char = Chr(b(i))
                        If Char.IsDigit(c2) Then
                            m_RxState.DataBuf.Append(c2)
                        ElseIf c2 = " " Then
                            ' A number above 255 makes CByte throw; the Catch at the end logs it,
                            ' and the rest of this buffer is not parsed.
                            m_RxState.ChanNum = CByte(m_RxState.DataBuf.ToString)
                            m_RxState.DataBuf.Length = 0
                            m_RxState.State = 3
                        Else
                            LogPacketError(m_RxState.State, c2)
                            m_RxState.Reset()
                        End If
                    Case 3
                        Dim c2 As Char = Chr(b(i))
                        If Char.IsDigit(c2) Then
                            m_RxState.DataBuf.Append(c2)
                        ElseIf c2 = " " Then
                            m_RxState.MsgNum = CByte(m_RxState.DataBuf.ToString)
                            m_RxState.DataBuf.Length = 0
                            m_RxState.State = 4
                        Else
                            LogPacketError(m_RxState.State, c2)
                            m_RxState.Reset()
                        End If
                    Case 4
                        Dim c2 As Char = Chr(b(i))
                        If Char.IsDigit(c2) Then
                            m_RxState.DataBuf.Append(c2)
                        ElseIf c2 = ">" Then
                            m_RxState.Size = CInt(m_RxState.DataBuf.ToString)
                            m_RxState.DataBuf.Length = 0
                            m_RxState.State = 5
                        Else
                            LogPacketError(m_RxState.State, c2)
                            m_RxState.Reset()
                        End If
                    Case 5
                        Dim c2 As Char = Chr(b(i))
                        ' A CR is accepted only as the first byte after '>', so both "\r\n" and a
                        ' bare "\n" end the header.
                        If c2 = vbCr Then
                            If m_RxState.DataBuf.Length = 0 Then
                                m_RxState.DataBuf.Append(c2)
                            Else
                                LogPacketError(m_RxState.State, c2)
                                m_RxState.Reset()
                            End If
                        ElseIf c2 = vbLf Then
                            ' A frame with size 0 has no payload and is posted as soon as the line
                            ' feed arrives.
                            If m_RxState.Size > 0 Then
                                m_RxState.DataBuf.Length = 0
                                m_RxState.State = 6
                            Else
                                m_RxState.DataBuf.Length = 0
                                m_RxState.PostFrame(Me)
                                m_RxState.Reset()
                            End If
                        Else
                            LogPacketError(m_RxState.State, c2)
                            m_RxState.Reset()
                        End If
                    Case 6
                        If m_RxState.DataBuf.Length < m_RxState.Size Then
                            ' Each byte becomes one Char through Chr, so the payload length
                            ' counted against Size is its length in bytes.
                            m_RxState.DataBuf.Append(Chr(b(i)))
                        End If
                        If m_RxState.DataBuf.Length = m_RxState.Size Then
                            m_RxState.PostFrame(Me)
                            m_RxState.Reset()
                        End If
                    Case Else
                        LogPacketError(m_RxState.State, Chr(b(i)))
                        m_RxState.Reset()
                End Select
            Next
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Error parsing received data: {0}", ex.Message)
        End Try

    End Sub

    Private Sub LogPacketError(ByVal s As Integer, ByVal c As Char)
        AppLogger.LogMsg(LogLevel.Error, "Error in packet state {0}. Character is {1}", s, Asc(c))
    End Sub

    Private Sub ReceiveFrame(ByVal f As Frame)

        If f IsNot Nothing Then
            Try
                ' Trace the incoming frame
                TraceFrame("<"c, f)

                ' A frame whose type converts to 0 is logged with its header and dropped, never
                ' reaching any channel.
                If CInt(f.Type) = 0 Then
                    AppLogger.LogMsg(LogLevel.Error, "Invalid frame type: {0}", f.BuildHeader())
                    Return
                End If

                ' Frames for channel zero go to m_ChannelZero directly, because channel zero is
                ' never stored in m_Channels.
                If f.Channel.Number = 0 Then
                    m_ChannelZero.PostFrame(f)
                Else
                    f.Channel.PostFrame(f)
                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Critical, "Error dispatching frame: {0}", ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Looks for the channel by scanning m_Channels values and comparing each Number; returns
    ''' Nothing when no channel has that number.
    ''' </summary>
    Private Function GetChannel(ByVal b As Byte) As Channel
        ' Return a reference to the channel indicated by ChanNum.  
        If b = 0 Then
            Return m_ChannelZero
        End If

        For Each Ch As Channel In m_Channels.Values
            If Ch.Number = b Then
                Return Ch
            End If
        Next

        Return Nothing

    End Function

    Private Sub TraceFrame(ByVal b As Char, ByVal f As Frame)
    End Sub

    ''' <summary>
    ''' Builds the 12-byte Windows tcp_keepalive block: the on/off flag, the idle time m, and the
    ''' probe interval i, each as a 4-byte value in the machine's byte order. Keep-alive is turned
    ''' off if either time is 0.
    ''' </summary>
    Private Shared Sub ConfigureKeepAlive(ByVal s As Socket, ByVal m As UInt32, ByVal i As UInt32)

        ' Set the Keep-Alive settings
        ' turn on KeepAlive
        Dim b() As Byte = New Byte(11) {}
        Dim kaOn As UInt32
        If m <> 0UL And i <> 0UL Then
            kaOn = 1UI
        Else
            kaOn = 0UI
        End If
        Array.Copy(BitConverter.GetBytes(kaOn), 0, b, 0, 4)
        Array.Copy(BitConverter.GetBytes(m), 0, b, 4, 4)
        Array.Copy(BitConverter.GetBytes(i), 0, b, 8, 4)
        Dim retBytes(3) As Byte
        s.IOControl(IOControlCode.KeepAliveValues, b, retBytes)

    End Sub

    ' ======================================================================
    '  RxPacketState class
    ' ======================================================================

    Public Class RxPacketState
        Public State As Integer = 0
        Public DataBuf As New StringBuilder()
        Public Type As String
        Public ChanNum As Byte
        Public MsgNum As Byte
        Public Size As Integer

        ''' <summary>
        ''' Size is not cleared here, because state 4 always sets it again before anything reads it.
        ''' </summary>
        Public Sub Reset()
            State = 0
            DataBuf.Length = 0
            Type = Nothing
            ChanNum = 0
            MsgNum = 0
        End Sub

        Public Sub PostFrame(ByVal s As Session)
            Dim c As Channel = s.GetChannel(Me.ChanNum)
            ' A frame for a channel number that is neither zero nor open is dropped without a log
            ' entry.
            If c IsNot Nothing Then
                s.ReceiveFrame(New Frame(c, Frame.GetMessageType(Me.Type), Me.MsgNum, Me.DataBuf.ToString))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One parser state per session, used only by the receive thread; it carries a partly read
    ''' frame from one Receive call to the next.
    ''' </summary>
    Private m_RxState As RxPacketState = New RxPacketState()
End Class

End Namespace
