Imports RenleTro.GS1
Imports Xunit

Public Class GS1Tests
    <Fact>
    Public Sub CheckDigitsFollowTheGS1Weights()
        Assert.Equal("7"c, GTIN.CalcCheckDigit("0000000000001"))
        Assert.Equal("4"c, RenleTro.GS1.Functions.CalcCheckDigit("9638507"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GTIN.CalcCheckDigit("123"))
    End Sub
End Class
