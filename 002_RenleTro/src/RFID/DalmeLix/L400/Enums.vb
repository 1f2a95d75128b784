Namespace RFID.DalmeLix.L400

    ''' <summary>
    ''' Payload ids of the L400 commands, all below &amp;H8000 (L400Response.IsError treats the
    ''' upper half as error ids). A setting is read and written with the same *_GET id: an empty
    ''' (or key-only) payload reads it, a payload carrying the value writes it.
    ''' </summary>
    Public Enum CommandId As UShort
        'System management
        CMD_SYSMGT_SYSINFO_GET = &H101
        CMD_SYSMGT_COM_BRATE_GET = &H102
        CMD_SYSMGT_COM_STATUS_GET = &H103
        CMD_SYSMGT_USB_STATUS_GET = &H104
        CMD_SYSMGT_ETHNET_NFO_GET = &H105
        CMD_SYSMGT_ETHNET_STATUS_GET = &H106
        CMD_SYSMGT_HEARTBEAT_GET = &H107
        CMD_SYSMGT_STX2_PORTS_GET = &H108
        CMD_SYSMGT_STX2_PORTS_STATUS_GET = &H109

        'Local interface
        CMD_LOCAL_UI_BACKLGHT_GET = &H201
        CMD_LOCAL_UI_LCD_GET = &H202
        CMD_LOCAL_UI_LCD_DISPLAY = &H203
        CMD_LOCAL_UI_KEYPAD_READ = &H204

        'Real-time clock
        CMD_RTC_CONFIG_GET = &H301

        'Passwords
        CMD_PWD_CHECK_CONFIG_GET = &H401
        CMD_PWD_CHECK_STATUS_GET = &H402
        CMD_PWD_SET = &H403
        CMD_PWD_LOGIN = &H404
        CMD_PWD_LOGOUT = &H405

        'Diagnostics
        CMD_DIAG_SPEED_BENCH = &H501
        CMD_DIAG_REBOOT = &H502

        'Radio management
        CMD_RADIO_GET_COUNT = &H1001
        CMD_RADIO_INFO = &H1002
        CMD_RADIO_CFG_SAVE = &H1003
        CMD_RADIO_CFG_LOAD = &H1004
        CMD_RADIO_CFG_FACTORY = &H1005
        CMD_RADIO_CHAN_STATUS_GET = &H1006

        'RF and multiplexer
        CMD_RF_CFG_GET = &H1101
        CMD_RF_TURN_ON = &H1102
        CMD_RF_TURN_OFF = &H1103
        CMD_RF_IS_ON = &H1104
        CMD_RF_UHF_PATTERN_CLEAR = &H1111
        CMD_RF_UHF_PATTERN_COUNT_GET = &H1112
        CMD_RF_UHF_PATTERN_GET = &H1113
        CMD_RF_UHF_PATTERN_SET = &H1114

        'Tags, events and reading
        CMD_TAG_TYPE_GET = &H1201
        CMD_TAG_EVENT_SUPPORTED_MASK_GET = &H1202
        CMD_TAG_EVENT_MASK_GET = &H1203
        CMD_TAG_CAP_READ = &H1204
        CMD_TAG_READ_MODE_GET = &H1205
        CMD_TAG_READ_MODE_PARAM_GET = &H1206
        CMD_TAG_READ_START = &H1207
        CMD_TAG_READ_STOP = &H1208
        CMD_TAG_ISREADING = &H1209
        CMD_READER_POLL = &H1210

        'ISO 15693
        CMD_ISO15693_RAW_COMMAND = &H1301
        CMD_ISO15693_WRITE = &H1302
        CMD_ISO15693_WRITE_MULTI = &H1303
        CMD_ISO15693_READ_MULTI = &H1304
    End Enum

    ''' <summary>
    ''' Error ids the reader answers with instead of the command id (from &amp;H8000).
    ''' </summary>
    Public Enum ErrorId As UShort
        UnknownCommand = &H8000
        WrongNumberOfParameters = &H8001
        CommandParameterOutOfRange = &H8002
        CommandNotExecutableInContext = &H8003
        AccessDenied = &H8004
        WrongPassword = &H8005
        TooManyParameters = &H8006
        ErrorWritingReadingNVRAM = &H8007
        RadioSubsystemStopped = &H8010
        RadioSubsystemIsBusy = &H8011
        RadioSubsystemTimeout = &H8012
        UnknownRadioSubsystem = &H8013
        FrontEndError0 = &H8020
        FrontEndError1 = &H8021
        FrontEndError2 = &H8022
        NoEventSelected = &H8030
        TagNewSortingDepth = &H8031
        TagInOutSortingDepth = &H8032
        RFFieldIsOFF = &H8040
        CanNotReceiveEmittingChannel = &H8041
        TagNotSupported = &H8042
        RFSynchronizationClockLost = &H8043
        MultiplexerIsEmpty = &H8050
        MultiplexerIsFull = &H8051
        TooManyReceivers = &H8052
        TooManyEmitters = &H8053
        FirmwareUpgradeError0 = &H8060
        FirmwareUpgradeError1 = &H8061
        FirmwareUpgradeError2 = &H8062
        FirmwareUpgradeError3 = &H8063
    End Enum

    ''' <summary>
    ''' Outcome of the last L400Comm operation: OKAY, the link errors (negative), the reply
    ''' checks (small positive numbers), or a reader ErrorId cast into this type (&amp;H8000 up).
    ''' </summary>
    Public Enum StatusCodes As Integer
        OKAY = 0
        COMMNOTACTIVE = -1
        COMMBUFFEREMPTY = -2
        COMMFAILEDCRC = -3
        COMMREADERERROR = -4
        COMMPORTERROR = -5
        COMMINVPAR = -6
        ISO15693Error = 1
        InvalidReplyLength = 2
        UnexpectedReply = 3
    End Enum

    ''' <summary>Tag protocols (one byte on the wire).</summary>
    Public Enum TagType As Byte
        ISO15693 = 1
        C270 = 2
        C370 = 3
    End Enum

    ''' <summary>Events the reader reports (32-bit mask).</summary>
    <Flags()>
    Public Enum TagEventMask As UInteger
        None = 0
        TagNew = &H1
    End Enum

    ''' <summary>Read modes (16-bit mask).</summary>
    <Flags()>
    Public Enum ReadModeMask As UShort
        None = 0
        Multiplexer = &H1
    End Enum

    ''' <summary>Serial rate codes (one byte on the wire).</summary>
    Public Enum BaudRates As Byte
        BAUD_115200 = 4
    End Enum

    ''' <summary>What the LCD shows.</summary>
    Public Enum LCDMode As Byte
        OFF = 0
        UserMessage = 1
    End Enum

    ''' <summary>LCD line of a user message.</summary>
    Public Enum LCDLine As Byte
        FirstLine = 0
        SecondLine = 1
    End Enum

    ''' <summary>Password access levels.</summary>
    Public Enum AccessLevel As Byte
        Anonymous = 0
        Supervisor = 1
        Maintenance = 2
    End Enum

    ''' <summary>Type of an event handed back by EventsPoll.</summary>
    Public Enum TagEventType As Byte
        TagRead = 1
        TagWritten = 2
        TagLocked = 3
        OperationError = 4
    End Enum

    ''' <summary>Whether an ISO 15693 command carries the tag UID.</summary>
    Public Enum AddressMode As Byte
        NoAddressing = 0
        AddressedCommand = 1
    End Enum

End Namespace
