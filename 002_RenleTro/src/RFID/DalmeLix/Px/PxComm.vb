' Drives a serial RFID reader by building PxCommand frames, sending them over an StxE2 port and
' turning each reply into a Boolean result plus ByRef outputs. Every command method ends in
' TxPxCmdReply, either directly or through ISOCmdExec, which wraps an ISO 15693 tag command inside
' a PassThrough frame and parses the tag's answer. TxPxCmdReply needs Connect to have been called,
' sends one frame, waits up to mResponseTimeout for the reply and records a status code in
' mLastStatusCode. ISO callers overwrite that code with the tag's error id when the tag reports an
' error, so both status message properties read the same field through different code tables.
' Reader identity from UpdateReaderInfo is cached for FirmWareVersion, ReaderIdentification and
' IsTagTypeSupported.
Imports System.IO.Ports
Imports System.Text
Imports RenleTro.Utility
Imports RenleTro.RFID.ISO15693

Namespace RFID.DalmeLix.Px

  Public Class PxComm
    ''' <summary>
    ''' Serial speed that Connect uses when no BaudRate is passed, and the value the constructor
    ''' stores in mBaudRate.
    ''' </summary>
    Public Const DEFAULT_BAUD_RATE As Integer = 38400

    ''' <summary>
    ''' Reader identifications that IsTagTypeSupported compares with the 7-character ASCII
    ''' identification cached by UpdateReaderInfo.
    ''' </summary>
    Private Const FIRMWARE_LF12039 As String = "LF12039"
    Private Const FIRMWARE_LF12041 As String = "LF12041"
    Private Const FIRMWARE_LF12040 As String = "LF12040"
    Private Const FIRMWARE_LF11504 As String = "LF11504"

    ''' <summary>
    ''' Cached reader identity. Only UpdateReaderInfo fills it, so until a reply of the right length
    ''' arrives both strings are Nothing.
    ''' </summary>
    Private Structure ReaderID
      Dim Identification As String
      Dim Version As String
    End Structure

    ''' <summary>
    ''' Transport owned by this instance. It is created in the constructor but not opened until
    ''' Connect.
    ''' </summary>
    Private mPort As StxE2
    ''' <summary>
    ''' Milliseconds handed to RxResponse on every exchange.
    ''' </summary>
    Private mResponseTimeout As Integer
    Private mFrameType As StxE2Frame.StxE2FrameType
    Private mReaderId As ReaderID
    Private mPadBytes As Byte()

    Private mBuffer As Byte()
    Private mBaudRate As Integer

    ''' <summary>
    ''' Shared outcome of the most recent operation. TxPxCmdReply sets 0 on success, -1, -2 or -9
    ''' for local failures, or the reader's ErrId. ISO methods then replace it with the tag's ErrId
    ''' on a tag error. Later calls overwrite it, so read it straight after the call of interest.
    ''' </summary>
    Private mLastStatusCode As Integer
    Private mTagType As TagType


    ''' <summary>
    ''' Duration in milliseconds of the last exchange that reached the end of TxPxCmdReply's Try
    ''' block. It is not updated when an exception is swallowed there.
    ''' </summary>
    Private mLastCommandTime As Long


    ''' <summary>
    ''' Only prepares state. No port is opened here, so IsConnected stays False and every command
    ''' throws until Connect is called.
    ''' </summary>
    Public Sub New()
      'comm port
      mPort = New StxE2
      'Response timeout to 1 second
      mResponseTimeout = 1000
      'frame type
      mFrameType = StxE2Frame.StxE2FrameType.NotAddressed
      Me.mPadBytes = {&HAA, &HAA, &HAA, &HAA, &HAA, &HAA, &HAA, &HAA, &HAA}

      ' An upper bound of 8 gives nine bytes, the same length as mPadBytes.
      ReDim mBuffer(8)

      Me.mBaudRate = DEFAULT_BAUD_RATE
    End Sub

    ''' <summary>
    ''' Opens the port as 8 data bits, no parity and one stop bit at the given speed. The speed is
    ''' passed straight through, and mBaudRate is not updated.
    ''' </summary>
    Public Sub Connect(ComPort As String, Optional BaudRate As Integer = DEFAULT_BAUD_RATE)
      mPort.ConnectSerial(ComPort, BaudRate, Parity.None, 8, StopBits.One)
    End Sub

    ''' <summary>
    ''' Switches the RF field off while the port is still open, because TurnRFOff throws once
    ''' disconnected. Each step has its own Try, so a failed RF-off never stops the port from
    ''' closing, and this method never throws.
    ''' </summary>
    Public Sub Disconnect()
      Try
        If IsConnected Then
          Call TurnRFOff()
        End If
      Catch ex As Exception
      End Try

      Try
        mPort.Disconnect()
      Catch ex As Exception
      End Try
    End Sub

#Region "Generic Commands"
    ''' <summary>
    ''' Caches reader identity from the first data field of the reply. It returns False without
    ''' touching the cache when the exchange fails, when there are no fields, or when the first
    ''' field is not exactly 9 bytes long.
    ''' </summary>
    Public Function UpdateReaderInfo() As Boolean
      Dim updatereaderinfo_result As Boolean = False
      Dim com As New PxCommand(CommandId.GetReaderInfo)
      Dim resp As PxResponse = Nothing
      If TxPxCmdReply(com, resp) Then
        If Not resp.Data Is Nothing AndAlso resp.Data.Count > 0 Then
        Else
          Return False
        End If
      Else
        Return False
      End If

      ' Layout of the 9 bytes: bytes 0 and 1 are numbers shown as "HW:major.minor", and bytes 2 to
      ' 8 are ASCII text. For example, a field starting with 3 and 1 yields Version "HW:3.1".
      If resp.Data(0).Length = 9 Then
        mReaderId = New ReaderID()
        mReaderId.Version = String.Format("HW:{0}.{1}", resp.Data(0)(0), resp.Data(0)(1))
        mReaderId.Identification = ASCIIEncoding.ASCII.GetString(resp.Data(0), 2, 7)
        updatereaderinfo_result = True
      End If

      Return updatereaderinfo_result
    End Function
    ''' <summary>
    ''' True only when the reader acknowledged the reset with a non-failed reply whose id matches
    ''' the frame. The reply content is ignored.
    ''' </summary>
    Public Function ResetReader() As Boolean
      Dim com As New PxCommand(CommandId.Reset)
      Dim resp As PxResponse = Nothing
      Return TxPxCmdReply(com, resp)
    End Function
    ''' <summary>
    ''' Same pattern as ResetReader: the result is purely the exchange outcome, and LastStatusCode
    ''' explains any failure.
    ''' </summary>
    Public Function TurnRFOn() As Boolean
      Dim com As New PxCommand(CommandId.TurnRFOn)
      Dim resp As PxResponse = Nothing
      Return TxPxCmdReply(com, resp)
    End Function
    Public Function TurnRFOff() As Boolean
      Dim com As New PxCommand(CommandId.TurnRFOff)
      Dim resp As PxResponse = Nothing
      Return TxPxCmdReply(com, resp)
    End Function
    ''' <summary>
    ''' Succeeds only when the reply holds exactly one field of exactly one byte. On any other reply
    ''' RangeValue keeps the caller's value.
    ''' </summary>
    Public Function PowerSupplyLevel(ByRef RangeValue As Byte) As Boolean
      Dim powersupplylevel_result As Boolean = False
      Dim com As New PxCommand(CommandId.GetOutputPowerLevel)
      Dim resp As PxResponse = Nothing
      If TxPxCmdReply(com, resp) AndAlso Not resp.Data Is Nothing AndAlso resp.Data.Count = 1 AndAlso resp.Data(0).Length = 1 Then
        RangeValue = resp.Data(0)(0)
        powersupplylevel_result = True
      Else

      End If
      Return powersupplylevel_result
    End Function
    ''' <summary>
    ''' Sends Parameter as the single data byte. The function returns True whenever the exchange
    ''' succeeds. Value is only assigned when Parameter is non-zero and the single reply field is
    ''' non-empty, so otherwise the caller's Value is left as it was.
    ''' </summary>
    Public Function getStandAloneSettings(ByVal Parameter As Byte, ByRef Value As String) As Boolean
      Dim com As New PxCommand(CommandId.GetStandAloneSettings)
      Dim resp As PxResponse = Nothing
      Dim writer As New ByteWriter(False)
      writer.Write(Parameter)
      com.SetData(writer.Data)
      If TxPxCmdReply(com, resp) Then
        If Not resp.Data Is Nothing AndAlso resp.Data.Count = 1 AndAlso resp.Data(0).Length > 0 AndAlso Parameter <> 0 Then
          Value = ASCIIEncoding.ASCII.GetString(resp.Data(0))
        Else
        End If
      Else
        Return False
      End If

      Return True
    End Function
    ''' <summary>
    ''' RFTagType is reset to NoTag before sending, so every False return leaves NoTag. The request
    ''' carries one zero data byte, and the one-byte reply is cast directly to TagType.
    ''' </summary>
    Public Function DetectChipType(ReturnId As Boolean, ByRef RFTagType As TagType) As Boolean
      Dim detectchiptype_result As Boolean = False
      Dim com As New PxCommand(CommandId.DetectChipType)
      Dim resp As PxResponse = Nothing
      RFTagType = TagType.NoTag
      Dim writer As New ByteWriter(False)
      writer.Write(CByte(0))
      com.SetData(writer.Data)
      If TxPxCmdReply(com, resp) AndAlso Not resp.Data Is Nothing AndAlso resp.Data.Count = 1 AndAlso resp.Data(0).Length = 1 Then
        RFTagType = CType(resp.Data(0)(0), TagType)
        detectchiptype_result = True
      Else

      End If

      Return detectchiptype_result
    End Function
    ''' <summary>
    ''' Like PowerSupplyLevel: exactly one one-byte field is required, and State is untouched
    ''' otherwise.
    ''' </summary>
    Public Function GetIO(ByRef State As Byte) As Boolean
      Dim getio_result As Boolean = False
      Dim com As New PxCommand(CommandId.GetIO)
      Dim resp As PxResponse = Nothing
      If TxPxCmdReply(com, resp) AndAlso Not resp.Data Is Nothing AndAlso resp.Data.Count = 1 AndAlso resp.Data(0).Length = 1 Then
        State = resp.Data(0)(0)
        getio_result = True
      Else

      End If
      Return getio_result
    End Function
    ''' <summary>
    ''' The Boolean is serialized by ByteWriter as the only data. The reply content is not
    ''' inspected.
    ''' </summary>
    Public Function SetIO(ByVal OutPutState As Boolean) As Boolean
      Dim com As New PxCommand(CommandId.Set_IO)
      Dim resp As PxResponse = Nothing
      Dim writer As New ByteWriter(False)
      writer.Write(OutPutState)
      com.SetData(writer.Data)
      Return TxPxCmdReply(com, resp)
    End Function
#End Region


#Region "ISO15693 Commands"
    ''' <summary>
    ''' Wraps an ISO command for the reader as RequestType byte, ISO flags byte, command id, then
    ''' command data. The return value reports only the reader exchange. Tag-level errors arrive in
    ''' Response.IsError, and Response is parsed only when the reply has exactly one data field;
    ''' any other reply returns True only when no reply was awaited.
    ''' </summary>
    Public Function ISOCmdExec(ByVal RequestType As PxISO15693CommandFlags, ByVal ISOCmd As ISO15693.ISO15693Command, ByRef Response As ISO15693.ISO15693Response) As Boolean
      Dim isocmdexec_result As Boolean = False
      Dim com As New PxCommand(CommandId.PassThrough)
      Dim resp As PxResponse = Nothing
      Dim writer As New ByteWriter(False)
      ' The payload is the request type, the ISO flags, the ISO command id and then the command's
      ' own data. The tag command therefore travels inside the reader's PassThrough frame.
      writer.Write(CByte(RequestType))
      writer.Write(CByte(ISOCmd.Flags))
      writer.Write(ISOCmd.CmdId)
      writer.Write(ISOCmd.Data)
      com.SetData(writer.Data)
      ' When the exchange fails, Response is never assigned, so callers that passed Nothing still
      ' hold Nothing.
      If TxPxCmdReply(com, resp) Then
        If Not resp.Data Is Nothing AndAlso resp.Data.Count = 1 Then
          Response = ISO15693.ISO15693Response.TryParse(resp.Data(0))
          isocmdexec_result = True
        Else
          resp.SetData(resp.Data)
          isocmdexec_result = (RequestType And PxISO15693CommandFlags.WaitReply) = 0
        End If
      Else

      End If
      Return isocmdexec_result
    End Function

    ''' <summary>
    ''' Builds the Inventory command by hand instead of calling ISOCmdExec, so that every data field
    ''' of the reply can be read as one tag. ISOCmdExec only parses a single field.
    ''' </summary>
    Public Function ISOInventory(ByRef TagList As List(Of ISO15693.TagInfo)) As Boolean
      Dim isoinventory_result As Boolean = False
      Dim Cmd As New ISO15693.ISO15693Command(RequestFlags.SelectFlagSet, ISO15693.CommandId.Inventory)
      ' A fresh list is assigned before any exchange, so callers get an empty list, never Nothing,
      ' when this returns False.
      TagList = New List(Of ISO15693.TagInfo)
      Dim wr As New ByteWriter(True)
      ' The Inventory request carries a single zero byte as its data.
      wr.Write(CByte(0))
      Cmd.SetData(wr.Data)

      Dim FullCmd As New PxCommand(CommandId.PassThrough)
      Dim Resp As PxResponse = Nothing
      wr = New ByteWriter(False)
      ' Same wrapper layout as ISOCmdExec, with the literal 4 as the request type byte.
      wr.Write(CByte(4))
      wr.Write(CByte(Cmd.Flags))
      wr.Write(Cmd.CmdId)
      wr.Write(Cmd.Data)
      FullCmd.SetData(wr.Data)
      If TxPxCmdReply(FullCmd, Resp) AndAlso Not Resp.Data Is Nothing AndAlso Resp.Data.Count > 0 Then
        For Each ByteStr As Byte() In Resp.Data
          ' A field becomes a tag only when the low nibble of its first byte is zero; other fields
          ' are skipped silently. Byte 1 holds the information flags, byte 2 the DSFID, and bytes
          ' 3 to 10 the UID, read by BitConverter in machine byte order. So each accepted field
          ' needs at least 11 bytes.
          If (ByteStr(0) And &HF) = 0 Then
            Dim tag As New ISO15693.TagInfo
            tag.InformationFlag = CType(ByteStr(1), ISO15693.InfoFlag)
            tag.DSFID = ByteStr(2)
            tag.UID = BitConverter.ToUInt64(ByteStr, 3)
            TagList.Add(tag)
          Else
          End If
        Next
        ' True as soon as the reply had any fields, even if every field was skipped and TagList is
        ' empty.
        isoinventory_result = True
      Else
      End If
      Return isoinventory_result
    End Function

    ''' <summary>
    ''' UID-only view of the full inventory. Unlike that overload, it returns False when no tag was
    ''' found, and then TagList keeps whatever the caller passed in.
    ''' </summary>
    Public Function ISOInventory(ByRef TagList As List(Of ULong)) As Boolean
      Dim tags As New List(Of ISO15693.TagInfo)
      If ISOInventory(tags) AndAlso tags Is Nothing = False AndAlso tags.Count > 0 Then
      Else
        Return False
      End If

      TagList = New List(Of ULong)
      Dim tag As ISO15693.TagInfo
      For Each tag In tags
        TagList.Add(tag.UID)
      Next

      Return True
    End Function
    ''' <summary>
    ''' Sent with the address flag but with no UID in the data, relying on the flag set alone.
    ''' ISOTagInfo is Nothing on every False return. Tag errors are stored in mLastStatusCode, while
    ''' transport failures keep TxPxCmdReply's code.
    ''' </summary>
    Public Function ISOGetSystemInfo(ByRef ISOTagInfo As ISO15693.TagInfo) As Boolean
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.GetSystemInfo)
      Dim resp As ISO15693Response = Nothing
      ISOTagInfo = Nothing
      If Me.ISOCmdExec(PxISO15693CommandFlags.WaitReply, cmd, resp) Then
        If resp.IsError = False Then
          ISOTagInfo = ISO15693.TagInfo.Parse(resp)
          Return True
        Else
          Me.mLastStatusCode = resp.ErrId
        End If
      End If
      Return False
    End Function
    ''' <summary>
    ''' Validation runs before any I/O, so bad arguments throw ArgumentException instead of
    ''' returning False. Widening with CInt stops the Byte sum from overflowing. For example, 250 +
    ''' 5 = 255 passes, but 250 + 6 = 256 throws.
    ''' </summary>
    Public Function ISOGetMultipleBlockSecurityStatus(ByVal UID As ULong, ByVal FirstBlockNumber As Byte, ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean
      Dim isogetmultipleblocksecuritystatus_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.GetMultipleBlockSecurityStatus)
      Dim resp As ISO15693Response = Nothing
      If NumberOfBlocks = 0 Then
        Throw New System.ArgumentException("Number of blocks cannot be 0", "NumberOfBlocks")
      Else

      End If
      If CInt(FirstBlockNumber) + NumberOfBlocks > 255 Then
        Throw New System.ArgumentException("First Block Number + Number Of Blocks cannot be greater than 255", "FirstBlockNumber")
      Else

      End If
      BlockStatus = Nothing
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(FirstBlockNumber)
      ' ISO 15693 encodes the block count as count minus one, so 4 blocks go out as 3.
      writer.Write(CByte(NumberOfBlocks - 1))
      cmd.SetData(writer.Data)
      ' The reply must be NumberOfBlocks + 6 bytes, and the status bytes start at offset 6. For
      ' example, with 4 blocks a 10-byte reply supplies bytes 6 to 9. After the reverse, reply
      ' byte 9 becomes BlockStatus(0).
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply, cmd, resp) AndAlso resp.Data.Length = NumberOfBlocks + 6 Then
        ReDim BlockStatus(NumberOfBlocks - 1)
        Array.Copy(resp.Data, 6, BlockStatus, 0, NumberOfBlocks)
        Array.Reverse(BlockStatus)
        isogetmultipleblocksecuritystatus_result = True
      Else

      End If
      Return isogetmultipleblocksecuritystatus_result
    End Function
    ''' <summary>
    ''' Same exchange as the UID overload, but without a UID in the data, so the tag is chosen by
    ''' the flags set alone. Argument checks and reply layout are identical.
    ''' </summary>
    Public Function ISOGetMultipleBlockSecurityStatus(ByVal FirstBlockNumber As Byte, ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean
      Dim isogetmultipleblocksecuritystatus_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.GetMultipleBlockSecurityStatus)
      Dim resp As ISO15693Response = Nothing
      If NumberOfBlocks = 0 Then
        Throw New System.ArgumentException("Number of blocks cannot be 0", "NumberOfBlocks")
      Else

      End If
      If CInt(FirstBlockNumber) + NumberOfBlocks > 255 Then
        Throw New System.ArgumentException("First Block Number + Number Of Blocks cannot be greater than 255", "FirstBlockNumber")
      Else

      End If
      BlockStatus = Nothing
      Dim writer As New ByteWriter(True)
      writer.Write(FirstBlockNumber)
      writer.Write(CByte(NumberOfBlocks - 1))
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply, cmd, resp) AndAlso resp.Data.Length = NumberOfBlocks + 6 Then
        ReDim BlockStatus(NumberOfBlocks - 1)
        Array.Copy(resp.Data, 6, BlockStatus, 0, NumberOfBlocks)
        Array.Reverse(BlockStatus)
        isogetmultipleblocksecuritystatus_result = True
      Else

      End If
      Return isogetmultipleblocksecuritystatus_result
    End Function
    ''' <summary>
    ''' The option flag is OR-ed onto the request flags only when asked. WriteRequest is added to
    ''' WaitReply for this state-changing command, as for every lock and write method in this
    ''' region.
    ''' </summary>
    Public Function ISOLockBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isolockblock_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.LockBlock)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(BlockNumber)
      cmd.SetData(writer.Data)
      ' True only when both the exchange succeeds and the tag reports no error. A tag error stores
      ' its ErrId in mLastStatusCode and returns False.
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isolockblock_result = True
        End If
      Else

      End If
      Return isolockblock_result
    End Function
    ''' <summary>
    ''' Identical to the UID overload apart from the address data: only the block number is written.
    ''' </summary>
    Public Function ISOLockBlock(ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isolockblock_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.LockBlock)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(BlockNumber)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isolockblock_result = True
        End If
      Else

      End If

      Return isolockblock_result
    End Function
    ''' <summary>
    ''' The reply data must be exactly BlockSize bytes long. The copy is then reversed, so a 4-byte
    ''' reply {1,2,3,4} yields BlockData {4,3,2,1}. BlockData is Nothing on every False return.
    ''' </summary>
    Public Function ISOReadSingleBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
      Dim isoreadsingleblock_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.ReadSingleBlock)
      Dim resp As ISO15693Response = Nothing
      BlockData = Nothing
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(BlockNumber)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
          Return False
        Else

        End If
      Else
        Return False
      End If
      ' A tag error returns early above, so reaching here means the tag accepted the read and only
      ' the length is still checked.
      If resp.Data Is Nothing = False AndAlso resp.Data.Length = BlockSize Then
        ReDim BlockData(BlockSize - 1)
        Array.Copy(resp.Data, 0, BlockData, 0, BlockSize)
        Array.Reverse(BlockData)
        isoreadsingleblock_result = True
      Else

      End If
      Return isoreadsingleblock_result
    End Function

    ''' <summary>
    ''' Same as the UID overload without the UID bytes, and with the same length check and byte
    ''' reversal.
    ''' </summary>
    Public Function ISOReadSingleBlock(ByVal BlockNumber As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
      Dim isoreadsingleblock_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.ReadSingleBlock)
      Dim resp As ISO15693Response = Nothing
      BlockData = Nothing
      Dim writer As New ByteWriter(True)
      writer.Write(BlockNumber)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply, cmd, resp) Then
        If resp.IsError Then
          mLastStatusCode = resp.ErrId
          Return False
        Else

        End If
      Else
        Return False
      End If

      If resp.Data Is Nothing = False AndAlso resp.Data.Length = BlockSize Then

        ReDim BlockData(BlockSize - 1)
        Array.Copy(resp.Data, 0, BlockData, 0, BlockSize)
        Array.Reverse(BlockData)

        isoreadsingleblock_result = True

      Else
        Return False
      End If

      Return isoreadsingleblock_result
    End Function
    ''' <summary>
    ''' Expects NumBlocks * BlockSize bytes, copied in reply order. Unlike the single-block read,
    ''' nothing is reversed here. Block count is sent as count minus one, and BlockData stays
    ''' Nothing on any failure.
    ''' </summary>
    Public Function ISOReadMultipleBlocks(ByVal UID As ULong, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
      Dim isoreadmultipleblocks_result As Boolean = False

      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.ReadMultipleBlocks)
      Dim resp As ISO15693Response = Nothing
      BlockData = Nothing
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(FirstBlock)
      writer.Write(CByte(NumBlocks - 1))
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          If resp.Data Is Nothing = False AndAlso resp.Data.Length = NumBlocks * BlockSize Then
            ReDim BlockData(NumBlocks * BlockSize - 1)
            Array.Copy(resp.Data, 0, BlockData, 0, NumBlocks * BlockSize)
            isoreadmultipleblocks_result = True
          Else

          End If
        End If
      Else

      End If

      Return isoreadmultipleblocks_result
    End Function
    ''' <summary>
    ''' Same behaviour as the UID overload without the UID bytes.
    ''' </summary>
    Public Function ISOReadMultipleBlocks(ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
      Dim isoreadmultipleblocks_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.ReadMultipleBlocks)
      Dim resp As ISO15693Response = Nothing
      BlockData = Nothing
      Dim writer As New ByteWriter(True)
      writer.Write(FirstBlock)
      writer.Write(CByte(NumBlocks - 1))
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply, cmd, resp) Then
        If resp.IsError Then
          mLastStatusCode = resp.ErrId
        Else
          If resp.Data Is Nothing = False AndAlso resp.Data.Length = NumBlocks * BlockSize Then
            ReDim BlockData(NumBlocks * BlockSize - 1)
            Array.Copy(resp.Data, 0, BlockData, 0, NumBlocks * BlockSize)
            isoreadmultipleblocks_result = True
          Else

          End If
        End If
      Else

      End If
      Return isoreadmultipleblocks_result
    End Function
    ''' <summary>
    ''' Because ReDim Preserve builds a new array, BlockData is padded with zeros or truncated to
    ''' exactly BlockSize bytes. Being ByVal, the caller's array is not resized. With the option
    ''' flag, one extra byte of value 32 follows the block data.
    ''' </summary>
    Public Function ISOWriteSingleBlock(ByVal UID As ULong, ByVal Block As Byte, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isowritesingleblock_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.WriteSingleBlock)
      Dim resp As ISO15693Response = Nothing
      ReDim Preserve BlockData(BlockSize - 1)
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(Block)
      writer.Write(BlockData)
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        writer.Write(CByte(32))
      Else

      End If
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isowritesingleblock_result = True
        End If
      Else

      End If
      Return isowritesingleblock_result
    End Function
    ''' <summary>
    ''' Identical to the UID overload without the UID bytes. ISOWriteTagBuffer uses this overload
    ''' for each block.
    ''' </summary>
    Public Function ISOWriteSingleBlock(ByVal Block As Byte, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isowritesingleblock_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.WriteSingleBlock)
      Dim resp As ISO15693Response = Nothing
      ReDim Preserve BlockData(BlockSize - 1)
      Dim writer As New ByteWriter(True)
      writer.Write(Block)
      writer.Write(BlockData)
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
        writer.Write(CByte(32))
      Else

      End If
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isowritesingleblock_result = True
        End If
      Else

      End If

      Return isowritesingleblock_result
    End Function
    ''' <summary>
    ''' Unlike the public writers, this returns the raw exchange result. A tag-level error in resp
    ''' is not examined, and mLastStatusCode is not updated for it. BlockData is padded or truncated
    ''' to DataLength bytes before being appended.
    ''' </summary>
    Private Function ISOWriteMultipleBlocks(UID As ULong, FirstBlock As Byte, NumBlocks As Byte, BlockData As Byte(), WriteOptionFlag As Boolean, DataLength As Byte) As Boolean
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.WriteMultipleBlocks)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else
      End If
      ReDim Preserve BlockData(DataLength - 1)
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(FirstBlock)
      writer.Write(CByte(NumBlocks - 1))
      writer.Write(BlockData)
      cmd.SetData(writer.Data)
      Return ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp)
    End Function
    ''' <summary>
    ''' Splits a long read into ISOReadMultipleBlocks calls of at most 72 \ BlockSize blocks. For
    ''' example, with BlockSize 4 (18 blocks per read), StartBlock 5 and BlocksToRead 40, it reads
    ''' blocks 5-22, 23-40 and 41-44. A BlockSize of 0 throws DivideByZeroException.
    ''' </summary>
    Public Function ISOReadTagBuffer(ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToRead As Byte, ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = 4) As Boolean
      BlockData = Nothing
      ' Tag Buffer Max 72 bytes
      Dim BlocksPerRead As Integer = 72 \ BlockSize
      ' BlocksToRead 0 makes an empty array here and an EndBlock below StartBlock, so the loop
      ' never runs and the method returns True with an empty BlockData.
      Dim TagBuffer(CInt(BlocksToRead) * BlockSize - 1) As Byte
      Dim EndBlock As Integer = StartBlock + BlocksToRead - 1

      For BlockNumber As Integer = StartBlock To EndBlock Step BlocksPerRead
        Dim BlocksToReadNow As Integer = BlocksPerRead
        'Checking last Block
        If BlockNumber + BlocksPerRead - 1 > EndBlock Then
          BlocksToReadNow = EndBlock - BlockNumber + 1
        End If

        Dim Buffer(BlocksToReadNow * BlockSize - 1) As Byte

        ' Buffer is replaced by the callee's array, which on success has exactly BlocksToReadNow *
        ' BlockSize bytes. The first failed chunk aborts, and BlockData stays Nothing.
        If ISOReadMultipleBlocks(UID, CByte(BlockNumber), CByte(BlocksToReadNow), Buffer, BlockSize) = False Then
          Return False
        End If

        ' Chunk offset within the result. In the example, the second chunk starts at (23 - 5) * 4
        ' = 72.
        Dim BlockIndex As Integer = (BlockNumber - StartBlock) * BlockSize
        System.Array.Copy(Buffer, 0, TagBuffer, BlockIndex, Buffer.Length)
      Next

      BlockData = TagBuffer
      Return True
    End Function
    ''' <summary>
    ''' Same chunking as the UID overload, but each chunk uses the read that carries no UID.
    ''' </summary>
    Public Function ISOReadTagBuffer(ByVal StartBlock As Byte, ByVal BlocksToRead As Byte, ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = 4) As Boolean
      BlockData = Nothing
      ' Tag Buffer Max 72 bytes
      Dim BlocksPerRead As Integer = 72 \ BlockSize
      Dim TagBuffer(CInt(BlocksToRead) * BlockSize - 1) As Byte
      Dim EndBlock As Integer = StartBlock + BlocksToRead - 1

      For BlockNumber As Integer = StartBlock To EndBlock Step BlocksPerRead
        Dim BlocksToReadNow As Integer = BlocksPerRead
        'Checking last Block
        If BlockNumber + BlocksPerRead - 1 > EndBlock Then
          BlocksToReadNow = EndBlock - BlockNumber + 1
        End If

        Dim Buffer(BlocksToReadNow * BlockSize - 1) As Byte

        If ISOReadMultipleBlocks(CByte(BlockNumber), CByte(BlocksToReadNow), Buffer, BlockSize) = False Then
          Return False
        End If

        Dim BlockIndex As Integer = (BlockNumber - StartBlock) * BlockSize
        System.Array.Copy(Buffer, 0, TagBuffer, BlockIndex, Buffer.Length)
      Next

      BlockData = TagBuffer
      Return True
    End Function

    ''' <summary>
    ''' Writes one block per ISOWriteSingleBlock call, reusing one BlockSize buffer. The data is
    ''' padded or truncated to BlocksToWrite * BlockSize first. For example, StartBlock 2,
    ''' BlocksToWrite 3 and BlockSize 4 write blocks 2, 3 and 4 from offsets 0, 4 and 8.
    ''' </summary>
    Public Function ISOWriteTagBuffer(ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim n As Integer = 0
      Dim buffer As Byte() = New Byte(BlockSize - 1) {}
      ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)
      ' The loop bound reaches one block past the range, but the exit check after each write stops
      ' it once n reaches the total. In the example it stops after block 4, when n is 12.
      For i As Integer = StartBlock To StartBlock + BlocksToWrite
        System.Array.Copy(BlockData, n, buffer, 0, BlockSize)
        n += BlockSize
        ' Stops at the first failed block. Blocks already written stay written, and LastStatusCode
        ' describes the failing block.
        If Not ISOWriteSingleBlock(CByte(i), buffer, BlockSize, WriteOptionFlag) Then
          Return False
        End If
        If n >= BlocksToWrite * BlockSize Then
          Exit For
        End If
      Next
      Return True
    End Function
    ''' <summary>
    ''' Same block-by-block loop as the other overload, addressing each write with the given UID.
    ''' </summary>
    Public Function ISOWriteTagBuffer(ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim n As Integer = 0
      Dim buffer As Byte() = New Byte(BlockSize - 1) {}
      ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)
      For i As Integer = StartBlock To StartBlock + BlocksToWrite
        System.Array.Copy(BlockData, n, buffer, 0, BlockSize)
        n += BlockSize
        If Not ISOWriteSingleBlock(UID, CByte(i), buffer, BlockSize, WriteOptionFlag) Then
          Return False
        End If
        If n >= BlocksToWrite * BlockSize Then
          Exit For
        End If
      Next
      Return True
    End Function
    ''' <summary>
    ''' Sends the UID and then the new DSFID byte. The result and status handling are the same as in
    ''' the lock and write methods above.
    ''' </summary>
    Public Function ISOWriteDSFID(ByVal UID As ULong, ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isowritedsfid_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.WriteDSFID)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(DSFID)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isowritedsfid_result = True
        End If
      Else

      End If
      Return isowritedsfid_result
    End Function
    ''' <summary>
    ''' Without a UID only the DSFID byte is sent, so the tag is chosen by the flags.
    ''' </summary>
    Public Function ISOWriteDSFID(ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isowritedsfid_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.WriteDSFID)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(DSFID)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isowritedsfid_result = True
        End If
      Else

      End If

      Return isowritedsfid_result
    End Function
    ''' <summary>
    ''' The data is only the UID. The tag error id goes to mLastStatusCode on rejection.
    ''' </summary>
    Public Function ISOLockDSFID(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isolockdsfid_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.LockDSFID)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isolockdsfid_result = True
        End If
      Else

      End If
      Return isolockdsfid_result
    End Function
    ''' <summary>
    ''' No data is set at all. The request is just the flags and the command id inside the
    ''' PassThrough wrapper.
    ''' </summary>
    Public Function ISOLockDSFID(ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isolockdsfid_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.LockDSFID)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If

      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isolockdsfid_result = True
        End If
      Else

      End If
      Return isolockdsfid_result
    End Function
    ''' <summary>
    ''' Sends the UID and then the AFI byte. Read LastISOStatusMessage afterwards for a rejection by
    ''' the tag.
    ''' </summary>
    Public Function ISOWriteAFI(ByVal UID As ULong, ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isowriteafi_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.WriteAFI)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      writer.Write(AFI)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isowriteafi_result = True
        End If
      Else

      End If
      Return isowriteafi_result
    End Function
    ''' <summary>
    ''' Without a UID only the AFI byte is sent.
    ''' </summary>
    Public Function ISOWriteAFI(ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isowriteafi_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.WriteAFI)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(AFI)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isowriteafi_result = True
        End If
      Else

      End If
      Return isowriteafi_result
    End Function
    ''' <summary>
    ''' The data is only the UID, with the same success rule as ISOLockDSFID.
    ''' </summary>
    Public Function ISOLockAFI(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isolockafi_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.SubCarrier1_AddressFlagSet, ISO15693.CommandId.LockAFI)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      Dim writer As New ByteWriter(True)
      writer.Write(UID)
      cmd.SetData(writer.Data)
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isolockafi_result = True
        End If
      Else

      End If

      Return isolockafi_result
    End Function
    ''' <summary>
    ''' Sends no command data, as the DSFID lock without a UID does.
    ''' </summary>
    Public Function ISOLockAFI(ByVal WriteOptionFlag As Boolean) As Boolean
      Dim isolockafi_result As Boolean = False
      Dim cmd As New ISO15693.ISO15693Command(RequestFlags.AddressFlagSet, ISO15693.CommandId.LockAFI)
      Dim resp As ISO15693Response = Nothing
      If WriteOptionFlag Then
        cmd.Flags = cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
      Else

      End If
      If ISOCmdExec(PxISO15693CommandFlags.WaitReply Or PxISO15693CommandFlags.WriteRequest, cmd, resp) Then
        If resp.IsError Then
          Me.mLastStatusCode = resp.ErrId
        Else
          isolockafi_result = True
        End If
      Else

      End If
      Return isolockafi_result
    End Function
#End Region

#Region "PxSKU446 Commands"
    ''' <summary>
    ''' Validates every argument before any I/O and throws instead of returning False. For example,
    ''' FirstBlock 14 with NumBlocks 2 reaches block 15 and passes, while NumBlocks 3 reaches 16 and
    ''' throws.
    ''' </summary>
    Public Function C270Inventory(ByVal FamilyCode As Byte, ByVal ApplicationNumber As Byte, ByVal NumTimeSlots As Byte, ByVal NumBlocks As Byte, ByVal FirstBlock As Byte, ByVal MaxRound As Byte, ByVal MaxChips As Byte, ByRef C270Tags As List(Of ULong)) As Boolean
      Dim c270inventory_result As Boolean = False
      Dim cmd As New PxCommand(CommandId.Inventory)
      Dim resp As PxResponse = Nothing
      ' Nothing on exchange failure. It becomes an empty list when the reader answers without any
      ' fields, and the method then returns False.
      C270Tags = Nothing

      Select Case NumTimeSlots
        Case 1, 4, 8, 16, 32, 64, 128
        Case Else
          Throw New ArgumentOutOfRangeException("NumTimeSlots", "NumTimeSlots must be 1, 4, 8, 16, 32, 64, or 128")
      End Select
      If MaxRound > 63 Then
        Throw New ArgumentOutOfRangeException("MaxRound", "MaxRound cannot be greater than 63")
      Else

      End If


      If MaxChips > 63 Then
        Throw New ArgumentOutOfRangeException("MaxChips", "MaxChips cannot be greater than 63")
      Else

      End If

      If FirstBlock + NumBlocks - 1 > 15 Then
        Throw New System.ArgumentException("First Block and NumBlocks exceeds 15")
      Else

      End If

      Dim writer As New ByteWriter(False)
      ' The 9-byte payload is two zero bytes, family code, application number, time slots, block
      ' count minus one, first block, max round and max chips, in that order.
      writer.Write(CByte(0))
      writer.Write(CByte(0))
      writer.Write(CByte(FamilyCode))
      writer.Write(CByte(ApplicationNumber))
      writer.Write(CByte(NumTimeSlots))
      writer.Write(CByte(NumBlocks - 1))
      writer.Write(CByte(FirstBlock))
      writer.Write(CByte(MaxRound))
      writer.Write(CByte(MaxChips))
      cmd.SetData(writer.Data)
      If TxPxCmdReply(cmd, resp) Then
        If resp.Failed Then
          Me.mLastStatusCode = resp.ErrId
        Else
          C270Tags = New List(Of ULong)
          If resp.Data Is Nothing = False AndAlso resp.Data.Count > 0 Then
            Dim byteStr As Byte()
            For Each byteStr In resp.Data
              ' Each field is one chip; its first 8 bytes are the chip id.
              C270Tags.Add(BitConverter.ToUInt64(byteStr, 0))
            Next
            c270inventory_result = True
          Else

          End If
        End If
      Else
      End If

      Return c270inventory_result
    End Function
    Public Function C270Inventory(ByRef C270Tags As List(Of ULong)) As Boolean
      ' Default parameters: family 0, application 0, 8 time slots, 2 blocks starting at block 0,
      ' at most 3 rounds and 8 chips.
      Return C270Inventory(&H0, &H0, 8, 2, 0, 3, 8, C270Tags)
    End Function
#End Region

#Region "PxComm Properties"
    Public ReadOnly Property IsConnected As Boolean
      Get
        Return mPort.IsConnected
      End Get
    End Property

    Public ReadOnly Property LastStatusCode As Integer
      Get
        Return mLastStatusCode
      End Get
    End Property

    ''' <summary>
    ''' Interprets mLastStatusCode with the reader's code table. Use it after generic, inventory or
    ''' transport failures.
    ''' </summary>
    Public ReadOnly Property LastStatusMessage As String
      Get
        Return StatusCodeToMessage(mLastStatusCode)
      End Get
    End Property
    ''' <summary>
    ''' Reads the same field with the ISO table. The two tables disagree, so pick the one that
    ''' matches the operation that failed. For example, code 1 is "Address1AND2Used" here but
    ''' "Invalid or Unsupported Command Code" in the ISO table.
    ''' </summary>
    Public ReadOnly Property LastISOStatusMessage As String
      Get
        Return ISOStatusCodeToMessage(mLastStatusCode)
      End Get
    End Property

    ''' <summary>
    ''' Returns the "HW:major.minor" text built by UpdateReaderInfo. While connected it is Nothing
    ''' until that call succeeds.
    ''' </summary>
    Public ReadOnly Property FirmWareVersion As String
      Get
        If IsConnected = False Then
          Return "Not connected"
        Else
          Return mReaderId.Version
        End If
      End Get
    End Property
    ''' <summary>
    ''' An empty string when disconnected. Otherwise it is the cached 7-character text, which is
    ''' Nothing before UpdateReaderInfo succeeds.
    ''' </summary>
    Public ReadOnly Property ReaderIdentification As String
      Get
        If IsConnected = False Then
          Return ""
        Else
          Return mReaderId.Identification
        End If
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Non-positive codes come from this class's own transport handling, and positive codes come
    ''' from the reader. Hex and decimal labels are mixed: &amp;HA0 is 160 and &amp;HE0 is 224.
    ''' Unlisted codes produce a formatted text, so 7 gives "Unr Error Code 7".
    ''' </summary>
    Private Shared Function StatusCodeToMessage(ErrCode As Integer) As String
      Select Case ErrCode
        Case -8
          Return "NoResponse"
        Case -7
          Return "DLEAckError"
        Case -5
          Return "PacketTimeout"
        Case -4
          Return "RXFragmentError"
        Case -3
          Return "SerialPortError"
        Case -2
          Return "UnPackError"
        Case -1
          Return "UnPackError"
        Case 0
          Return "Success"
        Case 1
          Return "Address1AND2Used"
        Case 2
          Return "AddressError"
        Case 15
          Return "Cancelled"
        Case 55
          Return "PxComm: Setup not finished"

        Case 128
          Return "PowerLow"
        Case 129
          Return "NOTUSED"
        Case 130
          Return "NotRFReady"
        Case 131
          Return "ProgMIAError"
        Case 133
          Return "ProgPowerError"
        Case 134
          Return "VerifyFailed"
        Case 135
          Return "LockBitAlreadySet"
        Case 136
          Return "ReadPhaseFault"
        Case 138
          Return "C510_RX_Cap1_Fault"
        Case 139
          Return "C510_RX_Cap2_Fault"
        Case 140
          Return "C510_C1_Cap_Fault"
        Case 141
          Return "C510_C2_Cap_Fault"
        Case 142
          Return "C510_RSSILow_Fault"
        Case 150
          Return "C530_8407_Error"

        Case &HA0
          Return "UnknownCommand"
        Case 162
          Return "DataError"
        Case 163
          Return "CurrentOperation"
        Case 164
          Return "ReBootRequired"
        Case 171
          Return "NoBufferToReturn"
        Case 175
          Return "LowPower_VoltageError"

        Case 192
          Return "Chip_NoTagInField"
        Case 193
          Return "Chip_Collision"
        Case 194
          Return "Chip_NOCRCERROR"
        Case 195
          Return "Chip_NoChipPresent"
        Case 196
          Return "Chip_ChipFailedResponse"
        Case 197
          Return "Chip_ChipIDError"
        Case 198
          Return "Chip_FramingError"
        Case 199
          Return "Chip_BlockNumberError"
        Case 200
          Return "Chip_VerifyError"
        Case 201
          Return "Chip_NoTagBuffer"
        Case 202
          Return "Chip_DupplicateID"
        Case 203
          Return "Chip_UnsupportedChip"
        Case 204
          Return "Chip_WrongProtocol"
        Case 205
          Return "Chip_ChipNotInHaltState"
        Case 206
          Return "Chip_MemoryLocked"
        Case 208
          Return "Chip_OCPE_7CP9_ExtendError"
        Case 209
          Return "Chip_OCPE_7CP8_ExtendError"
        Case 210
          Return "Chip_OCPE_7CPA_ExtendError"
        Case 211
          Return "Chip_OCPE_7CPB_ExtendError"

        Case &HE0
          Return "AC_AddressNotDefined"
        Case 227
          Return "AC_PasswordNotDefined"
        Case 250
          Return "ISO_Command_CalibrationError"
        Case 251
          Return "NADV"
        Case 252
          Return "ReturnTrouble"
        Case 301
          Return "ReadTimeOut"
        Case 302
          Return "EncryptedOutputBufferOverflow"

        Case 998
          Return "InvalidPacket"
        Case 999
          Return "AC_PasswordNotDefined"
        Case Else
          Return String.Format("Unr Error Code {0}", ErrCode)
      End Select
    End Function
    ''' <summary>
    ''' Table for tag error ids stored by the ISO methods. Anything unlisted becomes "Unknown Error"
    ''' followed by the number, for example "Unknown Error 3".
    ''' </summary>
    Private Shared Function ISOStatusCodeToMessage(ErrorCode As Integer) As String
      Select Case ErrorCode
        Case 0
          Return "Success"
        Case 1
          Return "Invalid or Unsupported Command Code"
        Case 2
          Return "Invalid Option"
        Case 4
          Return "No Tag Responded"
        Case 8
          Return "Unable to Read Specified Block"
        Case 15
          Return "Command Cancelled"
        Case Else
          Return "Unknown Error " & ErrorCode
      End Select
    End Function

    ''' <summary>
    ''' The single gateway to the port, and the result is returned by assigning to the function
    ''' name. The not-connected check sits outside the Try, so it is the only exception that reaches
    ''' callers. Anything thrown later is swallowed, leaving False and whatever status was last set.
    ''' </summary>
    Private Function TxPxCmdReply(com As PxCommand, ByRef resp As PxResponse) As Boolean
      If Me.mPort.IsConnected = False Then
        Throw New InvalidOperationException("Not connected")
      Else
      End If
      TxPxCmdReply = False
      ' Cleared first so that a stale reply never survives a failed exchange. A Failed reply is
      ' still returned in resp even though the result is False.
      resp = Nothing

      Try
        ' Times transmit plus receive. It is stopped only on the normal path, so mLastCommandTime
        ' keeps its old value after a swallowed exception.
        Dim t As Stopwatch = Stopwatch.StartNew()
        LogFrame("C510 Tx Command", com)
        If Me.mPort.TxCommand(com) Then
          ' Waits at most mResponseTimeout milliseconds. A missing or unconvertible reply yields
          ' Nothing here, which is recorded as -1.
          resp = PxResponse.ConvertToPxResponse(Me.mPort.RxResponse(Me.mResponseTimeout))
          If resp Is Nothing = False Then
            LogFrame("C510 Rx Response", resp)
            If Not resp.Failed Then
              ' A reply that is not bad but whose ErrId differs from the sent FrameId counts
              ' as failure and leaves status -9. StatusCodeToMessage has no case for -9, so that
              ' code falls to its default text.
              If resp.ErrId = com.FrameId Then
                Me.mLastStatusCode = 0
                TxPxCmdReply = True
              Else
                Me.mLastStatusCode = -9
              End If
            Else
              ' Reader-reported failure: its ErrId becomes the status, readable through
              ' LastStatusMessage.
              Me.mLastStatusCode = resp.ErrId
            End If
          Else
            Me.mLastStatusCode = -1
          End If
        Else
          ' The frame could not be transmitted, so no reply is awaited.
          Me.mLastStatusCode = -2
        End If
        t.Stop()
        Me.mLastCommandTime = t.ElapsedMilliseconds
      Catch ex As Exception
      End Try
    End Function

    Private Shared Sub LogFrame(s As String, frame As StxE2Frame)
    End Sub

    ''' <summary>
    ''' Checks the tag family against the cached reader identification. C210 and C240 need LF12040,
    ''' C220 and C320 need LF12041, C270 works on any reader except LF12041, and other types always
    ''' pass. Before UpdateReaderInfo succeeds, the identification is Nothing, which VB compares as
    ''' an empty string. C210 is then rejected and C270 accepted.
    ''' </summary>
    Private Function IsTagTypeSupported(t As TagType) As Boolean
      Select Case t
        Case TagType.C210, TagType.C240
          If Me.mReaderId.Identification <> FIRMWARE_LF12040 Then
            Return False
          Else

          End If
        Case TagType.C220, TagType.C320 'C220 or C320
          If Me.mReaderId.Identification <> FIRMWARE_LF12041 Then
            Return False
          Else

          End If
        Case TagType.C270
          If Me.mReaderId.Identification = FIRMWARE_LF12041 Then
            Return False
          Else

          End If
        Case Else
          Return True
      End Select
      Return True
    End Function
  End Class
End Namespace
