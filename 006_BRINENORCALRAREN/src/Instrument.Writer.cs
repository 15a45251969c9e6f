using System;
using System.Collections.Generic;
using System.Security;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.CALRAREN
{
    public partial class Instrument
    {
        /// <summary>
        /// What the adapter writes its instrument's values through. Each changed value raises
        /// PropertyChanged on the instrument; the adapter's own Updated event closes a batch of
        /// writes. After Close the writer ignores what is written.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
        public sealed class InstrumentWriter : IInstrumentWriter, IInstrumentGreekWriter
        {
            private Instrument _instrument;

            internal InstrumentWriter(Instrument instrument)
            {
                _instrument = instrument;
            }

            public IInstrument Instrument { get { return _instrument; } }

            public InstrumentIdentifier Identifier { set { var i = _instrument; if (i != null) i.SetValue(ref i._identifier, value, nameof(Identifier)); } }
            public DateTime Expiry { set { var i = _instrument; if (i != null) i.SetValue(ref i._expiry, value, InstrumentProperties.Expiry, InstrumentProperties.YearsToExpiry); } }
            public InstrumentType Type { set { var i = _instrument; if (i != null) i.SetValue(ref i._type, value, InstrumentProperties.Type); } }
            public InstrumentStatus Status { set { var i = _instrument; if (i != null) i.SetValue(ref i._status, value, InstrumentProperties.Status); } }
            public InstrAttr Attributes { set { var i = _instrument; if (i != null) i.SetValue(ref i._attributes, value, nameof(Attributes)); } }
            public CallPut CallPut { set { var i = _instrument; if (i != null) i.SetValue(ref i._callPut, value, InstrumentProperties.CallPut); } }
            public double? Strike { set { var i = _instrument; if (i != null) i.SetValue(ref i._strike, value, InstrumentProperties.Strike); } }
            public Price Bid { set { var i = _instrument; if (i != null) i.SetValue(ref i._bid, value, InstrumentProperties.DirectBid, InstrumentProperties.MergedBid); } }
            public uint BidQuantity { set { var i = _instrument; if (i != null) i.SetValue(ref i._bidQuantity, value, InstrumentProperties.DirectBidQuantity, InstrumentProperties.MergedBidQuantity); } }
            public Price Ask { set { var i = _instrument; if (i != null) i.SetValue(ref i._ask, value, InstrumentProperties.DirectAsk, InstrumentProperties.MergedAsk); } }
            public uint AskQuantity { set { var i = _instrument; if (i != null) i.SetValue(ref i._askQuantity, value, InstrumentProperties.DirectAskQuantity, InstrumentProperties.MergedAskQuantity); } }
            public Price Last { set { var i = _instrument; if (i != null) i.SetValue(ref i._last, value, InstrumentProperties.Last); } }
            public uint LastQuantity { set { var i = _instrument; if (i != null) i.SetValue(ref i._lastQuantity, value, InstrumentProperties.LastQuantity); } }
            public Price Settle { set { var i = _instrument; if (i != null) i.SetValue(ref i._settle, value, InstrumentProperties.Settle); } }
            public Price Change { set { var i = _instrument; if (i != null) i.SetValue(ref i._change, value, InstrumentProperties.Change); } }
            public Price High { set { var i = _instrument; if (i != null) i.SetValue(ref i._high, value, InstrumentProperties.High); } }
            public Price Low { set { var i = _instrument; if (i != null) i.SetValue(ref i._low, value, InstrumentProperties.Low); } }
            public Price Open { set { var i = _instrument; if (i != null) i.SetValue(ref i._open, value, InstrumentProperties.Open); } }
            public IList<Leg> Legs { set { var i = _instrument; if (i != null) i.SetValue(ref i._legs, value, nameof(Legs)); } }
            public Price HighLimit { set { var i = _instrument; if (i != null) i.SetValue(ref i._highLimit, value, InstrumentProperties.HighLimit); } }
            public Price LowLimit { set { var i = _instrument; if (i != null) i.SetValue(ref i._lowLimit, value, InstrumentProperties.LowLimit); } }
            public uint Volume { set { var i = _instrument; if (i != null) i.SetValue(ref i._volume, value, InstrumentProperties.Volume); } }
            public ReadOnlySet<OrderType> SupportedOrderTypes { set { var i = _instrument; if (i != null) i.SetValue(ref i._supportedOrderTypes, value, nameof(SupportedOrderTypes)); } }
            public ReadOnlySet<TimeInForce> SupportedTimesInForce { set { var i = _instrument; if (i != null) i.SetValue(ref i._supportedTimesInForce, value, nameof(SupportedTimesInForce)); } }
            public bool IsTotalDesiredQuantitySupported { set { var i = _instrument; if (i != null) i.SetValue(ref i._isTotalDesiredQuantitySupported, value, nameof(IsTotalDesiredQuantitySupported)); } }
            public double PriceIncrement { set { var i = _instrument; if (i != null) i.SetValue(ref i._priceIncrement, value, InstrumentProperties.PriceIncrement); } }

            /// <summary>
            /// New depth lists always replace the old ones and are handed to the depth listeners.
            /// </summary>
            public DepthLists Depth
            {
                set
                {
                    var i = _instrument;
                    if (i == null)
                        return;
                    i._depth = value;
                    i.OnPropertyChanged(InstrumentProperties.Depth);
                    i._depthUpdated?.Invoke(i, new InstrumentDepthUpdatedEventArgs(i, value));
                }
            }

            /// <summary>
            /// Once the adapter has found the instrument, it is told how often to send data.
            /// </summary>
            public DiscoveryState DiscoveryState
            {
                set
                {
                    var i = _instrument;
                    if (i == null || !i.SetValue(ref i._discoveryState, value, InstrumentProperties.DiscoveryState))
                        return;
                    i.DiscoveryStateChanged?.Invoke(i, EventArgs.Empty);
                    if (value == DiscoveryState.Available)
                        i.UpdateSubscription();
                }
            }

            public IInstrument DefaultUnderlying
            {
                set
                {
                    var i = _instrument;
                    if (i != null)
                        i.SetDefaultUnderlying(value);
                }
            }

            public void RaiseRFQ(DateTime time, Side side, uint quantity)
            {
                var i = _instrument;
                if (i == null)
                    return;
                i._rfqCount++;
                i._lastRFQ = time;
                i.RequestForQuote?.Invoke(i, new RequestForQuoteEventArgs(i, time, side, quantity));
            }

            public void Close()
            {
                _instrument = null;
            }
        }

        /// <summary>
        /// Sets a value and reports it under the given property names; false when it was already
        /// the value.
        /// </summary>
        private bool SetValue<T>(ref T field, T value, params string[] propertyNames)
        {
            if (EqualityComparer<T>.Default.Equals(field, value))
                return false;
            field = value;
            foreach (var propertyName in propertyNames)
                OnPropertyChanged(propertyName);
            return true;
        }
    }
}
