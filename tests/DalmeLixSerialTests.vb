Imports System.IO
Imports RenleTro
Imports RenleTro.RFID.DalmeLix
Imports Xunit

''' <summary>
''' A socat pty pair with the DalmeLix reader stand-in on one end; the driver opens HostPort. The test
''' host must run with the pty shim preloaded (tests/Tests.vbproj does it through serial.runsettings).
''' </summary>
Friend NotInheritable Class SerialReader
    Implements IDisposable

    Public Const TAG1 As ULong = &HE004010012345678UL
    Public Const TAG2 As ULong = &HE0040100ABCDEF01UL

    Public ReadOnly HostPort As String
    Private ReadOnly mSocat As Process
    Private ReadOnly mReader As StandIn

    Public Sub New(model As String, Optional extra As String = "")
        ' /proc/self/maps lists the libraries mapped into this process. Checking it fails fast
        ' with a build hint instead of a later timeout.
        Dim maps As String = File.ReadAllText("/proc/self/maps")
        Assert.True(maps.Contains("ptyshim.so"), "The pty shim is not loaded: build the solution (it builds stubs/DalmeLixReaderStandIn/bin/ptyshim.so with gcc) or run with LD_PRELOAD set to it.")
        ' A fresh GUID per instance keeps the link paths of separate or leftover runs apart.
        Dim stem As String = Path.Combine(Path.GetTempPath(), "dalmelix-" & Guid.NewGuid().ToString("N"))
        HostPort = stem & "-host"
        Dim readerPort As String = stem & "-reader"
        ' socat links two raw pseudo-terminals without echo and creates symlinks at the given
        ' paths. ignoreeof keeps it reading after an end of file on either side.
        mSocat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,ignoreeof,link={0} pty,raw,echo=0,ignoreeof,link={1}", HostPort, readerPort)) With {.UseShellExecute = False})
        ' socat creates the links only after it starts, so this polls for both every 50 ms and
        ' gives up after 5 s.
        Dim until As Date = Date.Now.AddSeconds(5)
        While Not (File.Exists(HostPort) AndAlso File.Exists(readerPort))
            If Date.Now > until Then Throw New TimeoutException("socat made no pty pair")
            System.Threading.Thread.Sleep(50)
        End While
        mReader = New StandIn("DalmeLixReaderStandIn", String.Format("{0} {1} --id LF12039 --version 1.2 --tags {2:X16},{3:X16} --blocks 00112233445566778899AABBCCDDEEFF --io 01000000 {4}", model, readerPort, TAG1, TAG2, extra))
    End Sub

    ''' <summary>Has the stand-in answer the next request with this reader error id.</summary>
    Public Sub NextError(errorId As Byte)
        mReader.Process.StandardInput.WriteLine("error {0:X2}", errorId)
        mReader.Process.StandardInput.Flush()
        System.Threading.Thread.Sleep(300)
    End Sub

    ''' <summary>Retries until the stand-in (a Mono process still starting) answers, for at most 15 s.</summary>
    Public Shared Sub WaitFor(check As Func(Of Boolean))
        ' check always runs at least once and is polled every 200 ms. The first True return ends
        ' the wait.
        Dim until As Date = Date.Now.AddSeconds(15)
        Do Until check()
            If Date.Now > until Then Throw New TimeoutException("the reader stand-in did not answer")
            System.Threading.Thread.Sleep(200)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mReader.Dispose()
        If Not mSocat.HasExited Then mSocat.Kill() : mSocat.WaitForExit(5000)
    End Sub
End Class

''' <summary>
''' Keeps this collection from running alongside others, so another test running at the same time
''' never sees AppMode.AllowDemoMode flipped by one of these tests.
''' </summary>
<CollectionDefinition("DalmeLix serial", DisableParallelization:=True)>
Public Class DalmeLixSerialCollection
End Class

<Collection("DalmeLix serial")>
Public Class DalmeLixSerialTests

    <Fact>
    Public Sub S002ReadsIdentityTagsBlocksAndIO()
        Using reader As New SerialReader("S002")
            Dim comm As New S002.S002Comm
            comm.Connect(reader.HostPort)
            Try
                SerialReader.WaitFor(Function() comm.UpdateReaderInfo())
                Assert.Equal("LF12039", comm.ReaderIdentification)
                Assert.Equal("1.2 : 3", comm.FirmWareVersion)
                Assert.True(comm.TurnRFOn(False))
                Assert.True(comm.TurnRFOff())

                Dim tags As List(Of ULong) = Nothing
                Assert.True(comm.ISOInventory(tags))
                Assert.Equal({SerialReader.TAG1, SerialReader.TAG2}, tags)
                Assert.True(comm.ISOWriteSingleBlock(SerialReader.TAG2, 2, {1, 2, 3, 4}, 4, False))
                Dim block As Byte() = Nothing
                Assert.True(comm.ISOReadSingleBlock(SerialReader.TAG2, 2, block, 4))
                Assert.Equal(New Byte() {1, 2, 3, 4}, block)
                Assert.True(comm.ISOReadSingleBlock(SerialReader.TAG1, 2, block, 4))
                Assert.Equal(New Byte() {&H88, &H99, &HAA, &HBB}, block)

                Dim io As S002.S00xIO = Nothing
                Assert.True(comm.GetIO(io))
                ' This is the initial state from --io.
                Assert.True(io.VIO1)
                Assert.False(io.DIO1)
                ' SetIO replaces the whole state: after setting only VIO2 and DIO3, VIO1 reads
                ' back off.
                Assert.True(comm.SetIO(New S002.S00xIO With {.VIO2 = True, .DIO3 = True}))
                Assert.True(comm.GetIO(io))
                Assert.True(io.VIO2 AndAlso io.DIO3 AndAlso Not io.VIO1)

                ' C2x0 reads and tag detection answer from the tags in the field
                Dim id As ULong
                Assert.True(comm.C210ReadTagId(id))
                Assert.Equal(SerialReader.TAG1, id)
                ' With index 1, the second tag in --tags order comes back.
                Assert.True(comm.C270SelectedReadTag(1, id))
                Assert.Equal(SerialReader.TAG2, id)
                Dim c270 As Byte() = Nothing
                Assert.True(comm.C270UnselectedReadBlock(2, 1, 0, 0, c270))
                Assert.Equal(New Byte() {0, &H11, &H22, &H33}, c270)
                Dim selected As Byte() = Nothing
                Assert.True(comm.C270SelectedReadBlock(2, 1, 1, selected))
                Assert.Equal(4, selected.Length)
                ' Both tags answer an inventory, so there is no single ISO reply to hand back.
                Dim reply As RFID.ISO15693.ISO15693Response = Nothing
                Assert.False(comm.ISOCmdExec(S002.S002ISO15693RequestType.StandardRequest, New RFID.ISO15693.ISO15693Command(RFID.ISO15693.RequestFlags.Inventory, RFID.ISO15693.CommandId.Inventory), reply))
                Assert.Equal(S002.TagType.ISO15693, comm.CheckTagPresent())
            Finally
                comm.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub S004ReadsIdentityTagsAndBlocks()
        Using reader As New SerialReader("S004")
            Dim comm As New S004.S004Comm
            comm.Connect(reader.HostPort)
            Try
                SerialReader.WaitFor(Function() comm.UpdateReaderInfo())
                Assert.Equal("LF12039", comm.ReaderIdentification)
                ' The S004 driver hands the version back unchanged.
                Assert.Equal("1.2", comm.FirmWareVersion)
                Assert.True(comm.TurnRFOn())
                Assert.True(comm.TurnRFOff())

                Dim tags As List(Of ULong) = Nothing
                Assert.True(comm.ISOInventory(tags))
                Assert.Equal({SerialReader.TAG1, SerialReader.TAG2}, tags)
                Assert.True(comm.ISOWriteSingleBlock(3, {1, 2, 3, 4}, 4, False))
                ' This addressed write comes after the one without a tag id, so TAG1's block 3
                ' reads 5, 6, 7, 8 whatever the first write touched.
                Assert.True(comm.ISOWriteSingleBlock(SerialReader.TAG1, 3, {5, 6, 7, 8}, 4, False))
                Dim blocks As Byte() = Nothing
                ' Two 4-byte blocks starting at block 2 come back joined into 8 bytes: block 2's
                ' initial contents, then the block 3 just written.
                Assert.True(comm.ISOReadMultipleBlocks(SerialReader.TAG1, 2, 2, blocks, 4))
                Assert.Equal(New Byte() {&H88, &H99, &HAA, &HBB, 5, 6, 7, 8}, blocks)
                Dim chip As S004.TagType
                Assert.True(comm.DetectChipType(S004.DetectionMode.TagAndId, chip))
                Assert.Equal(S004.TagType.ISO15693, chip)
            Finally
                comm.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PxReadsIdentityTagsBlocksAndC270Chips()
        Using reader As New SerialReader("Px")
            Dim comm As New Px.PxComm
            comm.Connect(reader.HostPort)
            Try
                SerialReader.WaitFor(Function() comm.UpdateReaderInfo())
                Assert.Equal("LF12039", comm.ReaderIdentification)
                Assert.Equal("HW:1.2", comm.FirmWareVersion)
                Assert.True(comm.TurnRFOn())
                Assert.True(comm.TurnRFOff())

                Dim tags As List(Of ULong) = Nothing
                Assert.True(comm.ISOInventory(tags))
                Assert.Equal({SerialReader.TAG1, SerialReader.TAG2}, tags)
                Assert.True(comm.ISOWriteSingleBlock(SerialReader.TAG2, 0, {9, 8, 7, 6}, 4, False))
                Dim blocks As Byte() = Nothing
                ' Block 0 holds the bytes just written and block 1 the initial contents, joined
                ' into 8 bytes.
                Assert.True(comm.ISOReadMultipleBlocks(SerialReader.TAG2, 0, 2, blocks, 4))
                Assert.Equal(New Byte() {9, 8, 7, 6, &H44, &H55, &H66, &H77}, blocks)

                Dim chips As List(Of ULong) = Nothing
                Assert.True(comm.C270Inventory(chips))
                Assert.Equal({SerialReader.TAG1, SerialReader.TAG2}, chips)
                ' BlockSize 3 and NumBlocks 255 give (3+1)*(255+1) = 1024, so TotalMemory counts
                ' each stored field as one less than the real value.
                Assert.Equal(4 * 256, New Px.ISO15693Tag With {.BlockSize = 3, .NumBlocks = 255}.TotalMemory)
            Finally
                comm.Disconnect()
            End Try
        End Using
    End Sub

    ' The S002Control auto-inventory thread (behind its trial gate, opened by this test only)
    <Fact>
    Public Sub S002ControlAutoInventoryRaisesTags()
        Using reader As New SerialReader("S002")
            Dim control As New S002.S002Control(reader.HostPort)
            Dim seen As New System.Threading.ManualResetEvent(False)
            Dim tags As List(Of ULong) = Nothing
            AddHandler control.RFIDTagsRead, Sub(sender, list)
                                                 ' Empty lists are skipped, so only a read that found
                                                 ' tags releases the wait. tags is set before Set, so
                                                 ' the test thread reads it after WaitOne.
                                                 If list.Count > 0 Then tags = list : seen.Set()
                                             End Sub
            ' This opens the trial gate for this test only. It is reset in Finally because
            ' S002ControlStaysShutBehindItsTrialGate needs it closed.
            AppMode.AllowDemoMode = True
            Try
                control.Start()
                control.AutoScanning = True
                Assert.True(seen.WaitOne(20000), "no tags raised")
                Assert.Equal({SerialReader.TAG1, SerialReader.TAG2}, tags)
            Finally
                control.ShutdownWithWait(10000)
                AppMode.AllowDemoMode = False
            End Try
        End Using
    End Sub

    ' With the trial gate closed S002Control's thread ends at once, without touching the port
    <Fact>
    Public Sub S002ControlStaysShutBehindItsTrialGate()
        ' The port does not exist. The test passes only if the thread ends without trying it and
        ' without raising any StatusChange.
        Dim control As New S002.S002Control("/nonexistent/dalmelix-port")
        Dim statuses As New List(Of S002.S002Control.ReaderTask)
        AddHandler control.StatusChange, Sub(sender, status) statuses.Add(status)
        control.Start()
        Try
            control.WaitForShutdown(5000)
            Assert.False(control.IsRunning)
            Assert.Empty(statuses)
        Finally
            ' Cleanup in case the thread was still running when an assertion failed.
            control.ShutdownWithWait(5000)
        End Try
    End Sub

    ' The PxControl polling thread
    <Fact>
    Public Sub PxControlAutoInventoryRaisesTags()
        Using reader As New SerialReader("Px")
            Dim control As New PxControl(reader.HostPort, "cart")
            Dim seen As New System.Threading.ManualResetEvent(False)
            Dim tags As List(Of ULong) = Nothing
            AddHandler control.RFIDTagsRead, Sub(sender, list)
                                                 If list.Count > 0 Then tags = list : seen.Set()
                                             End Sub
            control.Start()
            Try
                ' Scanning is switched on after Start. PxControl has no trial gate to open.
                control.ISOAutoScanning = True
                Assert.True(seen.WaitOne(20000), "no tags raised")
                Assert.Equal({SerialReader.TAG1, SerialReader.TAG2}, tags)
            Finally
                control.StopWithWait()
            End Try
        End Using
    End Sub

    ' SetOutput's IO frame reaches the reader, which then reports that output
    <Fact>
    Public Sub PxControlSetOutputWritesTheReadersIO()
        Using reader As New SerialReader("Px")
            Dim control As New PxControl(reader.HostPort, "cart")
            Dim taken As New System.Threading.ManualResetEvent(False)
            AddHandler control.StatusChange, Sub(sender, status)
                                                 ' The SetOutput status shows the polling thread took
                                                 ' the request.
                                                 If status = PxControl.ReaderTask.SetOutput Then taken.Set()
                                             End Sub
            control.Start()
            Try
                control.SetOutput(False)
                Assert.True(taken.WaitOne(20000), "SetOutput was not taken")
            Finally
                ' The control is stopped before PxComm opens the same port, so only one driver
                ' talks over HostPort at a time.
                control.StopWithWait()
            End Try
            Dim comm As New Px.PxComm
            comm.Connect(reader.HostPort)
            Try
                ' state starts at 1, so reading 0 shows GetIO overwrote it with the output that
                ' SetOutput(False) wrote.
                Dim state As Byte = 1
                Assert.True(comm.GetIO(state))
                Assert.Equal(CByte(0), state)
            Finally
                comm.Disconnect()
            End Try
        End Using
    End Sub

    ' A reader error id comes back as the driver's status
    <Fact>
    Public Sub ReaderErrorBecomesTheDriversStatus()
        Using reader As New SerialReader("S004")
            Dim comm As New S004.S004Comm
            comm.Connect(reader.HostPort)
            Try
                SerialReader.WaitFor(Function() comm.UpdateReaderInfo())
                ' The error is queued only after WaitFor, so it hits the inventory and not one of
                ' the UpdateReaderInfo retries.
                reader.NextError(S004.ErrorId.RFIsOff)
                Dim tags As List(Of RenleTro.RFID.ISO15693.TagInfo) = Nothing
                Assert.False(comm.ISOInventory(tags))
                ' The driver keeps both the reader's error id and its text, which are checked
                ' here.
                Assert.Equal(CByte(S004.ErrorId.RFIsOff), comm.LastStatusCode)
                Assert.Equal("RF is off", comm.LastStatusMessage)
            Finally
                comm.Disconnect()
            End Try
        End Using
    End Sub

    ' A variable-length reply (one block per tag) is cut off the buffer whole, so the next frame parses
    <Fact>
    Public Sub VariableLengthFrameIsCutOffWhole()
        Dim crcLess As Byte() = {30, 9, &HFF, 2, &HA1, &HA2, 1, &HB1, &HFF}
        Dim buffer As Byte() = crcLess.Concat(New Byte() {30, 4, 1, 7}).ToArray()
        ' The buffer shrinks, so Parse takes it ByRef and replaces it without the frame it parsed.
        ' The second call then starts at the next frame.
        Dim first As StxE2Frame = StxE2Frame.Parse(buffer)
        Assert.True(first.IsVariableLength)
        ' Data holds one entry per tag, and the entries may differ in length.
        Assert.Equal(New Byte() {&HA1, &HA2}, first.Data(0))
        Assert.Equal(New Byte() {&HB1}, first.Data(1))
        Dim second As StxE2Frame = StxE2Frame.Parse(buffer)
        Assert.Equal(CByte(4), second.FrameId)
        Assert.Equal(New Byte() {7}, second.Data(0))
        ' Nothing is left after both frames. A first cut that was too short or too long would
        ' leave bytes here or break the second parse.
        Assert.Empty(buffer)
    End Sub

End Class
