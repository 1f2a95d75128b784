' Turns ISO 15693 error codes and command codes into display text. Each function checks named enum
' members first, then numeric ranges, and returns a string constant, appending the raw code in
' decimal for range and fallback cases. Neither function keeps state.
Namespace RFID.ISO15693
Public Module Functions
    ''' <summary>
    ''' Select Case takes the first matching branch, so a named member is reported by name even when
    ''' its value lies inside the vendor range.
    ''' </summary>
    Public Function ErrorIdToString(ErrId As ErrorId) As String
        Select Case ErrId
            Case ErrorId.None
                Return LNG_ErrorId_Success
            Case ErrorId.CommandNotSupported
                Return LNG_ErrorId_CommandNotSupported
            Case ErrorId.CommandNotRecognized
                Return LNG_ErrorId_CommandNotRecognized
            Case ErrorId.OptionNotSupported
                Return LNG_ErrorId_OptionNotSupported
            Case ErrorId.UnknownError
                Return LNG_ErrorId_UnknownError
            Case ErrorId.BlockNotAvailable
                Return LNG_ErrorId_BlockNotAvailable
            Case ErrorId.BlockAlreadyLocked
                Return LNG_ErrorId_BlockAlreadyLocked
            Case ErrorId.BlockIsLocked
                Return LNG_ErrorId_BlockIsLocked
            Case ErrorId.BlockProgFailed
                Return LNG_ErrorId_BlockProgFailed
            Case ErrorId.BlockLockFailed
                Return LNG_ErrorId_BlockLockFailed

            ' Codes 160 to 223 get the vendor-specific prefix plus the number. For example, &HA5
            ' yields the prefix followed by "165", because string concatenation renders the byte
            ' in decimal.
            Case &HA0 To &HDF                   ' Vendor specific error range
                Return LNG_ErrorId_VendorSpecificError & CByte(ErrId)
            Case Else
                Return LNG_ErrorId_Unknown & CByte(ErrId)
        End Select
    End Function

    ''' <summary>
    ''' Maps a command code the same way as ErrorIdToString: named commands, then the reserved,
    ''' manufacturer and proprietary ranges, then a numbered fallback.
    ''' </summary>
    Public Function CommandIdToString(CmdCode As CommandId) As String
        Select Case CmdCode
            Case CommandId.Inventory
                Return LNG_CommandId_Inventory
            Case CommandId.StayQuiet
                Return LNG_CommandId_StayQuiet
            Case CommandId.ReadSingleBlock
                Return LNG_CommandId_ReadSingleBlock
            Case CommandId.WriteSingleBlock
                Return LNG_CommandId_WriteSingleBlock
            Case CommandId.LockBlock
                Return LNG_CommandId_LockBlock
            Case CommandId.ReadMultipleBlocks
                Return LNG_CommandId_ReadMultipleBlocks
            Case CommandId.WriteMultipleBlocks
                Return LNG_CommandId_WriteMultipleBlocks
            Case CommandId.Select
                Return LNG_CommandId_Select
            Case CommandId.ResetToReadey
                Return LNG_CommandId_ResetToReady
            Case CommandId.WriteAFI
                Return LNG_CommandId_WriteAFI
            Case CommandId.LockAFI
                Return LNG_CommandId_LockAFI
            Case CommandId.WriteDSFID
                Return LNG_CommandId_WriteDSFID
            Case CommandId.LockDSFID
                Return LNG_CommandId_LockDSFID
            Case CommandId.GetSystemInformation
                Return LNG_CommandId_GetSystemInformation
            Case CommandId.GetMultipleBlockSecurityStatus
                Return LNG_CommandId_GetMultipleBlockSecurityStatus
            Case 3 To 31                       ' Custom commands ISO 15693 Annex A A.3.3.1
                Return LNG_CommandId_CustomCommandReserved & CByte(CmdCode)
            ' This branch ends at 159, just before &HA0, so it and the next branch cover 45 to 223
            ' without overlap.
            Case 45 To 159
                Return LNG_CommandId_OptionalCommandReserved & CByte(CmdCode)
            Case &HA0 To &HDF                  ' IC manufacture dependent commands
                Return LNG_CommandId_ICManufacterSpecific & CByte(CmdCode)
            ' Only the single value 224 matches here. Codes 225 and above reach the unknown
            ' branch.
            Case &HE0                          ' Proprietary command format to ICODE SLI
                Return LNG_CommandId_Proprietary & CByte(CmdCode)
            Case Else
                Return LNG_CommandId_Unknown & CByte(CmdCode)
        End Select
    End Function
End Module
End Namespace
