Imports Mobile_Cart
Imports RenleTro.RFID.Impinj
Imports Xunit

''' <summary>
''' Speedway's reply timeouts are short (1 s connect, 500 ms per response), so its test runs on
''' its own after the parallel ones.
''' </summary>
<CollectionDefinition("Mach1Reader", DisableParallelization:=True)>
Public Class Mach1ReaderCollection
End Class

<Collection("Mach1Reader")>
Public Class Mach1Tests

    ''' <summary>ReaderControl with its reader and tag access reachable from the test.</summary>
    Private Class TestReaderControl
        Inherits ReaderControl

        ''' <summary>
        ''' Exposes the protected mSpeedway so the test can call Speedway directly.
        ''' </summary>
        Public ReadOnly Property Reader As Speedway
            Get
                Return mSpeedway
            End Get
        End Property

        ''' <summary>
        ''' Forwards to the protected TagRead, which returns the words through Data.
        ''' </summary>
        Public Function ReadTag(ByVal Membank As Byte, ByVal WordAddress As UShort, ByVal Length As Byte, ByRef Data As UShort()) As Boolean
            Return TagRead(Membank, WordAddress, Length, Data)
        End Function
    End Class

    Private Const Epc1 As String = "3034257BF7194E4000001A85"
    Private Const Epc2 As String = "3034257BF7194E4000001A86"

    <Fact>
    Public Sub SpeedwayBootsConfiguresInventoriesAndAccessesTagsOnTheStandIn()
        ' The reader is given "-read 3000,1111", the words a read of bank 3 returns, with Epc1 on
        ' antenna 1 and Epc2 on antenna 2. Using disposes it only after the Finally block has
        ' disconnected.
        Using New StandIn("Mach1ReaderStandIn", "-read 3000,1111 " & Epc1 & "@1 " & Epc2 & "@2", Speedway.DefaultPort)
            Dim rc As New TestReaderControl()
            Try
                ' Connect, Initialize and GetReaderInfo each return 0 on success, called in this
                ' order.
                Assert.Equal(0, rc.Connect("127.0.0.1"))
                Assert.Equal(0, rc.Initialize())
                Assert.Equal(0, rc.GetReaderInfo())

                Assert.False(Mach1Misc.IsValidTxPower(40.0))
                ' 40 dBm fails IsValidTxPower, and Configure reports that as 3. With 21 dBm and
                ' antennas 1 and 2 enabled it returns 0, and the power reads back as
                ' TxPowerdBmToByte(21.0).
                Assert.Equal(3, rc.Configure(40.0))
                Assert.Equal(0, rc.Configure(21.0, New Boolean() {True, True, False, False}))
                Dim power As Byte
                Assert.True(rc.Reader.GetTxPower(power))
                Assert.Equal(Mach1Misc.TxPowerdBmToByte(21.0), power)
                Assert.True(rc.Reader.SetGen2Params(SessionCode.Session1, AutoSetCode.None, ModeIdCode.HybridMode, InventorySearchModeCode.DualTargetInventory))

                Assert.True(rc.Inventory())
                Dim seen As New List(Of String)
                Dim until = DateTime.Now.AddSeconds(5)
                ' Each notification is waited for up to 200 ms, within 5 s in all. EPC bytes are
                ' joined as hex without dashes and tagged with the antenna.
                While seen.Count < 2 AndAlso DateTime.Now < until
                    Dim ntf = rc.Reader.GetNextInventoryNtf(200)
                    If ntf IsNot Nothing Then seen.Add(BitConverter.ToString(ntf.EPC).Replace("-", "") & "@" & ntf.Antenna)
                End While
                Assert.Equal(New String() {Epc1 & "@1", Epc2 & "@2"}, seen.ToArray())
                Assert.True(rc.ModemStopAndWait())
                ' A stop while idle is refused by the reader with an invalid-command notification.
                Assert.False(rc.Reader.ModemStop())
                ' The failed stop leaves InvalidCommand in LastCommandReturnCode.
                Assert.Equal(CInt(CommandStatusCodes.InvalidCommand), rc.Reader.LastCommandReturnCode)

                Dim data As UShort() = Nothing
                ' Bank 3, word 0, two words: the values from "-read".
                Assert.True(rc.ReadTag(3, 0, 2, data))
                Assert.Equal(New UShort() {&H3000US, &H1111US}, data)

                Dim written As Integer
                ' Only antenna 2, where Epc2 is, is enabled, so one tag is written.
                Assert.True(rc.WriteTag(New UShort() {1, 2, 3, 4, 5, 6}, New Boolean() {False, True, False, False}, True, 1000, written))
                Assert.Equal(1, written)
                ' The tag keeps what was written: its EPC bank now reads back the words, its user bank is as it was.
                Assert.True(rc.ReadTag(1, 2, 6, data))
                Assert.Equal(New UShort() {1, 2, 3, 4, 5, 6}, data)
                Assert.True(rc.Reader.TagWrite(3, 1, &HABCDUS))
                ' TagWrite only starts the write; the result arrives as a notification, taken here
                ' with a 1000 ms wait.
                Assert.Equal(TagWriteNtf.WriteResultCode.Success, rc.Reader.GetTagWriteNtf(1000).WriteResult)
                Assert.True(rc.ReadTag(3, 0, 2, data))
                Assert.Equal(New UShort() {&H3000US, &HABCDUS}, data)
                ' Word 8 of the EPC bank lies past words 2 to 7, which hold the 96-bit EPC, so the
                ' read ends in a memory overrun.
                Assert.True(rc.Reader.TagRead(1, 8, 1, 0))
                Assert.Equal(TagReadNtf.ReadResultCode.ErrorMemoryOverrun, rc.Reader.GetTagReadNtf(1000).ReadResult)
            Finally
                rc.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FramesEncodeHeaderLengthAndPayload()
        Dim frame As New Mach1Frame(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.SetAntenna, New Byte() {3})
        ' The layout is EE start byte, command set, message ID, a 2-byte length (0, 1) and then
        ' the payload.
        Assert.Equal(New Byte() {&HEE, CByte(CommandSetCodes.OperatingCmdSet), CByte(OperationCmdCodes.SetAntenna), 0, 1, 3}, frame.GetFrameBytes())
        Assert.Equal(Mach1Misc.BuildFrameHeader(CommandSetCodes.OperatingCmdSet, OperationCmdCodes.SetAntenna), frame.Header)
    End Sub

    <Fact>
    Public Sub TryParseWaitsForAWholeFrameAndTakesOneFrameAtATime()
        Dim response = New Mach1Frame(CommandSetCodes.ManagementCmdSet, ManagementCmdCodes.GetModemState, New Byte() {1}).GetFrameBytes()
        ' A notification: the same layout with the notification flag in the message type byte.
        Dim ntf As Byte() = {&HEE, CByte(CommandSetCodes.OperatingCmdSet) Or Mach1Frame.NotificationFlag, CByte(OperationNtfCodes.TagLock), 0, 1, 0}

        ' TryParse takes the buffer ByRef. It drops bytes before the first EE (here 55), and
        ' returns Nothing while a frame is incomplete, leaving {EE, 0}.
        Dim buffer As Byte() = {&H55, &HEE, 0}
        Assert.Null(Mach1Frame.TryParse(buffer))
        Assert.Equal(New Byte() {&HEE, 0}, buffer)

        ' With 5 of the 6 bytes, nothing is taken and the buffer is left whole.
        buffer = ntf.Take(5).ToArray()
        Assert.Null(Mach1Frame.TryParse(buffer))
        Assert.Equal(5, buffer.Length)

        ' Each call takes one frame off the front of the buffer. The second call returns the
        ' notification, and the empty buffer then gives Nothing.
        buffer = response.Concat(ntf).ToArray()
        Dim first = Mach1Frame.TryParse(buffer)
        Assert.True(first.IsResponse)
        Assert.Equal(CType(ManagementCmdCodes.GetModemState, Byte), first.MID)
        Assert.Equal(New Byte() {1}, first.Data)

        Dim second = Mach1Frame.TryParse(buffer)
        Assert.False(second.IsResponse)
        ' The notification flag is set in the message type byte, yet Category returns the plain
        ' OperatingCmdSet.
        Assert.Equal(CommandSetCodes.OperatingCmdSet, second.Category)
        Assert.Equal(TagLockNtf.LockResultCode.Success, TagLockNtf.Parse(second.Data).LockResult)
        Assert.Empty(buffer)
        Assert.Null(Mach1Frame.TryParse(buffer))
    End Sub

End Class
