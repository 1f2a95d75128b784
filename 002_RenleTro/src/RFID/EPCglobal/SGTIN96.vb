' Represents a 96-bit serialized trade item code and converts it between numeric fields, a packed
' bit layout, hex text, byte arrays and dotted strings. The partition value decides how the 44
' bits after the header, filter and partition are split between company prefix and item reference,
' so the two prefix and item limits depend on it. Every constructor and decoder writes through the
' validating property setters, setting partition before prefix and item reference. BitSet packs
' the fields and SetFromBitSet unpacks them, so the two must keep the same bit positions.
Imports RenleTro.Utility

Namespace RFID.EPCglobal
''' <summary>
''' The SGTIN96 Electronic Product Code.
''' </summary>
''' <remarks>Serialized Global Trade Item Number tag encoding version</remarks>
<CLSCompliant(False)> _
Partial Public Class SGTIN96
    Inherits EPCAbstract

#Region " Constants "

    ''' <summary>
    ''' Every filter value fits the 3-bit field at bits 87-85; MinValue and MaxValue share numbers
    ''' with real filters and only bound the range.
    ''' </summary>
    Public Enum FilterValues As Byte
        AllOthers = 0
        RetailConsumerTradeItem = 1
        StandardTradeItemGrouping = 2
        SingleShippingConsumerTraideItem = 3
        MinValue = 0
        MaxValue = 7
    End Enum

    ''' <summary>Minimum Integer value for Filter.</summary>
    Public Const MIN_FILTER_VALUE As Byte = FilterValues.MinValue
    ''' <summary>Maximum Integer value for Filter.</summary>
    Public Const MAX_FILTER_VALUE As Byte = FilterValues.MaxValue

    ''' <summary>Minimum Integer value for Partitioning.</summary>
    Public Const MIN_PARTITION_VALUE As Byte = 0
    ''' <summary>Maximum Integer value for Partitioning.</summary>
    Public Const MAX_PARTITION_VALUE As Byte = 6

    ''' <summary>Minimum serial number value assignable. This value is inclusive.</summary>
    Public Const MIN_SERIAL_NUMBER As ULong = 0
    ''' <summary>Maximum serial number value assignable. This value is inclusive.</summary>
    Public Const MAX_SERIAL_NUMBER As ULong = 274877906943 '2^38 - 1

    ''' <summary>
    ''' Fills the top 8 bits of every encoding; SetFromBitSet rejects any bit set whose top byte
    ''' differs.
    ''' </summary>
    Friend Const HEADER_VALUE As Byte = &H30 '8-bit Unsigned Int (0x30)
    Friend Const TOTAL_NUM_BITS As Integer = 96

    Public Const URI_PURE_ID_GS1ID As String = "sgtin"
    Public Const URI_EPC_TAG_ENC_NAME As String = "sgtin-96"
    Friend Const URI_TAGENC_PREFIX As String = URI_EPC_TAG_ENC_NAME

#Region " Bit Encoding "
    Friend Const NUM_SERIAL_NUM_BITS As Integer = 38
    Friend Const NUM_GTIN_BITS As Integer = 44 'join of companyPrefix & ItemRef bits...
#End Region '" Bit Encoding "

#Region " Part & Filter Values "

    ''' <summary>
    ''' Indexed by partition value 0 to 6; item reference gets the rest of the 44 bits, e.g.
    ''' partition 5 gives the prefix 24 bits and the item reference 20.
    ''' </summary>
    Friend Shared PART_VALUES_COMPANY_NUM_BITS() As Integer _
        = {40, 37, 34, 30, 27, 24, 20}
    ''' <summary>
    ''' Prefix digit count per partition; item reference gets the rest of the 13 digits, e.g.
    ''' partition 5 gives 7 prefix digits and 6 item reference digits.
    ''' </summary>
    Friend Shared PART_VALUES_COMPANY_DIGIT_LEN() As Integer _
        = {12, 11, 10, 9, 8, 7, 6}

#End Region '" Part & Filter Values "

#Region " ASCII Encoding "
    'In terms of characters, the digits are actually 13 characters long, but total length should be 14
    Friend Const NUM_GTIN_DIGITS As Integer = 13
#End Region '" ASCII Encoding "

#End Region '" Constants "

#Region " Data Members "

    ''' <summary>
    ''' Friend fields: writing them directly skips the range checks the property setters enforce.
    ''' </summary>
    Friend Filter As Byte = 0 '3bits
    Friend Partition As Byte = 0 '3bits
    Friend m_CompanyPrefix As ULong = 0 '40bits
    Friend m_ItemReference As ULong = 0 '24bits - note the first digit is an indicator digit
    Friend m_SerialNumber As ULong = 0 '38bits

#End Region '" Data Members "

#Region " Constructors "

    ''' <summary>
    ''' Partition is set before prefix and item reference because their setters check against limits
    ''' derived from the current partition; the fields start at zero, so the partition setter's
    ''' checks pass here.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
            ByVal CompanyPrefix As ULong, ByVal ItemReference As ULong, ByVal SerialNumber As ULong)

        MyBase.New()
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.ItemReference = ItemReference
        Me.SerialNumber = SerialNumber
    End Sub

    Public Sub New(ByVal HexString As String)
        If HexString.Length <> HexStringLen Then
            Throw New ArithmeticException("HexString is invalid.")
        Else
            SetFromBitSet(New BitSet(HexString))
        End If
    End Sub 'New

    Public Sub New(ByVal ByteArray() As Byte)

        ' The array length is checked against the base class byte count before any decoding.
        If ByteArray.Length <> NumBytes Then
            Throw New ArgumentException("byteArray is invalid.")
        Else
            ' Reverses a copy, so the caller's array keeps its byte order.
            Dim Reversed() As Byte = CType(ByteArray.Clone(), Byte())
            Array.Reverse(Reversed)
            Me.SetFromBitSet(New BitSet(Reversed))
        End If
    End Sub 'New

#End Region '" Constructors "

#Region " Properties "

    Public Overloads Overrides ReadOnly Property Header() As Byte
        Get
            Return SGTIN96.HEADER_VALUE
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property BitLength() As Integer
        Get
            Return SGTIN96.TOTAL_NUM_BITS
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property UriPureIdGS1Id() As String
        Get
            Return SGTIN96.URI_PURE_ID_GS1ID
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property UriEpcTagEncName() As String
        Get
            Return SGTIN96.URI_EPC_TAG_ENC_NAME
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property BitSet() As Utility.BitSet
        Get
            ' Layout from high bit to low: header 95-88, filter 87-85, partition 84-82, prefix,
            ' item reference, serial 37-0.
            Dim bs = New BitSet(SGTIN96.TOTAL_NUM_BITS)

            'An SGTIN is composed of a header, filter, partition, companyItemRef (concatenation of company prefix and item ref), and serial num.
            'for now, assume 96 bit instance
            '8 bit header, 3 bit filter, 3 bit partition, 44 bits companPrefixItemRef, and 38 bits of serial number 
            bs.SetBits(SGTIN96.HEADER_VALUE, 95, 88)
            bs.SetBits(Filter, 87, 85)
            bs.SetBits(Partition, 84, 82)
            Dim CompanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
            ' For partition 5 the prefix takes 24 bits, 81 down to 58, and the item reference
            ' fills 57 down to 38, which is 20 bits.
            bs.SetBits(m_CompanyPrefix, 81, 82 - CompanyPrefixNumBits)
            bs.SetBits(m_ItemReference, 81 - CompanyPrefixNumBits, 38)
            bs.SetBits(m_SerialNumber, 37, 0)

            'all done.
            Return bs
        End Get
    End Property

    Public Property FilterValue() As Byte
        Get
            Return Filter
        End Get
        Set(ByVal value As Byte)
            ' Only an upper check is needed since Byte cannot be negative.
            If value > SGTIN96.MAX_FILTER_VALUE Then
                Throw New ArgumentOutOfRangeException("Filter", value, "based on E/CG, allowed integer values should be between 0 and 7 inclusively")
            End If

            Filter = value
        End Set
    End Property

    Public Property PartitionValue() As Byte
        Get
            Return Partition
        End Get
        Set(ByVal value As Byte)
            If value > SGTIN96.MAX_PARTITION_VALUE Then
                Throw New ArgumentOutOfRangeException("Partition", value, "based on EPCGlobal, encoded patition values should range from 0 to 6.")
            End If

            ' A higher partition shrinks the prefix field, e.g. prefix 2^30 fits partition 2 (34
            ' bits) but not partition 3, whose limit is 2^30-1, so the prefix must be lowered
            ' first.
            If Me.m_CompanyPrefix > LookupMaxCompanyPrefixValue(value) Then
                Throw New ArgumentException("Invalid CompanyPrefix given the new partition. Please first decrease the value of the CompanyPrefix.", _
                        "Partition")
            End If

            ' A lower partition shrinks the item reference field, e.g. partition 0 leaves only 4
            ' bits, so item reference must be at most 15.
            If Me.m_ItemReference > LookupMaxItemReferenceValue(value) Then
                Throw New ArgumentException("Invalid ItemReference given the new partition. " + _
                            "Please first decrease the value of the ItemReference.", "Partition")
            End If

            Partition = value
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            Return Me.m_CompanyPrefix
        End Get
        Set(ByVal value As ULong)
            ' The limit comes from the current partition, so set PartitionValue first.
            If value > Me.MaxCompanyPrefixValue Then
                Throw New ArgumentOutOfRangeException("companyPrefix", value, _
                            "max allowed integer value is " + Me.MaxCompanyPrefixValue.ToString)
            End If

            Me.m_CompanyPrefix = value
        End Set
    End Property

    Public Property ItemReference() As ULong
        Get
            Return Me.m_ItemReference
        End Get
        Set(ByVal value As ULong)
            If value > Me.MaxItemReferenceValue Then
                Throw New ArgumentOutOfRangeException("value", value, _
                            "max allowed integer value is " + Me.MaxItemReferenceValue.ToString)
            End If

            Me.m_ItemReference = value
        End Set
    End Property

    Public Property SerialNumber() As ULong
        Get
            Return Me.m_SerialNumber
        End Get
        Set(ByVal value As ULong)
            If value > SGTIN96.MAX_SERIAL_NUMBER Then
                Throw New ArgumentOutOfRangeException("serialNumber", value, _
                            "max allowed integer value is " + SGTIN96.MAX_SERIAL_NUMBER.ToString)
            End If

            Me.m_SerialNumber = value
        End Set
    End Property

    Public Property GTINValue() As GS1.GTIN
        Get
            'note: the serial number field of GTIN can be left empty
            Dim NumCompanyPrefixBits As Integer = Me.CompanyPrefixLength
            ' Digit counts come from the partition, e.g. partition 5 gives 7 prefix digits and 6
            ' item reference digits.
            Dim NumItemRefBits As Integer = SGTIN96.NUM_GTIN_DIGITS - Me.CompanyPrefixLength
            Dim comp As String = Me.m_CompanyPrefix.ToString("D" + NumCompanyPrefixBits.ToString)
            Dim item As String = Me.m_ItemReference.ToString("D" + NumItemRefBits.ToString)
            ' The item reference's leading digit, the indicator, is moved in front of the prefix,
            ' giving 1 + 7 + 5 digits for partition 5.
            Return New GS1.GTIN(item.Substring(0, 1) + comp + item.Substring(1), NumCompanyPrefixBits, False)
        End Get
        Set(ByVal value As GS1.GTIN)
            ' Zeroing first lets the partition setter's fit checks pass whatever the old values
            ' were; if a later step throws, the object keeps the zeroed fields.
            Me.m_CompanyPrefix = 0
            Me.m_ItemReference = 0
            ' The partition is derived from the GTIN's company prefix length before the prefix and
            ' item reference setters check against it.
            Me.PartitionValue = SGTIN96.LookupPartitionValue(value.CompanyPrefixLength)
            Me.CompanyPrefix = value.CompanyPrefix
            Me.ItemReference = value.IndicatorDigit + value.ItemReference
        End Set
    End Property

    Public ReadOnly Property MaxCompanyPrefixValue() As ULong
        Get
            ' Partition 0 allows 2^40-1; partition 6 allows 2^20-1.
            Return Convert.ToUInt64((1UL << Me.CompanyPrefixNumBits) - 1)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return SGTIN96.PART_VALUES_COMPANY_NUM_BITS(Me.Partition)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return SGTIN96.PART_VALUES_COMPANY_DIGIT_LEN(Me.Partition)
        End Get
    End Property

    Public ReadOnly Property MaxItemReferenceValue() As ULong
        Get
            ' Partition 6 leaves 44-20=24 bits, so 2^24-1; partition 0 leaves 4 bits, so 15.
            Return Convert.ToUInt64((1UL << Me.ItemReferenceNumBits) - 1)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceNumBits() As Integer
        Get
            Return SGTIN96.NUM_GTIN_BITS - SGTIN96.PART_VALUES_COMPANY_NUM_BITS(Me.Partition)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceLength() As Integer
        Get
            ' Partition 0 leaves 1 digit, the indicator only; partition 6 leaves 7.
            Return SGTIN96.NUM_GTIN_DIGITS - SGTIN96.PART_VALUES_COMPANY_DIGIT_LEN(Me.Partition)
        End Get
    End Property

#End Region '" Properties "

#Region " Methods "

    Public Overloads Overrides Function GetGS1IdString() As String
        'note: the serial number field of GTIN can be left empty
        Dim NumCompanyPrefixBits As Integer = Me.CompanyPrefixLength
        Dim NumItemRefBits As Integer = SGTIN96.NUM_GTIN_DIGITS - Me.CompanyPrefixLength
        ' Zero padding to the partition's digit counts keeps leading zeros, e.g. prefix 614141 at
        ' partition 5 becomes 0614141; the serial is not padded.
        Return Me.m_CompanyPrefix.ToString("D" + NumCompanyPrefixBits.ToString) + "." + _
                Me.m_ItemReference.ToString("D" + NumItemRefBits.ToString) + "." + Me.m_SerialNumber.ToString
    End Function

    Public Overloads Overrides Function GetEncodingString() As String
        'note: the serial number field of GTIN can be left empty
        Dim NumCompanyPrefixBits As Integer = Me.CompanyPrefixLength
        Dim NumItemRefBits As Integer = SGTIN96.NUM_GTIN_DIGITS - Me.CompanyPrefixLength
        ' Produces the four dotted tokens ParseURITagEncoding reads back, and the padded prefix
        ' keeps the digit count that determines the partition there.
        Return Me.Filter.ToString + "." + Me.m_CompanyPrefix.ToString("D" + NumCompanyPrefixBits.ToString) + "." + _
                Me.m_ItemReference.ToString("D" + NumItemRefBits.ToString) + "." + Me.m_SerialNumber.ToString
    End Function

    Public Function GetEPCLegacyString() As String
        Return "urn:epc:id:sgtin:" + Me.GTINValue.ToString
    End Function

    Public Function GetUPCString() As String
        ' Takes 12 characters starting at the third, so a GTIN string shorter than 14 characters
        ' throws ArgumentOutOfRangeException.
        Return Me.GTINValue.ToString.Substring(2, 12) 'ignore the first 2 zeros.
    End Function

    Public Overloads Overrides Function Clone() As Object
        ' Goes through the public constructor, so the copied fields are validated again.
        Return New SGTIN96(Filter, Partition, m_CompanyPrefix, ItemReference, m_SerialNumber)
    End Function

    ''' <summary>
    ''' Orders by filter, then partition, prefix, item reference and serial; Nothing or any other
    ''' type throws.
    ''' </summary>
    Public Overloads Overrides Function CompareTo(ByVal obj As Object) As Integer
        Dim tag As SGTIN96 = TryCast(obj, SGTIN96)
        If tag Is Nothing Then Throw New ArgumentException("Object is not an SGTIN96")
        Dim i As Integer = 0
        i = Filter.CompareTo(tag.Filter)
        If i <> 0 Then Return i
        i = Partition.CompareTo(tag.Partition)
        If i <> 0 Then Return i
        i = m_CompanyPrefix.CompareTo(tag.m_CompanyPrefix)
        If i <> 0 Then Return i
        i = m_ItemReference.CompareTo(tag.m_ItemReference)
        If i <> 0 Then Return i
        Return m_SerialNumber.CompareTo(tag.m_SerialNumber)
    End Function

    Public Overloads Overrides Function Equals(ByVal epc As EPCAbstract) As Boolean
        ' Nothing or any non-SGTIN96 instance compares unequal.
        Dim tag As SGTIN96 = TryCast(epc, SGTIN96)
        If tag Is Nothing Then Return False
        Return Filter = tag.Filter AndAlso Partition = tag.Partition AndAlso m_CompanyPrefix = tag.m_CompanyPrefix AndAlso _
                m_ItemReference = tag.m_ItemReference AndAlso m_SerialNumber = tag.m_SerialNumber
    End Function

    Public Overloads Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As SGTIN96
        ' Expects filter.prefix.itemreference.serial, the format GetEncodingString writes.
        Dim tokens() As String = TagEncoding.Split("."c)
        If tokens.Length <> 4 Then Throw New ArgumentException("Invalid URI tag encoding.", "TagEncoding")
        Dim filter As Byte = tokens(0) 'this here invokes narrowing
        ' Partition comes from the prefix token's character count, so leading zeros matter:
        ' "0614141" has 7 digits and gives partition 5.
        Dim partition As Byte = SGTIN96.LookupPartitionValue(tokens(1).Length)
        ' Conversion from text fails on non-numeric tokens.
        Dim companyPrefix As ULong = tokens(1) 'this here invokes narrowing
        Dim itemReference As ULong = tokens(2) 'this here invokes narrowing
        Dim SerialNumber As ULong = tokens(3) 'this here invokes narrowing
        Return New SGTIN96(filter, partition, companyPrefix, itemReference, SerialNumber)
    End Function

    Public Overloads Shared Function ParseHexString(ByVal HexString As String) As SGTIN96
        ' 24 hex characters hold the 96 bits.
        If HexString.Length <> 24 Then
            Throw New ArithmeticException("HexString is invalid.")
        Else
            Return New SGTIN96(HexString)
        End If
    End Function

    Public Overloads Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' 12 minus the digit count: 12 digits gives 0 and 6 digits gives 6, matching the digit
        ' table; 5 digits gives 7, which the partition setter rejects.
        Return (SGTIN96.NUM_GTIN_DIGITS - 1) - CompanyPrefixLength
    End Function

    Public Overloads Shared Function LookupMaxCompanyPrefixValue(ByVal PartitionValue As Byte) As ULong
        ' An out-of-range partition is treated as 6, the smallest prefix limit, 2^20-1.
        If PartitionValue > SGTIN96.MAX_PARTITION_VALUE Then PartitionValue = SGTIN96.MAX_PARTITION_VALUE
        Dim NumCompanyPrefixBits As Integer = SGTIN96.PART_VALUES_COMPANY_NUM_BITS(PartitionValue)
        Return Convert.ToUInt64((1UL << NumCompanyPrefixBits) - 1)
    End Function

    Public Overloads Shared Function LookupMaxItemReferenceValue(ByVal PartitionValue As Byte) As ULong
        ' An out-of-range partition is treated as 0, the smallest item reference limit, 15.
        If PartitionValue > SGTIN96.MAX_PARTITION_VALUE Then PartitionValue = 0
        Dim NumItemRefBits As Integer = SGTIN96.NUM_GTIN_BITS - SGTIN96.PART_VALUES_COMPANY_NUM_BITS(PartitionValue)
        Return Convert.ToUInt64((1UL << NumItemRefBits) - 1)
    End Function

    Friend Overloads Sub SetFromBitSet(ByVal b As BitSet)
        If b.GetBits(95, 88) <> HEADER_VALUE Then
            Throw New ArgumentException("bs does not contain a valid SGTIN96 instance.")
        Else
            ' A 3-bit read never exceeds 7, so the filter setter always accepts it; a partition of
            ' 7 makes the next setter throw.
            Me.FilterValue = b.GetBits(87, 85)
            Me.PartitionValue = b.GetBits(84, 82)
            ' Read after the partition is set, so the field boundaries follow the decoded
            ' partition, as in the BitSet property.
            Dim CompanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
            Me.CompanyPrefix = b.GetBits(81, 82 - CompanyPrefixNumBits)
            Me.ItemReference = b.GetBits(81 - CompanyPrefixNumBits, 38)
            Me.SerialNumber = b.GetBits(37, 0)
        End If
    End Sub

#End Region '" Methods "


End Class

End Namespace
