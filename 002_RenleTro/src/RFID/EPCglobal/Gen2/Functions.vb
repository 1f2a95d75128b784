Namespace RFID.EPCglobal.Gen2
''' <summary>
''' HideModuleName lets callers use these functions without the Functions prefix.
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleName()> _
<CLSCompliant(False)> _
Public Module Functions

    ''' <summary>
    ''' Calculates the number of words required to store the specified number of bits.
    ''' </summary>
    Public Function NumBitsToNumWords(ByVal NumBits As Integer) As Integer
        ' Rounds up: 96 bits gives 6 words, 97 gives 7, and 0 gives 0.
        Return (NumBits + 15) \ 16
    End Function

    '***************************************************************************'
    '*  TID (Tag Identifier) related functions.
    '*      See Gen2 Spec Section 6.3.2.1.1, Table 6.4.
    '*
    '***************************************************************************'

#Region "TID Related Functions"

#Region "GetAllocClassIdFromTID()"
    ''' <summary>
    ''' Returns the Allocation Class ID (AllocClassId) value from the specified EPC Gen2 TID bytes.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.1, Table 6.4 (TID Memory).</remarks>
    Public Function GetAllocClassIdFromTID(ByVal TID As UInt32) As Byte
        ' The class ID is the top 8 bits of the first 32 TID bits.
        Return CByte((TID >> 24) And &HFFUL)
    End Function

    ''' <summary>
    ''' Returns the Allocation Class ID (AllocClassId) value from the specified EPC Gen2 TID words.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.1, Table 6.4 (TID Memory).</remarks>
    Public Function GetAllocClassIdFromTID(ByVal TID16() As UInt16) As Byte
        ' Word 0 is the high half and word 1 the low half, so at least two words are needed. For
        ' example &HE200 and &H3412 form &HE2003412, which gives class &HE2, designer &H003 and
        ' model &H412.
        Return GetAllocClassIdFromTID(CUInt(TID16(0)) << 16 Or CUInt(TID16(1)))
    End Function
#End Region

#Region "GetTagMaskDesignerIdFromTID()"
    ''' <summary>
    ''' Returns the Tag Mask Designer ID (TMN) value from the specified EPC Gen2 TID bytes.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.1, Table 6.4 (TID Memory).</remarks>
    Public Function GetTagMaskDesignerIdFromTID(ByVal TID As UInt32) As UInt16
        ' Takes bits 23..12, a 12-bit field.
        Return CUShort((TID >> 12) And &HFFFUL)
    End Function

    ''' <summary>
    ''' Returns the Tag Mask Designer ID (TMN) value from the specified EPC Gen2 TID words.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.1, Table 6.4 (TID Memory).</remarks>
    Public Function GetTagMaskDesignerIdFromTID(ByVal TID16() As UInt16) As UInt16
        Return GetTagMaskDesignerIdFromTID(CUInt(TID16(0)) << 16 Or CUInt(TID16(1)))
    End Function
#End Region

#Region "GetTagModelNumberTID()"

    Public Function GetTagModelNumberTID(ByVal TID As UInt32) As UInt16
        ' Takes the low 12 bits.
        Return CUShort((TID >> 0) And &HFFFUL)
    End Function

    Public Function GetTagModelNumberTID(ByVal TID16() As UInt16) As UInt16
        ' Uses the same word order as the other TID overloads, with word 0 as the high half.
        Return GetTagModelNumberTID(CUInt(TID16(0)) << 16 Or CUInt(TID16(1)))
    End Function

#End Region

#End Region

    '***************************************************************************'
    '*                   Protocol Control Related Functions                    *'
    '*      See Gen2 Spec Section 6.3.2.1.2                                    *'
    '***************************************************************************'

#Region "Encode/Decode Protocol Control"
#Region "EncodeProtocolControl()"
    ''' <summary>
    ''' Encodes the specified EPC Gen2 Protocol Control flags and values into a PC value.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.2, Table 6.6 (EPC Memory).</remarks>
    <CLSCompliant(False)> _
    Public Function EncodeProtocolControl(ByVal NumWords As Integer) As UInt16
        ' The toggle bit stays clear and the AFI byte is zero.
        Return BuildProtocolControl(NumWords, False, &H0)
    End Function

    ''' <summary>
    ''' Encodes the specified EPC Gen2 Protocol Control flags and values into a PC value.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.2, Table 6.6 (EPC Memory).</remarks>
    <CLSCompliant(False)> _
    Public Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal AFI As Byte) As UInt16
        ' Sets the toggle bit, which marks the low byte as an AFI.
        Return BuildProtocolControl(NumWords, True, AFI)
    End Function
#End Region

#Region "GetAFIFromProtocolControl()"
    ''' <summary>
    ''' Returns the AFI value from the specified Protocol Control value.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.2, Table 6.6 (EPC Memory).</remarks>
    <CLSCompliant(False)> _
    Public Function GetAFIFromProtocolControl(ByVal PC As UInt16) As Byte
        ' Returns the low 8 bits whether or not the toggle bit is set, so a PC built without an
        ' AFI gives 0.
        Return CByte(PC And &HFFUS)
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Encodes the specified EPC Gen2 Protocol Control flags and values into a PC value.
    ''' </summary>
    ''' <remarks>See Gen2 Spec Section 6.3.2.1.2, Table 6.6 (EPC Memory).</remarks>
    Friend Function BuildProtocolControl(ByVal NumWords As Integer, ByVal HasAFI As Boolean, ByVal AFI As Byte) As UInt16
        ' In VB, + and - bind tighter than <<, so this is NumWords << 11, placing the word count
        ' in bits 15..11. 6 words give &H3000. A count of 32 or more, or a negative count,
        ' overflows CUShort and throws.
        Dim LengthBits As UShort = CUShort(NumWords + 1 - 1 << 11)
        ' Bits 10..9 are always zero.
        Dim ReservedBits As UShort = CUShort(&H0 << 9)
        ' Bit 8 is the toggle. IIf evaluates both branches and returns Object, which CUShort
        ' converts.
        Dim ToggleBit As UShort = CUShort(IIf(HasAFI, 1, 0)) << 8
        ' The AFI fills bits 7..0, so 6 words with AFI &HA1 give &H31A1.
        Dim AFIBits As UShort = AFI
        Return LengthBits Or ReservedBits Or ToggleBit Or AFIBits
    End Function

End Module
End Namespace
