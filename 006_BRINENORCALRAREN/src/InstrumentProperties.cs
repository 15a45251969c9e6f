using System;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// String constants for instrument properties.
    /// </summary>
    public static class InstrumentProperties
    {
        /// <summary>
        /// CallPut - Call/put of an option.
        /// </summary>
        public const string CallPut = "CallPut";

        /// <summary>
        /// Change - Change of an instrument from its settlement price.
        /// </summary>
        public const string Change = "Change";

        /// <summary>
        /// Depth - Depth of an instrument.
        /// </summary>
        public const string Depth = "Depth";

        /// <summary>
        /// Direct.Ask - Direct ask price of an instrument.
        /// </summary>
        public const string DirectAsk = "DirectAsk";

        /// <summary>
        /// Direct.AskQuantity - Direct ask quantity of an instrument.
        /// </summary>
        public const string DirectAskQuantity = "DirectAskQuantity";

        /// <summary>
        /// Direct.Bid - Direct bid price of an instrument.
        /// </summary>
        public const string DirectBid = "DirectBid";

        /// <summary>
        /// Direct.BidQuantity - Direct bid quantity of an instrument.
        /// </summary>
        public const string DirectBidQuantity = "DirectBidQuantity";

        /// <summary>
        /// Discovery.State - Discovery state of an instrument.
        /// </summary>
        public const string DiscoveryState = "DiscoveryState";

        /// <summary>
        /// Expiry - Expiry date of an instrument.
        /// </summary>
        public const string Expiry = "Expiry";

        /// <summary>
        /// High - High price of an instrument.
        /// </summary>
        public const string High = "High";

        /// <summary>
        /// HighLimit - High limit price of an instrument.
        /// </summary>
        public const string HighLimit = "HighLimit";

        /// <summary>
        /// Implied.Ask - Implied ask price of an instrument.
        /// </summary>
        public const string ImpliedAsk = "ImpliedAsk";

        /// <summary>
        /// Implied.AskQuantity - Implied ask quantity of an instrument.
        /// </summary>
        public const string ImpliedAskQuantity = "ImpliedAskQuantity";

        /// <summary>
        /// Implied.Bid - Implied bid price of an instrument.
        /// </summary>
        public const string ImpliedBid = "ImpliedBid";

        /// <summary>
        /// Implied.BidQuantity - Implied bid quantity of an instrument.
        /// </summary>
        public const string ImpliedBidQuantity = "ImpliedBidQuantity";

        /// <summary>
        /// Multiplier - Multiplier of an instrument.
        /// </summary>
        public const string InstrumentMultiplier = "InstrumentMultiplier";

        /// <summary>
        /// Last - Last trade price of an instrument.
        /// </summary>
        public const string Last = "Last";

        /// <summary>
        /// LastQty - Last trade quantity of an instrument.
        /// </summary>
        public const string LastQuantity = "LastQuantity";

        /// <summary>
        /// Low - Low price of an instrument.
        /// </summary>
        public const string Low = "Low";

        /// <summary>
        /// LowLimit - Low limit price of an instrument.
        /// </summary>
        public const string LowLimit = "LowLimit";

        /// <summary>
        /// Merged.Ask - Merged ask price of an instrument.
        /// </summary>
        public const string MergedAsk = "MergedAsk";

        /// <summary>
        /// Merged.AskQty - Merged ask quantity of an instrument.
        /// </summary>
        public const string MergedAskQuantity = "MergedAskQuantity";

        /// <summary>
        /// Merged.Bid - Merged bid price of an instrument.
        /// </summary>
        public const string MergedBid = "MergedBid";

        /// <summary>
        /// Merged.BidQty - Merged bid quantity of an instrument.
        /// </summary>
        public const string MergedBidQuantity = "MergedBidQuantity";

        /// <summary>
        /// Open - Open price of an instrument.
        /// </summary>
        public const string Open = "Open";

        /// <summary>
        /// PriceIncrement - Price increment of an instrument.
        /// </summary>
        public const string PriceIncrement = "PriceIncrement";

        /// <summary>
        /// Settle - Settle price of an instrument.
        /// </summary>
        public const string Settle = "Settle";

        /// <summary>
        /// Status - Status of an instrument.
        /// </summary>
        public const string Status = "Status";

        /// <summary>
        /// Strike - Strike price of an instrument.
        /// </summary>
        public const string Strike = "Strike";

        /// <summary>
        /// Instrument.Type - The type of an instrument.
        /// </summary>
        public const string Type = "Type";

        /// <summary>
        /// YearsToExpiry - Years to expiry of an instrument.
        /// </summary>
        public const string YearsToExpiry = "YearsToExpiry";

        /// <summary>
        /// Volume - Volume of an instrument.
        /// </summary>
        public const string Volume = "Volume";

    }
}
