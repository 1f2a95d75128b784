Namespace RFID.Impinj

    ''' <summary>
    ''' Category of a Mach1 frame: the low four bits of the message type byte that follows the
    ''' start of frame.
    ''' </summary>
    Public Enum CommandSetCodes As Byte
        ''' <summary>
        ''' Mach1Frame.Category keeps only the low four bits of the type byte. A management
        ''' notification, whose type byte &amp;H20 has the notification flag set, therefore still
        ''' reads as 0 here.
        ''' </summary>
        ManagementCmdSet = &H0
        ''' <summary>
        ''' A type byte of &amp;H21 masks to 1 and is an operation-set notification. &amp;H01 is an
        ''' operation command or its response.
        ''' </summary>
        OperatingCmdSet = &H1
        ''' <summary>
        ''' &amp;HF is the largest value the four-bit mask can give. Frames in this category carry
        ''' the reader's rejection of a frame, as InvalidCommandNtf reads it.
        ''' </summary>
        Mach1ProtocolError = &HF
    End Enum

    ''' <summary>Message ids of the management command set (MCS).</summary>
    Public Enum ManagementCmdCodes As Byte
        ''' <summary>
        ''' Command ids are only unique within a category. BuildFrameHeader joins the two, so
        ''' GetReaderInfo gives &amp;H0001, and operation id 1 (SetRegulatoryRegion) gives
        ''' &amp;H0101.
        ''' </summary>
        GetMCSVersion = &H0
        GetReaderInfo = &H1
        BootModem = &H2
        ShutdownModem = &H3
        GetModemState = &H4
        SetStatusReport = &H5
        SetTCPConnectionOptions = &H6
        GetTCPConnectionOptions = &H7
    End Enum

    ''' <summary>Message ids of the management notifications.</summary>
    Public Enum ManagementNtfCodes As Byte
        ''' <summary>
        ''' Notification ids are numbered on their own. BootModem is 2 both here and among the
        ''' commands, and only the notification flag in the type byte tells the two apart.
        ''' </summary>
        SocketConnectionStatus = &H0
        SystemError = &H1
        BootModem = &H2
        TemperatureAlert = &H3
        GPIAlert = &H4
        StatusReport = &H5
    End Enum

    ''' <summary>Message ids of the operation command set (OCS).</summary>
    Public Enum OperationCmdCodes As Byte
        ''' <summary>
        ''' Mach1Frame has a constructor overload for these ids. Paired with OperatingCmdSet,
        ''' StartInventory sends type byte &amp;H01 and id &amp;H0A, so its MessageId is &amp;H010A.
        ''' </summary>
        GetOCSVersion = &H0
        SetRegulatoryRegion = &H1
        SetTxPower = &H2
        GetTxPower = &H3
        SetAntenna = &H4
        GetAntenna = &H5
        CheckAntenna = &H6
        SetGen2Params = &H7
        SetInventoryReport = &H8
        SetRxConfig = &H9
        StartInventory = &HA
        InventoryContinue = &HB
        StopModem = &HC
        ReportInventory = &HD
        TagRead = &HE
        TagWrite = &HF
        TagLock = &H10
    End Enum

    ''' <summary>Message ids of the operation notifications.</summary>
    Public Enum OperationNtfCodes As Byte
        ''' <summary>
        ''' InventoryNtf parses payloads of this kind: EPC bytes and an optional antenna mask.
        ''' </summary>
        Inventory = &H0
        InventoryStatus = &H1
        ModemStopped = &H2
        AccumulationStatus = &H3
        AntennaAlert = &H4
        CheckAntenna = &H5
        RFSurvey = &H6
        SetRegulatoryRegion = &H7
        TagRead = &H8
        TagWrite = &H9
        TagLock = &HA
        TagKill = &HB
        TagCustom = &HC
    End Enum

    ''' <summary>
    ''' Ids of the optional Gen2 parameters, as Gen2Parameters.Parse reads them.
    ''' </summary>
    Public Enum ParamChoice As Byte
        ModemModulation = &H1
        Tari = &H2
        PIE = &H3
        PW = &H4
        TtoRLinkFreq = &H5
        TtoRLinkMod = &H6
        HandleReporting = &H7
        DivideRatio = &H8
        ModeId = &H9
        InventorySearchMode = &HA
    End Enum

    ''' <summary>
    ''' Values 0 to 3 are the four sessions by number; 4 falls outside them.
    ''' </summary>
    Public Enum SessionCode As Byte
        Session0 = 0
        Session1 = 1
        Session2 = 2
        Session3 = 3
        UnmodulatedCW = 4
    End Enum

    Public Enum AutoSetCode As Byte
        None = 0
        SelfConfiguredByModem = 1
    End Enum

    Public Enum ModemModulationCode As Byte
        DSB_ASK = 0
        SSB_ASK = 1
        PR_ASK = 2
    End Enum

    Public Enum TariCode As Byte
        US_6_25 = 0
        US_12_5 = 1
        US_25 = 2
    End Enum

    Public Enum PIECode As Byte
        P_1_5_vs_1 = 0
        P_2_vs_1 = 1
    End Enum

    Public Enum PWCode As Byte
        [Short] = 0
        [Long] = 1
    End Enum

    Public Enum TtoRLinkFreqCode As Byte
        HZ_40K = 0
        HZ_160K = 1
        HZ_250K = 2
        HZ_320K = 3
        HZ_640K = 4
    End Enum

    Public Enum TtoRLinkModCode As Byte
        FM0 = 0
        Miller2 = 1
        Miller4 = 2
        Miller8 = 3
    End Enum

    Public Enum HandleReportingCode As Byte
        DontReportTagHandle = 0
        ReportTagHandle = 1
    End Enum

    Public Enum DivideRatioCode As Byte
        R_8 = 0
        R_64_3 = 1
    End Enum

    ''' <summary>
    ''' Unlike the byte-sized codes around it, this enum's underlying type is two bytes wide.
    ''' </summary>
    Public Enum ModeIdCode As UInt16
        MaxThroughput = 0
        HybridMode = 1
        DenseReaderM4 = 2
        DenseReaderM8 = 3
        MaxMiller = 4
    End Enum

    Public Enum InventorySearchModeCode As Byte
        ReaderSelected = 0
        SingleTargetInventory = 1
        DualTargetInventory = 2
        SingleTargetWithSuppression = 3
    End Enum

    ''' <summary>
    ''' Two bytes wide, like ModeIdCode.
    ''' </summary>
    Public Enum RegulatoryRegion As UInt16
        Region_USA = 0
        Region_USA_FixedPower = 1
        Region_ETSI_EN_302_208 = 2
        Region_ETSI_EN_300_220 = 3
    End Enum

    ''' <summary>
    ''' InvalidCommandNtf reads its state byte as this enum. CType does not check the byte, so an
    ''' unlisted value becomes an unnamed member.
    ''' </summary>
    Public Enum ModemStates As Byte
        Off = 0
        Idle = 1
        Inventory = 2
        TagAccess = 3
    End Enum

    Public Enum ReportInventoryResult As Byte
        Success = 0
        Failed = 1
    End Enum

    ''' <summary>
    ''' Outcome of the last exchange with the reader (not a wire value).
    ''' </summary>
    Public Enum CommandStatusCodes As Integer
        ''' <summary>
        ''' Only Success is numbered explicitly. The rest take 1 to 5 in order of declaration, so
        ''' inserting a member renumbers every one after it.
        ''' </summary>
        Success = 0
        InvalidResponse
        ResponseTimeout
        CommandNtfNotReceived
        CommandFailed
        InvalidCommand
    End Enum

End Namespace
