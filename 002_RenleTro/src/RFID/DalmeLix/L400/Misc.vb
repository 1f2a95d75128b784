' Turns L400 command and error identifiers into readable text, and is called by the ToString
' methods of L400Command and L400Response. CommandIdToString starts from the enum member name and
' swaps underscores for slashes once the name is confirmed to map back to the same value.
' ErrorIdToString maps each listed error id to a fixed description and falls back to a generic
' message carrying the numeric value. Neither function keeps state, so calls can happen in any
' order.
Imports System.Runtime.CompilerServices

Namespace RFID.DalmeLix.L400
    ''' <summary>
    ''' Shared formatting helpers for L400 identifiers; the module holds no fields, so its results
    ''' depend only on the argument passed.
    ''' </summary>
    Public Module Misc
        ''' <summary>
        ''' Will take care of returning a CommandId as a string.
        ''' This function is useful because CmdId.ToString() can not replace the dot
        ''' for the group separator due to the definition of the enum
        ''' </summary>
        ''' <param name="CmdId">The CommandId to parse</param>
        ''' <remarks></remarks>
        Public Function CommandIdToString(ByVal CmdId As CommandId) As String
            ' Enum ToString gives the member name for a defined value, but only the decimal digits
            ' for a value that has no member, so undefined ids never contain underscores and come
            ' back unchanged.
            Dim Ret As String = CmdId.ToString()
            ' Names with no underscore skip the parse check entirely and are returned as they are.
            If Ret.Contains("_") Then
                Try
                    ' The underscores become slashes only when the name parses back to the
                    ' same value. If parsing fails or gives another member, the exception is
                    ' ignored and the name keeps its underscores.
                    If CUShort(System.Enum.Parse(GetType(CommandId), Ret)) = CmdId Then Ret = Ret.Replace("_", "/")
                Catch ex As System.Exception
                End Try
            End If
            ' The result is never Nothing, since Enum ToString always yields a name or a number.
            Return Ret
        End Function

        ''' <summary>
        ''' Will give some more information about the error id
        ''' </summary>
        ''' <param name="ErrId"></param>
        ''' <remarks>See L400 Reader User Manual</remarks>
        Public Function ErrorIdToString(ByVal ErrId As ErrorId) As String
            ' Every branch of the Select, including Case Else, assigns Str, so it is never read
            ' unassigned.
            Dim Str As String
            Select Case ErrId
                ' For this id and the other ids set to "" below, the result is empty text, so a
                ' response with this error id prints as "Error:  (0x....)" with no description.
                Case L400.ErrorId.UnknownRadioSubsystem
                    Str = ""
                Case L400.ErrorId.ErrorWritingReadingNVRAM
                    Str = ""
                Case L400.ErrorId.FrontEndError0
                    Str = ""
                Case L400.ErrorId.FrontEndError1
                    Str = ""
                Case L400.ErrorId.FrontEndError2
                    Str = ""
                Case L400.ErrorId.NoEventSelected
                    Str = ""
                Case L400.ErrorId.TagNewSortingDepth
                    Str = ""
                Case L400.ErrorId.TagInOutSortingDepth
                    Str = ""
                Case L400.ErrorId.RFFieldIsOFF
                    Str = ""
                Case L400.ErrorId.CanNotReceiveEmittingChannel
                    Str = ""
                Case L400.ErrorId.TagNotSupported
                    Str = ""
                Case L400.ErrorId.RFSynchronizationClockLost
                    Str = ""
                Case L400.ErrorId.MultiplexerIsEmpty
                    Str = ""
                Case L400.ErrorId.MultiplexerIsFull
                    Str = ""
                Case L400.ErrorId.TooManyReceivers
                    Str = ""
                Case L400.ErrorId.TooManyEmitters
                    Str = ""
                Case L400.ErrorId.FirmwareUpgradeError0
                    Str = ""
                Case L400.ErrorId.FirmwareUpgradeError1
                    Str = ""
                Case L400.ErrorId.FirmwareUpgradeError2
                    Str = ""
                Case L400.ErrorId.FirmwareUpgradeError3
                    Str = ""
                Case L400.ErrorId.UnknownCommand
                    Str = "Unknown command. TNS command number may not be correct."
                Case L400.ErrorId.WrongNumberOfParameters
                    Str = "Wrong number of parameters. TNS command does not match the TNS protocol instruction set."
                Case L400.ErrorId.CommandParameterOutOfRange
                    Str = "Command parameter out of range. Some settings require bytes to be set inside specific ranges. It is possible that set value does not fall in the acceptable range."
                Case L400.ErrorId.CommandNotExecutableInContext
                    Str = "Command not executable in present user context. CJ00 command can not proceed while a <CR><SUB>T031<CR> topology is configured. See page 15 of Engin.400-0400."
                Case L400.ErrorId.AccessDenied
                    Str = "Invalid password. Peripheral device did not provide a password."
                Case L400.ErrorId.WrongPassword
                    Str = "Wrong password. Peripheral device did provide the wrong password. Make sure a factory default M400 is configured with the default password. CD06 command allows to change the password."
                Case L400.ErrorId.RadioSubsystemStopped
                    Str = "Radio subsystem is stopped. A CL00 command port L400 from a RUN to a STOP mode."
                Case L400.ErrorId.RadioSubsystemIsBusy
                    Str = "Radio subsystem is busy. Busy because it is currently switching between RUN and STOP mode."
                Case L400.ErrorId.TooManyParameters
                    Str = "Too many parameters. Peripheral device s sending too many bytes as arguments. Parameters longer than 128 bytes are not allowed."
                Case L400.ErrorId.RadioSubsystemTimeout
                    Str = ""
                ' Any value without a Case here, including numbers that are not enum members,
                ' reaches this branch; an unlisted value of 33059 becomes "Unknown error id:
                ' 33059", because CUInt converts the enum to its decimal number before
                ' concatenation.
                Case Else
                    Str = "Unknown error id: " & CUInt(ErrId)
            End Select
            Return Str
        End Function

    End Module
End Namespace
