' Turns the reader's command and error byte codes into readable text for display.
Imports RenleTro.Utility

Namespace RFID.DalmeLix.S004
Public Module S004Support

#Region " UI Interface "

  ''' <summary>
  ''' The byte is cast to CommandId, so a value with no enum member comes back as its decimal
  ''' number. A name with underscores is parsed again with hyphens in their place. If that parse
  ''' maps back to the same byte, the underscores are dropped. If the parse throws, the exception is
  ''' swallowed and the name keeps its underscores.
  ''' </summary>
  Public Function CommandIdToString(ByVal CmdId As Byte) As String
    Dim s As String = CType(CmdId, CommandId).ToString
    If s.Contains("_") Then
      Try
        Dim x As String = s.Replace("_", "-")
        If CType(System.Enum.Parse(GetType(CommandId), x), Byte) = CmdId Then
          s = s.Replace("_", "")
        End If
      Catch ex As Exception
      End Try
    End If
    Return s
  End Function

  ''' <summary>
  ''' Each ErrorId member listed gets a fixed English message. Any other byte falls to Case Else,
  ''' which appends the byte in decimal, e.g. 0xFE gives "Unknown error: 254".
  ''' </summary>
  Public Function ErrorIdToString(ByVal ErrId As Byte) As String
    Select Case CType(ErrId, ErrorId)
      Case ErrorId.ReaderBufferFull : Return "Reader buffer full"
      Case ErrorId.UnstableReceiver : Return "Unstable receiver"
      Case ErrorId.EEPROMFailure : Return "IC EEPROM failure"
      Case ErrorId.NoChipFoundInField : Return "No chip found in field"
      Case ErrorId.CanNotReadTheChip : Return "Can not read the chip"
      Case ErrorId.IncorrectPassword : Return "Incorrect password"
      Case ErrorId.WriteError : Return "Write error"
      Case ErrorId.LockedAccessToATag : Return "Locked access to a tag"
      Case ErrorId.Collision : Return "Collision"
      Case ErrorId.ImpossibleReadAfterWrite : Return "Impossible read-after-write"
      Case ErrorId.UnknownTag : Return "Unknown tag / Data mismatch"
      Case ErrorId.InvalidNumberOfPagesBlocks : Return "Invalid number of pages/bytes/blocks"
      Case ErrorId.IncorrectChipConfiguration : Return "Incorrect chip configuration"
      Case ErrorId.RFIsOff : Return "RF is off"
      Case ErrorId.UnknownCommand : Return "Unknown command"
      Case ErrorId.IncorrectNumberOfData : Return "Incorrect number of data"
      Case Else : Return "Unknown error: " & ErrId
    End Select
  End Function

#End Region

End Module
End Namespace
