' Turns status bytes from the reader protocol into readable text. ErrorIdToString maps an error
' byte through the ErrorId enumeration to a fixed message. CommandIdToString builds a command's
' label from its CommandId member name. The two functions share no state and need no call order,
' and either accepts any byte value.
Imports RenleTro.RFID.DalmeLix.S002

Namespace RFID.DalmeLix.S002
Public Module S002Support

    ''' <summary>
    ''' Each listed error value returns a fixed English message. Any byte that matches no case still
    ''' gets a string, so callers never receive Nothing.
    ''' </summary>
    Public Function ErrorIdToString(ByVal ErrId As Byte) As String
        ' Converting the byte to the enumeration does not check that the value is defined, so
        ' unlisted bytes reach Case Else instead of failing here.
        Select Case CType(ErrId, ErrorId)
            Case ErrorId.EEPROMFailure
                Return "EEPROM failure"
            Case ErrorId.NonValidTagATR
                Return "ATR not complient with 7816-3"
            Case ErrorId.NoTagDetected
                Return "No AGFA Tag detected"
            Case ErrorId.MillerPeriodSuperiorToTheMaximumValue
                Return "Miller period is superior to the max value"
            Case ErrorId.MillerPeriodSuperiorToTheMinimumValue
                Return "Miller period is superior to the min value"
            Case ErrorId.NoChipFoundInField
                Return "RF error: no chip found in field"
            Case ErrorId.CanNotReadTheChip
                Return "RF error: can not read the chip"
            Case ErrorId.FrameDisappeared
                Return "RF error: frame disappeared"
            Case ErrorId.IncorrectPassword
                Return "RF error: incorrect password"
            Case ErrorId.ErrorWithWriteChecking
                Return "Error with write checking: authentication of code should be updated"
            Case ErrorId.ImpossibleWriteDataBlock7Page3
                Return "Impossible to write data block#7 of page#3"
            Case ErrorId.LockedAccessC240
                Return "Locked access (C240)"
            Case ErrorId.ErrorInTemporaryInhibitionWakeUp
                Return "Error in temporary inhibition wakeup command"
            Case ErrorId.Collision
                Return "Collision"
            Case ErrorId.ImpossibleReadAfterWrite
                Return "Impossible read after write"
            Case ErrorId.IncorrectLocationNumberC270
                Return "Incorrect location number (C270)"
            Case ErrorId.TagITCommandUnavailable
                Return "Unavailable Tag IT command"
            Case ErrorId.TagITBlockCanNotBeAccessed
                Return "Tag IT block can not be accessed"
            Case ErrorId.TagITBlockIsWriteProtected
                Return "Tag IT block is write protected"
            Case ErrorId.FailureDuringTagITBlockLock
                Return "Failure during Tag IT block lock"
            Case ErrorId.TooManyC220ChipsInTheFieldToWrite
                Return "Too many C220 chips in the field to write"
            Case ErrorId.FailedSecurityCheck
                Return "Failed security check"
            Case ErrorId.LoginFailed
                Return "Login failed"
            Case ErrorId.ClearAccessRightsFailed
                Return "Clear access rights failed"
            Case ErrorId.TagITGetChipVersionCommandFailed
                Return "Tag IT get chip version command failed"
            Case ErrorId.UnknownTag
                Return "RF error: unknown tag"
            Case ErrorId.IncorrectNumberOfPages
                Return "RF error: incorrect number of pages"
            Case ErrorId.InvalidNumberOfPagesBlocks
                Return "RF error: invalid number of pages/blocks"
            Case ErrorId.IncompatibleNumberOfPages
                Return "RF error: incompatible number of pages"
            Case ErrorId.EitherPassword
                Return "RF error: either password"
            Case ErrorId.IncorrectChipConfiguration
                Return "RF error: incorrect chip configuration"
            Case ErrorId.SynchronizationTimeOut
                Return "RF error: synchronization time out"
            Case ErrorId.RFIsNotOn
                Return "RF error: RF is not on"
            Case ErrorId.StandaloneModeCommandError
                Return "Standalone mode: command error"
            Case ErrorId.StandaloneModeIOError
                Return "Standalone mode: I/O error"
            Case ErrorId.CommandFailedBecauseTheEEPROMIsFaulty
                Return "Command failed because the EEPROM is faulty"
            Case ErrorId.RFIsInLowPower
                Return "RF is in low power"
            Case ErrorId.CommandNotAllowed
                Return "Command not allowed"
            Case ErrorId.NoChipToScan
                Return "No chip to scan"
            Case ErrorId.NoPinsAllocated
                Return "No pins allocated"
            Case ErrorId.UnknownCommand
                Return "Unknown command"
            Case ErrorId.IncorrectSetup
                Return "Incorrect setup"
            Case ErrorId.ImpossibleInTriggerMode
                Return "Impossible in trigger mode"
            Case ErrorId.IncorrectNumberOfData
                Return "Incorrect number of data"
            Case ErrorId.MissingLEDControlOperandField
                Return "Missing LED control operand field"
            Case Else
                ' The byte is concatenated as its decimal value, so an unlisted byte 200 yields
                ' "Unknown error code (200)".
                Return "Unknown error code (" & ErrId & ")"
        End Select
    End Function

    ''' <summary>
    ''' Returns the enumeration member name for the command byte. The text SUP is removed only when
    ''' the shortened name is also a member with the same value.
    ''' </summary>
    Public Function CommandIdToString(ByVal CmdId As Byte) As String

        Dim str As String
        ' When no member matches the byte, ToString gives the number in decimal, for example "57".
        ' That text contains no SUP and is returned unchanged.
        str = CType(CmdId, S002.CommandId).ToString
        ' Contains matches SUP anywhere in the name, not only at the end, and Replace removes
        ' every occurrence.
        If str.Contains("SUP") Then   '  _SUP
            Try
                Dim s As String
                s = str.Replace("SUP", "")
                ' Parse throws when the shortened name is not a member, and the empty Catch then
                ' keeps the full name. Comparing the parsed value with CmdId keeps a shorter name
                ' that belongs to a different command from being used. For example, FooSUP becomes
                ' Foo only if Foo has the same byte.
                If CByte(System.Enum.Parse(GetType(S002.CommandId), s)) = CmdId Then
                    str = str.Replace("SUP", "") '  _SUP --> ""
                End If
            Catch ex As System.Exception
            End Try
        End If
        ' Result is the original member name, the shortened name, or the decimal text for an
        ' undefined byte.
        Return str
    End Function

End Module
End Namespace
