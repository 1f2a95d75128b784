Imports RenleTro.GS1
Imports Xunit

Public Class GS1Tests
    <Fact>
    Public Sub CheckDigitsFollowTheGS1Weights()
        ' GS1 weights alternate 3 and 1 starting from the rightmost digit. For "0000000000001"
        ' only the 1 carries weight 3, so the sum is 3 and 10 - 3 gives 7. A wrong length such as
        ' "123" is rejected.
        Assert.Equal("7"c, GTIN.CalcCheckDigit("0000000000001"))
        Assert.Equal("4"c, RenleTro.GS1.Functions.CalcCheckDigit("9638507"))
        Assert.Equal("1"c, RenleTro.GS1.Functions.CalcCheckDigit("400638133393"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GTIN.CalcCheckDigit("123"))
    End Sub

    <Fact>
    Public Sub CodesAreValidatedAndSplitByCompanyPrefix()
        ' With False the check digit is computed and appended (8 here). With True it must already
        ' be present and correct, so the trailing 9 below fails. The 7 digits after the leading 8
        ' form the company prefix, leaving item reference 12345.
        Dim g As New GTIN("8061414112345", 7, False)
        Assert.Equal("80614141123458", g.Data)
        Assert.Equal("0614141", g.CompanyPrefix)
        Assert.Equal("12345", g.ItemReference)
        Assert.True(g.Equals(New GTIN("80614141123458", 7, True)))
        Assert.Throws(Of ArgumentException)(Function() New GTIN("80614141123459", 7, True))
        Assert.Throws(Of ArgumentException)(Function() New GTIN("806141411234", 7, False))

        Dim s As New SSCC("106141412345678908", 7, True)
        Assert.Equal("1", s.ExtensionDigit)
        Assert.Equal("234567890", s.SerialNumber)
        Assert.Throws(Of ArgumentException)(Function() New SSCC("10614141234567890X", 7, True))
    End Sub

    <Fact>
    Public Sub CountryPrefixesMapToTheirLabels()
        Assert.Equal("GERMANY", LookupCountryCode(400))
        Assert.Equal("USA", LookupCountryCode(0))
        Assert.Equal("UNDEFINED", LookupCountryCode(140))
    End Sub
End Class
