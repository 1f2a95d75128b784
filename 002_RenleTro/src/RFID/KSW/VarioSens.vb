' Builds the data frames for a set of custom ISO 15693 commands and decodes the tag's answers to
' them. Every Build function creates an ISO15693Command with AddressAndSelect flags and sets CmdId
' from CommandId. It then writes ICMFGCode, optionally a UID (which also adds the Addressed flag),
' and then the command's arguments. A command from a Build function pairs with the Parse function
' of the same name, which returns a Boolean and reports the response's error byte through an
' optional ByRef argument. Fixed-length payloads are handed to the nested LogState, TimerState and
' TagState classes, which unpack bit ranges of 32-bit words through BitSet; LogState also turns
' raw readings into temperatures and voltages using its calibration fields.
#Region "Imports"

Imports RenleTro.RFID.ISO15693
Imports RenleTro.Utility

#End Region

Namespace RFID.KSW

    ''' <summary>
    ''' Holds the command codes, builders, response parsers and payload decoders. The builders and
    ''' parsers are Shared, while ErrorIdToString and CommandIdToString are instance members and
    ''' need a VarioSens instance.
    ''' </summary>
    Public Class VarioSens

#Region "Enumerations"

        ''' <summary>
        ''' Each builder below assigns exactly one of these to CmdId, and CommandIdToString has a
        ''' case for every member.
        ''' </summary>
        Public Enum CommandId As Byte
            Init = &HB0         'Initialize the Tag
            SetLogMode = &HB1   'Set LogMode
            SetLogTimer = &HB2  'Set default LogTimer
            SetCustom = &HB3    'Set GPIO direction
            StartLog = &HB4     'Start Data Logging
            GetLogState = &HB5  'Get Log State
            SetPassive = &HB6   'Set GPIO output state
            GetTimerState = &HB7 'Get Log Timer state
            GetState = &HB8     'Get global State
            GetOneBlock = &HB9  'Get one Block
            TimerSync = &HBA    'Sync on timer value
            GetVoltage = &HBB   'Get voltage
            SetCal = &HBC       'Set Cal indexes
            VerifyPWD = &HBD    'Verify password
            SetPWD = &HBE       'Modify one password

        End Enum
        ''' <summary>
        ''' Error bytes a response may carry in ErrId. Zero has no member here but is still
        ''' recognised by ErrorIdToString.
        ''' </summary>
        Public Enum ErrorId As Byte
            WrongPassword = &HA0
            BlockWriteProtected = &HA1
            KSWVarioSensIsRunning = &HA2
            BlocksUnaccesible = &HA3
        End Enum
        ''' <summary>
        ''' Chooses which of the three passwords a VerifyPWD or SetPWD request addresses. It is
        ''' written as a single byte ahead of the 32-bit password value.
        ''' </summary>
        Public Enum KSWPassword As Byte
            Level1 = 1
            Level2 = 2
            Level3 = 3
        End Enum

        ''' <summary>
        ''' Written as the first data byte of every request built below, before the optional UID and
        ''' any arguments.
        ''' </summary>
        Public Const ICMFGCode As Byte = &H17

#End Region

#Region "Conversion Functions"

        ''' <summary>
        ''' Maps an error byte to display text. Case 0 catches the value that has no enum name, and
        ''' anything else unmatched is shown in hex without leading zeros; for example, 5 gives
        ''' "Unknown 0x5".
        ''' </summary>
        Public Function ErrorIdToString(ErrId As ErrorId) As String

            Select Case ErrId

                Case ErrorId.BlockWriteProtected
                    Return "Block Write Protected"
                Case ErrorId.BlocksUnaccesible
                    Return "Customer Blocks Unaccessible"
                Case ErrorId.KSWVarioSensIsRunning
                    Return "Logging Mode is Running"
                Case ErrorId.WrongPassword
                    Return "Wrong Password"
                Case 0
                    Return "No Error"
                Case Else
                    Return "Unknown 0x" & Hex(CByte(ErrId))

            End Select
        End Function
        ''' <summary>
        ''' Unknown codes are shown in decimal, unlike ErrorIdToString; for example, 200 gives
        ''' "Unknown 200".
        ''' </summary>
        Public Function CommandIdToString(CmdId As CommandId) As String

            Select Case CmdId

                Case CommandId.GetOneBlock
                    Return "Get One Block"
                Case CommandId.GetState
                    Return "Get State"
                Case CommandId.GetVoltage
                    Return "Get Voltage"
                Case CommandId.Init
                    Return "Initialize"
                Case CommandId.SetCal
                    Return "Set Calibrations Index"
                Case CommandId.SetCustom
                    Return "Set Custom (GPIO Direction)"
                Case CommandId.SetLogMode
                    Return "Set Log Mode"
                Case CommandId.SetLogTimer
                    Return "Set Log Timer"
                Case CommandId.SetPassive
                    Return "Set Passive (GPIO Output State)"
                Case CommandId.SetPWD
                    Return "Modify Password"
                Case CommandId.StartLog
                    Return "Start Log"
                Case CommandId.GetLogState
                    Return "Get Log State"
                Case CommandId.GetTimerState
                    Return "Get Timer State"
                Case CommandId.TimerSync
                    Return "Timer Sync"
                Case CommandId.VerifyPWD
                    Return "Verify Password"
                Case Else
                    Return "Unknown " & CByte(CmdId)

            End Select


        End Function

#End Region

#Region "Set Commands"

        ''' <summary>
        ''' Addressed form: the UID is written into the data and the Addressed flag is added.
        ''' </summary>
        Public Shared Function BuildInit(UID As UInt64, NumberCustomerBlocks As Byte) As ISO15693Command

            Return pBuildInit(UID, NumberCustomerBlocks, True)

        End Function
        ''' <summary>
        ''' Unaddressed form: the 0 passed as UID is never written, because WithUID is False.
        ''' </summary>
        Public Shared Function BuildInit(NumberCustomerBlocks As Byte) As ISO15693Command

            Return pBuildInit(0, NumberCustomerBlocks, False)

        End Function
        ''' <summary>
        ''' Shared shape of every builder: create the command, set CmdId, then write the code byte,
        ''' the optional UID and the arguments in that fixed order before copying the bytes into the
        ''' command.
        ''' </summary>
        Private Shared Function pBuildInit(UID As UInt64, NumberCustomerBlocks As Byte, WithUID As Boolean) As ISO15693Command

            ' The flags start as AddressAndSelect. Only the UID branch below changes them.
            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.Init

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            ' In a single-line If, every colon-separated statement belongs to Then, so the
            ' Addressed flag is ORed in only together with the UID. Turning this into a block If
            ' must keep both statements inside it.
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            ' The block count comes after the UID. The data is therefore code, optional UID,
            ' count.
            msg.Write(NumberCustomerBlocks)

            ' SetData receives what the writer has collected so far, so any Write after this line
            ' would not reach the command.
            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildSetLogMode(UID As UInt64, ModeField As BitSet) As ISO15693Command

            Return pBuildSetLogMode(UID, ModeField, True)

        End Function
        Public Shared Function BuildSetLogMode(ModeField As BitSet) As ISO15693Command

            Return pBuildSetLogMode(0, ModeField, False)

        End Function
        ''' <summary>
        ''' Rejects a BitSet of any size other than 32 bits before a command object is created, so a
        ''' wrong size never produces a partial frame.
        ''' </summary>
        Private Shared Function pBuildSetLogMode(UID As UInt64, ModeField As BitSet, WithUID As Boolean) As ISO15693Command

            If ModeField.Size <> 32 Then Throw New ArgumentException("SetLogMode: Wrong BitSet size (32 required)", "Mode")

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.SetLogMode

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            ' The 32-bit set's GetBytes supplies the argument bytes. Their order is decided by
            ' BitSet, not by the writer.
            msg.Write(ModeField.GetBytes)

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildSetLogTimer(UID As UInt64, TimerField As BitSet) As ISO15693Command

            Return pBuildSetLogTimer(UID, TimerField, True)

        End Function
        Public Shared Function BuildSetLogTimer(TimerField As BitSet) As ISO15693Command

            Return pBuildSetLogTimer(0, TimerField, False)

        End Function
        ''' <summary>
        ''' Same layout as SetLogMode: a 32-bit field after the code and optional UID is the only
        ''' argument.
        ''' </summary>
        Private Shared Function pBuildSetLogTimer(UID As UInt64, TimerField As BitSet, WithUID As Boolean) As ISO15693Command

            If TimerField.Size <> 32 Then Throw New ArgumentException("SetLogTimer: Wrong BitSet size (32 required)", "Timer")

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.SetLogTimer

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            msg.Write(TimerField.GetBytes)

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildStartLog(UID As UInt64, UTCTime As BitSet) As ISO15693Command

            Return pBuildStartLog(UID, UTCTime, True)

        End Function
        Public Shared Function BuildStartLog(UTCTime As BitSet) As ISO15693Command

            Return pBuildStartLog(0, UTCTime, False)

        End Function
        ''' <summary>
        ''' Same 32-bit argument check and layout as SetLogMode and SetLogTimer, with the StartLog
        ''' code.
        ''' </summary>
        Private Shared Function pBuildStartLog(UID As UInt64, UTCTime As BitSet, WithUID As Boolean) As ISO15693Command

            If UTCTime.Size <> 32 Then Throw New ArgumentException("StartLog: Wrong BitSet size (32 required)", "UTCTime")

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.StartLog

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            msg.Write(UTCTime.GetBytes)

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildGetLogState(UID As UInt64) As ISO15693Command

            Return pBuildGetLogState(UID, True)

        End Function
        Public Shared Function BuildGetLogState() As ISO15693Command

            Return pBuildGetLogState(0, False)

        End Function
        ''' <summary>
        ''' Carries no arguments, so the data is just the code byte and the optional UID.
        ''' GetTimerState, GetState, TimerSync, GetVoltage and SetPassive build the same shape.
        ''' </summary>
        Private Shared Function pBuildGetLogState(UID As UInt64, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.GetLogState

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildSetPassive(UID As UInt64) As ISO15693Command

            Return BuildSetPassive(UID, True)

        End Function
        Public Shared Function BuildSetPassive() As ISO15693Command

            Return BuildSetPassive(0, False)

        End Function
        ''' <summary>
        ''' Public, unlike the p-prefixed helpers, so callers can pass WithUID themselves. With
        ''' False, the UID argument is ignored and the Addressed flag stays off.
        ''' </summary>
        Public Shared Function BuildSetPassive(UID As UInt64, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.SetPassive

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildGetTimerState(UID As UInt64) As ISO15693Command

            Return pBuildGetTimerState(UID, True)

        End Function
        Public Shared Function BuildGetTimerState() As ISO15693Command

            Return pBuildGetTimerState(0, False)

        End Function
        Private Shared Function pBuildGetTimerState(UID As UInt64, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.GetTimerState

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildGetState(UID As UInt64) As ISO15693Command

            Return BuildGetState(UID, True)

        End Function
        Public Shared Function BuildGetState() As ISO15693Command

            Return BuildGetState(0, False)

        End Function
        ''' <summary>
        ''' Also public with an explicit WithUID. Passing False ignores the UID exactly as the
        ''' parameterless overload does.
        ''' </summary>
        Public Shared Function BuildGetState(UID As UInt64, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.GetState

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildGetOneBlock(UID As UInt64, BlockNumber As Byte) As ISO15693Command

            Return pBuildGetOneBlock(UID, BlockNumber, True)

        End Function
        Public Shared Function BuildGetOneBlock(BlockNumber As Byte) As ISO15693Command

            Return pBuildGetOneBlock(0, BlockNumber, False)

        End Function
        Private Shared Function pBuildGetOneBlock(UID As UInt64, BlockNumber As Byte, WithUID As Boolean) As ISO15693Command

            ' Block numbers 0 through 15 pass. Anything above 15 throws before any command is
            ' built.
            If BlockNumber > 15 Then Throw New ArgumentOutOfRangeException("BlockNumber", BlockNumber, "GetOneBlock: Block Number is Out Of Range (0-15)")

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.GetOneBlock

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            ' The block number is the last data byte, after the code and optional UID.
            msg.Write(BlockNumber)

            tCmd.SetData(msg.Data)

            Return tCmd


        End Function
        Public Shared Function BuildTimerSync(UID As UInt64) As ISO15693Command

            Return pBuildTimerSync(UID, True)

        End Function
        Public Shared Function BuildTimerSync() As ISO15693Command

            Return pBuildTimerSync(0, False)

        End Function
        Private Shared Function pBuildTimerSync(UID As UInt64, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.TimerSync

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildGetVoltage(UID As UInt64) As ISO15693Command

            Return pBuildGetVoltage(UID, True)

        End Function
        Public Shared Function BuildGetVoltage() As ISO15693Command

            Return pBuildGetVoltage(0, False)

        End Function
        Private Shared Function pBuildGetVoltage(UID As UInt64, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.GetVoltage

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildVerifyPassword(UID As UInt64, PasswordNumber As KSWPassword, Password As UInt32) As ISO15693Command

            Return pBuildVerifyPassword(UID, PasswordNumber, Password, True)

        End Function
        Public Shared Function BuildVerifyPassword(PasswordNumber As KSWPassword, Password As UInt32) As ISO15693Command

            Return pBuildVerifyPassword(0, PasswordNumber, Password, False)

        End Function
        ''' <summary>
        ''' Data order: code, optional UID, password number as one byte, then the 32-bit password.
        ''' </summary>
        Private Shared Function pBuildVerifyPassword(UID As UInt64, PasswordNumber As KSWPassword, Password As UInt32, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.VerifyPWD

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            msg.Write(CByte(PasswordNumber))
            msg.Write(Password)

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function
        Public Shared Function BuildSetPassword(UID As UInt64, PasswordNumber As KSWPassword, Password As UInt32) As ISO15693Command

            Return pBuildSetPassword(UID, PasswordNumber, Password, True)

        End Function
        Public Shared Function BuildSetPassword(PasswordNumber As KSWPassword, Password As UInt32) As ISO15693Command

            Return pBuildSetPassword(0, PasswordNumber, Password, False)

        End Function
        ''' <summary>
        ''' Same layout as VerifyPassword; only CmdId differs.
        ''' </summary>
        Private Shared Function pBuildSetPassword(UID As UInt64, PasswordNumber As KSWPassword, Password As UInt32, WithUID As Boolean) As ISO15693Command

            Dim tCmd As New ISO15693Command(RequestFlags.AddressAndSelect)

            tCmd.CmdId = CommandId.SetPWD

            Dim msg As New ByteWriter(True)

            msg.Write(ICMFGCode)
            If WithUID Then msg.Write(UID) : tCmd.Flags = tCmd.Flags Or RequestFlags.Addressed

            msg.Write(CByte(PasswordNumber))
            msg.Write(Password)

            tCmd.SetData(msg.Data)

            Return tCmd

        End Function

#End Region

#Region "Parse Responses"

        ''' <summary>
        ''' ErrorCode is Optional ByRef. When the caller omits it, the error byte goes to a
        ''' temporary and is lost, leaving only the Boolean.
        ''' </summary>
        Public Shared Function ParseVerifyPassword(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        Public Shared Function ParseSetPassword(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        Public Shared Function ParseInit(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        Public Shared Function ParseSetLogMode(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        Public Shared Function ParseSetLogTimer(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        Public Shared Function ParseStartLog(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        ''' <summary>
        ''' Returns True only for a non-error response with exactly 32 data bytes. A non-error
        ''' response of any other length also returns False, but leaves ErrorCode and TagLogState
        ''' untouched, so a False result with ErrorCode unchanged from the value passed in means a
        ''' length mismatch.
        ''' </summary>
        Public Shared Function ParseGetLogState(Rsp As ISO15693Response, ByRef TagLogState As LogState, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Dim Rslt As Boolean = False

            If Not Rsp.IsError Then

                If Rsp.DataLength = 32 Then

                    Dim tmpBytes(31) As Byte
                    ' Copies exactly 32 bytes into a fresh array, the only length the LogState
                    ' byte-array constructor accepts.
                    Array.Copy(Rsp.Data, 0, tmpBytes, 0, 32)

                    TagLogState = New LogState(tmpBytes)

                    Rslt = True

                End If

            Else

                ErrorCode = Rsp.ErrId

            End If

            Return Rslt

        End Function
        ''' <summary>
        ''' On success, BlockData is replaced by a new four-byte array. On any failure, the caller's
        ''' array is left as it was.
        ''' </summary>
        Public Shared Function ParseGetOneBlock(Rsp As ISO15693Response, ByRef BlockData() As Byte, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Dim Rslt As Boolean = False

            If Not Rsp.IsError Then

                If Rsp.DataLength = 4 Then

                    ReDim BlockData(3)
                    Array.Copy(Rsp.Data, 0, BlockData, 0, 4)

                    Rslt = True

                End If

            Else

                ErrorCode = Rsp.ErrId

            End If

            Return Rslt

        End Function
        ''' <summary>
        ''' Accepts only a four-byte payload, which TimerState unpacks as one 32-bit word. Other
        ''' lengths give False with ErrorCode untouched.
        ''' </summary>
        Public Shared Function ParseGetTimerState(Rsp As ISO15693Response, ByRef TagTimerState As TimerState, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Dim Rslt As Boolean = False

            If Not Rsp.IsError Then

                If Rsp.DataLength = 4 Then

                    Dim tmpBytes(3) As Byte
                    Array.Copy(Rsp.Data, 0, tmpBytes, 0, 4)

                    TagTimerState = New TimerState(tmpBytes)

                    Rslt = True

                End If

            Else

                ErrorCode = Rsp.ErrId

            End If

            Return Rslt

        End Function
        ''' <summary>
        ''' Accepts only an eight-byte payload, matching the 64-bit layout TagState decodes. Other
        ''' lengths give False with ErrorCode untouched.
        ''' </summary>
        Public Shared Function ParseGetState(Rsp As ISO15693Response, ByRef State As TagState, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Dim Rslt As Boolean = False

            If Not Rsp.IsError Then

                If Rsp.DataLength = 8 Then

                    Dim tmpBytes(7) As Byte
                    Array.Copy(Rsp.Data, 0, tmpBytes, 0, 8)

                    State = New TagState(tmpBytes)

                    Rslt = True

                End If

            Else

                ErrorCode = Rsp.ErrId

            End If

            Return Rslt

        End Function
        Public Shared Function ParseTimerSync(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        Public Shared Function ParseSetPassive(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function
        ''' <summary>
        ''' Reports success from the error flag alone. No payload is read here, so no voltage value
        ''' comes back from this function.
        ''' </summary>
        Public Shared Function ParseGetVoltage(Rsp As ISO15693Response, Optional ByRef ErrorCode As Byte = 0) As Boolean

            Return pParseNoDataAnswer(Rsp, ErrorCode)

        End Function

        ''' <summary>
        ''' Used by every parser whose answer is not decoded. It returns True when the response
        ''' carries no error; otherwise it copies ErrId into ErrorCode and returns False.
        ''' </summary>
        Private Shared Function pParseNoDataAnswer(Rsp As ISO15693Response, ByRef ErrorCode As Byte) As Boolean

            Dim Rslt As Boolean = False

            If Not Rsp.IsError Then

                Rslt = True

            Else

                ErrorCode = Rsp.ErrId

            End If

            Return Rslt

        End Function

#End Region

#Region "Inner Classes"

        ''' <summary>
        ''' Keeps the tag's log configuration as 32-bit words named after block numbers, and derives
        ''' calibration, timing and limit values from bit ranges inside them. Marked
        ''' CLSCompliant(False) because its public members expose unsigned types such as UInt32 and
        ''' UInt16.
        ''' </summary>
        <CLSCompliant(False)> _
        Public Class LogState

#Region "Enumerations"

            ''' <summary>
            ''' Two-bit mode field. It is read from Block0A bits 1..0 here and from bits 31..30 of
            ''' each MeasurementData word.
            ''' </summary>
            Public Enum LogMode As Byte
                RFU = 0
                AllValues = 1
                OutOfLimits = 2
                ExtremumOutOfLimits = 3
            End Enum

#End Region

#Region "Member Variables"

            ''' <summary>
            ''' Raw block words. Getters wrap them in new BitSets, and setters store the low 32 bits
            ''' of the set they are given.
            ''' </summary>
            Private mBlock04 As UInt32
            Private mBlock05 As UInt32
            Private mBlock06 As UInt32
            Private mBlock07 As UInt32
            Private mBlock08 As UInt32
            Private mBlock09 As UInt32
            Private mBlock0A As UInt32
            Private mBlock0B As UInt32
            Private mBlock0C As UInt32

#End Region

#Region "Constructors"

            Public Sub New()

            End Sub
            ''' <summary>
            ''' Sets all nine words directly. It is the only constructor that fills mBlock04, since
            ''' the others go through fromSet.
            ''' </summary>
            Public Sub New(Block04 As UInt32, Block05 As UInt32,
                           Block06 As UInt32, _
                           Block07 As UInt32, _
                           Block08 As UInt32, _
                           Block09 As UInt32, _
                           Block0A As UInt32, _
                           Block0B As UInt32, _
                           Block0C As UInt32)
                mBlock04 = Block04
                mBlock05 = Block05
                mBlock06 = Block06
                mBlock07 = Block07
                mBlock08 = Block08
                mBlock09 = Block09
                mBlock0A = Block0A
                mBlock0B = Block0B
                mBlock0C = Block0C

            End Sub
            ''' <summary>
            ''' Expects 64 hex characters, which is 32 bytes, the same length as the byte-array
            ''' form. Any other length throws ArithmeticException before parsing.
            ''' </summary>
            Public Sub New(HexString As String)

                If HexString.Length <> 64 Then Throw New ArithmeticException("Input String length is wrong")

                fromSet(New BitSet(HexString))

            End Sub
            ''' <summary>
            ''' 32 bytes fill the eight words Block05 through Block0C through fromSet. Any other
            ''' length throws ArgumentException.
            ''' </summary>
            Public Sub New(ByteArray() As Byte)

                If ByteArray.Length <> 32 Then Throw New ArgumentException("Input Array length is wrong")

                fromSet(New BitSet(ByteArray))

            End Sub
            ''' <summary>
            ''' Copies by round-tripping Value through toSet and fromSet, so only Block05 through
            ''' Block0C are carried over.
            ''' </summary>
            Public Sub New(Value As LogState)

                fromSet(Value.toSet)

            End Sub


#End Region

#Region "Properties"

            ''' <summary>
            ''' Each get returns a new 32-bit BitSet built from the stored word, so changing the
            ''' returned set does not change this object. Assign it back through the setter instead.
            ''' </summary>
            Public Property Block04 As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock04, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    ' Only bits 31..0 of the given set are kept, and the set's size is not
                    ' checked.
                    mBlock04 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public Property Block05 As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock05, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mBlock05 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public Property Block06 As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock06, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mBlock06 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            ''' <summary>
            ''' Read-only, so Block07 changes only through a constructor.
            ''' </summary>
            Public ReadOnly Property Block07 As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock07, 31, 0)

                    Return tmpBitSet

                End Get
            End Property
            Public Property Block08 As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock08, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mBlock08 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public Property Block09 As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock09, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mBlock09 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public Property Block0A As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock0A, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mBlock0A = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public Property Block0B As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock0B, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mBlock0B = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public ReadOnly Property Block0C As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mBlock0C, 31, 0)

                    Return tmpBitSet

                End Get
            End Property
            ''' <summary>
            ''' Sign-magnitude, not two's complement: bit 10 is the sign and bits 9..0 the
            ''' magnitude. For example, magnitude 25 gives -25 with the sign bit set and +25 with it
            ''' clear.
            ''' </summary>
            Public ReadOnly Property CalTemp1 As Int16
                Get

                    Dim tB5 As BitSet = Block05

                    If tB5.GetBits(10, 10) = 1 Then Return -CShort(tB5.GetBits(9, 0)) Else Return tB5.GetBits(9, 0)

                End Get
            End Property
            ''' <summary>
            ''' Same sign-magnitude encoding one field higher: bit 21 is the sign and bits 20..11
            ''' the magnitude.
            ''' </summary>
            Public ReadOnly Property CalTemp2 As Int16
                Get

                    Dim tB5 As BitSet = Block05

                    If tB5.GetBits(21, 21) = 1 Then Return -CShort(tB5.GetBits(20, 11)) Else Return tB5.GetBits(20, 11)

                End Get
            End Property
            ''' <summary>
            ''' The top ten bits of Block05. This is the tick value ComputeTemp pairs with CalTemp1
            ''' as its first calibration point.
            ''' </summary>
            Public ReadOnly Property CalTicks1 As UInt16
                Get

                    Return Block05.GetBits(31, 22)

                End Get
            End Property
            ''' <summary>
            ''' Bits 29..20 of Block06, paired with CalTemp2. Bits 6, 7, 30 and 31 of Block06 are
            ''' read by no property.
            ''' </summary>
            Public ReadOnly Property CalTicks2 As UInt16
                Get

                    Dim tB6 As BitSet = Block06

                    Return tB6.GetBits(29, 20)

                End Get
            End Property
            ''' <summary>
            ''' Six-bit level from 0 to 63. ComputeBatteryVoltage maps this level to 1.1.
            ''' </summary>
            Public ReadOnly Property CalVoltageLo As Byte
                Get

                    Return Block06.GetBits(5, 0)

                End Get
            End Property
            ''' <summary>
            ''' Six-bit level that ComputeBatteryVoltage maps to 1.5.
            ''' </summary>
            Public ReadOnly Property CalVoltageHi As Byte
                Get

                    Return Block06.GetBits(19, 14)

                End Get
            End Property
            ''' <summary>
            ''' Returned raw. No voltage conversion is applied to this field.
            ''' </summary>
            Public ReadOnly Property VoltageTh As Byte
                Get

                    Return Block06.GetBits(13, 8)

                End Get
            End Property
            ''' <summary>
            ''' Reads mBlock04, which is zero unless the nine-value constructor or the Block04
            ''' setter filled it.
            ''' </summary>
            Public ReadOnly Property NumberofUserBlocks As Integer
                Get

                    Return Block04.GetBits(7, 0)

                End Get
            End Property
            ''' <summary>
            ''' Treats Block08 as whole seconds after the Unix epoch. The resulting Date has Kind
            ''' Unspecified, so no time-zone conversion happens here.
            ''' </summary>
            Public ReadOnly Property StartTime As Date
                Get

                    Dim tmpDate As New Date(1970, 1, 1)

                    tmpDate = tmpDate.AddSeconds(mBlock08)

                    Return tmpDate

                End Get
            End Property
            ''' <summary>
            ''' A 14-bit count, so at most 16383.
            ''' </summary>
            Public ReadOnly Property NumberOfMeasurements As UInt32
                Get

                    Return Block0B.GetBits(31, 18)

                End Get
            End Property
            ''' <summary>
            ''' Bit 17 of Block0B. Bit 16 is read by no property.
            ''' </summary>
            Public ReadOnly Property InitSuccess As Boolean
                Get

                    Return Block0B.GetBits(17, 17) = 1

                End Get
            End Property
            Public ReadOnly Property LogStopped As Boolean
                Get

                    Return Block0B.GetBits(15, 15) = 1

                End Get
            End Property
            ''' <summary>
            ''' Bits 31..18 form a 14-bit value whose maximum, 16383, still fits a positive Int16.
            ''' </summary>
            Public ReadOnly Property LogInterval As Int16
                Get

                    Return Block09.GetBits(31, 18)

                End Get
            End Property
            ''' <summary>
            ''' An 18-bit field, up to 262143, which is why the result is an Integer.
            ''' </summary>
            Public ReadOnly Property StandbyTime As Integer
                Get

                    Return Block09.GetBits(17, 0)

                End Get
            End Property
            ''' <summary>
            ''' Low two bits of Block0A. A value of 0 maps to RFU.
            ''' </summary>
            Public ReadOnly Property LoggingMode As LogMode
                Get

                    Return Block0A.GetBits(1, 0)

                End Get
            End Property
            Public ReadOnly Property NextBlock As Byte
                Get

                    Return Block0B.GetBits(7, 0)

                End Get
            End Property
            ''' <summary>
            ''' The raw 10-bit tick value in bits 19..10 is converted with this object's own
            ''' calibration, so Block05 and Block06 must already hold the tag's data.
            ''' </summary>
            Public ReadOnly Property UpperLimit As Double
                Get

                    Dim tB0A As BitSet

                    tB0A = Block0A
                    Return ComputeTemp(tB0A.GetBits(19, 10))

                End Get
            End Property
            ''' <summary>
            ''' Same conversion applied to bits 29..20 of Block0A.
            ''' </summary>
            Public ReadOnly Property LowerLimit As Double
                Get

                    Dim tB0A As BitSet

                    tB0A = Block0A
                    Return ComputeTemp(tB0A.GetBits(29, 20))

                End Get
            End Property

#End Region

#Region "Methods"

            ''' <summary>
            ''' Linear interpolation through the calibration points (CalTicks1, CalTemp1) and
            ''' (CalTicks2, CalTemp2). The result is divided by 10 and truncated toward zero to one
            ''' decimal, so 10.37 becomes 10.3 and -10.37 becomes -10.3.
            ''' </summary>
            Public Function ComputeTemp(MeasurementValue As Short) As Double

                ' Widening to Long keeps the products below from overflowing 16-bit arithmetic.
                Dim T1Temp As Long = CalTemp1
                Dim T2Temp As Long = CalTemp2
                Dim T1Ticks As Long = CalTicks1
                Dim T2Ticks As Long = CalTicks2

                ' Example with CalTemp1 -200, CalTemp2 400, CalTicks1 100, CalTicks2 700 and a
                ' reading of 400: (400*600 - 200*700 - 400*100) / (10*600) = 60000 / 6000 = 10.0.
                ' A reading of 100 gives -20.0, which is CalTemp1 / 10. Equal tick calibrations
                ' make the divisor zero.
                Return System.Math.Truncate((MeasurementValue * (T2Temp - T1Temp) + T1Temp * T2Ticks - T2Temp * T1Ticks) / (10 * (T2Ticks - T1Ticks)) * 10) / 10

            End Function
            ''' <summary>
            ''' The inverse of ComputeTemp without its division by 10, so Temperature is in the
            ''' calibration's own units. With the ComputeTemp example's calibration, 100 gives
            ''' (100*600 + 200*700 + 400*100) / 600 = 400 ticks, undoing 10.0.
            ''' </summary>
            Public Function ComputeTicks(Temperature As Short) As UInt16

                Dim T1Temp As Short = CalTemp1
                Dim T2Temp As Short = CalTemp2
                Dim T1Ticks As UShort = CalTicks1
                Dim T2Ticks As UShort = CalTicks2

                ' The subtraction between the unsigned tick values relies on CalTicks2 being at
                ' least CalTicks1. The Double quotient is converted to UInt16 on return, so a
                ' result below 0 or above 65535 cannot be represented.
                Return (Temperature * (T2Ticks - T1Ticks) - T1Temp * T2Ticks + T2Temp * T1Ticks) / (T2Temp - T1Temp)

            End Function
            ''' <summary>
            ''' Linear map from a six-bit level to volts, with CalVoltageLo giving 1.1 and
            ''' CalVoltageHi giving 1.5. For example, Lo 10, Hi 50 and level 30 give (12 + 55 - 15)
            ''' / 40 = 1.3.
            ''' </summary>
            Public Function ComputeBatteryVoltage(VoltageLevel As Byte) As Double

                Dim VMin As Byte = CalVoltageLo
                Dim VMax As Byte = CalVoltageHi

                ' The numerator is a Double, so equal Lo and Hi values yield an infinite or NaN
                ' result rather than an exception.
                Return ((VoltageLevel * (1.5 - 1.1)) + (1.1 * VMax) - (1.5 * VMin)) / (VMax - VMin)

            End Function
            ''' <summary>
            ''' Always 32 bytes, built from Block05 through Block0C.
            ''' </summary>
            Public ReadOnly Property ByteArray As Byte()
                Get

                    Return toSet.GetBytes

                End Get
            End Property
            Public ReadOnly Property HexString As String
                Get

                    Return toSet.GetHexString

                End Get
            End Property
            ''' <summary>
            ''' Packs Block05 into bits 31..0 and continues up to Block0C in bits 255..224, the
            ''' exact inverse of fromSet. mBlock04 has no slot in this 256-bit layout.
            ''' </summary>
            Private Function toSet() As BitSet

                Dim tSet As New BitSet(8 * 32)

                tSet.SetBits(mBlock05, 31, 0)
                tSet.SetBits(mBlock06, 63, 32)
                tSet.SetBits(mBlock07, 95, 64)
                tSet.SetBits(mBlock08, 127, 96)
                tSet.SetBits(mBlock09, 159, 128)
                tSet.SetBits(mBlock0A, 191, 160)
                tSet.SetBits(mBlock0B, 223, 192)
                tSet.SetBits(mBlock0C, 255, 224)

                Return tSet


            End Function
            ''' <summary>
            ''' Reads the same eight 32-bit ranges that toSet writes. The caller must supply a
            ''' 256-bit set, which the constructors ensure by checking the input length first.
            ''' </summary>
            Private Sub fromSet(tSet As BitSet)

                mBlock05 = tSet.GetBits(31, 0)
                mBlock06 = tSet.GetBits(63, 32)
                mBlock07 = tSet.GetBits(95, 64)
                mBlock08 = tSet.GetBits(127, 96)
                mBlock09 = tSet.GetBits(159, 128)
                mBlock0A = tSet.GetBits(191, 160)
                mBlock0B = tSet.GetBits(223, 192)
                mBlock0C = tSet.GetBits(255, 224)

            End Sub
            ''' <summary>
            ''' Gives the same 64-character hex text the HexString constructor accepts.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return HexString
            End Function

#End Region

        End Class

        ''' <summary>
        ''' Decodes one 32-bit logged word whose layout depends on the mode stored in its top two
        ''' bits.
        ''' </summary>
        Public Class MeasurementData

#Region "Member Variables"

            Private mMD1 As Int16
            Private mMD2 As Int16
            Private mMD3 As Int16
            Private mLC As UInt16
            Private mLM As LogState.LogMode

#End Region

#Region "Constructors"

            Public Sub New()

            End Sub
            ''' <summary>
            ''' Eight hex characters are one 32-bit word. Any other length throws
            ''' ArithmeticException.
            ''' </summary>
            Public Sub New(HexString As String)

                If HexString.Length <> 8 Then Throw New ArithmeticException("Input String length is wrong")

                fromSet(New BitSet(HexString))

            End Sub
            Public Sub New(ByteArray() As Byte)

                If ByteArray.Length <> 4 Then Throw New ArgumentException("Input Array length is wrong")

                fromSet(New BitSet(ByteArray))

            End Sub

#End Region

#Region "Properties"

            Public ReadOnly Property MeasurementData1 As Int16
                Get

                    Return mMD1

                End Get
            End Property
            Public ReadOnly Property MeasurementData2 As Int16
                Get

                    Return mMD2

                End Get
            End Property
            Public ReadOnly Property MeasurementData3 As Int16
                Get

                    Return mMD3

                End Get
            End Property
            Public ReadOnly Property LogCounter As UInt16
                Get

                    Return mLC

                End Get
            End Property
            Public ReadOnly Property LogMode As LogState.LogMode
                Get

                    Return mLM

                End Get
            End Property

            ''' <summary>
            ''' Mirrors fromSet: AllValues packs three 10-bit readings, and OutOfLimits packs one
            ''' reading plus the counter with bits 15..10 forced to zero. Other modes write only the
            ''' mode bits.
            ''' </summary>
            Private Function toSet() As BitSet

                Dim tSet As BitSet

                tSet = New BitSet(8 * 4)

                Select Case mLM

                    Case LogState.LogMode.AllValues

                        tSet.SetBits(CInt(mMD1), 9, 0)
                        tSet.SetBits(CInt(mMD2), 19, 10)
                        tSet.SetBits(CInt(mMD3), 29, 20)

                    Case LogState.LogMode.OutOfLimits

                        tSet.SetBits(CInt(mMD1), 9, 0)
                        tSet.SetBits(0, 15, 10)
                        tSet.SetBits(CInt(mLC), 29, 16)

                End Select

                ' The mode always goes into bits 31..30, whatever layout was chosen above.
                tSet.SetBits(CByte(mLM), 31, 30)

                Return tSet


            End Function
            ''' <summary>
            ''' The mode is read first because it decides how the remaining 30 bits are laid out.
            ''' For RFU and ExtremumOutOfLimits nothing else is decoded, so the readings and counter
            ''' stay 0. Readings are raw unsigned 10-bit values (0 to 1023) that
            ''' LogState.ComputeTemp can convert.
            ''' </summary>
            Private Sub fromSet(tSet As BitSet)

                mLM = tSet.GetBits(31, 30)

                Select Case mLM

                    Case LogState.LogMode.AllValues

                        mMD1 = tSet.GetBits(9, 0)
                        mMD2 = tSet.GetBits(19, 10)
                        mMD3 = tSet.GetBits(29, 20)

                    Case LogState.LogMode.OutOfLimits

                        mMD1 = tSet.GetBits(9, 0)
                        ' In OutOfLimits mode the counter occupies 14 bits (29..16), and mMD2 and
                        ' mMD3 keep their default 0.
                        mLC = tSet.GetBits(29, 16)

                End Select


            End Sub

#End Region

        End Class

        ''' <summary>
        ''' Decodes one 32-bit word: a 25-bit field in bits 24..0, a six-bit battery level in bits
        ''' 30..25 and a one-bit flag in bit 31.
        ''' </summary>
        Public Class TimerState

#Region "Member Variables"

            Private mVT As UInt32
            Private mBVL As Byte
            Private mSF As Byte

#End Region

#Region "Constructors"

            Public Sub New()

            End Sub
            Public Sub New(HexString As String)

                If HexString.Length <> 8 Then Throw New ArithmeticException("Input String length is wrong")

                fromSet(New BitSet(HexString))

            End Sub
            Public Sub New(ByteArray() As Byte)

                If ByteArray.Length <> 4 Then Throw New ArgumentException("Input Array length is wrong")

                fromSet(New BitSet(ByteArray))

            End Sub

#End Region

#Region "Properties"

            ''' <summary>
            ''' Exposes the 25-bit field held in bits 24..0.
            ''' </summary>
            Public Property x As UInt32
                Get
                    Return mVT
                End Get
                Set(value As UInt32)
                    mVT = value
                End Set
            End Property
            ''' <summary>
            ''' Six bits wide, the same width as LogState's CalVoltageLo and CalVoltageHi, so it can
            ''' be passed to LogState.ComputeBatteryVoltage.
            ''' </summary>
            Public Property BatteryVoltageLevel As Byte
                Get
                    Return mBVL
                End Get
                Set(value As Byte)
                    mBVL = value
                End Set
            End Property
            ''' <summary>
            ''' A single bit, so decoding yields only 0 or 1.
            ''' </summary>
            Public Property StartFlag As Byte
                Get
                    Return mSF
                End Get
                Set(value As Byte)
                    mSF = value
                End Set
            End Property

            ''' <summary>
            ''' The setters do no range check, so any value wider than its field is handed to
            ''' SetBits as it is.
            ''' </summary>
            Private Function toSet() As BitSet

                Dim tSet As New BitSet(8 * 4)

                tSet.SetBits(mVT, 24, 0)
                tSet.SetBits(mBVL, 30, 25)
                tSet.SetBits(mSF, 31, 31)

                Return tSet


            End Function
            Private Sub fromSet(tSet As BitSet)

                mVT = tSet.GetBits(24, 0)
                mBVL = tSet.GetBits(30, 25)
                mSF = tSet.GetBits(31, 31)


            End Sub

#End Region

        End Class

        ''' <summary>
        ''' Decodes the eight-byte GetState answer into separate fields. Bits 12..31 and 57..63 of
        ''' the 64-bit word are read by nothing here.
        ''' </summary>
        Public Class TagState

#Region "Member Variables"

            Private mCR As Byte
            Private mTSVal As Byte
            Private mNUB As Byte
            Private mTTP As Short
            Private mSFTTP As Byte
            Private mOS As Byte

#End Region

#Region "Constructors"

            Public Sub New()

            End Sub
            Public Sub New(HexString As String)

                If HexString.Length <> 16 Then Throw New ArithmeticException("Input String length is wrong")

                fromSet(New BitSet(HexString))

            End Sub
            Public Sub New(ByteArray() As Byte)

                If ByteArray.Length <> 8 Then Throw New ArgumentException("Input Array length is wrong")

                fromSet(New BitSet(ByteArray))

            End Sub

#End Region

#Region "Properties"

            Public Property ChipRevision As Byte
                Get

                    Return mCR

                End Get
                Set(value As Byte)

                    mCR = value

                End Set
            End Property
            Public Property TimerSyncValue As Byte
                Get

                    Return mTSVal

                End Get
                Set(value As Byte)

                    mTSVal = value

                End Set
            End Property
            Public Property NumberUserBlocks As Byte
                Get

                    Return mNUB

                End Get
                Set(value As Byte)

                    mNUB = value

                End Set
            End Property
            ''' <summary>
            ''' Holds only the 15-bit magnitude from bits 54..40. The sign stays separate in
            ''' TTPSignFlag, unlike CalTemp1, which combines the two.
            ''' </summary>
            Public Property TTPValue As Short
                Get

                    Return mTTP

                End Get
                Set(value As Short)

                    mTTP = value

                End Set
            End Property
            Public Property TTPSignFlag As Byte
                Get

                    Return mSFTTP

                End Get
                Set(value As Byte)

                    mSFTTP = value

                End Set
            End Property
            Public Property OutputState As Byte
                Get

                    Return mOS

                End Get
                Set(value As Byte)

                    mOS = value

                End Set
            End Property

            ''' <summary>
            ''' Layout: revision in bits 7..0, a four-bit sync value in bits 11..8, user block count
            ''' in bits 39..32, TTP in bits 54..40, its sign in bit 55 and output state in bit 56.
            ''' </summary>
            Private Function toSet() As BitSet

                Dim tSet As BitSet

                tSet = New BitSet(8 * 8)

                tSet.SetBits(mCR, 7, 0)
                tSet.SetBits(mTSVal, 11, 8)
                tSet.SetBits(mNUB, 39, 32)
                ' The Short is widened to Integer for SetBits, and only the 15 bits 54..40 are
                ' meant to hold it.
                tSet.SetBits(CInt(mTTP), 54, 40)
                tSet.SetBits(mSFTTP, 55, 55)
                tSet.SetBits(mOS, 56, 56)

                Return tSet

            End Function
            ''' <summary>
            ''' Each field is read from exactly the range toSet writes, so a decode followed by
            ''' toSet reproduces those bits.
            ''' </summary>
            Private Sub fromSet(tSet As BitSet)

                mCR = tSet.GetBits(7, 0)
                mTSVal = tSet.GetBits(11, 8)
                mNUB = tSet.GetBits(39, 32)
                mTTP = tSet.GetBits(54, 40)
                mSFTTP = tSet.GetBits(55, 55)
                mOS = tSet.GetBits(56, 56)

            End Sub

#End Region

        End Class

        ''' <summary>
        ''' Holds the three 32-bit password words for blocks 0D, 0E and 0F. It has only a
        ''' parameterless constructor, so values arrive through the Block setters.
        ''' </summary>
        Public Class PasswordData

#Region "Member Variables"

            Private mPD1 As UInt32
            Private mPD2 As UInt32
            Private mPD3 As UInt32

#End Region

#Region "Constructors"

            Public Sub New()

            End Sub

#End Region

#Region "Properties"

            ''' <summary>
            ''' Like LogState's blocks, the getter returns a fresh BitSet, and only the setter
            ''' changes the stored word.
            ''' </summary>
            Public Property Block0D As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mPD1, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mPD1 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public Property Block0E As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mPD2, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mPD2 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public Property Block0F As BitSet
                Get

                    Dim tmpBitSet As New BitSet(32)

                    tmpBitSet.SetBits(mPD3, 31, 0)

                    Return tmpBitSet

                End Get
                Set(value As BitSet)

                    mPD3 = CUInt(value.GetBits(31, 0))

                End Set
            End Property
            Public ReadOnly Property ByteArray As Byte()
                Get

                    Return toSet.GetBytes

                End Get
            End Property
            Public ReadOnly Property HexString As String
                Get

                    Return toSet.GetHexString

                End Get
            End Property
            ''' <summary>
            ''' Places Block0D in bits 95..64, Block0E in 63..32 and Block0F in 31..0, putting the
            ''' highest block in the lowest bits, the opposite order to LogState. The set is 256
            ''' bits, so bits 96..255 are never written by this class.
            ''' </summary>
            Private Function toSet() As BitSet

                Dim tSet As New BitSet(8 * 32)
                tSet.SetBits(mPD1, 95, 64)
                tSet.SetBits(mPD2, 63, 32)
                tSet.SetBits(mPD3, 31, 0)

                Return tSet


            End Function
            ''' <summary>
            ''' Reverses toSet, reading the three 32-bit ranges in the same high-to-low block order.
            ''' </summary>
            Private Sub fromSet(tSet As BitSet)

                mPD1 = tSet.GetBits(95, 64)
                mPD2 = tSet.GetBits(63, 32)
                mPD3 = tSet.GetBits(31, 0)

            End Sub

#End Region

        End Class

#End Region

    End Class

End Namespace
