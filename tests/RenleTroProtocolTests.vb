Imports RenleTro.RFID.DalmeLix
Imports RenleTro.RFID.ISO15693
Imports RenleTro.RFID.KSW
Imports Xunit

' ISO 15693 command/response model and code texts
Public Class RenleTroIso15693Tests
    <Fact>
    Public Sub ResponsesParseDataOrErrorAndCodesHaveTexts()
        ' Parse takes the first byte as flags and the rest as data. ToString prints the data as
        ' space-separated hex pairs.
        Dim ok As ISO15693Response = ISO15693Response.Parse(New Byte() {0, &H11, &H22})
        Assert.False(ok.IsError)
        Assert.Equal(New Byte() {&H11, &H22}, ok.Data)
        Assert.Equal("Flags: None, Data: 11 22", ok.ToString())

        ' Flag value 1 marks an error, so the next byte, 0x12, is read as the error code.
        Dim bad As ISO15693Response = ISO15693Response.Parse(New Byte() {1, &H12})
        Assert.True(bad.IsError)
        Assert.Equal(ErrorId.BlockIsLocked, bad.ErrId)
        Assert.Equal("Block is locked", ErrorIdToString(bad.ErrId))
        ' An error flag with no code byte after it can't be parsed, so TryParse returns Nothing.
        Assert.Null(ISO15693Response.TryParse(New Byte() {1}))

        ' Unnamed codes are printed in decimal, with the text chosen by the range the code falls
        ' in: 0xA5 becomes 165, 0xBD 189 and 0xE1 225.
        Assert.Equal("Vendor specific error 165", ErrorIdToString(CType(&HA5, ErrorId)))
        Assert.Equal("Get system information", CommandIdToString(CommandId.GetSystemInfo))
        Assert.Equal("Custom command (reserved) 5", CommandIdToString(CType(5, CommandId)))
        Assert.Equal("IC manufacturer specific command 189", CommandIdToString(CType(&HBD, CommandId)))
        Assert.Equal("Unknown command 225", CommandIdToString(CType(&HE1, CommandId)))

        ' ToString shows the command id as 0x20 and the data in hex.
        Dim cmd As New ISO15693Command(RequestFlags.HighBitRate Or RequestFlags.Addressed, CommandId.Read, New Byte() {1, 2})
        Assert.Equal(CByte(&H20), cmd.CmdId)
        Assert.EndsWith("Command: 0x20, Data: 01 02", cmd.ToString())
    End Sub
End Class

' DalmeLix StxE2 and StxNG framing
Public Class RenleTroStxFrameTests
    <Fact>
    Public Sub StxE2CrcIsTheReflectedCcittCrc()
        ' 0x2189 is the well-known check value of the reflected CCITT CRC over the ASCII digits 1
        ' to 9.
        Assert.Equal(CUShort(&H2189), StxE2Frame.CalcCRC(Text.Encoding.ASCII.GetBytes("123456789")))
    End Sub

    <Fact>
    Public Sub StxE2FramesBuildAndParseBack()
        Dim f As New StxE2Frame(StxE2Frame.StxE2FrameType.STANDARD)
        f.Adrs = 1
        f.FrameId = &H10
        f.SetData(New Byte() {&HAA, &HBB, &HCC})
        Dim bytes As Byte() = f.GetFrameBytes()
        ' The CRC is taken over the address through the last data byte, without the leading 2, and
        ' is appended high byte first.
        Dim crc As UShort = StxE2Frame.CalcCRC(bytes, 1, 7)
        Assert.Equal(New Byte() {2, 1, &H10, 3, &HAA, &HBB, &HCC, CByte(crc >> 8), CByte(crc And &HFF)}, bytes)

        Dim buffer As Byte() = bytes.Concat(New Byte() {14, 7}).ToArray()
        ' Parse removes the frame it reads from the buffer it was given and leaves the trailing
        ' 14, 7 in place.
        Dim back As StxE2Frame = StxE2Frame.Parse(buffer)
        Assert.Equal(CByte(1), back.Adrs)
        Assert.Equal(CByte(&H10), back.FrameId)
        Assert.Equal(New Byte() {&HAA, &HBB, &HCC}, back.Data(0))
        Assert.Equal(New Byte() {14, 7}, buffer)
        ' Those two leftover bytes give no frame and are kept, while the junk below is dropped
        ' whole.
        Assert.Null(StxE2Frame.Parse(buffer))
        Assert.Equal(2, buffer.Length)

        ' Length byte 0xFF marks a variable frame. Its blocks 2,AA,BB and 1,CC each start with
        ' their size and are followed by 0xFF, and the CRC over bytes 1 to 9 fills the two zero
        ' slots.
        Dim variable As Byte() = {2, 1, &H11, &HFF, 2, &HAA, &HBB, 1, &HCC, &HFF, 0, 0, 14, 7}
        Dim vcrc As UShort = StxE2Frame.CalcCRC(variable, 1, 10)
        variable(10) = CByte(vcrc >> 8)
        variable(11) = CByte(vcrc And &HFF)
        Dim vf As StxE2Frame = StxE2Frame.Parse(variable)
        Assert.True(vf.IsVariableLength)
        Assert.Equal(2, vf.Data.Count)
        Assert.Equal(New Byte() {&HCC}, vf.Data(1))
        Assert.Equal(New Byte() {14, 7}, variable)

        Dim fast As New StxE2Frame(StxE2Frame.StxE2FrameType.FASTMODE)
        fast.FrameId = 5
        fast.SetData(New Byte() {9, 8})
        ' Fast mode has no address and no CRC: 30, frame id, length, then data.
        Assert.Equal(New Byte() {30, 5, 2, 9, 8}, fast.GetFrameBytes())

        Dim junk As Byte() = {&H55, 1, 2}
        Assert.Null(StxE2Frame.Parse(junk))
        Assert.Empty(junk)

        ' A frame corrupted on the line fails its CRC and is dropped.
        Dim corrupted As Byte() = bytes.ToArray()
        ' Flipping one bit of BB breaks the CRC, and the bad bytes are consumed rather than kept
        ' for a retry.
        corrupted(5) = corrupted(5) Xor CByte(1)
        Assert.Null(StxE2Frame.Parse(corrupted))
        Assert.Empty(corrupted)
    End Sub

    <Fact>
    Public Sub StxNGFramesBuildAndParseBack()
        Dim p As New StxNGPayload(&H102)
        p.AppendData(CUShort(&H3344))
        p.AppendData("AB")
        Dim f As New StxNGFrame(7, p)
        Dim bytes As Byte() = f.GetFrameBytes()
        ' The frame is 1, address 7, payload id 01 02, length 00 05 (both big-endian), then 33 44
        ' and AB with a zero terminator. The last byte is the sum of all earlier bytes:
        ' 1+7+1+2+0+5+0x33+0x44+0x41+0x42 = 266, so its low byte is 0x0A.
        Assert.Equal(New Byte() {1, 7, 1, 2, 0, 5, &H33, &H44, 65, 66, 0, &HA}, bytes)

        Dim incomplete As Byte() = bytes.Take(8).ToArray()
        ' A frame that is cut short gives Nothing and stays intact, so more bytes can be added to
        ' it later.
        Assert.Null(StxNGFrame.Parse(incomplete))
        Assert.Equal(8, incomplete.Length)

        Dim buffer As Byte() = bytes.Concat(New Byte() {1}).ToArray()
        Dim back As StxNGFrame = StxNGFrame.Parse(buffer)
        Assert.Equal(New Byte() {1}, buffer)
        Assert.Equal(CByte(7), back.Adrs)
        Dim rp As StxNGPayload = back.GetPayload()
        Assert.Equal(CUShort(&H102), rp.PayloadId)
        Dim i As Integer = 0
        ' The parse methods advance i by two bytes for the UInt16 and three for AB with its
        ' terminator, which gives 5.
        Assert.Equal(CUShort(&H3344), rp.ParseUInt16(i))
        Assert.Equal("AB", rp.ParseString(i))
        Assert.Equal(5, i)
        Assert.Contains("Data(Len=5): 33 44 41 42 00", back.ToString())
        Dim signed As New StxNGPayload(1)
        signed.AppendData(CSByte(-2))
        signed.AppendData(CByte(9))
        ' The Get methods read at a fixed index without a cursor, and 0xFE reads back as -2 when
        ' signed.
        Assert.Equal(CSByte(-2), signed.GetInt8(0))
        Assert.Equal(CByte(9), signed.GetUInt8(1))

        Dim junk As Byte() = {2, 1}
        Assert.Null(StxNGFrame.Parse(junk))
        Assert.Empty(junk)

        ' A frame corrupted in transit fails its checksum and is dropped.
        Dim corrupted As Byte() = bytes.ToArray()
        ' Changing 0x33 to 0x34 makes the sum 0x0B, which no longer matches the trailing 0x0A.
        corrupted(6) = &H34
        Assert.Null(StxNGFrame.Parse(corrupted))
        Assert.Empty(corrupted)
    End Sub
End Class

' KSW VarioSens custom commands
Public Class RenleTroVarioSensTests
    <Fact>
    Public Sub CommandsCarryManufacturerUidAndArgumentsAndRepliesParse()
        Dim c As ISO15693Command = VarioSens.BuildVerifyPassword(&H1122334455667788UL, VarioSens.KSWPassword.Level2, &HA1B2C3D4UI)
        Assert.Equal(CByte(VarioSens.CommandId.VerifyPWD), c.CmdId)
        Assert.Equal(RequestFlags.AddressAndSelect Or RequestFlags.Addressed, c.Flags)
        ' The data is the leading byte 0x17, then the UID least significant byte first, then level
        ' 2, then the password, also little-endian.
        Assert.Equal(New Byte() {&H17, &H88, &H77, &H66, &H55, &H44, &H33, &H22, &H11, 2, &HD4, &HC3, &HB2, &HA1}, c.Data)
        Dim unaddressed As ISO15693Command = VarioSens.BuildGetTimerState()
        ' Without a UID the Addressed flag is dropped and only the leading byte is sent.
        Assert.Equal(RequestFlags.AddressAndSelect, unaddressed.Flags)
        Assert.Equal(New Byte() {&H17}, unaddressed.Data)

        Dim ts As VarioSens.TimerState = Nothing
        ' The data bytes read little-endian as 0x85000010. Its low 25 bits give x, bit 31 gives
        ' the start flag, and the bits between give battery level 2.
        Assert.True(VarioSens.ParseGetTimerState(ISO15693Response.Parse(New Byte() {0, &H10, 0, 0, &H85}), ts))
        Assert.Equal(&H1000010UI, ts.x)
        Assert.Equal(CByte(2), ts.BatteryVoltageLevel)
        Assert.Equal(CByte(1), ts.StartFlag)

        Dim err As Byte = 0
        ' An error reply makes the parser return False and hand back the code 0xA0.
        Assert.False(VarioSens.ParseVerifyPassword(ISO15693Response.Parse(New Byte() {1, &HA0}), err))
        Assert.Equal("Wrong Password", New VarioSens().ErrorIdToString(CType(err, VarioSens.ErrorId)))
        Dim err2 As Byte = 0
        Assert.False(VarioSens.ParseSetLogMode(ISO15693Response.Parse(New Byte() {1, &HA2}), err2))
        Assert.Equal(CByte(&HA2), err2)
    End Sub

    ' Calibration -10.0 at 100 ticks, 20.0 at 400 ticks; 110 ticks overflowed Short arithmetic before.
    <Fact>
    Public Sub TemperatureInterpolatesTheCalibrationWithoutOverflow()
        Dim block05 As UInteger = (100UI << 22) Or (200UI << 11) Or (1UI << 10) Or 100UI
        Dim state As New VarioSens.LogState(0, block05, 400UI << 20, 0, 0, 0, 110UI << 10, 0, 0)
        ' From -10.0 at 100 ticks to 20.0 at 400 ticks, each tick is 0.1 degree: 110 gives -10 +
        ' 10 × 0.1 = -9.0, and 105 gives -9.5.
        Assert.Equal(-9.0, state.ComputeTemp(110))
        Assert.Equal(-9.5, state.ComputeTemp(105))
        ' The upper limit is the 110 packed into the seventh argument, converted with the same
        ' calibration.
        Assert.Equal(-9.0, state.UpperLimit)
        ' Codes without a name print as Unknown with the code in hex.
        Assert.Equal("Unknown 0xB0", New VarioSens().ErrorIdToString(CType(&HB0, VarioSens.ErrorId)))
    End Sub
End Class
