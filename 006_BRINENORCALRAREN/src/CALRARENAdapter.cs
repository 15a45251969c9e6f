using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Security;
using System.Windows.Threading;
using Nito.Async;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.CALRAREN {
	/// <summary>
	/// Base class for all adapters providing fundamental functionalities.
	/// </summary>
	[SuppressUnmanagedCodeSecurity()]
	public abstract class AdapterBase : IAdapter, IAccountProvider, IDisposable, ISynchronizeInvoke {
		/// <summary>
		/// Calls made through ISynchronizeInvoke are marshalled to the thread that constructed the
		/// adapter.
		/// </summary>
		private readonly GenericSynchronizingObject _sync = 
			new GenericSynchronizingObject(
				GenericSynchronizingObject.AsyncExceptionAction.Exception);
		private IList<Account> _accounts;
		private bool _connected;
		private readonly DispatcherTimer _tmrIdleTick;

		/// <summary>
		/// Constructs a new instance of the <see cref="BRINENOR.CALRAREN.AdapterBase"/> class.
		/// </summary>
		/// <param name="adapterInfo">The <see cref="AdapterInfo"/> instance representing this adapter</param>
		protected AdapterBase(AdapterInfo adapterInfo) {

			if (_sync == null)
				throw new InvalidOperationException("Cannot instantiate an adapter on a thread with no synchronization context.");

			this.Info = adapterInfo;

			// Raises IdleTick about ten times a second, at Background priority, on the
			// constructing thread's dispatcher. The adapter should therefore be built on a thread
			// whose dispatcher runs, such as the GUI thread.
			_tmrIdleTick = new DispatcherTimer(TimeSpan.FromMilliseconds(100), DispatcherPriority.Background, DoTick, Dispatcher.CurrentDispatcher) {IsEnabled = true};
			// Stopped when its dispatcher shuts down, before Dispose: under Mono the timer runs on
			// its own thread and would go on queuing ticks that the dispatcher never runs.
			Dispatcher.CurrentDispatcher.ShutdownStarted += (sender, e) => _tmrIdleTick.Stop();
		}

		~AdapterBase() {
			Dispose(false);
		}

		/// <summary>
		/// Only the disposing path does any work; from the finalizer it throws, naming the adapter
		/// that was never disposed.
		/// </summary>
		private void Dispose(bool disposing) {
			if (!disposing) {
				throw new Exception("Adapter " + Info.Name + " was not properly disposed");
			}

			// stop timer
			_tmrIdleTick.Stop();

			// close adapter if not yet closed
			this.SendOrExecute(() => {
			    // Close runs only while connected, so disposing an already closed adapter does not
			    // close it again.
			    if (Connected) {
			        Close();
			    }
			});
		}

		/// <summary>
		/// Opens the instrument over this adapter asynchroneously.
		/// </summary>
		/// <param name="instrument">An instance of <see cref="IInstrumentAdapter"/></param>
		public abstract void BeginOpenInstrument(IInstrumentAdapter instrument);

		/// <summary>
		/// Returns an existing <see cref="InstrumentFacet"/> that uses the instrument on this adapter.
		/// </summary>
		public abstract InstrumentFacet GetInstrumentFacet(InstrumentIdentifier basis);

		/// <summary>
		/// Closes all subscriptions.
		/// </summary>
		public abstract void Close();

		#region Properties

		/// <summary>
		/// Gets/sets the <see cref="AdapterInfo"/> instance of the current instance of this adapter.
		/// </summary>
		public AdapterInfo Info { get; set; }

		/// <summary>
		/// Gets a boolean value indicating whether the default account is read-only.
		/// </summary>
		public bool IsDefaultAccountReadOnly {
			// Always false; the default account can always be set.
			get { return false; }
		}

		/// <summary>
		/// Gets/sets the default account to use for transactions.
		/// </summary>
		public Account DefaultAccount {
			// Stored in Info, so Info must be set before this is read or written.
			get { return Info.DefaultAccount; }
			set { Info.DefaultAccount = value; }
		}

		public IList<Account> Accounts {
			get { return _accounts; }
			// AccountsChanged fires on every assignment, even with the same list. Changes made
			// inside the list raise nothing, so assign a new list to notify listeners.
			protected set {
				_accounts = value;
				if (AccountsChanged != null) {
					AccountsChanged(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Gets/sets a boolean value indicating whether the adapter is currently connected.
		/// </summary>
		public bool Connected {
			get { return _connected; }

			// Every assignment raises Opened or Closed, even when the value does not change.
			// Closing is never raised here; derived adapters call OnClosing themselves.
			protected set {
				_connected = value;

				// raising events			
				if (!_connected) {
					OnClosed(new EventArgs<AdapterInfo>(this.Info));
				}
				else
					OnOpened(new EventArgs<AdapterInfo>(this.Info));
			}
		}

		/// <summary>
		/// Gets/sets the disconnect reason in case <see cref="Connected"/> is false.
		/// </summary>
		public AdapterDisconnectReason DisconnectReason { get; protected set; }

		/// <summary>
		/// Gets/sets a boolean value indicating whether the adapter should automatically reconnect if a
		/// disconnection occurred.
		/// </summary>
		public bool AutoReconnect { get; protected set; }

		#endregion

		#region Private/Protected Methods

		private void DoTick(object sender, EventArgs e) {
			OnIdleTick();
		}

		#endregion

		#region Events

		public event EventHandler AccountsChanged;

		/// <summary>
		/// Raised when the adapter is closing.
		/// </summary>
		public event EventHandler<EventArgs<AdapterInfo>> Closing;

		/// <summary>
		/// Raised when the adapter has been closed.
		/// </summary>
		public event EventHandler<EventArgs<AdapterInfo>> Closed;

		/// <summary>
		/// Raised when the adapter has been opened.
		/// </summary>
		public event EventHandler<EventArgs<AdapterInfo>> Opened;

		/// <summary>
		/// Raised when the GUI thread should update its values if necessary.
		/// </summary>
		public event EventHandler IdleTick;

		/// <summary>
		/// Raised when an instrument has been subscribed to the adapter's feed.
		/// </summary>
		/// <remarks>At this point, the facet's status should be initializing</remarks>
		public event InstrumentEventHandler InstrumentSubscribed;

		#endregion

		#region On{Event} Methods
		/// <summary>
		/// Raises the <see cref="Closing"/> event.
		/// </summary>
		/// <param name="e">A <see cref="EventArgs&lt;AdapterInfo&gt;"/> instance that contains the event data.</param>
		protected void OnClosing(EventArgs<AdapterInfo> e) {
			// The handler is copied to a local first, so a handler removed after the null check
			// cannot cause a null call.
			var tmp = Closing;
			if (tmp != null) {
				tmp(this, e);
			}
		}

		/// <summary>
		/// Raises the <see cref="Closed"/> event.
		/// </summary>
		/// <param name="e">A <see cref="EventArgs&lt;AdapterInfo&gt;"/> instance that contains the event data.</param>
		protected void OnClosed(EventArgs<AdapterInfo> e) {
			var tmp = Closed;
			if (tmp != null) {
				tmp(this, e);
			}
		}

		/// <summary>
		/// Raises the <see cref="Opened"/> event.
		/// </summary>
		/// <param name="e">A <see cref="EventArgs&lt;AdapterInfo&gt;"/> instance that contains the event data.</param>
		protected void OnOpened(EventArgs<AdapterInfo> e) {
			var tmp = Opened;
			if (tmp != null) {
				tmp(this, e);
			}
		}

		/// <summary>
		/// Raises the <see cref="IdleTick"/> event.
		/// </summary>
		private void OnIdleTick() {
			var tmp = IdleTick;
			if (tmp != null) {
				tmp(this, EventArgs.Empty);
			}
		}

		/// <summary>
		/// Raises the <see cref="InstrumentSubscribed"/> event.
		/// </summary>
		/// <remarks>At this point, the facet's status should be initializing</remarks>
		protected void OnInstrumentSubscribed(InstrumentEventArgs e) {
			var tmp = InstrumentSubscribed;
			if (tmp != null) {
				tmp(this, e);
			}
		}
		#endregion

		#region IDisposable Members

		public void Dispose() {
			Dispose(true);
			// Stops the finalizer from running, and so from throwing, after a proper Dispose.
			GC.SuppressFinalize(this);
		}

		#endregion

		#region ISynchronizeInvoke Members
		/// <summary>
		/// These members let callers run code on the owning thread through the adapter itself.
		/// </summary>
		public bool InvokeRequired {
			get { return _sync.InvokeRequired; }
		}

		public IAsyncResult BeginInvoke(Delegate method, params object[] args) {
			return _sync.BeginInvoke(method, args);
		}

		public object EndInvoke(IAsyncResult result) {
			return _sync.EndInvoke(result);
		}

		public object Invoke(Delegate method, params object[] args) {
			return _sync.Invoke(method, args);
		}
		#endregion
	}

	/// <summary>
	/// Defines the exception thrown on adapter-errors.
	/// </summary>
	[Serializable]
	[SuppressUnmanagedCodeSecurity]
	public class AdapterException : Exception {
		#region Initialization

		public AdapterException() {
		}

		public AdapterException(string message)
			: base(message) {
		}

		public AdapterException(string message, Exception innerException)
			: base(message, innerException) {
		}

		/// <summary>
		/// Serializable exceptions need this constructor so they can be rebuilt when deserialized.
		/// </summary>
		protected AdapterException(SerializationInfo info, StreamingContext context)
			: base(info, context) {
		}

		#endregion
	}
}
