using System;
using System.ComponentModel;
using System.Linq;
using System.Security;
using System.Windows.Forms;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.GK3.Forms
{
    /// <summary>
    /// A row of the market grid: the values of one instrument, read live, and the working
    /// quantities of its orders. The instrument's changes reach the row on any thread; they are
    /// handed to the grid's thread, at most one update pending at a time. A changed bid or ask
    /// flashes for a moment. A change is told as one of Instrument, so that the list passes it on as
    /// a change of this row (and filters it again) rather than resetting the whole grid.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal sealed class InstrumentListFormItem : INotifyPropertyChanged, IDisposable
    {
        private const int FlashMilliseconds = 400;
        private static readonly string[] s_greekPropertyNames = { "ImpliedVolatility", "Delta", "Gamma", "Vega", "Theta", "Rho" };

        private readonly InstrumentListForm _owner;
        private readonly Timer _flashTimer;
        private Price _shownBid, _shownAsk;
        private bool _bidFlash, _askFlash, _isNewItem, _updatePending, _disposed;
        private uint _workingBidQuantity, _workingAskQuantity;

        public InstrumentListFormItem(IInstrument instrument, InstrumentListForm owner, IContainer components)
        {
            Instrument = instrument;
            InstrumentGreek = instrument as IInstrumentGreek;
            _owner = owner;
            _flashTimer = new Timer(components) { Interval = FlashMilliseconds };
            _flashTimer.Tick += FlashTimer_Tick;
            _shownBid = instrument.MergedBid;
            _shownAsk = instrument.MergedAsk;
            UpdateWorkingQuantities();
            instrument.PropertyChanged += Instrument_Changed;
            instrument.Updated += Instrument_Changed;
            instrument.OrderAdded += Instrument_OrderChanged;
            instrument.OrderStatusUpdated += Instrument_OrderChanged;
            instrument.OrderUpdated += Instrument_OrderChanged;
            instrument.OrderFilled += Instrument_OrderChanged;
            owner.Disposed += Owner_Disposed;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public IInstrument Instrument { get; private set; }
        public IInstrumentGreek InstrumentGreek { get; private set; }

        public string Description { get { return Instrument.ShortDescription; } }
        public InstrumentType Type { get { return Instrument.Type; } }
        public string Source { get { return Instrument.Source; } }
        public CallPut CallPut { get { return Instrument.CallPut; } }
        public double? Strike { get { return Instrument.Strike; } }
        public InstrumentStatus Status { get { return Instrument.Status; } }
        public DateTime Expiry { get { return Instrument.Expiry; } }
        public double PriceIncrement { get { return Instrument.PriceIncrement; } }
        public uint Volume { get { return Instrument.Volume; } }
        public IPriceModel PriceModel { get { return Instrument.PriceModel; } }

        public Price Bid { get { return Instrument.MergedBid; } }
        public Price Ask { get { return Instrument.MergedAsk; } }
        public Price Last { get { return Instrument.Last; } }
        public Price Settle { get { return Instrument.Settle; } }
        public Price Change { get { return Instrument.Change; } }
        public Price High { get { return Instrument.High; } }
        public Price Low { get { return Instrument.Low; } }
        public Price Open { get { return Instrument.Open; } }
        public Price HighLimit { get { return Instrument.HighLimit; } }
        public Price LowLimit { get { return Instrument.LowLimit; } }

        public double? BidDecimal { get { return ToDecimal(Bid); } }
        public double? AskDecimal { get { return ToDecimal(Ask); } }
        public double? LastDecimal { get { return ToDecimal(Last); } }
        public double? SettleDecimal { get { return ToDecimal(Settle); } }
        public double? ChangeDecimal { get { return ToDecimal(Change); } }
        public double? HighDecimal { get { return ToDecimal(High); } }
        public double? LowDecimal { get { return ToDecimal(Low); } }
        public double? OpenDecimal { get { return ToDecimal(Open); } }
        public double? HighLimitDecimal { get { return ToDecimal(HighLimit); } }
        public double? LowLimitDecimal { get { return ToDecimal(LowLimit); } }

        /// <summary>Quantities are shown blank when there are none; the Flat ones are the plain numbers.</summary>
        public uint? BidQuantity { get { return Blank(BidQuantityFlat); } }
        public uint? AskQuantity { get { return Blank(AskQuantityFlat); } }
        public uint? LastQuantity { get { return Blank(LastQuantityFlat); } }
        public uint BidQuantityFlat { get { return Instrument.MergedBidQuantity; } }
        public uint AskQuantityFlat { get { return Instrument.MergedAskQuantity; } }
        public uint LastQuantityFlat { get { return Instrument.LastQuantity; } }

        /// <summary>
        /// The quantity still working in this instrument's buy (bid) and sell (ask) orders, of the
        /// account that the grid has chosen for the instrument's adapter (of every account when it
        /// has chosen none).
        /// </summary>
        public uint WorkingBidQuantity { get { return _workingBidQuantity; } }
        public uint WorkingAskQuantity { get { return _workingAskQuantity; } }

        public double? ImpliedVolatility { get { return Greek(greek => greek.ImpliedVolatility); } }
        public double? Delta { get { return Greek(greek => greek.Delta); } }
        public double? Gamma { get { return Greek(greek => greek.Gamma); } }
        public double? Vega { get { return Greek(greek => greek.Vega); } }
        public double? Theta { get { return Greek(greek => greek.Theta); } }
        public double? Rho { get { return Greek(greek => greek.Rho); } }

        public bool BidFlash { get { return _bidFlash; } }
        public bool AskFlash { get { return _askFlash; } }

        /// <summary>Set when a filter brings the row into view; it clears itself after a moment.</summary>
        public bool IsNewItem
        {
            get { return _isNewItem; }
            set
            {
                if (_isNewItem == value) return;
                _isNewItem = value;
                OnPropertyChanged("IsNewItem");
                if (value) _flashTimer.Start();
            }
        }

        /// <summary>Counts the working quantities again, after the grid chose another account for the adapter.</summary>
        public void ResetPosition()
        {
            UpdateWorkingQuantities();
            OnPropertyChanged(nameof(Instrument));
        }

        /// <summary>Works the greeks out again from the current prices and tells the grid to read them.</summary>
        public void RaiseGreekPropertiesChanged()
        {
            if (InstrumentGreek == null) return;
            InstrumentGreek.UpdateGreeks();
            foreach (string name in s_greekPropertyNames) OnPropertyChanged(name);
        }

        private static double? ToDecimal(Price price)
        {
            return price.IsValid ? (double?)(double)price.Decimal : null;
        }

        private static uint? Blank(uint quantity)
        {
            return quantity == 0 ? (uint?)null : quantity;
        }

        private double? Greek(Func<IInstrumentGreek, double> greek)
        {
            if (InstrumentGreek == null) return null;
            double value = greek(InstrumentGreek);
            return double.IsNaN(value) || double.IsInfinity(value) ? (double?)null : value;
        }

        private void Instrument_Changed(object sender, EventArgs e)
        {
            PostUpdate();
        }

        private void Instrument_OrderChanged(object sender, OrderEventArgs e)
        {
            PostUpdate();
        }

        private void PostUpdate()
        {
            if (_disposed || _updatePending || !_owner.IsHandleCreated) return;
            _updatePending = true;
            _owner.Post(Update);
        }

        /// <summary>Runs on the grid's thread: takes the new values in and tells the grid.</summary>
        private void Update()
        {
            _updatePending = false;
            if (_disposed) return;
            Price bid = Bid, ask = Ask;
            if (bid != _shownBid)
            {
                _shownBid = bid;
                _bidFlash = true;
                _flashTimer.Start();
            }
            if (ask != _shownAsk)
            {
                _shownAsk = ask;
                _askFlash = true;
                _flashTimer.Start();
            }
            UpdateWorkingQuantities();
            OnPropertyChanged(nameof(Instrument));
        }

        private void UpdateWorkingQuantities()
        {
            Account account;
            _owner.AdapterAccounts.TryGetValue(Instrument.Identifier.Source, out account);
            var working = Instrument.Orders.Values.Where(order => order.SimpleStatus == SimpleOrderStatus.Working &&
                (!account.IsValid || order.Account.Equals(account))).ToList();
            _workingBidQuantity = (uint)working.Where(order => order.Side == Side.Buy).Sum(order => (long)order.WorkingQuantity);
            _workingAskQuantity = (uint)working.Where(order => order.Side == Side.Sell).Sum(order => (long)order.WorkingQuantity);
        }

        private void FlashTimer_Tick(object sender, EventArgs e)
        {
            _flashTimer.Stop();
            bool flashed = _bidFlash || _askFlash;
            _bidFlash = _askFlash = false;
            if (flashed) OnPropertyChanged(nameof(Instrument));
            IsNewItem = false;
        }

        private void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }

        private void Owner_Disposed(object sender, EventArgs e)
        {
            Dispose();
        }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            Instrument.PropertyChanged -= Instrument_Changed;
            Instrument.Updated -= Instrument_Changed;
            Instrument.OrderAdded -= Instrument_OrderChanged;
            Instrument.OrderStatusUpdated -= Instrument_OrderChanged;
            Instrument.OrderUpdated -= Instrument_OrderChanged;
            Instrument.OrderFilled -= Instrument_OrderChanged;
            _owner.Disposed -= Owner_Disposed;
            _flashTimer.Dispose();
        }
    }
}
