' Drives a serial RFID reader over an StxE2 link: each operation becomes an S002Command that
' TxCommand sends, and the S002Response read back within mTimeOutMS is paired to it by frame id.
' Reader-level operations call TxCommand directly. These cover RF power, GPIO, tag type, reader
' identity and C210/C270 reads. The ISO15693 operations build an ISO15693Command and pass it
' through ISOCmdExec, which wraps it in a TagitISO frame and strips the leading ISO status byte
' from the reply. Most calls leave their outcome in mLastStatusCode, one field shared by
' frame-level codes, reader error ids and ISO error codes. Connect must run first because
' TxCommand throws while the port is closed, and UpdateReaderInfo fills the reader identity that
' TagitLicence and the identity properties read.
Imports System.Text
Imports RenleTro.RFID.ISO15693
Imports RenleTro.Utility

Namespace RFID.DalmeLix.S002

    Public Class S002Comm

#Region "General"

        ''' <summary>
        ''' Default speed for Connect when no rate is given; the link is always opened as 8 data
        ''' bits, no parity, one stop bit.
        ''' </summary>
        Public Const DEFAULT_BAUD_RATE As Integer = 38400

        Private Const LASER_FAMILY_CODE As String = "LF"
        Private Const LF10149_S01ROHS_NAME As String = "LF10149-S01R2"
        Private Const LF10149_NAME As String = "LF10149"
        Private Const LF11662_NAME As String = "LF11662"
        Private Const LF11501_NAME As String = "LF11501"
        Private Const LF11663_NAME As String = "LF11663"

        ''' <summary>
        ''' Owns the serial link; every frame sent or received by this class passes through this one
        ''' instance, so IsConnected and TxCommand both depend on it.
        ''' </summary>
        Private mStx As New StxE2
        ''' <summary>
        ''' Milliseconds TxCommand waits in RxResponse for a reply before treating the exchange as
        ''' no response.
        ''' </summary>
        Private mTimeOutMS As Integer = 1000

        Private mFrameType As StxE2Frame.StxE2FrameType = StxE2Frame.StxE2FrameType.STANDARD
        ''' <summary>
        ''' Elapsed milliseconds of the last exchange that completed inside TxCommand's Try block,
        ''' measured from just before sending to after the reply was parsed.
        ''' </summary>
        Private mLastCommand As Long

        ''' <summary>
        ''' Filled by UpdateReaderInfo and read by TagitLicence, FirmWareVersion and
        ''' ReaderIdentification; until then it holds the structure's defaults, which are a zero
        ''' ReaderType and Nothing strings.
        ''' </summary>
        Private mReaderInfo As ReaderID
        ''' <summary>
        ''' Being a value type, assigning New ReaderID clears all three fields at once, which
        ''' UpdateReaderInfo relies on before refilling them.
        ''' </summary>
        Private Structure ReaderID
            Public ReaderType As S00xReader
            Public ReaderInfo As String
            Public ReaderVer As String
        End Structure

        ' ReadePluginDataクラスから取得するシリアル番号の{シリアル番号の先頭2Byte，以降6Byte}
        Private SET_DEFAULT_UID15693 As Byte() = New Byte() {&HAA, &HAA, &HAA, &HAA, &HAA, _
                                                            &HAA, &HAA, &HAA, &HAA}
        Private mDefaultUID15693 As Byte() = New Byte(8) {0, 0, 0, 0, 0, 0, 0, 0, 0}
        Private mBaudRate As Integer = DEFAULT_BAUD_RATE

        '** Class constants **
        Private Const MAX_RX_BUF_SIZE As Integer = 256
        Private Const MAX_UID_SIZE As Integer = 64
        Private Const DEFAULT_BYTE_SIZE As Integer = 4

        ' Status codes returned by S002Comm module
        Private Const STATUS_OK As Integer = 0
        ''' <summary>
        ''' The class's own codes are negative, so they stay apart from the positive reader and ISO
        ''' codes that LookupErrString and LookupISOErrorString list for the same status field.
        ''' </summary>
        Private Const STATUS_NO_RESPONSE As Integer = -1
        Private Const STATUS_SEND_FAIL As Integer = -2
        Private Const STATUS_COMM_FAIL As Integer = -3
        Private Const STATUS_RCV_ID_DATA_MISM As Integer = -4
        Private Const STATUS_READ_TAG_FAIL As Integer = -5
        Private Const STATUS_WRITE_TAG_FAIL As Integer = -7
        Private Const STATUS_NOT_INIT As Integer = -8

        ' ** Module level variables **
        Private mLastStatusCode As Integer 'S003 error return codes
        ''' <summary>
        ''' Tag type reported by the reader on the last SetTagType call; it is reset to NoTag before
        ''' each attempt, so a failed call never leaves an older type here.
        ''' </summary>
        Private mLastTagType As TagType
#End Region


#Region "Public interface"

        ''' <summary>
        ''' Opens the serial port only; it sends no command, so reader identity stays empty until
        ''' UpdateReaderInfo is called.
        ''' </summary>
        Public Sub Connect(ByVal ComPort As String, Optional ByVal BaudRate As Integer = DEFAULT_BAUD_RATE)
            mStx.ConnectSerial(ComPort, BaudRate, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
        End Sub

        ''' <summary>
        ''' Each step has its own Try so that a failure to switch RF off still lets the port close,
        ''' and any error in either step is discarded.
        ''' </summary>
        Public Sub Disconnect()
            Try
                ' The check is needed because TxCommand throws InvalidOperationException when the
                ' port is not open.
                If IsConnected Then
                    Me.TurnRFOff()
                End If
            Catch ex As Exception
            End Try
            Try
                mStx.Disconnect()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Identifies the reader with two commands in order: ReadReaderId1 supplies the reader
        ''' type, then ReadReaderId2 supplies firmware version and identification text; True only
        ''' when both replies have the expected shape.
        ''' </summary>
        Public Function UpdateReaderInfo() As Boolean
            Dim oResult As Boolean

            ' リーダーの識別（リーダの形番など）
            oResult = False

            Dim oCommand As New S002Command(CommandId.ReadReaderId1)
            Dim oResponse As S002Response = Nothing

            ' The first reply must carry exactly one data chunk of at least 4 bytes, because the
            ' reader type is taken from byte index 3.
            If Not TxCommand(oCommand, oResponse) OrElse _
                oResponse.Data Is Nothing OrElse _
                oResponse.Data.Count <> 1 OrElse _
                oResponse.Data(0).Length <= 3 Then
                Return oResult
            End If

            ' mReaderInfo is replaced only after the first reply is accepted, so a failed first
            ' step keeps the previous identity.
            mReaderInfo = New ReaderID
            ' Byte 3 is cast straight to S00xReader; for example a byte of 3 becomes the enum
            ' member whose value is 3, even if no member is named for it.
            mReaderInfo.ReaderType = CType(oResponse.Data(0)(3), S00xReader)

            ' リーダーのファームウェア版数及び識別
            oCommand = New S002Command(CommandId.ReadReaderId2)
            If TxCommand(oCommand, oResponse) Then
                ' With a chunk of at least 9 bytes, bytes 0 and 1 become ReaderVer as decimal
                ' numbers joined by a dot (bytes 4 and 1 give "4.1"), and bytes 2 through the end
                ' are decoded as ASCII into ReaderInfo, which TagitLicence compares against the LF
                ' names.
                If oResponse.Data IsNot Nothing AndAlso _
                    oResponse.Data.Count = 1 AndAlso _
                    oResponse.Data(0).Length >= 9 Then
                    ' Firmware Version（リーダー制御用プログラムのバージョン）と
                    ' Reader Information（リーダーの識別情報、COBRA仕様にはReader Identificationと記載する）発生
                    ' この２つの情報とHardwere Versionを合わせるとReaderを識別できる

                    ' リーダー制御用プログラムのバージョン番号
                    ' この連続したバージョン番号から、判断をしているケースとがあるので、バージョンの確認が必要、フォーマットを変更しないこと
                    mReaderInfo.ReaderVer = String.Format("{0}.{1}", _
                        oResponse.Data(0)(0), oResponse.Data(0)(1))

                    ' リーダーの識別情報（変換して文字列にする）
                    mReaderInfo.ReaderInfo = Encoding.ASCII.GetString(oResponse.Data(0), 2, oResponse.Data(0).Length - 2)

                    oResult = True
                End If
            End If
            ' If only the second step fails, ReaderType has already been updated while ReaderVer
            ' and ReaderInfo are Nothing, and the result is False.
            Return oResult
        End Function

        ''' <summary>
        ''' Returns True when TxCommand gets a non-error reply with a matching frame id; the reply
        ''' data is not inspected.
        ''' </summary>
        Public Function ResetReader() As Boolean
            Dim oCommand As New S002Command(CommandId.ResetReader)
            Dim oResponse As S002Response = Nothing
            Return TxCommand(oCommand, oResponse)
        End Function

        ''' <summary>
        ''' The command carries no data for normal power; LowPowerMode adds a single data byte of 19
        ''' to the frame.
        ''' </summary>
        Public Function TurnRFOn(ByVal LowPowerMode As Boolean) As Boolean
            Dim oCommand As New S002Command(CommandId.TurnRFOn)
            Dim oResponse As S002Response = Nothing
            If LowPowerMode Then
                Dim writer As New ByteWriter
                writer.Write(CByte(19))
                oCommand.SetData(writer.Data)
            End If
            Return TxCommand(oCommand, oResponse)
        End Function

        ''' <summary>
        ''' Used by Disconnect before the port closes; success means only that the reader
        ''' acknowledged the frame.
        ''' </summary>
        Public Function TurnRFOff() As Boolean
            Dim oCommand As New S002Command(CommandId.TurnRFOff)
            Dim oResponse As S002Response = Nothing
            Return TxCommand(oCommand, oResponse)
        End Function

        Public Function ScanRF(ByVal ScanChips As TagType, ByVal ReturnID As Boolean, ByVal ChangeReaderSetting As Boolean, ByRef RFTagType As TagType) As Boolean
            Dim oResult As Boolean = False

            Dim oCommand As New S002Command(CommandId.ScanRF)
            RFTagType = TagType.NoTag   ' Not found support S-003
            Return oResult
        End Function

        ''' <summary>
        ''' Sends the requested tag type as one byte and reads back the type the reader reports;
        ''' True when the reply is an accepted single chunk, empty or not.
        ''' </summary>
        Public Function SetTagType(ByVal RFTagType As TagType) As Boolean
            Dim oResult As Boolean

            oResult = False
            Dim oCommand As New S002Command(CommandId.SetTagType)
            Dim oResponse As S002Response = Nothing

            ' Cleared before sending so that CheckTagPresent reports NoTag whenever the reply
            ' carries no type byte.
            mLastTagType = TagType.NoTag

            Dim writer As New ByteWriter
            ' The enum is cast to one byte, so TagType values above 255 would throw
            ' OverflowException here.
            writer.Write(CType(RFTagType, Byte))
            oCommand.SetData(writer.Data)

            If TxCommand(oCommand, oResponse) Then

                ' TxCommand already returns False for error replies, so this branch only matters
                ' if IsError can be set on a frame TxCommand accepted; the error id then replaces
                ' the status.
                If oResponse.IsError Then
                    mLastStatusCode = oResponse.ErrorId
                Else
                    If oResponse.Data IsNot Nothing AndAlso _
                        oResponse.Data.Count = 1 Then

                        ' An empty chunk still counts as success but leaves mLastTagType at NoTag;
                        ' a non-empty chunk takes its first byte as the detected type.
                        If oResponse.Data(0).Length = 0 Then
                            oResult = True
                        ElseIf oResponse.Data(0).Length > 0 Then
                            mLastTagType = CType(oResponse.Data(0)(0), TagType)
                            oResult = True
                        End If
                    End If
                End If
            End If

            Return oResult
        End Function

        ''' <summary>
        ''' Asks the reader to detect the tag type automatically through SetTagType with CAuto and
        ''' returns what it stored; any failure is reported as NoTag rather than as False.
        ''' </summary>
        Public Function CheckTagPresent() As TagType
            If SetTagType(TagType.CAuto) Then
                Return mLastTagType
            Else
                Return TagType.NoTag
            End If
        End Function

        ''' <summary>
        ''' Sends SetAndGetGPIO with no data, which reads the pins; the reply must be exactly 4
        ''' bytes before it is handed to S00xIO.TryParse.
        ''' </summary>
        Public Function GetIO(ByRef IOStatus As S00xIO) As Boolean
            Dim oResult As Boolean = False
            Dim oCommand As New S002Command(CommandId.SetAndGetGPIO)
            Dim oResponse As S002Response = Nothing
            ' Cleared first so that a failed exchange leaves the caller with Nothing, not a stale
            ' pin state.
            IOStatus = Nothing

            If TxCommand(oCommand, oResponse) Then
                If oResponse.Data IsNot Nothing AndAlso _
                    oResponse.Data.Count = 1 AndAlso _
                    oResponse.Data(0).Length = 4 Then
                    IOStatus = S00xIO.TryParse(oResponse.Data(0))
                    oResult = True
                End If
            End If

            Return oResult
        End Function

        ''' <summary>
        ''' Sends SetAndGetGPIO with two data bytes, which sets the pins; a Nothing setting returns
        ''' False without touching the reader.
        ''' </summary>
        Public Function SetIO(ByVal IOsetting As S00xIO) As Boolean
            Dim oCommand As New S002Command(CommandId.SetAndGetGPIO)
            Dim oResponse As S002Response = Nothing

            If IOsetting Is Nothing Then
                Return False
            End If

            Dim writer As New ByteWriter
            ' The first data byte is 2 when signal detection is enabled and 0 otherwise.
            If IOsetting.SignalDetectionPin Then
                writer.Write(CByte(2))
            Else
                writer.Write(CByte(0))
            End If

            ' The second byte is a bit mask: VIO1 to VIO4 take bits 0 to 3 and DIO1 to DIO4 take
            ' bits 4 to 7, so VIO1 with DIO2 gives 1 + 32 = 33 (&H21) and all eight give 255.
            Dim ioValue As Integer = 0
            If IOsetting.VIO1 Then
                ioValue = ioValue + 1
            End If
            If IOsetting.VIO2 Then
                ioValue = ioValue + 2
            End If
            If IOsetting.VIO3 Then
                ioValue = ioValue + 4
            End If
            If IOsetting.VIO4 Then
                ioValue = ioValue + 8
            End If
            If IOsetting.DIO1 Then
                ioValue = ioValue + 16
            End If
            If IOsetting.DIO2 Then
                ioValue = ioValue + 32
            End If
            If IOsetting.DIO3 Then
                ioValue = ioValue + 64
            End If
            If IOsetting.DIO4 Then
                ioValue = ioValue + 128
            End If
            ' The largest possible sum is 255, so CByte cannot overflow here.
            writer.Write(CByte(ioValue))

            oCommand.SetData(writer.Data)
            Return TxCommand(oCommand, oResponse)
        End Function


        ''' <summary>
        ''' Reads a C210 tag's 8-byte ID as a ULong; the reader must first pass TagitLicence for
        ''' C210, and the ID is only set on a well-formed reply.
        ''' </summary>
        Public Function C210ReadTagId(ByRef TagId As ULong) As Boolean
            '** Reads the C210 tag's ID code **

            Dim success As Boolean

            success = False
            Dim oCommand As New S002Command(CommandId.ReadTagID)
            Dim oResponse As S002Response = Nothing

            ' Fails with STATUS_READ_TAG_FAIL when the identified reader is excluded for C210;
            ' since this runs before TagId is zeroed, the caller's value is left unchanged in that
            ' case.
            If Not TagitLicence(TagType.C210) Then
                mLastStatusCode = STATUS_READ_TAG_FAIL
                Return False
            End If

            TagId = 0
            Dim writer As New ByteWriter
            ' The ReadTagID request carries a single zero data byte.
            writer.Write(CByte(0))

            oCommand.SetData(writer.Data)

            If TxCommand(oCommand, oResponse) Then
                If oResponse.Data IsNot Nothing AndAlso _
                    oResponse.Data.Count = 1 AndAlso _
                    oResponse.Data(0).Length = 8 Then

                    ' The 8 reply bytes are read in the machine's byte order, which is
                    ' little-endian on usual Windows hardware, so byte 0 is the lowest byte of
                    ' TagId.
                    TagId = BitConverter.ToUInt64(oResponse.Data(0), 0)
                    success = True

                End If
            End If

            Return success

        End Function


#Region "ISO15693 methods"

        ''' <summary>
        ''' Reads the reader's two write timing bytes with an ISOAlikeWritingTimings command that
        ''' carries no data; an error reply stores its id in the status.
        ''' </summary>
        Public Function ISOGetAlikeWritingRequestTimings(ByRef OptionFlagRequestTiming As Byte, ByRef RepetitionShiftTiming As Byte) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oCommand As New S002Command(CommandId.ISOAlikeWritingTimings)

            ' Send command and receive response
            Dim oResponse As S002Response = Nothing
            If TxCommand(oCommand, oResponse) Then
                ' Check response
                If oResponse.IsError Then
                    mLastStatusCode = oResponse.ErrorId
                Else
                    ' Only a single 2-byte chunk is accepted: byte 0 is the option-flag request
                    ' timing and byte 1 the repetition shift timing; any other shape returns False
                    ' with the outputs untouched.
                    If oResponse.Data.Count = 1 AndAlso oResponse.Data(0).Length = 2 Then
                        OptionFlagRequestTiming = oResponse.Data(0)(0)
                        RepetitionShiftTiming = oResponse.Data(0)(1)
                        bResult = True
                    End If
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Writes the two timing bytes with the same command id that the getter uses; here the
        ''' frame carries data, where the getter's frame carries none.
        ''' </summary>
        Public Function ISOSetAlikeWritingRequestTimings(ByVal OptionFlagRequestTiming As Byte, ByVal RepetitionShiftTiming As Byte) As Boolean
            Dim bResult As Boolean = False

            Dim oCommand As New S002Command(CommandId.ISOAlikeWritingTimings)
            Dim oResponse As S002Response = Nothing

            ' The high 2 bits should be zero to signal option flag not set
            If OptionFlagRequestTiming > &H3F Then
                ' For example &H3F passes while &H40 or &H80 throws before anything is sent.
                Throw New ArgumentOutOfRangeException("OptionFlagRequestTiming", OptionFlagRequestTiming, " > &H3F")
            End If

            Dim writer As New ByteWriter
            ' The order must match the getter's reply layout: request timing first, then
            ' repetition shift timing.
            writer.Write(OptionFlagRequestTiming)
            writer.Write(RepetitionShiftTiming)

            oCommand.SetData(writer.Data)

            ' Send command and receive response
            If TxCommand(oCommand, oResponse) Then
                ' Check response
                If oResponse.IsError Then
                    mLastStatusCode = oResponse.ErrorId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Central path for every ISO15693 operation: wraps the ISO command in a TagitISO reader
        ''' frame and, on a zero ISO status byte, parses the rest of the reply into Response.
        ''' </summary>
        Public Function ISOCmdExec(ByVal RequestType As S002ISO15693RequestType, _
                ByVal ISOCmd As ISO15693Command, ByRef Response As ISO15693Response) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oCommand As New S002Command(CommandId.TagitISO)
            Dim oResponse As S002Response = Nothing

            ' Frame data layout: request type byte, ISO flag byte, ISO command id, then the
            ' command's own data, in that order.
            Dim writer As New ByteWriter
            writer.Write(CType(RequestType, Byte))
            writer.Write(CType(ISOCmd.Flags, Byte))
            writer.Write(ISOCmd.CmdId)
            writer.Write(ISOCmd.Data)

            oCommand.SetData(writer.Data)

            ' Send command and receive response
            If TxCommand(oCommand, oResponse) Then
                ' Check response
                If oResponse.Data IsNot Nothing AndAlso oResponse.Data.Count = 1 Then
                    ' Byte 0 of the single reply chunk is the ISO status; zero means success and
                    ' the remaining Length - 1 bytes go to ISO15693Response.TryParse, while
                    ' non-zero is stored as the status for LastISOStatusMessage to translate.
                    If oResponse.Data(0)(0) = 0 Then
                        ' It was a good response.
                        Response = ISO15693Response.TryParse(oResponse.Data(0), 1, oResponse.Data(0).Length - 1)
                        bResult = True
                    Else
                        ' Got a bad response, set the S003 error code to the ISO error code.
                        mLastStatusCode = oResponse.Data(0)(0)
                    End If
                Else
                    ' No single ISO reply came back, so there is no Response for the caller.
                    bResult = False
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Returns only the UIDs from the TagInfo overload; unlike that overload it returns False
        ''' when no tag passed the filter, and in that case leaves TagList as the caller passed it.
        ''' </summary>
        Public Function ISOInventory(ByRef TagList As List(Of ULong)) As Boolean
            Dim bResult As Boolean = False
            Dim oTagList As List(Of TagInfo) = Nothing
            If Me.ISOInventory(oTagList) Then
                ' The TagInfo overload always hands back a list, so the count test is what makes
                ' an empty scan a failure here.
                If oTagList IsNot Nothing AndAlso oTagList.Count > 0 Then
                    TagList = New List(Of ULong)
                    For Each oTag As TagInfo In oTagList
                        TagList.Add(oTag.UID)
                    Next
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Runs an ISO15693 inventory and collects one TagInfo per reply chunk whose status is
        ''' good; True means the reader answered, even if every chunk was filtered out and TagList
        ''' is empty.
        ''' </summary>
        Public Function ISOInventory(ByRef TagList As List(Of TagInfo)) As Boolean
            Dim bResult As Boolean = False

            '14443Bのみから15693へ変更したが検出できない
            Dim oISO As New ISO15693Command((ISO15693.RequestFlags.ModeFlagUnsetSlot + _
                                                    ISO15693.RequestFlags.DataRate1OfCodingMode + _
                                                    ISO15693.RequestFlags.UseAFI), _
                                                    ISO15693.CommandId.Inventory)

            ' The list is created up front, so callers get an empty list rather than Nothing on
            ' failure.
            TagList = New List(Of TagInfo)

            Dim oWriter As New ByteWriter(True)
            ' The inventory request carries a single zero data byte.
            oWriter.Write(CByte(&H0))

            oISO.SetData(oWriter.Data)

            Dim oCommand As New S002Command(CommandId.TagitISO)
            Dim oResponse As S002Response = Nothing

            ' The reader frame is built here directly instead of through ISOCmdExec, because an
            ' inventory reply can hold several chunks while ISOCmdExec accepts only one.
            oWriter = New ByteWriter
            ' Inventory uses StandardRequest, while the other ISO reads use UseSavedAirProtocol.
            oWriter.Write(CType(S002ISO15693RequestType.StandardRequest, Byte))
            oWriter.Write(CType(oISO.Flags, Byte))
            oWriter.Write(oISO.CmdId)
            oWriter.Write(oISO.Data)

            oCommand.SetData(oWriter.Data)

            If TxCommand(oCommand, oResponse) Then
                If oResponse.Data IsNot Nothing AndAlso _
                    oResponse.Data.Count > 0 Then
                    For Each oData As Byte() In oResponse.Data
                        ' A chunk is kept when the low four bits of byte 0 are zero; for example
                        ' &H10 is kept and &H01 is skipped.
                        If (oData(0) And &HF) = 0 Then
                            Dim oTagInfo As New TagInfo
                            oTagInfo.InformationFlag = CType(oData(1), InfoFlag)
                            oTagInfo.DSFID = oData(2)
                            ' Byte 1 is the information flag, byte 2 the DSFID, and bytes 3 to 10
                            ' the UID in machine byte order, so each kept chunk must be at least
                            ' 11 bytes.
                            oTagInfo.UID = BitConverter.ToUInt64(oData, 3)
                            TagList.Add(oTagInfo)
                        End If
                    Next
                    ' Set even when no chunk was kept, which the ULong overload then treats as
                    ' failure.
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Sends GetSystemInfo with no data and parses the reply into TagInfo; ISOTagInfo keeps the
        ''' caller's value whenever the result is False.
        ''' </summary>
        Public Function ISOGetSystemInfo(ByRef ISOTagInfo As TagInfo) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command((ISO15693.RequestFlags.ErrorFlagSet + _
                                            ISO15693.RequestFlags.UseAFI), _
                                            ISO15693.CommandId.GetSystemInfo)
            Dim oResponse As ISO15693Response = Nothing

            ' A False result here means either a failed exchange or a non-zero ISO status, both
            ' already recorded in the status by ISOCmdExec or TxCommand.
            If Me.ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    ' Reached only when the ISO status byte was zero, so oResponse holds the
                    ' parsed body without that byte.
                    ISOTagInfo = TagInfo.Parse(oResponse)
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Reads the security status byte of each block in a range of the tag with the given UID;
        ''' the range is validated before anything is sent.
        ''' </summary>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal UID As ULong, ByVal FirstBlockNumber As Byte, _
                ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oISOCmd As New ISO15693Command((ISO15693.RequestFlags.OptionFlagSet + _
                                            ISO15693.RequestFlags.Addressed + _
                                            ISO15693.RequestFlags.UseAFI), _
                                        ISO15693.CommandId.GetMultipleBlockSecurityStatus)
            Dim oResponse As ISO15693Response = Nothing

            ' Zero blocks is rejected because the count is sent as NumberOfBlocks - 1, which would
            ' become CByte(-1).
            If NumberOfBlocks = 0 Then
                Throw New ArgumentException("NumberOfBlocks cannot be zero.", "NumberOfBlocks")
            End If

            ' The sum is widened to Integer first so it cannot overflow a Byte; for example 250 +
            ' 5 = 255 passes and 250 + 6 = 256 throws.
            If CInt(FirstBlockNumber) + NumberOfBlocks > &HFF Then
                Throw New ArgumentException("FirstBlockNumber + " & _
                    "NumberOfBlocks must be <= 255.", "NumberOfBlocks")
            End If

            BlockStatus = Nothing
            Dim writer As New ByteWriter(True)
            writer.Write(UID)
            writer.Write(FirstBlockNumber)
            ' The ISO frame encodes the block count as count minus one, so 4 blocks are sent as 3.
            writer.Write(CByte(NumberOfBlocks - 1))

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    ' The reply must be exactly NumberOfBlocks + 6 bytes, and the status bytes are
                    ' those from offset 6 on; for 4 blocks that is a 10-byte reply with status in
                    ' bytes 6 to 9.
                    If oResponse.Data.Length = NumberOfBlocks + 6 Then
                        ' 指定したDSFIDのデータ取得
                        BlockStatus = New Byte(NumberOfBlocks - 1) {}
                        Array.Copy(oResponse.Data, 6, BlockStatus, 0, NumberOfBlocks)
                        bResult = True
                    End If
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Same as the addressed overload but without a UID or the Addressed flag, so the frame
        ''' data is only first block and count minus one.
        ''' </summary>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal FirstBlockNumber As Byte, _
                ByVal NumberOfBlocks As Byte, ByRef BlockStatus As Byte()) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.GetMultipleBlockSecurityStatus)
            Dim oResponse As ISO15693Response = Nothing

            If NumberOfBlocks = 0 Then
                Throw New ArgumentException("NumberOfBlocks cannot be zero.", "NumberOfBlocks")
            End If

            If CInt(FirstBlockNumber) + NumberOfBlocks > &HFF Then
                Throw New ArgumentException("FirstBlockNumber + " & _
                    "NumberOfBlocks must be <= 255.", "NumberOfBlocks")
            End If

            BlockStatus = Nothing
            Dim Writer As New ByteWriter(True)
            Writer.Write(FirstBlockNumber)
            Writer.Write(CByte(NumberOfBlocks - 1))

            oISOCmd.SetData(Writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    If oResponse.Data.Length = NumberOfBlocks + 6 Then
                        ' 指定したDSFIDのデータ取得
                        BlockStatus = New Byte(NumberOfBlocks - 1) {}
                        Array.Copy(oResponse.Data, 6, BlockStatus, 0, NumberOfBlocks)
                        bResult = True
                    End If
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Locks one block of the tag with the given UID; the frame data is the UID followed by the
        ''' block number.
        ''' </summary>
        Public Function ISOLockBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.Addressed + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.LockBlock)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' UID and block number
            Dim writer As New ByteWriter(True)
            writer.Write(UID)
            writer.Write(BlockNumber)

            oISOCmd.SetData(writer.Data)

            ' Write-type ISO commands combine AlikeWritingRequest with UseSavedAirProtocol, while
            ' reads pass UseSavedAirProtocol alone; the timing bytes set through
            ' ISOSetAlikeWritingRequestTimings belong to this write request type.
            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOLockBlock: the frame data is just the block number, with no UID
        ''' and no Addressed flag.
        ''' </summary>
        Public Function ISOLockBlock(ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.LockBlock)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' Block number
            Dim Writer As New ByteWriter(True)
            Writer.Write(BlockNumber)

            oISOCmd.SetData(Writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Reads one block from the tag with the given UID; BlockSize tells the method how many
        ''' bytes to expect, since the reply length is checked against it exactly.
        ''' </summary>
        Public Function ISOReadSingleBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, _
                ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oISOCmd As New ISO15693Command((ISO15693.RequestFlags.OptionFlagSet + _
                                            ISO15693.RequestFlags.Addressed + _
                                            ISO15693.RequestFlags.UseAFI), _
                                        ISO15693.CommandId.ReadSingleBlock)
            Dim oResponse As ISO15693Response = Nothing

            ' Cleared first so a failure always leaves BlockData as Nothing, not as the caller's
            ' previous array.
            BlockData = Nothing

            ' Addressed UID and block number
            Dim writer As New ByteWriter(True)
            writer.Write(UID)
            writer.Write(BlockNumber)

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    ' Get the block (no block security)
                    If oResponse.Data IsNot Nothing AndAlso oResponse.Data.Length = BlockSize Then
                        ' A reply of any other length returns False while the status still holds
                        ' the success value set by TxCommand, so LastStatusCode alone does not
                        ' show this case.
                        BlockData = New Byte(BlockSize - 1) {}
                        Array.Copy(oResponse.Data, 0, BlockData, 0, BlockSize)
                        bResult = True
                    End If
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOReadSingleBlock; the frame data is only the block number.
        ''' </summary>
        Public Function ISOReadSingleBlock(ByVal BlockNumber As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                                ISO15693.RequestFlags.UseAFI, _
                                                ISO15693.CommandId.ReadSingleBlock)
            Dim oResponse As ISO15693Response = Nothing

            BlockData = Nothing

            ' Block number
            Dim Writer As New ByteWriter(True)
            Writer.Write(BlockNumber)

            oISOCmd.SetData(Writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    ' Get the block (no block security)
                    If oResponse.Data IsNot Nothing AndAlso oResponse.Data.Length = BlockSize Then
                        BlockData = New Byte(BlockSize - 1) {}
                        Array.Copy(oResponse.Data, 0, BlockData, 0, BlockSize)
                        bResult = True
                    End If
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed read; the UID of 0 is ignored because the core writes a UID only when
        ''' Addressed is True.
        ''' </summary>
        Public Function ISOReadMultipleBlocks(ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Return ISOReadMultipleBlocksCore(0, FirstBlock, NumBlocks, BlockData, BlockSize, False)
        End Function

        ''' <summary>
        ''' Addressed read of up to MaxBlocksPerCmd blocks from the tag with the given UID.
        ''' </summary>
        Public Function ISOReadMultipleBlocks(ByVal UID As ULong, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte) As Boolean
            Return ISOReadMultipleBlocksCore(UID, FirstBlock, NumBlocks, BlockData, BlockSize, True)
        End Function

        ''' <summary>
        ''' Shared body of both ISOReadMultipleBlocks overloads; Addressed decides whether the UID
        ''' goes into the frame and whether the Addressed flag is set.
        ''' </summary>
        Private Function ISOReadMultipleBlocksCore(ByVal UID As ULong, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByRef BlockData As Byte(), ByVal BlockSize As Byte, ByVal Addressed As Boolean) As Boolean
            Dim bResult As Boolean

            bResult = False
            ' The per-command limit keeps a reply within 32 bytes less one block: BlockSize 4
            ' gives 32 \ 4 - 1 = 7 and BlockSize 8 gives 3; BlockSize 0 throws
            ' DivideByZeroException.
            Dim MaxBlocksPerCmd As Integer = (32 \ BlockSize) - 1

            Dim oISOCmd As New ISO15693Command((ISO15693.RequestFlags.OptionFlagSet + _
                                ISO15693.RequestFlags.UseAFI), _
                                ISO15693.CommandId.ReadMultipleBlocks)
            Dim oResponse As ISO15693Response = Nothing

            ' Checked before sending; a NumBlocks of 0 passes here but then fails at
            ' CByte(NumBlocks - 1) with OverflowException.
            If NumBlocks > MaxBlocksPerCmd Then
                Throw New ArgumentOutOfRangeException("NumBlocks", NumBlocks, _
                    "NumBlocks cannot be greater than " & MaxBlocksPerCmd & ".")
            End If

            ' Cleared first so a failure always leaves BlockData as Nothing.
            BlockData = Nothing

            ' Addressed UID and block number
            Dim writer As New ByteWriter(True)
            ' The UID must be written before the block fields because the frame data order is UID,
            ' first block, count minus one.
            If Addressed Then
                writer.Write(UID)
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.Addressed
            End If
            writer.Write(FirstBlock)
            ' Count minus one, as in the other multi-block ISO commands.
            writer.Write(CByte(NumBlocks - 1))

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    ' Get the blocks (no block security)
                    If oResponse.Data IsNot Nothing AndAlso oResponse.Data.Length = NumBlocks * BlockSize Then
                        ' The reply must hold exactly NumBlocks * BlockSize bytes; for 3 blocks of
                        ' 4 bytes that is 12, copied as one array.
                        BlockData = New Byte(NumBlocks * BlockSize - 1) {}
                        Array.Copy(oResponse.Data, 0, BlockData, 0, NumBlocks * BlockSize)
                        bResult = True
                    End If
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Writes one block to the tag with the given UID; frame data is UID, block number, then
        ''' exactly BlockSize data bytes.
        ''' </summary>
        Public Function ISOWriteSingleBlock(ByVal UID As ULong, ByVal BlockNumber As Byte, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.Addressed + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.WriteSingleBlock)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' ReDim Preserve pads BlockData with zeros or cuts it to BlockSize bytes, so a 2-byte
            ' array for a 4-byte block is sent as those 2 bytes plus two zeros; the caller's array
            ' is not changed because the parameter is ByVal.
            ReDim Preserve BlockData(BlockSize - 1)

            ' Write single block command
            Dim oWriter As New ByteWriter(True)
            oWriter.Write(UID)
            oWriter.Write(BlockNumber)
            oWriter.Write(BlockData)
            oISOCmd.SetData(oWriter.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOWriteSingleBlock; the frame data is the block number then
        ''' BlockSize data bytes, with no UID.
        ''' </summary>
        Public Function ISOWriteSingleBlock(ByVal BlockNumber As Byte, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.WriteSingleBlock)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' Same padding or truncation to BlockSize as the addressed overload, applied to the
            ' local copy only.
            ReDim Preserve BlockData(BlockSize - 1)

            ' Write single block command
            Dim Writer As New ByteWriter(True)
            Writer.Write(BlockNumber)
            Writer.Write(BlockData)
            oISOCmd.SetData(Writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        Private Function ISOWriteMultipleBlocksCore(ByVal UID As ULong, ByVal FirstBlock As Byte, ByVal NumBlocks As Byte, ByVal BlockData As Byte(), ByVal WriteOptionFlag As Boolean, ByVal BlockSize As Byte) As Boolean
            Dim bResult As Boolean

            Dim oISOCmd As New ISO15693Command((ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.Addressed + _
                                        ISO15693.RequestFlags.UseAFI), _
                                    ISO15693.CommandId.WriteMultipleBlocks)
            Dim oResponse As ISO15693Response = Nothing

            ' This command doesn't really return error codes, it just sends an exception back
            ' usually if the checksum is not proper.  The S003 firmware crashes if the checksum
            ' is wrong, but it's fixed in V4.00.

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ReDim Preserve BlockData(BlockSize - 1)

            ' Addressed UID and block number
            Dim writer As New ByteWriter(True)
            ' Frame data order is UID, first block, block count minus one, then the block bytes.
            writer.Write(UID)
            writer.Write(FirstBlock)
            writer.Write(CByte(NumBlocks - 1))
            writer.Write(BlockData)

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Reads any number of blocks from the tag with the given UID by splitting the range into
        ''' ISOReadMultipleBlocks calls of at most BlocksPerRead blocks, then joins the pieces in
        ''' order.
        ''' </summary>
        Public Function ISOReadTagBuffer(ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToRead As Byte, _
                ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = DEFAULT_BYTE_SIZE) As Boolean
            BlockData = Nothing

            ' Same limit as ISOReadMultipleBlocksCore, so no piece is ever rejected there for
            ' size; BlockSize 4 gives 7 blocks per call.
            Dim BlocksPerRead As Integer = (32 \ BlockSize) - 1
            ' The result buffer is sized for the whole request; BlocksToRead 0 gives an empty
            ' array, the loop never runs, and the method returns True with that empty array.
            Dim data(CInt(BlocksToRead) * BlockSize - 1) As Byte

            ' StartBlock + BlocksToRead is added as Bytes before the Integer subtraction, so a sum
            ' above 255 throws OverflowException.
            Dim LastBlock As Integer = StartBlock + BlocksToRead - 1
            Dim intBlocksToRead As Integer
            Dim dataBlock() As Byte
            For intCount As Integer = StartBlock To LastBlock Step BlocksPerRead
                intBlocksToRead = BlocksPerRead
                ' The last piece is shortened to what remains; for StartBlock 2, BlocksToRead 10
                ' and BlockSize 4, LastBlock is 11, the first call reads blocks 2 to 8 and the
                ' second reads 9 to 11.
                If intCount + BlocksPerRead - 1 > LastBlock Then
                    intBlocksToRead = LastBlock - intCount + 1
                End If
                ReDim dataBlock(intBlocksToRead * BlockSize - 1)
                If Not Me.ISOReadMultipleBlocks(UID, CByte(intCount), CByte(intBlocksToRead), dataBlock, BlockSize) Then
                    Return False
                End If
                ' Each piece lands at its block offset from StartBlock times BlockSize; in the
                ' example above the second piece starts at (9 - 2) * 4 = 28 of the 40-byte buffer.
                Dim i As Integer = (intCount - StartBlock) * BlockSize
                Array.Copy(dataBlock, 0, data, i, dataBlock.Length)
            Next

            BlockData = data
            Return True
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOReadTagBuffer with the same chunking and offsets; any failing
        ''' piece returns False and leaves BlockData as Nothing.
        ''' </summary>
        Public Function ISOReadTagBuffer(ByVal StartBlock As Byte, ByVal BlocksToRead As Byte, ByRef BlockData As Byte(), Optional ByVal BlockSize As Byte = DEFAULT_BYTE_SIZE) As Boolean
            BlockData = Nothing

            Dim BlocksPerRead As Integer = (32 \ BlockSize) - 1
            Dim data(CInt(BlocksToRead) * BlockSize - 1) As Byte

            Dim LastBlock As Integer = StartBlock + BlocksToRead - 1
            Dim intBlocksToRead As Integer
            Dim dataBlock() As Byte
            For intCount As Integer = StartBlock To LastBlock Step BlocksPerRead
                intBlocksToRead = BlocksPerRead
                If intCount + BlocksPerRead - 1 > LastBlock Then
                    intBlocksToRead = LastBlock - intCount + 1
                End If
                ReDim dataBlock(intBlocksToRead * BlockSize - 1)
                If Not Me.ISOReadMultipleBlocks(CByte(intCount), CByte(intBlocksToRead), dataBlock, BlockSize) Then
                    Return False
                End If
                Dim i As Integer = (intCount - StartBlock) * BlockSize
                Array.Copy(dataBlock, 0, data, i, dataBlock.Length)
            Next

            BlockData = data
            Return True
        End Function

        ''' <summary>
        ''' Writes BlocksToWrite consecutive blocks one at a time with the unaddressed
        ''' ISOWriteSingleBlock, stopping at the first failed write, so earlier blocks may already
        ''' be written when False comes back.
        ''' </summary>
        Public Function ISOWriteTagBuffer(ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            ' Write blocks.
            ' data.Length should be checked by the caller.
            Dim intStartPos As Integer = 0
            Dim _boData(BlockSize - 1) As Byte

            ' Pads with zeros or cuts the local copy to exactly BlocksToWrite * BlockSize bytes;
            ' BlocksToWrite must be at least 1, since an empty buffer makes the first Array.Copy
            ' throw.
            ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)

            Dim intStartBlock As Byte = StartBlock
            Dim IntLastBlock As Integer = StartBlock + BlocksToWrite
            Dim intCount As Integer = intStartBlock
            Do While intCount <= IntLastBlock
                Array.Copy(BlockData, intStartPos, _boData, 0, BlockSize)
                intStartPos = intStartPos + BlockSize
                If Not Me.ISOWriteSingleBlock(CByte(intCount), _boData, BlockSize, WriteOptionFlag) Then
                    Return False
                End If
                ' This byte-count test is what ends the loop; for StartBlock 5, BlocksToWrite 3
                ' and BlockSize 4 it writes blocks 5, 6 and 7 and exits once 12 bytes are sent.
                If intStartPos >= BlocksToWrite * BlockSize Then
                    Exit Do
                End If
                intCount = intCount + 1
            Loop

            Return True
        End Function

        ''' <summary>
        ''' Addressed form of ISOWriteTagBuffer: each block goes to the tag with the given UID, with
        ''' the same padding, order and stop-on-failure behaviour.
        ''' </summary>
        Public Function ISOWriteTagBuffer(ByVal UID As ULong, ByVal StartBlock As Byte, ByVal BlocksToWrite As Integer, ByVal BlockData As Byte(), ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            ' Write blocks.
            ' data.Length should be checked by the caller.
            Dim intStartPos As Integer = 0
            Dim _boData(BlockSize - 1) As Byte

            ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)

            Dim intStartBlock As Byte = StartBlock
            Dim IntLastBlock As Integer = StartBlock + BlocksToWrite
            Dim intCount As Integer = intStartBlock
            Do While intCount <= IntLastBlock
                Array.Copy(BlockData, intStartPos, _boData, 0, BlockSize)
                intStartPos = intStartPos + BlockSize
                If Not Me.ISOWriteSingleBlock(UID, CByte(intCount), _boData, BlockSize, WriteOptionFlag) Then
                    Return False
                End If
                If intStartPos >= BlocksToWrite * BlockSize Then
                    Exit Do
                End If
                intCount = intCount + 1
            Loop

            Return True
        End Function

        ''' <summary>
        ''' Writes the DSFID byte of the tag with the given UID; frame data is the UID then the
        ''' DSFID.
        ''' </summary>
        Public Function ISOWriteDSFID(ByVal UID As ULong, ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.Addressed + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.WriteDSFID)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' Addressed UID and DSFID
            Dim oWriter As New ByteWriter(True)
            oWriter.Write(UID)
            oWriter.Write(DSFID)

            oISOCmd.SetData(oWriter.Data)

            ' Sent as a write-type request, like the other commands in this region that change the
            ' tag.
            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOWriteDSFID; the frame data is only the DSFID byte.
        ''' </summary>
        Public Function ISOWriteDSFID(ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.WriteDSFID)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' DSFID
            Dim writer As New ByteWriter(True)
            writer.Write(DSFID)

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If

            Return bResult
        End Function

        ''' <summary>
        ''' Locks the DSFID of the tag with the given UID; the frame data is only the UID.
        ''' </summary>
        Public Function ISOLockDSFID(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.Addressed + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.LockDSFID)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' Addressed UID
            Dim oWriter As New ByteWriter(True)
            oWriter.Write(UID)
            oISOCmd.SetData(oWriter.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOLockDSFID; no data is set on the ISO command, so only the request
        ''' type, flags and command id reach the reader.
        ''' </summary>
        Public Function ISOLockDSFID(ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.UseAFI, _
                                    ISO15693.CommandId.LockDSFID)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Writes the AFI byte of the tag with the given UID; frame data is the UID then the AFI.
        ''' </summary>
        Public Function ISOWriteAFI(ByVal UID As ULong, ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.Addressed + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.WriteAFI)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' Addressed UID and AFI
            Dim writer As New ByteWriter(True)
            writer.Write(UID)
            writer.Write(AFI)

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOWriteAFI; the frame data is only the AFI byte.
        ''' </summary>
        Public Function ISOWriteAFI(ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.WriteAFI)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' AFI
            Dim writer As New ByteWriter(True)

            writer.Write(AFI)

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Locks the AFI of the tag with the given UID; the frame data is only the UID.
        ''' </summary>
        Public Function ISOLockAFI(ByVal UID As ULong, ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.Addressed + _
                                        ISO15693.RequestFlags.UseAFI, _
                                        ISO15693.CommandId.LockAFI)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            ' Addressed UID
            Dim writer As New ByteWriter(True)
            writer.Write(UID)

            oISOCmd.SetData(writer.Data)

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unaddressed form of ISOLockAFI; as with ISOLockDSFID, the ISO command carries no data.
        ''' </summary>
        Public Function ISOLockAFI(ByVal WriteOptionFlag As Boolean) As Boolean
            Dim bResult As Boolean = False

            Dim oISOCmd As New ISO15693Command(ISO15693.RequestFlags.OptionFlagSet + _
                                        ISO15693.RequestFlags.UseAFI, _
                                    ISO15693.CommandId.LockAFI)
            Dim oResponse As ISO15693Response = Nothing

            ' -- AFIを使用した時はオプション動作指定をオンにする
            If WriteOptionFlag Then
                oISOCmd.Flags = oISOCmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            If Me.ISOCmdExec(S002ISO15693RequestType.AlikeWritingRequest Or S002ISO15693RequestType.UseSavedAirProtocol, oISOCmd, oResponse) Then
                If oResponse.IsError Then
                    ' Got a bad response, set the S003 error code to the ISO error code.
                    mLastStatusCode = oResponse.ErrId
                Else
                    bResult = True
                End If
            End If
            Return bResult
        End Function

#End Region

#Region "C270 methods"

        ''' <summary>
        ''' Reads a C270 tag's UID as blocks 0 and 1, which C270ReadBlock returns as 8 bytes already
        ''' reversed within each block, then converts them to a ULong; TagUID is untouched on
        ''' failure.
        ''' </summary>
        Public Function C270ReadTag(ByVal ReadType As C270ReadType, ByVal FamilyCode As Byte, _
                ByVal ApplicationNumber As Byte, ByVal TimeSlot As Integer, ByRef TagUID As ULong) As Boolean
            Dim bResult As Boolean = False

            Dim data As Byte() = Nothing
            ' Two 4-byte blocks give the 8 bytes that BitConverter.ToUInt64 needs; any other
            ' length returns False.
            If Me.C270ReadBlock(ReadType, 0, 2, FamilyCode, _
                    ApplicationNumber, TimeSlot, data) Then
                If data IsNot Nothing AndAlso data.Length = 8 Then
                    TagUID = BitConverter.ToUInt64(data, 0)
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unselected read filtered by family code and application number; the time slot is passed
        ''' as 0 because unselected frames do not carry it.
        ''' </summary>
        Public Function C270UnselectedReadTag(ByVal FamilyCode As Byte, _
                ByVal ApplicationNumber As Byte, ByRef TagUID As ULong) As Boolean
            Return Me.C270ReadTag(C270ReadType.UnselectedRW, FamilyCode, _
                ApplicationNumber, 0, TagUID)
        End Function

        ''' <summary>
        ''' Unselected read with family code and application number both 0.
        ''' </summary>
        Public Function C270UnselectedReadTag(ByRef TagUID As ULong) As Boolean
            Return Me.C270ReadTag(C270ReadType.UnselectedRW, 0, 0, 0, TagUID)
        End Function

        ''' <summary>
        ''' Selected read for a given time slot; family code and application number are passed as 0
        ''' because selected frames do not carry them.
        ''' </summary>
        Public Function C270SelectedReadTag(ByVal TimeSlot As Integer, ByRef TagUID As ULong) As Boolean
            Return Me.C270ReadTag(C270ReadType.SelectedRW, 0, 0, TimeSlot, TagUID)
        End Function

        ''' <summary>
        ''' Reads up to 16 four-byte blocks from a C270 tag; the read type decides whether the frame
        ''' carries a time slot or a family code and application number.
        ''' </summary>
        Public Function C270ReadBlock(ByVal ReadType As C270ReadType, ByVal FirstBlock As Byte, _
                ByVal NumBlocks As Byte, ByVal FamilyCode As Byte, ByVal ApplicationNumber As Byte, _
                ByVal TimeSlot As Integer, ByRef BlockData As Byte()) As Boolean
            Dim bResult As Boolean

            bResult = False

            Dim oCommand As New S002Command(CommandId.ReadTagC)
            Dim oResponse As S002Response = Nothing

            ' Rejects numeric values that are not members of C270ReadType, so the branch below
            ' always sees a known type.
            If Not System.Enum.IsDefined(GetType(C270ReadType), ReadType) Then
                Throw New ArgumentException("The ReadType value is invalid.", _
                    "ReadType")
            End If

            If NumBlocks < 0 Then
                Throw New ArgumentException("NumBlocks must be >= 0.", "NumBlocks")
            ElseIf (FirstBlock + NumBlocks - 1) > &HF Then
                ' Blocks are numbered 0 to &HF; for example FirstBlock 14 with NumBlocks 3 ends at
                ' block 16 and throws, while 14 with 2 passes.
                Throw New ArgumentException("Operation specifies block number > &HF.")
            End If

            BlockData = Nothing
            Dim writer As New ByteWriter
            writer.Write(FirstBlock)
            writer.Write(NumBlocks)

            ' SelectedRW appends the time slot as written by ByteWriter for an Integer;
            ' UnselectedRW appends family code then application number as single bytes.
            If ReadType = C270ReadType.SelectedRW Then
                writer.Write(TimeSlot)
            ElseIf ReadType = C270ReadType.UnselectedRW Then
                writer.Write(FamilyCode)
                writer.Write(ApplicationNumber)
            End If

            oCommand.SetData(writer.Data)

            If TxCommand(oCommand, oResponse) Then
                If oResponse.IsError Then
                    mLastStatusCode = oResponse.ErrorId
                ElseIf oResponse.Data IsNot Nothing AndAlso _
                        oResponse.Data.Count = 1 AndAlso _
                        oResponse.Data(0).Length = NumBlocks * 4 Then
                    ' The reply must be exactly 4 bytes per requested block; it is copied into a
                    ' new array so the reversal below does not alter the response object.
                    BlockData = New Byte(oResponse.Data(0).Length - 1) {}
                    Array.Copy(oResponse.Data(0), 0, BlockData, 0, oResponse.Data(0).Length)
                    ' Each 4-byte block is reversed in place, so reply bytes 01 02 03 04 05 06 07
                    ' 08 become 04 03 02 01 08 07 06 05.
                    For index As Integer = 0 To NumBlocks * 4 - 1 Step 4
                        Array.Reverse(BlockData, index, 4)
                    Next
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Unselected block read; time slot 0 is ignored for this read type.
        ''' </summary>
        Public Function C270UnselectedReadBlock(ByVal FirstBlock As Byte, _
                ByVal NumBlocks As Byte, ByVal FamilyCode As Byte, _
                ByVal ApplicationNumber As Byte, ByRef BlockData As Byte()) As Boolean
            Return Me.C270ReadBlock(C270ReadType.UnselectedRW, FirstBlock, _
                NumBlocks, FamilyCode, ApplicationNumber, 0, BlockData)
        End Function

        ''' <summary>
        ''' Selected block read; family code and application number 0 are ignored for this read
        ''' type.
        ''' </summary>
        Public Function C270SelectedReadBlock(ByVal FirstBlock As Byte, _
                ByVal NumBlocks As Byte, ByVal TimeSlot As Integer, _
                ByRef BlockData As Byte()) As Boolean
            Return Me.C270ReadBlock(C270ReadType.SelectedRW, FirstBlock, _
                NumBlocks, 0, 0, TimeSlot, BlockData)
        End Function

#End Region

#End Region

#Region "Private routines"

        ''' <summary>
        ''' Sends one frame and waits for its reply; True only for a non-error reply whose frame id
        ''' matches the command, and every path inside the Try sets mLastStatusCode.
        ''' </summary>
        Private Function TxCommand(ByVal Command As S002Command, ByRef Response As S002Response) As Boolean

            ' Checks
            If Not mStx.IsConnected Then
                ' Thrown rather than returned so callers that skipped Connect fail loudly;
                ' Disconnect checks IsConnected first to avoid this.
                Throw New InvalidOperationException("The serial port has not been initialized.")
            End If

            ' Init output
            Dim success As Boolean = False
            ' Cleared first so callers never inspect a reply left over from another exchange.
            Response = Nothing

            Try
                ' Transmit and receive frames

                ' stop watch start
                Dim sw As Stopwatch = Stopwatch.StartNew()

                DumpFrame("Transmitting command", Command)

                ' A failed send gives STATUS_SEND_FAIL; a Nothing reply after the timeout gives
                ' STATUS_NO_RESPONSE.
                If mStx.TxCommand(Command) Then
                    ' Get the response.
                    Response = S002Response.FromStxFrame(mStx.RxResponse(mTimeOutMS))

                    If Response IsNot Nothing Then
                        DumpFrame("Received response", Response)
                        If Not Response.IsError Then
                            ' A reply for a different frame id sets status -9, which no constant
                            ' names, so LastStatusMessage shows it through the unknown-error text.
                            If CByte(Response.FrameId) = Command.FrameId Then
                                ' No error.
                                mLastStatusCode = STATUS_OK
                                success = True
                            Else
                                ' This is not the response we are expecting.
                                mLastStatusCode = -9
                            End If
                        Else
                            ' There was an error.. make sure the error code 
                            'is handled in S00xCommCodes.
                            mLastStatusCode = Response.ErrorId
                        End If
                    Else
                        ' Got no response.
                        mLastStatusCode = STATUS_NO_RESPONSE
                    End If
                Else
                    'Send failed
                    mLastStatusCode = STATUS_SEND_FAIL
                End If

                ' stop watch stop
                sw.Stop()
                ' Not reached when an exception is thrown; the Catch then discards the exception,
                ' success stays False and mLastStatusCode keeps whatever the exchange had set
                ' before the exception.
                mLastCommand = sw.ElapsedMilliseconds

            Catch ex As Exception
                ' Serial port error
            End Try

            Return success
        End Function


        Private Shared Sub DumpFrame(ByVal Tag As String, ByVal Frame As StxE2Frame)
        End Sub

        ''' <summary>
        ''' Decides from the identity gathered by UpdateReaderInfo whether the reader may handle a
        ''' tag type; any type not listed is allowed.
        ''' </summary>
        Private Function TagitLicence(ByVal RFTagType As TagType) As Boolean
            Select Case RFTagType
                Case TagType.C210, TagType.C240
                    ' Before UpdateReaderInfo runs, ReaderInfo is Nothing, which VB string
                    ' comparison treats as empty, so it matches none of the names and the check
                    ' passes.
                    If mReaderInfo.ReaderInfo = LF10149_NAME Then
                        Return False
                    End If
                Case TagType.C220, TagType.C270
                    ' No limit
                Case TagType.C320
                    ' C320 is allowed only on an S003 reader; Exit Select falls through to the
                    ' final True.
                    If mReaderInfo.ReaderType = S00xReader.S003 Then
                        Exit Select
                    Else
                        Return False
                    End If
                Case TagType.TagIT
                    If mReaderInfo.ReaderInfo = LF11662_NAME Or _
                                    mReaderInfo.ReaderInfo = LF11501_NAME Then
                        Return False
                    End If
                Case TagType.ISO15693
                    ' ISO15693 リーダー当初のもの、ROHS切り換え品（S002ROHS)以外対応
                    If mReaderInfo.ReaderType = 0 Then
                        Return False
                    End If
            End Select
            Return True
        End Function

#End Region

#Region "Public properties"

        ''' <summary>
        ''' Reflects the serial port state only, not whether the reader answers.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return mStx.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' Holds a frame-level code, a reader error id or an ISO error code depending on which step
        ''' failed last, so the meaning depends on the failed call.
        ''' </summary>
        Public ReadOnly Property LastStatusCode() As Integer
            Get
                Return mLastStatusCode
            End Get
        End Property

        ''' <summary>
        ''' Translates the status as a reader error; after an ISO failure LastISOStatusMessage gives
        ''' the matching text instead, since codes such as 1 and 2 mean different things in the two
        ''' tables.
        ''' </summary>
        Public ReadOnly Property LastStatusMessage() As String
            Get
                Return LookupErrString(mLastStatusCode)
            End Get
        End Property

        ''' <summary>
        ''' Translates the status as an ISO15693 error code, as stored by ISOCmdExec and the ISO
        ''' methods.
        ''' </summary>
        Public ReadOnly Property LastISOStatusMessage() As String
            Get
                Return LookupISOErrorString(mLastStatusCode)
            End Get
        End Property

        ''' <summary>
        ''' Combines the firmware version with the numeric reader type, for example "4.1 : 3";
        ''' before UpdateReaderInfo it gives " : 0".
        ''' </summary>
        Public ReadOnly Property FirmWareVersion() As String
            Get
                If Not IsConnected Then
                    Return "Disconnected"
                Else
                    Return mReaderInfo.ReaderVer & " : " & CByte(mReaderInfo.ReaderType)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the ASCII identification read by UpdateReaderInfo, empty while disconnected and
        ''' Nothing if it was never read.
        ''' </summary>
        Public ReadOnly Property ReaderIdentification() As String
            Get
                If Not IsConnected Then
                    Return ""
                Else
                    Return mReaderInfo.ReaderInfo
                End If
            End Get
        End Property

#End Region

#Region "Language Resource Access"

        ''' <summary>
        ''' Maps a status code to English text; negative codes come from this class, positive ones
        ''' from the reader's error ids.
        ''' </summary>
        Private Shared ReadOnly Property LookupErrString(ByVal ErrCode As Integer) As String
            Get
                Select Case ErrCode
                    ' GENERIC ERROR CODES
                    Case STATUS_OK
                        Return "No error"
                    Case STATUS_NO_RESPONSE
                        Return "The reader is not responding."
                    ' A failed send and a missing reply give the same text, so only LastStatusCode
                    ' tells them apart.
                    Case STATUS_SEND_FAIL
                        Return "The reader is not responding."
                    Case STATUS_COMM_FAIL
                        Return "Serial communications could not be established."
                    Case STATUS_RCV_ID_DATA_MISM
                        Return "The command ID in the reader response does" & _
                            " not match the command ID in the command."
                    Case STATUS_READ_TAG_FAIL
                        Return "The reader could not read the tag data."
                    Case STATUS_WRITE_TAG_FAIL
                        Return "Encountered an error while writing a value to a C210/C220 tag."
                    Case STATUS_NOT_INIT
                        Return "The module is not initialized."
                    ' Codes 1 and 2 describe failures before and after a C210/C220 write.
                    Case 1
                        Return "Encountered an error before " & _
                            "writing a value to a C210/C220 tag."
                    Case 2
                        Return "Encountered an error after " & _
                            "writing a value to a C210/C220 tag."
                    Case 55
                        Return "No tag was detected in the reader antenna field."

                    ' S-003 SPECIFIC ERROR CODES

                    Case 128
                        Return "Antenna output was started."
                    Case 129
                        Return "The specified function is not supported."
                    Case 130
                        Return "The specified parameter is invalid."
                    Case 131
                        Return "Tag does not exist."
                    Case 133
                        Return "The specified tag is not correct."
                    Case 134
                        Return "A value exceeding the end address which" & _
                            " is possible to write was specified.."
                    Case 135
                        Return "The message set number and the kind of command set during operation do not correspond."
                    Case 136
                        Return "A value exceeding the write end address was specified during operation."
                    Case 138
                        Return "Specified address is not correct."
                    Case 139
                        Return "A delay at the time of communication exceeded."
                    Case 140
                        Return "AFI in the tag is already country code protected."
                    Case 141
                        Return "DSFID in the tag is already protected."
                    Case 142
                        Return "Memory block in the tag is already protected."
                    Case 15
                        Return "A command that is not supported is specified by the relevant model."
                    Case 150
                        Return "The data frame from the RF tag could not follow the setting of an SIO terminal."
                    Case 160
                        Return "The answer from the RF tag does not correspond to the command transmitted."
                    Case 162
                        Return "Awaiting the answer by an SIO terminal was stopped by some factor."
                    Case 163
                        Return "Output of an answer was stopped by some factor."
                    Case 164
                        Return "It was invalid by the factor which occurred during the check of antenna operation."
                    Case 171
                        Return "A specified value is not correct."
                    Case 175
                        Return "S-003 became a DMA bus error."
                    Case 192
                        Return "S-003 stopped answering by the fatal error."
                    Case 193
                        Return "USB power supply is used and GPIO issues an instruction."
                    Case 194
                        Return "Continuation of an RFID is stopped because external power supply is interrupted."
                    Case 195
                        Return ""
                    Case 196
                        Return ""
                    Case 197
                        Return ""
                    Case 198
                        Return ""
                    Case 199
                        Return ""
                    Case 200
                        Return ""
                    Case 201
                        Return ""
                    Case 202
                        Return ""
                    Case 203
                        Return ""
                    Case 204
                        Return ""
                    Case 205
                        Return ""
                    Case 206
                        Return ""
                    Case 208
                        Return ""
                    Case 209
                        Return ""
                    Case 210
                        Return ""
                    Case 211
                        Return ""
                    Case 224
                        Return ""
                    Case 227
                        Return ""
                    Case 250
                        Return ""
                    Case 251
                        Return ""
                    Case 252
                        Return ""
                    Case 301
                        Return ""
                    Case 302
                        Return ""
                    Case 998
                        Return ""
                    Case 999
                        Return ""

                    ' Any code not listed, including -9 from a frame id mismatch, gets a generic
                    ' message that includes the number.
                    Case Else
                        Return String.Format("An unknown reader communications error occurred." & _
                            vbNewLine & "S002 Error Code = {0}", ErrCode)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Maps the ISO status byte from ISOCmdExec and the ISO methods to text; any code not
        ''' listed gets a generic message with the number.
        ''' </summary>
        Private Shared ReadOnly Property LookupISOErrorString(ByVal ErrorCode As Integer) As String
            Get
                Select Case ErrorCode
                    Case 0
                        Return "No error"
                    Case 1
                        Return "Command not supported"
                    Case 2
                        Return "Command not recognized (e.g., format error)"
                    Case 4
                        Return "Option not supported"
                    Case 8
                        Return "No information given; generic error"
                    Case 15
                        Return "The specified block is not available."
                    Case Else
                        Return "A noncompliant response error occurred in the ISO15693 response." & _
                            vbNewLine & "Internal error code = " & ErrorCode
                End Select
            End Get
        End Property

#End Region

    End Class

End Namespace
