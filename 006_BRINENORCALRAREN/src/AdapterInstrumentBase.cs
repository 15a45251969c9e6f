using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using BRINENOR.CALRAREN.Enumeration;


namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// <para><b>Abstract</b> type that implements the <see cref="IAdapterInstrument"/> interface.</para>
	/// </summary>
	/// <remarks>
	/// <para>This type serves as a partial implementation for all concrete <see cref="IAdapterInstrument"/> types that are exposed by custom adapter implementations.</para>
	/// </remarks>
	[SuppressUnmanagedCodeSecurity]
	public abstract class AdapterInstrumentBase<T> : IAdapterInstrument, IDisposable where T: AdapterInstrumentBase<T>
	{
		#region Private Fields
		private IInstrumentWriter _writer = null;
		private DiscoveryState _discoveryState;

		private Price _bid;
		private uint _bidQuantity = 0;
		private Price _ask;
		private uint _askQuantity = 0;
		private Price _last;
		private uint _lastQuantity = 0;
		private Price _settle;
		private Price _change;
		private Price _high;
		private Price _low;
		private Price _open;
		private Price _highLimit;
		private Price _lowLimit;
		private uint _volume = 0;
		private InstrumentStatus _status;

		private IInstrumentAdapter _instrument = null;

		/// <summary>
		/// The owning adapter passed to the constructor. Dispose and closing the instrument use it
		/// without a null check, so it must not be null.
		/// </summary>
		protected AdapterBase<T> _adapter = null;
		#endregion

		#region Constructor
		/// <summary>
		/// <para>Creates the instrument for the given adapter.</para>
		/// </summary>
		/// <param name="adapter">
		/// <para>The adapter that owns the instrument.</para>
		/// </param>
		protected AdapterInstrumentBase(AdapterBase<T> adapter)
		{
			_adapter = adapter;
		}
		#endregion

		#region Private Methods
		/// <summary>
		/// <para>Called when the associated <see cref="Instrument"/> is closing.</para>
		/// </summary>
		private void OnInstrumentClosing()
		{
			//Release all orders via ForgetOrder()
			ReadOnlyDictionary<OrderID, Order> orders = this.Instrument.Orders;
			// ForgetOrder is called for every order while the collection is being enumerated. If
			// ForgetOrder removes the order from Instrument.Orders, the enumeration can fail.
			foreach(Order order in orders.Values)
			{
				_adapter.ForgetOrder(order);
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// <para>The associated <see cref="IInstrumentWriter"/> object, that is used to write data back to GK.</para>
		/// </summary>
		/// <seealso cref="InstrumentWriter"/>
		public IInstrumentWriter Writer
		{
			get { return _writer; }
			set
			{
				// Assigning the same writer again does nothing. Replacing a writer does not close
				// the old one.
				if (_writer == value)
				{
					return;
				}
				_writer = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the state of discovery (recognition).</para>
		/// </summary>
		/// <seealso cref="DiscoveryState"/>
		/// <value>
		/// <para>The current <see cref="DiscoveryState"/> of the instrument.</para>
		/// <para>When set, the new state is automatically propagated throughout the system.</para>
		/// </value>
		public DiscoveryState DiscoveryState
		{
			get { return _discoveryState; }
			set
			{
				// A changed state is forwarded at once, so Writer must be assigned before
				// DiscoveryState is set to a new value.
				if (_discoveryState == value)
				{
					return;
				}
				_discoveryState = value;

				//Forward to Writer
				this.Writer.DiscoveryState = _discoveryState;
			}
		}


		//Market Data


		/// <summary>
		/// <para>Gets or sets the <see cref="Bid"/> price.</para>
		/// </summary>
		/// <seealso cref="Bid"/>
		/// <value>
		/// <para>The current <see cref="Bid"/> price.</para>
		/// </value>
		protected Price Bid
		{
			set
			{
				// Each market-data setter compares the new value with the cached one first, so the
				// writer only receives changes. Setting Bid to the same price twice writes once.
				// Every setter requires Writer to be non-null.
				if (value == _bid)
				{
					return;
				}
				_bid = value;

				//Brodcast
				Writer.Bid = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="BidQuantity"/>.</para>
		/// </summary>
		/// <seealso cref="BidQuantity"/>
		/// <value>
		/// <para>The current <see cref="BidQuantity"/>.</para>
		/// </value>
		protected uint BidQuantity
		{
			set
			{
				// The quantity fields start at 0, so setting 0 before any other value sends
				// nothing to the writer.
				if (value == _bidQuantity)
				{
					return;
				}
				_bidQuantity = value;

				//Brodcast
				Writer.BidQuantity = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Ask"/> price.</para>
		/// </summary>
		/// <seealso cref="Ask"/>
		/// <value>
		/// <para>The current <see cref="Ask"/> price.</para>
		/// </value>
		protected Price Ask
		{
			set
			{
				if (value == _ask)
				{
					return;
				}
				_ask = value;

				//Brodcast
				Writer.Ask = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="AskQuantity"/>.</para>
		/// </summary>
		/// <seealso cref="AskQuantity"/>
		/// <value>
		/// <para>The current <see cref="AskQuantity"/>.</para>
		/// </value>
		protected uint AskQuantity
		{
			set
			{
				if (value == _askQuantity)
				{
					return;
				}
				_askQuantity = value;

				//Brodcast
				Writer.AskQuantity = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Last"/> price.</para>
		/// </summary>
		/// <seealso cref="Last"/>
		/// <value>
		/// <para>The current <see cref="Last"/> price.</para>
		/// </value>
		protected Price Last
		{
			set
			{
				if (value == _last)
				{
					return;
				}
				_last = value;

				//Brodcast
				Writer.Last = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="LastQuantity"/>.</para>
		/// </summary>
		/// <seealso cref="LastQuantity"/>
		/// <value>
		/// <para>The current <see cref="LastQuantity"/>.</para>
		/// </value>
		protected uint LastQuantity
		{
			set
			{
				if (value == _lastQuantity)
				{
					return;
				}
				_lastQuantity = value;

				//Brodcast
				Writer.LastQuantity = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Settle"/> price.</para>
		/// </summary>
		/// <seealso cref="Settle"/>
		/// <value>
		/// <para>The current <see cref="Settle"/> price.</para>
		/// </value>
		protected Price Settle
		{
			set
			{
				if (value == _settle)
				{
					return;
				}
				_settle = value;

				//Brodcast
				Writer.Settle = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Change"/> price.</para>
		/// </summary>
		/// <seealso cref="Change"/>
		/// <value>
		/// <para>The current <see cref="Change"/> price.</para>
		/// </value>
		protected Price Change
		{
			set
			{
				if (value == _change)
				{
					return;
				}
				_change = value;

				//Brodcast
				Writer.Change = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="High"/> price.</para>
		/// </summary>
		/// <seealso cref="High"/>
		/// <value>
		/// <para>The current <see cref="High"/> price.</para>
		/// </value>
		protected Price High
		{
			set
			{
				if (value == _high)
				{
					return;
				}
				_high = value;

				//Brodcast
				Writer.High = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Low"/> price.</para>
		/// </summary>
		/// <seealso cref="Low"/>
		/// <value>
		/// <para>The current <see cref="Low"/> price.</para>
		/// </value>
		protected Price Low
		{
			set
			{
				if (value == _low)
				{
					return;
				}
				_low = value;

				//Brodcast
				Writer.Low = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Open"/> price.</para>
		/// </summary>
		/// <seealso cref="Open"/>
		/// <value>
		/// <para>The current <see cref="Open"/> price.</para>
		/// </value>
		protected Price Open
		{
			set
			{
				if (value == _open)
				{
					return;
				}
				_open = value;

				//Brodcast
				Writer.Open = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="HighLimit"/> price.</para>
		/// </summary>
		/// <seealso cref="HighLimit"/>
		/// <value>
		/// <para>The current <see cref="HighLimit"/> price.</para>
		/// </value>
		protected Price HighLimit
		{
			set
			{
				if (value == _highLimit)
				{
					return;
				}
				_highLimit = value;

				//Brodcast
				Writer.HighLimit = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="LowLimit"/> price.</para>
		/// </summary>
		/// <seealso cref="LowLimit"/>
		/// <value>
		/// <para>The current <see cref="LowLimit"/> price.</para>
		/// </value>
		protected Price LowLimit
		{
			set
			{
				if (value == _lowLimit)
				{
					return;
				}
				_lowLimit = value;

				//Brodcast
				Writer.LowLimit = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Volume"/>.</para>
		/// </summary>
		/// <seealso cref="Volume"/>
		/// <value>
		/// <para>The current <see cref="Volume"/>.</para>
		/// </value>
		protected uint Volume
		{
			set
			{
				if (value == _volume)
				{
					return;
				}
				_volume = value;

				//Brodcast
				Writer.Volume = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the <see cref="Status"/> of the instrument.</para>
		/// </summary>
		/// <seealso cref="Status"/>
		/// <value>
		/// <para>The current <see cref="Status"/> of the instrument.</para>
		/// </value>
		protected InstrumentStatus Status
		{
			set
			{
				if (value == _status)
				{
					return;
				}
				_status = value;

				//Brodcast
				Writer.Status = value;
			}
		}

		/// <summary>
		/// <para>Gets or sets the associated (coupled) <see cref="IInstrumentAdapter"/> type on GK side.</para>
		/// </summary>
		public IInstrumentAdapter Instrument
		{
			get
			{
				return _instrument;
			}
			set
			{
				// An equality check keeps a repeated assignment from subscribing the same handlers
				// twice.
				if (_instrument == value)
				{
					return;
				}

				// The old instrument is unhooked and unlinked first, so its Closing event cannot
				// drop orders for this object after it is replaced.
				if (_instrument != null)
				{
					//Uncouple events
					_instrument.Closing -= _instrument_Closing;
					_instrument.PriceModelChanged -= _instrument_PriceModelChanged;

					//Reset coupling of old value
					_instrument.AdapterInstrument = null;
				}

				_instrument = value;

				if (_instrument != null)
				{
					//Update reference of new value
					_instrument.AdapterInstrument = this;

					//Couple events
					_instrument.Closing += _instrument_Closing;
					_instrument.PriceModelChanged += _instrument_PriceModelChanged;
				}
			}
		}
		#endregion

		#region Public Methods
		public Price CreatePrice(string priceString, double? priceDecimal)
		{
			// A null string or a null value gives Price.Empty instead of a half-built price. For
			// example, ("1.25", null) returns Price.Empty.
			if (priceString == null || priceDecimal == null)
			{
				return Price.Empty;
			}
			return CreatePrice(priceString, priceDecimal.Value);
		}
		public Price CreatePrice(string priceString, double priceDecimal)
		{
			// The price is built against the coupled host instrument. If Instrument is null when
			// this is called, a null instrument is passed to Price.Create.
			return Price.Create((IInstrument)this.Instrument, priceString, priceDecimal);
		}
		#endregion

		#region IAdapterInstrument Members
		public event EventHandler Updated;

		public abstract void SetSubscription(SubscriptionFrequency frequency);

		public abstract bool NewOrder(Order order);
		public abstract bool ReplaceOrder(Order order, uint quantity, Price limitPrice);
		public abstract bool CancelOrder(Order order);
		public abstract Price GetPrice(string price);
		public abstract Price GetPrice(string price, RoundingOption roundingOption);
		public abstract Price GetPrice(double price, RoundingOption roundingOption);
		public abstract Price GetPrice(Price price, int priceIncrements);
		public IAdapterInstrument Underlying { get; set; }

		public IAdapter Adapter
		{
			get { return _adapter; }
		}
		public abstract void EnableDepthUpdates();
		public abstract void DisableDepthUpdates();
		#endregion

		#region IDisposable Members
		public void Dispose()
		{
			// Runs the dispose work through the adapter, so the writer is closed and the events
			// are unhooked on the adapter's thread and not on the caller's.
			SynchroneInvokeHelper.PostOrExecute(_adapter, delegate
			{
				Dispose(true);
				GC.SuppressFinalize(this);
			});
		}

		#region Destructor
		/// <summary>
		/// <para>Called when the garbage collector destroys the object.</para>
		/// </summary>
		~AdapterInstrumentBase()
		{
			//DO NOT enqueue on GUI thread when called by GC.
			Dispose(false);
		}
		#endregion

		#region Dispose Routine
		/// <summary>
		/// <para>Disposes the object. Can be called from the destructor or explitly.</para>
		/// </summary>
		/// <param name="disposing">
		/// <para><c>True</c>, when called explitly, <c>false</c> when called from destructor.</para>
		/// </param>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				//Remove from Instruments
				_adapter.Instruments.Remove(this.Instrument.Identifier);

				//Unsubscribe from events
				_instrument.Closing -= _instrument_Closing;
				_instrument.PriceModelChanged -= _instrument_PriceModelChanged;

				// The writer is closed before it is dropped. After this, any setter of a
				// market-data property throws, because it writes to a null Writer.
				Writer.Close();
				Writer = null;
				// Setting Instrument to null also clears the host instrument's AdapterInstrument
				// link, so the host no longer points at a disposed object.
				this.Instrument = null;
				this.Underlying = null;
			}
		}
		#endregion
		#endregion

		/// <summary>
		/// <para>Called when the <see cref="Updated"/> event was invoked.</para>
		/// </summary>
		protected void OnUpdated()
		{
			EventHandler handler = Updated;
			// The handler is copied to a local first, so a subscriber removing itself between the
			// check and the call cannot cause a null invocation.
			if (handler != null)
			{
				handler(this, EventArgs.Empty);
			}
		}

		#region Event Handling
		void _instrument_Closing(object sender, EventArgs e)
		{
			OnInstrumentClosing();
		}
		IPriceModel _priceModel;
		void _instrument_PriceModelChanged(object sender, EventArgs e)
		{
			// A host without a price model falls back to default(IdentityPriceModel). If
			// IdentityPriceModel is a class, that default is null.
			_priceModel = _instrument.PriceModel ?? default(IdentityPriceModel);
		}
		#endregion
	}
}
