' Number, date and code conversions that Import and Store rest on.
Public Class RegionalUtilsTests

    <Fact>
    Public Sub CSafeSng_ReadsPercentGroupingAndEmpty()
        ' The percent sign divides by 100 and a lone comma reads as the decimal mark, so "12,5%"
        ' is 0.125; next to a point, the comma is read as grouping.
        Assert.Equal(0.125F, CSafeSng("12,5%"))
        Assert.Equal(1234.56F, CSafeSng("1,234.56"))
        Assert.Equal(0.0F, CSafeSng(""))
    End Sub

    <Fact>
    Public Sub ConvertToSQLDecimalSymbol_WritesAPointUnderACommaCulture()
        Dim lCulture = Globalization.CultureInfo.CurrentCulture
        Try
            ' Under es-ES the decimal mark is a comma, yet the output keeps a point; Finally
            ' restores the culture for the other tests.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("es-ES")
            Assert.Equal("1234.5", ConvertToSQLDecimalSymbol(1234.5))
        Finally
            Globalization.CultureInfo.CurrentCulture = lCulture
        End Try
    End Sub

    <Fact>
    Public Sub NumToCodeAndCodeToNum_AreBase36()
        ' 71 is 1×36+35, and 35 is the digit Z.
        Assert.Equal("1Z", NumToCode(71))
        Assert.Equal(71.0, CodeToNum("1Z"))
        Assert.Equal("0", NumToCode(0))
        ' Negative numbers give an empty code.
        Assert.Equal("", NumToCode(-5))
    End Sub

    <Fact>
    Public Sub ToDate_ReadsFourteenOrEightCharacters()
        Assert.Equal(New Date(2026, 12, 16, 8, 30, 15), ToDate("20261216083015"))
        ' Eight characters give midnight of that date.
        Assert.Equal(New Date(2026, 12, 16), ToDate("20261216"))
    End Sub

    <Fact>
    Public Sub StdDateToParts_HandsBackDayMonthYearAndTime()
        Dim lIntYear, lIntMonth, lIntDay As Integer
        Dim lStrTime As String = Nothing
        ' The input is day/month/year, and the time is passed back as its text.
        StdDateToParts("16/12/2026 08:30:15", lIntYear, lIntMonth, lIntDay, lStrTime)
        Assert.Equal({2026, 12, 16}, {lIntYear, lIntMonth, lIntDay})
        Assert.Equal("08:30:15", lStrTime)
    End Sub

    <Fact>
    Public Sub FormatYYYYMMDDhhmmss_PadsEachPart()
        Assert.Equal("20260102030405", FormatYYYYMMDDhhmmss(New Date(2026, 1, 2, 3, 4, 5)))
    End Sub

    <Fact>
    Public Sub SeqId_GivesDistinctThreeLetterValues()
        ' Sixty calls in a row give no repeat.
        Dim lStrIds = Enumerable.Range(1, 60).Select(Function(i) SeqId()).ToList
        Assert.All(lStrIds, Sub(s) Assert.Matches("^[A-Z]{3}$", s))
        Assert.Equal(60, lStrIds.Distinct.Count)
    End Sub

End Class
