Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports RenleTro.MicroIO
Imports RenleTro.RENTAVIK
Imports Xunit

''' <summary>Every test here uses TCP port 14220 (the I/O board's port), so they never run in parallel.</summary>
<CollectionDefinition("Port14220", DisableParallelization:=True)>
Public Class Port14220Collection
End Class

<Collection("Port14220")>
Public Class IOBoardTests
    Private Const Port As Integer = 14220

    Private Shared Function WaitFor(cond As Func(Of Boolean), Optional ms As Integer = 10000) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(ms)
        While Not cond()
            If DateTime.Now > until Then Return False
            System.Threading.Thread.Sleep(50)
        End While
        Return True
    End Function

    Private Shared Function StartBoard(logFile As String) As StandIn
        Return New StandIn("IOBoardStandIn", "--log """ & logFile & """", Port)
    End Function

    Private Shared Function LogText(logFile As String) As String
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    ' A session as initiator and one as listener start a channel, exchange a MSG and its RPY,
    ' and closing the initiator closes the listener.
    <Fact>
    Public Sub SessionsExchangeMessageAndReplyOnAChannel()
        Dim listenerTask = Task.Run(Function() Session.CreateListener(Port))
        Dim initiator As Session = Nothing
        Assert.True(WaitFor(Function()
                                initiator = Session.CreateInitiator("127.0.0.1", Port)
                                Return initiator IsNot Nothing
                            End Function))
        Assert.True(listenerTask.Wait(5000))
        Dim listener As Session = listenerTask.Result
        Dim listenerClosed As Boolean = False
        AddHandler listener.Closed, Sub(s) listenerClosed = True
        AddHandler listener.ChannelStarted,
            Sub(ch) AddHandler ch.MSGReceived, Sub(c, m) m.SendRPY("pong " & m.Payload)

        Dim started = Task.Run(Sub() listener.Start())
        initiator.Start()
        Assert.True(started.Wait(5000))
        Dim chan As Channel = initiator.StartChannel()
        Dim reply As New Reply()
        chan.SendMSG("ping", reply)

        Assert.True(reply.WaitForReply(5000))
        Assert.Equal(MessageType.RPY, reply.Type)
        Assert.Equal("pong ping", reply.Payload)

        ' Past the last channel number, closed numbers are given out again and the open one is
        ' passed over.
        Dim last As Channel = Nothing
        For i As Integer = 1 To 130
            last = initiator.StartChannel()
            If i < 130 Then last.Close()
        Next
        Assert.NotEqual(chan.Number, last.Number)
        Dim again As New Reply()
        last.SendMSG("again", again)
        Assert.True(again.WaitForReply(5000))
        Assert.Equal("pong again", again.Payload)
        initiator.Close()
        Assert.True(WaitFor(Function() listenerClosed, 5000))

        ' A host that does not answer is given up after the session's own wait.
        Using silent As New SilentPort()
            Dim sw = Stopwatch.StartNew()
            Assert.Null(Session.CreateInitiator("127.0.0.1", silent.Port))
            Assert.True(sw.ElapsedMilliseconds < 10000, "CreateInitiator waited for the system's connect timeout")
        End Using

        ' A listener waited on with a timeout gives up when no one connects.
        Dim idle As Socket = Session.ListenerCreate(0)
        Try
            Assert.True(Task.Run(Function() Session.ListenerWait(idle, 200)).Wait(5000), "ListenerWait ignored its timeout")
        Finally
            idle.Close()
        End Try
    End Sub

    ' The session's frames on the wire carry the header its own receiver parses, and a frame that
    ' arrives one byte at a time is still taken (here the peer's greeting, which Start waits for).
    <Fact>
    Public Sub SessionWritesParsableHeadersAndTakesSplitFrames()
        Dim server As New TcpListener(IPAddress.Loopback, Port)
        server.Start()
        Try
            Dim session As Session = Session.CreateInitiator("127.0.0.1", Port)
            Using peer As TcpClient = server.AcceptTcpClient()
                Dim started = Task.Run(Sub() session.Start())
                Dim s = peer.GetStream()
                Dim buf(255) As Byte
                s.ReadTimeout = 5000
                Dim n = s.Read(buf, 0, buf.Length)
                Dim greeting = "<RPY 0 0 12>" & vbCrLf & "<greeting />"
                Assert.Equal(greeting, Encoding.ASCII.GetString(buf, 0, n))
                For Each b In Encoding.ASCII.GetBytes(greeting)
                    s.Write({b}, 0, 1)
                    s.Flush()
                    System.Threading.Thread.Sleep(2)
                Next
                Dim sw = Stopwatch.StartNew()
                Assert.True(started.Wait(8000))
                Assert.True(sw.ElapsedMilliseconds < 5000, "Start waited for its timeout: the split greeting was not taken")
            End Using
        Finally
            server.Stop()
        End Try
    End Sub

    ' RENTAVIKControl's receiver takes the "@type,chan,seq,len,payload" packets its sender
    ' writes, split anywhere, after stray bytes and after an empty packet; its sender numbers the
    ' packets it sends.
    <Fact>
    Public Sub RentavikControlReceiverTakesWhatItsSenderWrites()
        Dim server As New TcpListener(IPAddress.Loopback, Port)
        server.Start()
        Dim ctl As New Mobile_Cart.RENTAVIKControl(IPAddress.Loopback)
        Dim got As New List(Of String)
        AddHandler ctl.DataReceived, Sub(c, type, chan, payload)
                                         SyncLock got
                                             got.Add(type & chan & ":" & payload)
                                         End SyncLock
                                     End Sub
        Try
            ctl.Start()
            Using peer As TcpClient = server.AcceptTcpClient()
                Dim s = peer.GetStream()
                s.ReadTimeout = 5000
                Dim buf(255) As Byte
                Dim n = s.Read(buf, 0, buf.Length)
                Assert.Equal("@v,0,0,3,EOM", Encoding.ASCII.GetString(buf, 0, n))
                System.Threading.Thread.Sleep(200) ' the io thread counts its hello after sending it
                ctl.SendPacket("IOCNTRL", 1, "x")
                n = s.Read(buf, 0, buf.Length)
                Assert.Equal("@IOCNTRL,1,1,1,x", Encoding.ASCII.GetString(buf, 0, n))

                Dim wire = Encoding.ASCII.GetBytes("junk@i,1,0,0,@p,2,1,5,a,@b,")
                For i = 0 To wire.Length - 1 Step 3
                    s.Write(wire, i, Math.Min(3, wire.Length - i))
                    s.Flush()
                    System.Threading.Thread.Sleep(5)
                Next
                Assert.True(WaitFor(Function() got.Count >= 2, 5000))
                Assert.Equal({"i1:", "p2:a,@b,"}, got.ToArray())
            End Using
        Finally
            ctl.StopWithWait()
            server.Stop()
        End Try
    End Sub

    ' G400_IO connects to the board, an input change fed to the board raises InputChanged
    ' with its index and state, and the ready output reaches the board.
    <Fact>
    Public Sub G400IOReportsInputsAndSetsOutputs()
        Dim logFile = Path.GetTempFileName()
        Using board = StartBoard(logFile)
            Dim io As New G400_IO("127.0.0.1", Port)
            Dim connected As Boolean = False
            Dim change As InputChange = Nothing
            AddHandler io.ConnectionStatusChanged, Sub(s, c) connected = c
            AddHandler io.InputChanged, Sub(s, e) change = e
            io.Start()
            Try
                Assert.True(WaitFor(Function() connected))
                board.Process.StandardInput.WriteLine("0 0")
                Assert.True(WaitFor(Function() change IsNot Nothing, 5000))
                Assert.Equal(CByte(0), change.Index)
                Assert.Equal(CByte(0), change.State)
                Assert.Equal(&HFFFE, change.InputRegister)

                io.SetSystemReadyState(True)
                io.SetSystemReadyState(False)
                Assert.True(WaitFor(Function() LogText(logFile).Contains("OUTPUT 0 1" & Environment.NewLine & "OUTPUT 0 0"), 5000))

                ' RabbitIOBase_NEW speaks the same session: an acknowledged output reads back.
                Dim rabbit As New Mobile_Cart.RabbitIOBase_NEW()
                rabbit.Connect("127.0.0.1")
                rabbit.Output(2) = True
                Assert.True(rabbit.Output(2))
                rabbit.Disconnect()
            Finally
                io.ShutdownWithWait(5000)
            End Try
            Assert.False(connected)
        End Using
        File.Delete(logFile)
    End Sub

    ' G400_IO reports a board that goes away and reconnects when it is back, sending the
    ' ready state it was last given.
    <Fact>
    Public Sub G400IOReconnectsToARestartedBoard()
        Dim logFile = Path.GetTempFileName()
        Dim io As New G400_IO("127.0.0.1", Port)
        Dim connected As Boolean = False
        AddHandler io.ConnectionStatusChanged, Sub(s, c) connected = c
        Try
            Using board = StartBoard(logFile)
                io.Start()
                Assert.True(WaitFor(Function() connected))
            End Using
            Assert.True(WaitFor(Function() Not connected, 5000))
            io.SetSystemReadyState(True)
            Using board = StartBoard(logFile)
                Assert.True(WaitFor(Function() connected))
                Assert.True(WaitFor(Function() LogText(logFile).Contains("OUTPUT 0 1"), 5000))
            End Using
        Finally
            io.ShutdownWithWait(5000)
        End Try
        File.Delete(logFile)
    End Sub

    ' RabbitIO over RENTAVIKControl: connects, takes the board's initial state and an input change,
    ' sets an output; after the board restarts it is connected again (what Reset Fault checks).
    <Fact>
    Public Sub RabbitIOExchangesWithTheBoardAndReconnects()
        Dim logFile = Path.GetTempFileName()
        Dim rabbit As New Mobile_Cart.RabbitIO()
        Dim scans As New List(Of Boolean)
        AddHandler rabbit.ProductScanStateChanged, Sub(st)
                                                       SyncLock scans
                                                           scans.Add(st)
                                                       End SyncLock
                                                   End Sub
        Assert.False(rabbit.IsConnected)
        Try
            Using board = StartBoard(logFile)
                rabbit.Connect("127.0.0.1")
                Assert.True(rabbit.IsConnected)
                Assert.True(WaitFor(Function() scans.Count >= 1, 5000))
                board.Process.StandardInput.WriteLine("0 0")
                Assert.True(WaitFor(Function() scans.Count >= 2, 5000))
                Assert.Equal({True, False}, scans.ToArray())
                Assert.True(rabbit.ProductScan)

                rabbit.Output(3) = True
                Assert.True(WaitFor(Function() LogText(logFile).Contains("OUTPUT 3 1"), 5000))
                Assert.True(rabbit.Output(3))
            End Using
            Assert.True(WaitFor(Function() Not rabbit.IsConnected, 5000))
            Using board = StartBoard(logFile)
                Assert.True(WaitFor(Function() rabbit.IsConnected))
            End Using
        Finally
            rabbit.Disconnect()
        End Try
        File.Delete(logFile)
    End Sub
End Class
