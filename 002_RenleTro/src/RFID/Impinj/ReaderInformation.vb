' Holds the version numbers and uptime reported by a reader and formats them for display. Each
' version is kept as a raw UInt32 and turned into text by the shared version formatter. Uptime is
' held as a count of seconds and exposed as a TimeSpan.
Option Explicit On
Option Strict On
Option Infer On

Namespace RFID.Impinj
    Public Structure ReaderInformation

        Public SoftwareVersion As UInt32
        Public FirmwareVersion As UInt32
        Public FPGAVersion As UInt32
        Public Uptime As UInt32

        Public ReadOnly Property SoftwareVersionAsString() As String
            Get
                Return Mach1Misc.UInt32ToVersionStr(SoftwareVersion, False)
            End Get
        End Property

        Public ReadOnly Property FirmwareVersionAsString() As String
            Get
                Return Mach1Misc.UInt32ToVersionStr(FirmwareVersion, False)
            End Get
        End Property

        Public ReadOnly Property FPGAVersionAsString() As String
            Get
                Return Mach1Misc.UInt32ToVersionStr(FPGAVersion, False)
            End Get
        End Property

        ''' <summary>
        ''' The raw Uptime is treated as whole seconds, so 3661 becomes 01:01:01.
        ''' </summary>
        Public ReadOnly Property UptimeAsTimespan() As TimeSpan
            Get
                Return TimeSpan.FromSeconds(Uptime)
            End Get
        End Property

        ''' <summary>
        ''' Builds a single line from the formatted properties, not from the raw numbers.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("SW: {0}  FW: {1}  FPGA: {2}  Uptime: {3}", SoftwareVersionAsString, FirmwareVersionAsString, FPGAVersionAsString, UptimeAsTimespan)
        End Function

    End Structure
End Namespace
