' Implements the 96-bit GRAI encoding. Five validated fields (filter, partition, company prefix,
' asset type and serial number) are packed into and unpacked from a 96-bit BitSet. The partition
' decides how the 44 bits shared by company prefix and asset type are split. Every constructor,
' the URI parser and the bit decoder assign through the property setters, setting the partition
' before prefix and asset type so those two are range-checked against the widths it selects. The
' partition also fixes the zero-padded digit counts used when the fields are written as GS1 and
' tag-encoding text.
Imports RenleTro.Utility

Namespace RFID.EPCglobal
<CLSCompliant(False)>
Public Class GRAI96
    Inherits EPCAbstract

    Friend Const HEADER_BYTE As Byte = &H33
    Friend Const BIT_LENGTH As Integer = 96
    Friend Const URI_GS1ID_PREFIX As String = "grai"
    Friend Const URI_TAGENC_PREFIX As String = "grai-96"

    ''' <summary>
    ''' Company prefix and asset type share 44 bits and 12 decimal digits, and the partition decides
    ''' how each total is divided.
    ''' </summary>
    Friend Const NUM_BITS_CompanyPrefixAndAssetType As Integer = 44
    Friend Const NUM_DIGITS_CompanyPrefixAndAssetType As Integer = 12
    ''' <summary>
    ''' The serial number occupies bits 37 to 0, 38 bits in all, so MAX_SERIAL_NUMBER is 2^38 - 1 =
    ''' 274877906943.
    ''' </summary>
    Friend Const LENGTH_SerialNumber As Integer = 38


    Public Enum FilterValues As Byte
        AllOthers = 0
        MinValue = 0
        MaxValue = 7
    End Enum

    Public Const MIN_FILTER_VALUE As Byte = &H0
    Public Const MAX_FILTER_VALUE As Byte = &H7
    Public Const MIN_PARTITION_VALUE As Byte = &H0
    Public Const MAX_PARTITION_VALUE As Byte = &H6
    Public Const MIN_SERIAL_NUMBER As ULong = 0UL
    Public Const MAX_SERIAL_NUMBER As ULong = 274877906943UL

    ''' <summary>
    ''' Both tables are indexed by partition 0 to 6. For partition 5 the prefix gets 24 bits and 7
    ''' digits, leaving 20 bits and 5 digits to the asset type.
    ''' </summary>
    Friend Shared ReadOnly CompanyPrefixNumBitsMap() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Friend Shared ReadOnly CompanyPrefixLengthMap() As Integer = {12, 11, 10, 9, 8, 7, 6}

    Friend m_FilterValue As Byte = 0
    Friend m_PartitionValue As Byte = 0
    Friend m_CompanyPrefix As ULong = 0UL
    Friend m_AssetType As UInteger = 0UI
    Friend m_SerialNumber As ULong = 0UL

    Public Sub New(ByVal ToCopy As GRAI96)
        ' The partition is assigned while prefix and asset type are still zero, so its cross-check
        ' passes. The following setters then validate against the copied partition's widths.
        FilterValue = ToCopy.FilterValue
        PartitionValue = ToCopy.PartitionValue
        CompanyPrefix = ToCopy.CompanyPrefix
        AssetType = ToCopy.AssetType
        SerialNumber = ToCopy.SerialNumber
    End Sub

    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal AssetType As UInteger, ByVal SerialNumber As ULong)
        ' Same order as the copy constructor. A prefix too wide for the given partition fails in
        ' the CompanyPrefix setter with ArgumentOutOfRangeException.
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.AssetType = AssetType
        Me.SerialNumber = SerialNumber
    End Sub

    Public Sub New(ByVal HexString As String)
        ' HexStringLen is 24 for 96 bits, and any other length raises ArithmeticException before a
        ' bit is read.
        If HexString.Length <> HexStringLen Then
            Throw New ArithmeticException("Invalid hex string length")
        End If
        FromBitSet(New Utility.BitSet(HexString))
    End Sub

    Public Sub New(ByVal ByteArray() As Byte)
        If ByteArray.Length <> NumBytes Then
            Throw New ArgumentException("Invalid byte array length")
        End If
        ' Array.Reverse works in place, so a copy is reversed and the caller's array is left as it was.
        Dim Reversed() As Byte = CType(ByteArray.Clone(), Byte())
        Array.Reverse(Reversed)
        FromBitSet(New Utility.BitSet(Reversed))
    End Sub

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
            Return URI_GS1ID_PREFIX
        End Get
    End Property

    Public Overrides ReadOnly Property UriEpcTagEncName() As String
        Get
            Return URI_TAGENC_PREFIX
        End Get
    End Property

    Public Overrides ReadOnly Property BitSet() As Utility.BitSet
        Get
            Dim Bits As Utility.BitSet

            ' The set is rebuilt from the fields on every read. Counting from the top bit, the
            ' layout is: header at 95-88, a 3-bit filter at 87-85, a 3-bit partition at 84-82,
            ' prefix and asset type sharing 81-38, and the 38-bit serial at 37-0.
            Bits = New Utility.BitSet(BIT_LENGTH)
            Bits.SetBits(HEADER_BYTE, 95, 88)
            Bits.SetBits(m_FilterValue, 87, 85)
            Bits.SetBits(m_PartitionValue, 84, 82)
            Dim CompanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
            ' The prefix takes CompanyPrefixNumBits bits starting at bit 81, and the asset type
            ' fills the rest down to bit 38. With partition 5 that puts the prefix at 81-58 and
            ' the asset type at 57-38.
            Bits.SetBits(m_CompanyPrefix, 81, 82 - CompanyPrefixNumBits)
            Bits.SetBits(m_AssetType, 81 - CompanyPrefixNumBits, LENGTH_SerialNumber)
            Bits.SetBits(m_SerialNumber, 37, 0)

            Return Bits
        End Get
    End Property

    Public Property FilterValue() As Byte
        Get
            Return m_FilterValue
        End Get
        Set(ByVal value As Byte)
            ' Three bits hold the filter, so only 0 to 7 are accepted.
            If value > MAX_FILTER_VALUE Then
                Throw New ArgumentOutOfRangeException("FilterValue", value, "Invalid Filter value (0-7)")
            End If
            m_FilterValue = value
        End Set
    End Property

    Public Property PartitionValue() As Byte
        Get
            Return m_PartitionValue
        End Get
        Set(ByVal value As Byte)
            ' Partition 7 fits the 3-bit field but has no table entry, so it is refused.
            If value > MAX_PARTITION_VALUE Then
                Throw New ArgumentOutOfRangeException("PartitionValue", value, "Invalid Partition value (0-6)")
            End If
            ' Values already held must fit the new partition's widths. A prefix of 16777216
            ' accepted under partition 0 (40 bits) makes a change to partition 5, whose prefix
            ' limit is 16777215, throw.
            If m_CompanyPrefix > EPCHasCompanyPrefix(value) Then
                Throw New ArgumentException("Invalid prefix value and partition value combination", "PartitionValue")
            ElseIf m_AssetType > EPCHasAssetType(value) Then
                Throw New ArgumentException("Invalid class value and partition value combination", "PartitionValue")
            End If
            m_PartitionValue = value
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            Return m_CompanyPrefix
        End Get
        Set(ByVal value As ULong)
            ' The limit follows the current partition, so PartitionValue must be set first.
            If value > MaxCompanyPrefixValue Then
                Throw New ArgumentOutOfRangeException("CompanyPrefix", value, "Max value is " + MaxCompanyPrefixValue.ToString())
            End If
            m_CompanyPrefix = value
        End Set
    End Property

    Public Property AssetType() As UInteger
        Get
            Return m_AssetType
        End Get
        Set(ByVal value As UInteger)
            ' The limit is 2^(44 - prefix bits) - 1, for example 1048575 for partition 5.
            If value > MaxAssetTypeValue Then
                Throw New ArgumentOutOfRangeException("Item", value, "Item reference must be < " + MaxAssetTypeValue.ToString())
            End If
            m_AssetType = value
        End Set
    End Property

    Public Property SerialNumber() As ULong
        Get
            Return m_SerialNumber
        End Get
        Set(ByVal value As ULong)
            If value > MAX_SERIAL_NUMBER Then
                Throw New ArgumentOutOfRangeException("SerialNumber", value, "Serial number must be < " + MAX_SERIAL_NUMBER.ToString())
            End If
            m_SerialNumber = value
        End Set
    End Property

    Public ReadOnly Property MaxCompanyPrefixValue() As ULong
        Get
            ' Partition 0 gives 2^40 - 1 and partition 6 gives 2^20 - 1 = 1048575.
            Return (1UL << CompanyPrefixNumBits) - 1UL
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return CompanyPrefixNumBitsMap(m_PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return CompanyPrefixLengthMap(m_PartitionValue)
        End Get
    End Property

    Public ReadOnly Property MaxAssetTypeValue() As ULong
        Get
            Return (1UL << AssetTypeNumBits) - 1UL
        End Get
    End Property

    Public ReadOnly Property AssetTypeNumBits() As Integer
        Get
            ' Partition 0 leaves 4 bits for the asset type, and partition 6 leaves 24.
            Return NUM_BITS_CompanyPrefixAndAssetType - CompanyPrefixNumBitsMap(m_PartitionValue)
        End Get
    End Property

    Public ReadOnly Property AssetTypeLength() As Integer
        Get
            ' Partition 0 leaves 0 asset-type digits, and partition 6 leaves 6.
            Return NUM_DIGITS_CompanyPrefixAndAssetType - CompanyPrefixLengthMap(m_PartitionValue)
        End Get
    End Property

    Public Overrides Function GetGS1IdString() As String
        ' Prefix and asset type are zero-padded to their digit counts, but the serial is not.
        ' Partition 5 with prefix 614141, asset type 12345 and serial 400 gives 0614141.12345.400.
        Dim CompanyPrefixLen As Integer = CompanyPrefixLength
        Dim AssetTypeLen As Integer = 12 - CompanyPrefixLength
        Return m_CompanyPrefix.ToString("D" + CompanyPrefixLen.ToString()) + _
            "." + m_AssetType.ToString("D" + AssetTypeLen.ToString()) + _
            "." + m_SerialNumber.ToString()
    End Function

    Public Overrides Function GetEncodingString() As String
        Dim CompanyPrefixLen As Integer = CompanyPrefixLength
        Dim AssetTypeLen As Integer = 12 - CompanyPrefixLength
        ' Same text with the filter first, for example 1.0614141.12345.400 for filter 1.
        Return m_FilterValue.ToString() + _
            "." + m_CompanyPrefix.ToString("D" + CompanyPrefixLen.ToString()) + _
            "." + m_AssetType.ToString("D" + AssetTypeLen.ToString()) + _
            "." + m_SerialNumber.ToString()
    End Function

    Public Overrides Function Clone() As Object
        ' The copy is built through the value constructor, so it passes the same checks as any new
        ' instance.
        Return New GRAI96(m_FilterValue, m_PartitionValue, m_CompanyPrefix, m_AssetType, m_SerialNumber)
    End Function

    Public Overrides Function CompareTo(ByVal obj As Object) As Integer
        ' Nothing and objects of other EPC types both return 1, so they sort before this one.
        If obj Is Nothing Then
            Return 1
        End If
        Dim other As GRAI96 = TryCast(obj, GRAI96)
        If other Is Nothing Then
            Return 1
        End If
        Dim result As Integer = 0
        ' Fields are compared in the order filter, partition, prefix, asset type and serial, and
        ' the first difference decides.
        result = m_FilterValue.CompareTo(other.m_FilterValue)
        If result = 0 Then
            result = m_PartitionValue.CompareTo(other.m_PartitionValue)
        End If
        If result = 0 Then
            result = m_CompanyPrefix.CompareTo(other.m_CompanyPrefix)
            If result = 0 Then
                result = m_AssetType.CompareTo(other.m_AssetType)
                If result = 0 Then
                    result = m_SerialNumber.CompareTo(other.m_SerialNumber)
                End If
            End If
        End If
        Return result
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As EPCAbstract) As Boolean
        Dim other As GRAI96 = TryCast(obj, GRAI96)
        ' The header is fixed for this type, so the five fields decide equality, and an instance
        ' of another subclass is never equal.
        Return other IsNot Nothing AndAlso m_FilterValue = other.m_FilterValue AndAlso m_PartitionValue = other.m_PartitionValue AndAlso m_CompanyPrefix = other.m_CompanyPrefix AndAlso m_AssetType = other.m_AssetType AndAlso m_SerialNumber = other.m_SerialNumber
    End Function


    Public Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As GRAI96
        ' Parse the specified tag encoding
        Dim Parts() As String = TagEncoding.Split(".")
        If Parts.Length <> 4 Then
            Throw New ArgumentException("Invalid EPCTagEncoding format", "TagEncoding")
        End If

        ' Parse the Filter value
        Dim Filter As Byte = CByte(Parts(0))

        ' Calculate the partition value using the length of the company prefix
        Dim Partition As Byte = EPCPartitionValue(Parts(1).Length)

        ' Parse the Company Prefix, Asset type, and Serial number values
        Dim CompanyPrefix As ULong = CULng(Parts(1))
        ' CUInt and CULng throw on non-numeric or overflowing text, and range checks against the
        ' partition happen later in the constructor.
        Dim AssetType As UInteger = CUInt(Parts(2))
        Dim SerialNumber As ULong = CULng(Parts(3))

        ' Return the values
        Return New GRAI96(Filter, Partition, CompanyPrefix, AssetType, SerialNumber)
    End Function

    Public Shared Function ParseHexString(ByVal HexString As String) As GRAI96
        ' Twenty-four hex digits make 96 bits.
        If HexString.Length <> 24 Then
            Throw New ArithmeticException("Invalid hex string length")
        End If
        Return New GRAI96(HexString)
    End Function

    Friend Sub FromBitSet(ByVal Bits As Utility.BitSet)
        ' Any other header is rejected before any field is set.
        If Bits.GetBits(95, 88) <> HEADER_BYTE Then
            Throw New ArgumentException("Invalid EPC header")
        End If
        FilterValue = CByte(Bits.GetBits(87, 85))
        ' The partition is decoded before the prefix, so the prefix width comes from this tag's
        ' own bits. A stored partition of 7 makes the setter throw.
        PartitionValue = CByte(Bits.GetBits(84, 82))
        Dim CompanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
        CompanyPrefix = Bits.GetBits(81, 82 - CompanyPrefixNumBits)
        AssetType = CUInt(Bits.GetBits(81 - CompanyPrefixNumBits, LENGTH_SerialNumber))
        SerialNumber = Bits.GetBits(37, 0)
    End Sub

    Friend Shared Function EPCPartitionValue(ByVal PrefixLength As Integer) As Byte
        ' A 12-digit prefix maps to partition 0 and a 6-digit prefix maps to partition 6.
        Return CByte(NUM_DIGITS_CompanyPrefixAndAssetType - PrefixLength)
    End Function

    Friend Shared Function EPCHasCompanyPrefix(ByVal PartitionValue As Byte) As ULong
        ' A partition above 6 is treated as 6, the narrowest prefix at 20 bits.
        If PartitionValue > MAX_PARTITION_VALUE Then
            PartitionValue = MAX_PARTITION_VALUE
        End If
        Dim Bits As Integer = CompanyPrefixNumBitsMap(PartitionValue)
        Return (1UL << Bits) - 1UL
    End Function

    Friend Shared Function EPCHasAssetType(ByVal PartitionValue As Byte) As ULong
        If PartitionValue > MAX_PARTITION_VALUE Then
            ' Here a partition above 6 is treated as 0, where the asset type has 4 bits, so the
            ' result is 15.
            PartitionValue = &H0
        End If
        Dim Bits As Integer = NUM_BITS_CompanyPrefixAndAssetType - CompanyPrefixNumBitsMap(PartitionValue)
        Return (1UL << Bits) - 1UL
    End Function
End Class
End Namespace
