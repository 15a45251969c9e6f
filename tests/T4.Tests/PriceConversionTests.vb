Imports T4
Imports Xunit

Public Class PriceConversionTests

    <Theory>
    <InlineData(115, "", 100, 1.15)>
    <InlineData(10250, "F", 100, 10216)>
    <InlineData(3272, "25", 100, 10208)>
    <InlineData(6561, "27", 64, 102165)>
    Public Sub TicksShowAsTheirDisplayPriceAndConvertBack(ticks As Integer, priceCode As String, denominator As Integer, display As Double)
        Dim format As String = If(priceCode = "", "0.00", "0")
        Assert.Equal(display.ToString(format), PriceConversion.ConvertTicksDisplay(ticks, priceCode, denominator))
        Assert.Equal(ticks, PriceConversion.ConvertPrice(display, priceCode, denominator))
    End Sub

End Class
