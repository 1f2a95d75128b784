' Stands in for the cart's sensor I/O board on TCP (default 127.0.0.1:14220). It speaks both forms
' the program's I/O classes send:
'  - the RENTAVIK session (RenleTro.RENTAVIK.Session, used by RenleTro.MicroIO.G400_IO and
'    RabbitIOBase_NEW): header "<TYPE chan seq size>" CR LF, then the payload; greeting RPY on
'    channel 0, <start number='n'/> and <close .../> on channel 0, XML commands on the app channel
'    (set-output, start-channel-monitor) answered with DATAOK, input changes sent as MSG
'    <channel-status>;
'  - the "@type,chan,seq,len,payload" framing of MobileCart's RENTAVIKControl (RabbitIO): "v"
'    hello answered, IOCNTRL commands SetOutpState / SetAnalogOutp / QryInitState, input changes
'    sent as "i" packets <InpStateChnd>.
' Input changes come from console lines or from lines appended to a file (--inputs FILE):
'   "<index> <state>"  one input (state 0 = active, 1 = released), e.g. "0 0"
'   "reg <value>"      the whole input register at once (decimal or 0x hex)
' Every output the board is told to set is written to stdout and, with --log FILE, to that file,
' as "OUTPUT <index> <0|1>" (or "ANALOG <channel> <value>").
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' Main reads the option pairs, starts background threads for console lines and, when given, the
''' followed inputs file, then accepts loopback connections without end, serving each one on its own
''' thread. Serve picks the protocol from the first non-blank character a connection sends: '&lt;'
''' makes a RentavikClient and '@' a RabbitClient. It then adds that client to the shared Clients
''' list and passes it that read and each later one, until the peer disconnects or Receive returns
''' False. Both input sources go through HandleInputLine, which changes the shared 16-bit register
''' under Lock and then pushes the change to a copy of the client list, so the sends to clients run
''' outside that lock. Each client keeps its unparsed text in Buffer, waits until a whole frame has
''' arrived before handling it, and funnels its writes through Send, which serializes them.
''' </summary>
Module Program

    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly Lock As New Object()
    Private ReadOnly Clients As New List(Of BoardClient)
    Private InputRegister As Integer = &HFFFF
    Private LogFile As String

    Function Main(args As String()) As Integer
        Dim port As Integer = 14220
        Dim inputsFile As String = Nothing
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--inputs" : inputsFile = args(i + 1)
                Case "--log" : LogFile = args(i + 1)
                Case "--register" : InputRegister = ParseNumber(args(i + 1))
            End Select
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("# I/O board stand-in listening on 127.0.0.1:{0}", port)

        StartThread(AddressOf ReadConsole)
        If inputsFile IsNot Nothing Then StartThread(Sub() FollowFile(inputsFile))

        Do
            Dim tcp As TcpClient = listener.AcceptTcpClient()
            StartThread(Sub() Serve(tcp))
        Loop
    End Function

    Private Sub StartThread(body As ThreadStart)
        Dim t As New Thread(body)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Function ParseNumber(text As String) As Integer
        text = text.Trim()
        If text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToInt32(text.Substring(2), 16)
        Return CInt(text)
    End Function

    Private Sub ReadConsole()
        Try
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                HandleInputLine(line)
                line = Console.ReadLine()
            End While
        Catch ex As Exception
            Console.WriteLine("# console: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>Takes the lines appended to the file, as `tail -f` would.</summary>
    Private Sub FollowFile(path As String)
        Dim pos As Long = 0
        Dim pending As String = ""
        Do
            Try
                If File.Exists(path) Then
                    Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        If fs.Length < pos Then pos = 0
                        fs.Seek(pos, SeekOrigin.Begin)
                        Dim sr As New StreamReader(fs, Latin1)
                        pending &= sr.ReadToEnd()
                        pos = fs.Length
                    End Using
                    Dim nl As Integer = pending.IndexOf(vbLf)
                    While nl >= 0
                        HandleInputLine(pending.Substring(0, nl))
                        pending = pending.Substring(nl + 1)
                        nl = pending.IndexOf(vbLf)
                    End While
                End If
            Catch ex As Exception
                Console.WriteLine("# inputs file: {0}", ex.Message)
            End Try
            Thread.Sleep(200)
        Loop
    End Sub

    Private Sub HandleInputLine(line As String)
        Dim parts As String() = line.Trim().Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 OrElse parts(0).StartsWith("#") Then Return
        Try
            Dim oldReg, newReg, index, state As Integer
            SyncLock Lock
                oldReg = InputRegister
                If parts(0).ToLowerInvariant() = "reg" AndAlso parts.Length >= 2 Then
                    InputRegister = ParseNumber(parts(1)) And &HFFFF
                    index = &HFF : state = &HFF
                ElseIf parts.Length >= 2 Then
                    index = ParseNumber(parts(0))
                    state = If(ParseNumber(parts(1)) = 0, 0, 1)
                    If index < 0 OrElse index > 15 Then Throw New ArgumentException("input index must be 0..15")
                    InputRegister = (InputRegister And Not (1 << index)) Or (state << index)
                Else
                    Throw New ArgumentException("expected '<index> <state>' or 'reg <value>'")
                End If
                newReg = InputRegister
            End SyncLock
            Console.WriteLine("# INPUT register 0x{0:X4}", newReg)
            For Each c As BoardClient In Snapshot()
                c.ReportInputs(index, state, oldReg, newReg)
            Next
        Catch ex As Exception
            Console.WriteLine("# bad input line '{0}': {1}", line, ex.Message)
        End Try
    End Sub

    Private Function Snapshot() As List(Of BoardClient)
        SyncLock Lock
            Return New List(Of BoardClient)(Clients)
        End SyncLock
    End Function

    Public Function CurrentRegister() As Integer
        SyncLock Lock
            Return InputRegister
        End SyncLock
    End Function

    Public Sub LogOutput(line As String)
        SyncLock Lock
            Console.WriteLine(line)
            If LogFile IsNot Nothing Then File.AppendAllText(LogFile, line & Environment.NewLine)
        End SyncLock
    End Sub

    Private Sub Serve(tcp As TcpClient)
        Dim client As BoardClient = Nothing
        Dim ep As String = "?"
        Try
            ep = tcp.Client.RemoteEndPoint.ToString()
            Dim stream As NetworkStream = tcp.GetStream()
            Dim buf(4095) As Byte
            Do
                Dim n As Integer = stream.Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                Dim text As String = Latin1.GetString(buf, 0, n)
                If client Is Nothing Then
                    If text.Trim() = "" Then Continue Do
                    Dim first As Char = text.TrimStart()(0)
                    If first = "<"c Then
                        client = New RentavikClient(stream)
                    ElseIf first = "@"c Then
                        client = New RabbitClient(stream)
                    Else
                        Continue Do
                    End If
                    Console.WriteLine("# CONNECT {0} {1}", client.Kind, ep)
                    SyncLock Lock
                        Clients.Add(client)
                    End SyncLock
                End If
                If Not client.Receive(text) Then Exit Do
            Loop
        Catch ex As Exception
            Console.WriteLine("# {0}: {1}", ep, ex.Message)
        Finally
            If client IsNot Nothing Then
                SyncLock Lock
                    Clients.Remove(client)
                End SyncLock
                Console.WriteLine("# DISCONNECT {0} {1}", client.Kind, ep)
            End If
            tcp.Close()
        End Try
    End Sub

    Public Function Xml(text As String) As XmlElement
        Dim d As New XmlDocument()
        d.XmlResolver = Nothing
        d.LoadXml(text)
        Return d.DocumentElement
    End Function

    Public Function ChildText(e As XmlElement, name As String) As String
        Dim n As XmlNode = e.SelectSingleNode(name)
        If n Is Nothing Then Return ""
        Return n.InnerText.Trim()
    End Function

    Public Function Bit(text As String) As Integer
        Select Case text.ToLowerInvariant()
            Case "true", "1" : Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>One connected program: collects its bytes into frames and answers them.</summary>
    Public MustInherit Class BoardClient
        Protected ReadOnly Stream As NetworkStream
        Protected Buffer As String = ""
        Private ReadOnly SendLock As New Object()

        Protected Sub New(s As NetworkStream)
            Stream = s
        End Sub

        Public MustOverride ReadOnly Property Kind As String
        ''' <summary>Takes received text; False when the program asked to close.</summary>
        Public MustOverride Function Receive(text As String) As Boolean
        Public MustOverride Sub ReportInputs(index As Integer, state As Integer, oldReg As Integer, newReg As Integer)

        Protected Sub Send(text As String)
            Dim b As Byte() = Encoding.UTF8.GetBytes(text)
            SyncLock SendLock
                Stream.Write(b, 0, b.Length)
            End SyncLock
        End Sub
    End Class

    ''' <summary>The RENTAVIK session form (listener side).</summary>
    Public Class RentavikClient
        Inherits BoardClient

        Private ReadOnly Monitored As New List(Of Integer)
        Private ReadOnly SeqByChannel As New Dictionary(Of Integer, Integer)

        Public Sub New(s As NetworkStream)
            MyBase.New(s)
            SendFrame("RPY", 0, 0, "<greeting />")
        End Sub

        Public Overrides ReadOnly Property Kind As String
            Get
                Return "rentavik"
            End Get
        End Property

        Private Sub SendFrame(type As String, chan As Integer, seq As Integer, payload As String)
            Send(String.Format("<{0} {1} {2} {3}>", type, chan, seq, payload.Length) & vbCrLf & payload)
        End Sub

        Public Overrides Function Receive(text As String) As Boolean
            Buffer &= text
            Do
                Dim lt As Integer = Buffer.IndexOf("<"c)
                If lt < 0 Then Buffer = "" : Return True
                Buffer = Buffer.Substring(lt)
                Dim gt As Integer = Buffer.IndexOf(">"c)
                If gt < 0 OrElse Buffer.Length < gt + 3 Then Return True
                Dim f As String() = Buffer.Substring(1, gt - 1).Split(" "c)
                Dim chan, seq, size As Integer
                If f.Length <> 4 OrElse Not Integer.TryParse(f(1), chan) OrElse Not Integer.TryParse(f(2), seq) _
                   OrElse Not Integer.TryParse(f(3), size) OrElse Buffer.Substring(gt + 1, 2) <> vbCrLf Then
                    Console.WriteLine("# bad RENTAVIK header '{0}'", Buffer.Substring(0, gt + 1))
                    Buffer = Buffer.Substring(1)
                    Continue Do
                End If
                If Buffer.Length < gt + 3 + size Then Return True
                Dim payload As String = Buffer.Substring(gt + 3, size)
                Buffer = Buffer.Substring(gt + 3 + size)
                If f(0) = "MSG" AndAlso Not HandleMsg(chan, seq, payload) Then Return False
            Loop
        End Function

        Private Function HandleMsg(chan As Integer, seq As Integer, payload As String) As Boolean
            Dim e As XmlElement
            Try
                e = Xml(payload)
            Catch ex As XmlException
                SendFrame("ERR", chan, seq, "500, """ & ex.Message & """")
                Return True
            End Try
            If chan = 0 Then
                Select Case e.Name
                    Case "start"
                        SendFrame("RPY", 0, seq, "")
                    Case "close"
                        SendFrame("RPY", 0, seq, "")
                        If e.GetAttribute("number") = "" Then Return False
                        SyncLock Monitored
                            Monitored.Remove(CInt(e.GetAttribute("number")))
                        End SyncLock
                    Case Else
                        SendFrame("ERR", 0, seq, "501, ""unknown request""")
                End Select
                Return True
            End If
            Select Case e.Name
                Case "set-output"
                    LogOutput(String.Format("OUTPUT {0} {1}", ChildText(e, "channel-num"), Bit(ChildText(e, "input-state"))))
                    SendFrame("DATAOK", chan, seq, "")
                Case "start-channel-monitor"
                    SyncLock Monitored
                        If Not Monitored.Contains(chan) Then Monitored.Add(chan)
                    End SyncLock
                    SendFrame("DATAOK", chan, seq, "")
                Case Else
                    SendFrame("ERR", chan, seq, "501, ""unknown command " & e.Name & """")
            End Select
            Return True
        End Function

        Public Overrides Sub ReportInputs(index As Integer, state As Integer, oldReg As Integer, newReg As Integer)
            Dim payload As String = String.Format("<channel-status><channel-num>{0}</channel-num><input-state>{1}</input-state><input-register>{2}</input-register></channel-status>", index, state, newReg)
            Dim chans As List(Of Integer)
            SyncLock Monitored
                chans = New List(Of Integer)(Monitored)
            End SyncLock
            For Each c As Integer In chans
                Dim seq As Integer = 0
                SyncLock SeqByChannel
                    SeqByChannel.TryGetValue(c, seq)
                    SeqByChannel(c) = (seq + 1) Mod 256
                End SyncLock
                SendFrame("MSG", c, seq, payload)
            Next
        End Sub
    End Class

    ''' <summary>The "@type,chan,seq,len,payload" form of RENTAVIKControl.</summary>
    Public Class RabbitClient
        Inherits BoardClient

        Private Seq As Integer = 0

        Public Sub New(s As NetworkStream)
            MyBase.New(s)
        End Sub

        Public Overrides ReadOnly Property Kind As String
            Get
                Return "rabbit"
            End Get
        End Property

        Private Sub SendPacket(type As String, chan As Integer, payload As String)
            Dim s As Integer
            SyncLock Me
                s = Seq
                Seq = (Seq + 1) Mod 256
            End SyncLock
            Send(String.Format("@{0},{1},{2},{3},{4}", type, chan, s, payload.Length, payload))
        End Sub

        Public Overrides Function Receive(text As String) As Boolean
            Buffer &= text
            Do
                Dim at As Integer = Buffer.IndexOf("@"c)
                If at < 0 Then Buffer = "" : Return True
                Buffer = Buffer.Substring(at)
                Dim commas As New List(Of Integer)
                Dim p As Integer = 0
                While commas.Count < 4
                    p = Buffer.IndexOf(","c, p + 1)
                    If p < 0 Then Return True
                    commas.Add(p)
                End While
                Dim f As String() = Buffer.Substring(1, commas(3) - 1).Split(","c)
                Dim chan, size As Integer
                If Not Integer.TryParse(f(1), chan) OrElse Not Integer.TryParse(f(3), size) Then
                    Console.WriteLine("# bad @ header '{0}'", Buffer.Substring(0, commas(3)))
                    Buffer = Buffer.Substring(1)
                    Continue Do
                End If
                If Buffer.Length < commas(3) + 1 + size Then Return True
                Dim payload As String = Buffer.Substring(commas(3) + 1, size)
                Buffer = Buffer.Substring(commas(3) + 1 + size)
                HandlePacket(f(0), chan, payload)
            Loop
        End Function

        Private Sub HandlePacket(type As String, chan As Integer, payload As String)
            If type = "v" Then
                SendPacket("v", 0, "EOM")
                Return
            End If
            If type <> "IOCNTRL" Then
                Console.WriteLine("# unexpected packet type '{0}'", type)
                Return
            End If
            Dim e As XmlElement = Xml(payload)
            Select Case e.Name
                Case "SetOutpState"
                    LogOutput(String.Format("OUTPUT {0} {1}", ChildText(e, "InputIndex"), Bit(ChildText(e, "State"))))
                Case "SetAnalogOutp"
                    LogOutput(String.Format("ANALOG {0} {1}", ChildText(e, "ChannelIndex"), ChildText(e, "Voltage")))
                Case "QryInitState"
                    Dim reg As Integer = CurrentRegister()
                    For i As Integer = 0 To 15
                        SendState(i, (reg >> i) And 1)
                    Next
                Case Else
                    Console.WriteLine("# unknown IOCNTRL command '{0}'", e.Name)
            End Select
        End Sub

        Private Sub SendState(index As Integer, state As Integer)
            SendPacket("i", 1, String.Format("<InpStateChnd><InputIndex>{0}</InputIndex><State>{1}</State></InpStateChnd>", index, state))
        End Sub

        Public Overrides Sub ReportInputs(index As Integer, state As Integer, oldReg As Integer, newReg As Integer)
            For i As Integer = 0 To 15
                If ((oldReg Xor newReg) >> i And 1) <> 0 OrElse i = index Then SendState(i, (newReg >> i) And 1)
            Next
        End Sub
    End Class

End Module
