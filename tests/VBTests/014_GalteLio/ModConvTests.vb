Imports Xunit

Namespace GalteLio014

    ''' <summary>The number-base conversion of 014's modConv (also compiled into 007 and 015).</summary>
    Public Class ModConvTests

        ' A word with a fraction converts its whole part; the digits after the separator are left out.
        <Fact>
        Public Sub VeryLongConvertOfAFractionalWordGivesItsWholePart()
            Assert.Equal("31", GalteLio.modConv.VeryLongConvert("1F.8", 16, 10))
            Assert.Equal("FF", GalteLio.modConv.VeryLongConvert("255.5", 10, 16))
        End Sub
    End Class
End Namespace
