Namespace RFID.ISO15693

''' <summary>
''' ISO 15693 command codes. The short names some drivers use are aliases sharing the value.
''' </summary>
Public Enum CommandId As Byte
    Inventory = &H1
    StayQuiet = &H2
    ReadSingleBlock = &H20
    Read = ReadSingleBlock
    WriteSingleBlock = &H21
    Write = WriteSingleBlock
    LockBlock = &H22
    ReadMultipleBlocks = &H23
    ReadMult = ReadMultipleBlocks
    WriteMultipleBlocks = &H24
    [Select] = &H25
    ResetToReadey = &H26
    WriteAFI = &H27
    LockAFI = &H28
    WriteDSFID = &H29
    LockDSFID = &H2A
    GetSystemInformation = &H2B
    GetSystemInfo = GetSystemInformation
    GetMultipleBlockSecurityStatus = &H2C
    GetMulBlkSecStatus = GetMultipleBlockSecurityStatus
End Enum

''' <summary>
''' ISO 15693 error codes of a response with the error flag set.
''' </summary>
Public Enum ErrorId As Byte
    None = &H0
    CommandNotSupported = &H1
    CommandNotRecognized = &H2
    OptionNotSupported = &H3
    UnknownError = &HF
    BlockNotAvailable = &H10
    BlockAlreadyLocked = &H11
    BlockIsLocked = &H12
    BlockProgFailed = &H13
    BlockLockFailed = &H14
End Enum

''' <summary>
''' Request flags (first byte of a request). Bits 5 and 6 mean Select/Address without the
''' inventory flag and AFI/slot count with it. The combined names are the drivers' own.
''' </summary>
<Flags()> _
Public Enum RequestFlags As Byte
    OneSubCarrier = &H0
    ErrorFlagSet = &H1
    HighBitRate = &H2
    DataRate1OfCodingMode = HighBitRate
    Inventory = &H4
    ModeFlagUnsetSlot = Inventory
    SelectFlagSet = &H10
    UseAFI = &H10
    AddressFlagSet = &H20
    Addressed = AddressFlagSet
    SubCarrier1_AddressFlagSet = &H21
    ''' <summary>Select flag alone: KSW builders add Addressed exactly when they write a UID.</summary>
    AddressAndSelect = &H10
    OptionFlagSet = &H40
End Enum

''' <summary>
''' Response flags (first byte of a response).
''' </summary>
<Flags()> _
Public Enum ResponseFlags As Byte
    None = &H0
    [Error] = &H1
    Extension = &H8
End Enum

''' <summary>
''' Information flags of a Get System Information response: which optional fields follow.
''' </summary>
<Flags()> _
Public Enum InfoFlag As Byte
    None = &H0
    DSFIDPresent = &H1
    AFIPresent = &H2
    VICCMemorySizePresent = &H4
    ICReferencePresent = &H8
End Enum

''' <summary>
''' Texts for codes and the ToString templates of commands and responses.
''' </summary>
Public Module Texts
    Public Const LNG_ErrorId_Success As String = "Success"
    Public Const LNG_ErrorId_CommandNotSupported As String = "Command not supported"
    Public Const LNG_ErrorId_CommandNotRecognized As String = "Command not recognized"
    Public Const LNG_ErrorId_OptionNotSupported As String = "Option not supported"
    Public Const LNG_ErrorId_UnknownError As String = "Unknown error"
    Public Const LNG_ErrorId_BlockNotAvailable As String = "Block not available"
    Public Const LNG_ErrorId_BlockAlreadyLocked As String = "Block already locked"
    Public Const LNG_ErrorId_BlockIsLocked As String = "Block is locked"
    Public Const LNG_ErrorId_BlockProgFailed As String = "Block programming failed"
    Public Const LNG_ErrorId_BlockLockFailed As String = "Block lock failed"
    Public Const LNG_ErrorId_VendorSpecificError As String = "Vendor specific error "
    Public Const LNG_ErrorId_Unknown As String = "Unknown error code "

    Public Const LNG_CommandId_Inventory As String = "Inventory"
    Public Const LNG_CommandId_StayQuiet As String = "Stay quiet"
    Public Const LNG_CommandId_ReadSingleBlock As String = "Read single block"
    Public Const LNG_CommandId_WriteSingleBlock As String = "Write single block"
    Public Const LNG_CommandId_LockBlock As String = "Lock block"
    Public Const LNG_CommandId_ReadMultipleBlocks As String = "Read multiple blocks"
    Public Const LNG_CommandId_WriteMultipleBlocks As String = "Write multiple blocks"
    Public Const LNG_CommandId_Select As String = "Select"
    Public Const LNG_CommandId_ResetToReady As String = "Reset to ready"
    Public Const LNG_CommandId_WriteAFI As String = "Write AFI"
    Public Const LNG_CommandId_LockAFI As String = "Lock AFI"
    Public Const LNG_CommandId_WriteDSFID As String = "Write DSFID"
    Public Const LNG_CommandId_LockDSFID As String = "Lock DSFID"
    Public Const LNG_CommandId_GetSystemInformation As String = "Get system information"
    Public Const LNG_CommandId_GetMultipleBlockSecurityStatus As String = "Get multiple block security status"
    Public Const LNG_CommandId_CustomCommandReserved As String = "Custom command (reserved) "
    Public Const LNG_CommandId_OptionalCommandReserved As String = "Optional command (reserved) "
    Public Const LNG_CommandId_ICManufacterSpecific As String = "IC manufacturer specific command "
    Public Const LNG_CommandId_Proprietary As String = "Proprietary command "
    Public Const LNG_CommandId_Unknown As String = "Unknown command "

    ''' <summary>{0} request flags, {1} command code, {2} data bytes.</summary>
    Public Const RFID_ToStringTemplate As String = "Flags: {0}, Command: 0x{1:X2}, Data: {2}"
    ''' <summary>{0} response flags, {1} data bytes.</summary>
    Public Const RFID_ResponseToStringTemplate As String = "Flags: {0}, Data: {1}"
    ''' <summary>{0} response flags, {1} error code.</summary>
    Public Const RFID_ToStringErrorTemplate As String = "Flags: {0}, Error: {1}"
End Module

End Namespace
