' Encodes and decodes a 96-bit SSCC tag identifier held as four fields: filter, partition, company
' prefix and serial reference. The partition value indexes a shared table that splits 58 bits
' between the company prefix and the serial reference and fixes their digit counts. The prefix and
' serial setters check against the widths of the current partition, so the partition must be set
' before either number. Values come in through the field constructor, an SSCC object, a hex
' string, a byte array or a dotted URI string. They go out through the BitSet property, the SSCC
' property or the two dotted string forms.
Option Explicit On
Option Strict On
Option Infer On

Imports RenleTro.GS1
Imports RenleTro.Utility

Namespace RFID.EPCglobal
    <CLSCompliant(False)> _
    Partial Public Class SSCC96
        Inherits EPCAbstract

#Region " Type Definitions "

        ''' <summary>Defined filter values used by this encoding.</summary>
        Public Enum FilterValues As Byte
            AllOthers = 0
            Undefined = 1
            LogisticalShippingUnit = 2
            ''' <summary>
            ''' MinValue shares the underlying value 0 with AllOthers, so the two compare equal;
            ''' MaxValue 7 is the largest number the 3-bit filter field can hold.
            ''' </summary>
            MinValue = 0
            MaxValue = 7
        End Enum

#End Region

#Region " Constants "

        ''' <summary>Minimum allowed value for the Filter field. (Inclusive)</summary>
        Public Const MIN_FILTER_VALUE As Byte = &H0
        ''' <summary>Maximum allowed value for the Filter field. (Inclusive)</summary>
        Public Const MAX_FILTER_VALUE As Byte = &H7
        ''' <summary>Minimum allowed value for the Partition field. (Inclusive)</summary>
        Public Const MIN_PARTITION_VALUE As Byte = &H0
        ''' <summary>Maximum allowed value for the Partition field. (Inclusive)</summary>
        Public Const MAX_PARTITION_VALUE As Byte = &H6
        ''' <summary>Minimum allowed value for the Serial Reference field. (Inclusive)</summary>
        Public Const MIN_SERIAL_NUMBER As ULong = 0
        ''' <summary>Maximum allowed value for the Serial Reference field. (Inclusive)</summary>
        Public Const MAX_SERIAL_NUMBER As ULong = &H3FFFFFFFFFUL

#End Region

#Region " Private Constants "

        ''' <summary>
        ''' Written into bits 95..88 by the BitSet property, and compared against those bits by
        ''' ParseBitSet before any field is read.
        ''' </summary>
        Friend Const HEADER_BYTE As Byte = &H31
        Friend Const BIT_LENGTH As Integer = 96
        Public Const URI_PURE_ID_GS1ID As String = "sscc"
        Public Const URI_EPC_TAG_ENC_NAME As String = "sscc-96"
        Friend Const URI_TAGENC_PREFIX As String = URI_EPC_TAG_ENC_NAME

        ''' <summary>
        ''' Despite the name, this is a bit count: bits 81 down to 24 of the 96 are shared by the
        ''' company prefix and the serial reference, which is 58 bits.
        ''' </summary>
        Friend Const TOTAL_NUMERIC_CHARACTERS As Integer = 58
        ''' <summary>
        ''' Digits shared by the company prefix and the serial reference, so the serial gets 17
        ''' minus the prefix digit count, e.g. a 7-digit prefix leaves 10 serial digits.
        ''' </summary>
        Friend Const SERIALREFERENCE_MAX_LENGTH As Integer = 17
        ''' <summary>
        ''' Serial width for partition 6, the widest case: 58 - 20 = 38 bits, which matches
        ''' MAX_SERIAL_NUMBER.
        ''' </summary>
        Friend Const SERIALREFERENCE_MAX_NUMBITS As Integer = 38

#End Region

#Region " Partition Table "

        ''' <summary>
        ''' Both arrays are indexed by partition value 0..6. For example, partition 3 gives a
        ''' 30-bit, 9-digit prefix and leaves 58 - 30 = 28 bits and 17 - 9 = 8 digits for the serial
        ''' reference.
        ''' </summary>
        Friend Shared s_CompanyPrefixNumBits() As Integer
        Friend Shared s_CompanyPrefixLength() As Integer
        Shared Sub New()
            ReDim s_CompanyPrefixNumBits(6)
            s_CompanyPrefixNumBits(0) = 40
            s_CompanyPrefixNumBits(1) = 37
            s_CompanyPrefixNumBits(2) = 34
            s_CompanyPrefixNumBits(3) = 30
            s_CompanyPrefixNumBits(4) = 27
            s_CompanyPrefixNumBits(5) = 24
            s_CompanyPrefixNumBits(6) = 20

            ReDim s_CompanyPrefixLength(6)
            s_CompanyPrefixLength(0) = 12
            s_CompanyPrefixLength(1) = 11
            s_CompanyPrefixLength(2) = 10
            s_CompanyPrefixLength(3) = 9
            s_CompanyPrefixLength(4) = 8
            s_CompanyPrefixLength(5) = 7
            s_CompanyPrefixLength(6) = 6
        End Sub

        ''' <summary>
        ''' Maps a prefix digit count to its partition: 12 digits gives 0, and 6 digits gives 6.
        ''' </summary>
        Friend Shared Function CalcPartitionValue(ByVal prefixLength As Integer) As Byte
            Return CByte(12 - prefixLength)
        End Function

        ''' <summary>
        ''' A partition above 6 is clamped to 6, whose 20-bit prefix gives the smallest maximum.
        ''' With partition 0 the result is 2^40 - 1.
        ''' </summary>
        Friend Shared Function CalcMaxCompanyPrefixValue(ByVal partitionValue As Byte) As ULong
            If partitionValue > MAX_PARTITION_VALUE Then partitionValue = MAX_PARTITION_VALUE
            Dim numBits As Integer = s_CompanyPrefixNumBits(partitionValue)
            Return (1UL << numBits) - 1UL
        End Function

        ''' <summary>
        ''' Here an out-of-range partition falls back to 0 instead, because that row leaves the
        ''' serial its narrowest width: 58 - 40 = 18 bits, so the maximum is 262143.
        ''' </summary>
        Friend Shared Function CalcMaxSerialReferenceValue(ByVal partitionValue As Byte) As ULong
            If partitionValue > MAX_PARTITION_VALUE Then partitionValue = 0
            Dim numBits As Integer = TOTAL_NUMERIC_CHARACTERS - s_CompanyPrefixNumBits(partitionValue)
            Return (1UL << numBits) - 1UL
        End Function

#End Region

#Region " Ctors "

        ''' <summary>
        ''' The order of assignments matters. PartitionValue is set while the prefix and serial are
        ''' still zero, so its compatibility checks pass. The two numbers are then checked against
        ''' the new partition's widths rather than the default partition 0.
        ''' </summary>
        Public Sub New( _
                ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                ByVal CompanyPrefix As ULong, ByVal SerialReference As ULong _
        )
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.SerialReference = SerialReference
        End Sub

        ''' <summary>
        ''' The partition comes from the SSCC's prefix digit count before the number fields are
        ''' assigned. The SSCCValue setter then checks them against that partition's widths.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal SSCCValue As SSCC)
            Me.FilterValue = FilterValue
            Dim numComPrefixChars As Integer = SSCCValue.CompanyPrefixLength
            Me.PartitionValue = CalcPartitionValue(numComPrefixChars)
            If numComPrefixChars < 6 OrElse 12 < numComPrefixChars Then
                Throw New ArgumentOutOfRangeException("SSCCValue", numComPrefixChars, "Must be in the inclusive range [ 6, 12 ] .")
            End If
            Me.SSCCValue = SSCCValue
        End Sub

        ''' <summary>
        ''' The expected length comes from the base class's HexStringLen.
        ''' </summary>
        Public Sub New(ByVal HexString As String)
            If HexString.Length <> HexStringLen Then Throw New ArithmeticException("Invalid HexString length.")
            ' ParseBitSet runs on a new instance whose fields are still zero, so its partition
            ' change cannot clash with earlier values.
            ParseBitSet(New BitSet(HexString))
        End Sub

        Public Sub New(ByVal ByteArray() As Byte)
            If ByteArray.Length <> NumBytes Then Throw New ArgumentException("Invalid ByteArray length.")
            ' Array.Reverse works in place, so a copy is reversed and the caller's array is left as
            ' it was. The BitSet gets the bytes in the opposite order to the one given.
            Dim Reversed() As Byte = CType(ByteArray.Clone(), Byte())
            Array.Reverse(Reversed)
            ParseBitSet(New BitSet(Reversed))
        End Sub

#End Region

#Region " ReadOnly Properties "

        Public Overrides ReadOnly Property Header() As Byte
            Get
                Return HEADER_BYTE
            End Get
        End Property

        Public Overrides ReadOnly Property BitLength() As Integer
            Get
                Return BIT_LENGTH
            End Get
        End Property

        Public Overrides ReadOnly Property UriPureIdGS1Id() As String
            Get
                Return URI_PURE_ID_GS1ID
            End Get
        End Property

        Public Overrides ReadOnly Property UriEpcTagEncName() As String
            Get
                Return URI_EPC_TAG_ENC_NAME
            End Get
        End Property

        ''' <summary>
        ''' Packs the fields from the most significant bit down: header 95..88, filter 87..85 and
        ''' partition 84..82. The prefix and serial then split 81..24. Bits 23..0 are not set here.
        ''' </summary>
        Public Overrides ReadOnly Property BitSet() As BitSet
            Get
                Dim bs As New BitSet(BIT_LENGTH)
                bs.SetBits(Header, 95, 88)
                bs.SetBits(_FilterValue, 87, 85)
                bs.SetBits(_PartitionValue, 84, 82)
                Dim coPrefLen As Integer = CompanyPrefixNumBits
                ' With partition 0 the prefix takes 40 bits, 81..42, and the serial takes 41..24.
                ' With partition 6 the prefix takes 81..62 and the serial takes 61..24.
                bs.SetBits(_CompanyPrefix, 81, 82 - coPrefLen)
                bs.SetBits(_SerialReference, 81 - coPrefLen, 24)
                Return bs
            End Get
        End Property

#End Region

#Region " Read-Write Properties "

        ''' <summary>SSCC filter value that is an indicator of the packaging of the item or the function of the logical entity tagged.  Only the values 0 and 2 are used in this encoding.</summary>
        Private _FilterValue As Byte = &H0
        ''' <summary>SSCC filter value that is an indicator of the packaging of the item or the function of the logical entity tagged.  Only the values 0 and 2 are used in this encoding.</summary>
        Public Property FilterValue() As Byte
            Get
                Return _FilterValue
            End Get
            Set(ByVal value As Byte)
                ' Any 3-bit value is accepted, not only the values named in FilterValues.
                If value > MAX_FILTER_VALUE Then Throw New ArgumentOutOfRangeException("FilterValue", value, "Must be in the inclusive range [ 0, 7 ] .")
                _FilterValue = value
            End Set
        End Property

        ''' <summary>Field value that determines the bit length of the Company Prefix, and its numeric <b>range</b> of digits, and the bit length of the Serial Reference, as well as the number of numeric <b>digits</b> for the Serial Reference.</summary>
        Private _PartitionValue As Byte = &H0
        ''' <summary>Field value that determines the bit length of the Company Prefix, and its numeric <b>range</b> of digits, and the bit length of the Serial Reference, as well as the number of numeric <b>digits</b> for the Serial Reference.</summary>
        Public Property PartitionValue() As Byte
            Get
                Return _PartitionValue
            End Get
            Set(ByVal value As Byte)
                If value > MAX_PARTITION_VALUE Then Throw New ArgumentOutOfRangeException("PartitionValue", value, "Must be in the inclusive range [ 0, 6 ] .")
                ' The current numbers must still fit the new partition. For example, a serial
                ' reference of 300000 fits partition 6 but exceeds the 262143 limit of partition
                ' 0, so switching to 0 throws.
                If _CompanyPrefix > CalcMaxCompanyPrefixValue(value) Then Throw New ArgumentException("Current CompanyPrefix is incompatible with new PartitionValue.", "PartitionValue")
                If _SerialReference > CalcMaxSerialReferenceValue(value) Then Throw New ArgumentException("Current SerialReference is incompatible with new PartitionValue.", "PartitionValue")
                _PartitionValue = value
            End Set
        End Property

        ''' <summary>Number that identifies the subscribing entity.</summary>
        Private _CompanyPrefix As ULong = &H0
        ''' <summary>Number that identifies the subscribing entity.</summary>
        Public Property CompanyPrefix() As ULong
            Get
                Return _CompanyPrefix
            End Get
            Set(ByVal value As ULong)
                ' The bound comes from the current partition, so set PartitionValue first.
                If value > MaxCompanyPrefixValue Then
                    Throw New ArgumentOutOfRangeException("CompanyPrefix", value, "Must be in the range [ 0, " & MaxCompanyPrefixValue.ToString())
                End If
                _CompanyPrefix = value
            End Set
        End Property

        ''' <summary>Number for a logistical shipping unit.</summary>
        Private _SerialReference As ULong = &H0
        ''' <summary>Number for a logistical shipping unit.</summary>
        Public Property SerialReference() As ULong
            Get
                Return _SerialReference
            End Get
            Set(ByVal value As ULong)
                If value > MaxSerialReferenceValue Then
                    Throw New ArgumentOutOfRangeException("SerialReference", value, "Must be in the range [ 0, " & MaxSerialReferenceValue.ToString())
                End If
                _SerialReference = value
            End Set
        End Property

        ''' <summary>Allows the setting and getting of the data as an SSCC object.</summary>
        Public Property SSCCValue() As SSCC
            Get
                ' Rebuilds the 17 digits the SSCC constructor receives. The serial reference is
                ' zero-padded, and its first digit is moved in front of the company prefix as the
                ' extension digit. Example with partition 5: prefix 1234567 and serial 42 give "0"
                ' & "1234567" & "000000042" = "01234567000000042".
                Dim coPrefLen As Integer = CompanyPrefixLength
                Dim serRefLen As Integer = SERIALREFERENCE_MAX_LENGTH - CompanyPrefixLength
                Dim coPref As String = _CompanyPrefix.ToString("D" & coPrefLen.ToString)
                Dim serRef As String = _SerialReference.ToString("D" & serRefLen.ToString)
                Return New SSCC(serRef.Substring(0, 1) & coPref & serRef.Substring(1), coPrefLen, False)
            End Get
            Set(ByVal value As SSCC)
                ' Leading zeros are lost in the numeric fields. They are restored from the
                ' partition's digit counts when the value is formatted again. This setter does not
                ' change PartitionValue.
                CompanyPrefix = CULng(value.CompanyPrefix)
                ' The extension digit is concatenated ahead of the serial number, so it becomes
                ' the leading digit of the serial reference, mirroring the getter.
                SerialReference = CULng(value.ExtensionDigit & value.SerialNumber)
            End Set
        End Property

#End Region

#Region " ReadOnly Helper Properties "

        ''' <summary>
        ''' Depends on _PartitionValue, so the bound changes whenever the partition does.
        ''' </summary>
        ReadOnly Property MaxCompanyPrefixValue() As ULong
            Get
                Return CULng((1UL << CompanyPrefixNumBits) - 1)
            End Get
        End Property

        ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return s_CompanyPrefixNumBits(_PartitionValue)
            End Get
        End Property

        ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return s_CompanyPrefixLength(_PartitionValue)
            End Get
        End Property

        ReadOnly Property MaxSerialReferenceValue() As ULong
            Get
                Return CULng((1UL << SerialReferenceNumBits) - 1)
            End Get
        End Property

        ReadOnly Property SerialReferenceNumBits() As Integer
            Get
                Return TOTAL_NUMERIC_CHARACTERS - s_CompanyPrefixNumBits(_PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' For example, partition 0 gives 17 - 12 = 5 serial digits.
        ''' </summary>
        ReadOnly Property SerialReferenceLength() As Integer
            Get
                Return SERIALREFERENCE_MAX_LENGTH - s_CompanyPrefixLength(_PartitionValue)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Both parts are zero-padded to the partition's digit counts. With partition 5, prefix
        ''' 1234567 and serial 42, the result is "1234567.0000000042".
        ''' </summary>
        Public Overrides Function GetGS1IdString() As String
            Dim coPrefLen As Integer = CompanyPrefixLength
            Dim serRefLen As Integer = SERIALREFERENCE_MAX_LENGTH - CompanyPrefixLength
            Dim coPref As String = _CompanyPrefix.ToString("D" & coPrefLen.ToString)
            Dim serRef As String = _SerialReference.ToString("D" & serRefLen.ToString)
            Return coPref & "." & serRef
        End Function

        ''' <summary>
        ''' The prefix is padded to its full digit count, which matters because ParseURITagEncoding
        ''' derives the partition from that length. For example, filter 2 with the values above
        ''' gives "2.1234567.0000000042".
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Dim coPrefLen As Integer = CompanyPrefixLength
            Dim serRefLen As Integer = SERIALREFERENCE_MAX_LENGTH - CompanyPrefixLength
            Dim coPref As String = _CompanyPrefix.ToString("D" & coPrefLen.ToString)
            Dim serRef As String = _SerialReference.ToString("D" & serRefLen.ToString)
            Return _FilterValue.ToString() & "." & coPref & "." & serRef
        End Function

#End Region

#Region " Comparison Methods "

        ''' <summary>
        ''' The copy goes through the validating constructor, so it carries the same four field
        ''' values.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New SSCC96( _
                Me._FilterValue, _
                Me._PartitionValue, _
                Me._CompanyPrefix, _
                Me._SerialReference _
            )
        End Function

        ''' <summary>
        ''' Orders by filter, then partition, then company prefix, then serial reference. Anything
        ''' that is not an SSCC96, Nothing included, throws instead of comparing.
        ''' </summary>
        Public Overrides Function CompareTo(ByVal obj As Object) As Integer
            Dim that As SSCC96 = TryCast(obj, SSCC96)
            If that Is Nothing Then Throw New ArgumentException("Object is not an SSCC96.")
            Dim result As Integer = 0
            result = Me._FilterValue.CompareTo(that._FilterValue)
            If result = 0 Then
                result = Me._PartitionValue.CompareTo(that._PartitionValue)
                If result = 0 Then
                    result = Me._CompanyPrefix.CompareTo(that._CompanyPrefix)
                    If result = 0 Then
                        result = Me._SerialReference.CompareTo(that._SerialReference)
                    End If
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Two values are equal only when all four fields match. Any other EPC type or Nothing
        ''' gives False.
        ''' </summary>
        Public Overrides Function Equals(ByVal epc As EPCAbstract) As Boolean
            Dim that As SSCC96 = TryCast(epc, SSCC96)
            If that Is Nothing Then Return False
            If Me._FilterValue <> that._FilterValue Then Return False
            If Me._PartitionValue <> that._PartitionValue Then Return False
            If Me._CompanyPrefix <> that._CompanyPrefix Then Return False
            If Me._SerialReference <> that._SerialReference Then Return False
            Return True
        End Function

#End Region

#Region " Static Parse Methods "

        ''' <summary>
        ''' Expects exactly three dot-separated parts: filter, company prefix and serial reference.
        ''' A non-numeric or oversized part makes the conversion throw.
        ''' </summary>
        Public Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As SSCC96
            Dim splitted() As String = TagEncoding.Split(New Char() {"."c})
            If splitted.Length <> 3 Then Throw New ArgumentException("Invalid URI TagEncoding string.", "TagEncoding")
            Dim filter As Byte = CByte(splitted(0))
            ' The partition comes from the prefix's digit count, so leading zeros are significant:
            ' "0614141" has 7 digits and gives partition 5.
            Dim partition As Byte = CalcPartitionValue(splitted(1).Length)
            Dim companyPrefix As ULong = CULng(splitted(1))
            Dim serialReference As ULong = CULng(splitted(2))
            Return New SSCC96(filter, partition, companyPrefix, serialReference)
        End Function

        ''' <summary>
        ''' 24 hex characters carry the 96 bits.
        ''' </summary>
        Public Shared Function ParseHexString(ByVal HexString As String) As SSCC96
            If HexString.Length <> 24 Then Throw New ArithmeticException("Invalid HexString length.")
            Return New SSCC96(HexString)
        End Function

#End Region

#Region " Helper methods "

        ''' <summary>
        ''' Fields are assigned through the validating setters in the same order as the field
        ''' constructor. The prefix and serial widths therefore come from the partition just
        ''' decoded. Bits 23..0 are not read.
        ''' </summary>
        Friend Sub ParseBitSet(ByVal bs As BitSet)
            'Parameter validation
            If bs.GetBits(95, 88) <> Header Then Throw New ArgumentException("Invalid Header value.")

            'Actual parsing
            FilterValue = CByte(bs.GetBits(87, 85))
            ' A 3-bit field can decode to 7, which the PartitionValue setter rejects.
            PartitionValue = CByte(bs.GetBits(84, 82))
            Dim companyPrefLen As Integer = CompanyPrefixNumBits
            CompanyPrefix = bs.GetBits(81, 82 - companyPrefLen)
            SerialReference = bs.GetBits(81 - companyPrefLen, 24)

        End Sub

#End Region

    End Class
End Namespace
