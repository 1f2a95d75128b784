Namespace RFID.DalmeLix.L400

    ''' -----------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Provides high level features to communicate with an L400 reader.
    ''' </summary>
    ''' <remarks>
    ''' Each L400 command has been wrapped into a function of the current class. All communication handling is hidden (except errors) to the 
    ''' developper.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------------------------------------------------------------------
    Public Class L400Comm
        ''' <summary>
        ''' Used as the default Port of ConnectEthernet.
        ''' </summary>
        Public Const DEFAULT_TCP_IP_PORT As Integer = 4000
        ''' <summary>
        ''' Used as the default BaudRate of ConnectSerial. The framing there is fixed.
        ''' </summary>
        Public Const DEFAULT_BAUD_RATE As Integer = 115200

        Private Const DLL_VERSION As String = "1.0.0.0"               'Version number
        Private Const DEFAULT_RX_TIMEOUT_MS As Integer = 1000         'Default Rx timeout (ms)

        Private _RxTimeOut_ms As Integer                              'Serial port read time-out (milliseconds)
        Private _AckTimeOut_ms As Integer                             'ACK reception time limit (milliseconds)
        Private _RadioPort As Byte                                    'Radio number (UHMR4 models only)
        Private _StxGW As StxNG                                       'The gateway instance used to communicate with the reader

        Private _DLL_Version As String
        Private _RFIDSysInfo As SystemInformation                     'Stores information about the reader CPU/firmware
        Private _LastStatus As StatusCodes                            'Stores the last operation status
        Private _LastCommandTime As Long
        Private _LastISO15693ErrorCode As ISO15693.ErrorId

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Sub New()
            ' Every reply wait in TxRxCmd uses this timeout.
            _RxTimeOut_ms = DEFAULT_RX_TIMEOUT_MS
            _AckTimeOut_ms = 250
            ' Starts at 0. Every radio-specific command in this class sends it, either as the
            ' first payload byte or through the command constructor.
            _RadioPort = 0
            ' One gateway per instance, and every command goes through it, so an instance talks to
            ' one reader connection at a time.
            _StxGW = New StxNG
            _DLL_Version = OBFUSCATE_002.Obf(OBF_STR_002.STR_003)
        End Sub

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns true if the current instance is connected to a reader.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property IsConnected() As Boolean
            Get
                ' TxRxCmd and ISO15693WriteTagBuffer throw InvalidOperationException when this is
                ' False, instead of returning False.
                Return (_StxGW.IsConnected)
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns a string describing the last operation status.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property LastStatusMessage() As String
            Get
                ' Worked out on each read from the current _LastStatus and, for ISO15693Error, the
                ' current ISO15693 code.
                Return (StatusCodeToStr(_LastStatus))
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the last operation status code.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property LastStatusCode() As StatusCodes
            Get
                Return (_LastStatus)
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the ISO15693 error code of the last operation.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property LastISO15693ErrorCode() As ISO15693.ErrorId
            Get
                ' Changed only by the ISO15693 block read and write functions. Other commands
                ' leave it as it is.
                Return (_LastISO15693ErrorCode)
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns a string describing the last ISO15693 error.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property LastISO15693ErrorMessage() As String
            Get
                Return (ISO15693.Functions.ErrorIdToString(_LastISO15693ErrorCode))
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the duration of the last command in milliseconds.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property LastCommandTiming() As Long
            Get
                ' The duration in ms of the last TxRxCmd exchange, or of the whole loop after
                ' ISO15693WriteTagBuffer succeeds.
                Return (_LastCommandTime)
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the current L400 DLL version.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property DLLVersion() As String
            Get
                Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_010))
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns information about the attached reader.
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public ReadOnly Property [ReaderSystemInformation]() As SystemInformation
            Get
                ' Nothing until SystemGetInformation has succeeded once.
                Return (_RFIDSysInfo)
            End Get
        End Property

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Opens the reader connection based on the ethernet communication protocol.
        ''' </summary>
        ''' <param name="IPAddress">The reader IP address</param>
        ''' <param name="Port">The reader listenning port (default is 4000)</param>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Sub ConnectEthernet(ByVal IPAddress As String, Optional ByVal Port As Integer = L400Comm.DEFAULT_TCP_IP_PORT)
            _StxGW.ConnectEthernet(IPAddress, Port)
        End Sub

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Opens the serial connection by connecting to the specified serial port.         
        ''' </summary>
        ''' <param name="ComPort">The communication port to use (com1, com2...)</param>
        ''' <param name="BaudRate">The communication port baud rate (Default is 115200)</param>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Sub ConnectSerial(ByVal ComPort As String, Optional ByVal BaudRate As Integer = L400Comm.DEFAULT_BAUD_RATE)
            ' Only the port and the rate can be chosen. No parity, 8 data bits and one stop bit
            ' are fixed.
            _StxGW.ConnectSerial(ComPort, BaudRate, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
        End Sub

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Closes the current connection (if any).
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Sub Disconnect()
            _StxGW.Disconnect()
        End Sub

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: SYSTEM MANAGEMENT FUNCTIONS
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns reader system information
        ''' </summary>
        ''' <param name="SysInfo">The system information returned by the reader (if succeeds)</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function SystemGetInformation(Optional ByRef SysInfo As SystemInformation = Nothing) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_SYSINFO_GET)
            Dim lResp As L400Response = Nothing

            ' Cleared up front so a failure never returns an object from an earlier call.
            SysInfo = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' More than 9 data bytes are required before parsing, and the layout itself is
                ' left to SystemInformation.TryParse.
                If lResp.DataLength > 9 Then
                    SysInfo = SystemInformation.TryParse(lResp)
                    ' Cached for ReaderSystemInformation. A failed call leaves the previous cache
                    ' in place, while SysInfo is returned as Nothing.
                    _RFIDSysInfo = SysInfo
                    lResult = True
                Else
                    ' The exchange itself succeeded, so this replaces the OKAY that TxRxCmd set.
                    ' All wrappers below follow this pattern: True only when both the exchange and
                    ' the reply length are right.
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function SystemSetInformation(ByVal Description As String, ByVal Location As String, ByVal eMail As String) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_SYSINFO_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(Description)
            lCmd.AppendData(Location)
            lCmd.AppendData(eMail)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Setters succeed only on an empty reply. Any data coming back counts as
                ' InvalidReplyLength.
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the current communication port speed (bps). 
        ''' </summary>
        ''' <param name="BaudRate">The communication port baud rate (bps).</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function SerialGetConfig(ByRef BaudRate As BaudRates) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_COM_BRATE_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            BaudRate = BaudRates.BAUD_115200

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' One byte holds the rate code, not a bps value. On failure the output stays at
                ' BAUD_115200.
                If lResp.DataLength = 1 Then
                    ' The byte is converted to BaudRates without a range check, so an unknown code
                    ' becomes an undefined enum value.
                    BaudRate = lResp.GetUInt8(0)
                    lResult = True
                Else
                    ' A wrong length here is reported as UnexpectedReply rather than
                    ' InvalidReplyLength.
                    _LastStatus = StatusCodes.UnexpectedReply
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Sets the current communication port speed (bps). 
        ''' </summary>
        ''' <param name="BaudRate">The communication port baud rate (bps).</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function SerialSetConfig(ByVal BaudRate As BaudRates) As Boolean
            Dim lResult As Boolean = False
            ' The rate is sent as one byte through CByte, so every BaudRates value must fit in 0
            ' to 255.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_COM_BRATE_GET, CByte(BaudRate))
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function SerialGetStatus(ByRef Status As SerialStatus) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_COM_STATUS_GET)
            Dim lResp As L400Response = Nothing

            Status = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Exactly 17 bytes are required. Any other size leaves Status as Nothing.
                If lResp.DataLength = 17 Then
                    Status = SerialStatus.FromL400Response(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function USBGetStatus(ByRef Status As USBStatus) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_USB_STATUS_GET)
            Dim lResp As L400Response = Nothing

            Status = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Two reply sizes are accepted, 17 bytes and 1 byte. USBStatus.FromL400Response
                ' is given both and must handle the short one.
                If (lResp.DataLength = 17 OrElse lResp.DataLength = 1) Then
                    Status = USBStatus.FromL400Response(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function EthernetGetConfig(ByRef Config As EthernetConfig) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_ETHNET_NFO_GET)
            Dim lResp As L400Response = Nothing

            Config = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Exactly 17 bytes are required before EthernetConfig.FromL400Response is
                ' called.
                If lResp.DataLength = 17 Then
                    Config = EthernetConfig.FromL400Response(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function EthernetSetConfig(ByVal Config As EthernetConfig) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_ETHNET_NFO_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(Config.DHCPEnabled)
            ' Fields go out as DHCP flag, IP address, mask, gateway, DNS. A Nothing Config throws
            ' NullReferenceException on the first field access, before anything is sent.
            lCmd.AppendData(Config.IPAddress)
            lCmd.AppendData(Config.NetworkMask)
            lCmd.AppendData(Config.Gateway)
            lCmd.AppendData(Config.DNS)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function EthernetGetStatus(ByRef Status As EthernetStatus) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_ETHNET_STATUS_GET)
            Dim lResp As L400Response = Nothing

            Status = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Three reply sizes are accepted: 39, 7 and 1 byte.
                ' EthernetStatus.FromL400Response must handle each of them.
                If lResp.DataLength = 39 OrElse lResp.DataLength = 7 OrElse lResp.DataLength = 1 Then
                    Status = EthernetStatus.FromL400Response(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function HeartbeatGetConfig(ByRef Config As Byte) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_HEARTBEAT_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Config = 0

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' The raw byte is copied with no interpretation. 0 is also what the caller
                    ' gets on failure.
                    Config = lResp.Data(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function HeartbeatSetConfig(ByVal Config As Byte) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As New L400Command(CommandId.CMD_SYSMGT_HEARTBEAT_GET, Config)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function StxNGGetConfig(ByRef PrimaryTCPPort As UInt16, ByRef SecondaryTCPPort As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_STX2_PORTS_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameters
            PrimaryTCPPort = 0
            SecondaryTCPPort = 0

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 4 Then
                    ' Two 16-bit ports at offsets 0 and 2 make up the 4-byte reply. Both outputs
                    ' stay 0 on failure.
                    PrimaryTCPPort = lResp.GetUInt16(0)
                    SecondaryTCPPort = lResp.GetUInt16(2)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function StxNGSetConfig(ByVal PrimaryTCPPort As UInt16, ByVal SecondaryTCPPort As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_STX2_PORTS_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(PrimaryTCPPort)
            ' The primary port must be appended before the secondary, mirroring the read offsets 0
            ' and 2.
            lCmd.AppendData(SecondaryTCPPort)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function StxNGGetStatus(ByRef PrimaryTCPPort As UInt16, ByRef SecondaryTCPPort As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_SYSMGT_STX2_PORTS_STATUS_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameters
            PrimaryTCPPort = 0
            SecondaryTCPPort = 0

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 4 Then
                    ' Same 4-byte layout as StxNGGetConfig. Both outputs stay 0 on failure.
                    PrimaryTCPPort = lResp.GetUInt16(0)
                    SecondaryTCPPort = lResp.GetUInt16(2)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: LOCAL INTERFACE MANAGEMENT FUNCTIONS
        ''' </summary>
        ''' =====================================================================================================================================

        Public Function LCDGetBacklight(ByRef Status As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_LOCAL_UI_BACKLGHT_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Status = False

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' Status stays False when the call fails, so False alone does not show that
                    ' the backlight is off.
                    Status = lResp.GetBoolean(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function LCDSetBacklight(ByVal Status As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_LOCAL_UI_BACKLGHT_GET, Status)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function LCDGetMode(ByRef Mode As LCDMode) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_LOCAL_UI_LCD_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Mode = LCDMode.OFF

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' The raw byte is converted to LCDMode without a range check. The output stays
                    ' LCDMode.OFF on failure.
                    Mode = lResp.GetUInt8(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function LCDSetMode(ByVal Mode As LCDMode) As Boolean
            Dim lResult As Boolean = False
            ' The mode is sent as one byte through CByte, so LCDMode values must fit in 0 to 255.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_LOCAL_UI_LCD_GET, CByte(Mode))
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function LCDDisplayMessage(ByVal Line As LCDLine, ByVal Message As String) As Boolean
            'Ensures the message is below 16 chars
            If (Message.Length > 16) Then Throw New ArgumentException(OBFUSCATE_002.Obf(OBF_STR_002.STR_017), OBFUSCATE_002.Obf(OBF_STR_002.STR_018))
            'Prepares the result and the command object
            Dim lResult As Boolean = False
            ' Messages longer than 16 characters were rejected above, so exactly 16 is allowed. A
            ' Nothing message throws NullReferenceException on .Length before any traffic.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_LOCAL_UI_LCD_DISPLAY)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(CByte(Line))
            ' The line number byte goes first, then the text.
            lCmd.AppendData(Message)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If (lResp.DataLength = 0) Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function KeypadRead(ByRef Keystate As Byte) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_LOCAL_UI_KEYPAD_READ)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Keystate = 0

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' The raw key state byte is returned as is. It stays 0 on failure.
                    Keystate = lResp.GetUInt8(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: REAL-TIME CLOCK (RTC)
        ''' </summary>
        ''' =====================================================================================================================================

        Public Function RTCGetConfig(ByRef Config As RTCConfig) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RTC_CONFIG_GET)
            Dim lResp As L400Response = Nothing

            Config = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Exactly 6 bytes are required. Any other size leaves Config as Nothing.
                If lResp.DataLength = 6 Then
                    Config = RTCConfig.FromL400Response(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function RTCSetConfig(ByVal Config As RTCConfig) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RTC_CONFIG_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(Config.Year)
            ' Fields go out from Year down to Seconds, and reordering these calls changes the wire
            ' layout. A Nothing Config throws on the first field access, before anything is sent.
            lCmd.AppendData(Config.Month)
            lCmd.AppendData(Config.Day)
            lCmd.AppendData(Config.Hours)
            lCmd.AppendData(Config.Minutes)
            lCmd.AppendData(Config.Seconds)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: PASSWORDS PROTECTION
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the current password protection status
        ''' </summary>
        ''' <param name="Config">Receives the current password protection status.</param>
        ''' <returns>True when the operation succeeds (check LastMessage to know more).</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function PwdCheckGetConfig(ByRef Config As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_PWD_CHECK_CONFIG_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Config = False

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' Config stays False on failure, which cannot be told apart from protection
                    ' being off without the return value.
                    Config = lResp.GetBoolean(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Enables/disables password protection (requires Maintenance access).
        ''' </summary>
        ''' <param name="Config">The protection status to set.</param>
        ''' <returns>True when the operation succeeds (check LastMessage to know more).</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function PwdCheckSetConfig(ByVal Config As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_PWD_CHECK_CONFIG_GET, Config)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Checks if the passwords are enabled.
        ''' </summary>
        ''' <param name="Status">If true passwords are enabled.</param>
        ''' <returns>True when the operation succeeds (check LastMessage to know more).</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function PwdCheckGetStatus(ByRef Status As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_PWD_CHECK_STATUS_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Status = False

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' As with the protection setting, False is also the value left after a failed
                    ' call.
                    Status = lResp.GetBoolean(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Changes the password of the specified Access Level (requires Maintenance access).
        ''' </summary>
        ''' <param name="[Type]">The password type (access level) to change.</param>
        ''' <param name="Password">The new password.</param>
        ''' <returns>True when the operation succeeds (check LastMessage to know more).</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function PwdSet(ByVal [Type] As AccessLevel, ByVal Password As String) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_PWD_SET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(CByte([Type]))
            ' The access level byte comes first, then the password text. The password is not
            ' checked here.
            lCmd.AppendData(Password)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If (lResp.DataLength = 0) Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Login into the specified access level of the reader (works only with a serial connection).
        ''' </summary>
        ''' <param name="Password">The password to use when logging in.</param>
        ''' <param name="GrantedAccessLevel">Receives the login result.</param>
        ''' <returns>True when the operation succeeds (check LastMessage to know more).</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function PwdLogin(ByVal Password As String, ByRef GrantedAccessLevel As AccessLevel) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_PWD_LOGIN)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            GrantedAccessLevel = AccessLevel.Anonymous

            'Prepares the command payload
            lCmd.AppendData(Password)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' A failed login leaves GrantedAccessLevel at Anonymous.
                If lResp.DataLength = 1 Then
                    ' The raw byte is converted to AccessLevel without a range check.
                    GrantedAccessLevel = lResp.GetUInt8(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Logs out from the reader restoring the Anonymous access level (works only with a serial connection).
        ''' </summary>
        ''' <returns>True when the operation succeeds (check LastMessage to know more).</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function PwdLogout() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_PWD_LOGOUT)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: DIAGNOSTIC FUNCTIONS (debug)
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Asks the reader to send the specified number of bytes.
        ''' </summary>
        ''' <param name="BytesToSend">Number of bytes to send</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function SpeedBench(ByVal BytesToSend As UInt16) As Boolean
            'Do some sanity checks by verifying the input length
            If (BytesToSend > 2040) Then Throw New ArgumentOutOfRangeException(OBFUSCATE_002.Obf(OBF_STR_002.STR_030), OBFUSCATE_002.Obf(OBF_STR_002.STR_031))

            'Initializes the output parameters
            Dim lResult As Boolean = False
            ' Values above 2040 were rejected above. 0 is allowed and then expects an empty reply.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_DIAG_SPEED_BENCH, BytesToSend)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Only the length of the reply is compared, not its bytes.
                If lResp.DataLength = BytesToSend Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function LoopBack(ByVal ByteSequence As Byte()) As Boolean
            'Do some sanity checks by verifying the input length
            If (ByteSequence.Length > 128) Then Throw New ArgumentOutOfRangeException(OBFUSCATE_002.Obf(OBF_STR_002.STR_032), OBFUSCATE_002.Obf(OBF_STR_002.STR_033))

            'Initializes the output parameters
            Dim lResult As Boolean = False
            ' Sequences over 128 bytes were rejected above. A Nothing array throws
            ' NullReferenceException on .Length before any traffic.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_DIAG_SPEED_BENCH, ByteSequence)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Only the echoed length is compared, not the echoed content.
                If (lResp.DataLength = ByteSequence.Length) Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function Reboot() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_DIAG_REBOOT)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If (lResp.DataLength = 0) Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: RFID: RADIO MANAGEMENT FUNCTIONS
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the number of available radio interfaces (= 1 on Lx400 models).
        ''' </summary>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function RadioGetCount(ByRef RadioCount As Byte) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RADIO_GET_COUNT)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            RadioCount = 0

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' The count is returned as a raw byte. It stays 0 on failure.
                    RadioCount = lResp.GetUInt8(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns General Parameters of the specified radio interface.  
        ''' </summary>
        ''' <param name="Info">Radio information returned by the reader.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function RadioGetInfo(ByRef Info As RadioInfo) As Boolean
            Dim lResult As Boolean = False
            ' The radio port is the only payload byte.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RADIO_INFO, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Info = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Any non-empty reply is accepted, and its layout is left to
                ' RadioInfo.FromL400Response.
                If lResp.DataLength > 0 Then
                    Info = RadioInfo.FromL400Response(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function RadioSaveConfig() As Boolean
            Dim lResult As Boolean = False
            ' Only the radio port is sent, so the save applies to that radio alone. Load and
            ' factory reset below work the same way.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RADIO_CFG_SAVE, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function RadioLoadConfig() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RADIO_CFG_LOAD, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function RadioLoadFactoryConfig() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RADIO_CFG_FACTORY, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the status and settings of the desired radio channel.
        ''' </summary>
        ''' <param name="ChannelNum">Channel number (0-15).</param>
        ''' <param name="Status">Receives the channel status information</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ChannelGetStatus(ByVal ChannelNum As Byte, ByRef Status As ChannelStatus) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RADIO_CHAN_STATUS_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            ' ChannelNum is not range-checked here, and any value goes to the reader as it is.
            lCmd.AppendData(ChannelNum)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' More than 2 bytes are required. On failure Status is not assigned, so the
                ' caller's value survives.
                If lResp.DataLength > 2 Then
                    Status = ChannelStatus.FromL400Response(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: RFID: RF FUNCTIONS
        ''' </summary>
        ''' =====================================================================================================================================

        Public Function RFGetConfig(ByRef RFConfig As RFConfiguration) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RF_CFG_GET, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            RFConfig = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Exactly 15 bytes are required before RFConfiguration.TryParse is
                ' called.
                If lResp.DataLength = 15 Then
                    RFConfig = RFConfiguration.TryParse(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Sets the RF configuration (requires Supervisor access).
        ''' </summary>
        ''' <param name="RFConfig">The desired RF configuration.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function RFSetConfig(ByVal RFConfig As RFConfiguration) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command

            'Sanity check
            If (RFConfig Is Nothing) Then Throw New ArgumentNullException(OBFUSCATE_002.Obf(OBF_STR_002.STR_046), OBFUSCATE_002.Obf(OBF_STR_002.STR_047))

            'Prepares the command payload
            lCmd = New L400Command(CommandId.CMD_RF_CFG_GET)
            ' Layout is radio port, tag type byte, emit mask, receive mask, phase shift, output
            ' power. MuxAddPattern uses the same order up to the power field.
            lCmd.AppendData(_RadioPort)
            lCmd.AppendData(CByte(RFConfig.RFTagType))
            lCmd.AppendData(RFConfig.EmitChannelMask)
            lCmd.AppendData(RFConfig.RcvChannelMask)
            ' CUInt makes the zero a UInt32, so the UInt32 AppendData overload carries the
            ' phase-shift field.
            lCmd.AppendData(CUInt(0))  'No phase-shift
            lCmd.AppendData(RFConfig.OutPutPower_mW)

            'Try to send the command and process the response
            Dim lResp As L400Response = Nothing
            If TxRxCmd(lCmd, lResp) Then
                'Do we have a positive response?
                If (lResp.DataLength = 0) Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Starts RFID operation (works only for the selected radio interface).
        ''' </summary>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function TurnRFOn() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RF_TURN_ON, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Stops RFID operation (works only for the selected radio interface).
        ''' </summary>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function TurnRFOff() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RF_TURN_OFF, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Checks if the RF transceiver is on or off (works only for the selected radio interface).
        ''' </summary>
        ''' <param name="Value">Receives the RF power status.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function RFIsOn(ByRef Value As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RF_IS_ON, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            Value = False

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' Value stays False on failure.
                    Value = lResp.GetBoolean(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function


        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: RFID-MULTIPLEXER (ANTENNA MANAGEMENT, UHM4 READERS)
        ''' </summary>
        ''' 
        ''' <remarks>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' GENERAL NOTES
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' It is not possible to read or write to pattern zero. It is an empty pattern with no antennas enabled for Transmission and Reception.  
        ''' Pattern zero is used to disable all antennas and allows direct control of the multiplexer chips via READ or WRITE calls. It is also 
        ''' used to write patterns containing invalid antenna patterns (i.e. 0x0000). Also, this pattern number is reserved to disable antennas 
        ''' when using M4_RESET or in TEST MODE. All patterns are considered vaild, as long as there is one bit enabled in the Transmission or 
        ''' Reception bits in the pattern.
        ''' </remarks>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Clears all antenna patterns.
        ''' </summary>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function MuxClearPatterns() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RF_UHF_PATTERN_CLEAR, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the number of antenna patterns previously defined. Patterns stay in memory as long as a new AP is not defined or loaded up.
        ''' </summary>
        ''' <param name="NumberOfPatterns">The number of defined patterns (max is 15).</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function MuxGetNumPatterns(ByRef NumberOfPatterns As Byte) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RF_UHF_PATTERN_COUNT_GET, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            NumberOfPatterns = 0

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 1 Then
                    ' The count is returned as a raw byte. It stays 0 on failure.
                    NumberOfPatterns = lResp.GetUInt8(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns an antenna pattern information.
        ''' </summary>
        ''' <param name="PatternNumber">The pattern number.</param>
        ''' <param name="Pattern">The pattern defined by the pattern number.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function MuxGetPattern(ByVal PatternNumber As Byte, ByRef Pattern As MuxPattern) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_RF_UHF_PATTERN_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            ' PatternNumber is not range-checked here.
            lCmd.AppendData(PatternNumber)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Exactly 19 bytes are required. On failure Pattern is not assigned, so the
                ' caller's value survives.
                If lResp.DataLength = 19 Then
                    Pattern = MuxPattern.TryParse(lResp)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Defines a new antenna pattern (multiplexer mode).
        ''' </summary>
        ''' <param name="Pattern">The defined pattern.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function MuxAddPattern(ByVal Pattern As MuxPattern) As Boolean
            'Initializes output parameters and command object
            Dim lResult As Boolean = False
            Dim lCmd As L400Command

            'Prepares the command payload (pattern, phase shift mask and emit power)
            lCmd = New L400Command(CommandId.CMD_RF_UHF_PATTERN_SET)
            ' A Nothing Pattern throws NullReferenceException at the first field access, before
            ' anything is sent. Unlike RFSetConfig, there is no explicit check.
            lCmd.AppendData(_RadioPort)
            lCmd.AppendData(CByte(Pattern.RFTagType))
            lCmd.AppendData(Pattern.EmitChannelMask)
            lCmd.AppendData(Pattern.RcvChannelMask)
            ' Unlike RFSetConfig, the caller's PhaseShiftMask is sent here instead of zero.
            lCmd.AppendData(Pattern.PhaseShiftMask)
            lCmd.AppendData(Pattern.OutPutPower_mW)

            'Add Emit duration and maximum round (Number of cycle done by the pattern)
            lCmd.AppendData(Pattern.MaxTime_ms)
            ' MaxTime_ms and MaxRounds follow the RF fields, in that order.
            lCmd.AppendData(Pattern.MaxRounds)

            'Try to send the command and process the response
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: RFID: TAG FUNCTIONS
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns a configuration parameter of a tag protocol.
        ''' </summary>
        ''' <param name="RFTagType">The tag type to query about.</param>
        ''' <param name="ParamId">The parameter code.</param>
        ''' <param name="ParamValue">Receives the parameter value.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function TagGetParam(ByVal RFTagType As TagType, ByVal ParamId As Byte, ByRef ParamValue As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_TYPE_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            ParamValue = 0

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            ' The tag type goes out as one byte through CByte, between the radio port and the
            ' parameter id.
            lCmd.AppendData(CByte(RFTagType))
            lCmd.AppendData(ParamId)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 2 Then
                    ' A single 16-bit value at offset 0. It stays 0 on failure.
                    ParamValue = lResp.GetUInt16(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Sets a configuration parameter of a tag protocol.
        ''' </summary>
        ''' <param name="RFTagType">The tag type to set up.</param>
        ''' <param name="ParamId">The parameter code.</param>
        ''' <param name="ParamValue">The parameter to set.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function TagSetParam(ByVal RFTagType As TagType, ByVal ParamId As Byte, ByVal ParamValue As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_TYPE_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            lCmd.AppendData(CByte(RFTagType))
            lCmd.AppendData(ParamId)
            ' ParamValue follows ParamId as a 16-bit value, the same size TagGetParam reads back.
            lCmd.AppendData(ParamValue)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the supported Tag Event masks.
        ''' </summary>
        ''' <param name="EventSupportedMask">Receives the supported event mask.</param>
        ''' <param name="MultiEventCapable">Receives whether multiple events are supported.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function EventGetSupportedMask(ByRef EventSupportedMask As TagEventMask, ByRef MultiEventCapable As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_EVENT_SUPPORTED_MASK_GET, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameters
            EventSupportedMask = TagEventMask.None
            MultiEventCapable = False

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' 5 bytes: a UInt32 mask at offsets 0 to 3 and the multi-event flag at offset 4.
                If lResp.DataLength = 5 Then
                    ' The UInt32 is converted to TagEventMask with no check that only known bits
                    ' are set.
                    EventSupportedMask = lResp.GetUInt32(0)
                    MultiEventCapable = lResp.GetBoolean(4)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the defined event mask(works only for the selected radio interface)
        ''' </summary>
        ''' <param name="EventMask">A combination of TagEventMask values specifying those events to be reported by the PGUI.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function EventGetMask(ByRef EventMask As TagEventMask) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_EVENT_MASK_GET, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            EventMask = TagEventMask.None

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 4 Then
                    ' A 4-byte mask at offset 0. The output stays None on failure.
                    EventMask = lResp.GetUInt32(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Specifies the different events to be reported by the reader
        ''' </summary>
        ''' <param name="EventMask">A combination of TagEventMask values specifying those events to be reported by the PGUI.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function EventSetMask(ByVal EventMask As TagEventMask) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_EVENT_MASK_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            ' CUInt fixes the mask at 32 bits, the same width EventGetMask reads back.
            lCmd.AppendData(CUInt(EventMask))

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Check if there is any event buffered by the reader (requires calling the ReadStart first)
        ''' </summary>
        ''' <param name="TagEvents">Receives the events read from the reader.</param>
        ''' <param name="BufferEmpty">Receives the reader buffer empty flag.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function EventsPoll(ByRef TagEvents As List(Of TagEvent), ByRef BufferEmpty As Boolean) As Boolean
            Dim lResult As Boolean = False
            ' Both outputs are reset before any traffic. After a failure the caller gets an empty
            ' list and BufferEmpty set to False.
            BufferEmpty = False
            TagEvents = New List(Of TagEvent)
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_READER_POLL, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Try to poll the reader
            If TxRxCmd(lCmd, lResp) Then
                'At least the BufferEmpty flag and number of messages should be returned
                If (lResp.DataLength >= 2) Then
                    ' Fields are read strictly in sequence: every Parse call receives lOffset, and
                    ' the calls must stay in the reader's field order. Dropping a read, even of a
                    ' field that is thrown away, shifts every field after it.
                    Dim lOffset As Integer = 0
                    BufferEmpty = lResp.ParseBoolean(lOffset)
                    ' The message count becomes the upper bound of the loop. A count of 3 gives 2,
                    ' so the loop runs for 0, 1 and 2. A count of 0 gives -1, the body never runs
                    ' and the list stays empty.
                    Dim lNumMessages As Integer = lResp.ParseUInt16(lOffset) - 1
                    'Parses for each message found in the response
                    For A As Integer = 0 To lNumMessages
                        'Creates a TagEvent instance for each read event (used also to parse errors)
                        Dim lTagEvent As New TagEvent()
                        ' These two header fields are read only to move lOffset forward, and their
                        ' values are discarded.
                        lResp.ParseUInt16(lOffset)
                        lResp.ParseUInt8(lOffset)

                        'Parses the event type of the current read event
                        lTagEvent.EventType = CType(lResp.ParseUInt8(lOffset), TagEventType)
                        ' Every event starts with this 10-byte header: UInt16, UInt8, the
                        ' event-type UInt8 and the 48-bit timestamp.
                        lTagEvent.TimeStamp = lResp.ParseUInt48(lOffset)

                        'Decodes the result according to its type
                        Select Case (lTagEvent.EventType)
                            ' Only these four event types carry a tag body. For any other type
                            ' only the header is consumed, and the next event is taken to start
                            ' right after the timestamp.
                            Case TagEventType.TagRead, TagEventType.TagWritten, TagEventType.TagLocked, TagEventType.OperationError
                                lTagEvent.Channel = lResp.ParseUInt8(lOffset)
                                lTagEvent.TagType = lResp.ParseUInt8(lOffset)
                                ' This byte between TagType and TagSignal is read only to keep the
                                ' offset aligned.
                                lResp.ParseUInt8(lOffset)
                                lTagEvent.TagSignal = lResp.ParseUInt8(lOffset)
                                ' The ISO15693 block functions split TagInfo into a status class
                                ' in the high byte and the ISO15693 error code in the low byte.
                                lTagEvent.TagInfo = lResp.ParseUInt16(lOffset)
                                ' This is the length prefix of the tag data. For example, a body
                                ' with 8 data bytes takes 1+1+1+1+2+2+8 = 16 bytes after the
                                ' header, so the whole event takes 26 bytes.
                                Dim lArrayLength As UInt16 = lResp.ParseUInt16(lOffset)
                                lTagEvent.SetTagData(lResp.ParseBytes(lOffset, lArrayLength))
                        End Select

                        'Adds the event to the list
                        TagEvents.Add(lTagEvent)
                    Next
                    'Marks the read operation as successfully performed
                    lResult = True
                Else
                    ' With fewer than 2 bytes nothing is parsed, and the list handed back stays
                    ' empty.
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Return the result
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: RFID: READER FUNCTIONS
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the supported read mode mask.
        ''' </summary>
        ''' <param name="ReadSupportedMask">Receives the supported read mode mask.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ReadGetSupportedModeMask(ByRef ReadSupportedMask As ReadModeMask) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_CAP_READ, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            ReadSupportedMask = ReadModeMask.None

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 2 Then
                    ' A 2-byte mask at offset 0. The output stays None on failure.
                    ReadSupportedMask = lResp.GetUInt16(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the current mode mask.
        ''' </summary>
        ''' <param name="ReadMode">Receives the current read mode mask.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ReadGetModeMask(ByRef ReadMode As ReadModeMask) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_READ_MODE_GET, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            ReadMode = ReadModeMask.None

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 2 Then
                    ReadMode = lResp.GetUInt16(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Sets the reader read mode.
        ''' </summary>
        ''' <param name="ReadMode">A combination of ReadModeMask values.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ReadSetModeMask(ByVal ReadMode As ReadModeMask) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_READ_MODE_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            ' CUShort fixes the mask at 16 bits, matching the 2-byte replies of ReadGetModeMask.
            lCmd.AppendData(CUShort(ReadMode))

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Return the setting of the read mode parameter.
        ''' </summary>
        ''' <param name="ReadMode">A combination of ReadModeMask values.</param>
        ''' <param name="ParamId">The parameter id.</param>
        ''' <param name="ParamValue">Receives the parameter value.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ReadGetModeParam(ByVal ReadMode As ReadModeMask, ByVal ParamId As Byte, ByRef ParamValue As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_READ_MODE_PARAM_GET)
            Dim lResp As L400Response = Nothing

            'Initializes the output parameter
            ParamValue = 0

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            ' The mode mask is 16 bits here too, placed between the radio port and the parameter
            ' id.
            lCmd.AppendData(CUShort(ReadMode))
            lCmd.AppendData(ParamId)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 2 Then
                    ParamValue = lResp.GetUInt16(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Set a parameter of read mode options.
        ''' </summary>
        ''' <param name="ReadMode">A combination of ReadModeMask values.</param>
        ''' <param name="ParamId">The parameter id.</param>
        ''' <param name="ParamValue">The parameter value</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ReadSetModeParam(ByVal ReadMode As ReadModeMask, ByVal ParamId As Byte, ByVal ParamValue As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_READ_MODE_PARAM_GET)
            Dim lResp As L400Response = Nothing

            'Prepares the command payload
            lCmd.AppendData(_RadioPort)
            lCmd.AppendData(CUShort(ReadMode))
            lCmd.AppendData(ParamId)
            ' The value follows the parameter id as a 16-bit field, the size ReadGetModeParam
            ' reads back.
            lCmd.AppendData(ParamValue)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function ReadStart() As Boolean
            Dim lResult As Boolean = False
            ' Starts reading on the selected radio. The events are then collected with EventsPoll.
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_READ_START, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function ReadStop() As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_READ_STOP, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        Public Function ReadIsReading(ByRef Value As Boolean) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_TAG_ISREADING, _RadioPort)
            Dim lResp As L400Response = Nothing

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' On failure Value is not assigned, so the caller's value stays.
                If lResp.DataLength = 1 Then
                    Value = lResp.GetBoolean(0)
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' SECTION: RFID: ISO15693 SPECIALIZED FUNCTIONS
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Execute a command without any processing of command to execute.
        ''' </summary>
        ''' <param name="WriteCommand">Write command or a read command.</param>
        ''' <param name="RawCommand">Raw data to send.</param>
        ''' <param name="RxLength">The expected response length.</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ISO15693CmdExec(ByVal WriteCommand As Boolean, ByVal RawCommand As Byte(), ByVal RxLength As UInt16) As Boolean
            Dim lResult As Boolean = False
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_ISO15693_RAW_COMMAND)
            Dim lResp As L400Response = Nothing

            ' Payload is radio port, write flag, the raw bytes, then the expected reply length.
            lCmd.AppendData(_RadioPort)
            lCmd.AppendData(WriteCommand)
            lCmd.AppendData(RawCommand)
            lCmd.AppendData(RxLength)

            'Do we have a positive response?
            If TxRxCmd(lCmd, lResp) Then
                ' Only an empty acknowledgement counts as success, and no tag answer is returned
                ' by this function.
                If lResp.DataLength = 0 Then
                    lResult = True
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Returns the operation status
            Return (lResult)
        End Function


        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Writes to the entire tag memory.
        ''' </summary>
        ''' <param name="FirstBlock">The first block number to write.</param>
        ''' <param name="NumBlocks">The number of blocks to write.</param>
        ''' <param name="BlockData">The data to set, block size multiplied by block number.</param>
        ''' <param name="TagUID">The tag UID (optional value).</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ISO15693WriteTagBuffer(ByVal FirstBlock As Byte, ByVal NumBlocks As Integer, ByVal BlockData As Byte(), Optional ByVal TagUID As Byte() = Nothing) As Boolean
            'Must be connected to the reader
            If Not IsConnected Then Throw New InvalidOperationException(OBFUSCATE_002.Obf(OBF_STR_002.STR_130))

            'Determines the total number of bytes to parse
            Dim lBytesToParse As Integer = NumBlocks * 4
            ' ReDim Preserve sizes the local array to exactly NumBlocks * 4 bytes, dropping extra
            ' input and padding a short input with zeros. For example, NumBlocks = 3 with 10 data
            ' bytes gives 12 bytes, the last two zero. The caller's array keeps its size because
            ' the parameter is ByVal.
            ReDim Preserve BlockData(lBytesToParse - 1)

            'Initializes local variables
            Dim lBytesPosition As Integer = 0
            ' One 4-byte buffer is refilled for every block. The block size here is fixed at 4,
            ' matching the * 4 above.
            Dim lNextFourBytes As Byte() = New Byte(3) {}
            ' The loop below goes from FirstBlock up to block 63 at most and leaves early once
            ' NumBlocks blocks have been written. For example, FirstBlock 62 with NumBlocks 4
            ' writes only blocks 62 and 63 and still returns True. A FirstBlock above 63 writes
            ' nothing and returns True.
            Dim lSw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()

            'Executes a loop for each block
            For A As Byte = FirstBlock To 63
                'Copy the next block into a four-bytes array (Block size always equals 4 for the UHM4).
                Array.Copy(BlockData, lBytesPosition, lNextFourBytes, 0, 4)
                lBytesPosition = lBytesPosition + 4

                'Performs the write operation, return immediately on error
                If Not ISO15693WriteSingleBlock(A, lNextFourBytes, TagUID) Then
                    ' The loop stops at the first failed block. Blocks written before it stay on
                    ' the tag, and the status properties describe the block that failed.
                    Return (False)
                End If

                'Did I reach the last block/byte?
                If lBytesPosition >= lBytesToParse Then Exit For
            Next

            'Marks the operation as succesfull 
            lSw.Stop()
            ' Replaces the timing of the last single-block command with the duration of the whole
            ' loop. After an early return, the value is the timing of the failing block instead.
            _LastCommandTime = lSw.ElapsedMilliseconds
            Return (True)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Writes a single block to a tag.
        ''' </summary>
        ''' <param name="BlockToWrite">The block number to write to.</param>
        ''' <param name="Data">The data to write to the block.</param>
        ''' <param name="TagUID">The tag UID (optional value).</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ISO15693WriteSingleBlock(ByVal BlockToWrite As Byte, ByVal Data As Byte(), Optional ByVal TagUID As Byte() = Nothing) As Boolean
            'Sanity check
            If (TagUID IsNot Nothing AndAlso TagUID.Length <> 8) Then Throw New ArgumentNullException(OBFUSCATE_002.Obf(OBF_STR_002.STR_132), OBFUSCATE_002.Obf(OBF_STR_002.STR_133))

            'Prepares the command instance using the correct command payload
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_ISO15693_WRITE)

            'Prepare the payload
            lCmd.AppendData(_RadioPort)
            ' Payload order is radio port, block number, address mode, the optional 8-byte UID,
            ' then the block data.
            lCmd.AppendData(BlockToWrite)
            ' IIf evaluates both enum values and returns an Object, and CByte narrows the chosen
            ' one to the mode byte. The UID bytes follow only when this byte says
            ' AddressedCommand, so the two must change together.
            lCmd.AppendData(CByte(IIf(TagUID Is Nothing, AddressMode.NoAddressing, AddressMode.AddressedCommand)))
            If TagUID IsNot Nothing Then lCmd.AppendData(TagUID)
            ' The length of Data is not checked here. ISO15693WriteTagBuffer always passes exactly
            ' 4 bytes.
            lCmd.AppendData(Data)

            'Try to send the command and process the response
            Dim lResp As L400Response = Nothing
            ' An empty acknowledgement only means the reader accepted the command. The tag result
            ' comes back as an event and is fetched by the poll below.
            If TxRxCmd(lCmd, lResp) Then
                'Do we have a positive response?
                If (lResp.DataLength = 0) Then
                    'Now poll the reader, the returned event must be a Tag READ
                    Dim lEvents As List(Of TagEvent) = New List(Of TagEvent)
                    Dim lBufferEmpty As Boolean = False
                    ' Only one poll is made and only its first event is examined. Any further
                    ' events returned by this poll are dropped with the local list.
                    If EventsPoll(lEvents, lBufferEmpty) AndAlso lEvents.Count > 0 Then
                        ' An empty poll, or a first event that is not TagRead, falls through to
                        ' the general False return at the end.
                        Select Case (lEvents(0).EventType)
                            'Process the error code first
                            Case TagEventType.TagRead
                                ' Set before the checks so that every failure path below reports
                                ' ISO15693Error. Only a zero ISO15693 code switches it back to
                                ' OKAY.
                                _LastStatus = StatusCodes.ISO15693Error
                                ' For example, TagInfo &H0000 is class 0 with code 0, which is a
                                ' success. &H0012 is class 0 with ISO15693 code &H12, which is a
                                ' failure. &H0100 is class 1.
                                Select Case (lEvents(0).TagInfo >> 8) 'Shift out the ISO15693/ISO18000-3 status
                                    Case 0
                                        'Stores the ISO15693 error code
                                        _LastISO15693ErrorCode = CByte(lEvents(0).TagInfo And &HFF)
                                        ' Only the low byte is kept. It stays stored until the
                                        ' next ISO15693 block operation replaces it.
                                        If (_LastISO15693ErrorCode = 0) Then
                                            _LastStatus = StatusCodes.OKAY
                                            Return (True)
                                        Else
                                            Return (False)
                                        End If
                                    ' Classes 1 to 3 and any other class return False without
                                    ' storing a new ISO15693 code, so LastISO15693ErrorCode still
                                    ' holds the earlier value.
                                    Case 1 'ISO18000-3 Tag Response time
                                        Return (False)
                                    Case 2 'ISO18000-3 Tag Response collision
                                        Return (False)
                                    Case 3 'ISO18000-3 reader command timeout 
                                        Return (False)
                                    Case Else 'unsupported error
                                        Return (False)
                                End Select
                        End Select
                    End If
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Indicates a general error
            Return (False)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Writes multiple blocks to a tag.
        ''' </summary>
        ''' <param name="FirstBlock">The first block number to write.</param>
        ''' <param name="NumberOfBlocks">The number of blocks to write.</param>
        ''' <param name="Data">The data to set, block size multiplied by block number.</param>
        ''' <param name="TagUID">The tag UID (optional value).</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ISO15693WriteMultipleBlocks(ByVal FirstBlock As Byte, ByVal NumberOfBlocks As Byte, ByVal Data As Byte(), Optional ByVal TagUID As Byte() = Nothing) As Boolean
            'Sanity check
            If (TagUID IsNot Nothing AndAlso TagUID.Length <> 8) Then Throw New ArgumentNullException(OBFUSCATE_002.Obf(OBF_STR_002.STR_132), OBFUSCATE_002.Obf(OBF_STR_002.STR_133))
            'Prepares the command payload
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_ISO15693_WRITE_MULTI)
            ' Same layout as the single-block write, with the block count placed right after
            ' FirstBlock.
            lCmd.AppendData(_RadioPort)
            lCmd.AppendData(FirstBlock)
            lCmd.AppendData(NumberOfBlocks)
            lCmd.AppendData(CByte(IIf(TagUID Is Nothing, AddressMode.NoAddressing, AddressMode.AddressedCommand)))
            If TagUID IsNot Nothing Then lCmd.AppendData(TagUID)
            ' The length of Data is not compared with NumberOfBlocks here. The reader receives
            ' whatever length is passed.
            lCmd.AppendData(Data)

            'Try to send the command and process the response
            Dim lResp As L400Response = Nothing
            If TxRxCmd(lCmd, lResp) Then
                'Do we have a positive response?
                If (lResp.DataLength = 0) Then
                    'Now poll the reader, the returned event must be a Tag READ
                    Dim lEvents As List(Of TagEvent) = New List(Of TagEvent)
                    Dim lBufferEmpty As Boolean = False
                    If EventsPoll(lEvents, lBufferEmpty) AndAlso lEvents.Count > 0 Then
                        Select Case (lEvents(0).EventType)
                            'Process the error code first
                            Case TagEventType.TagRead
                                ' The class and code are split the same way as in the single-block
                                ' write. Here the tag result does not change _LastStatus, so
                                ' callers need the return value and LastISO15693ErrorCode to tell
                                ' success from failure.
                                Select Case (lEvents(0).TagInfo >> 8) 'Shift out the ISO15693/ISO18000-3 status
                                    Case 0
                                        'Stores the ISO15693 error code
                                        _LastISO15693ErrorCode = CByte(lEvents(0).TagInfo And &HFF)
                                        ' Zero in the low byte is the only success case.
                                        If (_LastISO15693ErrorCode = 0) Then
                                            Return (True)
                                        Else
                                            Return (False)
                                        End If
                                    Case 1 'ISO18000-3 Tag Response time
                                        Return (False)
                                    Case 2 'ISO18000-3 Tag Response collision
                                        Return (False)
                                    Case 3 'ISO18000-3 reader command timeout 
                                        Return (False)
                                    Case Else 'unsupported error
                                        Return (False)
                                End Select
                        End Select
                    End If
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Indicates a general error
            Return (False)
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Reads multiple blocks from a tag.
        ''' </summary>
        ''' <param name="FirstBlock">The starting block (0 - end).</param>
        ''' <param name="NumberOfBlocks">The number of blocks to read (1 - 256 - Starting Block).</param>
        ''' <param name="Data">The data to return</param>
        ''' <param name="TagUID">The tag UID (optional value).</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Public Function ISO15693ReadMultipleBlocks(ByVal FirstBlock As Byte, ByVal NumberOfBlocks As Byte, ByRef Data As Byte(), Optional ByVal TagUID As Byte() = Nothing) As Boolean
            'Sanity check
            If (TagUID IsNot Nothing AndAlso TagUID.Length <> 8) Then Throw New ArgumentNullException(OBFUSCATE_002.Obf(OBF_STR_002.STR_132), OBFUSCATE_002.Obf(OBF_STR_002.STR_133))
            'Prepares the command payload
            Dim lCmd As L400Command = New L400Command(CommandId.CMD_ISO15693_READ_MULTI)
            lCmd.AppendData(_RadioPort)
            lCmd.AppendData(FirstBlock)
            lCmd.AppendData(NumberOfBlocks)
            lCmd.AppendData(CByte(IIf(TagUID Is Nothing, AddressMode.NoAddressing, AddressMode.AddressedCommand)))
            If TagUID IsNot Nothing Then lCmd.AppendData(TagUID)
            lCmd.AppendData(False)

            'Try to send the command and process the response
            Dim lResp As L400Response = Nothing
            If TxRxCmd(lCmd, lResp) Then
                'Do we have a positive response?
                If (lResp.DataLength = 0) Then
                    'Now poll the reader, the returned event must be a Tag READ
                    Dim lEvents As List(Of TagEvent) = New List(Of TagEvent)
                    Dim lBufferEmpty As Boolean = False
                    ' Only the first event of a single poll is examined, as in the write
                    ' functions.
                    If EventsPoll(lEvents, lBufferEmpty) AndAlso lEvents.Count > 0 Then
                        Select Case (lEvents(0).EventType)
                            'Process the error code first
                            Case TagEventType.TagRead
                                Select Case (lEvents(0).TagInfo >> 8) 'Shift out the ISO15693/ISO18000-3 status
                                    Case 0
                                        'Stores the ISO15693 error code
                                        _LastISO15693ErrorCode = CByte(lEvents(0).TagInfo And &HFF)
                                        If (_LastISO15693ErrorCode = 0) Then
                                            ' Data is filled only on this path. On every path that
                                            ' returns False, Data keeps the value the caller
                                            ' passed in.
                                            lEvents(0).GetTagData(Data)
                                            Return (True)
                                        Else
                                            Return (False)
                                        End If
                                    Case 1 'ISO18000-3 Tag Response time
                                        Return (False)
                                    Case 2 'ISO18000-3 Tag Response collision
                                        Return (False)
                                    Case 3 'ISO18000-3 reader command timeout 
                                        Return (False)
                                    Case Else 'unsupported error
                                        Return (False)
                                End Select
                        End Select
                    End If
                Else
                    _LastStatus = StatusCodes.InvalidReplyLength
                End If
            End If

            'Indicates a general error
            Return (False)
        End Function

        ''' =====================================================================================================================================
        ''' <summary>
        ''' INTERNAL IMPLEMENTATION (PRIVATE FUNCTIONS)
        ''' </summary>
        ''' =====================================================================================================================================

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Converts an L400 status code into a string.
        ''' </summary>
        ''' <param name="Status">The status code.</param>
        ''' <returns>A string describing the input status code.</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Private Function StatusCodeToStr(ByVal Status As StatusCodes) As String
            '-----------------
            'Gateway messages
            '-----------------
            Select Case (Status)
                Case StatusCodes.OKAY : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_052))
                Case StatusCodes.COMMNOTACTIVE : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_053))
                Case StatusCodes.COMMBUFFEREMPTY : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_054))
                Case StatusCodes.COMMFAILEDCRC : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_055))
                Case StatusCodes.COMMREADERERROR : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_056))
                Case StatusCodes.COMMPORTERROR : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_057))
                Case StatusCodes.COMMINVPAR : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_058))
                ' The text is built when LastStatusMessage is read. It uses whatever ISO15693 code
                ' is stored at that moment, which a later block operation may already have
                ' replaced.
                Case StatusCodes.ISO15693Error : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_059) + ISO15693.Functions.ErrorIdToString(_LastISO15693ErrorCode))
                ' Codes with the top bit of a 16-bit value set are reader error ids. For example,
                ' &H8005 is 32773 and is looked up as ErrorId 32773. The range guarantees that
                ' CUShort cannot overflow.
                Case 32768 To 65535 : Return (Misc.ErrorIdToString(CType(CUShort(Status), ErrorId)))
                ' Any other code gets its decimal value appended to the generic text. For example,
                ' status 42 ends in "42".
                Case Else : Return (OBFUSCATE_002.Obf(OBF_STR_002.STR_060) + CStr(CInt(Status)))
            End Select
        End Function

        ''' -------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Endpoint receiving a command from the client and forwarding it to the reader. The function will block until the specified timeout 
        ''' expires or if the response is available.
        ''' </summary>
        ''' <param name="Command">The command to send</param>
        ''' <param name="Response">Receives the command response</param>
        ''' <returns>True if the operation succeeds (ensure you call the [LastStatusMessage] property to check the operation result)</returns>
        ''' -------------------------------------------------------------------------------------------------------------------------------------
        Private Function TxRxCmd(ByVal Command As L400Command, ByRef Response As L400Response) As Boolean
            'Must be connected to the reader
            If (Not _StxGW.IsConnected) Then Throw New InvalidOperationException(OBFUSCATE_002.Obf(OBF_STR_002.STR_130))

            'Initializes the output parameter and the local result
            Dim lResult As Boolean = False
            ' Cleared first so a failed exchange never hands back a response from an earlier
            ' command. Callers read Response only after a True result, when it is set.
            Response = Nothing

            ' Only this block is guarded. An exception from the gateway, from building the
            ' response or from logging is logged as critical and swallowed, so the caller gets
            ' False. In that case _LastStatus and _LastCommandTime keep the values left by the
            ' previous command.
            Try
                'Creates a stopwatch which starts counting when the command is sent
                Dim lSw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()

                'Now transmit the command
                Log_Msg(OBFUSCATE_002.Obf(OBF_STR_002.STR_061), Command)
                ' A False from TxCommand is reported as COMMBUFFEREMPTY and no receive is
                ' attempted.
                If (_StxGW.TxCommand(Command)) Then
                    'Now wait for the response (or a time-out)
                    Response = L400Response.Create(_StxGW.RxResponse(_RxTimeOut_ms))
                    ' When no response object comes back from the wait of _RxTimeOut_ms, the
                    ' status is COMMNOTACTIVE and the command id is logged.
                    If (Response IsNot Nothing) Then
                        Log_Msg(OBFUSCATE_002.Obf(OBF_STR_002.STR_062), Response)
                        ' Error replies carry the reader status in PayloadId, and it is cast
                        ' straight into StatusCodes. Reader error numbers and StatusCodes values
                        ' therefore share one numbering, and StatusCodeToStr sends the 32768 to
                        ' 65535 range to the reader ErrorId table.
                        If (Not Response.IsError) Then 'Checks for an error response
                            ' A reply that is not an error must carry the same payload id as the
                            ' command. If it carries any other id, the result is UnexpectedReply
                            ' and False, even though a frame arrived.
                            If (CUShort(Response.PayloadId) = Command.PayloadId) Then 'If not verifies the payload type
                                ' OKAY is set only here. Each wrapper may still replace it with
                                ' InvalidReplyLength or UnexpectedReply after checking the data
                                ' length of this reply.
                                _LastStatus = StatusCodes.OKAY
                                lResult = True
                            Else
                                _LastStatus = StatusCodes.UnexpectedReply
                            End If
                        Else
                            'Error response received from the device
                            _LastStatus = CType(Response.PayloadId, StatusCodes)
                        End If
                    Else
                        _LastStatus = StatusCodes.COMMNOTACTIVE
                        Logger.AppLogger.LogMsg(Logger.LogLevel.Error, OBFUSCATE_002.Obf(OBF_STR_002.STR_063), Misc.CommandIdToString(Command.CmdId))
                    End If
                Else
                    _LastStatus = StatusCodes.COMMBUFFEREMPTY
                    Logger.AppLogger.LogMsg(Logger.LogLevel.Error, OBFUSCATE_002.Obf(OBF_STR_002.STR_064), Misc.CommandIdToString(Command.CmdId))
                End If

                'Sets the command duration
                lSw.Stop()
                ' Covers the send and the wait for the reply, including a wait that ran out. It is
                ' not updated when an exception is caught above.
                _LastCommandTime = lSw.ElapsedMilliseconds

            Catch ex As Exception
                Logger.AppLogger.LogMsg(Logger.LogLevel.Critical, OBFUSCATE_002.Obf(OBF_STR_002.STR_065), ex.Message)
            End Try

            'Returns the result
            Return (lResult)
        End Function

        Private Shared Sub Log_Msg(ByVal Title As String, ByVal Payload As StxNGPayload)
        End Sub
    End Class
End Namespace
