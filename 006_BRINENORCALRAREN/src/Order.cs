using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reactive.Disposables;
using System.Security;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// An order on an instrument: one made here, whose OrderID comes from Core.NextOrderID, or one
    /// that an adapter reports, whose OrderID is its native ID. The adapter drives its life through
    /// SetNew, Update, UpdateStatus, ProcessFill(s) and the Do* calls; each call changes the order
    /// first and then raises its events, which the instrument passes on. Orders are told apart by
    /// reference.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    public class Order : INotifyPropertyChanged
    {
        private readonly object _mutex = new object();
        private readonly List<FillData> _fills = new List<FillData>();
        private NotifyCollectionChangedEventHandler _fillsChanged;

        private string _nativeOrderID;
        private OrderStatus _status;
        private SimpleOrderStatus _simpleStatus;
        private uint _baseQuantity;
        private uint _workingQuantity;
        private uint _fillQuantity;
        private Price _limitPrice;
        private Price _stopPrice;
        private DateTime _sendTime;
        private DateTime _changeTime;
        private bool _isPending;
        private bool _isStale;

        /// <summary>
        /// A local order at one price, good till cancelled.
        /// </summary>
        public Order(IInstrument instrument, Account account, Side side, OrderType type, uint quantity, OrderSource source, string sourceName, Price price)
            : this(instrument, account, side, type, quantity, source, sourceName, price, Price.Empty, default(DateTime), TimeInForce.GTC, 0)
        {
        }

        /// <summary>
        /// A local order. It works no quantity until the adapter reports it submitted.
        /// </summary>
        public Order(IInstrument instrument, Account account, Side side, OrderType type, uint quantity, OrderSource source, string sourceName, Price limitPrice, Price stopPrice, DateTime expiry, TimeInForce timeInForce, uint totalDesiredQuantity)
            : this(Core.NextOrderID, null, DateTime.Now, instrument, account, side, type, OrderStatus.New, SimpleOrderStatus.New, quantity, 0, limitPrice, stopPrice, timeInForce, source, expiry)
        {
            _sendTime = default(DateTime);
            SourceName = sourceName;
        }

        /// <summary>
        /// An order that the adapter found on the server.
        /// </summary>
        public Order(string nativeOrderID, DateTime time, IInstrument instrument, Account account, Side side, OrderType type, SimpleOrderStatus status, uint baseQuantity, uint workingQuantity, Price limitPrice, Price stopPrice, TimeInForce timeInForce, OrderSource source)
            : this(nativeOrderID, time, instrument, account, side, type, status, baseQuantity, workingQuantity, limitPrice, stopPrice, timeInForce, source, default(DateTime))
        {
        }

        /// <summary>
        /// An order that the adapter found on the server, with its expiry.
        /// </summary>
        public Order(string nativeOrderID, DateTime time, IInstrument instrument, Account account, Side side, OrderType type, SimpleOrderStatus status, uint baseQuantity, uint workingQuantity, Price limitPrice, Price stopPrice, TimeInForce timeInForce, OrderSource source, DateTime expiry)
            : this(new OrderID(nativeOrderID), nativeOrderID, time, instrument, account, side, type, StatusOf(status, 0, baseQuantity), status, baseQuantity, workingQuantity, limitPrice, stopPrice, timeInForce, source, expiry)
        {
        }

        /// <exception cref="InvalidOperationException">The order neither buys nor sells.</exception>
        private Order(OrderID orderID, string nativeOrderID, DateTime time, IInstrument instrument, Account account, Side side, OrderType type, OrderStatus status, SimpleOrderStatus simpleStatus, uint baseQuantity, uint workingQuantity, Price limitPrice, Price stopPrice, TimeInForce timeInForce, OrderSource source, DateTime expiry)
        {
            if (side != Side.Buy && side != Side.Sell)
                throw new InvalidOperationException("An order must either buy or sell");

            OrderID = orderID;
            _nativeOrderID = nativeOrderID;
            _sendTime = time;
            _changeTime = time;
            Instrument = instrument;
            Account = account;
            Side = side;
            Type = type;
            _status = status;
            _simpleStatus = simpleStatus;
            _baseQuantity = baseQuantity;
            _workingQuantity = workingQuantity;
            _limitPrice = limitPrice;
            _stopPrice = stopPrice;
            TimeInForce = timeInForce;
            Source = source;
            Expiry = expiry;
        }

        #region Properties

        public OrderID OrderID { get; private set; }
        public string NativeOrderID { get { return _nativeOrderID; } }
        public IInstrument Instrument { get; private set; }
        public Account Account { get; private set; }
        public Side Side { get; private set; }
        public OrderType Type { get; private set; }
        public TimeInForce TimeInForce { get; private set; }
        public OrderSource Source { get; private set; }
        public string SourceName { get; private set; }
        public DateTime Expiry { get; private set; }
        public OrderStatus Status { get { return _status; } }
        public SimpleOrderStatus SimpleStatus { get { return _simpleStatus; } }
        public uint BaseQuantity { get { return _baseQuantity; } }
        public uint WorkingQuantity { get { return _workingQuantity; } }
        public uint FillQuantity { get { return _fillQuantity; } }
        public Price LimitPrice { get { return _limitPrice; } }
        public Price StopPrice { get { return _stopPrice; } }
        public DateTime SendTime { get { return _sendTime; } }
        public DateTime ChangeTime { get { return _changeTime; } }

        /// <summary>
        /// The colour the order is shown in, which adapters may pass to the server.
        /// </summary>
        public Color Color { get; set; }

        /// <summary>
        /// True while a request for this order is on its way to the server.
        /// </summary>
        public bool IsPending
        {
            get { return _isPending; }
            set
            {
                var changed = new List<string>();
                lock (_mutex)
                    Change(ref _isPending, value, nameof(IsPending), changed);
                Notify(changed);
            }
        }

        /// <summary>
        /// True while the adapter has lost track of the order, for instance while disconnected.
        /// </summary>
        public bool IsStale
        {
            get { return _isStale; }
            set
            {
                var changed = new List<string>();
                lock (_mutex)
                    Change(ref _isStale, value, nameof(IsStale), changed);
                Notify(changed);
                if (changed.Count != 0)
                    IsStaleChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        #endregion

        #region Events

        public event PropertyChangedEventHandler PropertyChanged;
        public event OrderEventHandler StatusUpdated;
        public event OrderFilledEventHandler Filled;
        public event OrderActionRejectedEventHandler ActionRejected;
        public event OrderRejectedEventHandler Rejected;
        public event OrderEventHandler Deleted;
        public event OrderEventHandler Submitted;
        public event OrderUpdatedEventHandler Updated;
        public event EventHandler IsStaleChanged;

        #endregion

        /// <summary>
        /// True when the order names an instrument and a quantity, and a limit order a valid price.
        /// </summary>
        public bool IsValid()
        {
            return Instrument != null && BaseQuantity > 0 && (Type != OrderType.Limit || LimitPrice.IsValid);
        }

        public bool Replace(uint quantity, Price price)
        {
            return Instrument.ReplaceOrder(this, quantity, price);
        }

        public bool Cancel()
        {
            return Instrument.CancelOrder(this);
        }

        /// <summary>
        /// Hands out the fills so far and subscribes the handler to the fills that follow, with
        /// nothing lost or given twice in between. Disposing the result unsubscribes.
        /// </summary>
        public IDisposable SubscribeFills(NotifyCollectionChangedEventHandler handler, out ICollection<FillData> current)
        {
            lock (_mutex)
            {
                current = _fills.ToList();
                _fillsChanged += handler;
            }
            return Disposable.Create(() =>
            {
                lock (_mutex)
                    _fillsChanged -= handler;
            });
        }

        #region Calls from the adapter

        /// <summary>
        /// The adapter has sent the order; it waits for the server's acknowledgement.
        /// </summary>
        public void SetNew(DateTime sendTime, string nativeID)
        {
            var changed = new List<string>();
            lock (_mutex)
            {
                Change(ref _nativeOrderID, nativeID, nameof(NativeOrderID), changed);
                Change(ref _sendTime, sendTime, nameof(SendTime), changed);
                Change(ref _changeTime, sendTime, nameof(ChangeTime), changed);
                Change(ref _status, OrderStatus.PendingSubmission, nameof(Status), changed);
            }
            Notify(changed);
            StatusUpdated?.Invoke(this, new OrderEventArgs(this));
        }

        public void SetNativeID(string nativeID)
        {
            var changed = new List<string>();
            lock (_mutex)
                Change(ref _nativeOrderID, nativeID, nameof(NativeOrderID), changed);
            Notify(changed);
        }

        public void Update(DateTime time, uint workingQuantity, Price limitPrice)
        {
            Update(time, workingQuantity, limitPrice, _stopPrice);
        }

        public void Update(DateTime time, uint workingQuantity, Price limitPrice, Price stopPrice)
        {
            ApplyUpdate(time, _baseQuantity, workingQuantity, limitPrice, stopPrice);
        }

        public void UpdateStatus(DateTime time, SimpleOrderStatus status)
        {
            var changed = new List<string>();
            lock (_mutex)
            {
                Change(ref _simpleStatus, status, nameof(SimpleStatus), changed);
                Change(ref _status, StatusOf(status, _fillQuantity, _baseQuantity), nameof(Status), changed);
                Change(ref _changeTime, time, nameof(ChangeTime), changed);
            }
            Notify(changed);
            StatusUpdated?.Invoke(this, new OrderEventArgs(this));
        }

        public void ProcessFill(FillData fill, uint remainingWorkingQuantity)
        {
            ProcessFills(new[] { fill }, remainingWorkingQuantity);
        }

        /// <summary>
        /// Books the fills that the order does not hold yet (a fill is known by its key) and sets
        /// the quantity that still works. An order with nothing left to work is filled.
        /// </summary>
        public void ProcessFills(FillData[] fills, uint remainingWorkingQuantity)
        {
            var added = new List<FillData>();
            var changed = new List<string>();
            NotifyCollectionChangedEventHandler fillsChanged;
            lock (_mutex)
            {
                foreach (var fill in fills)
                {
                    if (fill == null || _fills.Contains(fill))
                        continue;
                    _fills.Add(fill);
                    added.Add(fill);
                }
                if (added.Count == 0)
                    return;

                Change(ref _fillQuantity, _fillQuantity + (uint)added.Sum(x => x.Quantity), nameof(FillQuantity), changed);
                Change(ref _workingQuantity, remainingWorkingQuantity, nameof(WorkingQuantity), changed);
                var simpleStatus = remainingWorkingQuantity == 0 ? SimpleOrderStatus.Finished : SimpleOrderStatus.Working;
                Change(ref _simpleStatus, simpleStatus, nameof(SimpleStatus), changed);
                Change(ref _status, StatusOf(simpleStatus, _fillQuantity, _baseQuantity), nameof(Status), changed);
                Change(ref _changeTime, DateTime.Now, nameof(ChangeTime), changed);
                fillsChanged = _fillsChanged;
            }
            Notify(changed);
            foreach (var fill in added)
            {
                fillsChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, fill));
                Filled?.Invoke(this, new OrderFilledEventArgs(this, fill));
            }
            StatusUpdated?.Invoke(this, new OrderEventArgs(this));
        }

        /// <summary>
        /// The server acknowledged the order: what is not filled works.
        /// </summary>
        public void DoSubmitted()
        {
            var changed = new List<string>();
            lock (_mutex)
            {
                Change(ref _workingQuantity, _baseQuantity > _fillQuantity ? _baseQuantity - _fillQuantity : 0, nameof(WorkingQuantity), changed);
                Change(ref _simpleStatus, SimpleOrderStatus.Working, nameof(SimpleStatus), changed);
                Change(ref _status, StatusOf(SimpleOrderStatus.Working, _fillQuantity, _baseQuantity), nameof(Status), changed);
                Change(ref _isPending, false, nameof(IsPending), changed);
                Change(ref _changeTime, DateTime.Now, nameof(ChangeTime), changed);
            }
            Notify(changed);
            Submitted?.Invoke(this, new OrderEventArgs(this));
            StatusUpdated?.Invoke(this, new OrderEventArgs(this));
        }

        /// <summary>
        /// The order was cancelled.
        /// </summary>
        public void DoDeleted()
        {
            Finish(SimpleOrderStatus.Finished, OrderStatus.Cancelled);
            Deleted?.Invoke(this, new OrderEventArgs(this));
            StatusUpdated?.Invoke(this, new OrderEventArgs(this));
        }

        /// <summary>
        /// The server refused the order.
        /// </summary>
        public void DoRejected(string message)
        {
            Finish(SimpleOrderStatus.Rejected, OrderStatus.Rejected);
            Rejected?.Invoke(this, new OrderRejectedEventArgs(this, message));
            StatusUpdated?.Invoke(this, new OrderEventArgs(this));
        }

        /// <summary>
        /// The server refused a request on the order, which is left in the given state. A working
        /// order whose cancel or change was refused shows that refusal as its status.
        /// </summary>
        public void DoActionRejected(SimpleOrderStatus status, OrderAction action, string message)
        {
            var changed = new List<string>();
            lock (_mutex)
            {
                var orderStatus = StatusOf(status, _fillQuantity, _baseQuantity);
                if (status == SimpleOrderStatus.Working && action == OrderAction.Delete)
                    orderStatus = OrderStatus.CancelReject;
                else if (status == SimpleOrderStatus.Working && (action == OrderAction.Change || action == OrderAction.Replace))
                    orderStatus = OrderStatus.ReplaceReject;
                Change(ref _simpleStatus, status, nameof(SimpleStatus), changed);
                Change(ref _status, orderStatus, nameof(Status), changed);
                Change(ref _isPending, false, nameof(IsPending), changed);
                Change(ref _changeTime, DateTime.Now, nameof(ChangeTime), changed);
            }
            Notify(changed);
            ActionRejected?.Invoke(this, new OrderActionRejectedEventArgs(this, status, action, message));
            StatusUpdated?.Invoke(this, new OrderEventArgs(this));
        }

        /// <summary>
        /// The server changed the order; each value comes with the one it replaces.
        /// </summary>
        public void DoUpdated(uint baseQuantity, uint oldBaseQuantity, uint workingQuantity, uint oldWorkingQuantity, Price limitPrice, Price oldLimitPrice, Price stopPrice, Price oldStopPrice)
        {
            ApplyUpdate(DateTime.Now, baseQuantity, workingQuantity, limitPrice, stopPrice,
                new OrderUpdatedEventArgs(this, baseQuantity, oldBaseQuantity, workingQuantity, oldWorkingQuantity, limitPrice, oldLimitPrice, stopPrice, oldStopPrice));
        }

        #endregion

        public override string ToString()
        {
            var instrument = Instrument;
            return string.Format("{0} ({1}) {2} {3} {4} @ {5}", OrderID, NativeOrderID, Side, BaseQuantity,
                instrument == null ? null : instrument.ShortDescription, LimitPrice);
        }

        /// <summary>
        /// The full status that a simple status stands for, given the fills so far.
        /// </summary>
        private static OrderStatus StatusOf(SimpleOrderStatus status, uint fillQuantity, uint baseQuantity)
        {
            switch (status)
            {
                case SimpleOrderStatus.None:
                    return OrderStatus.Pending;
                case SimpleOrderStatus.Working:
                    return fillQuantity > 0 ? OrderStatus.Partial : OrderStatus.Working;
                case SimpleOrderStatus.Finished:
                    return fillQuantity > 0 && fillQuantity >= baseQuantity ? OrderStatus.Filled : OrderStatus.Deleted;
                case SimpleOrderStatus.Rejected:
                    return OrderStatus.Rejected;
                case SimpleOrderStatus.Held:
                    return OrderStatus.Hold;
                default:
                    return OrderStatus.Unknown;
            }
        }

        private void Finish(SimpleOrderStatus simpleStatus, OrderStatus status)
        {
            var changed = new List<string>();
            lock (_mutex)
            {
                Change(ref _workingQuantity, 0u, nameof(WorkingQuantity), changed);
                Change(ref _simpleStatus, simpleStatus, nameof(SimpleStatus), changed);
                Change(ref _status, status, nameof(Status), changed);
                Change(ref _isPending, false, nameof(IsPending), changed);
                Change(ref _changeTime, DateTime.Now, nameof(ChangeTime), changed);
            }
            Notify(changed);
        }

        private void ApplyUpdate(DateTime time, uint baseQuantity, uint workingQuantity, Price limitPrice, Price stopPrice, OrderUpdatedEventArgs e = null)
        {
            var changed = new List<string>();
            lock (_mutex)
            {
                if (e == null)
                    e = new OrderUpdatedEventArgs(this, baseQuantity, _baseQuantity, workingQuantity, _workingQuantity, limitPrice, _limitPrice, stopPrice, _stopPrice);
                Change(ref _baseQuantity, baseQuantity, nameof(BaseQuantity), changed);
                Change(ref _workingQuantity, workingQuantity, nameof(WorkingQuantity), changed);
                Change(ref _limitPrice, limitPrice, nameof(LimitPrice), changed);
                Change(ref _stopPrice, stopPrice, nameof(StopPrice), changed);
                Change(ref _isPending, false, nameof(IsPending), changed);
                Change(ref _changeTime, time, nameof(ChangeTime), changed);
            }
            Notify(changed);
            Updated?.Invoke(this, e);
        }

        private static void Change<T>(ref T field, T value, string propertyName, List<string> changed)
        {
            if (EqualityComparer<T>.Default.Equals(field, value))
                return;
            field = value;
            changed.Add(propertyName);
        }

        private void Notify(List<string> changed)
        {
            var handler = PropertyChanged;
            if (handler == null)
                return;
            foreach (var propertyName in changed)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
