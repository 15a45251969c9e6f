using System;
using System.Collections.Generic;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using T4.API;
using T4;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    /// <summary>
    /// A locked snapshot of depth including some trade information
    /// </summary>
    internal class WELVANIXDepthData
    {
        /// <summary>
        /// Represents an item in a depth list
        /// </summary>
        private struct DepthItem
        {
            /// <summary>
            /// Whether this item's <see cref="Ticks"/> and <see cref="Volume"/> members have values
            /// </summary>
            public readonly bool HasValue;

            /// <summary>
            /// The depth price in ticks
            /// </summary>
            public readonly int Ticks;

            /// <summary>
            /// The depth quantity of contracts aggregated at <see cref="Ticks"/>
            /// </summary>
            public readonly int Volume;

            /// <summary>
            /// Initializes a new instance of the <see cref="DepthItem"/> structure
            /// </summary>
            /// <param name="sourceDepthItem">The T4 depth item to copy values from</param>
            public DepthItem(Market.Depth.DepthItem sourceDepthItem)
            {
                // A default DepthItem has HasValue false and zero Ticks and Volume. That is how an
                // empty list's missing best level is told apart from a real level.
                HasValue = true;
                Ticks = sourceDepthItem.Ticks;
                Volume = sourceDepthItem.Volume;
            }
        }

        #region Constructed Fields
        /// <summary>
        /// Stays null when the instrument is BestOnly or the snapshot is invalid, so DepthLists can
        /// return null.
        /// </summary>
        private DepthLists _depthLists = null;
        private readonly WELVANIXAdapterInstrument _instrument;
        private readonly Market _market;
        /// <summary>
        /// These stay null when the market has no matching data. A trade, high/low or limit that is
        /// absent is never reported as zero.
        /// </summary>
        private readonly int? _lastTradeTicks;
        private readonly uint _lastTradeVolume;
        private readonly int? _lastSettlementTicks;
        private readonly int? _lastHighTicks;
        private readonly int? _lastLowTicks;
        private readonly int? _lastOpenTicks;
        private readonly int? _lastHighLimitTicks;
        private readonly int? _lastLowLimitTicks;
        private readonly MarketMode _mode;
        #endregion

        #region Final Fields
        private Price _askPrice;
        private uint _askQuantity;
        private Price _bidPrice;
        private uint _bidQuantity;
        private readonly bool _isValid;
        /// <summary>
        /// Set only after both inside-market sides are computed, so a second call returns cached
        /// results.
        /// </summary>
        private bool _isProcessed = false;
        #endregion

        #region Three Stage Fields
        /// <summary>
        /// The depth buffer structure for direct offers
        /// </summary>
        private readonly DepthItem[] _offersDepth;

        /// <summary>
        /// The depth buffer structure for direct bids
        /// </summary>
        private readonly DepthItem[] _bidsDepth;

        /// <summary>
        /// The depth buffer structure for implied offers
        /// </summary>
        private readonly DepthItem[] _offersImpliedDepth;

        /// <summary>
        /// The depth buffer structure for implied bids
        /// </summary>
        private readonly DepthItem[] _bidsImpliedDepth;

        /// <summary>
        /// The T4 best offer from direct depth
        /// </summary>
        private readonly DepthItem _bestDirectOffer;

        /// <summary>
        /// The T4 best bid from direct depth
        /// </summary>
        private readonly DepthItem _bestDirectBid;

        /// <summary>
        /// The T4 best offer from implied depth
        /// </summary>
        private readonly DepthItem _bestImpliedOffer;

        /// <summary>
        /// The T4 best bid from implied depth
        /// </summary>
        private readonly DepthItem _bestImpliedBid;
        #endregion


        /// <summary>
        /// The complete market depth
        /// </summary>
        public DepthLists DepthLists
        {
            get
            {
                // Depth lists and the inside market are built lazily, once, on first access to any
                // of the five computed properties.
                ProcessDepthData();
                return _depthLists;
            }
        }

        /// <summary>
        /// The <see cref="WELVANIXAdapterInstrument"/> instance representing the instrument of this market depth snapshot
        /// </summary>
        public WELVANIXAdapterInstrument Instrument
        {
            // Null for an invalid snapshot, because the constructor returns before this field is
            // assigned.
            get { return _instrument; }
        }

        /// <summary>
        /// The last trade price in ticks
        /// </summary>
        public int? LastTradeTicks
        {
            get { return _lastTradeTicks; }
        }

        /// <summary>
        /// The last trade volume
        /// </summary>
        public uint LastTradeVolume
        {
            get { return _lastTradeVolume; }
        }

        /// <summary>
        /// The last settlement (previous day) price in ticks
        /// </summary>
        public int? LastSettlementTicks
        {
            get { return _lastSettlementTicks; }
        }

        /// <summary>
        /// The last 'price high' (previous day) price in ticks
        /// </summary>
        public int? LastHighTicks
        {
            get { return _lastHighTicks; }
        }

        /// <summary>
        /// The last 'price low' (previous day) price in ticks
        /// </summary>
        public int? LastLowTicks
        {
            get { return _lastLowTicks; }
        }

        /// <summary>
        /// The last 'price open' (previous day) price in ticks
        /// </summary>
        public int? LastOpenTicks
        {
            get { return _lastOpenTicks; }
        }

        /// <summary>
        /// The last 'price high limit' (previous day) price in ticks
        /// </summary>
        public int? LastHighLimitTicks
        {
            get { return _lastHighLimitTicks; }
        }

        /// <summary>
        /// The last 'price low limit' (previous day) price in ticks
        /// </summary>
        public int? LastLowLimitTicks
        {
            get { return _lastLowLimitTicks; }
        }

        /// <summary>
        /// The last indicated market mode
        /// </summary>
        public MarketMode Mode
        {
            get { return _mode; }
        }

        /// <summary>
        /// The highest-priced depth item, which contains either direct or implied depth
        /// </summary>
        public Price AskPrice
        {
            get
            {
                ProcessDepthData();
                return _askPrice;
            }
        }

        /// <summary>
        /// The volume of contracts at <see cref="AskPrice"/>
        /// </summary>
        public uint AskQuantity
        {
            get
            {
                ProcessDepthData();
                return _askQuantity;
            }
        }

        /// <summary>
        /// The lowest-priced depth item, which contains either direct or implied depth
        /// </summary>
        public Price BidPrice
        {
            get
            {
                ProcessDepthData();
                return _bidPrice;
            }
        }

        /// <summary>
        /// The volume of contracts at <see cref="BidPrice"/>
        /// </summary>
        public uint BidQuantity
        {
            get
            {
                ProcessDepthData();
                return _bidQuantity;
            }
        }

        /// <summary>
        /// Whether this snapshot is valid for GK
        /// </summary>
        public bool IsValid
        {
            // False only when the instrument has no underlying Instrument. Every other field then
            // keeps its default value.
            get { return _isValid; }
        }

        /// <summary>
        /// Copies a T4 depth list to a WELVANIX buffer
        /// </summary>
        /// <param name="sourceDepthList">The T4 source depth list</param>
        /// <param name="destDepthList">The WELVANIX destination depth list buffer</param>
        private static void CopyDepthList(Market.Depth.DepthList sourceDepthList,
            ref DepthItem[] destDepthList)
        {
            // A new array is allocated on each call, so the snapshot never shares a buffer with
            // another snapshot or with T4.
            int count = (int)sourceDepthList.Count;
            destDepthList = new DepthItem[count];
            for (int i = 0; i < count; i++)
                destDepthList[i] = new DepthItem(sourceDepthList[i]);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="WELVANIXDepthData"/> class by taking a snapshot of the T4 market
        /// </summary>
        /// <param name="instrument">The instance representing the instrument of this depth snapshot</param>
        /// <param name="market">The T4 market instance to take a snapshot from</param>
        /// <exception cref="ArgumentNullException"><paramref name="instrument"/> or <paramref name="market"/> are <c>null</c></exception>
        public WELVANIXDepthData(WELVANIXAdapterInstrument instrument, Market market)
        {
            if (instrument == null)
                throw new ArgumentNullException(nameof(instrument));
            if (market == null)
                throw new ArgumentNullException(nameof(market));
            // Leaves the best items empty. Each side's price then resolves to Price.Empty without
            // calling Instrument.
            if (instrument.Instrument == null)
                return; // Invalid snapshot

            // Obtain snapshots of several objects so that we're safe through Dispose
            Market.Depth lastDepth = market.LastDepth;
            // Each list is read once into a local, so the full copy and the best values below come
            // from the same depth objects.
            Market.Depth.DepthList offers = lastDepth.Offers;
            Market.Depth.DepthList bids = lastDepth.Bids;
            Market.Depth.DepthList impliedOffers = lastDepth.ImpliedOffers;
            Market.Depth.DepthList impliedBids = lastDepth.ImpliedBids;
            Market.Settlement lastSettlement = market.LastSettlement;
            // Only the first history entry is used. Empty history leaves the trade price null and
            // the volume zero.
            Market.TradeHistory.HistoryItem lastTrade = market.LastTradeHistory.Count > 0
                ? market.LastTradeHistory[0] : null;
            Market.HighLow lastHighLow = market.LastHighLow;
            Market.PriceLimits lastPriceLimits = market.LastPriceLimits;

            // Set non-depth fields
            _instrument = instrument;
            _market = market;
            var depthSequence = lastDepth.Sequence;
            // BestOnly instruments keep only the four best levels. DepthSequence is advanced only
            // when full depth is actually copied.
            if (!instrument.BestOnly)
            {
                // Create new depth buffers and copy all data
                CopyDepthList(offers, ref _offersDepth);
                CopyDepthList(bids, ref _bidsDepth);
                CopyDepthList(impliedOffers, ref _offersImpliedDepth);
                CopyDepthList(impliedBids, ref _bidsImpliedDepth);

                // Update depth sequence
                instrument.DepthSequence = depthSequence;
            }

            // Copy best values
            if (offers.Count > 0)
                _bestDirectOffer = new DepthItem(offers[0]);
            // As with offers, index 0 of each list is taken as its best level. An empty list
            // leaves HasValue false.
            if (bids.Count > 0)
                _bestDirectBid = new DepthItem(bids[0]);
            if (impliedOffers.Count > 0)
                _bestImpliedOffer = new DepthItem(impliedOffers[0]);
            if (impliedBids.Count > 0)
                _bestImpliedBid = new DepthItem(impliedBids[0]);
            _mode = lastDepth.Mode;

            // Set trade fields
            if (lastTrade != null)
            {
                _lastTradeTicks = lastTrade.Ticks;
                _lastTradeVolume = (uint)lastTrade.Volume;
            }

            // Set settlement fields
            if (lastSettlement != null)
            {
                _lastSettlementTicks = lastSettlement.Ticks;
            }

            // Set price calculation fields
            if (lastHighLow != null)
            {
                _lastHighTicks = lastHighLow.HighTicks;
                _lastLowTicks = lastHighLow.LowTicks;
                _lastOpenTicks = lastHighLow.OpenTicks;
            }
            // Each limit is taken only if its flag is set, so one side can have a limit while the
            // other stays null.
            if (lastPriceLimits != null)
            {
                if (lastPriceLimits.HasHighLimit)
                    _lastHighLimitTicks = lastPriceLimits.HighTicks;
                if (lastPriceLimits.HasLowLimit)
                    _lastLowLimitTicks = lastPriceLimits.LowTicks;
            }

            // Mark data as valid
            _isValid = true;
        }

        /// <summary>
        /// Compiles depth data for this instance if it was not already done so, setting <see cref="DepthLists"/>,
        /// <see cref="AskPrice"/>, <see cref="AskQuantity"/>, <see cref="BidPrice"/> and <see cref="BidQuantity"/>
        /// </summary>
        private void ProcessDepthData()
        {
            if (_isProcessed)
                return;

            // Build depth lists
            if (_offersDepth != null)
            {
                // Checking only the direct offers is enough, since all four buffers are copied
                // together or not at all.
                _depthLists = new DepthLists(
                    EnumerateDepthList(_offersDepth),
                    EnumerateDepthList(_bidsDepth),
                    EnumerateDepthList(_offersImpliedDepth),
                    EnumerateDepthList(_bidsImpliedDepth));
            }

            // Get level 1 quantities
            GetMI(_bestDirectOffer, _bestImpliedOffer, Side.Offer, out _askPrice, out _askQuantity);
            // Offers and bids are resolved independently, so one side can be Price.Empty while the
            // other has a price.
            GetMI(_bestDirectBid, _bestImpliedBid, Side.Bid, out _bidPrice, out _bidQuantity);

            _isProcessed = true;
        }

        /// <summary>
        /// Chooses between direct or implied inside market
        /// </summary>
        /// <param name="bestDirect">The direct inside market</param>
        /// <param name="bestImplied">The implied inside market</param>
        /// <param name="side">Inside market side, either <see cref="Offer"/> or <see cref="Bid"/></param>
        /// <param name="price">The best direct or implied price at requested <paramref name="side"/></param>
        /// <param name="quantity">The quantity of contracts in <paramref name="price"/></param>
        private void GetMI(DepthItem bestDirect, DepthItem bestImplied, Side side, out Price price, out uint quantity)
        {
            int ticks = GetMITicks(bestDirect, bestImplied, side, out quantity);
            // Zero quantity covers both sides being empty and a zero-volume level. Either one
            // yields Price.Empty instead of a price at tick 0.
            price = (quantity != 0) ? Instrument.GetPrice(ticks, _market) : Price.Empty;
        }

        /// <summary>
        /// Chooses between direct or implied inside market
        /// </summary>
        /// <param name="bestDirect">The direct inside market</param>
        /// <param name="bestImplied">The implied inside market</param>
        /// <param name="side">Inside market side, either <see cref="Offer"/> or <see cref="Bid"/></param>
        /// <param name="quantity">The quantity of contracts at inside market price</param>
        /// <returns>Ticks of the best direct or implied price at requested <paramref name="side"/></returns>
        private static int GetMITicks(DepthItem bestDirect, DepthItem bestImplied, Side side, out uint quantity)
        {
            // Copy properties to local vars to improve object access:
            int? bestDirectTicks = bestDirect.HasValue ? (int?)bestDirect.Ticks : null;
            int? bestDirectVolume = bestDirect.HasValue ? (int?)bestDirect.Volume : null;
            int? bestImpliedTicks = bestImplied.HasValue ? (int?)bestImplied.Ticks : null;
            int? bestImpliedVolume = bestImplied.HasValue ? (int?)bestImplied.Volume : null;
            bool useImplied;

            // Evaluate strategy for choosing the best depth
            switch (Nullable.Compare(bestDirectTicks, bestImpliedTicks))
            {
                // Nullable.Compare ranks null below any value, so this case also covers missing
                // implied depth. The lower offer is better, so implied wins an offer only if it
                // exists. A bid keeps the higher direct price. Example: offer direct 102, implied
                // 101 gives implied 101.
                case 1: // Direct is higher than implied
                    // Use implied one only if we prefer the offer and there is implied depth
                    useImplied = side == Side.Offer && bestImpliedTicks != null;
                    break;

                // Equal prices pool both volumes. Example: direct 5 and implied 3 at 100 ticks
                // give 8 at 100. When both are missing this gives quantity 0 and tick 0.
                case 0: // Direct equals implied
                    quantity = (uint)(bestDirectVolume.GetValueOrDefault() +
                                      bestImpliedVolume.GetValueOrDefault());
                    return bestDirectTicks.GetValueOrDefault();

                // This case also covers missing direct depth. A bid always takes the higher
                // implied price, as in direct 99 against implied 100, which gives 100. An offer
                // falls back to implied only when direct is missing.
                case -1: // Direct is lower than implied
                    // Use direct one only if we prefer the offer and there is direct depth
                    useImplied = side != Side.Offer || bestDirectTicks == null;
                    break;

                default:
                    throw new Exception(); // Unreachable
            }

            int? ticks = useImplied ? bestImpliedTicks : bestDirectTicks;
            int? volume = useImplied ? bestImpliedVolume : bestDirectVolume;
            // A missing volume becomes 0, which GetMI turns into Price.Empty.
            quantity = (uint)volume.GetValueOrDefault();
            return ticks.GetValueOrDefault();
        }

        /// <summary>
        /// Enumerates instrument depth list from original depth buffer into a memory-independent sequence
        /// </summary>
        /// <param name="inList">The depth buffer to enumerate</param>
        private IEnumerable<KeyValuePair<Price, uint>> EnumerateDepthList(DepthItem[] inList)
        {
            // This iterator runs lazily over the copied buffers, so it does not read live T4
            // depth. Each enumeration calls GetPrice again for every item.
            foreach (DepthItem item in inList)
            {
                uint volume = (uint)item.Volume;
                // Volume is cast straight to uint, so the sequence carries exactly the copied T4
                // values.
                yield return new KeyValuePair<Price, uint>(Instrument.GetPrice(item.Ticks, _market), volume);
            }
        }
    }
}
