/*
 * Keeps a ladder of orders on one or both sides of a formula-driven midpoint, and answers each
 * fill on a ladder order with an opposite-side offset order priced a profit target away. Four
 * formulas are parsed into delegates that supply the midpoint, interval, lot size and profit
 * target. UpdateFormulaValues re-evaluates them, and the instrument-update handler realigns the
 * ladder through UpdateSide whenever one of these values moves. Enable places the ladder through
 * MakeInitialOrders; the order status handler moves the strategy to Enabled once every ladder
 * order is working, and disabling cancels orders and reruns DoDisable from order callbacks until
 * none are left. Each BookOrder wraps a BookOrderPortableData that owns the live order and its
 * event hooks, so SwapWith can move a working order to another ladder level instead of replacing
 * it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.GK3.Strategies
{
    /// <summary>
    /// Book Stacker strategy that keeps a ladder of orders around a midpoint
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [DataContract(IsReference = true)]
    internal class BookStacker : StrategyBase
    {
        const Side Both = Side.None;
        /// <summary>
        /// Log output from every instance carries the "Book Stacker" prefix; Init hands this logger
        /// to the base class.
        /// </summary>
        private static readonly ILog s_logger = new PrefixedLog(Log.ByType(typeof(BookStacker)), "Book Stacker");
        /// <summary>
        /// These names are passed to OnPropertyChanged by the matching property setters, so
        /// listeners can tell which value changed.
        /// </summary>
        public const string MidpointPropertyName = "Midpoint";
        public const string IntervalPropertyName = "Interval";
        public const string OrderCountPropertyName = "OrderCount";
        public const string LotSizePropertyName = "LotSize";

        /// <summary>
        /// Ladder orders keyed by signed level: buy levels are -1 to -OrderCount and sell levels
        /// are 1 to OrderCount, counted outward from the midpoint.
        /// </summary>
        Dictionary<int, BookOrder> _regularOrders;
        /// <summary>
        /// Offset orders placed against fills. Each one keeps the Offset of the ladder order it
        /// offsets, which HandleOffsetOrderFill uses to find that ladder level again.
        /// </summary>
        HashSet<BookOrder> _offsetOrders;
        /// <summary>
        /// Each formula text is paired with the delegate parsed from it. The delegates are not data
        /// members, so they are rebuilt from the text after deserialization and copying.
        /// </summary>
        Func<double> _midpointFunction;
        string _midpointFormula;
        Func<double> _lotSizeFunction;
        string _lotSizeFormula;
        Func<double> _intervalFunction;
        string _intervalFormula;
        Func<double> _profitTargetFunction;
        string _profitTargetFormula;
        /// <summary>
        /// Current evaluated values. They change only through the private setters, which raise
        /// change notices.
        /// </summary>
        Price _midpoint;
        int _interval;
        int _orderCount;
        uint _lotSize;
        /// <summary>
        /// Status and the count of live ladder orders, captured when instrument availability is
        /// lost, just before the strategy enters recovery mode.
        /// </summary>
        StrategyStatus _prevStatus;
        int _prevLiveOrderCount;

        /// <summary>
        /// Only the formula text is serialized; the delegate and Midpoint are derived from it.
        /// </summary>
        [DataMember]
        public string MidpointFormula
        {
            get { return _midpointFormula; }
            set
            {
                // A null formula clears both the delegate and the evaluated Midpoint. This leaves
                // Enable unable to start until a formula is set again.
                if (value == null)
                {
                    _midpointFormula = null;
                    _midpointFunction = null;
                    Midpoint = Price.Empty;
                }
                else
                {
                    _midpointFormula = value;

                    // While the parser is empty, only the text is stored and the old delegate
                    // stays in place. InvalidateFormulas re-runs this setter later to parse it.
                    if (!GKParser.IsEmpty)
                    {
                        _midpointFunction = GKParser.Parser.Parse(_midpointFormula);

                        IInstrument primary = Instruments.Primary;
                        // The formula is evaluated once here. Without a primary instrument the
                        // midpoint cannot be priced, so it is left Empty.
                        Midpoint = primary != null
                                       ? Instruments.Primary.GetPrice(PriceDecimal.Custom(_midpointFunction()))
                                       : Price.Empty;
                    }
                }
            }
        }
        [DataMember]
        public string LotSizeFormula
        {
            get { return _lotSizeFormula; }
            set
            {
                // Null clears the formula and sets LotSize to 0, the same pattern as the midpoint.
                if (value == null)
                {
                    _lotSizeFormula = null;
                    _lotSizeFunction = null;
                    LotSize = 0;
                }
                else
                {
                    _lotSizeFormula = value;

                    if (!GKParser.IsEmpty)
                    {
                        _lotSizeFunction = GKParser.Parser.Parse(_lotSizeFormula);
                        // The cast truncates: a formula giving 2.7 sets 2 here.
                        // UpdateFormulaValues rounds the same value to 3.
                        LotSize = (uint)_lotSizeFunction();
                    }
                }
            }
        }
        [DataMember]
        public string IntervalFormula
        {
            get { return _intervalFormula; }
            set
            {
                if (value == null)
                {
                    _intervalFormula = null;
                    _intervalFunction = null;
                    Interval = 0;
                }
                else
                {
                    _intervalFormula = value;

                    if (!GKParser.IsEmpty)
                    {
                        _intervalFunction = GKParser.Parser.Parse(_intervalFormula);
                        // The interval is kept at least 1 tick so ladder levels never share a
                        // price. UpdateFormulaValues recomputes it with rounding and the same
                        // floor.
                        Interval = Math.Max(1/*enforce the min interval*/, (int)_intervalFunction());
                    }
                }
            }
        }
        [DataMember]
        public string ProfitTargetFormula
        {
            get { return _profitTargetFormula; }
            set
            {
                if (value == null)
                {
                    _profitTargetFormula = null;
                    _profitTargetFunction = null;
                    ProfitTarget = 0;
                }
                else
                {
                    _profitTargetFormula = value;

                    if (!GKParser.IsEmpty)
                    {
                        _profitTargetFunction = GKParser.Parser.Parse(_profitTargetFormula);
                        // The value is truncated here, and rounded away from zero when
                        // UpdateFormulaValues runs.
                        ProfitTarget = (int)_profitTargetFunction();
                    }
                }
            }
        }

        /// <summary>
        /// Ladder orders that count as working: those with a request in flight, or those whose
        /// status is WorkingOrCancelled. Orders without a live order have null IsPending and null
        /// Status, so they are excluded. The count is compared against the full ladder size while
        /// enabling.
        /// </summary>
        IEnumerable<BookOrder> WorkingRegularOrders
        {
            get
            {
                return _regularOrders.Values.Where(order =>
                {
                    if(order.IsPending != true)
                        return order.Status == SimpleOrderStatus.WorkingOrCancelled && order.Status != null;
                    return true;
                });
            }
        }
        /// <summary>
        /// Uses the same working test as WorkingRegularOrders, applied to offset orders.
        /// </summary>
        IEnumerable<BookOrder> WorkingOffsetOrders
        {
            get
            {
                return _offsetOrders.Where(order =>
                {
                    if (order.IsPending != true)
                        return order.Status == SimpleOrderStatus.WorkingOrCancelled && order.Status != null;
                    return true;
                });
            }
        }

        /// <summary>
        /// Return the value of the Midpoint
        /// </summary>
        public Price Midpoint
        {
            get { return _midpoint; }
            private set
            {
                if (_midpoint == value)
                    return;

                _midpoint = value;
                OnPropertyChanged(MidpointPropertyName);
            }
        }
        /// <summary>
        /// Return the value of the Interval
        /// </summary>
        public int Interval
        {
            get { return _interval; }
            private set
            {
                if (_interval == value)
                    return;

                _interval = value;
                OnPropertyChanged(IntervalPropertyName);
            }
        }
        /// <summary>
        /// OrderCount is set directly. It sets the ladder depth on each side, and both
        /// MakeInitialOrdersSide and UpdateSide loop over that many levels.
        /// </summary>
        [DataMember]
        public int OrderCount
        {
            get { return _orderCount; }
            set
            {
                if (_orderCount == value)
                    return;
                
                _orderCount = value;
                OnPropertyChanged(OrderCountPropertyName);
            }
        }
        /// <summary>
        /// Return the value of the Lot Size
        /// </summary>
        public uint LotSize
        {
            get { return _lotSize; }
            private set
            {
                if (_lotSize == value)
                    return;

                _lotSize = value;
                OnPropertyChanged(LotSizePropertyName);
            }
        }
        /// <summary>
        /// Unlike the other evaluated values, ProfitTarget raises no change notice.
        /// </summary>
        public int ProfitTarget { get; private set; }
        [DataMember]
        public OrderType OrderType { get; set; }
        [DataMember]
        public Side Sides { get; set; }
        /// <summary>
        /// When Freeze is set, the first fill sets Frozen, and from then on instrument updates stop
        /// moving the ladder.
        /// </summary>
        [DataMember]
        public bool Freeze { get; set; }
        /// <summary>
        /// With OffsetOnce, a fill on an offset order adds its quantity back to the matching ladder
        /// level instead of placing another offset order.
        /// </summary>
        [DataMember]
        public bool OffsetOnce { get; set; }
        /// <summary>
        /// With OffsetOnce also set, NoInit makes fills on offset orders do nothing further.
        /// </summary>
        [DataMember]
        public bool NoInit { get; set; }
        /// <summary>
        /// If Freeze has been set and a fill has been received then Frozen will be set to true
        /// </summary>
        public bool Frozen { get; private set; }

        /// <summary>
        /// Status goes to Disabled and both order tables are emptied. This is called from the
        /// constructor, the copy path and OnDeserialized, because DataContract deserialization does
        /// not run constructors and the tables would otherwise be null.
        /// </summary>
        private void Init()
        {
            _namelessLogger = s_logger;
            Status = StrategyStatus.Disabled;
            _regularOrders = new Dictionary<int, BookOrder>();
            _offsetOrders = new HashSet<BookOrder>();
        }
        
        public BookStacker()
        {
            Init();
        }
        /// <summary>
        /// The base class copies its own state first. CopyFromShallow then copies the settings and
        /// re-parses the formulas.
        /// </summary>
        public BookStacker(BookStacker other) : base(other)
        {
            CopyFromShallow(other);
        }

        [OnDeserialized]
        void OnDeserialized(StreamingContext context)
        {
            Init();
            InvalidateFormulas();
        }

        public override StrategyBase Copy()
        {
            return new BookStacker(this);
        }
        /// <summary>
        /// Only another BookStacker is accepted. A null argument or any other strategy type throws
        /// before any state is touched.
        /// </summary>
        public override void CopyFrom(StrategyBase strategy)
        {
            if (strategy == null)
                throw new ArgumentNullException("strategy");

            BookStacker mmStrategy = strategy as BookStacker;
            if (mmStrategy == null)
                throw new ArgumentException(String.Format("strategy is not of type {0}", typeof(BookStacker).FullName),
                                            "strategy");

            base.CopyFrom(strategy);
            CopyFromShallow(mmStrategy);
        }
        /// <summary>
        /// Settings are copied first. Init then resets status and order tables, so the copy starts
        /// Disabled with no orders even if the source is running. The formulas are assigned last,
        /// through their setters, so each copy parses its own delegates.
        /// </summary>
        void CopyFromShallow(BookStacker other)
        {
            OrderCount = other.OrderCount;
            OrderType = other.OrderType;
            DefaultAccount = other.DefaultAccount;
            Sides = other.Sides;
            Freeze = other.Freeze;
            OffsetOnce = other.OffsetOnce;
            NoInit = other.NoInit;
            Init();
            MidpointFormula = other.MidpointFormula;
            IntervalFormula = other.IntervalFormula;
            LotSizeFormula = other.LotSizeFormula;
            ProfitTargetFormula = other.ProfitTargetFormula;
        }

        /// <summary>
        /// Runs through PostOrExecute. It starts only from Disabled and only when all four formulas
        /// have parsed delegates; otherwise it logs a warning and does nothing.
        /// </summary>
        public override void Enable()
        {
            this.PostOrExecute(() =>
            {
                if (Status != StrategyStatus.Disabled)
                    return;

                if (_midpointFunction == null || _intervalFunction == null || _profitTargetFunction == null
                    || _lotSizeFunction == null)
                {
                    _logger.WarnFormat("Invalid formula");
                    return;
                }

                // The status is set to Enabling before the orders go out. MakeInitialOrders checks
                // it to notice a failure part way through, and the order status handler promotes
                // it to Enabled once the ladder is working.
                Status = StrategyStatus.Enabling;
                UpdateFormulaValues();
                Frozen = false;
                _regularOrders.Clear();
                _offsetOrders.Clear();
                MakeInitialOrders();
            });
        }
        /// <summary>
        /// This is called again from order callbacks as cancels and fills arrive. For example, with
        /// three live orders the strategy goes to Disabling and pulls them; each later callback
        /// reruns this until the count reaches zero and the status becomes Disabled.
        /// </summary>
        protected override void DoDisable()
        {
            int allOrdersCount = AllOrders.Count();
            _logger.DebugFormat("Strategy Disable Attempt: There {0} {1} orders still working"
                , allOrdersCount == 1 ? "is" : "are", allOrdersCount);
            if (allOrdersCount == 0)
            {
                _logger.Debug("Strategy Disabled");
                Status = StrategyStatus.Disabled;
                return;
            }

            Status = StrategyStatus.Disabling;
            CancelAllOrders();
        }

        /// <summary>
        /// Builds the opposite-side order. For example, a buy fill at level -2 with ProfitTarget 4
        /// gives a sell order 4 ticks above the buy price for the filled quantity, tagged with
        /// offset -2.
        /// </summary>
        private void MakeOffsetOrder(BookOrder bookOrder, uint fillQty)
        {
            // Profit is paid when the offset is filled.
            // To offset means to take a position in the opposite direction
            int offsetTicks = bookOrder.Side == Side.Buy ? ProfitTarget : -ProfitTarget;
            Side offsetSide = bookOrder.Side == Side.Buy ? Side.Sell : Side.Buy;
            Price price = Instruments.Primary.GetPrice(
                bookOrder.Price,
                offsetTicks);
            BookOrder order = new BookOrder(this, bookOrder.Offset, BookOrderType.Offset, offsetSide, price, fillQty);
            // While disabling, the offset order is built but never tracked or submitted, so no new
            // exposure is added during teardown.
            if (Status == StrategyStatus.Disabling)
                return;
            _logger.DebugFormat("Offsetting fill ({0}) on {1}", fillQty, bookOrder);
            _offsetOrders.Add(order);
            order.SubmitOrder();
        }

        /// <summary>
        /// An offset fill takes one of three paths. Without OffsetOnce, it is offset again. With
        /// NoInit, it is dropped. Otherwise its quantity returns to the ladder level it came from.
        /// </summary>
        private void HandleOffsetOrderFill(BookOrder bookOrder, uint fillQuantity)
        {
            if (!OffsetOnce)
            {
                _logger.DebugFormat("Offsetting fill ({0}) on {1}", fillQuantity, bookOrder);
                // Offset every offset order that fills
                MakeOffsetOrder(bookOrder, fillQuantity);
                return;
            }
            if(NoInit)
                return;

            String prefix = String.Format("Handling offset once for fill ({0}) on {1}", fillQuantity, bookOrder);

            // Offset once
            BookOrder matchingRegularOrder = _regularOrders[bookOrder.Offset];
            // Found: the ladder order grows by the fill quantity, or is resubmitted if it has no
            // live order left.
            if (matchingRegularOrder != null)
            {
                _logger.DebugFormat("{0}: Revising {1}", prefix, matchingRegularOrder);
                matchingRegularOrder.DealWithOffsetOnceFill(fillQuantity);
            }
            else
            {
                _logger.DebugFormat("{0}: Reinitializing", prefix);
            	ReinitializeOrder(bookOrder);
			}
        }
        /// <summary>
        /// Reprices the configured sides with UpdateSide. The argument is not read, and the result
        /// is true.
        /// </summary>
        private bool ReinitializeOrder(BookOrder bookOrder)
        {
            if (Sides == Side.Buy || Sides == Side.None)
                // Doesn't hurt to overstep our bounds and heal that side too
                UpdateSide(Side.Buy);
            if (Sides == Side.Sell || Sides == Side.None)
                UpdateSide(Side.Sell);

        	return true;
        }
        
        /// <summary>
        /// Places OrderCount orders outward from the midpoint, one Interval apart. With Midpoint
        /// 100, Interval 2 and OrderCount 3, buys go at 98, 96 and 94 with offsets -1, -2 and -3,
        /// and sells go at 102, 104 and 106 with offsets 1, 2 and 3.
        /// </summary>
        void MakeInitialOrdersSide(Side side)
        {
            int interval = side == Side.Buy ? -Interval : Interval;
            int offsetSign = side == Side.Buy ? -1 : 1;
            int offset = 0;
            Price price = Midpoint;
            if (!price.IsValid)
            {
                // Disable moves the status away from Enabling, which is how MakeInitialOrders
                // knows to skip the sell side.
                Disable("Midpoint was an invalid price");
                return;
            }
            for (int i = 0; i < OrderCount; ++i)
            {
                offset += offsetSign;
                price += interval;
                if (!price.IsValid)
                {
                    Disable("Price {0} levels {1} midpoint was an invalid",
                        Math.Abs(offset), offset > 0 ? "above" : "below");
                    return;
                }
                BookOrder order = new BookOrder(this, offset, BookOrderType.Regular, side, price, LotSize);
                // SubmitOrder has already disabled the strategy on failure. The failed order is
                // never stored, so later levels are not attempted.
                if (!order.SubmitOrder())
                    // order submission failed, don't bother continuing
                    return;
                // Orders are stored only after a successful submit, so the table holds only orders
                // that reached the instrument.
                _regularOrders.Add(offset, order);
            }
        }
        void MakeInitialOrders()
        {
            if (Sides == Side.Buy || Sides == Side.None)
                MakeInitialOrdersSide(Side.Buy);

            if (Status != StrategyStatus.Enabling)
                // something stopped earlier in buy order generation
                return;

            if (Sides == Side.Sell || Sides == Side.None)
                MakeInitialOrdersSide(Side.Sell);
        }

        /// <summary>
        /// Each live order is pulled unless it is neither working nor has a request in flight.
        /// PullOrder records a pending cancel when the cancel cannot be sent right away.
        /// </summary>
        void CancelAllOrders()
        {
            foreach (BookOrder bookOrder in AllOrders)
            {
                if (bookOrder.Status != SimpleOrderStatus.WorkingOrCancelled 
                    && bookOrder.IsPending != true)
                    // there's no cancel request or working order to cancel
                    continue;
                bookOrder.PullOrder();
            }
        }

        /// <summary>
        /// Rounds away from zero, so a lot size of 2.5 becomes 3. Interval has a floor of 1, so a
        /// formula giving 0.4 rounds to 0 and is then raised to 1. Delegates that are null leave
        /// their values untouched.
        /// </summary>
        void UpdateFormulaValues()
        {
            if (_midpointFunction != null)
                Midpoint = Instruments.Primary.GetPrice(PriceDecimal.Custom(_midpointFunction()));

            if (_lotSizeFunction != null)
                LotSize = (uint)Math.Round(_lotSizeFunction(), MidpointRounding.AwayFromZero);

            if (_intervalFunction != null)
                Interval = Math.Max(1/*enforce the min interval*/, (int)Math.Round(_intervalFunction(), MidpointRounding.AwayFromZero));

            if (_profitTargetFunction != null)
                ProfitTarget = (int)Math.Round(_profitTargetFunction(), MidpointRounding.AwayFromZero);
        }

        protected override void Instruments_InstrumentUpdated(object sender, InstrumentEventArgs e)
        {
            this.PostOrExecute(() =>
            {
                // the values can't update from incoming quotes when transitioning between
                // disabled and enabled, so don't accept new values until the target state
                // is reached and the state machine can remain simple and stupid
                if (Status == StrategyStatus.Enabling
                    || Status == StrategyStatus.Disabling)
                    return;

                if (_regularOrders.Any(x => x.Value.IsOrderStale))
                    // ignore quotes if a leg is currently stale
                    return;

                // Takes a snapshot so the ladder is moved only when a value that shapes it has
                // changed.
                Price origMidpoint = _midpoint;
                uint origLotSize = _lotSize;
                int origInterval = _interval;

                // Values and UI prices refresh even when frozen or not enabled, so the display
                // keeps tracking the formulas.
                UpdateFormulaValues();
                UpdateUIOrders();

                if (Frozen || Status != StrategyStatus.Enabled)
                    return;

                // ProfitTarget is not compared, because it only affects offset orders placed
                // later.
                if (origMidpoint.Equals(_midpoint) && origLotSize == _lotSize && origInterval == _interval)
                    return;

                Side thisSide = Sides;
                if (thisSide == Side.Buy || thisSide == Side.None)
                    UpdateSide(Side.Buy);
                if (thisSide == Side.Sell || thisSide == Side.None)
                    UpdateSide(Side.Sell);
            });
        }

        /// <summary>
        /// Reached from an order's stale flag through PostOrExecute. Only recovery mode reacts:
        /// once every ladder and offset order is fresh again, the strategy disables itself.
        /// </summary>
        void IsStaleChanged()
        {
            this.PostOrExecute(() =>
            {
                // once all legs are fresh again the strategy is shut down
                if (Status != StrategyStatus.RecoveryMode)
                    return;
                bool allOrdersFresh =
                    (_regularOrders.Select(x => x.Value).Concat(_offsetOrders)).All(x => !x.IsOrderStale);
                if (allOrdersFresh)
                {
                    Disable("Instrument disconnected and reconnected");
                }
            });
        }

        /// <summary>
        /// Forces the parser's variables to refresh before re-evaluating, so the formulas see
        /// current inputs.
        /// </summary>
        public override void ForceVariableUpdates()
        {
            this.PostOrExecute(() => 
            {
                if (GKParser.Variables != null)
                    GKParser.Variables.ForceUpdate();
                UpdateFormulaValues();
            });
        }

        /// <summary>
        /// Theo quantities use the truncated lot size, and a side that is not traded shows null.
        /// While enabled or disabling, the theo prices are the best live bid and ask. Otherwise
        /// they are the first projected levels: with Midpoint 100 and Interval 2, the bid is 2
        /// ticks below and the ask 2 ticks above.
        /// </summary>
        public override void UpdateUIOrders()
        {
            this.PostOrExecute(() =>
            {
                if (_lotSizeFunction != null)
                {
                    var currentLotSize = (uint)_lotSizeFunction();
                    if (Sides == Side.Sell || Sides == Side.None)
                        TheoAskQuantity = currentLotSize;
                    else
                        TheoAskQuantity = null;

                    if (Sides == Side.Buy || Sides == Side.None)
                        TheoBidQuantity = currentLotSize;
                    else
                        TheoBidQuantity = null;
                }

                if (Status == StrategyStatus.Enabled || Status == StrategyStatus.Disabling)
                {
                    if (Sides == Side.Buy || Sides == Side.None)
                    {
                        if (Bid0 != null)
                            TheoBid = Bid0.Price;
                    }
                    if (Sides == Side.Sell || Sides == Side.None)
                    {
                        if (Ask0 != null)
                            TheoAsk = Ask0.Price;
                    }
                }
                else if (Instruments != null)
                {
                    TheoBid = Sides == Side.Buy || Sides == Side.None
                                  ? Instruments.Primary.GetPrice(Midpoint, -Interval)
                                  : Price.Empty;
                    TheoAsk = Sides == Side.Sell || Sides == Side.None
                                  ? Instruments.Primary.GetPrice(Midpoint, Interval)
                                  : Price.Empty;
                }
            });
        }

        /// <summary>
        /// Realigns one side of the ladder with the current midpoint, interval and sizes, using as
        /// few replaces as it can. It expects every level from 1 to OrderCount to be in
        /// _regularOrders. Pass one finds the target prices, pass two swaps live orders that
        /// already rest at another level's target, pass three replaces what is left, and pass four
        /// restores each level's size.
        /// </summary>
        private void UpdateSide(Side side)
        {
            // let's decouple the goofy side-dependent infrastructure from the logic
            int interval = side == Side.Buy ? -Interval : Interval;
            int offsetSign = side == Side.Buy ? -1 : 1;

            // idenify orders that aren't moving at all
            HashSet<BookOrder> ordersStayingPut = null;
            // orders that need to move, keyed by their current price
            var ordersNeedingNewHomes = new EditableLookup<Price, BookOrder>();
            // Each level's quantity is recorded before any swap, because SwapWith also swaps
            // quantities.
            var levels = new LevelItem[OrderCount];
            Price _currentMdpt = Midpoint;
            for (int i = 1; i <= OrderCount; ++i)
            {
                BookOrder order = _regularOrders[offsetSign*i];
                Price newPrice = _currentMdpt + i*interval;
                levels[i - 1] = new LevelItem(order, newPrice, order.Quantity);
                var currentPrice = order.Price;
                // An order with no live order, for example one fully filled and unhooked, stays
                // put and is never replaced here.
                if (newPrice == currentPrice || !order.IsWithOrder)
                {
                    if (ordersStayingPut == null)
                        ordersStayingPut = new HashSet<BookOrder>();
                    ordersStayingPut.Add(order);
                }
                else
                    ordersNeedingNewHomes.Add(currentPrice, order);
            }

            // pair up the ones that need homes with their intended destinations
            HashSet<BookOrder> ordersNeedingReplace = new HashSet<BookOrder>();
            // Example for the sell side when the midpoint rises by one interval: levels at 102,
            // 104 and 106 target 104, 106 and 108. Level 1 swaps with the order at 104, then level
            // 2 swaps with the order at 106. Only level 3, now holding the order from 102, needs a
            // replace, to 108.
            for (int i = 1; i <= OrderCount; ++i)
            {
                var levelItem = levels[i - 1];
                BookOrder order = levelItem.RegularOrder;
                if (ordersStayingPut != null && ordersStayingPut.Contains(order))
                    continue;
                Price newPrice = levelItem.NewPrice;
                var poorLonelyOrders = ordersNeedingNewHomes[newPrice];
                // No moving order rests at this target, so this level needs a real replace.
                if (poorLonelyOrders.Count == 0)
                {
                    ordersNeedingReplace.Add(order);
                    continue;
                }
                BookOrder match = null;
                foreach (var potentialMatch in poorLonelyOrders)
                    if (potentialMatch.Quantity == order.Quantity)
                    {
                        match = potentialMatch;
                        break;
                    }
                // No candidate has the same size, so the first one is taken; pass four corrects
                // the quantity afterwards.
                if (match == null)
                    match = poorLonelyOrders[0];
                {
                    // prepare for swapping!
                    var orgPrice = order.Price;
                    order.SwapWith(match);
                    ordersNeedingNewHomes.Remove(newPrice, match);
                    ordersNeedingNewHomes.Remove(orgPrice, order);
                    // Both orders are recorded again under their current prices so that a later
                    // level whose target is one of those prices can still find a candidate.
                    ordersNeedingNewHomes.Add(newPrice, order);
                    ordersNeedingNewHomes.Add(orgPrice, match);
                }
            }

            // replace those orders we know only need a new home or total amnesia
            for (int i = 1; i <= OrderCount; ++i)
            {
                var levelItem = levels[i - 1];
                var order = levelItem.RegularOrder;
                if (!ordersNeedingReplace.Contains(order))
                    continue;
                {
                    // Each level is replaced at its target price with the quantity it had before
                    // any swaps. The first failure disables the strategy and stops the pass.
                    var failure = order.UpdateOrder(levelItem.NewPrice, levelItem.OldQuantity);
                    if (failure == null)
                        continue;
                    // we just lost our orders
                    Disable(failure);
                    return;
                }
            }
            // every order, at least, may need a new size
            for (int i = 1; i <= OrderCount; ++i)
            {
                var levelItem = levels[i - 1];
                var order = levelItem.RegularOrder;
                var orderQuantity = levelItem.OldQuantity;
                // Swaps can leave a level holding another level's size. For example, if level 2
                // had grown to 5 and level 1 had 2, after a swap this pass sets level 1 back to 2
                // and level 2 back to 5.
                if (orderQuantity == order.Quantity)
                    continue;
                {
                    var failure = order.UpdateOrder(orderQuantity);
                    if (failure == null)
                        continue;
                    Disable(failure);
                    return;
                }
            }
        }

        /// <summary>
        /// Ladder orders with a live order, split by side. OnAvailabilityChanged counts them before
        /// entering recovery mode.
        /// </summary>
        IEnumerable<BookOrder> Bids
        {
            get
            {
                if (_regularOrders == null)
                    return null;
                return
                    _regularOrders.Values.Where(x => x.IsWithOrder && x.Side == Side.Buy);
            }
        }
        IEnumerable<BookOrder> Asks
        {
            get
            {
                if (_regularOrders == null)
                    return null;
                return
                    _regularOrders.Values.Where(x => x.IsWithOrder && x.Side == Side.Sell);
            }
        }
        /// <summary>
        /// Includes both ladder and offset orders, but only those still holding a live order.
        /// DoDisable waits for this to be empty.
        /// </summary>
        IEnumerable<BookOrder> AllOrders
        {
            get
            {
                if (_regularOrders == null)
                    return null;
                return
                    _regularOrders.Values.Concat(_offsetOrders).Where(x => x.IsWithOrder);
            }
        }
        IEnumerable<BookOrder> AllBids
        {
            get
            {
                if (AllOrders == null)
                    return null;
                return AllOrders.Where(x => x.Side == Side.Buy);
            }
        }
        IEnumerable<BookOrder> AllAsks
        {
            get
            {
                if (AllOrders == null)
                    return null;
                return AllOrders.Where(x => x.Side == Side.Sell);
            }
        }

        /// <summary>
        /// The first standing bid order in the book by price
        /// </summary>
        public BookOrder Bid0
        {
            get
            {
                if (AllBids == null)
                    return null;
                // Ordered by decimal price from high to low, so the first entry is the highest
                // live bid. The result is null when there is none.
                return AllBids.OrderByDescending(x => x.Price, new PriceComparer(PriceDisplayMode.Decimal)).FirstOrDefault();
            }
        }
        /// <summary>
        /// The first standing ask order in the book by price
        /// </summary>
        public BookOrder Ask0
        {
            get
            {
                if (AllAsks == null)
                    return null;
                // Ordered from low to high, so the first entry is the lowest live ask.
                return AllAsks.OrderBy(x => x.Price, new PriceComparer(PriceDisplayMode.Decimal)).FirstOrDefault();
            }
        }

        /// <summary>
        /// Assigning each formula to itself runs its setter again, which re-parses it with the
        /// current parser and re-evaluates it. A null formula clears its value instead.
        /// </summary>
        public override void InvalidateFormulas()
        {
            MidpointFormula = MidpointFormula;
            LotSizeFormula = LotSizeFormula;
            IntervalFormula = IntervalFormula;
            ProfitTargetFormula = ProfitTargetFormula;
        }

        protected override void OnAvailabilityChanged(Boolean? availability)
        {
            // Both false and null count as lost availability. A disabled strategy ignores them; a
            // running one records its state and switches to RecoveryMode, which IsStaleChanged
            // later turns into a disable.
            if (availability != true)
            {
                if (Status == StrategyStatus.Disabled)
                    // ignore disconnects when not running
                    return;

                this.PostOrExecute(() =>
                {
                    // get our count of live orders
                    _prevStatus = Status;
                    _prevLiveOrderCount = Bids.Count() + Asks.Count();
                    // enter recovery mode
                    Status = StrategyStatus.RecoveryMode;
                });
            }
        }
        /// <summary>
        /// Cancels every live order and marks the strategy Disabled at once, without waiting for
        /// cancel confirmations as DoDisable does.
        /// </summary>
        private void ForceDisable()
        {
            this.PostOrExecute(() =>
            {
                CancelAllOrders();
                Status = StrategyStatus.Disabled;
            });
        }

        /// <summary>
        /// True when every formula is plain arithmetic on numbers, meaning no formula can depend on
        /// variables.
        /// </summary>
        bool IsStaticStrategy()
        {
            return IsDigitsOnly(MidpointFormula) && IsDigitsOnly(LotSizeFormula) && IsDigitsOnly(IntervalFormula) &&
                   IsDigitsOnly(ProfitTargetFormula);
        }
        /// <summary>
        /// Accepts digits, the characters + - . * /, and any whitespace. For example, "2*3.5" gives
        /// true and "Bid+1" gives false; an empty string gives true.
        /// </summary>
        Boolean IsDigitsOnly(String str)
        {
            foreach (char c in str)
            {
                if (c == ' '
                    || c == '+'
                    || c == '-'
                    || c == '.'
                    || c == '*'
                    || c == '/'
                    || c >= '0' && c <= '9'
                    || c == '\n'
                    || c == '\r'
                    || c == '\t'
                    || c == '\f'
                    || c == '\v')
                { }
                else
                    if (!char.IsWhiteSpace(c))
                        return false;
            }
            return true;
        }

        // remember order hooks for handling acknowledgement, fills, etc.
        public class BookOrder
        {
            /// <summary>
            /// Holds the live order and its hooks. SwapWith exchanges it between two BookOrders, so
            /// a working order can change ladder level without being replaced.
            /// </summary>
            BookOrderPortableData _data;

            /// <summary>
            /// Strategy that made this order
            /// </summary>
            public BookStacker Owner { get; private set; }
            /// <summary>
            /// Tick offset from the midpoint
            /// </summary>
            public int Offset { get; private set; }
            /// <summary>
            /// Type of the order
            /// </summary>
            public BookOrderType Type { get; private set; }
            /// <summary>
            /// Order side
            /// </summary>
            public Side Side { get; private set; }
            /// <summary>
            /// Order price
            /// </summary>
            public Price Price { get; private set; }
            /// <summary>
            /// Order quantity
            /// </summary>
            public uint Quantity { get; private set; }

            /// <summary>
            /// False when there is no live order, so unhooked orders never block quote handling or
            /// recovery.
            /// </summary>
            public bool IsOrderStale
            {
                get { return IsWithOrder && _data.Order.IsStale; }
            }
            /// <summary>
            /// False before SubmitOrder and after UnhookOrder. The AllOrders, Bids and Asks views
            /// use it to skip finished orders.
            /// </summary>
            public bool IsWithOrder
            {
                get { return _data.Order != null; }
            }

            public TimeInForce? TimeInForce
            {
                get
                {
                    if (!IsWithOrder)
                        return null;
                    return _data.Order.TimeInForce;
                }
            }
            /// <summary>
            /// Status is null when there is no live order; the callers' comparisons then treat the
            /// order as not working.
            /// </summary>
            public SimpleOrderStatus? Status
            {
                get
                {
                    if (!IsWithOrder)
                        return null;
                    return _data.Order.SimpleStatus;
                }
            }
            /// <summary>
            /// Null when there is no live order. Callers compare with == true and != true, so null
            /// counts as not pending.
            /// </summary>
            public bool? IsPending
            {
                get
                {
                    if (!IsWithOrder)
                        return null;
                    return _data.Order.IsPending;
                }
            }

            /// <summary>
            /// Only local state is set here; no order reaches the instrument until SubmitOrder.
            /// </summary>
            public BookOrder(BookStacker owner, int offset, BookOrderType type, Side side, Price price, uint quantity)
            {
                Owner = owner;
                Offset = offset;
                Type = type;
                Side = side;
                Price = price;
                Quantity = quantity;
                _data = new BookOrderPortableData(this);
            }

            public void DealWithOffsetOnceFill(uint fillQty)
            {
                _data.DealWithOffsetOnceFill(fillQty);
            }

            public bool SubmitOrder()
            {
                return _data.SubmitOrder();
            }

            public bool PullOrder()
            {
                return _data.PullOrder();
            }

            /// <summary>
            /// Local price and quantity change only when the data layer returns null. Null also
            /// comes back when a request is already in flight and the replace is queued as a
            /// pending action, so the fields can run ahead of the live order.
            /// </summary>
            public String UpdateOrder(Price price, uint quantity)
            {
                String success = _data.UpdateOrder(quantity, price);
                if (success != null)
                {
                    return success;
                }
                Quantity = quantity;
                Price = price;
                return null;
            }

            /// <summary>
            /// Keeps the current price and changes only the size.
            /// </summary>
            public String UpdateOrder(uint quantity)
            {
                return UpdateOrder(Price, quantity);
            }

            public override string ToString()
            {
                return String.Format("{0} {1} order with an offset of {2}", Side, Type, Offset);
            }

            /// <summary>
            /// Each data object is pointed at its new BookOrder, so later events from the live
            /// order reach the level that now holds it. Price and quantity swap as well, so each
            /// BookOrder describes the order it now holds, while Offset, Type and Side stay with
            /// the level.
            /// </summary>
            public void SwapWith(BookOrder other)
            {
                if (other == null)
                    throw new ArgumentNullException("other");
                var swapOrderData = other._data;
                _data.SetOwner(other);
                swapOrderData.SetOwner(this);
                other._data = _data;
                _data = swapOrderData;
                var otherQty = other.Quantity;
                other.Quantity = Quantity;
                Quantity = otherQty;
                var otherPrice = other.Price;
                other.Price = Price;
                Price = otherPrice;
            }


            /// <summary>
            /// Runs through BeginInvoke from the data layer. Fill and acknowledge statuses retry
            /// any queued request and may complete enabling; terminal statuses unhook the order and
            /// tear the strategy down.
            /// </summary>
            void OrderStatusUpdated(Order eOrder, OrderStatus newStatus)
            {
                Owner._logger.InfoFormat(BRINENOR.CALRAREN.Properties.Resources.Status_changed_to_0_for_order_1, newStatus, eOrder);
                switch (newStatus)
                {
                    // An acknowledged order goes the same way: pulled while disabling, and the
                    // last one of the ladder to work completes the entry.
                    case OrderStatus.Acknowledged:
                    case OrderStatus.Filled:
                    case OrderStatus.IndividualFill:
                        // If we are disabling pull any order we are filling
                        if (Owner.Status == StrategyStatus.Disabling)
                        {
                            _data.PullOrder();
                            Owner.DoDisable();
                            break;
                        }
                        // if a replace request is followed by a fill the request will never
                        // succeed
                        PendingAction pendingAction = _data.PendingAction;
                        // A request was queued while another was in flight. It is retried only
                        // when the order has not changed since the request was made.
                        if (pendingAction != null)
                        {
                            if (pendingAction.ActionRequestTime < eOrder.ChangeTime)
                                // if the order wasn't terminated after the request was issued
                                // we have nothing to worry about
                                break;

                            switch (pendingAction.Action)
                            {
                                case OrderAction.NewOrReplace:
                                    // The pending request is cleared only when the retry is
                                    // accepted, so a refused retry stays queued.
                                    if (eOrder.Replace(pendingAction.Quantity, pendingAction.Price))
                                        _data.PendingAction = null;
                                    break;

                                case OrderAction.Cancel:
                                    // pull won't try to cancel order if the fill goes through, clear the action
                                    // regardless because we don't want any replace request attached
                                    if (PullOrder())
                                        _data.PendingAction = null;
                                    break;
                            }
                        }

                        // if we were enabling we need to see if this was our last partial of an
                        // immediate entry that also completed entry
                        int maxOrders = Owner.Sides == Side.None ? Owner.OrderCount * 2 : Owner.OrderCount;
                        // The full ladder is OrderCount orders per traded side. With OrderCount 3
                        // and both sides, the strategy becomes Enabled once 6 ladder orders are
                        // working.
                        if (Owner.Status == StrategyStatus.Enabling
                            && Owner.WorkingRegularOrders.Count() == maxOrders)
                        {
                            Owner.Status = StrategyStatus.Enabled;
                        }
                        break;

                    // Unexpected end states disable the strategy. During Disabling they instead
                    // rerun DoDisable, which finishes once no live orders remain.
                    case OrderStatus.IndividualCancel:
                    case OrderStatus.Cancelled:
                    case OrderStatus.PartialFilled:
                    case OrderStatus.Rejected:
                        // fill was last for GTC, or IOC expired unfilled
                        _data.UnhookOrder(eOrder);

                        // tear the strategy down if we wasn't expecting this
                        if (Owner.Status != StrategyStatus.Disabling)
                            Owner.Disable("Order status became {0}", newStatus);
                        else
                            Owner.DoDisable();
                        break;
                }
            }

            /// <summary>
            /// A partial fill leaves the order hooked unless the strategy is disabling, in which
            /// case the remainder is pulled. A complete fill unhooks it. Either way the filled
            /// quantity is offset or handed back to the ladder.
            /// </summary>
            void OrderFilled(OrderFilledEventArgs e)
            {
                Order eOrder = e.Order;
                FillData fillData = e.FillData;
                Owner._logger.InfoFormat("Filled {0} @ {1} for {2} order {3}"
                                  , fillData.Quantity, fillData.Price, fillData.Side, eOrder);

                // A WorkingQuantity of 0 means nothing is left resting, so the order is unhooked
                // and IsWithOrder becomes false.
                bool hasRemainingQty = eOrder.WorkingQuantity != 0;
                if (hasRemainingQty)
                {
                    // if we're disabling, pull the rest of the order and try disabling again
                    if (Owner.Status == StrategyStatus.Disabling)
                    {
                        _data.PullOrder();
                        Owner.DoDisable();
                        return;
                    }
                }
                else
                {
                    _data.UnhookOrder(eOrder);
                }

                if (Type == BookOrderType.Regular)
                    Owner.MakeOffsetOrder(this, fillData.Quantity);
                else
                    Owner.HandleOffsetOrderFill(this, fillData.Quantity);

                // Setting Frozen here stops later instrument updates from moving the ladder.
                if (Owner.Freeze)
                    Owner.Frozen = true;
            }

            /// <summary>
            /// Any rejected action, such as a replace or cancel, disables the whole strategy.
            /// </summary>
            void OrderActionRejected(OrderActionRejectedEventArgs e)
            {
                Owner.Disable("Order {0} rejected: {1}", e.OrderAction, e.Message);
            }

            void IsStaleChanged()
            {
                Owner.IsStaleChanged();
            }

            /// <summary>
            /// Owns one live order, its event subscriptions and any queued request. SetOwner lets
            /// SwapWith move it between BookOrders without touching the subscriptions.
            /// </summary>
            private class BookOrderPortableData
            {
                private BookStacker _strategy;
                private BookOrder _owner;

                /// <summary>
                /// A cancel or replace that could not be sent, kept so OrderStatusUpdated can retry
                /// it after the next fill or acknowledge.
                /// </summary>
                public PendingAction PendingAction { get; set; }
                public Order Order
                {
                    get { return _order; }
                }
                private Order _order;

                public BookOrderPortableData(BookOrder owner)
                {
                    SetOwner(owner);
                }

                /// <summary>
                /// The strategy is taken from the new owner, so both references stay consistent
                /// after a swap.
                /// </summary>
                public void SetOwner(BookOrder owner)
                {
                    _owner = owner;
                    _strategy = _owner.Owner;
                }
                /// <summary>
                /// Each data object submits at most once; a second call throws. Handlers are
                /// attached before NewOrder, so no early event is missed. On failure the strategy
                /// is disabled and false is returned.
                /// </summary>
                public bool SubmitOrder()
                {
                    if (_order != null)
                        throw new InvalidOperationException("I'm already here, ya dingus!");

                    _order = new Order(_strategy.Instruments.Primary, _strategy.DefaultAccount, _owner.Side,
                        _strategy.OrderType, _owner.Quantity, OrderSource.Strategy,
                        _strategy.Name, _owner.Price);
                    _order.IsStaleChanged += IsStaleChanged;
                    _order.StatusUpdated += StatusUpdated;
                    _order.Filled += Filled;
                    _order.ActionRejected += ActionRejected;

                    if (!_order.Instrument.NewOrder(_order))
                    {
                        _strategy.Disable("Could not place order {0}", _order);
                        return false;
                    }

                    _strategy._logger.InfoFormat("Placed order {0}", _order);
                    return true;
                }

                // order event handlers

                public bool PullOrder()
                {
                    // Statuses at or past CancelPending are treated as already done. This relies
                    // on the enum order of SimpleOrderStatus.
                    if (_owner.Status >= SimpleOrderStatus.CancelPending)
                        /* OrderStatus.Cancelled
                     * OrderStatus.IndividualCancel
                     * OrderStatus.Filled
                     * OrderStatus.IndividualFill
                     * OrderStatus.Rejected
                     * already handled it
                     */
                        return true;

                    // When a request is in flight or the cancel is refused, a pending cancel is
                    // queued and false is returned. An error is logged only for a refusal.
                    if (_owner.IsPending == true || !_order.Cancel())
                    {
                        PendingAction = new PendingAction(OrderAction.Cancel, _owner.Price,
                            _owner.Quantity, DateTime.Now);
                        if (_owner.IsPending != true)
                            // log a message only if the request failed for reasons other
                            // than a request already being inflight
                            _strategy._logger.ErrorFormat("Cancel request failed for order {0}", _order);
                        return false;
                    }
                    
                    _strategy._logger.InfoFormat("Canceling order {0}", _order);
                    return true;
                }

                public String UpdateOrder(uint quantity, Price price)
                {
                    // An order that is ending cannot be replaced, so the caller gets an error
                    // string and disables the strategy.
                    if (_owner.Status >= SimpleOrderStatus.CancelPending)
                        /* OrderStatus.Cancelled
                     * OrderStatus.IndividualCancel
                     * OrderStatus.Filled
                     * OrderStatus.IndividualFill
                     * OrderStatus.Rejected
                     * already handled it
                     */
                        return "Order not working";

                    // A replace is queued as pending when a request is in flight, when there is no
                    // order, or when the replace is refused. Only the last two cases return an
                    // error.
                    if (_owner.IsPending == true || _order == null || !_order.Replace(quantity, price))
                    {
                        PendingAction = new PendingAction(OrderAction.NewOrReplace, price, quantity, DateTime.Now);
                        if (_owner.IsPending != true)
                            // log a message only if the request failed for reasons other
                            // than a request already being inflight
                            return String.Format("Replace request failed for order {0}", _order);
                    }
                    else
                        _strategy._logger.InfoFormat("Replacing order {0}", _order);

                    return null;
                }

                /// <summary>
                /// With a live order, the size grows by the fill at the same limit price: a base of
                /// 2 with a fill of 1 becomes 3. Without one, the level is resubmitted for just the
                /// fill quantity at its last price.
                /// </summary>
                public void DealWithOffsetOnceFill(uint fillQty)
                {
                    if (Order != null)
                    {
                        _owner.Quantity += fillQty;
                        String issues = UpdateOrder(Order.BaseQuantity + fillQty, Order.LimitPrice);
                        if (issues != null)
                            _strategy.Disable(issues);
                    }
                    else
                    {
                        _owner.Quantity = fillQty;
                        SubmitOrder();
                    }
                }

                /// <summary>
                /// Events from an order this data no longer holds are ignored. Otherwise all four
                /// handlers are detached, and the pending request and the order are cleared.
                /// </summary>
                public void UnhookOrder(Order order)
                {
                    if (order != _order)
                        return;

                    _strategy._logger.DebugFormat("Unhooking order {0}", _order);
                    _order.IsStaleChanged -= IsStaleChanged;
                    _order.StatusUpdated -= StatusUpdated;
                    _order.Filled -= Filled;
                    _order.ActionRejected -= ActionRejected;
                    PendingAction = null;
                    _order = null;
                }

                /// <summary>
                /// The status is read when the event fires and passed with the order to
                /// OrderStatusUpdated through BeginInvoke.
                /// </summary>
                void StatusUpdated(object sender, OrderEventArgs e)
                {
                    _strategy.BeginInvoke(
                        new Action<Order, OrderStatus>((eOrder, newStatus) => _owner.OrderStatusUpdated(eOrder, newStatus)),
                        e.Order, e.Order.Status);
                }

                void Filled(object sender, OrderFilledEventArgs e)
                {
                    _strategy.BeginInvoke(new Action<OrderFilledEventArgs>(e1 => _owner.OrderFilled(e1)), e);
                }

                void ActionRejected(object sender, OrderActionRejectedEventArgs e)
                {
                    _strategy.BeginInvoke(new Action<OrderActionRejectedEventArgs>(e1 => _owner.OrderActionRejected(e1)), e);
                }

                /// <summary>
                /// Stale changes go through PostOrExecute rather than BeginInvoke, and reach the
                /// strategy's recovery check.
                /// </summary>
                void IsStaleChanged(object sender, EventArgs e)
                {
                    _strategy.PostOrExecute(() => _owner.IsStaleChanged());
                }
            }
        }
        /// <summary>
        /// Snapshot of one ladder level for UpdateSide: the BookOrder at that level, its target
        /// price and the quantity it had before any swaps.
        /// </summary>
        private struct LevelItem
        {
            private readonly BookOrder _regularOrder;
            private readonly Price _newPrice;
            private readonly uint _oldQuantity;

            public LevelItem(BookOrder regularOrder, Price newPrice, uint oldQuantity)
            {
                _regularOrder = regularOrder;
                _newPrice = newPrice;
                _oldQuantity = oldQuantity;
            }

            public BookOrder RegularOrder
            {
                get { return _regularOrder; }
            }

            public Price NewPrice
            {
                get { return _newPrice; }
            }

            public uint OldQuantity
            {
                get { return _oldQuantity; }
            }
        }

        /// <summary>
        /// Regular orders form the ladder; Offset orders answer fills on them.
        /// </summary>
        public enum BookOrderType
        {
            Regular = 1,
            Offset = 2
        }
    }
}
