Namespace GS1

''' <summary>
''' Serial Shipping Container Code
''' </summary>
<CLSCompliant(False)> _
Public Class SSCC
#Region "Constants"
    Public Const Length As Integer = 18
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Digits is the full 18-digit code when HasCheckDigit is True (the check digit is then
    ''' validated), or its first 17 digits when False (the check digit is then calculated and
    ''' appended). Throws ArgumentException for non-digits, a wrong length or a wrong check digit.
    ''' </summary>
    Public Sub New(ByVal Digits As String, ByVal CompanyPrefixLength As Integer, ByVal HasCheckDigit As Boolean)
        mText = CompleteCode("SSCC", Digits, Length, CompanyPrefixLength, HasCheckDigit, AddressOf CalcCheckDigit)
        mCompanyPrefixLength = CompanyPrefixLength
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Two SSCCs with the same digits but different prefix lengths are not equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim SSCC As SSCC = TryCast(obj, SSCC)
        Return (SSCC IsNot Nothing) AndAlso (Me.Text.Equals(SSCC.Text)) AndAlso (Me.CompanyPrefixLength = SSCC.CompanyPrefixLength)
    End Function

    Public Overrides Function ToString() As String
        Return mText
    End Function

    ''' <summary>
    ''' Takes the first 17 digits, weighted 3,1,3,... from the right. Example: sixteen zeros then 1
    ''' gives sum 3, so the check digit is '7'.
    ''' </summary>
    Public Shared Function CalcCheckDigit(ByVal SSCCBaseStr As String) As Char
        If SSCCBaseStr.Length <> 17 Then Throw New ArgumentOutOfRangeException()
        Dim Sum As Integer = 0
        For i As Integer = 0 To SSCCBaseStr.Length - 1
            Dim Digit As Integer = CInt(Char.GetNumericValue(SSCCBaseStr(SSCCBaseStr.Length - 1 - i)))
            Sum += If(i Mod 2 = 0, Digit * 3, Digit)
        Next
        Return ChrW(AscW("0"c) + (10 - Sum Mod 10) Mod 10)
    End Function
#End Region

#Region "Fields"
    Private mText As String
    Private mCompanyPrefixLength As Integer
#End Region

#Region "Properties"
    Public ReadOnly Property Text() As String
        Get
            Return mText
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return mCompanyPrefixLength
        End Get
    End Property

    Public ReadOnly Property ExtensionDigit() As String
        Get
            Return mText.Substring(0, 1)
        End Get
    End Property

    ''' <summary>
    ''' The layout is extension digit, company prefix, serial number, check digit. With prefix
    ''' length 7, the prefix is chars 1-7, the serial is chars 8-16 (16-7=9 digits), and the check
    ''' digit is char 17.
    ''' </summary>
    Public ReadOnly Property CompanyPrefix() As String
        Get
            Return mText.Substring(1, mCompanyPrefixLength)
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return mText.Substring(mCompanyPrefixLength + 1, 16 - mCompanyPrefixLength)
        End Get
    End Property

    Public ReadOnly Property CheckDigit() As String
        Get
            Return mText.Substring(17, 1)
        End Get
    End Property
#End Region
End Class

End Namespace
