/*
 * Price update frequency choices; EnumField sets display order 0 to 3, while the underlying values
 * run 7, 5, 4 and 3.
 */
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    enum PriceUpdateFrequency
    {
        [EnumField(0, DisplayName = "Guarenteed Trades")]
        GuarenteedTrades = 7,
        [EnumField(1, DisplayName = "Accurate")]
        Accurate = 5,
        [EnumField(2, DisplayName = "Balanced")]
        Balanced = 4,
        [EnumField(3, DisplayName = "Bandwidth Optimize")]
        BandwidthOptimize = 3
    }
}
