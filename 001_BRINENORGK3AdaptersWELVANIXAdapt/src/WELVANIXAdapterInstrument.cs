/*
 * Wraps one exchange market so that a gateway instrument can show its prices and send orders
 * through it. One constructor passes a three-part identifier to the adapter's subscriber. The
 * other is given a market and assigns it at once. Assigning Market hooks the market's events,
 * subscribes depth, fills the instrument's static fields and links an option to its underlying
 * future through tables shared on the adapter, then pushes a first snapshot. Market events are
 * handed to the adapter thread with PostOrExecute, and order requests run through SendOrExecute
 * after ThrottleRequest has been checked. The price helpers convert between strings, decimals and
 * ticks through the market, returning Price.Empty when there is no market or a conversion
 * overflows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using T4;
using T4.API;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Security;
using System.Threading;
using Order = BRINENOR.CALRAREN.Order;
using Price = BRINENOR.CALRAREN.Price;
using Market = T4.API.Market;
using Account = T4.API.Account;
using OrderStatus = T4.OrderStatus;
using OrderType = BRINENOR.CALRAREN.Enumeration.OrderType;
using Properties = BRINENOR.CALRAREN.Properties;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    /// <summary>
    /// Wraps one exchange market for one gateway instrument. It turns the market's depth,
    /// trade-volume and subscription-check events into instrument fields, and sends order requests
    /// through the WELVANIX adapter.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    sealed class WELVANIXAdapterInstrument : AdapterInstrumentBase<WELVANIXAdapterInstrument>
    {
        /// <summary>
        /// True means only the best level is requested. It starts true (see _bestOnly) and is
        /// switched by EnableDepthUpdates and DisableDepthUpdates.
        /// </summary>
        public bool BestOnly { get { return this._bestOnly; } }

        /// <summary>
        /// An Inactive subscription frequency asks for no depth at all. Every other frequency uses
        /// the buffer setting held on the adapter, so SetSubscription(Inactive) followed by
        /// DepthSubscribe turns depth off for this market.
        /// </summary>
        public DepthBuffer DepthBuffer
        {
            get
            {
                switch (this._subscriptionFrequency)
                {
                    case SubscriptionFrequency.Inactive: return DepthBuffer.NoDepth;
                }
                return this._welvanix.DepthBuffer;
            }
        }

        /// <summary>
        /// One level while best-only is set, otherwise nine levels.
        /// </summary>
        public DepthLevels DepthLevels
        {
            get
            {
                return this._bestOnly ? DepthLevels.OneLevel : DepthLevels.NineLevel;
            }
        }

        /// <summary>
        /// Sends the current buffer and level choice to the market again. It does nothing until a
        /// market is attached, so calls made before then take effect only when the Market setter
        /// calls it.
        /// </summary>
        private void DepthSubscribe()
        {
            if (this._market != null) this._market.DepthSubscribe(this.DepthBuffer, this.DepthLevels);
        }

        public long DepthSequence { get; set; }

        /// <summary>
        /// Lookup path: the back-link on the gateway instrument is set before this.Instrument is
        /// read for its identifier.
        /// </summary>
        public WELVANIXAdapterInstrument(WELVANIX welvanix, IInstrumentAdapter instrument)
            : base(welvanix)
        {
            if (welvanix == null)
                throw new ArgumentNullException("welvanix");
            if (instrument == null)
                throw new ArgumentNullException("instrument");

            this._welvanix = welvanix;
            instrument.AdapterInstrument = this;

            var id = this.Instrument.Identifier;
            // Exactly three identifier facets are expected, used in order as contract, market and
            // details. Any other count reports NotFound at once and subscribes nothing.
            if (id.Count != 3)
            {
                this.OnNotFound();
                return;
            }

            var contractIdFacet = id[0];
            var marketIdFacet = id[1];
            var detailsFacet = id[2];

            // The subscriber receives this instance together with the three facet identifiers, so
            // the market is resolved outside this constructor.
            this._welvanix.InstrumentSubscriber.Subscribe(this, contractIdFacet.Identifier, marketIdFacet.Identifier,
                                                     detailsFacet.Identifier);
        }

        /// <summary>
        /// Direct path: the market is already known. The Market setter throws when InvokeRequired
        /// is true, so this constructor has to run on the adapter thread. The market is not
        /// attached if the adapter is not connected.
        /// </summary>
        public WELVANIXAdapterInstrument(WELVANIX welvanix, IInstrumentAdapter instrument, Market market)
            : base(welvanix)
        {
            if (welvanix == null)
                throw new ArgumentNullException("welvanix");
            if (welvanix.Info == null)
                throw new ArgumentNullException("welvanix.Info");
            if (market == null)
                throw new ArgumentNullException("market");

            this._welvanix = welvanix;

            instrument.AdapterInstrument = this;

            // All market wiring and static instrument fields are set up inside the Market setter.
            this.Market = market;
        }

        /// <summary>
        /// The frequency must be stored before DepthSubscribe runs, because the DepthBuffer
        /// property reads it.
        /// </summary>
        public override void SetSubscription(SubscriptionFrequency frequency)
        {
            this._subscriptionFrequency = frequency;

            this.DepthSubscribe();
        }

        /// <summary>
        /// Used by the option-linking code in the Market setter when the underlying future has
        /// already been attempted and is still not subscribed.
        /// </summary>
        public void OnUnderlyingNotFound()
        {
            ((IInstrumentGreek)this.Instrument).SignalUnderlyingNotFound();
        }

        public override bool CancelOrder(Order order)
        {
            // The lookup chain is instrument and host, then the gateway order book, then the
            // account, then the native order in this market's position. Any missing link logs an
            // error and returns false before a cancel is sent.
            return this._welvanix.SendOrExecute(() =>
            {
                var i = this.Instrument;
                var host = this._welvanix.Host;
                if (i == null || host == null)
                {
                    s_logger.DebugFormat("The instrument was not available when cancelling order: {0}", order);
                    return false;
                }

                if (!i.Orders.ContainsKey(order.OrderID))
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_order_1,
                                         Properties.Resources.Gatekeeper, order);
                    return false;
                }

                Account account = host.Accounts[order.Account.Identifier];
                if (account == null)
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_account_1,
                                         Properties.Resources.Gatekeeper, order.Account.Identifier);
                    return false;
                }

                // The account is subscribed before its positions are read for the native order.
                if (!account.Subscribed)
                    account.Subscribe();

                // The native order is found by NativeOrderID inside the account's position for
                // this instrument's market.
                var tOrder = account.Positions[this._market].Orders[order.NativeOrderID];
                if (tOrder == null)
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_order_1, Properties.Resources.Adapter,
                                         order);
                    return false;
                }

                var failed = false;
                Tuple<string, bool> error = null;
                // An order can be cancelled while it is working or still unsubmitted. The second
                // tuple item picks the log level below: false logs a warning (order not working)
                // and true logs an error (request still in flight, or Pull refused).
                if (!tOrder.IsWorking && tOrder.Status != OrderStatus.Unsubmitted)
                {
                    error = Tuple.Create(Properties.Resources.Order_not_working, false);
                    failed = true;
                }
                else if (tOrder.ResponsePending != ResponsePending.Idle)
                {
                    error = Tuple.Create(Properties.Resources.Cannot_modify_inflight_order, true);
                }
                else if (tOrder.Pull())
                {
                    // Pull only starts the cancel, so the order stays pending until the exchange
                    // answers.
                    order.IsPending = true;
                }
                else
                {
                    error = Tuple.Create(Properties.Resources.Unknown_reason, true);
                }

                if (error == null)
                {
                    s_logger.InfoFormat(Properties.Resources._0_request_invoked_for_order_1,
                                        Properties.Resources.Cancel, order);
                    return true;
                }

                if (error.Item2)
                {
                    s_logger.ErrorFormat(Properties.Resources._0_request_failed_1_for_order_2,
                                         Properties.Resources.Cancel, error.Item1, order);
                }
                else
                {
                    s_logger.WarnFormat(Properties.Resources._0_request_failed_1_for_order_2,
                                        Properties.Resources.Cancel, error.Item1, order);
                }
                return failed;
            });
        }

        protected override void Dispose(bool disposing)
        {
            // Clearing Market goes through its setter, so events are unhooked and depth
            // unsubscribed only when the setter's checks pass: adapter thread, connected, Writer
            // present and a changed value.
            if (disposing)
            {
                if (this.Instrument != null)
                    this._welvanix.Instruments.Remove(this.Instrument.Identifier);
                if (this._market != null)
                {
                    this.Market = null;
                }
            }

            // base.Dispose runs last, after this instrument has been removed from the adapter's
            // Instruments and its market has been cleared.
            base.Dispose(disposing);
        }

        public override Price GetPrice(string price)
        {
            // The string is parsed with double.TryParse using the current culture. The result is
            // kept only if the market's ValidatePrice accepts it, and the caller's string is kept
            // as the display text. A missing market, a parse failure, a rejected price or an
            // overflow all give Price.Empty.
            double p;
            if (this._market != null && double.TryParse(price, out p))
            {
                try
                {
                    if (this._market.ValidatePrice(p))
                        return Price.Create(Instrument, price, p);
                }
                catch (OverflowException)
                {
                }
            }
            return Price.Empty;
        }

        /// <summary>
        /// OnUpdate passes depth-data tick fields through this overload. A null tick value gives
        /// Price.Empty rather than a zero price.
        /// </summary>
        public Price GetPrice(int? validTickPrice)
        {
            return validTickPrice.HasValue ? this.GetPrice(validTickPrice.Value) : Price.Empty;
        }

        /// <summary>
        /// Both the numeric value and the display text come from this instrument's market for the
        /// same tick count. Price.Empty is returned when no market is attached.
        /// </summary>
        public Price GetPrice(int validTickPrice)
        {
            if (this._market != null)
            {
                try
                {
                    double price = this._market.ConvertTicksToDecimal(validTickPrice);
                    string priceString = this._market.ConvertTicksDisplay(validTickPrice);
                    return Price.Create(Instrument, priceString, price);
                }
                catch (OverflowException)
                {
                }
            }

            return Price.Empty;
        }

        /// <summary>
        /// Converts against a market passed in rather than this._market. A null market throws here,
        /// unlike the overloads above, which return Price.Empty.
        /// </summary>
        public Price GetPrice(int? validTickPrice, Market market)
        {
            if (market == null)
                throw new ArgumentNullException("market");

            return validTickPrice.HasValue ? this.GetPriceImpl(validTickPrice.Value, market) : Price.Empty;
        }

        public Price GetPrice(int validTickPrice, Market market)
        {
            if (market == null)
                throw new ArgumentNullException("market");

            return this.GetPriceImpl(validTickPrice, market);
        }

        /// <summary>
        /// Shared by the two overloads above; an overflow in either market conversion gives
        /// Price.Empty.
        /// </summary>
        public Price GetPriceImpl(int validTickPrice, Market market)
        {
            try
            {
                double price = market.ConvertTicksToDecimal(validTickPrice);
                string priceString = market.ConvertTicksDisplay(validTickPrice);
                return Price.Create(Instrument, priceString, price);
            }
            catch (OverflowException)
            {
                return Price.Empty;
            }
        }

        /// <summary>
        /// Shifts a valid price by a number of ticks. The price is converted to ticks, the
        /// increment is added with the market's TicksAdd, and the result goes back through
        /// GetPrice(int). An invalid price, a missing market or an overflow gives Price.Empty.
        /// </summary>
        public override Price GetPrice(Price price, int priceIncrements)
        {
            if (price.IsValid && this._market != null)
            {
                try
                {
                    return this.GetPrice(
                        this._market.TicksAdd(priceIncrements,
                                              this._market.ConvertDecimalToTicks(price.Decimal)));
                }
                catch (OverflowException)
                {
                }
            }

            return Price.Empty;
        }

        /// <summary>
        /// Snaps a tick value with the market's rounding for the chosen option, then converts it to
        /// a price. This does not check _market for null, so callers check it first. An unknown
        /// option throws ArgumentOutOfRangeException, which is not caught here; only
        /// OverflowException is.
        /// </summary>
        private Price GetPrice(int price, RoundingOption roundingOption)
        {
            try
            {
                switch (roundingOption)
                {
                    case RoundingOption.RoundUp:
                        price = this._market.RoundTicksUp(price);
                        break;

                    case RoundingOption.RoundToNearest:
                        price = this._market.RoundTicks(price);
                        break;

                    case RoundingOption.RoundDown:
                        price = this._market.RoundTicksDown(price);
                        break;

                    default:
                        throw new ArgumentOutOfRangeException("roundingOption");
                }

                return this.GetPrice(price);
            }
            catch (OverflowException)
            {
                return Price.Empty;
            }
        }

        public override Price GetPrice(double price, RoundingOption roundingOption)
        {
            // NaN and infinite inputs are rejected before any conversion to ticks.
            if (this._market != null && !RealHelper.IsNaN(price) && !RealHelper.IsInfinity(price))
            {
                try
                {
                    return this.GetPrice(this._market.ConvertDecimalToTicks(price), roundingOption);
                }
                catch (OverflowException)
                {
                }
            }

            return Price.Empty;
        }

        public override Price GetPrice(string price, RoundingOption roundingOption)
        {
            double p;
            if (this._market != null && double.TryParse(price, out p))
            {
                try
                {
                    // The parsed value goes through the market's ConvertPrice, not
                    // ConvertDecimalToTicks, before the rounding step.
                    var ticks = this._market.ConvertPrice(p);
                    return this.GetPrice(ticks, roundingOption);
                }
                catch (OverflowException)
                {
                }
            }

            return Price.Empty;
        }

        public override bool NewOrder(Order order)
        {
            return this._welvanix.SendOrExecute(() =>
            {
                // When ThrottleRequest returns true, the order is marked pending and reported as
                // accepted, and nothing is submitted in this call.
                if (this._welvanix.ThrottleRequest(this, WELVANIXQueueAction.New, order, new Price(), 0))
                {
                    order.IsPending = true;
                    return true;
                }

                var account = this._welvanix.Host.Accounts[order.Account.Identifier];
                if (account == null)
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_account_1,
                                         Properties.Resources.Gatekeeper, order.Account.Identifier);
                    return false;
                }

                if (!account.Subscribed)
                    account.Subscribe();

                // Only Buy and Sell map to an exchange side; any other value is logged and
                // refused.
                BuySell buySell;
                switch (order.Side)
                {
                    case Side.Buy:
                        buySell = BuySell.Buy;
                        break;

                    case Side.Sell:
                        buySell = BuySell.Sell;
                        break;

                    default:
                        s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                             Properties.Resources.Side, order.Side);
                        return false;
                }

                // The four supported order types map one to one, and anything else is refused
                // before submission.
                PriceType priceType;
                switch (order.Type)
                {
                    case OrderType.Limit:
                        priceType = PriceType.Limit;
                        break;

                    case OrderType.Stop:
                        priceType = PriceType.Stop;
                        break;

                    case OrderType.StopLimit:
                        priceType = PriceType.StopLimit;
                        break;

                    case OrderType.Market:
                        priceType = PriceType.Market;
                        break;

                    default:
                        s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                             Properties.Resources.Order_Type, order.Type);
                        return false;
                }

                // Only Day and GTC are supported, so any other time-in-force fails here.
                TimeType timeInForce;
                switch (order.TimeInForce)
                {
                    case TimeInForce.Day:
                        timeInForce = TimeType.Day;
                        break;

                    case TimeInForce.Gtc:
                        timeInForce = TimeType.GoodTillCanceled;
                        break;

                    default:
                        s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                             Properties.Resources.TimeInForce, order.TimeInForce);
                        return false;
                }

                // The base quantity is cast to int for the exchange API.
                var quantity = (int)order.BaseQuantity;
                var limitPrice = 0;
                // Both the limit and the stop price are converted whatever the order type. An
                // overflow in either one stops the request before anything is submitted.
                try
                {
                    limitPrice = this._market.ConvertDecimalToTicks(order.LimitPrice.Decimal);
                }
                catch (OverflowException)
                {
                    s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                         Properties.Resources.Price, order.LimitPrice);
                    return false;
                }
                var stopPrice = 0;
                try
                {
                    stopPrice = this._market.ConvertDecimalToTicks(order.StopPrice.Decimal);
                }
                catch (OverflowException)
                {
                    s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                         Properties.Resources.Stop_Price, order.StopPrice);
                    return false;
                }

                var new_order = account.Positions[this._market].SubmitNewOrder(buySell, priceType, timeInForce,
                                                                               quantity, limitPrice,
                                                                               stopPrice);
                // SetNew records the local time and the exchange's UniqueID. The map entry, keyed
                // by that UniqueID, lets code that reads OrderMapWELVANIX2GK find the gateway
                // order. TryAdd keeps any existing entry under the same key.
                order.SetNew(DateTime.Now, new_order.UniqueID);
                WELVANIX.OrderMapWELVANIX2GK.TryAdd(new_order.UniqueID, order);
                s_logger.InfoFormat(Properties.Resources._0_request_invoked_for_order_1, Properties.Resources.New_order,
                                    order);
                // Runs only after a real submission, not on the throttled path above.
                this._welvanix.UpdateOrderTimerInfo();
                return true;
            });
        }

        /// <summary>
        /// Follows the same path as NewOrder, with two differences: the throttled path returns true
        /// without setting IsPending, and after submission only the native ID is set (SetNativeID)
        /// rather than SetNew with a timestamp.
        /// </summary>
        public bool CancelReplaceNewOrder(Order order)
        {
            return this._welvanix.SendOrExecute(() =>
            {
                if (this._welvanix.ThrottleRequest(this, WELVANIXQueueAction.New, order, new Price(), 0))
                    return true;

                var account = this._welvanix.Host.Accounts[order.Account.Identifier];
                if (account == null)
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_account_1,
                                         Properties.Resources.Gatekeeper, order.Account.Identifier);
                    return false;
                }

                if (!account.Subscribed)
                    account.Subscribe();

                BuySell buySell;
                switch (order.Side)
                {
                    case Side.Buy:
                        buySell = BuySell.Buy;
                        break;

                    case Side.Sell:
                        buySell = BuySell.Sell;
                        break;

                    default:
                        s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                             Properties.Resources.Side, order.Side);
                        return false;
                }

                PriceType priceType;
                switch (order.Type)
                {
                    case OrderType.Limit:
                        priceType = PriceType.Limit;
                        break;

                    case OrderType.Stop:
                        priceType = PriceType.Stop;
                        break;

                    case OrderType.StopLimit:
                        priceType = PriceType.StopLimit;
                        break;

                    case OrderType.Market:
                        priceType = PriceType.Market;
                        break;

                    default:
                        s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                             Properties.Resources.Order_Type, order.Type);
                        return false;
                }

                TimeType timeInForce;
                switch (order.TimeInForce)
                {
                    case TimeInForce.Day:
                        timeInForce = TimeType.Day;
                        break;

                    case TimeInForce.Gtc:
                        timeInForce = TimeType.GoodTillCanceled;
                        break;

                    default:
                        s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                             Properties.Resources.TimeInForce, order.TimeInForce);
                        return false;
                }

                var quantity = (int)order.BaseQuantity;
                var limitPrice = 0;
                try
                {
                    limitPrice = this._market.ConvertDecimalToTicks(order.LimitPrice.Decimal);
                }
                catch (OverflowException)
                {
                    s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                         Properties.Resources.Price, order.LimitPrice);
                    return false;
                }
                var stopPrice = 0;
                try
                {
                    stopPrice = this._market.ConvertDecimalToTicks(order.StopPrice.Decimal);
                }
                catch (OverflowException)
                {
                    s_logger.ErrorFormat(Properties.Resources.Out_of_range_value_specified_for_0_1,
                                         Properties.Resources.Stop_Price, order.StopPrice);
                    return false;
                }

                var new_order = account.Positions[this._market].SubmitNewOrder(buySell, priceType, timeInForce,
                                                                               quantity, limitPrice,
                                                                               stopPrice);
                order.SetNativeID(new_order.UniqueID);
                WELVANIX.OrderMapWELVANIX2GK.TryAdd(new_order.UniqueID, order);
                s_logger.InfoFormat(Properties.Resources._0_request_invoked_for_order_1, Properties.Resources.New_order,
                                    order);
                this._welvanix.UpdateOrderTimerInfo();
                return true;

            });
        }

        public override bool ReplaceOrder(Order order, uint quantity, Price limitPrice)
        {
            return this._welvanix.SendOrExecute(() =>
            {
                // Replace is throttled with the Change action, passing the new limit price and
                // quantity along.
                if (this._welvanix.ThrottleRequest(this, WELVANIXQueueAction.Change, order, limitPrice, quantity))
                {
                    order.IsPending = true;
                    return true;
                }

                if (!this.Instrument.Orders.ContainsKey(order.OrderID))
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_order_1,
                                         Properties.Resources.Gatekeeper, order);
                    return false;
                }

                var account = this._welvanix.Host.Accounts[order.Account.Identifier];
                if (account == null)
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_account_1,
                                         Properties.Resources.Gatekeeper, order.Account.Identifier);
                    return false;
                }

                if (!account.Subscribed)
                    account.Subscribe();

                var tOrder = account.Positions[this._market].Orders[order.NativeOrderID];
                if (tOrder == null)
                {
                    s_logger.ErrorFormat(Properties.Resources._0_could_not_find_order_1, Properties.Resources.Adapter,
                                         order);
                    return false;
                }

                string error = null;
                // The same working-or-unsubmitted and not-in-flight rules as CancelOrder apply,
                // but every failure here is logged as an error.
                if (!tOrder.IsWorking && tOrder.Status != OrderStatus.Unsubmitted)
                {
                    error = Properties.Resources.Order_not_working;
                }
                else if (tOrder.ResponsePending != ResponsePending.Idle)
                {
                    error = Properties.Resources.Cannot_modify_inflight_order;
                }
                else
                {
                    // A request that matches the order's current NewVolume and NewLimitTicks sends
                    // nothing and still counts as success. For example, an order at 5 lots and
                    // 1200 ticks, replaced with 5 at a price that converts to 1200 ticks, skips
                    // ReviseTicks and returns true.
                    int changeQuantity = (int)quantity;
                    int changePrice = this._market.ConvertDecimalToTicks(limitPrice.Decimal);
                    if (tOrder.NewVolume == changeQuantity && tOrder.NewLimitTicks == changePrice)
                    {
                        //no change
                    }
                    else if (tOrder.ReviseTicks(changeQuantity, changePrice))
                    {
                        order.IsPending = true;
                    }
                    else
                    {
                        error = Properties.Resources.Unknown_reason;
                    }
                }

                var bSuccess = error == null;
                if (bSuccess)
                {
                    s_logger.InfoFormat(Properties.Resources._0_request_invoked_for_order_1,
                                        Properties.Resources.Replace, order);
                }
                else
                {
                    s_logger.ErrorFormat(Properties.Resources._0_request_failed_1_for_order_2,
                                         Properties.Resources.Replace, error, order);
                }
                // The order timer is refreshed only after a successful replace, including the
                // no-change case.
                if(bSuccess)
                 this._welvanix.UpdateOrderTimerInfo();
                return bSuccess;
            });
        }

        //on market-data update
        public void OnUpdate(WELVANIXDepthData depthData)
        {
            // Instrument fields are written only on the adapter thread. The event handlers below
            // reach this method through PostOrExecute, and the Market setter calls it directly.
            if (this._welvanix.InvokeRequired)
                throw new InvalidOperationException("Cross-thread operation not valid");

            if (this._market == null || !depthData.IsValid)
                return;

            var depthLists = depthData.DepthLists;

            // A null depth list leaves the depth shown earlier in place.
            if (depthLists != null)
                this.Writer.Depth = depthLists;

            var lastTrade = depthData.LastTradeTicks;
            var lastSettle = depthData.LastSettlementTicks;
            var lastHigh = depthData.LastHighTicks;
            var lastLow = depthData.LastLowTicks;
            var lastOpen = depthData.LastOpenTicks;
            var lastHighLmtTicks = depthData.LastHighLimitTicks;
            var lastLowLmtTicks = depthData.LastLowLimitTicks;

            this.Bid = depthData.BidPrice;
            this.BidQuantity = depthData.BidQuantity;
            this.Ask = depthData.AskPrice;
            this.AskQuantity = depthData.AskQuantity;
            this.Last = this.GetPrice(lastTrade);
            this.LastQuantity = depthData.LastTradeVolume;
            this.Settle = this.GetPrice(lastSettle);
            // Change is the tick difference between last trade and settlement, converted like any
            // other tick value. For example, a last trade of 1205 ticks and a settlement of 1200
            // ticks give the price of 5 ticks.
            this.Change = this.GetPrice(lastTrade - lastSettle);
            this.High = this.GetPrice(lastHigh);
            this.Low = this.GetPrice(lastLow);
            this.Open = this.GetPrice(lastOpen);
            this.HighLimit = this.GetPrice(lastHighLmtTicks);
            this.LowLimit = this.GetPrice(lastLowLmtTicks);
            this.Status = this.MapInstrumentStatus(depthData.Mode);

            // OnUpdated is raised only after every field, status included, has been written.
            this.OnUpdated();
        }

        /// <summary>
        /// Log lines carry the WELVANIX type name as their prefix.
        /// </summary>
        private static readonly ILog s_logger = new PrefixedLog(Log.ByType(typeof(WELVANIXAdapterInstrument)),
                                                                typeof(WELVANIX).Name);

        /// <summary>
        /// Several modes share one status: Outage, ServerDown and Timeout become Halt, and Pause is
        /// treated like Open. Closed, Reference, Null and any unlisted mode become End.
        /// </summary>
        private InstrumentStatus MapInstrumentStatus(MarketMode mode)
        {
            switch (mode)
            {
                case MarketMode.Closed: return InstrumentStatus.End;
                case MarketMode.Open: return InstrumentStatus.Start;
                case MarketMode.Random: return InstrumentStatus.Gray;
                case MarketMode.Offline: return InstrumentStatus.Offline;
                case MarketMode.Unavailable: return InstrumentStatus.Unavailable;
                case MarketMode.Outage: return InstrumentStatus.Halt;
                case MarketMode.ServerDown: return InstrumentStatus.Halt;
                case MarketMode.Timeout: return InstrumentStatus.Halt;
                case MarketMode.NotAvailable: return InstrumentStatus.Ineligible;
                case MarketMode.Pause: return InstrumentStatus.Start;
                case MarketMode.PreOpen: return InstrumentStatus.Gray;
                case MarketMode.Lockout: return InstrumentStatus.Limits;
                case MarketMode.Restricted: return InstrumentStatus.Restricted;
                case MarketMode.Reference: return InstrumentStatus.End;
                case MarketMode.AuctionOrder: return InstrumentStatus.Block;
                case MarketMode.Null: return InstrumentStatus.End;
            }

            return InstrumentStatus.End;
        }

        /// <summary>
        /// Starts true, so a new instrument asks for one-level depth until EnableDepthUpdates is
        /// called.
        /// </summary>
        private bool _bestOnly = true;

        public Market Market
        {
            get
            {
                return this._market;
            }
            set
            {
                // The guards run in order: wrong thread throws, disconnected returns, same market
                // returns, missing Writer logs and returns. Each of these leaves the old market
                // attached.
                if (this._welvanix.InvokeRequired)
                    throw new InvalidOperationException("Cross-thread operation not valid");

                if (!this._welvanix.Connected)
                    return;

                if (this._market == value)
                    return;

                if (this.Writer == null)
                {
                    s_logger.ErrorFormat("There was a problem setting the market for an instrument");
                    return;
                }

                // The old market's handlers are removed and its depth unsubscribed before the
                // switch, so a market is never left sending events to this instance twice.
                if (this._market != null)
                {
                    this._market.MarketDepthUpdate -= this.Market_MarketDepthUpdate;
                    this._market.MarketTradeVolume -= this._market_MarketTradeVolume;
                    this._market.MarketCheckSubscription -= this._market_MarketCheckSubscription;
                    this._market.DepthUnsubscribe();
                }

                this._market = value;

                // Clearing the market stops here, and the static fields written below keep their
                // last values.
                if (this._market == null)
                {
                    return;
                }

                this._market.MarketDepthUpdate += this.Market_MarketDepthUpdate;
                this._market.MarketTradeVolume += this._market_MarketTradeVolume;
                this._market.MarketCheckSubscription += this._market_MarketCheckSubscription;

                this.DepthSubscribe();

                // Each leg of the market becomes a Leg carrying its market's identifier and NaN
                // for both numeric values.
                var marketLegs = this._market.Legs;
                int legCount = marketLegs.Count;
                var builder2 = new ReadOnlyCollectionBuilder<Leg>(legCount);
                foreach (var leg in Enumerable.Range(0, legCount).Select(i => marketLegs[i]))
                    builder2.Add(new Leg(leg.Market.GetIdentifier(), double.NaN, double.NaN));
                this.Writer.Legs = builder2.ToReadOnlyCollection();

                var callPut = default(CallPut);
                InstrumentType type;
                switch (this._market.ContractType)
                {
                    case ContractType.Future:
                        type = InstrumentType.Future;
                        break;

                    case ContractType.Spread:
                        type = InstrumentType.Spread;
                        break;

                    // An index is shown as a spread only when its contract is a spread, and
                    // otherwise as Unknown.
                    case ContractType.Index:
                        type = this._market.Contract.ContractType == ContractType.Spread
                                   ? InstrumentType.Spread
                                   : InstrumentType.Unknown;
                        break;

                    case ContractType.Call:
                        type = InstrumentType.Option;
                        callPut = CallPut.Call;
                        break;

                    case ContractType.Put:
                        type = InstrumentType.Option;
                        callPut = CallPut.Put;
                        break;

                    case ContractType.OptionChain:
                        type = InstrumentType.OptionStrip;
                        break;

                    default:
                        type = InstrumentType.Unknown;
                        break;
                }

                switch (type)
                {
                    case InstrumentType.Future:
                        // Options that were waiting for this future are linked to it now. Dead
                        // weak references are skipped, and the waiting list is dropped once
                        // processed. Then this future is registered so that later options can find
                        // it directly.
                        var marketID = this._market.MarketID;
                        List<WeakReference<WELVANIXAdapterInstrument>> previousInstrument;
                        if (this._welvanix.OptionsNeedingFuture.TryGetValue(marketID, out previousInstrument))
                        {
                            foreach (var instRef in previousInstrument)
                            {
                                var inst2 = instRef.Target;
                                if (inst2 == null) continue;
                                ((IInstrumentGreek)inst2.Instrument).Underlying = this.Instrument;
                            }
                            this._welvanix.OptionsNeedingFuture.Remove(marketID);
                        }
                        this._welvanix.FuturesSubscribed[marketID] = this._welvanix.WeakReferenceTable[this];
                        break;

                    case InstrumentType.Option:
                        // Options with legs are not linked to an underlying.
                        if (this._market.Legs.Count != 0)
                            break;

                        IInstrument instrumentUnderlying;
                        // A configured UnderlyingMap entry wins over deriving the future from the
                        // contract's relations.
                        if (this.Adapter.Info.UnderlyingMap != null &&
                            this.Adapter.Info.UnderlyingMap.TryGetValue(this.Instrument, out instrumentUnderlying))
                        {
                            ((IInstrumentGreek)this.Instrument).Underlying = instrumentUnderlying;
                        }
                        else
                        {
                            // The underlying contract is the first related contract of type
                            // Future. With none, no underlying is set.
                            var ariesLegDetails = this._market.Contract.Relations.Cast<ContractRelation>().FirstOrDefault(x => x.ContractType == ContractType.Future);
                            if (ariesLegDetails == null)
                                break;
                            var underlyingContractId = ariesLegDetails.ContractID;

                            // Cuts the market ID at its last space, or earlier at the position
                            // of the first '(' when that comes first. For example, "AB
                            // C(D) E" has its last space at 7 and the paren position at 4, so the
                            // prefix is "AB C".
                            var optionMarketId = this._market.MarketID;
                            var datePos = optionMarketId.LastIndexOf(' ');
                            var parenIndex = FindLastParen(optionMarketId);
                            if (parenIndex < datePos && parenIndex > 0)
                                datePos = parenIndex;
                            // With no space and no qualifying '(' there is no prefix to cut, so
                            // linking is abandoned.
                            if (datePos < 0)
                                break;

                            var optionContractId = this._market.ContractID;
                            var underlyingMarketId = optionMarketId.Substring(0, datePos);
                            // The option's contract ID in the prefix is swapped for the
                            // underlying's. For example, option contract "AB", future contract
                            // "XY" and prefix "AB C" give "XY C".
                            if (optionContractId != underlyingContractId)
                            {
                                underlyingMarketId = underlyingMarketId.Replace(optionContractId, underlyingContractId);
                            }

                            WeakReference<WELVANIXAdapterInstrument> winst;
                            // A live subscribed future is linked at once. If its weak reference
                            // has died, nothing is linked.
                            if (this._welvanix.FuturesSubscribed.TryGetValue(underlyingMarketId, out winst))
                            {
                                var inst2 = winst.Target;
                                if (inst2 != null)
                                    ((IInstrumentGreek)this.Instrument).Underlying = inst2.Instrument;
                            }
                            else
                            {
                                // Otherwise this option waits in OptionsNeedingFuture until the
                                // future's own Market setter links it. If that future was already
                                // requested, the option is told its underlying was not found. If
                                // not, the request is recorded and the adapter is asked to open
                                // the future's market.
                                DictionaryHelper.GetOrAdd(this._welvanix.OptionsNeedingFuture, underlyingMarketId, _ => new List<WeakReference<WELVANIXAdapterInstrument>>()).Add(this._welvanix.WeakReferenceTable[this]);

                                if (this._welvanix.AttemptedFutures.ContainsKey(underlyingMarketId))
                                {
                                    this.OnUnderlyingNotFound();
                                }
                                else
                                {
                                    this._welvanix.AttemptedFutures[underlyingMarketId] = this._welvanix.WeakReferenceTable[this];
                                    this._welvanix.BeginOpenMarket(ariesLegDetails.ExchangeID, ariesLegDetails.ContractID, underlyingMarketId);
                                }
                            }
                        }
                        break;
                }

                this.Writer.Type = type;
                this.Writer.CallPut = callPut;
                this.Writer.Attributes = InstrAttr.None;
                double strike;
                // The strike is parsed from the market's Details text and is null when that text
                // is not a number.
                this.Writer.Strike = double.TryParse(this._market.Details, out strike)
                                         ? (double?)strike
                                         : null;
                this.Writer.Expiry = this._market.LastTradingDate;
                // The price increment is the decimal value the market gives for TicksAdd(1).
                var oneTickPriceIncrement = this._market.ConvertTicksToDecimal(this._market.TicksAdd(1));
                this.Writer.PriceIncrement = oneTickPriceIncrement;
                this.Writer.IsTotalDesiredQuantitySupported = false;
                // Discovery is marked finished and the subscription event raised before the first
                // snapshot is pushed through OnUpdate.
                this.DiscoveryState = DiscoveryState.Finished;
                this._welvanix.RaiseInstrumentSubscribed(this.Instrument);
                this.OnUpdate(new WELVANIXDepthData(this, this._market));
            }
        }
        /// <summary>
        /// Returns the position of the first '(' that is not at index 0, or -1 if there is
        /// none. For example, "AB C(D)" gives 4.
        /// </summary>
        private int FindLastParen(string optionMarketID)
        {
            for (int i = 0; i < optionMarketID.Count(); i++)
            {
                char c = optionMarketID[i];
                if (c == '(' && i != 0)
                    return i;
            }
            return -1;
        }

        private void _market_MarketCheckSubscription(Market poMarket, ref DepthBuffer penDepthBuffer, ref DepthLevels penDepthLevels)
        {
            // A market can serve several listeners, so each handler merges its own needs into the
            // ref values with DepthSubscribeAtLeast and writes the result back.
            penDepthBuffer = poMarket.DepthSubscribeAtLeast(this.DepthBuffer, penDepthBuffer);
            penDepthLevels = poMarket.DepthSubscribeAtLeast(this.DepthLevels, penDepthLevels);
        }

        public void OnNotFound()
        {
            // Marks discovery as failed and still raises the subscribed event, so that waiters
            // learn the outcome.
            this.DiscoveryState = DiscoveryState.NotFound;
            this._welvanix.RaiseInstrumentSubscribed(this.Instrument);
        }

        public override void EnableDepthUpdates()
        {
            // The flag has to change before DepthSubscribe, because DepthLevels reads it.
            this._bestOnly = false;
            DepthSubscribe();
        }

        public override void DisableDepthUpdates()
        {
            this._bestOnly = true;
            DepthSubscribe();
        }

        private void Market_MarketDepthUpdate(Market m)
        {
            // The depth snapshot is built on the market's event thread, then OnUpdate is handed to
            // the adapter thread.
            var welvanixDepthData = new WELVANIXDepthData(this, m);
            this._welvanix.PostOrExecute(() => this.OnUpdate(welvanixDepthData));
        }

        private void _market_MarketTradeVolume(Market poMarket, Market.TradeVolume poVolume)
        {
            // Each reported price level replaces its stored volume, and Volume is then the sum
            // over every level seen so far. For example, levels of 1200:5 and 1201:3 followed by
            // an update of 1201:4 give 9.
            this._welvanix.PostOrExecute(() =>
            {
                if (this.Writer == null)
                    return;

                for (int i = 0; i < poVolume.Count; i++)
                {
                    if (this._priceLevelVolumes.ContainsKey(poVolume[i].Ticks))
                        this._priceLevelVolumes.Remove(poVolume[i].Ticks);
                    this._priceLevelVolumes.Add(poVolume[i].Ticks, (uint)poVolume[i].Volume);
                }

                uint sum = 0;
                foreach (var it in this._priceLevelVolumes.Select(x => x.Value))
                    sum += it;
                this.Volume = sum;
            });
        }

        private readonly WELVANIX _welvanix;

        private SubscriptionFrequency _subscriptionFrequency;

        private Market _market;
        /// <summary>
        /// Volume per price level, keyed by ticks. It is read and written only inside the
        /// PostOrExecute callback above.
        /// </summary>
        private Dictionary<int, uint> _priceLevelVolumes = new Dictionary<int, uint>();
    }
}
