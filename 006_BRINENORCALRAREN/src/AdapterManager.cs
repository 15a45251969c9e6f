/*
 * Discovers adapter plugins in the subdirectories of an Adapters folder next to the executing
 * assembly, reading their AdapterAttribute and configuration fields through reflection-only
 * loading, and launches each one on its own STA thread that runs a dispatcher loop. FromWorkspace
 * restores saved settings on a background task, launches adapters and opens their instruments,
 * tracking a pending batch of weakly referenced instruments to raise InstrumentsStartLoading and
 * InstrumentsDoneLoading. A launch hands control between the caller and the adapter thread through
 * a shared lock. Adapters that close with a retry reason are reconnected by timers whose interval
 * doubles on each tick. An AssemblyResolve handler, hooked in the constructor and removed in
 * Dispose, loads dependencies from the directories of launched adapters.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using Nito.Async;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using JALVANEX;
using Timer = System.Timers.Timer;

namespace BRINENOR.CALRAREN
{
    [SuppressUnmanagedCodeSecurity]
    public class AdapterManager
    {
        /// <summary>
        /// Absolute path, so AddResolutionPath's Path.Combine with the application base keeps it
        /// unchanged; this directory must exist when the constructor runs, since
        /// Directory.EnumerateDirectories throws for a missing directory.
        /// </summary>
        public readonly string AdapterDirectory = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Adapters");

        /// <summary>
        /// Full directory paths searched by CurrentDomain_AssemblyResolve; one entry per launched
        /// adapter, and the set drops repeats when the same adapter is launched again.
        /// </summary>
        private readonly HashSet<string> _additionalPaths = new HashSet<string>();

        /// <summary>
        /// Filled once in the constructor and never replaced, keyed by the name from each adapter's
        /// AdapterAttribute.
        /// </summary>
        public ReadOnlyDictionary<string, AdapterInfo> Adapters { get; private set; }

        /// <summary>
        /// Target of the public Invoke and BeginInvoke members; Run uses it to queue changes to the
        /// active adapter collection from adapter threads.
        /// </summary>
        private readonly GenericSynchronizingObject _sync = new GenericSynchronizingObject(GenericSynchronizingObject.AsyncExceptionAction.Discard);

        /// <summary>
        /// Adapters whose thread has entered its dispatcher loop; added and removed only through
        /// BeginInvoke calls made in LaunchAdapterImplContext.Run.
        /// </summary>
        private readonly ThreadSafeObservableCollection<AdapterInfo> _activeAdapters;
        /// <summary>
        /// Collection of AdapterInfo objects which have been launched and are still alive. Threadsafe.
        /// </summary>
        public ThreadSafeObservableCollection<AdapterInfo>.Consumer ActiveAdapters { get { return _activeAdapters.ConsumerManager; } }

        /// <summary>
        /// Private, but reachable from the nested context class, which queues these two through the
        /// manager's BeginInvoke instead of calling them on the adapter thread.
        /// </summary>
        private void AddActiveAdapter(AdapterInfo ai) { _activeAdapters.Add(ai); }
        private void RemoveActiveAdapter(AdapterInfo ai) { _activeAdapters.Remove(ai); }

        private static readonly ILog _logger = Log.ByType(typeof(AdapterManager));

        /// <summary>
        /// Adapters whose InstrumentSubscribed event is hooked for the current FromWorkspace batch;
        /// guarded by the lock on _instrumentsToSubscribe.
        /// </summary>
        private readonly List<IAdapter> _currentAdaptersSubscribingToInstruments = new List<IAdapter>();
        /// <summary>
        /// Pending batch of instruments not yet reported as subscribed; weak references let
        /// instruments be collected while pending, and Adapter_InstrumentSubscribed prunes those
        /// that were.
        /// </summary>
        private readonly HashSet<WeakReference<IInstrument>> _instrumentsToSubscribe = new HashSet<WeakReference<IInstrument>>();
        /// <summary>
        /// Set lookups and removals depend on this table returning an equal WeakReference each time
        /// the same instrument is looked up.
        /// </summary>
        private readonly WeakReferenceTable<IInstrument> _weakRefs = new WeakReferenceTable<IInstrument>();

        private UserSession _userSession;

        /// <summary>
        /// Maps each running reconnect timer to the adapter it reconnects; set to null by Dispose,
        /// after which StopReconnectTimer does nothing.
        /// </summary>
        private Dictionary<Timer, AdapterInfo> _reconnectTimers = new Dictionary<Timer, AdapterInfo>();

        /// <summary>
        /// Raised after an adapter in FromWorkspace is Configured and does not pass validation.
        /// </summary>
        public event EventHandler<EventArgs<ConfigException>> WorkspaceLoadError;
        /// <summary>
        /// Raises the WorkspaceLoadError event
        /// </summary>
        /// <param name="e"></param>
        public void OnWorkspaceLoadError(EventArgs<ConfigException> e)
        {
            // Copying the delegate first means a handler removed on another thread between the
            // null check and the call cannot cause a NullReferenceException; the other raisers
            // follow the same pattern.
            var handler = WorkspaceLoadError;
            if (handler != null) handler(this, e);
        }

        /// <summary>
        /// Raised when all the instruments that are currently loading are loaded
        /// </summary>
        public event EventHandler InstrumentsDoneLoading;
        /// <summary>
        /// Raises the InstrumentsDoneLoading event
        /// </summary>
        /// <param name="e"></param>
        private void OnInstrumentsDoneLoading(EventArgs e)
        {
            var handler = InstrumentsDoneLoading;
            if (handler != null) handler(this, e);
        }

        /// <summary>
        /// Invoked when instruments are commencing loading
        /// </summary>
        public event EventHandler InstrumentsStartLoading;
        private void OnInstrumentsStartLoading(EventArgs e)
        {
            var handler = InstrumentsStartLoading;
            if (handler != null) handler(this, e);
        }

        /// <summary>
        /// Raised when an adapter launch attempt has began (as a result of LaunchAdapter)
        /// </summary>
        public event EventHandler<EventArgs<AdapterInfo>> LaunchAttemptStarted;
        /// <summary>
        /// Raised when an adapter launch attempt has completed (as a result of LaunchAdapter)
        /// </summary>
        public event EventHandler<EventArgs<AdapterInfo>> LaunchAttemptComplete;

        private void OnLaunchAttemptStarted(EventArgs<AdapterInfo> e)
        {
            var handler = LaunchAttemptStarted;
            if (handler != null)
                handler(this, e);
        }
        private void OnLaunchAttemptComplete(EventArgs<AdapterInfo> e)
        {
            var handler = LaunchAttemptComplete;
            if (handler != null)
                handler(this, e);
        }

        /// <summary>
        /// These four members pass straight through to _sync, letting callers marshal work onto the
        /// manager's synchronizing object.
        /// </summary>
        public bool InvokeRequired { get { return _sync.InvokeRequired; } }
        public IAsyncResult BeginInvoke(Delegate method, params object[] args) { return _sync.BeginInvoke(method, args); }
        public object EndInvoke(IAsyncResult result) { return _sync.EndInvoke(result); }
        public object Invoke(Delegate method, params object[] args) { return _sync.Invoke(method, args); }

        /// <summary>
        /// Adapter discovery runs synchronously here, so building a manager reads every adapter
        /// assembly before returning.
        /// </summary>
        public AdapterManager(UserSession userSession)
        {
            _userSession = userSession;

            Adapters = GetAdapters();
            _activeAdapters = new ThreadSafeObservableCollection<AdapterInfo>();

            // The handler stays attached to the whole AppDomain until Dispose detaches it.
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
        }

        /// <summary>
        /// Constructs the adapters dictionary
        /// </summary>
        /// <returns></returns>
        private ReadOnlyDictionary<string, AdapterInfo> GetAdapters()
        {
            // First adapter with a given name wins; later ones with the same name are logged and
            // dropped.
            var adapters = new Dictionary<string, AdapterInfo>();

            var applicationAssemblies = AppDomain.CurrentDomain.GetAssemblies();
            // Full name to file location for every non-dynamic assembly already loaded, used by
            // GetAdaptersImpl to resolve reflection-only dependencies of adapter assemblies.
            var knownAssemblies = applicationAssemblies
                .Where(x => !x.IsDynamic)
                .ToDictionary(x => x.FullName, x => x.Location);

            // Each subdirectory must hold a dll named after the directory, so Adapters/Foo is read
            // from Adapters/Foo/Foo.dll; any other files in it are not discovered here.
            var enumerateFiles =
                from subDirectory in Directory.EnumerateDirectories(AdapterDirectory)
                let path = Path.Combine(subDirectory, Path.GetFileName(subDirectory) + ".dll")
                select path;

            foreach (var file in enumerateFiles)
            {
                if (!File.Exists(file))
                {
                    _logger.ErrorFormat("No assembly file named {0} exists in adapter directory {1}.", Path.GetFileName(file), Path.GetDirectoryName(file));
                    continue;
                }

                // Returns null for non-assemblies, assemblies built against a different core
                // assembly, assemblies without AdapterAttribute and unreadable metadata; each case
                // is logged there and skipped here.
                var aid = GetAdaptersImpl(this, file, knownAssemblies, _logger);
                if (aid == null)
                {
                    _logger.ErrorFormat("Failed to load adapter info from assembly file {0}.", file);
                    continue;
                }
                var adapterName = aid.Name;
                var adapter = new AdapterInfo(this, aid);

                AdapterInfo existing;
                if (adapters.TryGetValue(adapterName, out existing))
                {
                    _logger.ErrorFormat("Duplicate adapter name encountered: {0} from {1} (originally seen in {2}).", adapterName, file, existing.AssemblyFile);
                    continue;
                }

                adapters.Add(adapterName, adapter);
            }

            // Unlaunched AdapterInfo objects; launching happens later through LaunchAdapter or
            // FromWorkspace.
            return adapters.AsReadOnly();
        }

        public AdapterWorkspaceItem[] ToWorkspace()
        {
            // One workspace item per discovered adapter, whether launched or not.
            return Adapters.Select(x => x.Value.ToWorkspace()).ToArray(Adapters.Count);
        }

        /// <summary>
        /// Static and filled on first use, so the server is asked for these credentials once per
        /// process, even across several managers.
        /// </summary>
        public static WELVANIXLoginData WELVANIXLoginData { get; set; }
        /// <summary>
        /// Returns at once; the work runs on a task-pool thread and any exception that escapes it
        /// is only logged by the continuation.
        /// </summary>
        public void FromWorkspace(AdapterWorkspaceItem[] wItems)
        {
            Task.Factory.StartNew(() =>
            {
                foreach (var wItem in wItems)
                {
                    AdapterInfo ai;
                    // Saved items for adapters that were not discovered at startup are skipped
                    // with a warning.
                    if (!Adapters.TryGetValue(wItem.Name, out ai))
                    {
                        _logger.WarnFormat("AdapterManager loading from workspace: Adapter \"{0}\" not loaded; ignoring adapter configuration", wItem.Name);
                        continue;
                    }

                    ai.DefaultAccount = wItem.DefaultAccount;

                    // Update configure settings from workspace
                    if (wItem.Configuration != null)
                    {
                        foreach (var line in wItem.Configuration)
                        {
                            // A saved key sets the first config field with the same name; keys
                            // that match no field are ignored and fields with no saved key keep
                            // their values.
                            foreach (var configField in ai.OfflineConfigFields)
                            {
                                if (configField.Name != line.Key)
                                    continue;

                                configField.Value = line.Value;
                                break;
                            }
                        }
                    }

                    // WELVANIX loads its own login info from the server
                    else if (ai.Name == "WELVANIX")
                    {
                        // Skips the whole entry, including launch and instruments, if the session
                        // lacks the WELVANIX service.
                        if (!_userSession.Services.Contains(ai.Service))
                            continue;

                        // An error from the server throws out of the whole loop, so items after
                        // this one are not processed and the continuation logs the exception.
                        if (WELVANIXLoginData == null)
                        {
                            string errorMessage;
                            WELVANIXLoginData = _userSession.ReadWELVANIXLoginData(out errorMessage);
                            if (errorMessage != null)
                                throw new ArgumentException("Could not retrieve WELVANIX login credentials from the server");
                        }

                        foreach (var configField in ai.OfflineConfigFields)
                        {
                            switch (configField.Name)
                            {
                                case "ServerType":
                                    // Maps the server string to the ServerType field: "PROD" gives
                                    // 1, "SIM" gives 2, and any other value throws and ends the
                                    // task.
                                    switch (WELVANIXLoginData.Server)
                                    {
                                        case "PROD": configField.Value = 1; break;
                                        case "SIM": configField.Value = 2; break;
                                        default: throw new Exception("Something bad happened, Morgan!");
                                    }
                                    break;
                                case "ApplicationID":
                                    configField.Value = WELVANIXLoginData.AppName;
                                    break;
                                case "LicenseID":
                                    configField.Value = WELVANIXLoginData.AppLicense;
                                    break;
                                case "Firm":
                                    configField.Value = WELVANIXLoginData.Firm;
                                    break;
                                case "UserID":
                                    configField.Value = WELVANIXLoginData.Username;
                                    break;
                                case "Password":
                                    configField.Value = WELVANIXLoginData.Password;
                                    break;
                                // Left at its existing value; config fields not named in this
                                // switch are untouched too.
                                case "PriceUpdateFrequency":
                                    break;
                            }
                        }
                    }

                    // Stays null unless this pass launches the adapter, so an adapter already
                    // running gets no instrument batch and no BeginOpenInstrument calls below.
                    IAdapter adapter = null;

                    if (wItem.Launched)
                    {
                        // Launch adapter
                        if (ai.Runtime == null)
                        {
                            _logger.DebugFormat("AdapterManager loading from workspace: Launching adapter \"{0}\"", ai.Name);
                            try
                            {
                                // Adapters with an Unknown service launch regardless of the
                                // session; others need their service among the session's services,
                                // or the launch is skipped silently.
                                if ((ai.Service == UserSession.Service.Unknown) || _userSession.Services.Contains(ai.Service))
                                {
                                    if (ai.Connect())
                                    {
                                        _logger.DebugFormat("AdapterManager loading from workspace: Adapter \"{0}\" launched", ai.Name);
                                        // Captured only after a successful Connect, when Runtime
                                        // has been set.
                                        adapter = ai.Runtime.Adapter;
                                    }
                                    else
                                    {
                                        _logger.WarnFormat("AdapterManager loading from workspace: Failed to launch adapter \"{0}\"", ai.Name);
                                    }
                                }
                            }
                            catch (ConfigException x)
                            {
                                _logger.ErrorFormat("AdapterManager loading from workspace: Issue with configuration loaded for adapter \"{0}\"", ai.Name);
                                // A configuration error raises WorkspaceLoadError and skips this
                                // item's instruments and underlying map.
                                OnWorkspaceLoadError(x.ToEventArgs());
                                continue;
                            }
                            catch (Exception x)
                            {
                                // Any other launch failure is logged and likewise skips the rest
                                // of this item.
                                _logger.ErrorFormat(String.Format("AdapterManager loading from workspace: Unexpected excepting while trying to launch adapter \"{0}\"", ai.Name), x);
                                continue;
                            }
                        }
                        else
                        {
                            // Debug only; the instruments below are still added to the adapter
                            // info.
                            _logger.DebugFormat("AdapterManager loading from workspace: Adapter \"{0}\" already launched", ai.Name);
                        }
                    }

                    // The pending batch is shared with Adapter_InstrumentSubscribed, which runs on
                    // adapter threads, so it is only touched under its lock.
                    lock (_instrumentsToSubscribe)
                    {
                        // A batch is only started by a launched adapter with instruments to
                        // subscribe, as only their subscriptions end it.
                        if (adapter != null && wItem.Instruments.Length != 0)
                        {
                            // Only the first adapter joining an empty batch raises
                            // InstrumentsStartLoading, so overlapping loads produce one start and
                            // one done event.
                            if (_currentAdaptersSubscribingToInstruments.Count == 0)
                                OnInstrumentsStartLoading(EventArgs.Empty);

                            // Adds all saved instruments first; the loop below takes invalid or
                            // expired ones back out.
                            _instrumentsToSubscribe.UnionWith(wItem.Instruments.Select(x => _weakRefs[x]));

                            _currentAdaptersSubscribingToInstruments.Add(adapter);
                            // Subscribing while the lock is held means a subscription reported by
                            // the adapter waits until this batch is fully recorded.
                            adapter.InstrumentSubscribed += Adapter_InstrumentSubscribed;
                        }
                    }

                    foreach (var instr in wItem.Instruments)
                    {
                        var iadapter = instr as IInstrumentAdapter;
                        var toRemove = false;
                        // DateTime.MinValue marks an instrument with no expiry; an expiry before
                        // the current local time is skipped.
                        if (iadapter != null && iadapter.Expiry != DateTime.MinValue && iadapter.Expiry < DateTime.Now)
                        {
                            _logger.WarnFormat("AdapterManager loading from workspace: Did not subscribe to expired instrument: {0}",
                                iadapter.ShortDescription);
                            toRemove = true;
                        }
                        // Instruments that are not IInstrumentAdapter, or whose identifier source
                        // differs from this adapter's name, are dropped.
                        if ((iadapter == null) || (instr.Identifier.Source != ai.Name))
                        {
                            _logger.WarnFormat("AdapterManager loading from workspace: Found invalid instrument in adapter \"{0}\"; ignoring instrument", ai.Name);
                            toRemove = true;
                        }

                        if (toRemove)
                        {
                            // Removed from the pending batch so it is not awaited by
                            // Adapter_InstrumentSubscribed.
                            lock (_instrumentsToSubscribe)
                                _instrumentsToSubscribe.Remove(_weakRefs[instr]);
                            continue;
                        }

                        // Opening is requested only when this pass launched the adapter; the
                        // subscription result arrives later through InstrumentSubscribed.
                        if (adapter != null)
                            adapter.BeginOpenInstrument(iadapter);

                        // Valid instruments are recorded on the adapter info whether or not it was
                        // launched, so a later launch reopens them.
                        ai.AddInstrument(iadapter);
                    }

                    // Replaces the adapter's map with the saved one, including null.
                    ai.UnderlyingMap = wItem.UnderlyingMap;
                }
            },
            // Cleanup
            TaskCreationOptions.None).ContinueWith(a =>
            {
                // A faulted task carries an AggregateException; it is logged here so it is
                // observed.
                if (a.Exception != null)
                {
                    _logger.Error("AdapterManager encountered exception(s) while loading from workspace", a.Exception);
                }
            });
        }

        /// <summary>
        /// Runs on whatever thread raised InstrumentSubscribed, for any adapter in the current
        /// batch.
        /// </summary>
        private void Adapter_InstrumentSubscribed(object sender, BRINENOR.CALRAREN.Event.InstrumentEventArgs e)
        {
            // Looked up before taking the lock; the set is only touched inside it.
            var weakRef = _weakRefs[e.Instrument];

            lock (_instrumentsToSubscribe)
            {
                // Receive all instruments we sent out, also from other adapters.
                if (!_instrumentsToSubscribe.Remove(weakRef))
                    return;

                // Dead references are pruned on each hit. For a batch of A, B and C where C has
                // been collected, the subscription of A leaves B and C, the one of B removes B and
                // prunes C, and the batch ends.
                _instrumentsToSubscribe.RemoveWhere(x => !x.IsAlive);

                // If we received all the instruments we sent out...
                if (_instrumentsToSubscribe.Count == 0)
                {
                    // Raised while holding the lock, so handlers run on the adapter's thread
                    // before the batch is reset.
                    OnInstrumentsDoneLoading(EventArgs.Empty);

                    foreach (var adapter in _currentAdaptersSubscribingToInstruments)
                        adapter.InstrumentSubscribed -= Adapter_InstrumentSubscribed;

                    // Emptying both collections lets the next FromWorkspace start a new batch and
                    // raise InstrumentsStartLoading again.
                    _instrumentsToSubscribe.Clear();
                    _currentAdaptersSubscribingToInstruments.Clear();
                }
            }
        }

        /// <summary>
        /// Returns the new runtime, or null on any failure; errors are logged and not rethrown, and
        /// LaunchAttemptComplete is raised in every case.
        /// </summary>
        public IAdapterRuntime LaunchAdapter(AdapterInfo info)
        {
            if (info == null)
                throw new ArgumentNullException("info");

            var ai = info as AdapterInfo;

            if (ai == null)
                throw new ArgumentException(string.Format("info not of type {0}", typeof(AdapterInfo).FullName), "info");

            IAdapterRuntime ret = null;

            // Registers the adapter's own directory so AssemblyResolve can find its dependencies
            // once it is loaded for real.
            AddResolutionPath(Path.Combine(AdapterDirectory, ai.AssemblyName.Name));
            OnLaunchAttemptStarted(info.ToEventArgs());
            // Info_RuntimeChanged removes itself after the first change, so each launch attempt
            // forwards at most one AdapterRuntimeChanged from this subscription.
            info.RuntimeChanged += Info_RuntimeChanged;

            try
            {
                try
                {
                    try
                    {
                        _logger.InfoFormat("Initiating {0} adapter launch", ai.Name);
                        ret = LaunchAdapterImpl(ai, _logger);
                        if (ret != null)
                        {
                            var adapter = ret.Adapter;
                            adapter.Closed += Adapter_Closed;
                            adapter.Opened += Adapter_Opened;
                        }
                    }
                    catch (TargetInvocationException x)
                    {
                        // LaunchAdapterImpl wraps failures from the adapter thread in
                        // TargetInvocationException; the inner exception is rethrown here so the
                        // log shows the real error.
                        throw x.InnerException;
                    }
                }
                catch (Exception x)
                {
                    // Logged here and not rethrown, leaving ret null.
                    _logger.Error(String.Format("Unexpected error while launching {0} adapter", ai.Name), x);
                }
                // Swallow all errors
                if (ret != null)
                    _logger.InfoFormat("Finished launching {0} adapter", ai.Name);
                else
                    _logger.ErrorFormat("Failed to launch {0} adapter", ai.Name);
                return ret;
            }
            finally
            {
                // Raised after the return value is decided, including when launching failed.
                OnLaunchAttemptComplete(info.ToEventArgs());
            }
        }

        /// <summary>
        /// Unsubscribes itself, so one close handles at most one reconnect; an adapter closed with
        /// UnexpectedRetry gets a timer that calls Connect until Adapter_Opened stops it.
        /// </summary>
        private void Adapter_Closed(object sender, EventArgs<AdapterInfo> e)
        {
            if (e.Object.DisconnectReason == AdapterDisconnectReason.UnexpectedRetry)
            {
                StartReconnectTimer(e.Object);
            }

            if (e.Object.Runtime != null && e.Object.Runtime.Adapter != null)
            {
                e.Object.Runtime.Adapter.Closed -= Adapter_Closed;
            }
        }

        public event EventHandler AdapterRuntimeChanged;

        protected void OnAdapterRuntimeChanged(EventArgs e)
        {
            var handler = AdapterRuntimeChanged;
            if (handler != null) handler(this, e);
        }

        /// <summary>
        /// Forwards only the first runtime change after a launch attempt, then detaches.
        /// </summary>
        private void Info_RuntimeChanged(object sender, EventArgs e)
        {
            var info = (AdapterInfo)sender;
            info.RuntimeChanged -= Info_RuntimeChanged;
            OnAdapterRuntimeChanged(e);
        }

        /// <summary>
        /// A successful open ends any reconnect attempts for that adapter and detaches this
        /// handler.
        /// </summary>
        private void Adapter_Opened(object sender, EventArgs<AdapterInfo> e)
        {
            StopReconnectTimer(e.Object);

            if (e.Object.Runtime != null && e.Object.Runtime.Adapter != null)
            {
                e.Object.Runtime.Adapter.Opened -= Adapter_Opened;
            }
        }

        private void StartReconnectTimer(AdapterInfo ai)
        {
            // A System.Timers.Timer repeats by default, so this keeps firing on a pool thread
            // until StopReconnectTimer stops it; the first attempt comes after 6000 ms.
            var timer = new Timer();
            timer.Interval = 6000;
            timer.Elapsed += ReconnectTimer_Tick;
            timer.Start();
            _reconnectTimers.Add(timer, ai);
        }

        /// <summary>
        /// No-op after Dispose has cleared the timer table or when the adapter has no timer.
        /// </summary>
        private void StopReconnectTimer(AdapterInfo ai)
        {
            if (_reconnectTimers == null)
                return;

            // With no match FirstOrDefault yields a default pair whose Key is null, caught by the
            // next check; only the first timer found for this adapter is stopped.
            var timer = _reconnectTimers.FirstOrDefault(x => x.Value == ai).Key;
            if (timer == null)
                return;

            timer.Elapsed -= ReconnectTimer_Tick;
            timer.Stop();
            _reconnectTimers.Remove(timer);
        }

        /// <summary>
        /// Each tick doubles the interval before reconnecting, so attempts come 6 s, 12 s, 24 s and
        /// so on after the previous one.
        /// </summary>
        private void ReconnectTimer_Tick(object sender, EventArgs e)
        {
            var timer = sender as Timer;
            AdapterInfo ai;
            if (!_reconnectTimers.TryGetValue(timer, out ai))
                throw new InvalidOperationException("Couldn't find adapterinfo associated with the reconnect timer");

            // The check keeps the doubled value finite; once the interval reaches half of
            // double.MaxValue it stops growing.
            if (timer.Interval < double.MaxValue / 2)
                timer.Interval *= 2;  // exponential backoff, capped to avoid an overflow runtime exception

            // The result is not checked here; a successful reconnect is seen through
            // Adapter_Opened, which stops this timer.
            ai.Connect();
        }

        /// <summary>
        /// Disposes the AdapterManager and its children, as well as all adapters attached to it.
        /// </summary>
        public void Dispose()
        {
            // Cleanup reconnect timers
            var temp = Adapters;
            // Stopping timers before nulling the table, since StopReconnectTimer needs the table
            // to find them.
            foreach (var pair in temp)
            {
                StopReconnectTimer(pair.Value);
            }
            _reconnectTimers = null;

            // Taken under the same lock as Adapter_InstrumentSubscribed so an in-flight
            // subscription does not see a half-cleared batch.
            lock (_instrumentsToSubscribe)
            {
                _currentAdaptersSubscribingToInstruments.Clear();
                _instrumentsToSubscribe.Clear();
            }
            _userSession = null;

            // Detaches the domain-wide resolver hooked in the constructor.
            AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
        }

        /// <summary>
        /// Relative paths are resolved against the application base; rooted ones, such as those
        /// built from AdapterDirectory, pass through Path.Combine unchanged.
        /// </summary>
        private void AddResolutionPath(string additionalPath)
        {
            if (additionalPath == null)
                throw new ArgumentNullException("additionalPath");

            var appBase = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
            _additionalPaths.Add(Path.GetFullPath(Path.Combine(appBase, additionalPath)));
        }

        private IEnumerable<string> GetAdditionalPathFiles()
        {
            // Lazy query: every call enumerates the registered directories again, so files added
            // since launch are found.
            var files =
                from additionalPath in _additionalPaths
                from file in Directory.EnumerateFiles(additionalPath)
                select new { additionalPath, file };

            // The extension comparison is case-sensitive, so a file ending in ".DLL" is not
            // considered.
            var dlls =
                from a in files
                let extension = Path.GetExtension(a.file)
                where extension == ".dll" || extension == ".exe"
                select a.file;

            return dlls;
        }

        /// <summary>
        /// Tried for any assembly the runtime could not find; the first file whose full assembly
        /// name equals the requested name is loaded.
        /// </summary>
        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            foreach (var file in GetAdditionalPathFiles())
            {
                try
                {
                    // Files that fail the AssemblyImage check, do not match or throw while being
                    // read are skipped without logging.
                    if (AssemblyImage.IsAssembly(file) && args.Name == AssemblyName.GetAssemblyName(file).FullName)
                        return Assembly.LoadFile(file);
                }
                catch
                {
                }
            }
            // Null lets the runtime report the load failure as usual.
            return null;
        }

        /// <summary>
        /// Static and read-only with respect to the caller; it only inspects the file and returns
        /// the data used to build an AdapterInfo, or null.
        /// </summary>
        private static AdapterInfo.Data GetAdaptersImpl(AdapterManager caller, string assemblyFile, IDictionary<string, string> knownAssemblies, ILog logger)
        {
            if (logger == null)
                throw new ArgumentNullException("logger");

            AssemblyName dll;
            // The GetAssemblyName call may throw exceptions due to bad dlls, etc. If it's not an assembly, continue!
            try
            {
                // Throws for files that are not managed assemblies; those are warned about and
                // skipped.
                dll = AssemblyName.GetAssemblyName(assemblyFile);
            }
            catch (Exception x)
            {
                logger.WarnFormat("Problem encountered with file '" + assemblyFile + "' in the adapters directory", x);
                return null;
            }

            // Reflection-only loading reads metadata without running any of the adapter's code.
            var assembly = Assembly.ReflectionOnlyLoadFrom(assemblyFile);
            var calrarenAssemblyName = typeof(Core).Assembly.GetName();

            // Take(2) is enough to tell zero, one or several references apart for the check below.
            var calrarenDependency = assembly
                .GetReferencedAssemblies()
                .Where(dependency => dependency.Name == calrarenAssemblyName.Name)
                .Take(2)
                .ToArray();

            // Exactly one reference to the core assembly is required.
            if (calrarenDependency.Length != 1)
            {
                logger.ErrorFormat("Couldn't find {0} in referenced assemblies of {1} adapter.", calrarenAssemblyName.Name, dll.Name);
                return null;
            }

            var referencedCalrarenAssemblyName = calrarenDependency[0];
            // Full names include version, culture and public key token, so an adapter built
            // against another build of the core assembly is rejected.
            if (referencedCalrarenAssemblyName.FullName != calrarenAssemblyName.FullName)
            {
                logger.ErrorFormat("Reference to {0} in adapter {1} didn't match. Encountered {2}, expected {3}",
                    calrarenAssemblyName.Name, dll.Name, referencedCalrarenAssemblyName, calrarenAssemblyName);
                return null;
            }

            // Reflection-only loads do not resolve dependencies by themselves; this handler
            // supplies them from the assemblies already loaded in the domain, and returns null
            // when the name is not among them.
            ResolveEventHandler onResolveAssembly =
                (sender, args) =>
                {
                    try
                    {
                        return Assembly.ReflectionOnlyLoadFrom(knownAssemblies[args.Name]);
                    }
                    catch (Exception)
                    {
                        return null;
                    }
                };

            // Attached only for this inspection; the finally block detaches it so handlers do not
            // pile up across adapter files.
            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += onResolveAssembly;

            try
            {
                // Attribute data from a reflection-only assembly refers to reflection-only types,
                // so the comparison uses the reflection-only counterpart of AdapterAttribute.
                var query =
                    from customAttributeData in assembly.GetCustomAttributesData()
                    let adapterAttr = typeof(AdapterAttribute).AsReflectionOnly()
                    where customAttributeData.Constructor.DeclaringType == adapterAttr
                    select customAttributeData;

                // Only the first AdapterAttribute is read; assemblies without one are skipped.
                var adapterAttributeData = query.FirstOrDefault();

                if (adapterAttributeData == null)
                {
                    logger.WarnFormat("Spotted non-adapter assembly {0} in the adapters directory", assemblyFile);
                    return null;
                }

                // NOTE MakeAttribute doesn't always work when custom attributes refer to types defined in the target assembly.
                // Unfortunate, but we shouldn't ever encounter a problem that bad. Hopefully.
                var adapterAttribute = adapterAttributeData.MakeAttribute<AdapterAttribute>();

                var name = adapterAttribute.Name;

                // An adapter without an offline configuration type gets an empty field list, not
                // null.
                var offlineConfigFields = new ConfigField[] { };
                if (adapterAttribute.OfflineConfigType != null)
                {
                    // Reflectively acquire a list of all public fields and properties
                    // which are tagged with a ConfigFieldAttribute
                    var members =
                        from memberInfo in adapterAttribute.OfflineConfigType.GetMembers(BindingFlags.Public | BindingFlags.Instance)
                        where memberInfo.MemberType ==
                              MemberTypes.Field ||
                              (memberInfo.MemberType == MemberTypes.Property
                                  && ((PropertyInfo)memberInfo).CanWrite)
                        let configAttrs =
                            (from customAttr in memberInfo.GetCustomAttributesData()
                             where customAttr.Constructor.DeclaringType.ReflectionEquals(typeof(ConfigFieldAttribute))
                             select customAttr.MakeAttribute<ConfigFieldAttribute>()).ToArray()
                        orderby (configAttrs.Length != 0) ? configAttrs[0].Order : Int32.MaxValue, memberInfo.Name
                        select new
                        {
                            memberInfo,
                            configAttrs
                        };

                    // Each member becomes a ConfigField with its first ConfigFieldAttribute, or
                    // null for members that carry none.
                    var q = members.Select(a => new ConfigField(a.memberInfo, a.configAttrs.FirstOrDefault()));

                    offlineConfigFields = q.ToArray();
                }

                return new AdapterInfo.Data
                {
                    AssemblyFile = assemblyFile,
                    AssemblyName = dll,
                    Name = name,
                    OfflineConfigFields = offlineConfigFields,
                    ShortInstrumentDescriptionFormat = adapterAttribute.ShortInstrumentDescriptionFormat,
                    LongInstrumentDescriptionFormat = adapterAttribute.LongInstrumentDescriptionFormat,
                    Service = adapterAttribute.Service
                };
            }
            catch (Exception x)
            {
                // One unreadable adapter assembly is skipped; the others are still discovered.
                logger.Error("Problem encountered reading adapter information from " + assemblyFile, x);
                return null;
            }
            finally
            {
                // Runs on every exit path, including the early returns above.
                AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve -= onResolveAssembly;
            }
        }

        /// <summary>
        /// Carries state between the launching caller and the adapter's thread: Run fills Adapter,
        /// Runtime or Exception under Lock, and LaunchAdapterImpl reads them after waiting on Lock.
        /// </summary>
        private class LaunchAdapterImplContext
        {
            private readonly ILog _logger;
            private readonly AdapterInfo _info;

            public IAdapter Adapter { get; private set; }
            public IAdapterRuntime Runtime { get; private set; }
            public Exception Exception { get; private set; }

            private AdapterInfo Info { get { return _info; } }

            /// <summary>
            /// Both the waiting caller and the adapter thread lock this; the caller holds it while
            /// starting the thread, so Run cannot enter its lock until the caller is waiting.
            /// </summary>
            public readonly object Lock = new object();

            private List<IAdapter> currentAdaptersSubscribingToInstruments = new List<IAdapter>();
            /// <summary>
            /// Instruments of this launch not yet reported as subscribed; null when no set has been
            /// made yet and after the last one is reported.
            /// </summary>
            private HashSet<BRINENOR.CALRAREN.IInstrument> instrumentsToSubscribe;

            public LaunchAdapterImplContext(AdapterInfo info, ILog logger)
            {
                _logger = logger;
                _info = info;
            }

            /// <summary>
            /// Hooked only on adapters that connected; it must run on the adapter's own thread,
            /// whose name LaunchAdapterImpl set to the assembly name.
            /// </summary>
            private static void adapter_Closed(object sender, EventArgs e)
            {
                var adapter = (IAdapter)sender;
                var aInfo = adapter.Info;
                if (Thread.CurrentThread.Name != aInfo.AssemblyName.Name)
                    throw new Exception("adapter_Closed invoked from wrong thread: " + Thread.CurrentThread.Name);

                // Shuts down the dispatcher of the adapter's thread, ending the loop Run started
                // so its finally block can dispose the adapter.
                DispatcherHelper.Shutdown(System.Windows.Threading.Dispatcher.CurrentDispatcher);
            }

            /// <summary>
            /// Entry point of the adapter thread; it returns at once if the launch fails, and
            /// otherwise stays in the dispatcher loop until the adapter closes.
            /// </summary>
            public void Run()
            {
                lock (Lock)
                {
                    try
                    {
                        // Failures reported as false leave Runtime and Exception null, so
                        // LaunchAdapterImpl returns null.
                        if (!LaunchAdapter())
                        {
                            // An adapter that did not connect gets no runtime, so nothing else
                            // would dispose it.
                            if (Adapter != null)
                                Adapter.Dispose();
                            return;
                        }

                        // Built on this thread, so CurrentDispatcher is the adapter thread's
                        // dispatcher.
                        Runtime = new AdapterInfo.AdapterRuntime(Info, Adapter, System.Windows.Threading.Dispatcher.CurrentDispatcher);
                    }
                    catch (Exception x)
                    {
                        // Stored for LaunchAdapterImpl, which rethrows it on the calling thread.
                        Exception = x;
                        return;
                    }
                    finally
                    {
                        // Wakes the waiting caller; it resumes only after this lock block is left,
                        // when Runtime or Exception is already set. A pulse with no waiter has no
                        // effect.
                        Monitor.Pulse(Lock);
                    }
                }

                var am = Info.Manager;
                // Queued through the manager's synchronizing object, not applied on this thread.
                am.BeginInvoke(new Action<AdapterInfo>(am.AddActiveAdapter), Info);
                try
                {
                    DispatcherHelper.Run();
                }
                finally
                {
                    am.BeginInvoke(new Action<AdapterInfo>(am.RemoveActiveAdapter), Info);
                    // Runs once the dispatcher loop ends, on this thread, after queuing removal
                    // from the active list.
                    Adapter.Dispose();
                    // Clearing Runtime after Dispose lets a later FromWorkspace or reconnect see
                    // the adapter as not launched; only while it is still this launch's runtime, as
                    // a Disconnect has cleared it already and a launch since then has set its own.
                    if (ReferenceEquals(Info.Runtime, Runtime))
                        Info.Runtime = null;
                }
            }

            /// <summary>
            /// Removes each reported instrument of this launch; when the set is empty it raises
            /// InstrumentsDoneLoading, which LaunchAdapterImpl forwards to the manager, then
            /// detaches and resets.
            /// </summary>
            private void Adapter_InstrumentSubscribed(object sender, BRINENOR.CALRAREN.Event.InstrumentEventArgs e)
            {
                if (instrumentsToSubscribe == null)
                    return;

                if (instrumentsToSubscribe.Contains(e.Instrument))
                    instrumentsToSubscribe.Remove(e.Instrument);

                if (instrumentsToSubscribe.Count <= 0)
                {
                    OnInstrumentsDoneLoading(EventArgs.Empty);

                    foreach (var adapter in currentAdaptersSubscribingToInstruments)
                        adapter.InstrumentSubscribed -= Adapter_InstrumentSubscribed;

                    instrumentsToSubscribe = null;
                    currentAdaptersSubscribingToInstruments.Clear();
                }
            }

            public event EventHandler InstrumentsDoneLoading;

            /// <summary>
            /// Raises the InstrumentsDoneLoading event
            /// </summary>
            /// <param name="e"></param>
            private void OnInstrumentsDoneLoading(EventArgs e)
            {
                var handler = InstrumentsDoneLoading;
                if (handler != null) handler(this, e);
            }

            public event EventHandler InstrumentsStartLoading;
            /// <summary>
            /// Raises the InstrumentsStartLoading event
            /// </summary>
            /// <param name="e"></param>
            private void OnInstrumentsStartLoading(EventArgs e)
            {
                var handler = InstrumentsStartLoading;
                if (handler != null) handler(this, e);
            }

            /// <summary>
            /// Loads and configures the adapter on the current thread and returns whether it
            /// connected; Adapter is set only when the launch attribute returned an adapter.
            /// </summary>
            private bool LaunchAdapter()
            {
                try
                {
                    // A real load this time, unlike the reflection-only read used during
                    // discovery, so the adapter's code can run.
                    var assembly = Assembly.LoadFrom(Info.AssemblyFile);
                    AdapterAttribute adapterAttribute;

                    try
                    {
                        // Single throws InvalidOperationException for zero or for several
                        // attributes; both are logged as a missing attribute and fail the launch.
                        adapterAttribute = (AdapterAttribute)assembly.GetCustomAttributes(typeof(AdapterAttribute), false).Single();
                    }
                    catch (InvalidOperationException)
                    {
                        _logger.ErrorFormat("Executed LaunchAdapter for an assembly which didn't specify AdapterAttribute: {0}",
                            Info.AssemblyName.Name);
                        return false;
                    }

                    object offlineConfig = null;
                    var offlineConfigType = adapterAttribute.OfflineConfigType;
                    if (offlineConfigType != null)
                    {
                        // Needs a public parameterless constructor on the configuration type.
                        offlineConfig = Activator.CreateInstance(offlineConfigType);
                        var exceptions = new List<KeyValuePair<ConfigField, Exception>>();

                        foreach (var field in Info.OfflineConfigFields)
                        {
                            // Each configuration field must match exactly one public instance
                            // member by name; Single throws otherwise, and the exception reaches
                            // Run's catch as a launch failure.
                            var members = offlineConfigType.GetMember(field.Name, BindingFlags.Public | BindingFlags.Instance);
                            var member = members.Single();
                            // Enum fields hold the underlying value, converted back with
                            // Enum.ToObject on the type named by the field.
                            var value = field.Type.EnumSymbols != null
                                ? Enum.ToObject(Type.GetType(field.Type.TypeName), field.Value)
                                : field.Value;

                            switch (member.MemberType)
                            {
                                case MemberTypes.Field:
                                    ((FieldInfo)member).SetValue(offlineConfig, value);
                                    break;
                                case MemberTypes.Property:
                                    try
                                    {
                                        ((PropertyInfo)member).SetValue(offlineConfig, value, null);
                                    }
                                    catch (TargetInvocationException x)
                                    {
                                        // Property setter failures arrive wrapped in
                                        // TargetInvocationException; they are collected so all
                                        // invalid fields are reported together.
                                        exceptions.Add(MakePair.Do(field, x.InnerException));
                                    }
                                    break;
                                default:
                                    throw new InvalidOperationException("Could not populate member with value. Member was not a field or a property.");
                            }
                        }

                        // Thrown only after every field has been tried, carrying each failing
                        // field with its error.
                        if (exceptions.Count != 0)
                            throw new ConfigException(exceptions);
                    }

                    var disp = System.Windows.Threading.Dispatcher.CurrentDispatcher;
                    // Installed before the adapter is created, so the adapter starts with this
                    // thread's dispatcher context as SynchronizationContext.Current.
                    SynchronizationContext.SetSynchronizationContext(DispatcherHelper.CreateContext(disp));

                    IAdapter adapter;
                    try
                    {
                        // Errors from the attribute's launch method are logged and fail the launch
                        // without an exception.
                        adapter = adapterAttribute.LaunchAdapter(_info, offlineConfig);
                    }
                    catch (Exception x)
                    {
                        _logger.Error("Encountered exception while launching " + adapterAttribute.Name + " adapter", x);
                        return false;
                    }

                    // Returns before Adapter is set, so Run has nothing to dispose.
                    if (adapter == null)
                        return false;

                    if (currentAdaptersSubscribingToInstruments.Count == 0)
                        OnInstrumentsStartLoading(EventArgs.Empty);

                    if (adapter != null)
                    {
                        // The set is rebuilt when this adapter info already holds instruments, and
                        // created when none exists yet.
                        if (Info.InstrumentCount > 0 || instrumentsToSubscribe == null)
                            instrumentsToSubscribe = new HashSet<BRINENOR.CALRAREN.IInstrument>();
                        instrumentsToSubscribe.UnionWith(Info.GetInstruments());

                        currentAdaptersSubscribingToInstruments.Add(adapter);
                        adapter.InstrumentSubscribed += Adapter_InstrumentSubscribed;
                    }

                    // Instruments are reopened and the close handler hooked only on a connected
                    // adapter; an unconnected one is returned with false for Run to dispose.
                    var connected = adapter.Connected;
                    if (connected)
                    {
                        // Reopens every instrument recorded on the adapter info, such as those
                        // added by FromWorkspace before this launch.
                        foreach (IInstrumentAdapter instr in Info.GetInstruments())
                        {
                            _logger.InfoFormat("Reconnecting instrument for {0} adapter: {1}", Info.Name, instr.LongDescription);
                            adapter.BeginOpenInstrument(instr);
                        }

                        adapter.Closed += adapter_Closed;
                    }

                    Adapter = adapter;
                    return connected;
                }
                finally
                {
                    // The matching Wait in LaunchAdapterImpl can only resume after Run leaves its
                    // lock, so this earlier pulse does not let the caller read results early.
                    Monitor.Pulse(Lock);
                }
            }
        }

        /// <summary>
        /// Blocks the caller until the adapter thread has finished launching, then returns its
        /// runtime or null, or throws TargetInvocationException wrapping the thread's exception.
        /// </summary>
        private IAdapterRuntime LaunchAdapterImpl(AdapterInfo info, ILog logger)
        {
            var runInfo = new LaunchAdapterImplContext(info, logger);
            // Context events are forwarded so listeners of the manager also see loading events
            // from launches outside FromWorkspace.
            runInfo.InstrumentsStartLoading += AdapterImpl_InstrumentsStartLoading;
            runInfo.InstrumentsDoneLoading += AdapterImpl_InstrumentDoneLoading;

            // Each adapter runs on its own STA thread named after its assembly; adapter_Closed
            // compares the thread name with the adapter's Info.AssemblyName.Name.
            var staThread = new Thread(runInfo.Run)
            {
                Name = info.AssemblyName.Name
            };
            // Set before Start, as the apartment state cannot be changed once the thread is
            // running.
            staThread.SetApartmentState(ApartmentState.STA);

            lock (runInfo.Lock)
            {
                // Started while holding the lock so the thread's Run blocks on it until Wait below
                // releases it, making the pulse impossible to miss.
                staThread.Start();
                // Returns only after Run pulses and leaves its lock block, when the results are
                // final.
                Monitor.Wait(runInfo.Lock);
            }

            // Wrapped so LaunchAdapter's inner catch can unwrap it and log the original exception.
            if (runInfo.Exception != null)
                throw new TargetInvocationException(runInfo.Exception);

            // Null when the adapter did not connect or was not created.
            return runInfo.Runtime;
        }

        /// <summary>
        /// Relays the context's start event from the adapter thread to the manager's
        /// InstrumentsStartLoading.
        /// </summary>
        void AdapterImpl_InstrumentsStartLoading(object sender, EventArgs e)
        {
            OnInstrumentsStartLoading(e);
        }

        /// <summary>
        /// Relays the context's done event from the adapter thread to the manager's
        /// InstrumentsDoneLoading.
        /// </summary>
        void AdapterImpl_InstrumentDoneLoading(object sender, EventArgs e)
        {
            OnInstrumentsDoneLoading(e);
        }
    }
}
