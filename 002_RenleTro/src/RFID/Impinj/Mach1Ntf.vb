Namespace RFID.Impinj

    ''' <summary>
    ''' A notification the reader sends unasked. Each kind reads its fields from the frame's
    ''' payload in its Shared Parse, which returns Nothing for a payload it cannot read.
    ''' </summary>
    Public MustInherit Class Mach1Ntf

        ''' <summary>
        ''' Holds the whole payload the notification was parsed from, kept even by subclasses that
        ''' read fields out of it.
        ''' </summary>
        Private mData As Byte()

        Protected Sub New(ByVal Data As Byte())
            ' A Nothing payload becomes an empty array, so Data and ToString never see Nothing.
            ' Any other array is stored as given, not copied, so later changes to it show through
            ' Data.
            mData = If(Data, New Byte() {})
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return mData
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Uses the runtime type name, so a subclass without an override prints as, say,
            ' "SystemErrorNtf [01-AB]". An empty payload gives empty brackets.
            Return String.Format("{0} [{1}]", Me.GetType().Name, BitConverter.ToString(mData))
        End Function

    End Class

#Region "Management notifications"

    Public Class SocketConnectionStatusNtf
        Inherits Mach1Ntf

        Public Enum StatusCode As Byte
            SuccessfulConnection = 0
            ConnectionRefused = 1
        End Enum

        Public Status As StatusCode

        ''' <summary>
        ''' Private, so Parse is the only way to build one from outside the class.
        ''' </summary>
        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As SocketConnectionStatusNtf
            ' A bare Catch takes any exception raised while reading and returns Nothing. Callers
            ' therefore test the result for Nothing rather than handle errors.
            Try
                Dim reader As New Mach1ParamReader(Data)
                ' The constructor runs before the initializer sets Status. CType does not check
                ' the byte, so a value such as 5 becomes an unnamed StatusCode.
                Return New SocketConnectionStatusNtf(Data) With {.Status = CType(reader.ReadManFixUInt8(), StatusCode)}
            Catch
                Return Nothing
            End Try
        End Function
    End Class

    Public Class BootModemNtf
        Inherits Mach1Ntf

        Public Enum BootReasonCode As Byte
            BootSuccessful = 0
            BootInProgress = 1
            BootFailedDueToInvalidFirmware = 2
            BootFailedDueToHardwareComTimeout = 3
            BootFailedDueToUnknownHardware = 4
        End Enum

        Public BootReason As BootReasonCode

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As BootModemNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                ' Same pattern as SocketConnectionStatusNtf: one mandatory byte, cast unchecked to
                ' BootReasonCode.
                Return New BootModemNtf(Data) With {.BootReason = CType(reader.ReadManFixUInt8(), BootReasonCode)}
            Catch
                Return Nothing
            End Try
        End Function
    End Class

    Public Class SystemErrorNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As SystemErrorNtf
            ' Reads no fields and cannot fail; the payload is reachable only through Data.
            Return New SystemErrorNtf(Data)
        End Function
    End Class

    Public Class TemperatureAlertNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As TemperatureAlertNtf
            ' Like SystemErrorNtf.Parse, this keeps the payload uninterpreted.
            Return New TemperatureAlertNtf(Data)
        End Function
    End Class

    Public Class GPIAlertNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As GPIAlertNtf
            Return New GPIAlertNtf(Data)
        End Function
    End Class

    Public Class StatusReportNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As StatusReportNtf
            Return New StatusReportNtf(Data)
        End Function
    End Class

#End Region

#Region "Operation notifications"

    ''' <summary>
    ''' One tag seen during an inventory: its EPC bytes, then optionally (id 1) the antenna as a
    ''' bit mask (bit 0 for antenna 1).
    ''' </summary>
    Public Class InventoryNtf
        Inherits Mach1Ntf

        Public EPC As Byte()
        ''' <summary>
        ''' Stays 0 when the payload has no optional id 1. Otherwise it is a bit mask, so antenna 3
        ''' alone is &amp;H04.
        ''' </summary>
        Public Antenna As Byte

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As InventoryNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                Dim ntf As New InventoryNtf(Data)
                ' The EPC comes first as a mandatory variable-length field, so it is read before
                ' any optional parameter.
                ntf.EPC = reader.ReadManVarUInt8()
                ' Optional parameters are taken until the payload ends. Any id other than 1 leaves
                ' the loop, so the bytes after it are skipped without error, and a repeated id 1
                ' keeps the last value.
                Do Until reader.EndOfData
                    Select Case reader.PeekOptParamId()
                        Case 1 : ntf.Antenna = reader.ReadOptFixUInt8()
                        Case Else : Exit Do
                    End Select
                Loop
                Return ntf
            Catch
                Return Nothing
            End Try
        End Function

        Public Overrides Function ToString() As String
            ' Antenna prints as a decimal mask, so antennas 1 and 2 together show as 3.
            Return String.Format("InventoryNtf antenna {0} EPC {1}", Antenna, BitConverter.ToString(EPC))
        End Function
    End Class

    Public Class InventoryStatusNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As InventoryStatusNtf
            ' Keeps only the raw payload; no field is read, so Parse never returns Nothing.
            Return New InventoryStatusNtf(Data)
        End Function
    End Class

    Public Class ModemStoppedNtf
        Inherits Mach1Ntf

        Public Enum ModemStopReasonCode As Byte
            ResultOfCommand = 0
            ToMeetRegulation = 1
            HardwareError = 2
        End Enum

        ''' <summary>
        ''' Only Parse writes this field; the read-only property exposes it.
        ''' </summary>
        Private mModemStopReason As ModemStopReasonCode

        Public ReadOnly Property ModemStopReason() As ModemStopReasonCode
            Get
                Return mModemStopReason
            End Get
        End Property

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As ModemStoppedNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                ' The initializer can set the private field because Parse is a member of the
                ' class.
                Return New ModemStoppedNtf(Data) With {.mModemStopReason = CType(reader.ReadManFixUInt8(), ModemStopReasonCode)}
            Catch
                Return Nothing
            End Try
        End Function
    End Class

    Public Class AccumulationStatusNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As AccumulationStatusNtf
            Return New AccumulationStatusNtf(Data)
        End Function
    End Class

    Public Class AntennaAlertNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As AntennaAlertNtf
            Return New AntennaAlertNtf(Data)
        End Function
    End Class

    ''' <summary>One status byte per antenna, 1 when an antenna is connected.</summary>
    Public Class CheckAntennaNtf
        Inherits Mach1Ntf

        ''' <summary>
        ''' One byte per antenna, in the order the reader sends them; the array length is how many
        ''' antennas it reported.
        ''' </summary>
        Public AntennaStatus As Byte()

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As CheckAntennaNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                ' A payload whose variable field cannot be read gives Nothing through the Catch.
                Return New CheckAntennaNtf(Data) With {.AntennaStatus = reader.ReadManVarUInt8()}
            Catch
                Return Nothing
            End Try
        End Function
    End Class

    Public Class RFSurveyNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As RFSurveyNtf
            Return New RFSurveyNtf(Data)
        End Function
    End Class

    Public Class SetRegulatoryRegionNtf
        Inherits Mach1Ntf

        Public Enum ResultCode As Byte
            Successful = 0
            NotValidRegulatoryCalibration = 1
            ErrorSettingRegulatoryRegion = 2
        End Enum

        Public Result As ResultCode

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As SetRegulatoryRegionNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                Return New SetRegulatoryRegionNtf(Data) With {.Result = CType(reader.ReadManFixUInt8(), ResultCode)}
            Catch
                ' Returns Nothing when reading the result byte throws, like the other single-field
                ' Parse methods.
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>Result byte, then the words read.</summary>
    Public Class TagReadNtf
        Inherits Mach1Ntf

        Public Enum ReadResultCode As Byte
            Success = 0
            ErrorNoTagReply = 1
            ErrorInsufficientPower = 2
            ErrorMemoryOverrun = 3
            ErrorMemoryLocked = 4
            ErrorOther = 5
        End Enum

        Public ReadResult As ReadResultCode
        Public ReadData As UInt16()

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As TagReadNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                Dim ntf As New TagReadNtf(Data)
                ' The result byte is read before the words, matching the payload order. ReadData
                ' is filled whatever ReadResult says, from whatever the reader sent.
                ntf.ReadResult = CType(reader.ReadManFixUInt8(), ReadResultCode)
                ntf.ReadData = reader.ReadManVarUInt16()
                Return ntf
            Catch
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>Result byte, then the word address where a failed write stopped.</summary>
    Public Class TagWriteNtf
        Inherits Mach1Ntf

        Public Enum WriteResultCode As Byte
            Success = 0
            ErrorNoTagReply = 1
            ErrorInsufficientPower = 2
            ErrorMemoryOverrun = 3
            ErrorMemoryLocked = 4
            ErrorOther = 5
        End Enum

        Public WriteResult As WriteResultCode
        ''' <summary>
        ''' Set on every successful parse, whether the write succeeded or not, so its meaning
        ''' depends on WriteResult.
        ''' </summary>
        Public ErrorRowAddress As UInt16

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As TagWriteNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                Dim ntf As New TagWriteNtf(Data)
                ntf.WriteResult = CType(reader.ReadManFixUInt8(), WriteResultCode)
                ntf.ErrorRowAddress = reader.ReadManFixUInt16()
                Return ntf
            Catch
                Return Nothing
            End Try
        End Function

        Public Overrides Function ToString() As String
            ' Prints the row even after a successful write, where it holds whatever the reader put
            ' there.
            Return String.Format("TagWriteNtf {0} (row {1})", WriteResult, ErrorRowAddress)
        End Function
    End Class

    Public Class TagLockNtf
        Inherits Mach1Ntf

        ''' <summary>
        ''' Numbered differently from the read and write codes. There is no memory overrun here, so
        ''' ErrorMemoryLocked is 3 here but 4 there, and the enums cannot be swapped.
        ''' </summary>
        Public Enum LockResultCode As Byte
            Success = 0
            ErrorNoTagReply = 1
            ErrorInsufficientPower = 2
            ErrorMemoryLocked = 3
            ErrorOther = 4
        End Enum

        Public LockResult As LockResultCode

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As TagLockNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                ' LockResult is cast from the first byte with no range check; any further payload
                ' bytes are ignored.
                Return New TagLockNtf(Data) With {.LockResult = CType(reader.ReadManFixUInt8(), LockResultCode)}
            Catch
                Return Nothing
            End Try
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("TagLockNtf {0}", LockResult)
        End Function
    End Class

    Public Class TagKillNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As TagKillNtf
            Return New TagKillNtf(Data)
        End Function
    End Class

    Public Class TagCustomNtf
        Inherits Mach1Ntf

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As TagCustomNtf
            ' Raw payload only; read it through Data.
            Return New TagCustomNtf(Data)
        End Function
    End Class

#End Region

#Region "Protocol error"

    ''' <summary>
    ''' The reader's answer to a frame it will not run: the header of that frame and the modem
    ''' state it was in.
    ''' </summary>
    Public Class InvalidCommandNtf
        Inherits Mach1Ntf

        ''' <summary>
        ''' Type byte and message id of the rejected frame, in the same layout as Mach1Frame.Header,
        ''' so it can be compared with the header of a frame that was sent.
        ''' </summary>
        Public RxHeader As UInt16
        Public State As ModemStates

        Private Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub

        Public Shared Function Parse(ByVal Data As Byte()) As InvalidCommandNtf
            Try
                Dim reader As New Mach1ParamReader(Data)
                Dim ntf As New InvalidCommandNtf(Data)
                ' The two header bytes come before the state byte in the payload, so they must be
                ' read first.
                ntf.RxHeader = reader.ReadManFixUInt16()
                ' The state byte is cast unchecked to ModemStates, so a value above 3 has no name.
                ntf.State = CType(reader.ReadManFixUInt8(), ModemStates)
                Return ntf
            Catch
                Return Nothing
            End Try
        End Function

        Public Overrides Function ToString() As String
            ' X4 pads the header to four hex digits, so a rejected StartInventory command shows as
            ' 010A.
            Return String.Format("InvalidCommandNtf header {0:X4} state {1}", RxHeader, State)
        End Function
    End Class

#End Region

End Namespace
