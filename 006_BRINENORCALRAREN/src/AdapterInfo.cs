/*
 * Holds one adapter's static description and its live connection, plus a table of instruments
 * keyed by identifier, each stored as a leased reference with this object as lessee. Connect asks
 * the AdapterManager to launch the adapter and stores the runtime. Disconnect records the
 * adapter's disconnect reason, disposes the runtime, which closes the adapter, and clears it.
 * Assigning Runtime moves the AccountsChanged subscription to the new adapter and raises both
 * change events. Instrument-adding methods run the table update on the runtime's dispatcher when
 * connected, otherwise on the caller's thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Security.Permissions;
using System.Security;
using System.Windows.Threading;
using Nito.Async;
using JALVANEX;
using BRINENOR.CALRAREN.Enumeration;


namespace BRINENOR.CALRAREN
{
    [SuppressUnmanagedCodeSecurity]
    public sealed class AdapterInfo : IAccountProvider, Leasing.IReferenceLessee
    {
        private static readonly ILog _logger = Log.ByType (typeof (AdapterInfo));

        public Dictionary<IInstrument, IInstrument> UnderlyingMap { get; set; }

        public IList<Account> Accounts
        {
            // Null while disconnected, and also after the runtime has been disposed, since Dispose
            // clears its Adapter.
            get
            {
                if (_runtime == null)
                    return null;

                var adapter = _runtime.Adapter;
                if (adapter == null)
                    return null;

                return adapter.Accounts;
            }
        }

        public event EventHandler AccountsChanged;

        private void OnAccountsChanged (EventArgs e)
        {
            // Copying the delegate first means an unsubscribe between the null check and the call
            // cannot leave a null handler.
            var accountsChanged = AccountsChanged;
            if (accountsChanged != null)
                accountsChanged (this, e);
        }

        public bool IsDefaultAccountReadOnly { get { return false; } }

        /// <summary>
        /// Static description values that the getters below read on each access.
        /// </summary>
        public class Data
        {
            public string AssemblyFile;
            public AssemblyName AssemblyName;
            public string Name;
            public ICollection<ConfigField> OfflineConfigFields;
            public string ShortInstrumentDescriptionFormat;
            public string LongInstrumentDescriptionFormat;
            public UserSession.Service Service;
        }

        public sealed class AdapterRuntime : IAdapterRuntime
        {
            public IAdapter Adapter { get; private set; }

            public AdapterInfo Info { get; private set; }

            public Dispatcher Dispatcher { get; private set; }

            internal AdapterRuntime (AdapterInfo adapterInfo, IAdapter adapter, Dispatcher dispatcher)
            {
                Info = adapterInfo;
                Adapter = adapter;
                Dispatcher = dispatcher;
            }

            public void Dispose()
            {
                // A second Dispose returns here because Adapter was cleared the first time.
                var adapter = Adapter;
                if (adapter == null)
                    return;

                try
                {
                    adapter.Close();
                }
                catch (Exception exception)
                {
                    _logger.Warn (string.Format ("Encountered exception while closing {0} adapter", Info.Name), exception);
                }

                Adapter = null;
            }
        }

        private readonly AdapterManager _adapterManager;
        private readonly Data _data;

        /// <summary>
        /// Values are leases whose lessee is this object, which is how Free learns to remove an
        /// entry.
        /// </summary>
        private readonly ConcurrentDictionaryView<InstrumentIdentifier, Leasing.LeasedReference<IInstrumentAdapter>> _instruments;
        public ConcurrentDictionaryView<InstrumentIdentifier, Leasing.LeasedReference<IInstrumentAdapter>> Instruments { get { return _instruments; } }

        public AdapterInfo (AdapterManager adapterManager, Data data)
        {
            _adapterManager = adapterManager;
            _data = data;

            _instruments = new ConcurrentDictionaryView<InstrumentIdentifier, Leasing.LeasedReference<IInstrumentAdapter>>();
        }

        public string AssemblyFile { get { return _data.AssemblyFile; } }
        public AssemblyName AssemblyName { get { return _data.AssemblyName; } }
        public string Name { get { return _data.Name; } }
        public ICollection<ConfigField> OfflineConfigFields { get { return _data.OfflineConfigFields; } }
        public string ShortInstrumentDescriptionFormat { get { return _data.ShortInstrumentDescriptionFormat; } }
        public string LongInstrumentDescriptionFormat { get { return _data.LongInstrumentDescriptionFormat; } }
        public UserSession.Service Service { get { return _data.Service; } }

        private IAdapterRuntime _runtime;
        public IAdapterRuntime Runtime
        {
            get { return _runtime; }

            internal set
            {
                // Assigning the current runtime again raises no events.
                if (ReferenceEquals (_runtime, value))
                    return;

                if (_runtime != null)
                {
                    // Detach from the old adapter first so its account changes stop reaching this
                    // object.
                    var adapter = _runtime.Adapter;
                    if (adapter != null)
                        adapter.AccountsChanged -= Runtime_Adapter_AccountsChanged;
                }

                _runtime = value;
                if (_runtime != null)
                {
                    var adapter = _runtime.Adapter;
                    if (adapter != null)
                        adapter.AccountsChanged += Runtime_Adapter_AccountsChanged;
                }

                // Raised on every real change, including to null, because Accounts is derived from
                // the runtime.
                OnAccountsChanged (EventArgs.Empty);
                OnRuntimeChanged (EventArgs.Empty);
            }
        }

        public event EventHandler RuntimeChanged;

        private void OnRuntimeChanged (EventArgs e)
        {
            var runtimeChanged = RuntimeChanged;
            if (runtimeChanged != null)
                runtimeChanged (this, e);
        }

        public Account DefaultAccount { get; set; }

        public IList<IInstrumentAdapter> GetInstruments()
        {
            // Returns a new list, so instruments added or removed later do not show up in it.
            return _instruments.Select (x => x.Value.Reference).ToList (_instruments.Count);
        }

        // This function run on an unknown thread.
        public bool AddInstrument (IInstrumentAdapter instrumentAdapter)
        {
            _logger.DebugFormat ("AddInstrument {0}", instrumentAdapter.Identifier);

            bool wasAdded = false;
            Action<IInstrumentAdapter> bla = (IInstrumentAdapter ia1) =>
            {
                _instruments.GetOrAdd (ia1.Identifier, identifier =>
                {
                    _logger.DebugFormat ("AddInstrument Added", identifier);

                    wasAdded = true;
                    return instrumentAdapter.LeaseStore.Add (this);
                });
            };

            // _runtime is read once, so the null check and the dispatcher call use the same
            // runtime.
            var runtime = _runtime;
            if (runtime != null)
                DispatcherHelper.Invoke (runtime.Dispatcher, bla, instrumentAdapter);
            else
                bla (instrumentAdapter);

            return wasAdded;
        }

        public int InstrumentCount { get { return _instruments.Count; } }


        Leasing.ILeaseRoot Leasing.IReferenceLessee.GetLeaseRoot (Leasing.LeasedReference leasedRef)
        {
            return null; // no lease-root
        }

        void Leasing.IReferenceLessee.Free (Leasing.LeasedReference leasedRef)
        {
            // Removes the entry for the instrument's identifier, then requires it to be the very
            // lease being freed; if another lease or none was stored, it throws before freeing.
            if (leasedRef == null) throw new ArgumentNullException ("leasedRef");
            var instrumentAdapter = leasedRef.Reference as IInstrumentAdapter;
            if (instrumentAdapter == null) throw new ArgumentException ("Cannot free a reference that's clearly not mine", "leasedRef");

            Leasing.LeasedReference<IInstrumentAdapter> removedRef;
            _instruments.TryRemove (instrumentAdapter.Identifier, out removedRef);

            if (!leasedRef.Equals (removedRef))
                throw new InvalidOperationException ("We have a problem");

            leasedRef.Free();
        }

        public void Dispose()
        {
            Disconnect();
        }

        public AdapterManager Manager { get { return _adapterManager; } }

        /// <summary>
        /// False when already connected; otherwise true only if the manager returned a runtime.
        /// </summary>
        public bool Connect()
        {
            if (Runtime != null)
                return false;

            Runtime = Manager.LaunchAdapter (this);
            return (Runtime != null);
        }

        public AdapterDisconnectReason DisconnectReason { get; private set; }

        public void Disconnect()
        {
            if (Runtime == null)
                return;

            // Read before Dispose, which clears the runtime's Adapter.
            DisconnectReason = Runtime.Adapter.DisconnectReason;

            _logger.InfoFormat ("Disconnecting {0} adapter", Name);
            Runtime.Dispose();
            Runtime = null;
            _logger.InfoFormat ("{0} adapter disconnected", Name);
        }

        // This function will run under an unknown thread.
        public IInstrument OpenInstrument (InstrumentIdentifier identifier)
        {
            _logger.DebugFormat ("OpenInstrument {0}", identifier);

            Func<InstrumentIdentifier, IInstrument> bla = identifier1 =>
            {
                var instrumentRef = _instruments.GetOrAdd (identifier1, identifier2 =>
                {
                    _logger.DebugFormat ("OpenInstrument Added", identifier);

                    var instrument = new Instrument (identifier2);

                    // Re-read inside the factory because it may run on the dispatcher, after the
                    // outer snapshot was taken.
                    var runtime = _runtime;
                    if (runtime != null)
                        runtime.Adapter.BeginOpenInstrument (instrument);

                    return instrument.LeaseStore.Add (this);
                });
                return instrumentRef.Reference;
            };

            var runtimee = _runtime;
            if (runtimee != null)
                return (IInstrument) DispatcherHelper.Invoke (runtimee.Dispatcher, bla, identifier);

            return bla (identifier);
        }

        public bool HasInstrument (InstrumentIdentifier identifier)
        {
            return _instruments.ContainsKey (identifier);
        }

        // !!!! This function runs on an unknown thread !!!!
        public IInstrumentAdapter AddOrUpdateInstrument (InstrumentIdentifier identifier, Func<IInstrumentAdapter, IAdapterInstrument> addInstrumentFunc, Action<IInstrumentAdapter> updateInstrumentFunc)
        {
            var instrumentRef = _instruments.AddOrUpdate (identifier, identifier1 =>
            {
                var instrument = new Instrument (identifier1);
                instrument.AdapterInstrument = addInstrumentFunc.Invoke (instrument);
                return instrument.LeaseStore.Add (this);
            }, (identifier1, instrumentRef1) =>
            {
                updateInstrumentFunc.Invoke (instrumentRef1.Reference);
                return instrumentRef1;
            });

            return instrumentRef.Reference;
        }

        /// <summary>
        /// Null when the identifier has no entry; nothing is created.
        /// </summary>
        public IInstrumentAdapter GetInstrument (InstrumentIdentifier identifier)
        {
            Leasing.LeasedReference<IInstrumentAdapter> instrumentRef;
            if (!_instruments.TryGetValue (identifier, out instrumentRef))
                return null;

            return instrumentRef.Reference;
        }

        public AdapterWorkspaceItem ToWorkspace()
        {
            return new AdapterWorkspaceItem (this);
        }

        /// <summary>
        /// Passes the adapter's event arguments on, with this object as sender.
        /// </summary>
        private void Runtime_Adapter_AccountsChanged (object sender, EventArgs e)
        {
            OnAccountsChanged (e);
        }
    }
}
