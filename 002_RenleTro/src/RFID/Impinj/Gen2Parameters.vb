' Holds one set of Gen2 air-protocol settings as public fields with defaults, and converts them to
' and from a parameter byte stream. BuildByteArray writes the two mandatory values first and then
' each optional value tagged with its parameter choice. Parse reads in the same order, so both
' sides must keep the mandatory values leading.
Option Explicit On
Option Strict On
Option Infer On

Namespace RFID.Impinj
    <Serializable()> _
    Public Class Gen2Parameters

#Region " Fields "

        Public Session As SessionCode = SessionCode.Session2
        Public AutoSet As AutoSetCode = AutoSetCode.SelfConfiguredByModem

        Public ModemModulation As ModemModulationCode = ModemModulationCode.PR_ASK
        Public Tari As TariCode = TariCode.US_12_5
        Public PIE As PIECode = PIECode.P_1_5_vs_1
        Public PW As PWCode = PWCode.Short
        Public TtoRLinkFreq As TtoRLinkFreqCode = TtoRLinkFreqCode.HZ_160K
        Public TtoRLinkMod As TtoRLinkModCode = TtoRLinkModCode.FM0
        Public HandleReporting As HandleReportingCode = HandleReportingCode.DontReportTagHandle
        Public DivideRatio As DivideRatioCode = DivideRatioCode.R_64_3
        Public ModeId As ModeIdCode = ModeIdCode.HybridMode
        Public InventorySearchMode As InventorySearchModeCode = InventorySearchModeCode.DualTargetInventory

#End Region

#Region " Methods "

        ''' <summary>
        ''' Every optional parameter is always written, even when it still holds its default.
        ''' </summary>
        Friend Function BuildByteArray() As Byte()
            'Build complete parameter set
            Dim writer As New Mach1ParamWriter
            writer.WriteManFix(Me.Session)
            writer.WriteManFix(Me.AutoSet)
            writer.WriteOptFix(ParamChoice.ModemModulation, Me.ModemModulation)
            writer.WriteOptFix(ParamChoice.Tari, Me.Tari)
            writer.WriteOptFix(ParamChoice.PIE, Me.PIE)
            writer.WriteOptFix(ParamChoice.PW, Me.PW)
            writer.WriteOptFix(ParamChoice.TtoRLinkFreq, Me.TtoRLinkFreq)
            writer.WriteOptFix(ParamChoice.TtoRLinkMod, Me.TtoRLinkMod)
            writer.WriteOptFix(ParamChoice.HandleReporting, Me.HandleReporting)
            writer.WriteOptFix(ParamChoice.DivideRatio, Me.DivideRatio)
            writer.WriteOptFix(ParamChoice.ModeId, Me.ModeId)
            writer.WriteOptFix(ParamChoice.InventorySearchMode, Me.InventorySearchMode)
            Return writer.Data

        End Function

        ''' <summary>
        ''' Any failure inside Parse, whatever its kind, is swallowed and reported as Nothing.
        ''' </summary>
        Friend Shared Function TryParse(ByVal Data() As Byte) As Gen2Parameters
            Try
                Return Gen2Parameters.Parse(Data)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Optional fields that are not present in the data keep their declared defaults.
        ''' </summary>
        Friend Shared Function Parse(ByVal Data() As Byte) As Gen2Parameters
            Dim g2p As New Gen2Parameters()
            Dim reader As New Mach1ParamReader(Data)
            g2p.Session = CType(reader.ReadManFixUInt8(), SessionCode)
            g2p.AutoSet = CType(reader.ReadManFixUInt8(), AutoSetCode)
            ' Each optional parameter is identified by peeking its id before it is read. An
            ' unknown id ends the loop, leaving any remaining bytes unread.
            Do Until reader.EndOfData
                Select Case reader.PeekOptParamId()
                    Case &H1 : g2p.ModemModulation = CType(reader.ReadOptFixUInt8(), ModemModulationCode)
                    Case &H2 : g2p.Tari = CType(reader.ReadOptFixUInt8(), TariCode)
                    Case &H3 : g2p.PIE = CType(reader.ReadOptFixUInt8(), PIECode)
                    Case &H4 : g2p.PW = CType(reader.ReadOptFixUInt8(), PWCode)
                    Case &H5 : g2p.TtoRLinkFreq = CType(reader.ReadOptFixUInt8(), TtoRLinkFreqCode)
                    Case &H6 : g2p.TtoRLinkMod = CType(reader.ReadOptFixUInt8(), TtoRLinkModCode)
                    Case &H7 : g2p.HandleReporting = CType(reader.ReadOptFixUInt8(), HandleReportingCode)
                    Case &H8 : g2p.DivideRatio = CType(reader.ReadOptFixUInt8(), DivideRatioCode)
                    ' ModeId is the only parameter read as a 16-bit value; all the others are
                    ' 8-bit.
                    Case &H9 : g2p.ModeId = CType(reader.ReadOptFixUInt16(), ModeIdCode)
                    Case &HA : g2p.InventorySearchMode = CType(reader.ReadOptFixUInt8(), InventorySearchModeCode)
                    Case Else : Exit Do
                End Select
            Loop
            Return g2p
        End Function

#End Region

    End Class
End Namespace
