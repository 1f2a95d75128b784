Namespace RFID.DalmeLix.Px

    ''' <summary>
    ''' Px command ids (frame id of a request, below &H80). A command that both reads and sets a value
    ''' has one id under a Get_ and a Set_ name (see PxSupport.CommandIdToString); GetIO also sets the
    ''' output when data is sent with it.
    ''' </summary>
    Public Enum CommandId As Byte
        Reset = &H1
        GetReaderInfo = &H2
        TurnRFOn = &H3
        TurnRFOff = &H4
        GetOutputPowerLevel = &H5
        GetStandAloneSettings = &H6
        DetectChipType = &H7
        Get_IO = &H8
        Set_IO = &H8
        GetIO = &H8
        Inventory = &H9
        PassThrough = &HA
    End Enum

    ''' <summary>
    ''' Error ids a reader sends in place of the echoed command id; an id above &H7F marks an error reply.
    ''' Numbered from &H80 in the order the ErrorIdToString texts list them; the command-level errors
    ''' (unknown command, setup, trigger mode, data count, LED operand) sit apart from &HF0.
    ''' </summary>
    Public Enum ErrorId As Byte
        EEPROMFailure = &H80
        NonValidTagATR = &H81
        NoTagDetected = &H82
        MillerPeriodSuperiorToTheMaximumValue = &H83
        MillerPeriodSuperiorToTheMinimumValue = &H84
        NoChipFoundInField = &H85
        CanNotReadTheChip = &H86
        FrameDisappeared = &H87
        IncorrectPassword = &H88
        WriteError = &H89
        ImpossibleWriteDataBlock7Page3 = &H8A
        LockedAccessToTag = &H8B
        ErrorInTemporaryInhibitionWakeUp = &H8C
        Collision = &H8D
        ImpossibleReadAfterWrite = &H8E
        IncorrectLocationNumberC270 = &H8F
        TooManyC220ChipsInTheFieldToWrite = &H90
        FailedSecurityCheck = &H91
        LoginFailed = &H92
        ClearAccessRightsFailed = &H93
        UnknownTag = &H94
        ReadBufferFull = &H95
        InvalidNumberOfPagesBlocks = &H96
        IncompatibleNumberOfPages = &H97
        EitherPassword = &H98
        IncorrectChipConfiguration = &H99
        SynchronizationTimeOut = &H9A
        RFIsNotOn = &H9B
        UnstableReceiver = &H9C
        StandaloneModeCommandError = &H9D
        StandaloneModeIOError = &H9E
        CommandFailedBecauseTheEEPROMIsFaulty = &H9F
        RFIsInLowPower = &HA0
        CommandNotAllowed = &HA1
        NoChipToScan = &HA2
        NoConverterValue = &HA3
        C240PasswordNotSet = &HA4
        NoPinsAllocated = &HA5
        UnknownCommand = &HF0
        IncorrectSetup = &HF1
        ImpossibleInTriggerMode = &HF2
        IncorrectNumberOfData = &HF3
        MissingLEDControlOperandField = &HF4
    End Enum

    ''' <summary>Chip types reported by DetectChipType.</summary>
    Public Enum TagType As Byte
        NoTag = 0
        C210 = 1
        C220 = 2
        C240 = 3
        C270 = 4
        C320 = 5
    End Enum

    ''' <summary>Request-type byte sent ahead of an ISO 15693 command in a PassThrough request.</summary>
    <Flags()>
    Public Enum PxISO15693CommandFlags As Byte
        None = 0
        WaitReply = 1
        WriteRequest = 2
        InventoryRequest = 4
    End Enum

End Namespace
