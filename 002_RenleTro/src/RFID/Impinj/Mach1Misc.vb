Namespace RFID.Impinj

    Public NotInheritable Class Mach1Misc

        ''' <summary>Lowest and highest transmit power the reader takes, in dBm.</summary>
        Public Const MinTxPower_dBm As Double = 15.0
        Public Const MaxTxPower_dBm As Double = 32.5
        ''' <summary>The reader takes transmit power in steps of a quarter dBm.</summary>
        Public Const TxPowerSteps_per_dBm As Double = 4.0

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A version is four bytes, most significant first: &amp;H01020304 gives "1.2.3.4", or
        ''' "01.02.03.04" in hexadecimal.
        ''' </summary>
        Public Shared Function UInt32ToVersionStr(ByVal Version As UInt32, ByVal AsHex As Boolean) As String
            Dim parts(3) As String
            For i As Integer = 0 To 3
                Dim b As Byte = CByte((Version >> (24 - 8 * i)) And &HFFUI)
                parts(i) = If(AsHex, b.ToString("X2"), b.ToString())
            Next
            Return String.Join(".", parts)
        End Function

        ''' <summary>
        ''' The frame header of a command: its category byte followed by its message id.
        ''' </summary>
        Public Shared Function BuildFrameHeader(ByVal Category As CommandSetCodes, ByVal MID As Byte) As UInt16
            Return CUShort((CUShort(Category) << 8) Or MID)
        End Function

        Public Shared Function IsValidTxPower(ByVal TxPower_dBm As Double) As Boolean
            Return (TxPower_dBm >= MinTxPower_dBm) AndAlso (TxPower_dBm <= MaxTxPower_dBm)
        End Function

        ''' <summary>
        ''' The reader's byte for a power in dBm, rounded to the nearest quarter dBm: 21.0 gives 84.
        ''' </summary>
        Public Shared Function TxPowerdBmToByte(ByVal TxPower_dBm As Double) As Byte
            Return CByte(Math.Round(TxPower_dBm * TxPowerSteps_per_dBm))
        End Function

    End Class

End Namespace
