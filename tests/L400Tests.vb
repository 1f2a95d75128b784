Imports RenleTro.RFID.DalmeLix.L400
Imports Xunit

''' <summary>One L400 reader stand-in on 127.0.0.1:4000 for the L400 tests.</summary>
Public NotInheritable Class L400ReaderFixture
    Implements IDisposable

    ''' <summary>
    ''' Uid is both the ISO15693 tag's UID and the key of its block data in the reader arguments
    ''' below. The tests compare tag event strings with it and parse it into 8 bytes for addressed
    ''' ISO15693 commands.
    ''' </summary>
    Public Const Uid As String = "E007000011223344"
    ''' <summary>
    ''' The argument string sets everything the tests read back: hardware and firmware references
    ''' and versions, the name Cart-1, IP and mask, a Maintenance password, a C370 tag, and an
    ''' ISO15693 tag whose block 0 holds 0A0B0C0D. Changing a value here means changing the matching
    ''' assertion below.
    ''' </summary>
    Public ReadOnly Reader As StandIn = New StandIn("L400ReaderStandIn",
        "hwref=L400-SI hwver=2.1 fwref=FW400 fwver=3.2.1 name=Cart-1 ip=127.0.0.1 mask=255.255.255.0 " &
        "password=Maintenance:m41nt tag=C370:0102030405060708414243 " &
        "tag=ISO15693:" & Uid & " blocks=" & Uid & ":0A0B0C0D", 4000)

    ''' <summary>
    ''' The constructor retries a connect for up to 15 s, each time with a new L400Comm, so the
    ''' collection's tests start once the reader answers. If the deadline passes without a
    ''' connection, it returns anyway and the first test fails in Connect's assertion.
    ''' </summary>
    Public Sub New()
        'L400Comm allows a connect one second; Mono's first connect on a busy machine can take longer
        Dim until = DateTime.Now.AddSeconds(15)
        Do
            Dim comm As New L400Comm
            comm.ConnectEthernet("127.0.0.1")
            ' The connected attempt, or the last one after the deadline, is disconnected before
            ' the loop ends; the tests open their own connections.
            If comm.IsConnected OrElse DateTime.Now > until Then comm.Disconnect() : Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Runs once, after every test in the "L400 reader" collection, and stops the reader.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Reader.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds one L400ReaderFixture for all classes marked with this collection and runs their
''' tests one after another, so they share the reader on port 4000 without overlapping.
''' </summary>
<CollectionDefinition("L400 reader")>
Public Class L400ReaderCollection
    Implements ICollectionFixture(Of L400ReaderFixture)
End Class

' DalmeLix L400 reader through L400Comm and the L400Control scan thread
<Collection("L400 reader")>
Public Class L400Tests

    ''' <summary>
    ''' Each test opens its own connection through this helper and closes it in a Finally block, so
    ''' a failed assertion still disconnects.
    ''' </summary>
    Private Shared Function Connect() As L400Comm
        Dim comm As New L400Comm
        comm.ConnectEthernet("127.0.0.1")
        Assert.True(comm.IsConnected)
        Return comm
    End Function

    <Fact>
    Public Sub ReadsSystemInformationAndConfigurationAndWritesTheLcd()
        Dim comm = Connect()
        Try
            Dim info As SystemInformation = Nothing
            Assert.True(comm.SystemGetInformation(info))
            Assert.Equal("L400-SI", info.HardwareReference)
            ' Version 2.1 from the fixture comes back as "0201" and firmware 3.2.1 as "030201",
            ' two digits per dotted part.
            Assert.Equal("0201", info.HardwareVersion)
            Assert.Equal("030201", info.FirmwareVersion)
            Assert.Equal("Cart-1", comm.ReaderSystemInformation.ReaderName)

            Dim eth As EthernetConfig = Nothing
            Assert.True(comm.EthernetGetConfig(eth))
            Assert.False(eth.DHCPEnabled)
            Assert.Equal("7F000001", eth.IPAddressString)
            Assert.Equal("FFFFFF00", eth.NetworkMaskString)

            Dim rf As RFConfiguration = Nothing
            ' The values set here are read back: mask 3 and 1500 mW. The third argument, 1, is not
            ' checked.
            Assert.True(comm.RFSetConfig(New RFConfiguration(TagType.ISO15693, 3, 1, 1500)))
            Assert.True(comm.RFGetConfig(rf))
            Assert.Equal(TagType.ISO15693, rf.RFTagType)
            Assert.Equal(3UI, rf.EmitChannelMask)
            Assert.Equal(1500US, rf.OutPutPower_mW)

            Assert.True(comm.LCDSetMode(LCDMode.UserMessage))
            Dim mode As LCDMode
            Assert.True(comm.LCDGetMode(mode))
            Assert.Equal(LCDMode.UserMessage, mode)
            ' "Sixteen chars ok" is 16 characters and is accepted; the 17-character message on the
            ' next line throws instead of returning False.
            Assert.True(comm.LCDDisplayMessage(LCDLine.SecondLine, "Sixteen chars ok"))
            Assert.Throws(Of ArgumentException)(Function() comm.LCDDisplayMessage(LCDLine.FirstLine, "Seventeen chars !"))
        Finally
            comm.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub LoginWithThePasswordAndRefusalOfAWrongOne()
        Dim comm = Connect()
        Try
            Dim level As AccessLevel
            ' "m41nt" is the Maintenance password given to the reader in the fixture.
            Assert.True(comm.PwdLogin("m41nt", level))
            Assert.Equal(AccessLevel.Maintenance, level)

            ' A wrong password returns False and resets level to Anonymous. The ErrorId shows up
            ' both as LastStatusCode, cast to StatusCodes, and as the text from
            ' Misc.ErrorIdToString.
            Assert.False(comm.PwdLogin("guess", level))
            Assert.Equal(AccessLevel.Anonymous, level)
            Assert.Equal(CType(ErrorId.WrongPassword, StatusCodes), comm.LastStatusCode)
            Assert.Equal(Misc.ErrorIdToString(ErrorId.WrongPassword), comm.LastStatusMessage)
            Assert.True(comm.PwdLogout())
        Finally
            comm.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub TagReadingQueuesEventsThatPollsHandBack()
        Dim comm = Connect()
        Try
            ' RF is switched on and reading started before the poll, and both are undone at the
            ' end in reverse order.
            Assert.True(comm.TurnRFOn())
            Assert.True(comm.ReadStart())
            Dim reading As Boolean
            Assert.True(comm.ReadIsReading(reading))
            Assert.True(reading)

            Dim events As List(Of TagEvent) = Nothing
            Dim empty As Boolean
            ' A single poll hands back the events of both tags and sets empty to True.
            Assert.True(comm.EventsPoll(events, empty))
            Assert.True(empty)
            Dim iso = events.Single(Function(e) e.TagType = TagType.ISO15693)
            Assert.Equal(TagEventType.TagRead, iso.EventType)
            Assert.Equal(L400ReaderFixture.Uid, iso.ToString())
            ' The C370 tag data ends in 41 42 43, which DecodeTagData returns as "ABC".
            Assert.Equal("ABC", events.Single(Function(e) e.TagType = TagType.C370).DecodeTagData())

            Assert.True(comm.ReadStop())
            Assert.True(comm.ReadIsReading(reading))
            Assert.False(reading)
            Assert.True(comm.TurnRFOff())
        Finally
            comm.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub WritesAndReadsIso15693Blocks()
        Dim comm = Connect()
        Try
            Assert.True(comm.TurnRFOn())
            ' Splits the 16 hex digits of Uid into 8 bytes, two digits each, so "E007…44" gives
            ' E0, 07, … 44.
            Dim uid = Enumerable.Range(0, 8).Select(Function(i) Convert.ToByte(L400ReaderFixture.Uid.Substring(i * 2, 2), 16)).ToArray()
            ' Blocks are 4 bytes, so 8 bytes starting at block 1 fill blocks 1 and 2. This write
            ' passes no UID; the single-block write after it is addressed to uid.
            Assert.True(comm.ISO15693WriteMultipleBlocks(1, 2, New Byte() {1, 2, 3, 4, 5, 6, 7, 8}))
            Assert.True(comm.ISO15693WriteSingleBlock(3, New Byte() {9, 9, 9, 9}, uid))

            Dim data As Byte() = Nothing
            Assert.True(comm.ISO15693ReadMultipleBlocks(0, 4, data, uid))
            ' Four blocks from block 0 give 16 bytes: the fixture's block 0, the two blocks from
            ' the multiple write, then block 3.
            Assert.Equal(New Byte() {&HA, &HB, &HC, &HD, 1, 2, 3, 4, 5, 6, 7, 8, 9, 9, 9, 9}, data)

            'A block the tag does not have, and a tag that is not in the field
            Assert.False(comm.ISO15693ReadMultipleBlocks(62, 4, data))
            ' An out-of-range block sets the ISO15693-specific error code, which is separate from
            ' LastStatusCode.
            Assert.Equal(RenleTro.RFID.ISO15693.ErrorId.BlockNotAvailable, comm.LastISO15693ErrorCode)
            Assert.False(comm.ISO15693WriteSingleBlock(0, New Byte() {0, 0, 0, 0}, New Byte(7) {}))
            ' When the addressed tag does not answer, the general status is ISO15693Error.
            Assert.Equal(StatusCodes.ISO15693Error, comm.LastStatusCode)
            comm.TurnRFOff()
        Finally
            comm.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ControlScanThreadRaisesTagEvents()
        ' L400Control runs its own thread, so the handlers below run off the test thread. A
        ' ConcurrentBag collects UIDs, and the loops poll every 50 ms with a 10 s deadline.
        Dim control As New L400Control("127.0.0.1", New RFConfiguration())
        Dim seen As New System.Collections.Concurrent.ConcurrentBag(Of String)
        Dim info As SystemInformation = Nothing
        AddHandler control.RFIDTagsRead, Sub(sender, tags) tags.ForEach(Sub(t) seen.Add(t.ToString()))
        AddHandler control.ReaderInformationChange, Sub(sender, i) info = i
        ' AutoScanning is set only after Start.
        control.Start()
        Try
            control.AutoScanning = True
            Dim until = DateTime.Now.AddSeconds(10)
            Do Until seen.Contains(L400ReaderFixture.Uid) OrElse DateTime.Now > until
                System.Threading.Thread.Sleep(50)
            Loop
            Assert.Contains(L400ReaderFixture.Uid, seen)
            Assert.True(control.IsConnected)
            Assert.True(control.AutoScanning)
            ' The name from the fixture arrives through ReaderInformationChange.
            Assert.Equal("Cart-1", info.ReaderName)

            ' A reconnect (here to a new address) stops the scan, and a later start scans again.
            Dim idle As Boolean = False
            ' The handler is added only now, so only status changes after the address change
            ' count. idle latches once Idle is seen.
            AddHandler control.StatusChange, Sub(sender, task) idle = idle OrElse task = L400Control.ReaderTask.Idle
            control.IPAddress = "localhost"
            until = DateTime.Now.AddSeconds(10)
            Do Until idle OrElse DateTime.Now > until
                System.Threading.Thread.Sleep(50)
            Loop
            Assert.True(idle)
            ' After the reconnect, AutoScanning reads False, so scanning has to be switched on
            ' again.
            Assert.False(control.AutoScanning)
            ' The bag keeps earlier reads and already holds Uid, so a growing count is the sign of
            ' reads after the restart.
            Dim before As Integer = seen.Count
            control.AutoScanning = True
            until = DateTime.Now.AddSeconds(10)
            Do Until seen.Count > before OrElse DateTime.Now > until
                System.Threading.Thread.Sleep(50)
            Loop
            Assert.True(seen.Count > before)
        Finally
            ' Runs even after a failed assertion, so the scan thread stops before the next test
            ' uses the reader.
            control.ShutdownWithWait(5000)
        End Try
        Assert.False(control.IsRunning)
    End Sub

End Class
