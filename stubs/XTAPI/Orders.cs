// Stand-in for the gateway's session and order objects (see Gateway.cs): TTGate, the customer
// profiles, TTOrderProfile, TTOrderSet, TTOrderObj, TTFillObj and TTOrderTrackerObj.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;
using BRINENOR.GK3.Adapters.XTAPI_Adapter;

namespace XTAPI
{
    public delegate void _ITTGateEvents_OnStatusUpdateEventHandler(int lHintMask, string sText);
    public delegate void _ITTOrderSetEvents_OnOrderActionRejectedEventHandler(TTOrderObj pNewOrderObj, TTOrderObj pOldOrderObj, string sSiteOrderKey, enumOrderNotifyState orderState, enumOrderAction orderAction, int lRejectQty, string sRejectMsg);
    public delegate void _ITTOrderSetEvents_OnOrderDeletedEventHandler(TTOrderObj pNewOrderObj, TTOrderObj pOldOrderObj, string sSiteOrderKey, enumOrderNotifyState orderState, enumOrderAction orderAction, int lDelQty);
    public delegate void _ITTOrderSetEvents_OnOrderFilledEventHandler(TTOrderObj pNewOrderObj, TTOrderObj pOldOrderObj, string sSiteOrderKey, enumOrderNotifyState orderState, int lFillQty);
    public delegate void _ITTOrderSetEvents_OnOrderSubmittedEventHandler(TTOrderObj pNewOrderObj, TTOrderObj pOldOrderObj, string sSiteOrderKey, enumOrderAction orderAction, int lWrkQty, string sOrderType, string sOrderTraits);
    public delegate void _ITTOrderSetEvents_OnOrderUpdatedEventHandler(TTOrderObj pNewOrderObj, TTOrderObj pOldOrderObj, string sSiteOrderKey, enumOrderNotifyState orderState, enumOrderAction orderAction, int lWrkQty, string sOrderType, string sOrderTraits);

    internal sealed class CustomerProfile : ITTCustomerProfile
    {
        public CustomerProfile(string customer, string acct, string acctType, string giveUp, string fft2, string fft3)
        {
            Customer = customer; Acct = acct; AcctType = acctType; GiveUp = giveUp; FFT2 = fft2; FFT3 = fft3;
        }

        public string Customer { get; private set; }
        public string Acct { get; private set; }
        public string AcctType { get; private set; }
        public string GiveUp { get; private set; }
        public string FFT2 { get; private set; }
        public string FFT3 { get; private set; }
    }

    /// <summary>
    /// The gateway session: tells once that it is available and that the customer list is there.
    /// </summary>
    public class TTGate
    {
        private readonly Dispatcher _dispatcher = Dispatcher.CurrentDispatcher;
        private bool _shutdown;

        public TTGate()
        {
            foreach (var status in new[] { enumGateStatus.GATE_XT_AVAILABLE, enumGateStatus.GATE_XT_CUSTLIST })
                Gateway.Post(_dispatcher, () => { if (!_shutdown) OnStatusUpdate?.Invoke((int)status, status.ToString()); });
        }

        public event _ITTGateEvents_OnStatusUpdateEventHandler OnStatusUpdate;

        public object Customers { get { return Gateway.Customers.Select(x => x.Customer).ToArray(); } }

        public object CustomerDefaults { get { return Gateway.Customers.Cast<object>().ToArray(); } }

        /// <summary>
        /// The gateway's instruments, not opened: exchange, product type, product and contract.
        /// </summary>
        public object Instruments
        {
            get { lock (Gateway.Sync) return Gateway.Instruments.Select(x => new TTInstrObj { Exchange = x.Exchange, ProdType = x.ProdType, Product = x.Product, Contract = x.Contract }).ToArray(); }
        }

        public TTOrderSetCollection OrderSetCollection { get { return new TTOrderSetCollection(); } }

        public void Shutdown() { _shutdown = true; }
    }

    /// <summary>
    /// The open order sets that hold order trackers nobody has read yet.
    /// </summary>
    public class TTOrderSetCollection
    {
        public bool HasUpdated { get { return FirstUpdatedOrderSet != null; } }

        public TTOrderSet FirstUpdatedOrderSet
        {
            get { lock (Gateway.Sync) return Gateway.OrderSets.FirstOrDefault(x => x.Trackers.Count > 0); }
        }
    }

    public class TTOrderProfile
    {
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>();

        public string Customer { get; set; }
        public TTInstrObj Instrument { get; set; }

        /// <summary>
        /// One key with its value, or comma-separated keys with an object[] of values.
        /// </summary>
        public void Set(string keys, object value)
        {
            var names = keys.Split(',').Select(x => x.Trim()).ToArray();
            for (int i = 0; i < names.Length; i++)
                Values[names[i]] = names.Length == 1 ? value : ((object[])value)[i];
        }

        public dynamic this[string key] { get { object value; return Values.TryGetValue(key, out value) ? value : null; } }
    }

    public class TTOrderTrackerObj
    {
        public int HasOldOrder { get; internal set; }
        public TTOrderObj NewOrder { get; internal set; }
    }

    /// <summary>
    /// An order as it stood when this object was made.
    /// </summary>
    public class TTOrderObj
    {
        private readonly SimOrder _order;
        private readonly Dictionary<string, object> _values;

        internal TTOrderObj(SimOrder order, Dictionary<string, object> values) { _order = order; _values = values; }

        public TTInstrObj Instrument { get { return _order.InstrObj; } }

        public dynamic this[string keys] { get { return Gateway.Values(keys, key => _values[key]); } }

        public TTOrderProfile CreateOrderProfile
        {
            get
            {
                var profile = new TTOrderProfile { Customer = _order.Customer, Instrument = _order.InstrObj };
                profile.Set("SiteOrderKey", _order.Key);
                return profile;
            }
        }

        public void DeleteOrder()
        {
            lock (Gateway.Sync)
            {
                var old = _order.Snapshot();
                if (!_order.IsWorking)
                {
                    Gateway.Raise(set => set.RaiseActionRejected(old, old, enumOrderAction.ORD_ACTION_DELETE, "Order not working"));
                    return;
                }
                int qty = _order.Wrk;
                _order.Wrk = 0;
                _order.Status = TTOrdStatus.Deleted;
                var now = _order.Snapshot();
                Gateway.Raise(set => set.RaiseDeleted(now, old, _order.Key, qty));
            }
        }
    }

    public class TTFillObj
    {
        private readonly Dictionary<string, object> _values;

        internal TTFillObj(TTInstrObj instrument, Dictionary<string, object> values) { Instrument = instrument; _values = values; }

        public TTInstrObj Instrument { get; private set; }

        public dynamic this[string keys] { get { return Gateway.Values(keys, key => _values[key]); } }
    }

    /// <summary>
    /// Sends orders and reports what happens to every order of the gateway.
    /// </summary>
    public class TTOrderSet : ITTOrderSet
    {
        private readonly Dispatcher _dispatcher = Dispatcher.CurrentDispatcher;
        internal readonly Queue<TTOrderTrackerObj> Trackers = new Queue<TTOrderTrackerObj>();

        public int EnableOrderFillData { get; set; }
        public int EnableOrderUpdateData { get; set; }
        public int EnableOrderSend { get; set; }
        public enumOrderStatusNotifyMode OrderStatusNotifyMode { get; set; }

        public event _ITTOrderSetEvents_OnOrderActionRejectedEventHandler OnOrderActionRejected;
        public event _ITTOrderSetEvents_OnOrderDeletedEventHandler OnOrderDeleted;
        public event _ITTOrderSetEvents_OnOrderFillDataEventHandler OnOrderFillData;
        public event _ITTOrderSetEvents_OnOrderFilledEventHandler OnOrderFilled;
        public event _ITTOrderSetEvents_OnOrderFillBlockStartEventHandler OnOrderFillBlockStart;
        public event _ITTOrderSetEvents_OnOrderFillBlockEndEventHandler OnOrderFillBlockEnd;
        public event _ITTOrderSetEvents_OnOrderRejectedEventHandler OnOrderRejected;
        public event _ITTOrderSetEvents_OnOrderSetUpdateEventHandler OnOrderSetUpdate;
        public event _ITTOrderSetEvents_OnOrderSubmittedEventHandler OnOrderSubmitted;
        public event _ITTOrderSetEvents_OnOrderUpdatedEventHandler OnOrderUpdated;

        /// <summary>
        /// Joins the gateway; the orders it already holds come as new orders in one update.
        /// </summary>
        public void Open(object bEnableOrderSend)
        {
            lock (Gateway.Sync)
            {
                Gateway.OrderSets.Add(this);
                foreach (var order in Gateway.Orders.Values)
                    Track(order.Snapshot());
            }
        }

        public void Close()
        {
            lock (Gateway.Sync)
                Gateway.OrderSets.Remove(this);
        }

        void ITTOrderSet.Set(object vKey, object newVal) { throw new NotSupportedException(); }

        /// <summary>
        /// Sends a new order and returns 1. A profile without a known customer or a found
        /// instrument throws. The exchange answers on the gateway's next step: OnOrderSubmitted, or
        /// OnOrderRejected for an order it refuses.
        /// </summary>
        public int this[TTOrderProfile profile]
        {
            get
            {
                lock (Gateway.Sync)
                {
                    var account = Gateway.Customers.FirstOrDefault(x => x.Customer == profile.Customer);
                    var instrument = profile.Instrument == null ? null : profile.Instrument.Sim;
                    if (EnableOrderSend == 0 || account == null || instrument == null)
                        throw new ArgumentException("Order refused: sending disabled, unknown customer or instrument not found", "profile");
                    var values = profile.Values;
                    Func<string, object> get = key => { object value; return values.TryGetValue(key, out value) ? value : null; };
                    var order = new SimOrder
                    {
                        Key = Gateway.NextOrderKey(), Customer = profile.Customer, Account = account, Instrument = instrument, InstrObj = profile.Instrument,
                        Qty = Convert.ToInt32(get("Qty")), IsBuy = Convert.ToBoolean(get("IsBuy")), OrderType = (string)get("OrderType"),
                        IsStop = Convert.ToBoolean(get("IsStop")), IsGTC = Convert.ToBoolean(get("IsGTC")), IsGTD = Convert.ToBoolean(get("IsGTD")),
                        Expiry = (DateTime?)get("Expiry")
                    };
                    order.Wrk = order.Qty;
                    Gateway.Orders.Add(order.Key, order);
                    profile.Set("SiteOrderKey", order.Key);
                    string reject = Price(order, get("Limit#"), order.OrderType == "L", out order.Limit) ?? Price(order, get("Stop#"), order.IsStop, out order.Stop);
                    if (order.Qty <= 0) reject = "Invalid quantity";
                    if (reject != null)
                    {
                        order.Wrk = 0;
                        order.Status = TTOrdStatus.Rejected;
                        order.Msg = reject;
                        var rejected = order.Snapshot();
                        Gateway.Answers.Add(() => Gateway.Raise(set => set.Post(() => set.OnOrderRejected?.Invoke(rejected))));
                        return 1;
                    }
                    var added = order.Snapshot();
                    int wrk = order.Wrk;
                    Gateway.Answers.Add(() => Gateway.Raise(set => set.Track(added) && set.Post(() => set.OnOrderSubmitted?.Invoke(added, added, order.Key, enumOrderAction.ORD_ACTION_ADD, wrk, order.OrderType, ""))));
                    return 1;
                }
            }
        }

        private static string Price(SimOrder order, object price, bool needed, out int ticks)
        {
            ticks = 0;
            if (!needed) return null;
            if (price == null || !order.Instrument.IsOnTick(price)) return "Price not on the instrument's tick";
            ticks = (int)order.Instrument.ToTicks(price);
            return null;
        }

        /// <summary>
        /// Changes the quantity ("Qty") or the limit ("Price#") of the working order whose
        /// "SiteOrderKey" the profile holds.
        /// </summary>
        public void UpdateOrder(TTOrderProfile pOrderProfile, int bCancelReplace = 0)
        {
            lock (Gateway.Sync)
            {
                var order = Gateway.Orders[(string)pOrderProfile["SiteOrderKey"]];
                var old = order.Snapshot();
                object qty = pOrderProfile["Qty"], price = pOrderProfile["Price#"];
                int newQty = qty == null ? order.Qty : Convert.ToInt32(qty), limit = order.Limit;
                string reject = !order.IsWorking ? "Order not working" : newQty <= order.Filled ? "Quantity not above the filled quantity"
                    : price == null ? null : Price(order, price, order.OrderType == "L", out limit);
                if (reject != null)
                {
                    Gateway.Raise(set => set.RaiseActionRejected(old, old, enumOrderAction.ORD_ACTION_CHANGE, reject));
                    return;
                }
                order.Qty = newQty;
                order.Wrk = newQty - order.Filled;
                if (order.OrderType == "L") order.Limit = limit;
                var now = order.Snapshot();
                int wrk = order.Wrk;
                Gateway.Raise(set => set.Post(() => set.OnOrderUpdated?.Invoke(now, old, order.Key, enumOrderNotifyState.ORD_STATE_WORKING, enumOrderAction.ORD_ACTION_CHANGE, wrk, order.OrderType, "")));
            }
        }

        /// <summary>
        /// Takes up the trackers that an order set still holds.
        /// </summary>
        public void Update(TTOrderSet orderSet)
        {
            lock (Gateway.Sync)
                orderSet.Trackers.Clear();
        }

        public Indexed<string, TTOrderObj> SiteKeyLookup { get { return new Indexed<string, TTOrderObj>(Lookup); } }

        object ITTOrderSet.get_SiteKeyLookup(string sSiteKey) { return Lookup(sSiteKey); }

        private static TTOrderObj Lookup(string key)
        {
            SimOrder order;
            lock (Gateway.Sync)
                return Gateway.Orders.TryGetValue(key, out order) ? order.Snapshot() : null;
        }

        public TTOrderTrackerObj NextOrderTracker
        {
            get { lock (Gateway.Sync) return Trackers.Count > 0 ? Trackers.Dequeue() : null; }
        }

        public IEnumerator GetEnumerator()
        {
            lock (Gateway.Sync)
                return Gateway.Orders.Values.Select(x => x.Snapshot()).ToList().GetEnumerator();
        }

        internal bool Post(Action action) { return Gateway.Post(_dispatcher, action); }

        private bool Track(TTOrderObj order)
        {
            Trackers.Enqueue(new TTOrderTrackerObj { NewOrder = order });
            return Post(() => OnOrderSetUpdate?.Invoke(this));
        }

        internal bool RaiseActionRejected(TTOrderObj now, TTOrderObj old, enumOrderAction action, string message)
        {
            var state = (int)now["Wrk"] > 0 ? enumOrderNotifyState.ORD_STATE_WORKING : enumOrderNotifyState.ORD_STATE_COMPLETED;
            return Post(() => OnOrderActionRejected?.Invoke(now, old, (string)now["SiteOrderKey"], state, action, (int)now["Wrk"], message));
        }

        internal bool RaiseDeleted(TTOrderObj now, TTOrderObj old, string key, int qty)
        {
            return Post(() => OnOrderDeleted?.Invoke(now, old, key, enumOrderNotifyState.ORD_STATE_COMPLETED, enumOrderAction.ORD_ACTION_DELETE, qty));
        }

        internal bool RaiseFill(TTFillObj fill, TTOrderObj now, TTOrderObj old, string key, enumOrderNotifyState state, int qty)
        {
            return EnableOrderFillData == 0 || Post(() =>
            {
                OnOrderFillData?.Invoke(fill);
                OnOrderFilled?.Invoke(now, old, key, state, qty);
            });
        }
    }
}
