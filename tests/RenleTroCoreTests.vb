Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal
Imports Xunit

' Logging fan-out by level
Public Class RenleTroLoggerTests
    <Fact>
    Public Sub FileLoggerWritesTheDailyFileForMessagesAtOrAboveItsLevel()
        ' Each run gets its own folder under the temp path, so leftover daily files from earlier
        ' runs cannot add lines to the count checked below.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "renletro-log-" & Guid.NewGuid().ToString("N"))
        ' The level Alert is the threshold: Fault must rank at least as severe to be written,
        ' while Error and Debug must rank below it and be dropped.
        Dim fl As New FileLogger(LogLevel.Alert, dir, "Cart")
        ' AppLogger is shared by every logger added to it, so the file logger only sees messages
        ' sent between Add and the Remove in the Finally block.
        AppLogger.Add(fl)
        Try
            ' The format arguments are applied before writing, so the line ends with "reader lost
            ' 7" rather than the raw pattern.
            AppLogger.LogMsg(LogLevel.Fault, "reader lost {0}", 7)
            AppLogger.LogMsg(LogLevel.Error, "not severe enough")
            AppLogger.LogMsg(LogLevel.Debug, "chatter")
        Finally
            AppLogger.Remove(fl)
        End Try
        ' The expected name is folder, prefix, ".Log.", the current date as yyyyMMdd and ".txt"; a
        ' run that crosses midnight would compute a different name.
        Dim file As String = Path.Combine(dir, "Cart.Log." & Date.Now.ToString("yyyyMMdd") & ".txt")
        Assert.Equal(file, fl.CurrentLogFileName)
        Dim lines As String() = IO.File.ReadAllLines(file)
        ' Only the Fault message passed the Alert threshold, so exactly one line must be in the
        ' file.
        Assert.Equal(1, lines.Length)
        Assert.EndsWith("Fault  reader lost 7", lines(0))
        ' The folder is deleted only after the asserts pass; a failing assert leaves it in the
        ' temp path.
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub LevelAliasesShareValuesAndSeverityOrders()
        ' The aliases must be the same enum values, not separate members, for these equality
        ' checks to hold.
        Assert.Equal(LogLevel.Error, LogLevel.ERRR)
        Assert.Equal(LogLevel.Error, LogLevel.Log_Error)
        Assert.Equal(LogLevel.Warning, LogLevel.WRN)
        Assert.Equal(LogLevel.Information, LogLevel.Info)
        ' Joining the enum values calls ToString on each, so the test expects every alias to print
        ' as its main name.
        Assert.Equal("Error Warning Information", String.Join(" ", LogLevel.ERR, LogLevel.WRN, LogLevel.Info))
        ' A lower numeric level means more severe: Fatal ranks highest and Debug lowest.
        Assert.True(LogLevel.Fatal < LogLevel.Alert AndAlso LogLevel.Alert < LogLevel.Error)
        Assert.True(LogLevel.Error < LogLevel.Warning AndAlso LogLevel.Information < LogLevel.Debug)
    End Sub

    <Fact>
    Public Sub GuiLoggerFillsTheListViewAndKeepsTheNewestRows()
        Using lv As New ListView()
            ' A GUILogger set to Warning lists Error and Warning but must drop Information.
            Dim gl As New GUILogger(LogLevel.Warning, lv)
            gl.LogMsg(LogLevel.Error, "tag {0} rejected", "X1")
            gl.LogMsg(LogLevel.Information, "dropped by level")
            Assert.Equal(1, lv.Items.Count)
            Assert.Equal("Error", lv.Items(0).SubItems(1).Text)
            Assert.Equal("tag X1 rejected", lv.Items(0).SubItems(2).Text)
            ' Error rows get a light pink background.
            Assert.Equal(Color.LightPink, lv.Items(0).BackColor)
            For i As Integer = 1 To 250
                gl.LogMsg(LogLevel.Warning, "w{0}", i)
            Next
            ' One Error row plus 250 warnings makes 251 rows logged, yet only 201 remain, and the
            ' newest, w250, must be the last row at index 200.
            Assert.Equal(201, lv.Items.Count)
            Assert.Equal("w250", lv.Items(200).SubItems(2).Text)
        End Using
    End Sub
End Class

' Named worker thread with shutdown
Public Class RenleTroThreadTests
    ''' <summary>
    ''' ThreadMain waits on ShutdownEvent for 10 ms per pass, so Loops grows about once per pass
    ''' until ShutdownWithWait sets the event.
    ''' </summary>
    Private Class Worker
        Inherits RenleTro.Threading.ThreadManager
        Public Loops As Integer
        Public Overrides ReadOnly Property Name As String
            Get
                Return "TestWorker"
            End Get
        End Property
        Protected Overrides Sub ThreadMain()
            Do Until ShutdownEvent.WaitOne(10)
                Loops += 1
            Loop
        End Sub
    End Class

    <Fact>
    Public Sub WorkerRunsUntilShutdownAndCanBeStartedAgain()
        Dim w As New Worker()
        w.Start()
        Assert.True(w.IsRunning)
        ' The 50 ms pause gives the worker several 10 ms passes, so Loops is above zero when
        ' checked.
        System.Threading.Thread.Sleep(50)
        w.ShutdownWithWait(2000)
        Assert.False(w.IsRunning)
        Assert.True(w.Loops > 0)
        ' A second Start after a completed shutdown must run the worker again, so a shut-down
        ' manager can be restarted.
        w.Start()
        Assert.True(w.IsRunning)
        w.ShutdownWithWait(2000)
        Assert.False(w.IsRunning)
    End Sub
End Class

' Array helpers, bit set, blocking queue, endian-aware reader/writer
Public Class RenleTroUtilityTests
    <Fact>
    Public Sub ByteWriterAndReaderAgreeOnByteOrder()
        ' With no argument ByteWriter writes most significant byte first: &H102 gives 1,2, the
        ' Int32 &H3040506 gives 3,4,5,6, the byte gives 7 and True gives 1.
        Dim bw As New ByteWriter()
        bw.Write(CUShort(&H102))
        bw.Write(&H3040506)
        bw.Write(CByte(7))
        bw.Write(True)
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6, 7, 1}, bw.Data)
        ' Passing True reverses the order, so &H102 becomes 2,1 and the UInt64 is written from
        ' &H88 down to &H11.
        Dim le As New ByteWriter(True)
        le.Write(CUShort(&H102))
        le.Write(CULng(&H1122334455667788UL))
        Assert.Equal(New Byte() {2, 1, &H88, &H77, &H66, &H55, &H44, &H33, &H22, &H11}, le.Data)

        ' Each reader must be given the same byte order as its writer; reading bw.Data as
        ' little-endian would give different values.
        Dim br As New ByteReader(bw.Data, False)
        Assert.Equal(CUShort(&H102), br.ReadUInt16())
        Assert.Equal(&H3040506, br.ReadInt32())
        Dim lr As New ByteReader(le.Data, True)
        Assert.Equal(CUShort(&H102), lr.ReadUInt16())
        Assert.Equal(&H1122334455667788UL, lr.ReadUInt64())
    End Sub

    <Fact>
    Public Sub BitSetHexRoundTripAndBitFields()
        Dim bs As New BitSet("3074257BF7194E4000001A85")
        Assert.Equal(96, bs.Size)
        Assert.Equal("3074257BF7194E4000001A85", bs.GetHexString())
        ' GetBits takes the high then the low bit index; bits 95 to 88 are the leading hex pair 30
        ' of the 96-bit value.
        Assert.Equal(&H30UL, bs.GetBits(95, 88))
        Assert.Equal(6789UL, bs.GetBits(37, 0))
        bs.SetBits(0UL, 37, 0)
        Assert.Equal(0UL, bs.GetBits(37, 0))
        ' GetBytes returns the least significant byte first, so "1234" gives &H34 then &H12.
        Assert.Equal(New Byte() {&H34, &H12}, New BitSet("1234").GetBytes())
        Dim wide As New BitSet("FF")
        ' The set keeps its 8-bit size, so a shift by 16 pushes every bit out and leaves zero.
        wide.LeftShift(16)
        Assert.Equal("00", wide.GetHexString())
    End Sub

    <Fact>
    Public Sub BlockingQueueIsFifoAcrossWrapAndTimesOut()
        ' The capacity is 2, so TryEnqueue on a full queue returns False instead of blocking.
        Dim q As New BlockingQueue(Of Integer)(2)
        q.Enqueue(1)
        q.Enqueue(2)
        Assert.False(q.TryEnqueue(3))
        Assert.Equal(1, q.Dequeue())
        ' After one Dequeue the freed slot is reused, and FIFO order must still hold across it: 2
        ' then 3.
        q.Enqueue(3)
        Assert.Equal(2, q.Dequeue())
        Assert.Equal(3, q.Dequeue())
        Assert.Throws(Of TimeoutException)(Function() q.Dequeue(20))
        ' This thread enqueues after about 50 ms, so the Dequeue with a 2000 ms timeout must wake
        ' on the enqueue and return 9.
        Dim t As New System.Threading.Thread(Sub()
                                          System.Threading.Thread.Sleep(50)
                                          q.Enqueue(9)
                                      End Sub)
        t.Start()
        Assert.Equal(9, q.Dequeue(2000))
        t.Join()
        q.Enqueue(4)
        q.Clear()
        ' Clear must empty the queue, so the Dequeue times out; running it in a task with a 2000
        ' ms wait makes a hang fail the test instead of blocking it.
        Assert.True(System.Threading.Tasks.Task.Run(Sub() Assert.Throws(Of TimeoutException)(Function() q.Dequeue(20))).Wait(2000))
    End Sub

    <Fact>
    Public Sub FunctionsFormatBytesAndReinterpretSignedBytes()
        ' AsString puts the prefix before each byte's two hex digits and the separator between
        ' bytes.
        Assert.Equal("0x01, 0xAB", New Byte() {1, &HAB}.AsString(", ", "0x"))
        Assert.Equal("01AB", New Byte() {1, &HAB}.AsString("", ""))
        ' The byte is reinterpreted as two's complement, so &HFF becomes -1 while 127 is
        ' unchanged.
        Assert.Equal(CSByte(-1), Functions.ByteToSByte(&HFF))
        Assert.Equal(CSByte(127), Functions.ByteToSByte(127))
        Assert.Equal(New Byte() {3, 2, 1}, ArrayEx.GetInReverse(New Byte() {1, 2, 3}))
        Assert.Equal(New Byte() {1, 2, 3}, ArrayEx.Join(New Byte() {1}, New Byte() {2, 3}))
    End Sub
End Class

' Byte streams over TCP with DataRx/LineRx events
Public Class RenleTroCommunicationsTests
    <Fact>
    Public Sub EthernetConnectionSendsAndSplitsReceivedLines()
        ' Port 0 lets the system choose a free loopback port, which is read back from
        ' LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim conn As New RenleTro.Communications.EthernetConnection()
        Dim lines As New Concurrent.BlockingCollection(Of String)
        AddHandler conn.LineRx, Sub(s, l) lines.Add(l)
        ' The delimiter is set before connecting so every received byte is split on CR LF.
        conn.LineDelimiter = vbCrLf
        Try
            Assert.True(conn.Connect("127.0.0.1", port))
            Using peer As TcpClient = listener.AcceptTcpClient()
                Dim ns As NetworkStream = peer.GetStream()
                Assert.True(conn.Send(New Byte() {65, 66, 13, 10}))
                Assert.True(conn.Send("CD" & vbCrLf))
                Dim got(7) As Byte
                Dim n As Integer = 0
                ns.ReadTimeout = 2000
                ' TCP may deliver the 8 bytes in several pieces, so reading continues until all
                ' have arrived; the 2000 ms ReadTimeout stops a wait that never ends.
                Do While n < 8
                    n += ns.Read(got, n, 8 - n)
                Loop
                Assert.Equal("AB" & vbCrLf & "CD" & vbCrLf, Text.Encoding.ASCII.GetString(got))

                ' The trailing "wor" has no delimiter yet, so only "hello" may be raised; "wor"
                ' must be held until part2 completes "world".
                Dim part1 As Byte() = Text.Encoding.ASCII.GetBytes("hello" & vbCrLf & "wor")
                ns.Write(part1, 0, part1.Length)
                Dim first As String = Nothing
                Assert.True(lines.TryTake(first, 2000))
                Assert.Equal("hello", first)
                Dim part2 As Byte() = Text.Encoding.ASCII.GetBytes("ld" & vbCrLf)
                ns.Write(part2, 0, part2.Length)
                Dim second As String = Nothing
                Assert.True(lines.TryTake(second, 2000))
                Assert.Equal("world", second)
            End Using
        Finally
            conn.Disconnect()
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EthernetConnectionRaisesConnectionStatusChangedOnConnectAndClose()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim conn As New RenleTro.Communications.EthernetConnection()
        Dim states As New Concurrent.BlockingCollection(Of Boolean)
        AddHandler conn.ConnectionStatusChanged, Sub(s, connected) states.Add(connected)
        Try
            Assert.True(conn.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port))
            ' The True must already be in the collection when Connect returns, so the event is
            ' raised during Connect itself.
            Assert.Equal({True}, states.ToArray())
            conn.Disconnect()
            Dim closed As Boolean = True
            ' The first TryTake removes the True without waiting; the second waits up to 2000 ms
            ' for the False raised by Disconnect.
            Assert.True(states.TryTake(closed) AndAlso states.TryTake(closed, 2000))
            Assert.False(closed)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EthernetConnectionReportsARefusedPort()
        ' The listener is started and stopped only to get a port nobody listens on, so the connect
        ' is refused.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim conn As New RenleTro.Communications.EthernetConnection()
        Assert.False(conn.Connect("127.0.0.1", port))
        Assert.False(conn.IsConnected)

        ' A port whose accept queue is full drops the connect without an answer: Connect gives up
        ' after its own wait.
        Using silent As New SilentPort()
            Dim sw = Stopwatch.StartNew()
            Assert.False(conn.Connect("127.0.0.1", silent.Port))
            Assert.True(sw.ElapsedMilliseconds < 5000, "Connect waited for the system's connect timeout")
        End Using
    End Sub
End Class

''' <summary>A loopback listener whose accept queue is filled, so that a further connect gets no answer.</summary>
Public Class SilentPort
    Implements IDisposable
    Private ReadOnly mListener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly mQueued As New List(Of TcpClient)
    Public ReadOnly Port As Integer

    Public Sub New()
        ' A backlog of 1 lets the queue fill after few connects.
        mListener.Start(1)
        Port = CType(mListener.LocalEndpoint, IPEndPoint).Port
        ' Clients are added until one fails to connect within 500 ms; that client stays in the
        ' list too, so Dispose closes every client opened here.
        Do
            Dim c As New TcpClient()
            mQueued.Add(c)
            If Not c.ConnectAsync(IPAddress.Loopback, Port).Wait(500) Then Exit Do
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Stop()
        mQueued.ForEach(Sub(c) c.Close())
    End Sub
End Class

' EPC SGTIN-96, SSCC-96, GRAI-96
Public Class RenleTroEpcTests
    <Theory>
    <InlineData("3074257BF7194E4000001A85", "urn:epc:tag:sgtin-96:3.0614141.812345.6789", "urn:epc:id:sgtin:0614141.812345.6789")>
    <InlineData("3174257BF4499602D2000000", "urn:epc:tag:sscc-96:3.0614141.1234567890", "urn:epc:id:sscc:0614141.1234567890")>
    <InlineData("3374257BF40C0E4000000190", "urn:epc:tag:grai-96:3.0614141.12345.400", "urn:epc:id:grai:0614141.12345.400")>
    Public Sub HexAndUriConvertBothWays(hex As String, tagUri As String, pureUri As String)
        ' Each row gives a hex value, its tag URI and its pure identity URI; every conversion must
        ' reproduce the others.
        Dim epc As EPCAbstract = EPCAbstract.ParseHexString(hex)
        Assert.Equal(tagUri, epc.GetEPCTagURIString())
        Assert.Equal(pureUri, epc.GetPureIdURIString())
        Assert.Equal("urn:epc:raw:96." & hex, epc.GetRawURIString())

        Dim back As EPCAbstract = EPCAbstract.ParseURI(tagUri)
        Assert.Equal(hex, back.GetHexString())
        ' The value parsed from the tag URI must equal the one parsed from hex, not merely print
        ' the same hex.
        Assert.True(back.Equals(epc))
        Assert.Equal(hex, EPCAbstract.ParseByteArray(epc.GetBytes()).GetHexString())
        Dim bytes As Byte() = epc.GetBytes()
        ' The same array is parsed twice and must still give the hex, so parsing must leave its
        ' input array as it was.
        EPCAbstract.ParseByteArray(bytes)
        Assert.Equal(hex, EPCAbstract.ParseByteArray(bytes).GetHexString())
    End Sub

    <Fact>
    Public Sub TypedParsersAndGs1ValuesAgree()
        Dim sg As SGTIN96 = SGTIN96.ParseHexString("3074257BF7194E4000001A85")
        Assert.Equal("80614141123458", sg.GTINValue.Data)
        Dim fromGtin As New SGTIN96(3, 0, 0, 0, 6789)
        fromGtin.GTINValue = New RenleTro.GS1.GTIN("80614141123458", 7, True)
        Assert.Equal("3074257BF7194E4000001A85", fromGtin.GetHexString())
        Dim ss As SSCC96 = SSCC96.ParseHexString("3174257BF4499602D2000000")
        Assert.Equal("106141412345678908", ss.SSCCValue.Text)
        Assert.Equal("3374257BF40C0E4000000190", GRAI96.ParseHexString("3374257BF40C0E4000000190").GetHexString())
        ' GetWords returns 16-bit words in order from the left of the hex string: &H3074 is its
        ' first four digits.
        Assert.Equal(New UShort() {&H3074, &H257B, &HF719, &H4E40, 0, &H1A85}, sg.GetWords())
    End Sub

    <Fact>
    Public Sub UnknownHeadersAndUrisAreRejected()
        ' A hex value whose leading byte matches none of the three schemes above throws
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() EPCAbstract.ParseHexString("3574257BF40C0E4000000190"))
        ' TryParseURI returns Nothing instead of throwing: a raw URI is not turned back into a
        ' typed EPC, and an unsupported scheme is refused.
        Assert.Null(EPCAbstract.TryParseURI("urn:epc:raw:96.3374257BF40C0E4000000190"))
        Assert.Null(EPCAbstract.TryParseURI("urn:epc:tag:sgtin-64:1.2.3.4"))
    End Sub
End Class
