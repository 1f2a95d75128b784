Imports RenleTro.Utility

Namespace RFID.DalmeLix.L400
    ''' <summary>
    ''' This class will collect all the information about the 
    ''' operating temperature, antenna tuning and performances 
    ''' of the specified receiving channel and neighbouring 
    ''' receiving/emitting channels.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ChannelStatus

        ''' <summary>
        ''' Status bit mask, it will contain one bit per statistic collected
        ''' </summary>
        ''' <remarks></remarks>
        Public StatusMask As UInt16

        ''' <summary>
        ''' Current operating temperature°C
        ''' </summary>
        Public OperatingTemp As SByte

        ''' <summary>
        ''' True if the operating temperature falls outside the normal range
        ''' </summary>
        ''' <remarks></remarks>
        Public TempWarning As Boolean

        ''' <summary>
        ''' Depends on the size of the antenna
        ''' </summary>
        ''' <remarks></remarks>
        Public AntennaTuning As Byte

        ''' <summary>
        ''' True if the antenna tuning falls outside the normal operating range
        ''' </summary>
        ''' <remarks></remarks>
        Public DetuningWarning As Boolean

        ''' <summary>
        ''' Power amplifier input voltage in milliVolt, it may vary depending on 
        ''' different operating conditions or power.
        ''' </summary>
        ''' <remarks></remarks>
        Public AmplifierVoltage_mV As UInt16

        ''' <summary>
        ''' Power amplifier input current in milliAmpere, it may vary depending on 
        ''' different operating conditions and power.
        ''' </summary>
        ''' <remarks></remarks>
        Public AmplifierCurrent_mA As UInt16

        ''' <summary>
        ''' True if the amplifier power consumption is outside the normal operating range
        ''' </summary>
        ''' <remarks></remarks>
        Public AmpPowerCunsumptionWarning As Boolean

        ''' <summary>
        ''' It goes from 0 (no noise) to 255 (jammed channel)
        ''' </summary>
        ''' <remarks></remarks>
        Public NoiseLevelI As Byte

        ''' <summary>
        ''' It goes from 0 (no noise) to 255 (jammed channel)
        ''' </summary>
        ''' <remarks></remarks>
        Public NoiseLevelQ As Byte

        ''' <summary>
        ''' Total successful tag read operations (coin and EAS TT command set)
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadCount As UInt32

        ''' <summary>
        ''' Total successful tag write operations (coin and EAS TT command set)
        ''' </summary>
        ''' <remarks></remarks>
        Public WriteCount As UInt32

        ''' <summary>
        ''' Any exception raised while decoding is swallowed, and the caller receives Nothing
        ''' instead of a partly filled object.
        ''' </summary>
        Friend Shared Function FromL400Response(RawResp As L400Response) As ChannelStatus
            Try
                Return L400_FromL400Response(RawResp)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The reply begins with a 16-bit mask in which each set bit means one group of values
        ''' follows, read in bit order through the shared Offset. A group whose bit is clear is
        ''' absent from the data, and its fields keep zero or False. For example, mask &amp;H05
        ''' fills the temperature and amplifier values, while tuning, noise and the counters stay
        ''' zero.
        ''' </summary>
        Friend Shared Function L400_FromL400Response(RawResp As L400Response) As ChannelStatus
            Dim Ret As New ChannelStatus
            Dim Offset As Integer = 0
            Dim StatusMask As UInt16 = RawResp.ParseUInt16(Offset)
            Ret.StatusMask = StatusMask

            ' The groups must be read in ascending bit order, because moving one block would make
            ' every later group start at the wrong position. Bits above &H10 are kept in
            ' StatusMask but not decoded.
            If StatusMask And &H1 Then
                Ret.OperatingTemp = RawResp.ParseInt8(Offset)
                Ret.TempWarning = RawResp.ParseBoolean(Offset)
            End If

            If StatusMask And &H2 Then
                Ret.AntennaTuning = RawResp.ParseUInt8(Offset)
                Ret.DetuningWarning = RawResp.ParseBoolean(Offset)
            End If

            If StatusMask And &H4 Then
                Ret.AmplifierVoltage_mV = RawResp.ParseUInt16(Offset)
                Ret.AmplifierCurrent_mA = RawResp.ParseUInt16(Offset)
                Ret.AmpPowerCunsumptionWarning = RawResp.ParseBoolean(Offset)
            End If

            If StatusMask And &H8 Then
                Ret.NoiseLevelI = RawResp.ParseUInt8(Offset)
                Ret.NoiseLevelQ = RawResp.ParseUInt8(Offset)
            End If

            If StatusMask And &H10 Then
                Ret.ReadCount = RawResp.ParseUInt32(Offset)
                Ret.WriteCount = RawResp.ParseUInt32(Offset)
            End If

            Return Ret
        End Function

    End Class


    ''' <summary>
    ''' This class will store information about the serial interface parameters
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SerialStatus
        Public CurrentBaudRate As BaudRates
        Public LastConnection As UInt32 'Timestamp
        Public CurrentNumberHostConnections As UInt16
        Public TotalNumberHostConnections As UInt16
        Public TotalBytesSent As UInt32
        Public TotalBytesReceived As UInt32

        ''' <summary>
        ''' As in ChannelStatus, a failure while decoding returns Nothing rather than throwing.
        ''' </summary>
        Friend Shared Function FromL400Response(RawResp As L400Response) As SerialStatus
            Try
                Return L400_FromL400Response(RawResp)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' This is a fixed layout with no length check: byte 0 is the baud rate, 1-4 the last
        ''' connection, 5-6 and 7-8 the connection counts, 9-12 the bytes sent and 13-16 the bytes
        ''' received, 17 bytes in all.
        ''' </summary>
        Friend Shared Function L400_FromL400Response(RawResp As L400Response) As SerialStatus
            Dim Ret As New SerialStatus

            ' CType to an enum does not validate, so a byte with no matching BaudRates member is
            ' stored as its raw value.
            Ret.CurrentBaudRate = CType(RawResp.Data(0), BaudRates)
            Ret.LastConnection = RawResp.GetUInt32(1)
            Ret.CurrentNumberHostConnections = RawResp.GetUInt16(5)
            Ret.TotalNumberHostConnections = RawResp.GetUInt16(7)
            Ret.TotalBytesSent = RawResp.GetUInt32(9)
            Ret.TotalBytesReceived = RawResp.GetUInt32(13)
            Return Ret
        End Function

    End Class

    ''' <summary>
    ''' This class will store information about the USB channel.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class USBStatus
        Public InterfaceUp As Boolean
        Public LastConnection As UInt32 'Timestamp
        Public CurrentNumberHostConnections As UInt16
        Public TotalNumberHostConnections As UInt16
        Public TotalBytesSent As UInt32
        Public TotalBytesReceived As UInt32

        Friend Shared Function FromL400Response(RawResp As L400Response) As USBStatus
            Try
                Return L400_FromL400Response(RawResp)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Only two reply sizes are accepted. One byte carries just the interface state, and 17
        ''' bytes use the SerialStatus layout with byte 0 as the up flag. Any other length returns
        ''' Nothing.
        ''' </summary>
        Friend Shared Function L400_FromL400Response(RawResp As L400Response) As USBStatus
            Dim Ret As New USBStatus
            Select Case RawResp.DataLength
                Case 1
                    ' Any non-zero byte counts as up.
                    Ret.InterfaceUp = Convert.ToBoolean(RawResp.Data(0))
                    Return Ret
                ' There is no Return here, so the 17-byte case falls through to the shared counter
                ' reads below.
                Case 17
                    Ret.InterfaceUp = Convert.ToBoolean(RawResp.Data(0))
                    Ret.LastConnection = RawResp.GetUInt32(1)
                Case Else
                    Return Nothing
            End Select

            Ret.CurrentNumberHostConnections = RawResp.GetUInt16(5)
            Ret.TotalNumberHostConnections = RawResp.GetUInt16(7)
            Ret.TotalBytesSent = RawResp.GetUInt32(9)
            Ret.TotalBytesReceived = RawResp.GetUInt32(13)

            Return Ret
        End Function

    End Class

    ''' <summary>
    ''' This class will store the ethernet configuration (IP, network mask, gateway, DHCP).
    ''' </summary>
    ''' <remarks></remarks>
    Public Class EthernetConfig
        Public DHCPEnabled As Boolean
        Public IPAddress As UInt32
        Public NetworkMask As UInt32
        Public Gateway As UInt32
        Public DNS As UInt32

        Friend Shared Function FromL400Response(RawResp As L400Response) As EthernetConfig
            Try
                Return L400_FromL400Response(RawResp)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' This is a 17-byte layout: the DHCP flag at 0, then four 4-byte addresses at 1, 5, 9 and
        ''' 13.
        ''' </summary>
        Friend Shared Function L400_FromL400Response(RawResp As L400Response) As EthernetConfig
            Return New EthernetConfig() With {
                .DHCPEnabled = RawResp.GetBoolean(0),
                .IPAddress = RawResp.GetIPAdrs(1),
                .NetworkMask = RawResp.GetIPAdrs(5),
                .Gateway = RawResp.GetIPAdrs(9),
                .DNS = RawResp.GetIPAdrs(13)
            }
        End Function

        Public ReadOnly Property IPAddressString As String
            Get
                Return Get_IPString(IPAddress)
            End Get
        End Property

        Public ReadOnly Property NetworkMaskString As String
            Get
                Return Get_IPString(NetworkMask)
            End Get
        End Property

        Public ReadOnly Property GatewayString As String
            Get
                Return Get_IPString(Gateway)
            End Get
        End Property

        Public ReadOnly Property DNSString As String
            Get
                Return Get_IPString(DNS)
            End Get
        End Property

        ''' <summary>
        ''' BitConverter follows the byte order of the running machine, so the bytes of the stored
        ''' UInt32 come out in that order.
        ''' </summary>
        Private Shared Function Get_IPString(V As UInt32) As String
            Return BitConverter.GetBytes(V).AsString("", "")
        End Function
    End Class

    ''' <summary>
    ''' This class will store the ethernet statistics.
    ''' Actual ethernet config is in class <see cref="EthernetConfig"/>
    ''' </summary>
    ''' <remarks>IP Adresses are in little-endian</remarks>

    Public Class EthernetStatus
        Public MACAddress As Byte()
        Public InterfaceUp As Boolean
        Public IPAddress As UInt32
        Public NetworkMask As UInt32
        Public Gateway As UInt32
        Public DNS As UInt32

        Public LastConnection As UInt32 'Timestamp
        Public CurrentNumberHostConnections As UInt16
        Public TotalNumberHostConnections As UInt16
        Public TotalBytesSent As UInt32
        Public TotalBytesReceived As UInt32

        ''' <summary>
        ''' The six-byte buffer (indices 0 to 5) means a 1-byte reply still leaves a zeroed MAC
        ''' rather than Nothing.
        ''' </summary>
        Public Sub New()
            ReDim MACAddress(5)
        End Sub

        Public ReadOnly Property IPAddressString As String
            Get
                Return Get_IPString(IPAddress)
            End Get
        End Property

        Public ReadOnly Property NetworkMaskString As String
            Get
                Return Get_IPString(NetworkMask)
            End Get
        End Property

        Public ReadOnly Property GatewayString As String
            Get
                Return Get_IPString(Gateway)
            End Get
        End Property

        Public ReadOnly Property DNSString As String
            Get
                Return Get_IPString(DNS)
            End Get
        End Property

        Private Shared Function Get_IPString(V As UInt32) As String
            Return BitConverter.GetBytes(V).AsString("", "")
        End Function

        Friend Shared Function FromL400Response(RawResp As L400Response) As EthernetStatus
            Try
                Return L400_FromL400Response(RawResp)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The accepted sizes are 1 byte for the up flag only, 7 for the MAC plus the flag, and 39
        ''' for the full block. 39 = 6 MAC + 1 flag + 4 addresses of 4 bytes + 4 timestamp + 2 + 2
        ''' connection counts + 4 + 4 byte counters. Any other length returns Nothing.
        ''' </summary>
        Friend Shared Function L400_FromL400Response(RawResp As L400Response) As EthernetStatus
            Dim Ret As New EthernetStatus
            Select Case RawResp.DataLength
                Case 1
                    Ret.InterfaceUp = RawResp.GetBoolean(0)
                    Return Ret
                Case 7
                    Ret.MACAddress = RawResp.GetBytes(0, 6)
                    Ret.InterfaceUp = RawResp.GetBoolean(6)
                    Return Ret
                ' Only the 39-byte case falls through to the reads below, which start at offset
                ' 11, right after the IP address.
                Case 39
                    Ret.MACAddress = RawResp.GetBytes(0, 6)
                    Ret.InterfaceUp = RawResp.GetBoolean(6)
                    Ret.IPAddress = RawResp.GetIPAdrs(7)
                Case Else
                    Return Nothing
            End Select
            Ret.NetworkMask = RawResp.GetIPAdrs(11)
            Ret.Gateway = RawResp.GetIPAdrs(15)
            Ret.DNS = RawResp.GetIPAdrs(19)
            Ret.LastConnection = RawResp.GetUInt32(23)
            Ret.CurrentNumberHostConnections = RawResp.GetUInt16(27)
            Ret.TotalNumberHostConnections = RawResp.GetUInt16(29)
            Ret.TotalBytesSent = RawResp.GetUInt32(31)
            Ret.TotalBytesReceived = RawResp.GetUInt32(35)
            Return Ret
        End Function
    End Class

    ''' <summary>
    ''' This class will collect information regarding the current RTC configuration.
    ''' When read, the value is the actual time, when writing, the configured value is updated.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RTCConfig
        Public Const BASE_YEAR As Integer = 2000
        ''' <summary>
        ''' Value from 0 (2000) to 255 (2255).
        ''' If the actual year in the system is below 2000, zero is taken.
        ''' </summary>
        ''' <remarks></remarks>
        Public Year As Byte
        ''' <summary>
        ''' 1-12 for Jan-Dec
        ''' </summary>
        ''' <remarks></remarks>
        Public Month As Byte
        ''' <summary>
        ''' 1-31
        ''' </summary>
        ''' <remarks></remarks>
        Public Day As Byte
        ''' <summary>
        ''' 0-23
        ''' </summary>
        ''' <remarks></remarks>
        Public Hours As Byte
        ''' <summary>
        ''' 0-59
        ''' </summary>
        ''' <remarks></remarks>
        Public Minutes As Byte
        ''' <summary>
        ''' 0-59
        ''' </summary>
        ''' <remarks></remarks>
        Public Seconds As Byte

        Public Sub New()
        End Sub
        Public Sub New(Value As Date)
            ' The year is stored as an offset from BASE_YEAR, and earlier years clamp to 0. A year
            ' of 2256 or later makes CByte overflow, so the constructor throws OverflowException.
            If Value.Year >= BASE_YEAR Then Me.Year = CByte(Value.Year - BASE_YEAR) Else Me.Year = 0
            Me.Month = CByte(Value.Month)
            Me.Day = CByte(Value.Day)
            Me.Hours = CByte(Value.Hour)
            Me.Minutes = CByte(Value.Minute)
            Me.Seconds = CByte(Value.Second)
        End Sub

        Friend Shared Function FromL400Response(RawResp As L400Response) As RTCConfig
            Try
                Return L400_FromL400Response(RawResp)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        Friend Shared Function L400_FromL400Response(RawResp As L400Response) As RTCConfig
            ' Six bytes arrive in the order year, month, day, hours, minutes, seconds, with the
            ' year relative to BASE_YEAR as in the Date constructor. The values are copied without
            ' range checks.
            Return New RTCConfig() With {
                .Year = RawResp.Data(0),
                .Month = RawResp.Data(1),
                .Day = RawResp.Data(2),
                .Hours = RawResp.Data(3),
                .Minutes = RawResp.Data(4),
                .Seconds = RawResp.Data(5)
            }
        End Function
    End Class

    ''' <summary>
    ''' This class will collect information about the product hardware and software version.
    ''' </summary>
    ''' <remarks></remarks>

    Public Class RadioInfo
        ''' <summary>
        ''' Reference of the reader, for a 3-channel L400 reader reference number is "12-L41PN" (without quotes)
        ''' </summary>
        ''' <remarks></remarks>
        Public HardwareReference As String

        ''' <summary>
        ''' Harware version number, a availability of version 152.31.74.2 will be reported as "152.31.74.2" (without quotes)
        ''' </summary>
        ''' <remarks></remarks>
        Public HardwareVersion As String

        ''' <summary>
        ''' Reference of the microcontroller Firmware
        ''' </summary>
        ''' <remarks></remarks>
        Public FirmwareReference As String

        ''' <summary>
        ''' Microcontroller Firmware version, a availability of version 104.23 will be reported as "104.23" (without quotes)
        ''' </summary>
        ''' <remarks></remarks>
        Public FirmwareVersion As String

        ''' <summary>
        ''' Number of available radio frequencies
        ''' </summary>
        ''' <remarks></remarks>
        Public AvailableRFChannels As Byte

        ''' <summary>
        ''' Number of available general purpose digital inputs
        ''' </summary>
        ''' <remarks></remarks>
        Public AvailableIOSets As Byte

        Friend Shared Function FromL400Response(RawResp As L400Response) As RadioInfo
            Try
                Return L400_FromL400Response(RawResp)
            Catch ex As System.Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Fields are read one after another through Offset, so this order must match the reply
        ''' exactly. A change in one field's length shifts every field that follows.
        ''' </summary>
        Friend Shared Function L400_FromL400Response(RawResp As L400Response) As RadioInfo
            Dim Ret As New RadioInfo
            Dim Offset As Integer = 0
            Ret.HardwareReference = RawResp.ParseString(Offset)
            Ret.HardwareVersion = RawResp.ParseVersionLong(Offset).AsString("", "")
            Ret.FirmwareReference = RawResp.ParseString(Offset)
            Ret.FirmwareVersion = RawResp.ParseVersionShort(Offset).AsString("", "")
            Ret.AvailableRFChannels = RawResp.ParseUInt8(Offset)
            Ret.AvailableIOSets = RawResp.ParseUInt8(Offset)
            Return Ret
        End Function
    End Class

End Namespace
