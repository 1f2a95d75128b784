Namespace RFID.DalmeLix.S002

    ''' <summary>
    ''' S0xx command ids (frame id of a request, below 128). A name holding SUP is the S003 name of the
    ''' same id (see S002Support.CommandIdToString).
    ''' </summary>
    Public Enum CommandId As Byte
        ResetReader = &H1
        ReadReaderId1 = &H2
        ReadReaderId2 = &H3
        TurnRFOn = &H4
        TurnRFOff = &H5
        SetTagType = &H6
        ScanRF = &H7
        ScanRFSUP = &H7
        SetAndGetGPIO = &H8
        ReadTagID = &H9
        ReadTagC = &HA
        TagitISO = &HB
        ISOAlikeWritingTimings = &HC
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
        ErrorWithWriteChecking = &H89
        ImpossibleWriteDataBlock7Page3 = &H8A
        LockedAccessC240 = &H8B
        ErrorInTemporaryInhibitionWakeUp = &H8C
        Collision = &H8D
        ImpossibleReadAfterWrite = &H8E
        IncorrectLocationNumberC270 = &H8F
        TagITCommandUnavailable = &H90
        TagITBlockCanNotBeAccessed = &H91
        TagITBlockIsWriteProtected = &H92
        FailureDuringTagITBlockLock = &H93
        TooManyC220ChipsInTheFieldToWrite = &H94
        FailedSecurityCheck = &H95
        LoginFailed = &H96
        ClearAccessRightsFailed = &H97
        TagITGetChipVersionCommandFailed = &H98
        UnknownTag = &H99
        IncorrectNumberOfPages = &H9A
        InvalidNumberOfPagesBlocks = &H9B
        IncompatibleNumberOfPages = &H9C
        EitherPassword = &H9D
        IncorrectChipConfiguration = &H9E
        SynchronizationTimeOut = &H9F
        RFIsNotOn = &HA0
        StandaloneModeCommandError = &HA1
        StandaloneModeIOError = &HA2
        CommandFailedBecauseTheEEPROMIsFaulty = &HA3
        RFIsInLowPower = &HA4
        CommandNotAllowed = &HA5
        NoChipToScan = &HA6
        NoPinsAllocated = &HA7
        UnknownCommand = &HF0
        IncorrectSetup = &HF1
        ImpossibleInTriggerMode = &HF2
        IncorrectNumberOfData = &HF3
        MissingLEDControlOperandField = &HF4
    End Enum

    ''' <summary>Tag types for SetTagType; CAuto asks the reader to detect the type, ALLTags enables all.</summary>
    Public Enum TagType As Byte
        NoTag = 0
        C210 = 1
        C220 = 2
        C240 = 3
        C270 = 4
        C320 = 5
        TagIT = 6
        ISO15693 = 7
        CAuto = &HFE
        ALLTags = &HFF
    End Enum

    ''' <summary>C270 block read: by time slot (selected) or by family code and application (unselected).</summary>
    Public Enum C270ReadType As Byte
        SelectedRW = 1
        UnselectedRW = 2
    End Enum

    ''' <summary>Request-type byte sent ahead of an ISO 15693 command in a TagitISO request.</summary>
    <Flags()>
    Public Enum S002ISO15693RequestType As Byte
        StandardRequest = 0
        AlikeWritingRequest = 1
        UseSavedAirProtocol = 2
    End Enum

    ''' <summary>Reader model, byte 3 of the ReadReaderId1 reply; 0 is the first S002, without ISO 15693.</summary>
    Public Enum S00xReader As Byte
        S002 = 0
        S002ROHS = 1
        S003 = 3
    End Enum

End Namespace
