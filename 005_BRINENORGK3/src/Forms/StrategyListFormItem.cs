/*
 * Adapts one strategy into a row object for a strategy list view. It flattens the strategy's own
 * quoted values and those of its primary instrument into bindable properties that raise
 * PropertyChanged. Setting Strategy subscribes to the strategy, to its instrument list's
 * PrimaryChanged event and, through Instrument, to the primary instrument. Incoming change events
 * are copied into private-setter properties that notify only when the value really differs. All
 * notifications are marshalled to the owning form with BeginInvoke, and bid or ask changes also
 * switch on a highlight flag that a 500 ms WinForms timer clears again.
 */
using System;
using System.ComponentModel;
using System.Security;
using System.Windows.Forms;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Strategies;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;

namespace BRINENOR.GK3.Forms
{
    [SuppressUnmanagedCodeSecurity]
    sealed class StrategyListFormItem : INotifyPropertyChanged,
                                        IDisposable
    {
        #region Constants

        /// <summary>
        /// Each constant is the name raised in PropertyChanged for the matching property of this
        /// class. Most are also the names compared against in the strategy's or instrument's own
        /// change events, so renaming a property here must keep these strings in step.
        /// </summary>
        public const string NamePropertyName               = "Name";
        public const string StatusPropertyName             = "Status";
        public const string InstrumentDescriptionPropertyName = "InstrumentDescription";
        public const string CallPutPropertyName            = "CallPut";
        public const string StrikePropertyName             = "Strike";
        public const string BidQuantityPropertyName        = "BidQuantity";
        public const string BidPropertyName                = "Bid";
        public const string AskPropertyName                = "Ask";
        public const string AskQuantityPropertyName        = "AskQuantity";
        public const string LastPropertyName               = "Last";
        public const string SettlePropertyName             = "Settle";
        public const string ChangePropertyName             = "Change";
        public const string BidVolPropertyName             = "BidVol";
        public const string TheoBidQuantityPropertyName    = "TheoBidQuantity";
        public const string TheoBidPropertyName            = "TheoBid";
        public const string TheoAskPropertyName            = "TheoAsk";
        public const string TheoAskQuantityPropertyName    = "TheoAskQuantity";
        public const string AskVolPropertyName             = "AskVol";
        public const string InstrumentAvailabilityPropertyName = "InstrumentAvailability";

        #endregion
        /// <summary>
        /// Form whose handle carries all notifications and highlight timer work; once it is
        /// disposed or has no handle, notifications are dropped.
        /// </summary>
        private readonly StrategyListForm _owner;
        /// <summary>
        /// Timers that end the ask and bid highlight 500 ms after the latest change; both are
        /// handed the container passed to the constructor.
        /// </summary>
        private readonly Timer _timerAskHighlight;
        private readonly Timer _timerBidHighlight;
        /// <summary>
        /// The list whose PrimaryChanged is currently subscribed. It is kept separately so the
        /// handler can be removed from that same list object even after the strategy has replaced
        /// its Instruments.
        /// </summary>
        private InstrumentList _instrumentList;
        private StrategyBase _strategy;
        private IInstrument _instrument;
        private string _instrumentDescription;
        private CallPut _callPut;
        private double? _strike;
        /// <summary>
        /// Null stands for no quantity; the Flat accessors translate between null and zero.
        /// </summary>
        private uint? _bidQuantity;
        private bool _highlightBid;
        private bool _highlightAsk;
        /// <summary>
        /// Bid and Ask hold the merged prices of the current primary instrument.
        /// </summary>
        private Price _bid;
        private Price _ask;
        private uint? _askQuantity;
        private Price _last;
        private Price _settle;
        private Price _change;
        /// <summary>
        /// These six theoretical values come from the strategy, not the instrument, and are
        /// refreshed in Strategy_PropertyChanged.
        /// </summary>
        private double? _bidVol;
        private uint? _theoBidQuantity;
        private Price _theoBid;
        private Price _theoAsk;
        private uint? _theoAskQuantity;
        private double? _askVol;
        private bool? _instrumentAvailability;        

        /// <summary>
        /// Both strategy and owner are mandatory, and components is passed straight to the timers.
        /// Wiring to the strategy happens last, after the timers exist, because setting Strategy
        /// can already set Bid or Ask and so post work that enables a highlight timer.
        /// </summary>
        public StrategyListFormItem(StrategyBase strategy,
                                    StrategyListForm owner,
                                    IContainer components)
        {
            if (strategy == null)
            {
                throw new ArgumentNullException("strategy");
            }

            if (owner == null)
            {
                throw new ArgumentNullException("owner");
            }

            this._owner = owner;

            // These locals are filled inside the lambda and read directly after SendOrExecute
            // returns, so the readonly fields only get the timers if the lambda has run by then.
            Timer timerAskHighlight = null;
            Timer timerBidHighlight = null;

            SynchroneInvokeHelper.SendOrExecute(this._owner,
                                                () =>
                                                {
                                                    // An interval of 500 milliseconds is how long a
                                                    // highlighted price stays marked after its last
                                                    // change.
                                                    timerAskHighlight = new Timer(components) { Interval = 500 };
                                                    timerBidHighlight = new Timer(components) { Interval = 500 };

                                                    timerAskHighlight.Tick += this._timerAskHighlight_Tick;
                                                    timerBidHighlight.Tick += this._timerBidHighlight_Tick;
                                                });

            this._timerAskHighlight = timerAskHighlight;
            this._timerBidHighlight = timerBidHighlight;

            this.Strategy = strategy;
        }

        /// <summary>
        /// Setting Strategy to null detaches the strategy, instrument list and instrument handlers
        /// and resets the cached values. The timers stay with the container they were created with.
        /// </summary>
        public void Dispose()
        {
            this.Strategy = null;
        }

        /// <summary>
        /// Ends the ask highlight: the flag is cleared, Ask is raised so the cell is redrawn
        /// without it, and the timer is disabled so it fires once per restart.
        /// </summary>
        private void _timerAskHighlight_Tick(object sender,
                                             EventArgs e)
        {
            this.HighlightAsk = false;

            this.OnPropertyChanged(AskPropertyName);

            this._timerAskHighlight.Enabled = false;
        }

        /// <summary>
        /// Same one-shot pattern as the ask timer, for the bid column.
        /// </summary>
        private void _timerBidHighlight_Tick(object sender,
                                             EventArgs e)
        {
            this.HighlightBid = false;

            this.OnPropertyChanged(BidPropertyName);

            this._timerBidHighlight.Enabled = false;
        }

        /// <summary>
        /// Private setter, called only by the constructor and Dispose. Old handlers are removed
        /// before the new strategy is stored, so a replaced strategy can no longer push updates
        /// into this row.
        /// </summary>
        public StrategyBase Strategy
        {
            get
            {
                return this._strategy;
            }
            private set
            {
                if (this._strategy != null)
                {
                    this._strategy.PropertyChanged -= this.Strategy_PropertyChanged;

                    if (this._instrumentList != null)
                    {
                        this._instrumentList.PrimaryChanged -= this.InstrumentList_PrimaryChanged;
                    }
                }

                this._strategy = value;

                if (this._strategy != null)
                {
                    // The list is cached before subscribing, so the matching unsubscribe on the
                    // next set, or on an Instruments change, targets this very list.
                    this._instrumentList = this._strategy.Instruments;

                    this._strategy.PropertyChanged += this.Strategy_PropertyChanged;

                    this._instrumentList.PrimaryChanged += this.InstrumentList_PrimaryChanged;

                    // Going through the Instrument setter subscribes to the primary instrument and
                    // copies its market values, raising a notification for each one that changed.
                    this.Instrument = this._instrumentList.Primary;

                    // The theoretical fields are written directly, so no notification is raised
                    // for them here; only InstrumentAvailability goes through its setter and
                    // notifies.
                    this._bidVol = this._strategy.BidVol;
                    this._theoBidQuantity = this._strategy.TheoBidQuantity;
                    this._theoBid = this._strategy.TheoBid;
                    this._theoAsk = this._strategy.TheoAsk;
                    this._theoAskQuantity = this._strategy.TheoAskQuantity;
                    this._askVol = this._strategy.AskVol;
                    this.InstrumentAvailability = this._strategy.InstrumentAvailability;
                }
                else
                {
                    // Reset to empty: assigning null to Instrument unhooks the instrument and
                    // clears its values; nullable values become null and prices become
                    // Price.Empty.
                    this._instrumentList = null;
                    this.Instrument = null;
                    this._bidVol = null;
                    this._theoBidQuantity = null;
                    this._theoBid = Price.Empty;
                    this._theoAsk = Price.Empty;
                    this._theoAskQuantity = null;
                    this._askVol = null;
                    this.InstrumentAvailability = null;                    
                }
            }
        }


        private void Strategy_PropertyChanged(object sender,
                                              PropertyChangedEventArgs e)
        {
            // Strategy events are translated by property name; any name not listed here is
            // ignored.
            switch (e.PropertyName)
            {
                case NamePropertyName:
                {
                    this.OnPropertyChanged(NamePropertyName);
                }
                break;

                // Status is computed from Strategy.Status on each read, so only a notification is
                // needed, with no cached copy.
                case StatusPropertyName:
                {
                    this.OnPropertyChanged(StatusPropertyName);

                    // als de naam standaard was op basis van een instrument,
                    // update deze nu ook, zie ook #6788
                    this.OnPropertyChanged(NamePropertyName);
                    this.OnPropertyChanged(InstrumentDescriptionPropertyName);
                }
                break;

                case InstrumentAvailabilityPropertyName:
                {
                    // The availability is cached locally, then the same three notifications as for
                    // Status are raised, whether or not the cached value changed.
                    if (this.Strategy != null)
                    {
                        this.InstrumentAvailability = this.Strategy.InstrumentAvailability;
                    }
                    this.OnPropertyChanged(StatusPropertyName);
                    // als de naam standaard was op basis van een instrument,
                    // update deze nu ook, zie ook #6788
                    this.OnPropertyChanged(NamePropertyName);
                    this.OnPropertyChanged(InstrumentDescriptionPropertyName);
                }
                break;

                // Each theoretical value goes through its setter, which raises only when the new
                // value differs from the cached one.
                case AskVolPropertyName:
                {
                    this.AskVol = this.Strategy.AskVol;
                }
                break;

                case BidVolPropertyName:
                {
                    this.BidVol = this.Strategy.BidVol;
                }
                break;

                case TheoAskPropertyName:
                {
                    this.TheoAsk = this.Strategy.TheoAsk;
                }
                break;

                case TheoAskQuantityPropertyName:
                {
                    this.TheoAskQuantity = this.Strategy.TheoAskQuantity;
                }
                break;

                case TheoBidPropertyName:
                {
                    this.TheoBid = this.Strategy.TheoBid;
                }
                break;

                case TheoBidQuantityPropertyName:
                {
                    this.TheoBidQuantity = this.Strategy.TheoBidQuantity;
                }
                break;

                // The strategy swapped its instrument list. PrimaryChanged is moved from the
                // cached old list to the new one, and the row then follows the new list's primary
                // instrument, or shows empty values if the list is null.
                case "Instruments":
                {
                    if (this._instrumentList != null)
                    {
                        this._instrumentList.PrimaryChanged -= this.InstrumentList_PrimaryChanged;
                    }

                    this._instrumentList = this.Strategy.Instruments;

                    if (this._instrumentList != null)
                    {
                        this._instrumentList.PrimaryChanged += this.InstrumentList_PrimaryChanged;
                    }

                    this.Instrument = this._instrumentList != null ? this._instrumentList.Primary : null;
                }
                break;
            }
        }

        /// <summary>
        /// Reads the primary through the strategy rather than through the event's sender; the
        /// Instrument setter ignores the call when the primary is the same object.
        /// </summary>
        private void InstrumentList_PrimaryChanged(object sender,
                                                   EventArgs e)
        {
            this.Instrument = this.Strategy.Instruments.Primary;
        }

        /// <summary>
        /// Passed straight through to the strategy with no local cache, so a rename raises nothing
        /// here until the strategy reports its Name change.
        /// </summary>
        public string Name
        {
            get { return this.Strategy.Name; }
            set { this.Strategy.Name = value; }
        }

        /// <summary>
        /// Maps the strategy status to a three-state checkbox value: Enabled gives Checked,
        /// Disabled and Complete give Unchecked, and any other status gives Indeterminate.
        /// </summary>
        public CheckState Status
        {
            get
            {
                switch (this.Strategy.Status)
                {
                    case StrategyStatus.Enabled:
                        {
                            return CheckState.Checked;
                        }

                    case StrategyStatus.Disabled:
                    case StrategyStatus.Complete:
                        {
                            return CheckState.Unchecked;
                        }
                }

                return CheckState.Indeterminate;
            }
            // Every write throws InvalidOperationException, so a bound check cell cannot change
            // the status through this row.
            set
            {
                throw new InvalidOperationException();
            }
        }


        /// <summary>
        /// Private setter reached from the Strategy setter, the Instruments case and
        /// PrimaryChanged. A reference equal to the current one returns at once, so the handler is
        /// never added twice to the same instrument.
        /// </summary>
        public IInstrument Instrument
        {
            get
            {
                return this._instrument;
            }
            private set
            {
                if (this._instrument == value)
                {
                    return;
                }

                if (this._instrument != null)
                {
                    this._instrument.PropertyChanged -= this.Instrument_PropertyChanged;
                }

                this._instrument = value;

                // Values are copied before subscribing, and each copy raises its own notification
                // only if it differs from the previous instrument's value.
                if (this._instrument != null)
                {
                    this.InstrumentDescription = this._instrument.ShortDescription;
                    this.CallPut = this._instrument.CallPut;
                    this.Strike = this._instrument.Strike;
                    // Quantities go through the Flat setters, so a zero merged quantity is stored
                    // as null.
                    this.BidQuantityFlat = this._instrument.MergedBidQuantity;
                    this.Bid = this._instrument.MergedBid;
                    this.Ask = this._instrument.MergedAsk;
                    this.AskQuantityFlat = this._instrument.MergedAskQuantity;
                    this.Last = this._instrument.Last;
                    this.Settle = this._instrument.Settle;
                    this.Change = this._instrument.Change;

                    this._instrument.PropertyChanged += this.Instrument_PropertyChanged;
                }
                else
                {
                    this.InstrumentDescription = null;
                    // Zero is the default value of the CallPut enum.
                    this.CallPut = 0;
                    this.Strike = null;
                    // Here the nullable setters are used directly, since null is already the empty
                    // state.
                    this.BidQuantity = null;
                    this.Bid = Price.Empty;
                    this.Ask = Price.Empty;
                    this.AskQuantity = null;
                    this.Last = Price.Empty;
                    this.Settle = Price.Empty;
                    this.Change = Price.Empty;
                }
            }
        }


        /// <summary>
        /// Unwraps the event so that handling is driven by the property name alone.
        /// </summary>
        private void Instrument_PropertyChanged(object sender,
                                                PropertyChangedEventArgs e)
        {
            this.Instrument_PropertyChanged(e.PropertyName);
        }


        /// <summary>
        /// Maps the instrument's property names onto this row's properties: the merged bid, ask and
        /// quantity names feed Bid, Ask, BidQuantityFlat and AskQuantityFlat. Any other name is
        /// ignored, and values are read from the current _instrument, not from the sender.
        /// </summary>
        private void Instrument_PropertyChanged(string propertyName)
        {
            switch (propertyName)
            {
                case CallPutPropertyName:
                {
                    this.CallPut = this._instrument.CallPut;
                }
                break;

                case StrikePropertyName:
                {
                    this.Strike = this._instrument.Strike;
                }
                break;

                case "MergedBidQuantity":
                {
                    this.BidQuantityFlat = this._instrument.MergedBidQuantity;
                }
                break;

                case "MergedBid":
                {
                    this.Bid = this._instrument.MergedBid;
                }
                break;

                case "MergedAsk":
                {
                    this.Ask = this._instrument.MergedAsk;
                }
                break;

                case "MergedAskQuantity":
                {
                    this.AskQuantityFlat = this._instrument.MergedAskQuantity;
                }
                break;

                case LastPropertyName:
                {
                    this.Last = this._instrument.Last;
                }
                break;

                case SettlePropertyName:
                {
                    this.Settle = this._instrument.Settle;
                }
                break;

                case ChangePropertyName:
                {
                    this.Change = this._instrument.Change;
                }
                break;
            }
        }


        /// <summary>
        /// Set from the instrument's ShortDescription and raised only on change; a Status or
        /// InstrumentAvailability event on the strategy also raises this name without changing the
        /// value.
        /// </summary>
        public string InstrumentDescription
        {
            get
            {
                return this._instrumentDescription;
            }
            private set
            {
                if (this._instrumentDescription == value)
                {
                    return;
                }
                this._instrumentDescription = value;
                this.OnPropertyChanged(InstrumentDescriptionPropertyName);
            }
        }
        public CallPut CallPut
        {
            get
            {
                return this._callPut;
            }
            private set
            {
                if (this._callPut == value)
                {
                    return;
                }
                this._callPut = value;
                this.OnPropertyChanged(CallPutPropertyName);
            }
        }


        /// <summary>
        /// Compared with lifted nullable equality, so a change from null to null returns early and
        /// a change from null to a number raises.
        /// </summary>
        public double? Strike
        {
            get
            {
                return this._strike;
            }
            private set
            {
                if (this._strike == value)
                {
                    return;
                }
                this._strike = value;
                this.OnPropertyChanged(StrikePropertyName);
            }
        }


        /// <summary>
        /// Non-nullable view of BidQuantity: the getter gives 0 when no quantity is set, and the
        /// setter turns 0 into null. For example 25 is stored and read back as 25, while 0 is
        /// stored as null, which a view bound to BidQuantity shows as empty.
        /// </summary>
        public uint BidQuantityFlat
        {
            get
            {
                return this._bidQuantity.GetValueOrDefault();
            }
            set
            {
                this.BidQuantity = value == 0 ? null : (uint?)value;
            }
        }


        public uint? BidQuantity
        {
            get
            {
                return this._bidQuantity;
            }
            private set
            {
                if (this._bidQuantity == value)
                {
                    return;
                }
                this._bidQuantity = value;
                this.OnPropertyChanged(BidQuantityPropertyName);
            }
        }


        /// <summary>
        /// Setting true restarts the bid timer through the owner, since disabling before enabling
        /// resets its countdown. With bid changes at 0, 300 and 600 ms, the highlight ends near
        /// 1100 ms, 500 ms after the last change. Setting false only clears the flag and raises
        /// nothing; the timer tick raises Bid itself afterwards.
        /// </summary>
        public bool HighlightBid
        {
            get
            {
                return this._highlightBid;
            }
            set
            {
                this._highlightBid = value;
                if (this._highlightBid)
                {
                    ControlHelper.Post(this._owner,
                                       () =>
                                       {
                                           this._timerBidHighlight.Enabled = false;
                                           this._timerBidHighlight.Enabled = true;
                                       });
                }
            }
        }


        /// <summary>
        /// Same restart rule as HighlightBid, applied to the ask timer.
        /// </summary>
        public bool HighlightAsk
        {
            get
            {
                return this._highlightAsk;
            }
            set
            {
                this._highlightAsk = value;
                if (this._highlightAsk)
                {
                    ControlHelper.Post(this._owner,
                                       () =>
                                       {
                                           this._timerAskHighlight.Enabled = false;
                                           this._timerAskHighlight.Enabled = true;
                                       });
                }
            }
        }


        /// <summary>
        /// A changed bid sets the highlight before raising Bid, so a view repainting on that
        /// notification already sees the flag. TheoBid is raised as well, so the theoretical bid
        /// column refreshes when the market bid moves.
        /// </summary>
        public Price Bid
        {
            get
            {
                return this._bid;
            }
            private set
            {
                if (this._bid == value)
                {
                    return;
                }

                this._bid = value;
                this.HighlightBid = true;
                this.OnPropertyChanged(BidPropertyName);
                this.OnPropertyChanged(TheoBidPropertyName);
            }
        }


        /// <summary>
        /// Mirror of Bid for the ask side, raising Ask and TheoAsk and starting the ask highlight.
        /// </summary>
        public Price Ask
        {
            get
            {
                return this._ask;
            }
            private set
            {
                if (this._ask == value)
                {
                    return;
                }

                this._ask = value;
                this.HighlightAsk = true;
                this.OnPropertyChanged(AskPropertyName);
                this.OnPropertyChanged(TheoAskPropertyName);
            }
        }

        /// <summary>
        /// Same zero-to-null rule as BidQuantityFlat, for the ask side.
        /// </summary>
        public uint AskQuantityFlat
        {
            get
            {
                return this._askQuantity.GetValueOrDefault();
            }
            set
            {
                this.AskQuantity = value == 0 ? null : (uint?)value;
            }
        }


        public uint? AskQuantity
        {
            get
            {
                return this._askQuantity;
            }
            private set
            {
                if (this._askQuantity == value)
                {
                    return;
                }
                this._askQuantity = value;
                this.OnPropertyChanged(AskQuantityPropertyName);
            }
        }


        /// <summary>
        /// Last, Settle and Change follow the instrument one to one, with no highlight.
        /// </summary>
        public Price Last
        {
            get
            {
                return this._last;
            }
            private set
            {
                if (this._last == value)
                {
                    return;
                }
                this._last = value;
                this.OnPropertyChanged(LastPropertyName);
            }
        }


        public Price Settle
        {
            get
            {
                return this._settle;
            }
            private set
            {
                if (this._settle == value)
                {
                    return;
                }
                this._settle = value;
                this.OnPropertyChanged(SettlePropertyName);
            }
        }


        public Price Change
        {
            get
            {
                return this._change;
            }
            private set
            {
                if (this._change == value)
                {
                    return;
                }
                this._change = value;
                this.OnPropertyChanged(ChangePropertyName);
            }
        }


        /// <summary>
        /// BidVol and AskVol change through these setters only on strategy events; the initial copy
        /// in the Strategy setter bypasses them and raises nothing.
        /// </summary>
        public double? BidVol
        {
            get
            {
                return this._bidVol;
            }
            private set
            {
                if (this._bidVol == value)
                {
                    return;
                }
                this._bidVol = value;
                this.OnPropertyChanged(BidVolPropertyName);
            }
        }


        public uint? TheoBidQuantity
        {
            get
            {
                return this._theoBidQuantity;
            }
            private set
            {
                if (this._theoBidQuantity == value)
                {
                    return;
                }
                this._theoBidQuantity = value;
                this.OnPropertyChanged(TheoBidQuantityPropertyName);
            }
        }


        public Price TheoBid
        {
            get
            {
                return this._theoBid;
            }
            private set
            {
                if (this._theoBid == value)
                {
                    return;
                }
                this._theoBid = value;
                this.OnPropertyChanged(TheoBidPropertyName);
            }
        }


        public Price TheoAsk
        {
            get
            {
                return this._theoAsk;
            }
            private set
            {
                if (this._theoAsk == value)
                {
                    return;
                }
                this._theoAsk = value;
                this.OnPropertyChanged(TheoAskPropertyName);
            }
        }


        public uint? TheoAskQuantity
        {
            get
            {
                return this._theoAskQuantity;
            }
            private set
            {
                if (this._theoAskQuantity == value)
                {
                    return;
                }
                this._theoAskQuantity = value;
                this.OnPropertyChanged(TheoAskQuantityPropertyName);
            }
        }


        public double? AskVol
        {
            get
            {
                return this._askVol;
            }
            private set
            {
                if (this._askVol == value)
                {
                    return;
                }
                this._askVol = value;
                this.OnPropertyChanged(AskVolPropertyName);
            }
        }


        /// <summary>
        /// Null when no strategy is set, as after Dispose; otherwise the strategy's own value.
        /// </summary>
        public bool? InstrumentAvailability
        {
            get
            {
                return this._instrumentAvailability;
            }
            private set
            {
                if (this._instrumentAvailability == value)
                {
                    return;
                }
                this._instrumentAvailability = value;
                this.OnPropertyChanged(InstrumentAvailabilityPropertyName);
            }
        }

        /// <summary>
        /// Raises the event asynchronously on the owner's UI thread. The handler list is copied to
        /// a local first, so an unsubscribe between the null check and the call cannot leave a null
        /// delegate. Nothing is raised while the owner has no handle or is disposed, so
        /// notifications before the form has a handle are lost rather than queued.
        /// </summary>
        private void OnPropertyChanged(string propertyName)
        {
            var e = this.PropertyChanged;

            if (e != null && !this._owner.IsDisposed && this._owner.IsHandleCreated)
            {
                try
                {
                    // BeginInvoke queues the call and returns at once, so listeners run after the
                    // setter has returned and may read a newer value than the one that triggered
                    // them.
                    this._owner.BeginInvoke(e,
                                            this,
                                            new PropertyChangedEventArgs(propertyName));
                }
                catch (InvalidOperationException)
                {
                    // the owner can already be disposed even when the check in the beginning of this
                    // function says the handle is still valid, like if the disposing happens just in
                    // between those two.
                }
            }
        }

        /// <summary>
        /// Raised only through OnPropertyChanged, so handlers run on the owner's thread, never
        /// directly on the thread that changed the value.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
    }
}
