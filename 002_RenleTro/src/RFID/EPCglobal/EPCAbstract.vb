' Defines the shared base for EPC identifiers. Each subclass supplies its header, bit length,
' packed BitSet and GS1 and tag-encoding text, and the base derives byte, word and hex sizes, byte
' and word arrays, and raw, pure-identity and tag URIs from them. Shared factory methods read the
' header from a hex string, a header-first byte array or a tag URI, then hand the input to the
' constructor of the matching subclass. Only SGTIN-96, SSCC-96 and GRAI-96 are dispatched, and
' every other header raises ArgumentException. The Try variants turn any failure into Nothing.
Imports System.Text
Imports RenleTro.Utility

Namespace RFID.EPCglobal
<CLSCompliant(False)>
Public MustInherit Class EPCAbstract
    Implements ICloneable, IComparable, IEquatable(Of EPCAbstract)

    ' EPC header constants
    Public Const HEADER_BYTE_UNPROGRAMMED_TAG As Byte = &H0
    Public Const HEADER_BYTE_DOD_96 As Byte = &H2F
    Public Const HEADER_BYTE_SGTIN_96 As Byte = &H30
    Public Const HEADER_BYTE_SSCC_96 As Byte = &H31
    Public Const HEADER_BYTE_SGLN_96 As Byte = &H32
    Public Const HEADER_BYTE_GRAI_96 As Byte = &H33
    Public Const HEADER_BYTE_GIAI_96 As Byte = &H34
    Public Const HEADER_BYTE_GID_96 As Byte = &H35
    Public Const HEADER_BYTE_SGTIN_198 As Byte = &H36
    Public Const HEADER_BYTE_GRAI_170 As Byte = &H37
    Public Const HEADER_BYTE_GIAI_202 As Byte = &H38
    Public Const HEADER_BYTE_SGLN_195 As Byte = &H39
    Public Const HEADER_BYTE_EXTENDED_HEADER As Byte = &HFF

    Friend Const URI_STD_PREFIX As String = "urn:"
    Friend Const URI_EPC_NAMESPACE As String = "epc"
    Friend Const URI_EPCGS1ID_PREFIX As String = "urn:epc:id:"
    Friend Const URI_TAG_ENCODING_PREFIX As String = "urn:epc:tag:"
    Friend Const URI_RAW_PREFIX As String = "urn:epc:raw:"


    Public MustOverride ReadOnly Property Header() As Byte
    Public MustOverride ReadOnly Property BitLength() As Integer
    Public MustOverride ReadOnly Property BitSet() As Utility.BitSet
    Public MustOverride ReadOnly Property UriPureIdGS1Id() As String
    Public MustOverride ReadOnly Property UriEpcTagEncName() As String

    Public MustOverride Function GetGS1IdString() As String
    Public MustOverride Function GetEncodingString() As String

    Public MustOverride Function Clone() As Object Implements System.ICloneable.Clone
    Public MustOverride Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    Public MustOverride Overloads Function Equals(ByVal epc As EPCAbstract) As Boolean Implements System.IEquatable(Of EPCAbstract).Equals

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Rounds the bit length up to whole bytes, so 96 bits gives 12 and 198 bits gives 25.
    ''' </summary>
    Public ReadOnly Property NumBytes() As Integer
        Get
            Return (BitLength + 7) \ 8
        End Get
    End Property

    ''' <summary>
    ''' Rounds up to 16-bit words, so 96 bits gives 6 and 198 bits gives 13.
    ''' </summary>
    Public ReadOnly Property NumWords() As Integer
        Get
            Return (BitLength + 15) \ 16
        End Get
    End Property

    ''' <summary>
    ''' One hex digit per 4 bits, rounded up, so 96 bits gives 24 digits and 198 bits gives 50.
    ''' </summary>
    Public ReadOnly Property HexStringLen() As Integer
        Get
            Return (BitLength + 3) \ 4
        End Get
    End Property

    ''' <summary>
    ''' With the subclass name grai this gives urn:epc:id:grai:, and GetPureIdURIString appends the
    ''' GS1 identifier text to it.
    ''' </summary>
    Public ReadOnly Property UriPureIdPrefix() As String
        Get
            Return URI_EPCGS1ID_PREFIX + UriPureIdGS1Id + ":"
        End Get
    End Property

    Public ReadOnly Property UriEpcTagPrefix() As String
        Get
            Return URI_TAG_ENCODING_PREFIX + UriEpcTagEncName + ":"
        End Get
    End Property

    Public ReadOnly Property UriRawPrefix() As String
        Get
            ' Builds the same text as URI_RAW_PREFIX, urn:epc:raw:, and does not depend on the
            ' subclass.
            Return URI_STD_PREFIX + URI_EPC_NAMESPACE + ":" + "raw" + ":"
        End Get
    End Property

    Public Function GetHexString() As String
        Return BitSet.GetHexString()
    End Function

    Public Function GetRawURIString() As String
        ' For a 96-bit EPC this yields urn:epc:raw:96. followed by the 24-digit hex string.
        Return UriRawPrefix + BitLength.ToString() + "." + GetHexString()
    End Function

    Public Function GetPureIdURIString() As String
        Return UriPureIdPrefix + GetGS1IdString()
    End Function

    Public Function GetEPCTagURIString() As String
        Return UriEpcTagPrefix + GetEncodingString()
    End Function

    Public Function GetBytes() As Byte()
        ' The bytes from BitSet are reversed so the header byte comes first. ParseByteArray
        ' inspects that order at index 0, and the subclass byte constructors reverse it back
        ' before building their BitSet.
        Dim Bytes() As Byte = BitSet.GetBytes()
        Array.Reverse(Bytes)
        Return Bytes
    End Function

    Public Function GetWords() As UInt16()
        Dim Bytes() As Byte = BitSet.GetBytes()
        ' An odd byte count gets a zero byte appended so every word is complete. The pad lands in
        ' the last word built, which the reversal below moves to the front.
        If Bytes.Length Mod 2 = 1 Then
            ReDim Preserve Bytes(Bytes.Length)
            Bytes(Bytes.Length - 1) = &H0
        End If

        Dim Words(Bytes.Length \ 2 - 1) As UInt16
        For i As Integer = 0 To Words.Length - 1
            ' BitConverter joins each byte pair in the machine's byte order, and reversing the
            ' word array afterwards mirrors the byte reversal in GetBytes.
            Words(i) = BitConverter.ToUInt16(Bytes, i * 2)
        Next i

        Array.Reverse(Words)
        Return Words
    End Function

    Public Shared Function AsRawURIString(ByVal ByteData() As Byte) As String
        ' The bit count is taken as eight times the byte count, so a 12-byte array is labelled 96.
        Return EPCAbstract.URI_RAW_PREFIX + (ByteData.Length * 8).ToString() + "." + ByteData.AsString(", ", "")
    End Function

    Public Shared Function ParseHexString(ByVal HexString As String) As EPCAbstract
        ' Only the first two hex digits are read to pick the subclass, and the whole string is
        ' then passed to that subclass's constructor.
        Select Case Byte.Parse(HexString.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Case HEADER_BYTE_SGTIN_96
                Return New SGTIN96(HexString)
            Case HEADER_BYTE_SSCC_96
                Return New SSCC96(HexString)
            Case HEADER_BYTE_GRAI_96
                Return New GRAI96(HexString)
            ' Headers declared above but not listed here, such as SGLN-96 or GIAI-96, are
            ' rejected.
            Case Else
                Throw New ArgumentException("Unknown/unsupported EPC header", "HexString")
        End Select
    End Function

    Public Shared Function TryParseHexString(ByVal HexString As String) As EPCAbstract
        Try
            ' Any exception, whether from an unknown header, non-hex digits or a string shorter
            ' than two characters, yields Nothing instead of propagating.
            Return ParseHexString(HexString)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function ParseByteArray(ByVal ByteArray() As Byte) As EPCAbstract
        ' The header is expected at index 0, the order GetBytes produces, and an empty array
        ' throws before any case is tried.
        Select Case ByteArray(0)
            Case HEADER_BYTE_SGTIN_96
                Return New SGTIN96(ByteArray)
            Case HEADER_BYTE_SSCC_96
                Return New SSCC96(ByteArray)
            Case HEADER_BYTE_GRAI_96
                Return New GRAI96(ByteArray)
            Case Else
                Throw New ArgumentException("Unknown/unsupported EPC header", "ByteArray")
        End Select
    End Function

    Public Shared Function TryParseByteArray(ByVal ByteArray() As Byte) As EPCAbstract
        Try
            Return ParseByteArray(ByteArray)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function ParseURI(ByVal URI As String) As EPCAbstract
        ' Raw URIs are rejected outright instead of being decoded.
        If URI.StartsWith(Functions.URI_RAW_PREFIX) Then
            Throw New ArgumentException("Unsupported EPC/T_URI type", "URI")
        ElseIf URI.StartsWith(URI_TAG_ENCODING_PREFIX + GRAI96.URI_TAGENC_PREFIX + ":") Then
            ' Splitting a URI such as urn:epc:tag:grai-96:1.0614141.12345.400 on colons puts
            ' 1.0614141.12345.400 at index 4. The trailing colon in the test keeps one scheme name
            ' from matching a longer one.
            Return GRAI96.ParseURITagEncoding(URI.Split(":")(4))
        ElseIf URI.StartsWith(URI_TAG_ENCODING_PREFIX + SGTIN96.URI_TAGENC_PREFIX + ":") Then
            Return SGTIN96.ParseURITagEncoding(URI.Split(":")(4))
        ElseIf URI.StartsWith(URI_TAG_ENCODING_PREFIX + SSCC96.URI_TAGENC_PREFIX + ":") Then
            Return SSCC96.ParseURITagEncoding(URI.Split(":")(4))
        ElseIf Text.RegularExpressions.Regex.Match(URI, Functions.RegExUriPureIdL3).Success Then
            ' The fifth colon-separated field is split on the period. The first part is read as a
            ' bit count, and the second part, without its first character, is taken as the hex
            ' digits.
            Dim Parts As String() = URI.Split(":")(4).Split(".")
            Dim AFI As Integer = Parts(0)
            Dim HexIdentifier As String = Parts(1).Substring(1)
            ' The hex length must equal the bit count rounded up to hex digits, so 96 needs
            ' exactly 24 digits.
            If HexIdentifier.Length <> (AFI + 3) \ 4 Then
                Throw New ArgumentException("Invalid AFI and hex-encoded identifier length combination", "URI")
            End If
            Return EPCAbstract.ParseHexString(HexIdentifier)
        Else
            Throw New ArgumentException("Unknown EPC/T_URI type", "URI")
        End If
    End Function

    Public Shared Function TryParseURI(ByVal URI As String) As EPCAbstract
        Try
            Return ParseURI(URI)
        Catch
            Return Nothing
        End Try
    End Function

    Public Overrides Function ToString() As String
        ' ToString gives the tag URI, so its text comes from the subclass's GetEncodingString.
        Return GetEPCTagURIString()
    End Function
End Class
End Namespace
