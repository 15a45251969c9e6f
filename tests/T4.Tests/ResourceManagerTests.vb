Imports T4
Imports Xunit

Public Class ResourceManagerTests

    <Fact>
    Public Sub StringsComeFromTheT4Definitions()
        Assert.Equal("User Name:", ResourceManager.GetResourceString("User Name", ResourceStringFormatType.FWLabel))
        Assert.Equal("Connecting...", ResourceManager.GetResourceString("Connecting", ResourceStringFormatType.FWEllipsis))
        Assert.Equal("Held", ResourceManager.GetResourceEnumString(OrderStatus.Held))
        Assert.Equal("PreClosed", ResourceManager.GetResourceEnumString(MarketMode.PreClosed))
        Assert.Equal("Calendar Spreads", ResourceManager.GetResourceEnumString(StrategyType.CalendarSpread))
        Assert.Equal("CoveredBox", ResourceManager.GetResourceEnumString(StrategyType.CoveredBox))
    End Sub

End Class
