Imports System.Collections.Concurrent
Imports System.IO
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID.Impinj.LLRP
Imports Xunit

''' <summary>
''' These tests work only on bytes and run without a reader.
''' </summary>
Public Class LlrpEncodingTests

    ''' <summary>
    ''' Drops spaces and turns each pair of hex digits into a byte, so "0416 000E" gives 04 16 00
    ''' 0E; an odd last digit is ignored by the integer division.
    ''' </summary>
    Private Shared Function Hex(ByVal s As String) As Byte()
        s = s.Replace(" ", "")
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(i * 2, 2), 16)).ToArray()
    End Function

    <Fact>
    Public Sub HeaderCarriesVersionTypeLengthAndId()
        ' 0416 is 3 reserved bits, version 1 in the next 3 bits and type 22 (START_ROSPEC) in the
        ' low 10 bits. Length 0E = 14 is 10 header bytes plus the 4-byte body, and ID 258 is
        ' 00000102.
        Dim msg As New LlrpMessage(MessageType.START_ROSPEC, 258UI, LlrpFields.Pack(1UI))
        Assert.Equal(Hex("0416 0000000E 00000102 00000001"), msg.ToBytes())

        Dim back = LlrpMessage.Parse(Hex("0416 0000000E 00000102 00000001"))
        Assert.Equal(MessageType.START_ROSPEC, back.Type)
        Assert.Equal(258UI, back.Id)
        Assert.Equal(Hex("00000001"), back.Body)
        ' Version 2 and a length that disagrees with the bytes are refused.
        Assert.Throws(Of InvalidDataException)(Function() LlrpMessage.Parse(Hex("0816 0000000E 00000102 00000001")))
        ' 0816 puts version 2 in the version bits, hence the refusal on the line above. Here the
        ' length 0F claims 15 bytes where only 14 are present.
        Assert.Throws(Of InvalidDataException)(Function() LlrpMessage.Parse(Hex("0416 0000000F 00000102 00000001")))

        ' Read from a stream: one message after the other, Nothing at the end, and a cut message ends it too.
        Dim stream As New MemoryStream(Hex("0448 0000000A 00000009" & "0416 0000000E 00000102 00000001"))
        ' The first message is 0448: type 72 (KEEPALIVE_ACK), length 10, ID 9 and no body. The
        ' second read then starts at the START_ROSPEC message.
        Assert.Equal(MessageType.KEEPALIVE_ACK, LlrpMessage.ReadFrom(stream).Type)
        Assert.Equal(258UI, LlrpMessage.ReadFrom(stream).Id)
        Assert.Null(LlrpMessage.ReadFrom(stream))
        ' The body here is two bytes short of the 14-byte length, and ReadFrom returns Nothing
        ' rather than throwing.
        Assert.Null(LlrpMessage.ReadFrom(New MemoryStream(Hex("0416 0000000E 00000102 0000"))))
    End Sub

    <Fact>
    Public Sub ParametersAreTlvOrTv()
        ' TLV: 10-bit type and a length that counts its 4 header bytes; TV: top bit set, 7-bit type, fixed value.
        Assert.Equal(Hex("00DF 0006 000B"), LlrpFields.Tlv(ParameterType.RFReceiver, LlrpFields.Pack(11US)))
        ' 81 is the TV flag plus type 1, followed by the 2-byte value 0003.
        Assert.Equal(Hex("81 0003"), LlrpFields.Tv(ParameterType.AntennaID, LlrpFields.Pack(3US)))
        ' A custom parameter: type 3FF (1023), length 14 = 4 header bytes + 4 vendor bytes
        ' 0000651A + 4 subtype bytes 00000017 (23) + the 2-byte value.
        Assert.Equal(Hex("03FF 000E 0000651A 00000017 0002"), LlrpFields.Impinj(ImpinjSubtype.InventorySearchMode, LlrpFields.Pack(2US)))

        ' The last two arguments are the start offset and byte count: 3 for "81 0003", 2 for "86
        ' C9" (TV type 6 with a one-byte value) and 12 for the TLV of type DE (222), which gives
        ' 17.
        Dim list = LlrpParameter.ParseList(Hex("81 0003 86 C9 00DE 000C 0001 00DF 0006 000B"), 0, 17)
        Assert.Equal({1, 6, 222}, list.Select(Function(p) p.Type).ToArray())
        Assert.True(list(0).IsTV)
        Assert.Equal(CByte(&HC9), list(1).Value(0))
        ' The 8-byte value of parameter 222 starts with 0001, so SubParameters(2) skips those 2
        ' bytes before parsing the nested RFReceiver.
        Dim inner = list(2).SubParameters(2)
        Assert.Equal(ParameterType.RFReceiver, CType(inner.Single().Type, ParameterType))
        Assert.Equal(11, CInt(inner.Single().Reader().ReadUInt16()))

        ' A length shorter than the header, one past its container, or an unknown TV type is refused.
        Assert.Throws(Of InvalidDataException)(Function() LlrpParameter.ParseList(Hex("00DF 0003 00"), 0, 5))
        ' A length of 8 runs past the 6 bytes the list was given.
        Assert.Throws(Of InvalidDataException)(Function() LlrpParameter.ParseList(Hex("00DF 0008 000B"), 0, 6))
        ' FF is the TV flag with type 127.
        Assert.Throws(Of InvalidDataException)(Function() LlrpParameter.ParseList(Hex("FF 00"), 0, 2))
    End Sub

    <Fact>
    Public Sub ReportGivesEpc96EpcDataAndSerializedTid()
        ' Type 3D (61), length 4C = 76 = 10 header bytes plus two TagReportData (type F0): 40
        ' bytes, then 26 bytes. The first holds a TV EPC-96 (8D, 12 bytes), antenna 3, type 6, and
        ' a custom parameter with subtype 37 whose value 0002 E2801105 carries the TID. The second
        ' wraps EPCData (F1) with bit count 0080 (128) and a 16-byte EPC.
        Dim report = LlrpMessage.Parse(Hex("043D 0000004C 00000007" &
            "00F0 0028 8D 300833B2DDD9014000000001 81 0003 86 C9 03FF 0012 0000651A 00000037 0002 E2801105" &
            "00F0 001A 00F1 0016 0080 3034257BF7194E4000001A8500000000"))
        ' TagReports gives one entry per TagReportData, in message order.
        Dim tags = report.TagReports()
        Assert.Equal(2, tags.Count)
        Assert.Equal("300833B2DDD9014000000001", tags(0).EPCTag.GetHexString())
        Assert.Equal("E2801105", tags(0).SerializedTIDString)
        Assert.Equal("3034257BF7194E4000001A8500000000", tags(1).EPCTag.GetHexString())
        ' The report without the custom TID parameter yields an empty string, not Nothing.
        Assert.Equal("", tags(1).SerializedTIDString)
    End Sub

    <Fact>
    Public Sub ResponsesCarryTheirStatus()
        ' Type 20 (32), length 24 = 36 = 10 + a 26-byte LLRPStatus (11F). That status holds code
        ' 0064 (100), a description length of 0012 (18) and the 18 description bytes. Any code
        ' other than 0 fails IsSuccess.
        Dim failed = LlrpMessage.Parse(Hex("0420 00000024 00000005 011F 001A 0064 0012 524F53706563206E6F7420656E61626C6564"))
        Assert.False(failed.Status().IsSuccess)
        Assert.Equal(100, failed.Status().Code)
        Assert.Equal("ROSpec not enabled", failed.Status().Description)
        ' An Impinj custom response has vendor and subtype before its LLRPStatus.
        Dim custom = LlrpMessage.Parse(Hex("07FF 00000017 00000006 0000651A 16 011F 0008 0000 0000"))
        Assert.True(custom.Status().IsSuccess)
        ' A message that carries no LLRPStatus gives Nothing.
        Assert.Null(LlrpMessage.Parse(Hex("0448 0000000A 00000009")).Status())
    End Sub

End Class

''' <summary>LLRPControl against the LLRP reader stand-in on 127.0.0.1:5084.</summary>
<Collection("LlrpReader")>
Public Class LlrpReaderTests

    ''' <summary>
    ''' TAG1 is passed to the reader as "TAG1:TID1", so its reads carry that TID. TAG2 is passed
    ''' alone, so its TID string comes back empty.
    ''' </summary>
    Private Const TAG1 As String = "300833B2DDD9014000000001"
    Private Const TID1 As String = "E28011052000A1B2C3D4E5F6"
    Private Const TAG2 As String = "3034257BF7194E4000001A85"

    <Fact>
    Public Sub ControlConnectsConfiguresReadsStopsAndSeesTheReaderGo()
        Dim exe = Path.Combine(StandIn.RepoRoot, "stubs", "LlrpReaderStandIn", "bin", "Debug", "net48", "LlrpReaderStandIn.exe")
        ' Starts the built LlrpReaderStandIn under mono with the tag arguments, and redirects its
        ' output so the test can check what the reader was sent.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & TAG1 & ":" & TID1 & " " & TAG2) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim output As New ConcurrentQueue(Of String)
        Dim reader = Process.Start(info)
        Dim ctl As LLRPControl = Nothing
        Try
            ' Output lines arrive on another thread and go into a ConcurrentQueue. The handler is
            ' attached before BeginOutputReadLine so no early line is lost.
            AddHandler reader.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then output.Enqueue(e.Data)
            reader.BeginOutputReadLine()
            ' Another process on 5084 would answer in its place: the stand-in must be the one listening.
            Dim started = DateTime.Now.AddSeconds(20)
            ' Waits at most 20 s for the listening line, and stops early if the process exits.
            While Not output.Any(Function(l) l.Contains("listening on 127.0.0.1:5084")) AndAlso Not reader.HasExited AndAlso DateTime.Now < started
                System.Threading.Thread.Sleep(50)
            End While
            Assert.False(reader.HasExited, "The LLRP reader stand-in could not listen on 127.0.0.1:5084")
            StandIn.WaitForPort(5084)

            ' Each BlockingCollection carries one kind of event from LLRPControl's threads to the
            ' test, which takes them with timeouts.
            Dim connection As New BlockingCollection(Of Boolean)
            Dim states As New BlockingCollection(Of LLRPControl.CtrlState)
            Dim tags As New BlockingCollection(Of TagActivity)
            ctl = New LLRPControl("127.0.0.1")
            ' Set before Start. The log checks below show AutoSet_Statid sent as mode 1002,
            ' Session2 as session 2 and Dual_Target as search mode 2.
            ctl.SetRFIDConfig(LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Statid, LLRPControl.RFIDMode.RFIDSession.Session2, LLRPControl.RFIDMode.RFIDSearchMode.Dual_Target)
            ' As SystemManager does: the antennas are configured when the connection comes up.
            AddHandler ctl.ConnectionStatusChanged,
                Sub(up)
                    ' The antennas are set again on every connect, with antenna 2 disabled.
                    If up Then
                        ctl.ClearAntennaConfiguration()
                        ctl.SetAntennaConfiguration(1, True, 30.0, -70)
                        ctl.SetAntennaConfiguration(2, False, 30.0, -70)
                        ctl.SetAntennaConfiguration(3, True, 20.0, -70)
                    End If
                    ' Added after the antenna calls, so the test sees "up" only once the antennas
                    ' are configured.
                    connection.Add(up)
                End Sub
            AddHandler ctl.StatusChange, Sub(sender, newState) states.Add(newState)
            AddHandler ctl.TagsObserved,
                Sub(sender, list)
                    For Each t As TagActivity In list
                        tags.Add(t)
                    Next
                End Sub
            ctl.Start()

            Dim up1 As Boolean
            Assert.True(connection.TryTake(up1, 10000) AndAlso up1)
            Assert.True(ctl.IsConnected)

            ctl.EnableRead(LLRPControl.CtrlEventId.EnableRead)
            Dim state As LLRPControl.CtrlState
            Assert.True(states.TryTake(state, 5000))
            Assert.Equal(LLRPControl.CtrlState.Running, state)
            Dim seen As New Dictionary(Of String, String)
            Dim tag As TagActivity = Nothing
            ' Keyed by EPC, so repeated reads of one tag overwrite its entry. The loop ends after
            ' two distinct tags, or when no tag arrives for 5 s.
            While seen.Count < 2 AndAlso tags.TryTake(tag, 5000)
                seen(tag.EPCTag.GetHexString()) = tag.SerializedTIDString
            End While
            Assert.Equal(TID1, seen(TAG1))
            Assert.Equal("", seen(TAG2))

            ' The reader got the power and sensitivity of the enabled antennas (table indexes of 30 and
            ' 20 dBm, -70 dB), and a ROSpec on antennas 1 and 3 with the mode, session and search mode.
            Dim until = DateTime.Now.AddSeconds(3)
            ' The reader's log lines arrive asynchronously, so the test waits up to 3 s for the
            ' inventory to start before joining them.
            While Not output.Any(Function(l) l.Contains("inventory started")) AndAlso DateTime.Now < until
                System.Threading.Thread.Sleep(50)
            End While
            Dim log = String.Join(vbLf, output)
            Assert.Contains("SET_READER_CONFIG: antenna 1, receiver sensitivity index 11 (-70 dB), transmit power index 81 (3000 dBm x 100)", log)
            Assert.Contains("SET_READER_CONFIG: antenna 3, receiver sensitivity index 11 (-70 dB), transmit power index 41 (2000 dBm x 100)", log)
            Assert.DoesNotContain("SET_READER_CONFIG: antenna 2", log)
            Assert.Contains("ROSpec 1 added, antennas 1,3", log)
            Assert.Contains("ADD_ROSPEC: antenna 0, mode 1002, session 2, search mode 2", log)

            ctl.DisableRead()
            Assert.True(states.TryTake(state, 5000))
            Assert.Equal(LLRPControl.CtrlState.Idle, state)
            ' Drops tags read before the stop took effect. The 800 ms pause then shows no new tags
            ' arrive once Idle.
            While tags.TryTake(tag) : End While
            System.Threading.Thread.Sleep(800)
            Assert.Equal(0, tags.Count)

            ' Killing the reader drops the connection, which ConnectionStatusChanged reports as
            ' False.
            reader.Kill()
            Dim up2 As Boolean = True
            Assert.True(connection.TryTake(up2, 5000))
            Assert.False(up2)
            Assert.False(ctl.IsConnected)
        Finally
            ' The control is shut down first. The reader is then killed if still running and
            ' awaited, so it does not outlive the test.
            If ctl IsNot Nothing Then ctl.ShutdownWithWait(1000)
            If Not reader.HasExited Then reader.Kill()
            reader.WaitForExit(5000)
        End Try
    End Sub

End Class
