' Turns Px reader command and error bytes into readable text, and models scanned tags with their
' UID, protocol type and read times. PxSupport's two functions are called by the Px command and
' response frames to build their ToString output. RFIDTag keeps its UID as a private copy, and
' copies are all that go in or out. It renders the UID as reversed hex. ISO15693Tag adds the
' system-information fields of an ISO 15693 tag and derives the real block size, block count and
' total memory from the stored minus-one values.
Imports RenleTro.RFID.ISO18000_3m3
Imports RenleTro.RFID.ISO15693
Imports RenleTro.Utility

Namespace RFID.DalmeLix.Px


    ''' <summary>
    ''' Stateless helpers that accept any byte, including values with no named enum member.
    ''' </summary>
    Public Module PxSupport
        ''' <summary>
        ''' Get string representation of command
        ''' </summary>
        ''' <param name="CmdId">Command ID</param>
        ''' <returns>String representation of command</returns>
        ''' <remarks></remarks>
        Public Function CommandIdToString(ByVal CmdId As Byte) As String
            ' Casting a byte to the enum never fails, so IDs without a defined member still
            ' produce some text instead of an exception.
            Dim Temp As String = CType(CmdId, CommandId).ToString

            ' When a Get_ name has a Set_ partner with the same numeric value, the label becomes
            ' GetSet_, showing that one ID serves both directions.
            If Temp.Contains("Get_") Then
                Try
                    Dim SetCommand As String = Temp.Replace("Get_", "Set_")
                    ' Enum.Parse throws if no Set_ member of that name exists; the empty Catch
                    ' then leaves the Get_ name unchanged.
                    If CByte(System.Enum.Parse(GetType(CommandId), SetCommand)) = CmdId Then
                        Temp = Temp.Replace("Get_", "GetSet_")
                    End If

                Catch ex As Exception
                End Try
            End If
            Return Temp

        End Function

        ''' <summary>
        ''' Get string representation of error
        ''' </summary>
        ''' <param name="ErrId">Error ID</param>
        ''' <returns>String representation of commanderror</returns>
        ''' <remarks></remarks>
        Public Function ErrorIdToString(ByVal ErrId As Byte) As String
            ' Any byte converts to ErrorId, so codes without a case fall through to Case Else
            ' rather than raising.
            Select Case CType(ErrId, ErrorId)
                Case ErrorId.UnknownCommand : Return "Unknown command."
                Case ErrorId.IncorrectSetup : Return "Incorrect setup: this command ID is not available in the current configuration."
                Case ErrorId.ImpossibleInTriggerMode : Return "Impossible in trigger mode: this command ID is impossible in trigger mode."
                Case ErrorId.IncorrectNumberOfData : Return "Incorrect number of data."
                Case ErrorId.MissingLEDControlOperandField : Return "Missing LED Control Operand Field."
                Case ErrorId.EEPROMFailure : Return "EEPROM Failure"
                Case ErrorId.NonValidTagATR : Return "Non Valid Tag ATR"
                Case ErrorId.NoTagDetected : Return "No Tag detected"
                Case ErrorId.MillerPeriodSuperiorToTheMaximumValue : Return "Miller Period > the Maximum value"
                Case ErrorId.MillerPeriodSuperiorToTheMinimumValue : Return "Miller Period < the Minimum value"
                Case ErrorId.NoChipFoundInField : Return "No Chip found in Field"
                Case ErrorId.CanNotReadTheChip : Return "Cannot read the chip"
                Case ErrorId.FrameDisappeared : Return "Frame disappeared"
                Case ErrorId.IncorrectPassword : Return "Incorrect password"
                Case ErrorId.WriteError : Return "Write error"
                Case ErrorId.ImpossibleWriteDataBlock7Page3 : Return "Impossible write data block(7) or page#3"
                Case ErrorId.LockedAccessToTag : Return "Locked access to tag"
                Case ErrorId.ErrorInTemporaryInhibitionWakeUp : Return "Error in temporary inhibition wakeup"
                Case ErrorId.Collision : Return "Collision"
                Case ErrorId.ImpossibleReadAfterWrite : Return "Impossible read after write"
                Case ErrorId.IncorrectLocationNumberC270 : Return "incorrect location number (c270)"
                Case ErrorId.TooManyC220ChipsInTheFieldToWrite : Return "too many c220 chips in the field to write    "
                Case ErrorId.FailedSecurityCheck : Return "Failed security check"
                Case ErrorId.LoginFailed : Return "Login failed"
                Case ErrorId.ClearAccessRightsFailed : Return "Clear access rights failed"
                Case ErrorId.UnknownTag : Return "Unknown Tag"
                Case ErrorId.ReadBufferFull : Return "Read buffer full"
                Case ErrorId.InvalidNumberOfPagesBlocks : Return "Invalid number of pages/blocks"
                Case ErrorId.IncompatibleNumberOfPages : Return "Incompatible number of pages"
                Case ErrorId.EitherPassword : Return "Either passwordStart block# was > 254 (1-255) or passwordEnd block# has to be superior to the start block#; new password to write does not have the right length; new password to write..)"
                Case ErrorId.IncorrectChipConfiguration : Return "Incorrect chip configuration"
                Case ErrorId.SynchronizationTimeOut : Return "Synchronization time out"
                Case ErrorId.RFIsNotOn : Return "RF is not ON"
                Case ErrorId.UnstableReceiver : Return "Unstable receiver"
                Case ErrorId.StandaloneModeCommandError : Return "Standalone mode (S7B) command error"
                Case ErrorId.StandaloneModeIOError : Return "Standalone mode (S7B) I/O error"
                Case ErrorId.CommandFailedBecauseTheEEPROMIsFaulty : Return "Command failed because the EEPROM is faulty"
                Case ErrorId.RFIsInLowPower : Return "RF is in low power"
                Case ErrorId.CommandNotAllowed : Return "Command not allowed"
                Case ErrorId.NoChipToScan : Return "No Chip to scan"
                Case ErrorId.NoConverterValue : Return "No Converter value"
                Case ErrorId.C240PasswordNotSet : Return "C240 Password not set"
                Case ErrorId.NoPinsAllocated : Return "No PINs allocated"
                Case Else
                    ' The byte is concatenated as its decimal value, e.g. 200 gives "Undocumented
                    ' Error Code: 200".
                    Return "Undocumented Error Code: " & ErrId
            End Select

        End Function

    End Module


    ''' <summary>
    ''' Base class for Px tags
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RFIDTag

        ''' <summary>
        ''' first time scanned
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property FirstRead() As Date
            Get
                Return mDateFirst
            End Get
        End Property

        ''' <summary>
        ''' most recent time scanned
        ''' </summary>
        ''' <remarks></remarks>
        Public Property LastRead() As Date
            Get
                Return mDateLast
            End Get
            Set(ByVal value As Date)
                mDateLast = value
            End Set
        End Property

        ''' <summary>
        ''' The type of RFTag this is
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property RFTagType() As TagType
            Get
                Return mTagType
            End Get
        End Property

        ''' <summary>
        ''' Scanned tag ID
        ''' </summary>
        ''' <remarks></remarks>
        Public Property UIDByteArray() As Byte()
            Get
                ' Returns Nothing when no UID was ever set, otherwise a fresh copy so callers
                ' cannot alter the stored bytes.
                If mUID Is Nothing Then Return Nothing
                Dim newArray(mUID.Length - 1) As Byte
                Array.Copy(mUID, 0, newArray, 0, mUID.Length)
                Return newArray 'can return the original array since its created ex-nihilo
            End Get
            Set(ByVal value As Byte())
                ' A Nothing value is ignored and the previous UID is kept.
                If Not value Is Nothing Then
                    ' ReDim Preserve resizes the buffer to exactly the new length, so a shorter
                    ' UID leaves no trailing bytes from the old one, and the copy then overwrites
                    ' the rest.
                    ReDim Preserve mUID(value.Length - 1)
                    Array.Copy(value, 0, mUID, 0, value.Length)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Owned copy of the UID bytes; Nothing until a constructor or UIDByteArray sets it.
        ''' </summary>
        Private mUID() As Byte
        Private mDateLast As Date
        Private mDateFirst As Date
        ''' <summary>
        ''' Set only by the constructor that takes a UID; there is no setter, so a tag built with
        ''' New() keeps the enum's default value.
        ''' </summary>
        Private mTagType As TagType
        Private mShortName As String = ""


        ''' <summary>
        ''' Create an uninitialized tag
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Create the object with a known tagID
        ''' </summary>
        ''' <param name="tagID">TagID</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal tagID As Byte(), ByVal protocol As TagType)
            ' With a Nothing tagID the tag stays uninitialized, just as with New(): no UID, both
            ' dates at Date.MinValue and the default tag type.
            If Not tagID Is Nothing Then
                mDateFirst = Date.Now
                mDateLast = Date.Now
                ' The bytes are copied, so later changes to the caller's array do not reach this
                ' tag.
                ReDim Preserve mUID(tagID.Length - 1)
                Array.Copy(tagID, 0, mUID, 0, tagID.Length)
                mTagType = protocol
            End If

        End Sub

        ''' <summary>
        ''' string reprentation of this tag
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' An uninitialized tag prints as an empty string.
            If mUID Is Nothing Then
                Return String.Empty
            Else
                ' The reversal works on a copy so mUID keeps its order; e.g. stored bytes 01 02 E0
                ' are shown as "E00201".
                Dim temp(mUID.Length - 1) As Byte
                Array.Copy(mUID, 0, temp, 0, mUID.Length)
                Array.Reverse(temp)

                ' BitConverter separates bytes with dashes, which are stripped to give one
                ' continuous hex string; an empty UID array yields an empty string.
                Return BitConverter.ToString(temp).Replace("-", "")
            End If
        End Function

        ''' <summary>
        ''' Update the last reading time of this tag
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ReRead(ByVal lastread As Date)
            ' Same effect as assigning LastRead; FirstRead is never changed after construction.
            mDateLast = lastread
        End Sub


    End Class


    ''' <summary>
    ''' ISO15693 RFTag
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ISO15693Tag
        Inherits RFIDTag

        ''' <summary>
        ''' Create an uninitalized tag
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub


        ''' <summary>
        ''' BlockSize holds one less than the real size, so 1 is added; a stored 255 gives 256.
        ''' </summary>
        Public ReadOnly Property ActualBlockSize() As Integer
            Get
                ' _BlockSize is the backing field of the BlockSize auto-property; adding the
                ' Integer literal widens the Byte first, so the sum cannot overflow a Byte.
                Return _BlockSize + 1
            End Get
        End Property
        ''' <summary>
        ''' NumBlocks holds one less than the real count, in the same way.
        ''' </summary>
        Public ReadOnly Property ActualNumBlocks() As Integer
            Get
                Return _NumBlocks + 1
            End Get
        End Property
        ''' <summary>
        ''' Product of the real block size and block count, e.g. BlockSize 3 and NumBlocks 27 give 4
        ''' × 28 = 112 bytes; the largest case, 256 × 256, still fits an Integer.
        ''' </summary>
        Public ReadOnly Property TotalMemory() As Integer
            Get
                Return CInt(ActualBlockSize) * ActualNumBlocks
            End Get
        End Property


        ''' <summary>
        ''' Plain auto-properties with no validation; nothing in this class fills them, so they stay
        ''' zero until a caller assigns them.
        ''' </summary>
        Public Property InformationFlag() As ISO15693.InfoFlag

        Public Property DSFID() As Byte

        Public Property AFI() As Byte

        Public Property ICRef() As Byte

        ''' <summary>
        ''' NumBlocks and BlockSize hold the raw minus-one values; callers needing real sizes should
        ''' read ActualNumBlocks and ActualBlockSize.
        ''' </summary>
        Public Property NumBlocks() As Byte
        Public Property BlockSize() As Byte
    End Class


End Namespace
