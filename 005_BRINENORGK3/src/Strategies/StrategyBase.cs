/*
 * Abstract base for trading strategies. It holds the settings (name, Rate, CV1, CV2, account,
 * repeat flag), an owned instrument list with a GKParser built over it, and theoretical bid/ask
 * prices, quantities and vols that raise PropertyChanged when they change. The Instruments setter
 * wires list events and rebuilds the parser, and parser variable changes call InvalidateFormulas.
 * Constructors, CopyFrom and deserialization push Rate/CV1/CV2 into the parser variables.
 * Cross-thread calls go through a GenericSynchronizingObject obtained with the manager. Disable
 * hands DoDisable to that mechanism, and CopyFrom refuses to run off the strategy's own thread.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Security;
using Nito.Async;
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Properties;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Leasing;

namespace BRINENOR.GK3.Strategies
{
	[DataContract(IsReference=true)]
	[SuppressUnmanagedCodeSecurity]
	public abstract class StrategyBase : INotifyPropertyChanged, ISynchronizeInvoke, IDisposable, ILeaseRoot
	{
		/// <summary>
		/// Names passed to OnPropertyChanged, so bindings can refer to them without string
		/// literals.
		/// </summary>
		public const string NamePropertyName = "Name";
		public const string StatusPropertyName = "Status";
		public const string InstrumentsPropertyName = "Instruments";
		public const string TheoAskPropertyName = "TheoAsk";
		public const string TheoBidPropertyName = "TheoBid";
		public const string TheoBidQuantityPropertyName = "TheoBidQuantity";
		public const string TheoAskQuantityPropertyName = "TheoAskQuantity";
		public const string BidVolPropertyName = "BidVol";
		public const string AskVolPropertyName = "AskVol";
		public const string InstrumentAvailabilityPropertyName = "InstrumentAvailability";

		/// <summary>
		/// Unprefixed log as supplied; __logger is derived from it and carries the Name prefix.
		/// </summary>
		private ILog __namelessLogger;
		private ILog __logger;
		private StrategyManager _manager;
		private string _name;
		private StrategyStatus _status;
		private InstrumentList _instruments;
		private GKParser _gkParser;
		private GenericSynchronizingObject _sync;
		private Price _theoAsk;
		private Price _theoBid;
		private uint? _theoBidQuantity;
		private uint? _theoAskQuantity;
		private double? _bidVol;
		private double? _askVol;

		/// <summary>
		/// Null clears both logs. Otherwise the derived log is the raw one when Name is null or
		/// empty, else a PrefixedLog wrapping it with Name.
		/// </summary>
		protected ILog _namelessLogger
		{
			get { return __namelessLogger; }
			set
			{
				if (value == null)
				{
					__namelessLogger = null;
					__logger = null;
					return;
				}
				__namelessLogger = value;
				__logger = string.IsNullOrEmpty(Name) ? value : new PrefixedLog(value, Name);
			}
		}
		protected ILog _logger { get { return __logger; } }

		/// <summary>
		/// Called from the Name setter. Unlike the _namelessLogger setter, it always wraps in
		/// PrefixedLog, even for an empty Name.
		/// </summary>
		private void UpdateLogger()
		{
			if(__namelessLogger != null)
			{
				__logger = new PrefixedLog(__namelessLogger, Name);
			}
		}

		/// <summary>
		/// _manager is set before SetSync, because the sync object is created through the manager.
		/// </summary>
		protected StrategyBase()
		{
			_manager = Program.StrategyManager;
			Instruments = new InstrumentList();
			Status = StrategyStatus.Disabled;
			SetSync();
		}

		/// <summary>
		/// The log is copied while Name is still null, so __logger starts unprefixed; the Name
		/// assignment in CopyFromShallow then prefixes it through UpdateLogger.
		/// </summary>
		protected StrategyBase(StrategyBase other)
		{
			_namelessLogger = other.__namelessLogger;
			_manager = other._manager;
			SetSync();
			CopyFromShallow(other);
		}

		/// <summary>
		/// Throws InvalidOperationException when called from a thread other than the strategy's,
		/// and ArgumentNullException for null.
		/// </summary>
		public virtual void CopyFrom(StrategyBase strategy)
		{
			if(InvokeRequired)
			{
				throw new InvalidOperationException();
			}
			if(strategy == null)
			{
				throw new ArgumentNullException("strategy");
			}
			StrategyBase other = strategy as StrategyBase;
			if(other == null)
			{
				throw new ArgumentException(string.Format("strategy is not of type {0}", typeof(StrategyBase).FullName), "strategy");
			}
			CopyFromShallow(other);
		}

		/// <summary>
		/// Status is forced to Disabled, so a copy never starts running. The instrument list is
		/// cloned, not shared, because the Instruments setter takes ownership and later disposes
		/// it.
		/// </summary>
		private void CopyFromShallow(StrategyBase other)
		{
			_manager = Program.StrategyManager;
			Name = other.Name;
			Repeat = other.Repeat;
			Instruments = new InstrumentList(other.Instruments);
			Status = StrategyStatus.Disabled;
			Rate = other.Rate;
			CV1 = other.CV1;
			CV2 = other.CV2;
			DefaultAccount = other.DefaultAccount;
			// These assignments must follow the Instruments assignment: that setter replaces
			// GKParser, and earlier values would land on the discarded parser.
			GKParser.Variables.Rate.Value = Rate;
			GKParser.Variables.CV1.Value = CV1;
			GKParser.Variables.CV2.Value = CV2;
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		~StrategyBase()
		{
			Dispose(false);
		}

		/// <summary>
		/// Only the disposing path does work; from the finalizer nothing is touched. Setting
		/// GKParser to Empty disposes the current parser before the list it was built on.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if(disposing && _instruments != null)
			{
				_instruments.InstrumentUpdated -= Instruments_InstrumentUpdated;
				_instruments.AvailabilityChanged -= Instruments_AvailabilityChanged;
				_instruments.PrimaryChanged -= Instruments_PrimaryChanged;
				_instruments.References.CollectionChanged -= Instruments_CollectionChanged;
				GKParser = GKParser.Empty;
				_instruments.Dispose();
			}
		}

		[DataMember]
		public string Name
		{
			get { return _name; }
			set
			{
				// Skipping equal values avoids rebuilding the prefixed log and a redundant
				// notification.
				if(_name == value)
				{
					return;
				}
				_name = value;
				UpdateLogger();
				OnPropertyChanged(NamePropertyName);
			}
		}

		[DataMember]
		public double CV1 { get; set; }

		[DataMember]
		public double CV2 { get; set; }

		[DataMember]
		public double Rate { get; set; }

		[DataMember]
		public Account DefaultAccount { get; set; }

		[DataMember]
		public bool Repeat { get; set; }

		/// <summary>
		/// Reference equality short-circuits. The previous list is unhooked, its parser replaced
		/// and the list disposed, so the strategy owns whatever list it holds. A null value leaves
		/// GKParser as Empty.
		/// </summary>
		[DataMember]
		public InstrumentList Instruments
		{
			get { return _instruments; }
			private set
			{
				if(_instruments == value)
				{
					return;
				}
				if(_instruments != null)
				{
					_instruments.InstrumentUpdated -= Instruments_InstrumentUpdated;
					_instruments.AvailabilityChanged -= Instruments_AvailabilityChanged;
					_instruments.PrimaryChanged -= Instruments_PrimaryChanged;
					_instruments.References.CollectionChanged -= Instruments_CollectionChanged;
					GKParser = GKParser.Empty;
					_instruments.Dispose();
				}
				_instruments = value;
				if(_instruments != null)
				{
					// The parser is built before the events are hooked, so handlers triggered
					// afterwards see a parser over the new list.
					GKParser = new GKParser(_instruments);
					_instruments.InstrumentUpdated += Instruments_InstrumentUpdated;
					_instruments.AvailabilityChanged += Instruments_AvailabilityChanged;
					_instruments.PrimaryChanged += Instruments_PrimaryChanged;
					_instruments.References.CollectionChanged += Instruments_CollectionChanged;
					_instruments.Owner = this;
					// Raised once by hand so listeners learn the new list's availability without
					// waiting for the list's own event.
					Instruments_AvailabilityChanged(this, EventArgs.Empty);
					InvalidateFormulas();
				}
				OnPropertyChanged(InstrumentsPropertyName);
			}
		}

		/// <summary>
		/// Order on change: OnStatusChanged logs and raises StatusChanged, then Updated, then
		/// PropertyChanged.
		/// </summary>
		public StrategyStatus Status
		{
			get { return _status; }
			protected set
			{
				if(_status == value)
				{
					return;
				}
				_status = value;
				OnStatusChanged();
				OnUpdated();
				OnPropertyChanged(StatusPropertyName);
			}
		}

		public GKParser GKParser
		{
			get { return _gkParser; }
			// A non-empty old parser is unsubscribed and disposed before replacement. Only a
			// non-empty parser is subscribed, so that VariablesChanged leads to
			// InvalidateFormulas.
			private set
			{
				if(!_gkParser.IsEmpty)
				{
					_gkParser.Variables.VariablesChanged -= Variables_VariablesChanged;
					_gkParser.Dispose();
				}
				_gkParser = value;
				if(!_gkParser.IsEmpty)
				{
					_gkParser.Variables.VariablesChanged += Variables_VariablesChanged;
				}
			}
		}

		private void Variables_VariablesChanged(object sender, EventArgs e)
		{
			InvalidateFormulas();
		}

		public abstract void InvalidateFormulas();

		public event PropertyChangedEventHandler PropertyChanged;

		public event EventHandler StatusChanged;

		public event EventHandler Updated;

		protected void OnPropertyChanged(string propertyName)
		{
			PropertyChangedEventHandler handler = PropertyChanged;
			if(handler != null)
			{
				handler(this, new PropertyChangedEventArgs(propertyName));
			}
		}

		protected void OnStatusChanged()
		{
			_logger.InfoFormat(Resources.Strategy_0_is_1, Name, _status);
			EventHandler handler = StatusChanged;
			if(handler != null)
			{
				handler(this, EventArgs.Empty);
			}
		}

		protected void OnUpdated()
		{
			EventHandler handler = Updated;
			if(handler != null)
			{
				handler(this, EventArgs.Empty);
			}
		}

		/// <summary>
		/// DataContract deserialization does not run constructors, so the manager and sync object
		/// are restored here. The serialized Rate/CV1/CV2 are then pushed into the parser
		/// variables.
		/// </summary>
		[OnDeserialized]
		private void OnDeserialized(StreamingContext context)
		{
			_manager = Program.StrategyManager;
			SetSync();
			GKParser.Variables.Rate.Value = Rate;
			GKParser.Variables.CV1.Value = CV1;
			GKParser.Variables.CV2.Value = CV2;
		}

		private void SetSync()
		{
			// ThrowImmediately makes exceptions from asynchronously invoked delegates surface at
			// once rather than being held.
			_sync = SynchroneInvokeHelper.SendOrExecute(_manager, () => new GenericSynchronizingObject(GenericSynchronizingObject.AsyncExceptionAction.ThrowImmediately));
		}

		protected virtual void Instruments_PrimaryChanged(object sender, BRINENOR.CALRAREN.InstrumentList.PrimaryChangedEventArgs e)
		{}

		protected virtual void Instruments_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{}

		/// <summary>
		/// PropertyChanged fires first, then subclasses get the new tri-state availability read
		/// from the list.
		/// </summary>
		private void Instruments_AvailabilityChanged(object sender, EventArgs e)
		{
			OnPropertyChanged(InstrumentAvailabilityPropertyName); 
			OnAvailabilityChanged(InstrumentAvailability);
		}

		protected abstract void Instruments_InstrumentUpdated(object sender, InstrumentEventArgs e);

		protected abstract void OnAvailabilityChanged(bool? availiability);

		/// <summary>
		/// The ISynchronizeInvoke members delegate to _sync, so the strategy can itself be passed
		/// where an invoke target is expected.
		/// </summary>
		public bool InvokeRequired { get { return _sync.InvokeRequired; } }

		public IAsyncResult BeginInvoke(Delegate method, params object[] args)
		{
			return _sync.BeginInvoke(method, args);
		}

		public object EndInvoke(IAsyncResult result)
		{
			return _sync.EndInvoke(result);
		}

		public object Invoke(Delegate method, params object[] args)
		{
			return _sync.Invoke(method, args);
		}

		public abstract void Enable();

		/// <summary>
		/// Every Disable overload funnels here: the reason is logged, then DoDisable is handed to
		/// SynchroneInvokeHelper.PostOrExecute with this strategy as target. For example,
		/// Disable("{0} lost", "feed") logs "Disable invoked: feed lost".
		/// </summary>
		public void Disable(string reason)
		{
			_logger.InfoFormat("Disable invoked: {0}", reason);
			SynchroneInvokeHelper.PostOrExecute(this, DoDisable);
		}

		public void Disable(string format, object arg0)
		{
			Disable(string.Format(format, arg0));
		}

		public void Disable(string format, object arg0, object arg1)
		{
			Disable(string.Format(format, arg0, arg1));
		}

		public void Disable(string format, object arg0, object arg1, object arg2)
		{
			Disable(string.Format(format, arg0, arg1, arg2));
		}

		public void Disable(string format, params object[] args)
		{
			Disable(string.Format(format, args));
		}

		public void Disable(IFormatProvider provider, string format, params object[] args)
		{
			Disable(string.Format(provider, format, args));
		}

		protected abstract void DoDisable();

		public abstract StrategyBase Copy();

		public Price TheoAsk
		{
			get { return _theoAsk; }
			protected set
			{
				if(_theoAsk == value)
				{
					return;
				}
				_theoAsk = value;
				OnPropertyChanged(TheoAskPropertyName);
			}
		}

		public Price TheoBid
		{
			get { return _theoBid; }
			protected set
			{
				if(_theoBid == value)
				{
					return;
				}
				_theoBid = value;
				OnPropertyChanged(TheoBidPropertyName);
			}
		}

		public uint? TheoBidQuantity
		{
			get { return _theoBidQuantity; }
			protected set
			{
				if(_theoBidQuantity == value)
				{
					return;
				}
				_theoBidQuantity = value;
				OnPropertyChanged(TheoBidQuantityPropertyName);
			}
		}

		public uint? TheoAskQuantity
		{
			get { return _theoAskQuantity; }
			protected set
			{
				if(_theoAskQuantity == value)
				{
					return;
				}
				_theoAskQuantity = value;
				OnPropertyChanged(TheoAskQuantityPropertyName);
			}
		}

		public double? BidVol
		{
			get { return _bidVol; }
			protected set
			{
				// object.Equals is used instead of ==: for NaN, == is false and would re-notify on
				// every NaN-to-NaN set, whereas Equals treats two NaNs as equal. Two nulls also
				// compare equal.
				if(object.Equals(_bidVol, value))
				{
					return;
				}
				_bidVol = value;
				OnPropertyChanged(BidVolPropertyName);
			}
		}

		public double? AskVol
		{
			get { return _askVol; }
			protected set
			{
				if(object.Equals(_askVol, value))
				{
					return;
				}
				_askVol = value;
				OnPropertyChanged(AskVolPropertyName);
			}
		}

		/// <summary>
		/// Read from the list on each call rather than cached, so it always matches the list's
		/// current state.
		/// </summary>
		public bool? InstrumentAvailability
		{
			get { return Instruments.Availability; }
		}

		/// <summary>
		/// Plain flag with no notification or side effects in this class.
		/// </summary>
		public bool Editing { get; set; }

		public abstract void UpdateUIOrders();

		public abstract void ForceVariableUpdates();

		public override string ToString()
		{
			return Name;
		}

		/// <summary>
		/// Label for the leasing root, e.g. "Strategy: Alpha" for a strategy named Alpha.
		/// </summary>
		string ILeaseRoot.RootName { get { return string.Format("Strategy: {0}", Name); } }
	}
}
