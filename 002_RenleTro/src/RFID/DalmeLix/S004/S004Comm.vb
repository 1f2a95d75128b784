Imports RenleTro.Utility

Namespace RFID.DalmeLix.S004
    ''' <summary>
    ''' Provides communications with the S004 reader module
    ''' </summary>
    Public Class S004Comm

        ''' <summary>
        ''' Default bps rate of the S004 serial interface
        ''' </summary>
        Public Const DEFAULT_BAUD_RATE As Integer = 115200

#Region "Private elements"

        'Serial communications object
        Private RS232 As StxE2

        'Timeout for execution of the most recent command
        Private ResponseTimeout As Integer

        'Type of frame transmitted for S004 commands
        Private fType As StxE2Frame.StxE2FrameType

        'Holds the most recent execution time
        Private MostRecentExecutionTime As Long

        'last error code
        Private mLastStatusCode As Byte

        ''' <summary>
        ''' ReaderID is a value type, so CurrentReaderID is never Nothing itself. Assigning New
        ''' ReaderID clears both fields at once.
        ''' </summary>
        Private Structure ReaderID
            Public HFSerialNumber As String
            Public FirmwareVersion As String
        End Structure

        'Holds the most recent reader ID 
        Private CurrentReaderID As ReaderID

        'Specifies the current baud rate used for communication.
        Private SerialBaudRate As Integer

        'Holds the most recent tag type that was either detected or specified
        Private CurrentTagType As RFID.DalmeLix.S004.TagType

#End Region

        ''' <summary>
        ''' Creates a new S004 communications object
        ''' </summary>
        Public Sub New()
            'Initialize the communication object
            RS232 = New StxE2

            'Set default timeout
            ResponseTimeout = 1000
            fType = StxE2Frame.StxE2FrameType.STANDARD
            SerialBaudRate = DEFAULT_BAUD_RATE
        End Sub

        ''' <summary>
        ''' Connects to the S004 module using the specified serial port
        ''' </summary>
        ''' <param name="ComPort">A string that specifies the port to connect to; USB connections on
        ''' PCs can be specified by COM1 - COM255</param>
        Public Sub Connect(ByVal ComPort As String, Optional BaudRate As Integer = DEFAULT_BAUD_RATE)
            ' Always uses 8 data bits, no parity and one stop bit; only the baud rate can be
            ' chosen.
            RS232.ConnectSerial(ComPort, BaudRate, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
        End Sub

        ''' <summary>
        ''' Disconnects from the S004 module
        ''' </summary>
        Public Sub Disconnect()
            ' Switching RF off and closing the port are in separate Try blocks, so a failure to
            ' reach the reader still lets the port close.
            Try
                ' SendCommand throws on a closed port, so the RF command is attempted only while
                ' connected.
                If IsConnected() Then
                    'Be sure to shut off the RF field
                    TurnRFOff()
                End If
            Catch ex As Exception
                'do nothing
            End Try
            Try
                RS232.Disconnect()
            Catch ex As Exception
                'do nothing
            End Try
        End Sub

        ''' <summary>
        ''' Fills in the reader ID fields of the communications class
        ''' </summary>
        ''' <returns>True if the reader ID was retrieved, false otherwise</returns>
        Public Function UpdateReaderInfo() As Boolean

            Const S004_SERIAL_NUMBER_LENGTH As Integer = 7
            Const S004_FIRMWARE_VERSION_NUMBER_LENGTH = 9

            Dim Result As Boolean
            Dim Cmd As S004Command
            Dim Response As S004Response

            Result = False

            Cmd = New S004Command(CommandId.GetModuleID)
            Response = Nothing

            ' OrElse stops at the first failing test, so Response.Data is not touched when
            ' SendCommand fails and Response is Nothing.
            If (Not SendCommand(Cmd, Response)) OrElse (Response.Data Is Nothing) OrElse (Response.Data.Count <> 1) Then
                Exit Function
            End If

            ' Only a 9-byte identity is accepted. Bytes 0 and 1 become the version, for example 2
            ' and 5 give "2.5". Bytes 2 to 8 are the serial number read as ASCII. Any other length
            ' returns False and keeps the previous reader ID.
            If Response.Data(0).Length = S004_FIRMWARE_VERSION_NUMBER_LENGTH Then
                ' A fresh structure replaces both fields together, so a reading never mixes old
                ' and new values.
                CurrentReaderID = New ReaderID
                CurrentReaderID.FirmwareVersion = String.Format("{0}.{1}", Response.Data(0)(0), Response.Data(0)(1))
                CurrentReaderID.HFSerialNumber = System.Text.Encoding.ASCII.GetString(Response.Data(0), 2, S004_SERIAL_NUMBER_LENGTH)

                Result = True
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Instructs the reader to reset itself.
        ''' </summary>
        ''' <returns>True if the reader responded, false otherwise.</returns>
        Public Function ResetReader() As Boolean
            Dim Cmd As S004Command
            Dim Response As S004Response

            Cmd = New S004Command(CommandId.Reset)
            Response = Nothing

            ' True only when a non-error reply carries the matching frame ID.
            Return SendCommand(Cmd, Response)
        End Function

        ''' <summary>
        ''' Turns on the RF field of the S004.
        ''' </summary>
        ''' <returns>True if the reader responded, false otherwise.</returns>
        Public Function TurnRFOn() As Boolean
            Dim Cmd As S004Command
            Dim Response As S004Response

            Cmd = New S004Command(CommandId.TurnRFOn)
            Response = Nothing

            Return SendCommand(Cmd, Response)
        End Function

        ''' <summary>
        ''' Turns off the RF field of the S004.
        ''' </summary>
        Public Function TurnRFOff() As Boolean
            Dim Cmd As S004Command
            Dim Response As S004Response

            Cmd = New S004Command(CommandId.TurnRFOff)
            Response = Nothing

            Return SendCommand(Cmd, Response)
        End Function

        ''' <summary>
        ''' Uses the S004 to detect what type of tag is in the RF field.
        ''' </summary>
        ''' <param name="Mode">A DetectionMode specifying how the detection is to occur.</param>
        Public Function DetectChipType(ByVal Mode As DetectionMode, ByRef RFTagType As RFID.DalmeLix.S004.TagType) As Boolean
            Dim Result As Boolean
            Dim Cmd As S004Command
            Dim Response As S004Response

            Result = False

            Cmd = New S004Command(CommandId.AnalyzeTag)
            ' RFTagType is reset to NoTag next, so every exit before the reply is parsed reports
            ' NoTag.
            Response = Nothing

            'Initialize tag type
            RFTagType = TagType.NoTag

            'Set up the data portion of the command
            Dim bw As ByteWriter = New ByteWriter
            bw.write(Mode)
            Cmd.SetData(bw.Data)

            'Send the command
            If SendCommand(Cmd, Response) Then

                'Check for error
                If Response.isError Then
                    mLastStatusCode = Response.ErrId
                    Exit Function
                End If

                'The returned data should be one object
                If Response.Data Is Nothing OrElse Response.Data.Count <> 1 Then
                    Exit Function
                End If

                ' In TagOnly mode the data object must be exactly one byte. CType does not check
                ' the enum range, so an unknown byte passes through as an undefined TagType value.
                If Mode = DetectionMode.TagOnly Then
                    'In this mode just the tag type is returned
                    If Response.Data(0).Length <> 1 Then
                        Exit Function
                    Else
                        RFTagType = CType(Response.Data(0)(0), TagType)
                        Result = True
                    End If
                Else
                    'In both other modes tagtype is just the first element
                    If Response.Data(0).Length <= 1 Then
                        Exit Function
                    Else
                        RFTagType = CType(Response.Data(0)(0), TagType)
                        Select Case RFTagType
                            Case TagType.C270, TagType.ISO15693, TagType.UID, TagType.IPCISA, TagType.IPCISB, TagType.EPC
                                Result = True
                        End Select
                    End If
                End If

            End If

            Return Result
        End Function

#Region "ISO CMD Execute"

        ''' <summary>
        ''' Sends an ISO15693 command to the reader
        ''' </summary>
        ''' <remarks>
        ''' This method sends an ISO15693 command formatted by the caller to the 
        ''' reader module.
        ''' </remarks>
        Public Function ISOCmdExec(ByVal CommandFlags As S004ISO15693CommandFlags, _
                                ByVal ISOCmd As RFID.ISO15693.ISO15693Command, _
                                ByRef Response As RFID.ISO15693.ISO15693Response) As Boolean
            Dim Result As Boolean
            Dim Cmd As S004Command
            Dim S004Response As S004Response

            Result = False

            Cmd = New S004Command(CommandId.ExecuteISOCmd)
            S004Response = Nothing

            'Set up the data portion of the command
            Dim bw As ByteWriter = New ByteWriter
            ' The data order is reader flags, ISO flags, ISO command ID, then ISO request data.
            ' ISOInventory builds the same layout by hand.
            bw.Write(CommandFlags)
            bw.Write(ISOCmd.Flags)
            bw.Write(ISOCmd.CmdId)
            bw.Write(ISOCmd.Data)
            Cmd.SetData(bw.Data)

            'Send the command
            If SendCommand(Cmd, S004Response) Then

                ' Only a single data object is parsed. Anything else, including no data, leaves
                ' Response as the caller passed it and returns True only when no reply was awaited.
                If S004Response.Data IsNot Nothing AndAlso _
                    S004Response.Data.Count = 1 Then

                    'If the first byte of the data is zero then this is the flag of a successful ISO15693 response,
                    'otherwise it's unsuccessful
                    If S004Response.Data(0)(0) = 0 Then
                        ' Byte 0 is the ISO15693 status and is skipped. The rest, for example 5
                        ' bytes of a 6-byte object, goes to TryParse.
                        Response = RFID.ISO15693.ISO15693Response.TryParse(S004Response.Data(0), 1, S004Response.Data(0).Length - 1)
                        Result = True
                    Else
                        'set last status code to the 15693 status
                        mLastStatusCode = S004Response.Data(0)(0)
                    End If
                Else
                    'No S004 data to return is OK only when no reply was awaited
                    Result = (CommandFlags And S004ISO15693CommandFlags.WaitReply) = 0
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Runs an inventory request and returns a list of tags found.
        ''' </summary>
        Public Function ISOInventory(ByRef TagList As List(Of RFID.ISO15693.TagInfo)) As Boolean
            Dim Result As Boolean
            Dim ISOCmd As RFID.ISO15693.ISO15693Command
            Dim Cmd As S004Command
            Dim Response As S004Response

            'Set defaults
            Result = False

            'Set up inventory ISO command
            ISOCmd = New RFID.ISO15693.ISO15693Command( _
                            RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                            RFID.ISO15693.RequestFlags.HighBitRate Or _
                            RFID.ISO15693.RequestFlags.Inventory, _
                            RFID.ISO15693.CommandId.Inventory)
            ' TagList is replaced before sending, so on any failure the caller gets an empty list
            ' and never its old contents.
            TagList = New List(Of RFID.ISO15693.TagInfo)

            ' The inventory request carries a single zero byte as its ISO data.
            Dim bw As ByteWriter = New ByteWriter(True)
            bw.Write(CType(Nothing, Byte))
            ISOCmd.SetData(bw.Data)

            'Create ISO inventory command
            Cmd = New S004Command(CommandId.ExecuteISOCmd)
            Response = Nothing

            'Set up the data portion of the command
            bw = New ByteWriter
            ' This frame is built here instead of through ISOCmdExec. Each responding tag comes
            ' back as its own data object, and ISOCmdExec parses only a single one.
            bw.Write(S004ISO15693CommandFlags.WaitReply)
            bw.Write(ISOCmd.Flags)
            bw.Write(ISOCmd.CmdId)
            bw.Write(ISOCmd.Data)
            Cmd.SetData(bw.Data)

            'Send the command
            If SendCommand(Cmd, Response) Then
                If Response.isError Then
                    'No tags responded
                    mLastStatusCode = Response.ErrId
                ElseIf Response.Data IsNot Nothing AndAlso Response.Data.Count > 0 Then
                    ' Only the low four bits of the first byte decide success, so 0x10 is accepted
                    ' and 0x01 is skipped. An accepted object needs at least 11 bytes: status,
                    ' information flag, DSFID, then an 8-byte UID from offset 3. BitConverter
                    ' reads the UID in machine byte order, and a shorter object throws.
                    For Each RespObj As Byte() In Response.Data
                        'Is this a good tag response
                        If (RespObj(0) And &HF) = 0 Then
                            'Yes, this is a successful read
                            Dim info As ISO15693.TagInfo = New ISO15693.TagInfo
                            info.InformationFlag = RespObj(1)
                            info.DSFID = RespObj(2)
                            info.UID = BitConverter.ToUInt64(RespObj, 3)
                            TagList.Add(info)
                        Else
                            'Ignore unsuccessful response
                        End If
                    Next
                    ' True is returned once any data arrives, even if every response was skipped
                    ' and TagList is empty. An error reply or no data returns False.
                    Result = True
                End If
            End If
            Return Result
        End Function

        Public Function ISOInventory(ByRef TagList As List(Of UInt64)) As Boolean
            Dim Result As Boolean = False
            Dim UidList As List(Of ISO15693.TagInfo) = Nothing

            ' This overload returns False when no tag was found and then leaves TagList untouched.
            ' The overload above always hands back a new list.
            If ISOInventory(UidList) Then
                If UidList IsNot Nothing AndAlso UidList.Count > 0 Then
                    TagList = New List(Of UInt64)
                    For Each Info As RFID.ISO15693.TagInfo In UidList
                        TagList.Add(Info.UID)
                    Next
                    Result = True
                End If
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Get System Information command.
        ''' </summary>
        ''' <param name="ISOTagInfo">A list of TagInfo object that contain the information returned by 
        ''' the chip.</param>
        ''' <remarks>
        ''' This function corresponds to the ISO15693 Get System Information command described in the 
        ''' ISO15693 standard.
        ''' </remarks>
        Public Function ISOGetSystemInfo(ByRef ISOTagInfo As ISO15693.TagInfo) As Boolean
            Dim Result As Boolean
            Dim ISOCmd As RFID.ISO15693.ISO15693Command
            Dim Response As RFID.ISO15693.ISO15693Response

            'Set defaults
            Result = False

            'Setup the Get System Info command
            ISOCmd = New RFID.ISO15693.ISO15693Command( _
                            RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                            RFID.ISO15693.RequestFlags.HighBitRate, _
                            RFID.ISO15693.CommandId.GetSystemInformation)
            Response = Nothing

            'Wait for the reply
            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                If Response.IsError Then
                    'No tags responded
                    mLastStatusCode = Response.ErrId
                Else
                    ' ISOTagInfo is assigned only on success. On failure the caller's value is
                    ' kept.
                    ISOTagInfo = ISO15693.TagInfo.Parse(Response)
                    Result = True
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Get Multiple Block Security Status command.
        ''' </summary>
        ''' <param name="FirstBlockNumber">A Byte specifiying the first block number.</param>
        ''' <param name="NumberOfBlocks">A Byte specifying the number of blocks to return.</param>
        ''' <param name="BlockStatus">A Byte array defining which blocks are locked or unlocked (defined by the chip).</param>
        ''' <remarks>This function corresponds to the ISO15693 Get Multiple Block Security Status command described in the ISO15693 standard.</remarks>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal FirstBlockNumber As Byte, _
                                                               ByVal NumberOfBlocks As Byte, ByRef BlockStatus() As Byte) As Boolean
            ' The UID of 0 is never written because UseUid is False. Without the Addressed flag,
            ' any tag in the field may answer.
            Return ISOGetMultipleBlockSecurityStatus(0, FirstBlockNumber, NumberOfBlocks, BlockStatus, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Get Multiple Block Security Status command.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID of the tag.</param>
        ''' <param name="FirstBlockNumber">A Byte specifiying the first block number.</param>
        ''' <param name="NumberOfBlocks">A Byte specifying the number of blocks to return.</param>
        ''' <param name="BlockStatus">A Byte array defining which blocks are locked or unlocked (defined by the chip).</param>
        ''' <remarks>This function corresponds to the ISO15693 Get Multiple Block Security Status command described in the ISO15693 standard.</remarks>
        Public Function ISOGetMultipleBlockSecurityStatus(ByVal UID As UInt64, ByVal FirstBlockNumber As Byte, _
                                                               ByVal NumberOfBlocks As Byte, ByRef BlockStatus() As Byte) As Boolean
            Return ISOGetMultipleBlockSecurityStatus(UID, FirstBlockNumber, NumberOfBlocks, BlockStatus, True)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Get Multiple Block Security Status command.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID of the tag.</param>
        ''' <param name="FirstBlockNumber">A Byte specifiying the first block number.</param>
        ''' <param name="NumberOfBlocks">A Byte specifying the number of blocks to return.</param>
        ''' <param name="BlockStatus">A Byte array defining which blocks are locked or unlocked (defined by the chip).</param>
        ''' <param name="UseUid">A Boolean value specifying whether to use the UID to address the tag.</param>
        ''' <remarks>This function corresponds to the ISO15693 Get Multiple Block Security Status command described in the ISO15693 standard.</remarks>
        Private Function ISOGetMultipleBlockSecurityStatus(ByVal UID As UInt64, ByVal FirstBlockNumber As Byte, _
                                                               ByVal NumberOfBlocks As Byte, ByRef BlockStatus() As Byte, _
                                                               ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim ISOCmd As RFID.ISO15693.ISO15693Command
            Dim Response As RFID.ISO15693.ISO15693Response

            'Set defaults
            Result = False

            'Set up the Get Multiple Block Security Status command
            ISOCmd = New RFID.ISO15693.ISO15693Command( _
                                        RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                        RFID.ISO15693.RequestFlags.HighBitRate, _
                                        RFID.ISO15693.CommandId.GetMulBlkSecStatus)
            Response = Nothing

            ''''''''
            'Now validate parameters to the function
            ''''''''

            'Validate the number of blocks
            If NumberOfBlocks = 0 Then
                ' Zero is rejected because the count is sent as NumberOfBlocks - 1. For example, 4
                ' blocks go out as 3.
                Throw New ArgumentException("Must request at least one block", "NumberOfBlocks")
            End If

            'Validate the block numbers integrity
            If (FirstBlockNumber + NumberOfBlocks) > 255 Then
                Throw New ArgumentException("Requested block number range is too large", "FirstBlockNumber, NumberOfBlocks")
            End If

            'Initialize output
            BlockStatus = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                ' The UID precedes the block number in the request. The Addressed flag is set only
                ' together with it.
                bw.Write(UID)
                ISOCmd.Flags = ISOCmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            'Block number
            bw.Write(FirstBlockNumber)

            'Number of blocks (0 based index)
            bw.Write(CByte(NumberOfBlocks - 1))

            'Set up the ISO command data
            ISOCmd.SetData(bw.Data)

            'Send the command and wait for the reply
            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, ISOCmd, Response) Then
                If Response.IsError Then
                    'read was unsuccessful
                    mLastStatusCode = Response.ErrId
                Else
                    ' The reply must be exactly six bytes longer than the block count, and the
                    ' status bytes follow those six. For example, 4 blocks need a 10-byte reply
                    ' and bytes 6 to 9 are returned. Any other length returns False with
                    ' BlockStatus left Nothing.
                    If Response.Data.Length = NumberOfBlocks + 6 Then
                        ReDim BlockStatus(NumberOfBlocks - 1)
                        Array.Copy(Response.Data, 6, BlockStatus, 0, NumberOfBlocks)
                        Result = True
                    End If
                End If
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Lock Block command (on a tag in the 
        ''' RF field).
        ''' </summary>
        ''' <param name="UID">A ulong specifiying the UID (serial number) for
        ''' the tag to be locked</param>
        ''' <param name="BlockNumber">A byte specifiying the block number to lock.
        ''' The user should be sure the block specified can be and is supposed
        ''' to be locked when using this command; the command will lock the
        ''' block irreversibly if used incorrectly.</param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set
        ''' to inform the chip that it should save the block lock.</param>
        ''' <returns>True if the block was locked, false otherwise.</returns>
        Public Function ISOLockBlock(ByVal UID As UInt64, ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockBlock(UID, BlockNumber, WriteOptionFlag, True)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Lock Block command (on a tag in the 
        ''' RF field).
        ''' </summary>
        ''' <param name="BlockNumber">A byte specifiying the block number to lock.
        ''' The user should be sure the block specified can be and is supposed
        ''' to be locked when using this command; the command will lock the
        ''' block irreversibly if used incorrectly</param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set
        ''' to inform the chip that it should save the block lock.</param>
        ''' <returns>True if the block was locked, false otherwise.</returns>
        Public Function ISOLockBlock(ByVal BlockNumber As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockBlock(0, BlockNumber, WriteOptionFlag, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Lock Block command (on a tag in the 
        ''' RF field).
        ''' </summary>
        ''' <param name="UID">A ulong specifiying the UID (serial number) for
        ''' the tag to be locked</param>
        ''' <param name="BlockNumber">A byte specifiying the block number to lock.
        ''' The user should be sure the block specified can be and is supposed
        ''' to be locked when using this command; the command will lock the
        ''' block irreversibly if used incorrectly.</param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set
        ''' to inform the chip that it should save the block lock.</param>
        ''' <param name="UseUid">True to use the UID to address a tag in the field
        ''' (indicated as required by the chip) or false to exclude the UID from the request.</param>
        ''' <returns>True if the block was locked, false otherwise.</returns>
        Private Function ISOLockBlock(ByVal UID As UInt64, _
                                      ByVal BlockNumber As Byte, _
                                      ByVal WriteOptionFlag As Boolean, _
                                      ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            'Set up the Lock Block command
            S004Cmd = New RFID.ISO15693.ISO15693Command(ISO15693.RequestFlags.OneSubCarrier Or ISO15693.RequestFlags.HighBitRate, RFID.ISO15693.CommandId.LockBlock)
            S004Rsp = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            'Block number
            bw.Write(BlockNumber)

            'Add the data to the S004 command
            If WriteOptionFlag Then
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
                ' With the option flag set, one more byte follows the block number, so the request
                ' is one byte longer.
                bw.Write(CType(&H3F, Byte))
            End If

            S004Cmd.SetData(bw.Data)

            ' Write and lock commands add WriteRequest to WaitReply. Read commands send WaitReply
            ' alone.
            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or _
                       S004ISO15693CommandFlags.WriteRequest, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    mLastStatusCode = S004Rsp.ErrId
                Else
                    Result = True
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Read Single Block command on a tag in the field.
        ''' </summary>
        ''' <param name="BlockNumber">A byte specifiying the block number to read</param>
        ''' <param name="BlockData">A byte(BlockSize - 1) array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block. </param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Public Function ISOReadSingleBlock(ByVal BlockNumber As Byte, ByRef BlockData() As Byte, ByVal BlockSize As Byte) As Boolean
            Return ISOReadSingleBlock(0, BlockNumber, BlockData, BlockSize, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Read Single Block command on a tag in the field.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID (serial number) for
        ''' the tag to be read.</param>
        ''' <param name="BlockNumber">A byte specifiying the block number to read</param>
        ''' <param name="BlockData">A byte(BlockSize - 1) array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block. </param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Public Function ISOReadSingleBlock(ByVal UID As UInt64, _
                                          ByVal BlockNumber As Byte, _
                                          ByRef BlockData() As Byte, _
                                          ByVal BlockSize As Byte) As Boolean
            Return ISOReadSingleBlock(UID, BlockNumber, BlockData, BlockSize, True)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Read Single Block command on a tag in the field.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID (serial number) for
        ''' the tag to be read.</param>
        ''' <param name="BlockNumber">A byte specifiying the block number to read</param>
        ''' <param name="BlockData">A byte(BlockSize - 1) array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block. </param>
        ''' <param name="UseUid">A Boolean value specifying whether to use the UID to address the tag.</param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Private Function ISOReadSingleBlock(ByVal UID As UInt64, _
                                        ByVal BlockNumber As Byte, _
                                        ByRef BlockData() As Byte, _
                                        ByVal BlockSize As Byte, _
                                        ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            'Set up the Read Single Block command
            S004Cmd = New RFID.ISO15693.ISO15693Command( _
                                    RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                    RFID.ISO15693.RequestFlags.HighBitRate, _
                                    RFID.ISO15693.CommandId.Read)
            S004Rsp = Nothing

            'Initialize block data
            BlockData = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            'Block number
            bw.Write(BlockNumber)

            S004Cmd.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    mLastStatusCode = S004Rsp.ErrId
                ElseIf S004Rsp.Data IsNot Nothing Then
                    ' The reply must be exactly BlockSize bytes. Any other length returns False
                    ' with BlockData left Nothing.
                    If S004Rsp.Data.Length = BlockSize Then
                        ReDim BlockData(BlockSize - 1)
                        Array.Copy(S004Rsp.Data, 0, BlockData, 0, BlockSize)
                        ' Unlike ISOReadMultipleBlocks, the single block is returned in reverse of
                        ' the received order. For example, received bytes 01 02 03 04 become 04 03
                        ' 02 01 in BlockData.
                        Array.Reverse(BlockData)
                        Result = True
                    End If
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Read Multiple Blocks command on a tag in the field.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID (serial number) for
        ''' the tag to be read.</param>
        ''' <param name="FirstBlock">A byte specifiying the first block number to read</param>
        ''' <param name="NumBlocks">A byte specifying the number of blocks to read</param>
        ''' <param name="BlockData">A byte array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the size of a block (in bytes) </param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Public Function ISOReadMultipleBlocks(ByVal UID As UInt64, _
                                  ByVal FirstBlock As Byte, _
                                  ByVal NumBlocks As Byte, _
                                  ByRef BlockData() As Byte, _
                                  ByVal BlockSize As Byte) As Boolean
            Return ISOReadMultipleBlocks(UID, FirstBlock, NumBlocks, BlockData, BlockSize, True)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Read Multiple Blocks command on a tag in the field.
        ''' </summary>
        ''' <param name="FirstBlock">A byte specifiying the first block number to read</param>
        ''' <param name="NumBlocks">A byte specifying the number of blocks to read</param>
        ''' <param name="BlockData">A byte array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the size of a block (in bytes) </param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Public Function ISOReadMultipleBlocks(ByVal FirstBlock As Byte, _
                                  ByVal NumBlocks As Byte, _
                                  ByRef BlockData() As Byte, _
                                  ByVal BlockSize As Byte) As Boolean
            Return ISOReadMultipleBlocks(0, FirstBlock, NumBlocks, BlockData, BlockSize, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Read Multiple Blocks command on a tag in the field.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID (serial number) for
        ''' the tag to be read.</param>
        ''' <param name="FirstBlock">A byte specifiying the first block number to read</param>
        ''' <param name="NumBlocks">A byte specifying the number of blocks to read</param>
        ''' <param name="BlockData">A byte array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the size of a block (in bytes) </param>
        ''' <param name="UseUid">A Boolean value specifying whether to use the UID to address the tag.</param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Private Function ISOReadMultipleBlocks(ByVal UID As UInt64, _
                                      ByVal FirstBlock As Byte, _
                                      ByVal NumBlocks As Byte, _
                                      ByRef BlockData() As Byte, _
                                      ByVal BlockSize As Byte, _
                                      ByVal UseUid As Boolean) As Boolean
            Const S004_MAX_BUF_LEN As Integer = 72
            Dim Result As Boolean
            Dim MaxRequestBlocks As Integer
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            ' Integer division gives the most blocks per request. For example, 4-byte blocks allow
            ' 18 and 8-byte blocks allow 9. A BlockSize of zero throws DivideByZeroException.
            MaxRequestBlocks = S004_MAX_BUF_LEN \ BlockSize

            'Set up the ISO command
            S004Cmd = New RFID.ISO15693.ISO15693Command( _
                                    RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                    RFID.ISO15693.RequestFlags.HighBitRate, _
                                    RFID.ISO15693.CommandId.ReadMult)
            S004Rsp = Nothing

            'Validate the number of blocks
            If NumBlocks > MaxRequestBlocks Then
                ' This is thrown before anything is sent. A NumBlocks of zero passes this check,
                ' but converting NumBlocks - 1 to a Byte below then throws OverflowException.
                Throw New ArgumentOutOfRangeException( _
                    "NumBlocks", _
                    NumBlocks, _
                    "Requested block count exceeds number of blocks allowed for buffer size [" & MaxRequestBlocks & "]")
            End If

            'Initialize block data
            BlockData = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            'Block number
            bw.Write(FirstBlock)

            'Number of blocks (0 based index)
            bw.Write(CByte(NumBlocks - 1))

            'Set up the ISO command data
            S004Cmd.SetData(bw.Data)

            'Send the command and wait for the reply
            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    'read was unsuccessful
                    mLastStatusCode = S004Rsp.ErrId
                ElseIf S004Rsp.Data IsNot Nothing Then
                    ' NumBlocks is capped at 72 \ BlockSize, so the Byte product NumBlocks *
                    ' BlockSize stays within 72. For example, 9 blocks of 8 bytes must return
                    ' exactly 72 bytes. Any other length returns False with BlockData left
                    ' Nothing.
                    If S004Rsp.Data.Length = NumBlocks * BlockSize Then
                        ReDim BlockData((NumBlocks * BlockSize) - 1)
                        Array.Copy(S004Rsp.Data, 0, BlockData, 0, NumBlocks * BlockSize)
                        Result = True
                    End If
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Write to Single Block command to write data
        ''' to a tag in the field.
        ''' </summary>
        ''' <param name="UID">A ulong specifiying the UID (serial number) for
        ''' the tag to be written to.</param>
        ''' <param name="BlockNumber">A byte specifiying the block number to write</param>
        ''' <param name="BlockData">A byte array containing data to be written to the requested block number.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block.</param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set
        ''' to inform the chip that it should use more reliable timing in
        ''' transmitting its next response.</param>
        ''' <returns>True if the write succeeded, false otherwise.</returns>
        Public Function ISOWriteSingleBlock(ByVal UID As UInt64, ByVal BlockNumber As Byte, ByVal BlockData() As Byte, _
                            ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteSingleBlock(UID, BlockNumber, BlockData, BlockSize, WriteOptionFlag, True)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Write to Single Block command to write data
        ''' to a tag in the field.
        ''' </summary>
        ''' <param name="BlockNumber">A byte specifiying the block number to write </param>
        ''' <param name="BlockData">A byte array containing data to be written to the requested block number.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block. </param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set
        ''' to inform the chip that it should use more reliable timing in
        ''' transmitting its next response.</param>
        ''' <returns>True if the write succeeded, false otherwise.</returns>
        Public Function ISOWriteSingleBlock(ByVal BlockNumber As Byte, ByVal BlockData() As Byte, _
                            ByVal BlockSize As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteSingleBlock(0, BlockNumber, BlockData, BlockSize, WriteOptionFlag, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Write to Single Block command to write data
        ''' to a tag in the field.
        ''' </summary>
        ''' <param name="UID">A ulong specifiying the UID (serial number) for
        ''' the tag to be written to.</param>
        ''' <param name="BlockNumber">A byte specifiying the block number to write</param>
        ''' <param name="BlockData">A byte array containing data to be written to the requested block number.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block.</param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set
        ''' to inform the chip that it should use more reliable timing in
        ''' transmitting its next response.</param>
        ''' <param name="UseUid">True to use the UID to address a tag in the field
        ''' (indicated as required by the chip) or false to exclude the UID from the request.</param>
        ''' <returns>True if the write succeeded, false otherwise.</returns>
        Private Function ISOWriteSingleBlock(ByVal UID As UInt64, _
                                            ByVal BlockNumber As Byte, _
                                            ByVal BlockData() As Byte, _
                                            ByVal BlockSize As Byte, _
                                            ByVal WriteOptionFlag As Boolean, _
                                            ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            'Set up the Write to Single Block command
            S004Cmd = New RFID.ISO15693.ISO15693Command( _
                                    RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                    RFID.ISO15693.RequestFlags.HighBitRate, _
                                    RFID.ISO15693.CommandId.Write)
            ' BlockData is cut or zero-padded to exactly BlockSize bytes next. For example, 2
            ' bytes with a 4-byte block are sent as those 2 bytes plus two zeros. Only the local
            ' reference changes, because BlockData is passed ByVal.
            S004Rsp = Nothing

            'Resize the block data
            ReDim Preserve BlockData(BlockSize - 1)

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            'Block number
            bw.Write(BlockNumber)

            'Data
            bw.Write(BlockData)

            'Add the data to the S004 command
            If WriteOptionFlag Then
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
                ' The extra byte goes after the block data, so it is the last byte of the request.
                bw.Write(CType(&H3F, Byte))
            End If

            S004Cmd.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or _
                       S004ISO15693CommandFlags.WriteRequest, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    mLastStatusCode = S004Rsp.ErrId
                Else
                    Result = True
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Reads a range of blocks from a tag in the field, splitting the request
        ''' into as many Read Multiple Blocks commands as the reader buffer requires.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID (serial number) for
        ''' the tag to be read.</param>
        ''' <param name="StartBlock">A byte specifiying the first block number to read</param>
        ''' <param name="BlocksToRead">A byte specifying the number of blocks to read</param>
        ''' <param name="BlockData">A byte array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the size of a block (in bytes) </param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Public Function ISOReadTagBuffer(ByVal UID As UInt64, _
                                         ByVal StartBlock As Byte, _
                                         ByVal BlocksToRead As Byte, _
                                         ByRef BlockData() As Byte, _
                                         ByVal BlockSize As Byte) As Boolean
            Return ISOReadTagBuffer(UID, StartBlock, BlocksToRead, BlockData, BlockSize, True)
        End Function

        ''' <summary>
        ''' Reads a range of blocks from a tag in the field, splitting the request
        ''' into as many Read Multiple Blocks commands as the reader buffer requires.
        ''' </summary>
        ''' <param name="StartBlock">A byte specifiying the first block number to read</param>
        ''' <param name="BlocksToRead">A byte specifying the number of blocks to read</param>
        ''' <param name="BlockData">A byte array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the size of a block (in bytes) </param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Public Function ISOReadTagBuffer(ByVal StartBlock As Byte, _
                                         ByVal BlocksToRead As Byte, _
                                         ByRef BlockData() As Byte, _
                                         ByVal BlockSize As Byte) As Boolean
            Return ISOReadTagBuffer(0, StartBlock, BlocksToRead, BlockData, BlockSize, False)
        End Function

        ''' <summary>
        ''' Reads a range of blocks from a tag in the field, splitting the request
        ''' into as many Read Multiple Blocks commands as the reader buffer requires.
        ''' </summary>
        ''' <param name="UID">A UInt64 specifiying the UID (serial number) for
        ''' the tag to be read.</param>
        ''' <param name="StartBlock">A byte specifiying the first block number to read</param>
        ''' <param name="BlocksToRead">A byte specifying the number of blocks to read</param>
        ''' <param name="BlockData">A byte array that contains the read data if the read was successful; 
        ''' otherwise this will be Nothing.</param>
        ''' <param name="BlockSize">A byte specifying the size of a block (in bytes) </param>
        ''' <param name="UseUid">A Boolean value specifying whether to use the UID to address the tag.</param>
        ''' <returns>True if the read was successful, false otherwise.</returns>
        Private Function ISOReadTagBuffer(ByVal UID As UInt64, _
                                          ByVal StartBlock As Byte, _
                                          ByVal BlocksToRead As Byte, _
                                          ByRef BlockData() As Byte, _
                                          ByVal BlockSize As Byte, _
                                          ByVal UseUid As Boolean) As Boolean
            Const S004_MAX_BUF_LEN As Integer = 72
            Dim MaxRequestBlocks As Integer
            Dim Buffer() As Byte
            Dim LastBlock As Integer
            Dim BlocksThisRead As Integer
            Dim ReadData() As Byte

            'Initialize block data
            BlockData = Nothing

            ' Integer division gives the most blocks one read can return. For example, 4-byte
            ' blocks allow 18 per read and 8-byte blocks allow 9. A BlockSize of zero throws
            ' DivideByZeroException.
            MaxRequestBlocks = S004_MAX_BUF_LEN \ BlockSize

            ' CInt widens before multiplying, so the buffer size is not limited to a Byte. For
            ' example, 100 blocks of 4 bytes need 400 bytes. With BlocksToRead of zero the buffer
            ' is empty, the loop never runs, and True is returned with an empty array.
            ReDim Buffer(CInt(BlocksToRead) * BlockSize - 1)
            ' StartBlock + BlocksToRead is Byte arithmetic, so a sum above 255 throws
            ' OverflowException. For example, start 10 with 20 blocks gives LastBlock 29.
            LastBlock = StartBlock + BlocksToRead - 1

            'Read the blocks in chunks that fit the reader buffer
            For BlockNum As Integer = StartBlock To LastBlock Step MaxRequestBlocks
                ' Every read takes MaxRequestBlocks except a shorter last one. For example, 40
                ' blocks of 4 bytes from block 0 are read as 0 to 17, 18 to 35, then 36 to 39.
                BlocksThisRead = MaxRequestBlocks
                If BlockNum + MaxRequestBlocks - 1 > LastBlock Then
                    BlocksThisRead = LastBlock - BlockNum + 1
                End If

                ReDim ReadData(BlocksThisRead * BlockSize - 1)

                ' A failed chunk returns False at once. BlockData stays Nothing, and blocks
                ' already read are discarded. BlockNum never passes LastBlock, so CByte fits.
                If Not ISOReadMultipleBlocks(UID, CByte(BlockNum), CByte(BlocksThisRead), ReadData, BlockSize, UseUid) Then
                    Return False
                End If

                ' Each chunk lands at its place in the full buffer. For example, with 4-byte
                ' blocks read from block 0, the chunk starting at block 18 goes to offset 72.
                Dim Offset As Integer = (BlockNum - StartBlock) * BlockSize
                ' ReadData.Length equals BlocksThisRead * BlockSize, because ISOReadMultipleBlocks
                ' returns True only for a reply of exactly that length.
                Array.Copy(ReadData, 0, Buffer, Offset, ReadData.Length)
            Next

            BlockData = Buffer
            Return True
        End Function

        ''' <summary>
        ''' Writes a range of blocks to a tag in the field, one block at a time.
        ''' </summary>
        ''' <param name="StartBlock">A byte specifiying the first block number to write</param>
        ''' <param name="BlocksToWrite">The number of blocks to write</param>
        ''' <param name="BlockData">A byte array containing the data to be written.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block.</param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set.</param>
        ''' <returns>True if all blocks were written, false otherwise.</returns>
        Public Function ISOWriteTagBuffer(ByVal StartBlock As Byte, _
                                          ByVal BlocksToWrite As Integer, _
                                          ByVal BlockData() As Byte, _
                                          ByVal BlockSize As Byte, _
                                          ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteTagBuffer(0, StartBlock, BlocksToWrite, BlockData, BlockSize, WriteOptionFlag, False)
        End Function

        ''' <summary>
        ''' Writes a range of blocks to a tag in the field, one block at a time.
        ''' </summary>
        ''' <param name="UID">A ulong specifiying the UID (serial number) for
        ''' the tag to be written to.</param>
        ''' <param name="StartBlock">A byte specifiying the first block number to write</param>
        ''' <param name="BlocksToWrite">The number of blocks to write</param>
        ''' <param name="BlockData">A byte array containing the data to be written.</param>
        ''' <param name="BlockSize">A byte specifying the number of bytes in a block.</param>
        ''' <param name="WriteOptionFlag">True if the Write Option Flag (bit 6) is to be set.</param>
        ''' <returns>True if all blocks were written, false otherwise.</returns>
        Public Function ISOWriteTagBuffer(ByVal UID As UInt64, _
                                          ByVal StartBlock As Byte, _
                                          ByVal BlocksToWrite As Integer, _
                                          ByVal BlockData() As Byte, _
                                          ByVal BlockSize As Byte, _
                                          ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteTagBuffer(UID, StartBlock, BlocksToWrite, BlockData, BlockSize, WriteOptionFlag, True)
        End Function

        Private Function ISOWriteTagBuffer(ByVal UID As UInt64, _
                                           ByVal StartBlock As Byte, _
                                           ByVal BlocksToWrite As Integer, _
                                           ByVal BlockData() As Byte, _
                                           ByVal BlockSize As Byte, _
                                           ByVal WriteOptionFlag As Boolean, _
                                           ByVal UseUid As Boolean) As Boolean
            Dim Offset As Integer = 0
            ' BlockData is resized next to a whole number of blocks. Short data is padded with
            ' zero bytes, and bytes past the last block are dropped. For example, 10 bytes for 3
            ' blocks of 4 become 12 bytes ending in two zeros. Only the local reference changes,
            ' because BlockData is passed ByVal. A BlocksToWrite of zero leaves an empty array, so
            ' the first copy below throws when BlockSize is above zero.
            Dim BlockBuffer(BlockSize - 1) As Byte

            'Resize the data to a whole number of blocks
            ReDim Preserve BlockData(BlocksToWrite * BlockSize - 1)

            ' The range bound allows one block more than BlocksToWrite. The loop actually ends at
            ' the Offset check below, once BlocksToWrite blocks have been written.
            For BlockNum As Integer = StartBlock To StartBlock + BlocksToWrite
                Array.Copy(BlockData, Offset, BlockBuffer, 0, BlockSize)
                Offset += BlockSize

                ' Writing stops at the first block that fails. Blocks already written stay on the
                ' tag, and the False result does not say how many succeeded.
                If Not ISOWriteSingleBlock(UID, CByte(BlockNum), BlockBuffer, BlockSize, WriteOptionFlag, UseUid) Then
                    Return False
                End If

                ' Stops after the last requested block. For example, 3 blocks of 4 bytes end after
                ' the third write, when Offset reaches 12.
                If Offset >= BlocksToWrite * BlockSize Then
                    Exit For
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Write DSFID command on a tag in the field.
        ''' </summary>
        Public Function ISOWriteDSFID(ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteDSFID(0, DSFID, WriteOptionFlag, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Write DSFID command on a tag in the field.
        ''' </summary>
        Public Function ISOWriteDSFID(ByVal UID As UInt64, ByVal DSFID As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteDSFID(UID, DSFID, WriteOptionFlag, True)
        End Function

        Private Function ISOWriteDSFID(ByVal UID As UInt64, _
                                       ByVal DSFID As Byte, _
                                       ByVal WriteOptionFlag As Boolean, _
                                       ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            'Set up the Write DSFID command
            S004Cmd = New RFID.ISO15693.ISO15693Command( _
                                    RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                    RFID.ISO15693.RequestFlags.HighBitRate, _
                                    RFID.ISO15693.CommandId.WriteDSFID)
            S004Rsp = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            bw.Write(DSFID)

            If WriteOptionFlag Then
                ' The extra byte follows the DSFID value in the request.
                bw.Write(CType(&H3F, Byte))
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            S004Cmd.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or _
                       S004ISO15693CommandFlags.WriteRequest, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    mLastStatusCode = S004Rsp.ErrId
                Else
                    Result = True
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Lock DSFID command on a tag in the field.
        ''' </summary>
        Public Function ISOLockDSFID(ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockDSFID(0, WriteOptionFlag, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Lock DSFID command on a tag in the field.
        ''' </summary>
        Public Function ISOLockDSFID(ByVal UID As UInt64, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockDSFID(UID, WriteOptionFlag, True)
        End Function

        Private Function ISOLockDSFID(ByVal UID As UInt64, _
                                      ByVal WriteOptionFlag As Boolean, _
                                      ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            'Set up the Lock DSFID command
            S004Cmd = New RFID.ISO15693.ISO15693Command( _
                                    RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                    RFID.ISO15693.RequestFlags.HighBitRate, _
                                    RFID.ISO15693.CommandId.LockDSFID)
            S004Rsp = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            ' With no UID and no option flag, this request carries no data at all.
            If WriteOptionFlag Then
                bw.Write(CType(&H3F, Byte))
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            S004Cmd.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or _
                       S004ISO15693CommandFlags.WriteRequest, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    mLastStatusCode = S004Rsp.ErrId
                Else
                    Result = True
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Write AFI command on a tag in the field.
        ''' </summary>
        Public Function ISOWriteAFI(ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteAFI(0, AFI, WriteOptionFlag, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Write AFI command on a tag in the field.
        ''' </summary>
        Public Function ISOWriteAFI(ByVal UID As UInt64, ByVal AFI As Byte, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOWriteAFI(UID, AFI, WriteOptionFlag, True)
        End Function

        Private Function ISOWriteAFI(ByVal UID As UInt64, _
                                     ByVal AFI As Byte, _
                                     ByVal WriteOptionFlag As Boolean, _
                                     ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            'Set up the Write AFI command
            S004Cmd = New RFID.ISO15693.ISO15693Command( _
                                    RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                    RFID.ISO15693.RequestFlags.HighBitRate, _
                                    RFID.ISO15693.CommandId.WriteAFI)
            S004Rsp = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            bw.Write(AFI)

            If WriteOptionFlag Then
                ' The extra byte follows the AFI value in the request.
                bw.Write(CType(&H3F, Byte))
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            S004Cmd.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or _
                       S004ISO15693CommandFlags.WriteRequest, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    mLastStatusCode = S004Rsp.ErrId
                Else
                    Result = True
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Lock AFI command on a tag in the field.
        ''' </summary>
        Public Function ISOLockAFI(ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockAFI(0, WriteOptionFlag, False)
        End Function

        ''' <summary>
        ''' Executes the ISO15693 Lock AFI command on a tag in the field.
        ''' </summary>
        Public Function ISOLockAFI(ByVal UID As UInt64, ByVal WriteOptionFlag As Boolean) As Boolean
            Return ISOLockAFI(UID, WriteOptionFlag, True)
        End Function

        Private Function ISOLockAFI(ByVal UID As UInt64, _
                                    ByVal WriteOptionFlag As Boolean, _
                                    ByVal UseUid As Boolean) As Boolean
            Dim Result As Boolean
            Dim S004Cmd As RFID.ISO15693.ISO15693Command
            Dim S004Rsp As RFID.ISO15693.ISO15693Response

            Result = False

            'Set up the Lock AFI command
            S004Cmd = New RFID.ISO15693.ISO15693Command( _
                                    RFID.ISO15693.RequestFlags.OneSubCarrier Or _
                                    RFID.ISO15693.RequestFlags.HighBitRate, _
                                    RFID.ISO15693.CommandId.LockAFI)
            S004Rsp = Nothing

            Dim bw As ByteWriter = New ByteWriter(True)

            'Add the UID if applicable
            If UseUid Then
                bw.Write(UID)
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.Addressed
            End If

            ' With no UID and no option flag, this request carries no data at all.
            If WriteOptionFlag Then
                bw.Write(CType(&H3F, Byte))
                S004Cmd.Flags = S004Cmd.Flags Or ISO15693.RequestFlags.OptionFlagSet
            End If

            S004Cmd.SetData(bw.Data)

            If ISOCmdExec(S004ISO15693CommandFlags.WaitReply Or _
                       S004ISO15693CommandFlags.WriteRequest, S004Cmd, S004Rsp) Then
                If S004Rsp.IsError Then
                    mLastStatusCode = S004Rsp.ErrId
                Else
                    Result = True
                End If
            End If

            Return Result
        End Function

#End Region

#Region "Private methods and functions"

        ''' <summary>
        ''' Sends a command to the S004 and returns the response.
        ''' </summary>
        ''' <param name="Command">A S004Command object.</param>
        ''' <param name="Response">A S004Response object.</param>
        ''' <returns>True if a response was received, false otherwise.  Note that even a true return value does not mean the command executed successfully.</returns>
        Private Function SendCommand(ByVal Command As S004Command, ByRef Response As S004Response) As Boolean
            ' This is thrown outside the Try below, so it is the one exception every command
            ' method passes on to its caller.
            If Not RS232.IsConnected Then
                Throw New InvalidOperationException("Port is not open")
            End If

            Dim Result As Boolean
            Result = False
            ' Cleared first, so a failed transmit leaves the caller with Nothing rather than an
            ' earlier response.
            Response = Nothing

            'Send the command
            Try
                ' The measured time spans tracing, transmission and the wait for the reply.
                Dim watch As Stopwatch = Stopwatch.StartNew()
                TraceCommand("Command:", Command)

                If RS232.TxCommand(Command) Then

                    'Wait for a response
                    Response = S004Response.FromFrame(RS232.RxResponse(Me.ResponseTimeout))
                    If Response IsNot Nothing Then
                        TraceCommand("Response:", Response)

                        'Is this an error response
                        If Response.isError Then
                            'If so store the status code
                            Me.mLastStatusCode = Response.ErrId
                        Else
                            'Compare the frame ID of the command with the ID 
                            'in this response
                            If Response.ErrId = Command.FrameId Then
                                'the frame ID agrees, idicate success
                                Me.mLastStatusCode = 0
                                ' Only a non-error reply whose ErrId field echoes the command's
                                ' FrameId counts as success. A reply for another frame records
                                ' status 8 and returns False.
                                Result = True
                            Else
                                'The frame ID doesn't match 
                                Me.mLastStatusCode = 8
                            End If
                        End If
                    Else
                        ' Status 1 is recorded when no response object is produced from the reply.
                        Me.mLastStatusCode = 1
                    End If
                Else
                    ' Status 2 is recorded when the transmit itself fails.
                    Me.mLastStatusCode = 2
                End If

                ' The time is recorded only when no exception occurs. Otherwise
                ' MostRecentExecutionTime keeps its previous value.
                watch.Stop()
                MostRecentExecutionTime = watch.ElapsedMilliseconds

            Catch ex As Exception

            End Try

            ' Any exception from the port or from parsing is swallowed and surfaces only as False.
            ' LastStatusCode then keeps whatever was last set.
            Return Result
        End Function

        Private Shared Sub TraceCommand(msg As String, c As StxE2Frame)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets whether the module is connected to the RS-232 port
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return RS232.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' Gets the last status code received in response to a command
        ''' </summary>
        Public ReadOnly Property LastStatusCode As Byte
            Get
                Return mLastStatusCode
            End Get
        End Property

        ''' <summary>
        ''' Gets the last status code as a string
        ''' </summary>
        Public ReadOnly Property LastStatusMessage As String
            Get
                ' The text comes from the same byte as LastStatusCode, including the codes 1, 2
                ' and 8 set in SendCommand.
                Return S004Support.ErrorIdToString(mLastStatusCode)
            End Get
        End Property

        ''' <summary>
        ''' Gets the firmware version of the S004
        ''' </summary>
        Public ReadOnly Property FirmWareVersion() As String
            Get
                ' This is Nothing until UpdateReaderInfo succeeds. After that it keeps the last
                ' value read, even after Disconnect.
                Return CurrentReaderID.FirmwareVersion
            End Get
        End Property

        ''' <summary>
        ''' Gets the HF serial number of the S004, if available
        ''' </summary>
        Public ReadOnly Property ReaderIdentification() As String
            Get
                ' While connected, this returns the serial number cached by the last successful
                ' UpdateReaderInfo, or Nothing if none has succeeded.
                If Not IsConnected() Then
                    Return ""
                Else
                    Return CurrentReaderID.HFSerialNumber
                End If
            End Get
        End Property

#End Region

    End Class


End Namespace
