using System;
using System.Collections.Generic;
using System.Security;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// Methods to manage updates to an instrument.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public interface IInstrumentWriter
    {
        /// <summary>
        /// The instrument.
        /// </summary>
        IInstrument Instrument
        {
            // The only readable member of the writer. All other members are write-only, so a
            // caller reads values back through the returned instrument rather than through the
            // writer. A maintainer adding a getter here changes the contract for every
            // implementation.
            get;
        }

        /// <summary>
        /// Sets the identifier.
        /// </summary>
        InstrumentIdentifier Identifier { set; }

        /// <summary>
        /// Sets the expiry.
        /// </summary>
        DateTime Expiry { set; }

        /// <summary>
        /// Sets the type.
        /// </summary>
        InstrumentType Type { set; }

        /// <summary>
        /// Sets the status.
        /// </summary>
        InstrumentStatus Status { set; }

        /// <summary>
        /// Sets the attributes.
        /// </summary>
        InstrAttr Attributes { set; }

        /// <summary>
        /// Sets the call/put.
        /// </summary>
        CallPut CallPut { set; }

        /// <summary>
        /// Sets the strike.
        /// </summary>
        double? Strike { set; }

        /// <summary>
        /// Sets the bid.
        /// </summary>
        Price Bid { set; }

        /// <summary>
        /// Sets the bid quantity.
        /// </summary>
        uint BidQuantity { set; }

        /// <summary>
        /// Sets the ask.
        /// </summary>
        Price Ask { set; }

        /// <summary>
        /// Sets the ask quantity.
        /// </summary>
        uint AskQuantity { set; }

        /// <summary>
        /// Sets the last.
        /// </summary>
        Price Last { set; }

        /// <summary>
        /// Sets the last quantity.
        /// </summary>
        uint LastQuantity { set; }

        /// <summary>
        /// Sets the settlement.
        /// </summary>
        Price Settle { set; }

        /// <summary>
        /// Sets the change.
        /// </summary>
        Price Change { set; }

        /// <summary>
        /// Sets the high.
        /// </summary>
        Price High { set; }

        /// <summary>
        /// Sets the low.
        /// </summary>
        Price Low { set; }

        /// <summary>
        /// Sets the open.
        /// </summary>
        Price Open { set; }

        /// <summary>
        /// Sets the constituent legs.
        /// </summary>
        IList<Leg> Legs { set; }

        /// <summary>
        /// Sets the high limit.
        /// </summary>
        Price HighLimit { set; }

        /// <summary>
        /// Sets the low limit.
        /// </summary>
        Price LowLimit { set; }

        /// <summary>
        /// Sets the depth lists.
        /// </summary>
        DepthLists Depth { set; }

        /// <summary>
        /// Sets the volume.
        /// </summary>
        uint Volume { set; }

        /// <summary>
        /// Sets the supported order types.
        /// </summary>
        ReadOnlySet<OrderType> SupportedOrderTypes { set; }

        /// <summary>
        /// Sets the supported times in force.
        /// </summary>
        ReadOnlySet<TimeInForce> SupportedTimesInForce { set; }

        /// <summary>
        /// Sets whether the total desired quantity of an order is supported.
        /// </summary>
        bool IsTotalDesiredQuantitySupported { set; }

        /// <summary>
        /// Sets the minimum non-zero change in price of this instrument.
        /// </summary>
        double PriceIncrement { set; }

        /// <summary>
        /// Sets the discovery state.
        /// </summary>
        DiscoveryState DiscoveryState { set; }

        /// <summary>
        /// Raises the RFQ (Request For Quote) event for this instrument.
        /// </summary>
        /// <param name="time">Time of the event.</param>
        /// <param name="side">Side of the order.</param>
        /// <param name="quantity">Quantity.</param>
        void RaiseRFQ(DateTime time, Side side, uint quantity);

        /// <summary>
        /// Closes any resources the implementation might be holding on to.
        /// </summary>
        void Close();
    }
}
