' Holds a 14-digit GS1 trade item number split into indicator digit, company prefix, item
' reference and check digit. The constructor hands the digits and CalcCheckDigit to CompleteCode
' and keeps the returned text; the properties slice that text by CompanyPrefixLength.
Namespace GS1

''' <summary>
''' Global Trade Item Number
''' </summary>
<CLSCompliant(False)> _
Public Class GTIN
#Region "Constants"
    Public Const Length As Integer = 14
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Digits is the full 14-digit code when HasCheckDigit is True (the check digit is then
    ''' validated), or its first 13 digits when False (the check digit is then calculated and
    ''' appended). Throws ArgumentException for non-digits, a wrong length or a wrong check digit.
    ''' </summary>
    Public Sub New(ByVal Digits As String, ByVal CompanyPrefixLength As Integer, ByVal HasCheckDigit As Boolean)
        mData = CompleteCode("GTIN", Digits, Length, CompanyPrefixLength, HasCheckDigit, AddressOf CalcCheckDigit)
        mCompanyPrefixLength = CompanyPrefixLength
    End Sub
#End Region

#Region "Methods"
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim GTIN As GTIN = TryCast(obj, GTIN)
        ' Prefix length takes part, so the same digits split differently are not equal.
        Return (GTIN IsNot Nothing) AndAlso (Me.Data.Equals(GTIN.Data)) AndAlso (Me.CompanyPrefixLength = GTIN.CompanyPrefixLength)
    End Function

    Public Overrides Function ToString() As String
        Return mData
    End Function

    Public Shared Function CalcCheckDigit(ByVal GTINBaseStr As String) As Char
        If GTINBaseStr.Length <> 13 Then Throw New ArgumentOutOfRangeException()
        Dim Sum As Integer = 0
        For i As Integer = 0 To GTINBaseStr.Length - 1
            ' Walks from the rightmost base digit leftwards, weighting it and every second digit
            ' after it by 3.
            Dim Digit As Integer = CInt(Char.GetNumericValue(GTINBaseStr(GTINBaseStr.Length - 1 - i)))
            Sum += If(i Mod 2 = 0, Digit * 3, Digit)
        Next
        ' For "1234567890123" the sum is 109, so (10 - 9) Mod 10 gives '1'; the outer Mod 10 turns
        ' a sum ending in 0 into '0' instead of 10.
        Return ChrW(AscW("0"c) + (10 - Sum Mod 10) Mod 10)
    End Function
#End Region

#Region "Fields"
    Private mData As String
    Private mCompanyPrefixLength As Integer
#End Region

#Region "Properties"
    Public ReadOnly Property Data() As String
        Get
            Return mData
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return mCompanyPrefixLength
        End Get
    End Property

    Public ReadOnly Property IndicatorDigit() As String
        Get
            Return mData.Substring(0, 1)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefix() As String
        Get
            Return mData.Substring(1, mCompanyPrefixLength)
        End Get
    End Property

    Public ReadOnly Property ItemReference() As String
        Get
            ' With a prefix length of 7, the item reference is the 5 digits at indexes 8 to 12,
            ' ending just before the check digit at index 13.
            Return mData.Substring(mCompanyPrefixLength + 1, 12 - mCompanyPrefixLength)
        End Get
    End Property

    Public ReadOnly Property CheckDigit() As String
        Get
            Return mData.Substring(13, 1)
        End Get
    End Property
#End Region
End Class

Public Class GTIN14
End Class

End Namespace
