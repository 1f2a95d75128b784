Namespace RFID.DalmeLix.S004

    ''' <summary>S004 command ids (frame id of a request, below 128).</summary>
    Public Enum CommandId As Byte
        Reset = &H1
        GetModuleID = &H2
        TurnRFOn = &H3
        TurnRFOff = &H4
        AnalyzeTag = &H5
        ExecuteISOCmd = &H6
    End Enum

    ''' <summary>
    ''' Error ids a reader sends in place of the echoed command id; an id above &H7F marks an error reply.
    ''' Numbered from &H80 in the order the ErrorIdToString texts list them; the command-level errors
    ''' (unknown command, setup, trigger mode, data count, LED operand) sit apart from &HF0.
    ''' </summary>
    Public Enum ErrorId As Byte
        ReaderBufferFull = &H80
        UnstableReceiver = &H81
        EEPROMFailure = &H82
        NoChipFoundInField = &H83
        CanNotReadTheChip = &H84
        IncorrectPassword = &H85
        WriteError = &H86
        LockedAccessToATag = &H87
        Collision = &H88
        ImpossibleReadAfterWrite = &H89
        UnknownTag = &H8A
        InvalidNumberOfPagesBlocks = &H8B
        IncorrectChipConfiguration = &H8C
        RFIsOff = &H8D
        UnknownCommand = &HF0
        IncorrectNumberOfData = &HF3
    End Enum

    ''' <summary>Tag types reported by AnalyzeTag (DetectChipType).</summary>
    Public Enum TagType As Byte
        NoTag = 0
        C270 = 1
        ISO15693 = 2
        UID = 3
        IPCISA = 4
        IPCISB = 5
        EPC = 6
    End Enum

    ''' <summary>What AnalyzeTag returns: the tag type alone, or the type followed by the tag id (and data).</summary>
    Public Enum DetectionMode As Byte
        TagOnly = 0
        TagAndId = 1
        TagIdAndData = 2
    End Enum

    ''' <summary>Reader flags byte sent ahead of an ISO 15693 command in an ExecuteISOCmd request.</summary>
    <Flags()>
    Public Enum S004ISO15693CommandFlags As Byte
        None = 0
        WaitReply = 1
        WriteRequest = 2
    End Enum

End Namespace
