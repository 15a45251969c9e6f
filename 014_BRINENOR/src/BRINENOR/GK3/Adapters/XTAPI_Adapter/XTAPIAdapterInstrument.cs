/*
 * Represents one instrument for the XTAPI adapter and connects it to the rest of the program. It
 * builds a TTInstrObj from a four-part identifier, or takes one ready-made, and attaches it
 * through _xtapi. Once the instrument is found, OnFound fills in its attributes, links options to
 * their underlying futures through tables shared on _xtapi, pulls the first quotes and may turn on
 * depth updates. OnUpdate and OnDepthUpdate then copy quote fields and depth arrays into the base
 * instrument. Order methods build or look up TT order objects, and the GetPrice overloads convert
 * prices through the instrument's tick conversions.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using XTAPI;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Properties;

namespace BRINENOR.GK3.Adapters.XTAPI_Adapter
{
    [System.Security.SuppressUnmanagedCodeSecurity]
    internal sealed class XTAPIAdapterInstrument : AdapterInstrumentBase<XTAPIAdapterInstrument>
    {
        private static readonly ILog _logger = new PrefixedLog(Log.ByType(typeof(XTAPIAdapterInstrument)), typeof(XTAPI).Name);

        /// <summary>
        /// Names the same fifteen fields that OnUpdate reads, without the #, $ and &amp; suffixes
        /// that OnUpdate adds to them.
        /// </summary>
        public const string UpdateFilter = "MIBid, MIAsk, Last, Settle, Change, MIBidQty, MIAskQty, LastQty, Status, Volume, High, Low, Open, ULimit, LLimit";

        private readonly XTAPI _xtapi;

        /// <summary>
        /// Starts true. EnableDepthUpdates sets it to true and DisableDepthUpdates sets it to
        /// false. OnFound reads it to decide whether to attach depth, so a call to Disable before
        /// discovery keeps depth off once the instrument is found.
        /// </summary>
        private bool _bestOnly = true;

        public TTInstrObj InstrObj { get; private set; }

        /// <summary>
        /// The whole body, including base.Dispose, runs through _xtapi.SendOrExecute. When
        /// disposing, it removes the identifier from _xtapi.Instruments and, if an instrument
        /// object is still held, disables depth and detaches top-of-book and order notifications
        /// before clearing InstrObj. When not disposing, only base.Dispose runs.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            _xtapi.SendOrExecute(() =>
            {
                if (disposing)
                {
                    _xtapi.Instruments.Remove(Instrument.Identifier);
                    if (InstrObj != null)
                    {
                        DisableDepthUpdates();
                        _xtapi.InstrumentNotifyTopOfBook.DetachInstrument(InstrObj);
                        _xtapi.InstrumentNotifyOrders.DetachInstrument(InstrObj);

                        // Once this is null, every GetPrice overload returns Price.Empty instead
                        // of calling into the instrument object.
                        InstrObj = null;
                    }
                }
                base.Dispose(disposing);
            });
        }

        /// <summary>
        /// An identifier without exactly four parts is reported as not found at once, without
        /// contacting _xtapi. That case matches the one in which the first constructor leaves the
        /// instrument object's fields unset.
        /// </summary>
        private void Attach()
        {
            if (Instrument.Identifier.Count != 4) { OnNotFound(); }
            else _xtapi.AttachInstrument(InstrObj);
        }

        public XTAPIAdapterInstrument(XTAPI xtapi, IInstrumentAdapter instrument)
            : base(xtapi)
        {
            _xtapi = xtapi;
            // The instrument is linked to this object before the identifier is read through the
            // base Instrument property.
            instrument.AdapterInstrument = this;
            var identifier = Instrument.Identifier;

            var instrObj = new TTInstrObj();
            // The four identifier parts fill exchange, product type, product and contract, in that
            // order. With any other count the object stays unset, and Attach reports not found.
            if (identifier.Count == 4)
            {
                instrObj.Exchange = identifier[0].Identifier;
                instrObj.ProdType = identifier[1].Identifier;
                instrObj.Product = identifier[2].Identifier;
                instrObj.Contract = identifier[3].Identifier;
            }
            instrObj.MergeImpliedsIntoDirect = 0;
            InstrObj = instrObj;
            Attach();
        }

        /// <summary>
        /// Takes an existing instrument object. With doNotOpen true, Attach is skipped and OnFound
        /// reads attributes from the given object right away. OnFound throws when
        /// _xtapi.InvokeRequired is true, so that path needs to run where it is false.
        /// </summary>
        public XTAPIAdapterInstrument(XTAPI xtapi, IInstrumentAdapter instrument, TTInstrObj instrObj, bool doNotOpen)
            : base(xtapi)
        {
            _xtapi = xtapi;
            InstrObj = instrObj;
            instrument.AdapterInstrument = this;
            if (!doNotOpen) { Attach(); }
            else OnFound();
        }

        /// <summary>
        /// The gateway sends prices as they change and has no frequency to choose.
        /// </summary>
        public override void SetSubscription(SubscriptionFrequency frequency)
        {
        }

        /// <summary>
        /// If _xtapi.InvokeRequired is true, the method calls itself again through _xtapi.Invoke
        /// and returns that result, so the rest runs where InvokeRequired is false. Invalid orders
        /// are rejected before any profile is built.
        /// </summary>
        public override bool NewOrder(Order order)
        {
            if (_xtapi.InvokeRequired) return (bool)_xtapi.Invoke(new Func<Order, bool>(NewOrder), new object[] { order });
            if (!order.IsValid()) return false;

            // The base quantity is cast to int, so any fractional part is dropped.
            var qty = (int)order.BaseQuantity;
            TTOrderProfile profile = new TTOrderProfile();
            // The order's own account is used when it is valid; otherwise the adapter's default
            // account supplies the customer.
            var account = (order.Account.IsValid ? order.Account : Adapter.DefaultAccount);
            profile.Customer = account.Identifier;

            profile.Instrument = InstrObj;
            profile.Set("Qty", qty);
            string orderType;
            bool isLimitOrder, isStop;
            // Limit maps to "L" with no stop, StopLimit to "L" with a stop, Stop to "M" with a
            // stop, and Market to "M" alone. Any other type returns false before anything is sent.
            switch (order.Type)
            {
                case OrderType.Limit:
                    orderType = "L";
                    isStop = false;
                    isLimitOrder = true;
                    break;
                case OrderType.StopLimit:
                    orderType = "L";
                    isStop = true;
                    isLimitOrder = true;
                    break;
                case OrderType.Stop:
                    orderType = "M";
                    isStop = true;
                    isLimitOrder = false;
                    break;
                case OrderType.Market:
                    orderType = "M";
                    isStop = false;
                    isLimitOrder = false;
                    break;
                default:
                    return false;
            }
            // The comma-separated field names pair by position with the array values. Both colour
            // fields get the order colour converted to BGR.
            profile.Set("IsStop,OrderType,ColorPri,ColorSec", new object[] { isStop, orderType, ColorHelper.ToBgr(order.Color), ColorHelper.ToBgr(order.Color) });

            // Only good-till-cancel and good-till-date are accepted. Good-till-date also passes
            // order.Expiry. Any other time in force returns false with nothing submitted.
            switch (order.TimeInForce)
            {
                case TimeInForce.GoodTillCancel:
                    profile.Set("IsGTC", true);
                    break;
                case TimeInForce.GoodTillDate:
                    profile.Set("IsGTD,Expiry", new object[] { true, order.Expiry });
                    break;
                default:
                    return false;
            }

            if (order.TimeInForce == TimeInForce.GoodTillCancel) profile.Set("IsGTC", true);
            profile.Set("IsBuy", (order.Side == Side.Buy));
            // The price fields follow the flags set above. For example, StopLimit sets both Limit#
            // and Stop#, Market sets neither, and Stop sets only Stop#.
            if (isLimitOrder) profile.Set("Limit#", order.LimitPrice.Decimal.Value);
            if (isStop) profile.Set("Stop#", order.StopPrice.Decimal.Value);

            int result;
            try
            {
                // The order is submitted by reading the OrderSet indexer with the profile. Only a
                // thrown exception counts as failure: it is logged and false is returned. The int
                // result is not examined.
                result = _xtapi.OrderSet[profile];
            }
            catch (Exception e)
            {
                _logger.ErrorFormat(Resources._0_request_failed_1_for_order_2, Resources.New_order, e.Message, order);
                return false;
            }
            // The SiteOrderKey read back from the profile becomes the order's native ID, stamped
            // with local time. The order is then registered in OrderMapXTAPI2GK under that key.
            // TryAdd leaves any existing entry for the same key in place.
            string value = profile["SiteOrderKey"];
            order.SetNew(DateTime.Now, value);
            XTAPI.OrderMapXTAPI2GK.TryAdd(value, order);

            _logger.InfoFormat(Resources._0_request_invoked_for_order_1, Resources.New_order, order);

            return true;
        }

        /// <summary>
        /// Finished orders are rejected before any thread dispatch. A zero quantity or an invalid
        /// limit price is rejected after the dispatch.
        /// </summary>
        public override bool ReplaceOrder(Order order, uint quantity, Price limitPrice)
        {
            if (order.SimpleStatus == SimpleOrderStatus.Finished) return false;
            if (_xtapi.InvokeRequired) return (bool)_xtapi.Invoke(new Func<Order, uint, Price, bool>(ReplaceOrder), new object[] { order, quantity, limitPrice });
            if (quantity == 0 || !limitPrice.IsValid) return false;

            var keypair = Instrument.Orders;

            // The order has to be known both to this instrument, by OrderID, and to the OrderSet,
            // by the native ID that NewOrder stored. Each failure is logged against a different
            // source.
            if (!keypair.ContainsKey(order.OrderID))
            {
                _logger.ErrorFormat(Resources._0_could_not_find_order_1, Resources.Gatekeeper, order);
                return false;
            }

            TTOrderObj orderOjb = _xtapi.OrderSet.SiteKeyLookup[order.NativeOrderID];
            if (orderOjb == null)
            {
                _logger.ErrorFormat(Resources._0_could_not_find_order_1, Resources.Adapter, order);
                return false;
            }

            try
            {
                // Only an order whose status reads as OK can be replaced. Any other status, or an
                // exception while reading it, returns false.
                var status = (TTOrdStatus?)orderOjb.GetValue("OrdStatus&");
                if (status != TTOrdStatus.OK) return false;
            }
            catch
            {
                return false;
            }

            // The profile is derived from the live order, so only the quantity and the Price#
            // field change.
            TTOrderProfile profile = orderOjb.CreateOrderProfile;
            profile.Set("Qty", quantity);
            profile.Set("Price#", limitPrice.Decimal.Value);

            try
            {
                _xtapi.OrderSet.UpdateOrder(profile, 0);
            }
            catch (Exception e)
            {
                _logger.ErrorFormat(Resources._0_request_failed_1_for_order_2, Resources.Replace_order, e.Message, order);
                return false;
            }
            // The order is marked pending only after UpdateOrder returns without throwing.
            order.IsPending = true;

            _logger.InfoFormat(Resources._0_request_invoked_for_order_1, Resources.Replace_order, order);

            return true;
        }

        /// <summary>
        /// Follows the same checks as ReplaceOrder, but does no status check and passes no new
        /// values. DeleteOrder is not wrapped in try, so any exception it raises reaches the
        /// caller.
        /// </summary>
        public override bool CancelOrder(Order order)
        {
            if (order.SimpleStatus == SimpleOrderStatus.Finished) return false;
            if (_xtapi.InvokeRequired) return (bool)_xtapi.Invoke(new Func<Order, bool>(CancelOrder), new object[] { order });

            var keypair = Instrument.Orders;

            if (!keypair.ContainsKey(order.OrderID))
            {
                _logger.ErrorFormat(Resources._0_could_not_find_order_1, Resources.Gatekeeper, order);
                return false;
            }

            TTOrderObj orderOjb = _xtapi.OrderSet.SiteKeyLookup[order.NativeOrderID];
            if (orderOjb == null)
            {
                _logger.ErrorFormat(Resources._0_could_not_find_order_1, Resources.Adapter, order);
                return false;
            }

            orderOjb.DeleteOrder();
            order.IsPending = true;

            _logger.InfoFormat(Resources._0_request_invoked_for_order_1, Resources.Cancel, order);

            return true;
        }

        /// <summary>
        /// Returns Price.Empty without a null object or a price the instrument does not mark as
        /// tradable. Otherwise it converts the string to ticks and back to both a display string
        /// and a double, so the result carries the instrument's own formatting.
        /// </summary>
        public override Price GetPrice(string price)
        {
            if (InstrObj == null) return Price.Empty;

            return _xtapi.SendOrExecute(() =>
            {
                if (!CStyle.ConvertBoolean(InstrObj.IsTradablePrice[price]))
                    return Price.Empty;
                int ticks = InstrObj.TickPrice[price, 0, "&"];
                string strPrice = InstrObj.TickPrice[ticks, 0, "$"];
                double dblPrice = InstrObj.TickPrice[ticks, 0, "#"];
                return CreatePrice(strPrice, dblPrice);
            });
        }

        public override Price GetPrice(string price, RoundingOption roundingOption)
        {
            // Boxing lets the string and double overloads share one path, which passes the value
            // to RoundPrice unchanged.
            return GetPrice((object)price, roundingOption);
        }

        public override Price GetPrice(double price, RoundingOption roundingOption)
        {
            return GetPrice((object)price, roundingOption);
        }

        /// <summary>
        /// An undefined or unknown rounding option throws InvalidEnumArgumentException before any
        /// instrument call. RoundPrice yields a tick count, and GetPrice(int) turns that into a
        /// Price. A COMException or a missing Alias gives Price.Empty.
        /// </summary>
        private Price GetPrice(object price, RoundingOption roundingOption)
        {
            if (InstrObj == null) return Price.Empty;
            var roundType = default(enumRoundPriceType);
            switch (roundingOption)
            {
                case RoundingOption.Up:
                    roundType = enumRoundPriceType.ROUND_UP;
                    break;
                case RoundingOption.Down:
                    roundType = enumRoundPriceType.ROUND_DOWN;
                    break;
                case RoundingOption.Closest:
                    roundType = enumRoundPriceType.ROUND_NEAREST;
                    break;
                case RoundingOption.Undefined:
                default:
                    throw new InvalidEnumArgumentException("roundingOption", (int)roundingOption, typeof(RoundingOption));
            }
            return _xtapi.SendOrExecute<dynamic>(() =>
            {
                if (InstrObj != null && InstrObj.Alias != null)
                {
                    try { return GetPrice(InstrObj.RoundPrice[price, roundType, "&"]); }
                    catch (COMException) { }
                }
                return Price.Empty;
            });
        }

        /// <summary>
        /// Asks the instrument for the tick that lies priceIncrements ticks from the given price,
        /// then builds that price. A COMException or a missing instrument object gives Price.Empty.
        /// </summary>
        public override Price GetPrice(Price price, int priceIncrements)
        {
            return _xtapi.SendOrExecute<dynamic>(() =>
            {
                if (InstrObj != null && InstrObj.Alias != null)
                {
                    try { return GetPrice(InstrObj.TickPrice[price.Decimal.Value, priceIncrements, "&"]); }
                    catch (COMException) { }
                }
                return Price.Empty;
            });
        }

        /// <summary>
        /// Has no null check of its own; each caller checks InstrObj before calling it.
        /// </summary>
        private Price GetPrice(int ticks)
        {
            string symbol = InstrObj.TickPrice[ticks, 0, "$"];
            double dblPrice = InstrObj.TickPrice[ticks, 0, "#"];
            return CreatePrice(symbol, dblPrice);
        }

        /// <summary>Put updated field values into the GK.</summary>
        public void OnUpdate()
        {
            // Throws rather than dispatching when _xtapi.InvokeRequired is true. The Pop calls
            // below must follow the order of the field string exactly, so adding a field means
            // adding a Pop at the same position.
            if (_xtapi.InvokeRequired) throw new InvalidOperationException("Cross-thread operation not valid");
            var popper = InstrObj.GetValues("MIBid#, MIBid$, MIAsk#, MIAsk$, Last#, Last$, Settle#, Settle$, Change#, Change$, MIBidQty, MIAskQty, LastQty, Status&, Volume, High#, High$, Low#, Low$, Open#, Open$, ULimit#, ULimit$, LLimit#, LLimit$");
            double? bidValue = popper.Pop();
            string bidStr = popper.Pop();
            double? askValue = popper.Pop();
            string askStr = popper.Pop();
            double? lastValue = popper.Pop();
            string lastStr = popper.Pop();
            double? setValue = popper.Pop();
            string setStr = popper.Pop();
            double? changeValue = popper.Pop();
            string changeStr = popper.Pop();
            int? bidQty = popper.Pop();
            int? askQty = popper.Pop();
            int? lastQty = popper.Pop();
            int? status = popper.Pop();
            int? volume = popper.Pop();
            double? highValue = popper.Pop();
            string highStr = popper.Pop();
            double? lowValue = popper.Pop();
            string lowStr = popper.Pop();
            double? openValue = popper.Pop();
            string openStr = popper.Pop();
            double? ULimitValue = popper.Pop();
            string ULimitStr = popper.Pop();
            double? LLimitValue = popper.Pop();
            string LLimitStr = popper.Pop();
            Bid = CreatePrice(bidStr, bidValue);
            // Missing quantities and volume become 0 through GetValueOrDefault before the cast to
            // uint.
            BidQuantity = (uint)bidQty.GetValueOrDefault();
            Ask = CreatePrice(askStr, askValue);
            AskQuantity = (uint)askQty.GetValueOrDefault();
            Last = CreatePrice(lastStr, lastValue);
            LastQuantity = (uint)lastQty.GetValueOrDefault();
            Settle = CreatePrice(setStr, setValue);
            Change = CreatePrice(changeStr, changeValue);
            High = CreatePrice(highStr, highValue);
            Low = CreatePrice(lowStr, lowValue);
            Open = CreatePrice(openStr, openValue);
            HighLimit = CreatePrice(ULimitStr, ULimitValue);
            LowLimit = CreatePrice(LLimitStr, LLimitValue);
            Volume = (uint)volume.GetValueOrDefault();
            // The raw status is cast to the nullable XT enum before mapping, so a missing value
            // reaches the switch as null.
            Status = MapInstrumentStatus((XTInstrumentStatus?)status);

            OnUpdated();
        }

        /// <summary>
        /// Collapses exchange states into fewer instrument states. PreTrading, Trading, FastMarket
        /// and Auction become Open, and PostTrading becomes TradeAtClose. Closed and NonTradeable
        /// become Closed, while PreOpen, Freeze, OpeningAuction, ClosingAuction and Reserve become
        /// PreOpen. Expired stays Expired, and Unknown, null or any other value gives Undefined.
        /// </summary>
        private static InstrumentStatus MapInstrumentStatus(XTInstrumentStatus? status)
        {
            switch (status)
            {
                case XTInstrumentStatus.Unknown:
                    return InstrumentStatus.Undefined;
                case XTInstrumentStatus.PreTrading:
                    return InstrumentStatus.Open;
                case XTInstrumentStatus.Trading:
                    return InstrumentStatus.Open;
                case XTInstrumentStatus.FastMarket:
                    return InstrumentStatus.Open;
                case XTInstrumentStatus.Auction:
                    return InstrumentStatus.Open;
                case XTInstrumentStatus.PostTrading:
                    return InstrumentStatus.TradeAtClose;
                case XTInstrumentStatus.Closed:
                    return InstrumentStatus.Closed;
                case XTInstrumentStatus.NonTradeable:
                    return InstrumentStatus.Closed;
                case XTInstrumentStatus.PreOpen:
                    return InstrumentStatus.PreOpen;
                case XTInstrumentStatus.Freeze:
                    return InstrumentStatus.PreOpen;
                case XTInstrumentStatus.Expired:
                    return InstrumentStatus.Expired;
                case XTInstrumentStatus.OpeningAuction:
                    return InstrumentStatus.PreOpen;
                case XTInstrumentStatus.ClosingAuction:
                    return InstrumentStatus.PreOpen;
                case XTInstrumentStatus.Reserve:
                    return InstrumentStatus.PreOpen;
            }
            return InstrumentStatus.Undefined;
        }


        /// <summary>
        /// Throws when _xtapi.InvokeRequired is true. It reads static attributes in one GetValues
        /// call, sets the type, strike, expiry and tick size, then marks the instrument subscribed,
        /// raises the subscription event, pulls the first quotes and may attach depth.
        /// </summary>
        public void OnFound()
        {
            if (_xtapi.InvokeRequired) throw new InvalidOperationException("Cross-thread operation not valid");
            var instrId = Instrument.Identifier;

            var popper = InstrObj.GetValues("CallPut, Strike, ProdType&, ExpirationDate, Expiry, StrikePrecision");
            
            string callPutStr = popper.Pop();
            int? strikeValue = popper.Pop();
            var prodType = (TTProductType)popper.Pop();
            DateTime? expirationDateValue = popper.Pop();
            string expirationDateString = popper.Pop();
            int strikePrecision = popper.Pop();
            
            // The raw strike is divided by its precision. For example, 12500 with precision 100
            // gives 125.0. A null raw strike gives a null strike, and a precision of 0 gives a
            // non-finite double rather than an exception.
            double? strike = (double?)strikeValue / strikePrecision;
            switch (callPutStr)
            {
                case "C":
                    Writer.CallPut = CallPut.Call;
                    break;
                case "P":
                    Writer.CallPut = CallPut.Put;
                    break;
                default:
                    Writer.CallPut = CallPut.Undefined;
                    break;
            }
            
            // Built from the product and the expiry string, this names the future that an option
            // of this product and expiry settles into.
            string underlyingFuture = InstrObj.Product + " " + expirationDateString;
            switch (prodType)
            {
                case TTProductType.TT_PROD_FUTURE:
                    Writer.Type = InstrumentType.Future;
                    // A future records itself as subscribed, then hands its instrument to every
                    // option still waiting on it whose weak reference is alive. It then removes
                    // the waiting list so those options are not linked again.
                    _xtapi.FuturesSubscribed[instrId] = _xtapi.WeakReferenceTable[this];
                    List<WeakReference<XTAPIAdapterInstrument>> optionsNeedingFuture;
                    if (!_xtapi.OptionsNeedingFuture.TryGetValue(instrId, out optionsNeedingFuture)) { break; }
                    foreach (var inst in optionsNeedingFuture
                            .Select(instRef => new { instRef, inst = instRef.Target })
                            .Where(e => e.inst != null)
                            .Select(e => e.inst))
                    {
                        ((IInstrumentGreek)(object)inst.Instrument).Underlying = Instrument;
                    }
                    _xtapi.OptionsNeedingFuture.Remove(instrId);
                    break;
                case TTProductType.TT_PROD_FSPREAD:
                    Writer.Type = InstrumentType.FSpread;
                    break;
                // An option links to its future when that future is already subscribed and still
                // alive. If the future's entry exists but its target has been collected, nothing
                // is linked.
                case TTProductType.TT_PROD_OPTION:
                    Writer.Type = InstrumentType.Option;
                    Writer.Strike = strike;
                    var futureIdentifier = InstrObj.Exchange.GetIdentifier("FUTURE", InstrObj.Product, underlyingFuture);
                    WeakReference<XTAPIAdapterInstrument> futureRef;
                    if (_xtapi.FuturesSubscribed.TryGetValue(futureIdentifier, out futureRef))
                    {
                        var inst = futureRef.Target;
                        if (inst != null) ((IInstrumentGreek)(object)Instrument).Underlying = inst.Instrument;
                    }
                    else
                    {
                        // Otherwise the option joins the waiting list for that future. Only the
                        // first option that finds no earlier attempt creates, attaches and opens
                        // the future. Any later option, whether or not that attempt is still
                        // outstanding, signals underlying not found, but stays queued.
                        _xtapi.OptionsNeedingFuture.GetOrAdd(futureIdentifier, _ => new List<WeakReference<XTAPIAdapterInstrument>>()).Add(_xtapi.WeakReferenceTable[this]);
                        if (_xtapi.AttemptedFutures.ContainsKey(futureIdentifier))
                        {
                            OnUnderlyingNotFound();
                        }
                        else
                        {
                            TTInstrObj underlyingInstrObj = futureIdentifier.CreateInstrObj();
                            _xtapi.AttemptedFutures[futureIdentifier] = _xtapi.WeakReferenceTable[this];
                            _xtapi.InstrumentNotifyOrders.AttachInstrument(underlyingInstrObj);
                            _xtapi.InstrumentNotifyTopOfBook.AttachInstrument(underlyingInstrObj);
                            underlyingInstrObj.Open(1);
                        }
                    }
                    break;
                default:
                    Writer.Type = InstrumentType.Undefined;
                    break;
            }

            // A missing expiry becomes DateTime.MinValue.
            Writer.Expiry = expirationDateValue ?? new DateTime();
            Writer.Attributes = InstrAttr.InstrAttrAvailable;
            // Rounding 0 up gives a base tick. The difference between the prices one and two ticks
            // from it is one tick. For example, 0.25 and 0.50 give an increment of 0.25.
            int p = InstrObj.RoundPrice[0, enumRoundPriceType.ROUND_UP, null];
            double tickPriceZero = InstrObj.TickPrice[p, 1, "#"];
            double tickPriceOne = InstrObj.TickPrice[p, 2, "#"];
            Writer.PriceIncrement = (tickPriceOne - tickPriceZero);
            Writer.IsTotalDesiredQuantitySupported = false;
            // The Subscribed state is set here because EnableDepthUpdates attaches depth only when
            // the state is already Subscribed.
            DiscoveryState = DiscoveryState.Subscribed;
            _xtapi.RaiseInstrumentSubscribed(Instrument);

            OnUpdate();
            if (_bestOnly) EnableDepthUpdates();
        }

        /// <summary>
        /// Raises the same event as a successful discovery, so listeners tell the two outcomes
        /// apart by DiscoveryState.
        /// </summary>
        public void OnNotFound()
        {
            DiscoveryState = DiscoveryState.NotFound;
            _xtapi.RaiseInstrumentSubscribed(Instrument);
        }

        /// <summary>
        /// Yields nothing when the string array is null. Both arrays are flattened in row-major
        /// order, three columns per row: price, then two quantities. Buy takes the first quantity
        /// from the string array and Sell the second, and each double row is consumed at the same
        /// width. Rows missing a price or a quantity are skipped. The price keeps its sign but
        /// loses leading zeros, so "0098" becomes "98" and "000" becomes "0".
        /// </summary>
        private IEnumerable<KeyValuePair<Price, uint>> EnumerateDepthList(object[,] dataStr, object[,] dataDbl, Side side)
        {
            if (dataStr != null)
            {
                var popperStr = new Popper<dynamic>(dataStr.Cast<object>());
                var popperDbl = new Popper<dynamic>(dataDbl.Cast<object>());

                // The row count comes from the string array alone, so the double array is expected
                // to have the same shape.
                for (int i = 0, count = dataStr.GetLength(0); i < count; ++i)
                {
                    string priceStr = popperStr.Pop();
                    double? priceDbl = popperDbl.Pop();
                    uint? qty;
                    if (side == Side.Buy)
                    {
                        qty = (uint?)popperStr.Pop();
                        popperStr.Pop();
                    }
                    else
                    {
                        popperStr.Pop();
                        qty = (uint?)popperStr.Pop();
                    }
                    popperDbl.Pop();
                    popperDbl.Pop();

                    if (priceStr == null || !priceDbl.HasValue || !qty.HasValue) continue;
                    priceStr = (priceStr[0] == '-' ? "-" : "") + priceStr.TrimStart('-', '0');
                    if (priceStr == "") priceStr = "0";
                    yield return MakePair.Do(CreatePrice(priceStr, priceDbl.Value), qty.Value);
                }
            }
        }

        /// <summary>
        /// Throws when _xtapi.InvokeRequired is true. It reads four arrays in one call and wraps
        /// them in four lazy sequences, each choosing a quantity column by side. Those sequences
        /// read the arrays only when they are enumerated, not when they are assigned.
        /// </summary>
        public void OnDepthUpdate(TTInstrNotify pNotify)
        {
            if (_xtapi.InvokeRequired) throw new InvalidOperationException("Cross-thread operation not valid");
            var popper = InstrObj.GetValues("PriceDepth(0), PriceDepth#(0), IPriceDepth(0), IPriceDepth#(0)");

            object[,] bidsStr = popper.Pop();
            object[,] bidsDbl = popper.Pop();
            object[,] asksStr = popper.Pop();
            object[,] asksDbl = popper.Pop();

            var depthLists = new DepthLists
            (
                EnumerateDepthList(bidsStr, bidsDbl, Side.Sell),
                EnumerateDepthList(bidsStr, bidsDbl, Side.Buy),
                EnumerateDepthList(asksStr, asksDbl, Side.Sell),
                EnumerateDepthList(asksStr, asksDbl, Side.Buy)
            );

            Writer.Depth = depthLists;
        }

        /// <summary>
        /// Requires the instrument to implement IInstrumentGreek, or the cast throws. OnFound calls
        /// it for an option whose future has already been requested.
        /// </summary>
        public void OnUnderlyingNotFound()
        {
            ((IInstrumentGreek)(object)Instrument).SignalUnderlyingNotFound();
        }

        /// <summary>
        /// The body runs through _xtapi.PostOrExecute. The flag is always set, but depth is
        /// attached only after discovery; before that, OnFound attaches it because the flag is
        /// true.
        /// </summary>
        public override void EnableDepthUpdates()
        {
            _xtapi.PostOrExecute(() =>
            {
                _bestOnly = true;
                if (DiscoveryState == DiscoveryState.Subscribed) _xtapi.InstrumentNotifyDepth.AttachInstrument(InstrObj);
            });
        }

        /// <summary>
        /// Clearing the flag also stops a later OnFound from attaching depth. Depth is detached now
        /// only if the instrument is already subscribed.
        /// </summary>
        public override void DisableDepthUpdates()
        {
            _xtapi.PostOrExecute(() =>
            {
                _bestOnly = false;
                if (DiscoveryState == DiscoveryState.Subscribed) _xtapi.InstrumentNotifyDepth.DetachInstrument(InstrObj);
            });
        }
    }
}
