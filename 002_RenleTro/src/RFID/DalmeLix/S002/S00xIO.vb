Namespace RFID.DalmeLix.S002

    ''' <summary>
    ''' Class for the IO Status information of the S0xx reader.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class S00xIO
        Public SignalDetectionPin As Boolean
        Public VIO1 As Boolean
        Public VIO2 As Boolean
        Public VIO3 As Boolean
        Public VIO4 As Boolean
        Public DIO1 As Boolean
        Public DIO2 As Boolean
        Public DIO3 As Boolean
        Public DIO4 As Boolean
        Public SIO1 As Boolean
        Public SIO2 As Boolean
        Public SIO3 As Boolean
        Public SIO4 As Boolean
        Public SVIO1 As Boolean
        Public SVIO2 As Boolean
        Public SVIO3 As Boolean
        Public SVIO4 As Boolean
        Public SDIO1 As Boolean
        Public SDIO2 As Boolean
        Public SDIO3 As Boolean
        Public SDIO4 As Boolean

        ''' <summary>
        ''' Function Creates this class data from the data bytes returned from the S0xx reader.
        ''' </summary>
        ''' <param name="Data">Data bytes to create fields from.</param>
        ''' <returns>The S00xIO object that represents the fields of the data bytes.</returns>
        ''' <remarks>This is used to parse the data returned from the S0xx reader into its data fields.</remarks>
        Public Shared Function TryParse(ByVal Data As Byte()) As S00xIO

            ' The object is created before the length check, so any length other than four returns
            ' Nothing and no partly filled object is handed out.
            Dim IOStatus As New S00xIO

            If Data.Length <> 4 Then
                Return Nothing
            End If

            Try

                ' Bit 7 of the first byte is the signal detection pin. Bits 4 to 6 of byte 0 and
                ' bits 4 to 7 of bytes 1 and 2 are never read.
                IOStatus.SignalDetectionPin = CBool(128 And Data(0))

                ' CBool of a masked byte is True for any nonzero result. For example, 4 And &H0C
                ' is 4, so VIO3 is True.
                IOStatus.VIO1 = CBool(1 And Data(0))
                IOStatus.VIO2 = CBool(2 And Data(0))
                IOStatus.VIO3 = CBool(4 And Data(0))
                IOStatus.VIO4 = CBool(8 And Data(0))

                IOStatus.DIO1 = CBool(1 And Data(1))
                IOStatus.DIO2 = CBool(2 And Data(1))
                IOStatus.DIO3 = CBool(4 And Data(1))
                IOStatus.DIO4 = CBool(8 And Data(1))

                IOStatus.SIO1 = CBool(1 And Data(2))
                IOStatus.SIO2 = CBool(2 And Data(2))
                IOStatus.SIO3 = CBool(4 And Data(2))
                IOStatus.SIO4 = CBool(8 And Data(2))

                ' Byte 3 carries two groups: the low nibble gives SVIO1 to SVIO4 and the high
                ' nibble gives SDIO1 to SDIO4. For example, &H21 sets SVIO1 and SDIO2.
                IOStatus.SVIO1 = CBool(1 And Data(3))
                IOStatus.SVIO2 = CBool(2 And Data(3))
                IOStatus.SVIO3 = CBool(4 And Data(3))
                IOStatus.SVIO4 = CBool(8 And Data(3))

                IOStatus.SDIO1 = CBool(16 And Data(3))
                IOStatus.SDIO2 = CBool(32 And Data(3))
                IOStatus.SDIO3 = CBool(64 And Data(3))
                IOStatus.SDIO4 = CBool(128 And Data(3))

            Catch ex As Exception
                ' A failure while decoding returns Nothing, the same result as a wrong length, so
                ' callers only need one check.
                IOStatus = Nothing
            End Try

            Return IOStatus

        End Function

    End Class

End Namespace
