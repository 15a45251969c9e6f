using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Threading;
using Nito.Async;
using BRINENOR.GK3.Forms;
using BRINENOR.CALRAREN;
using Application = System.Windows.Forms.Application;

namespace BRINENOR.GK3.Strategies
{
    /// <summary>
    /// Owns the strategy list and runs strategy work on its own highest-priority dispatcher thread.
    /// It marshals calls onto that thread through ISynchronizeInvoke.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class StrategyManager : ISynchronizeInvoke, IDisposable
    {
        private static readonly ILog _logger = Log.ByType(typeof (StrategyManager));
        private GenericSynchronizingObject _sync;
        private readonly ThreadSafeObservableCollection<StrategyBase> _strategies;
        private ThreadDispatcher.Handle _dispatcherHandle;

        public ThreadSafeObservableCollection<StrategyBase>.Consumer Strategies
        {
            get
            {
                return _strategies.ConsumerManager;
            }
        }

        public Dispatcher StrategyDispatcher
        {
            get { return _dispatcherHandle.Dispatcher; }
        }

        public StrategyManager()
        {
            // The thread is created before anything touches StrategyDispatcher, because that
            // property reads from the handle.
            _dispatcherHandle = ThreadDispatcher.Create("Strategy", ThreadPriority.Highest, false);
            StrategyDispatcher.UnhandledException += StrategyDispatcher_UnhandledException;

            // The synchronizing object is built inside the dispatcher, so it captures the strategy
            // thread's context and later PostOrExecute calls run there.
            DispatcherHelper.Send(StrategyDispatcher, () => { _sync = new GenericSynchronizingObject(GenericSynchronizingObject.AsyncExceptionAction.Rethrow); });

            _strategies = new ThreadSafeObservableCollection<StrategyBase>();
        }

        private readonly HashSet<StrategyListForm> _windows = new HashSet<StrategyListForm>();
        public void AddForm(StrategyListForm window)
        {
            // _windows is a plain HashSet, so it is only changed through the strategy thread.
            _sync.PostOrExecute(() => _windows.Add(window));
        }

        public void RemoveForm(StrategyListForm window)
        {
            _sync.PostOrExecute(() => _windows.Remove(window));
        }

        private static void StrategyDispatcher_UnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            _logger.Fatal("Strategy thread encountered an unexpected exception; please check your position", e.Exception);
        }

        #region AddStrategy functions

        /// <summary>
        /// Adds a strategy to the StrategyManager and UI, optionally to the specified window.
        /// </summary>
        /// <param name="strategy">The strategy to add.</param>
        /// <param name="win">The specific window to add it to (optional).</param>
        public void Add(StrategyBase strategy, StrategyListForm win = null)
        {
            // With more than one list window open and no target given, the user is asked to pick
            // one and the strategy is not added here. The choice form takes over adding it.
            IEnumerable<StrategyListForm> forms = Program.WindowManager.ZOrderList.OfType<StrategyListForm>();
            if (win == null && forms.Take(2).Count() > 1)
            {
                new SelectStrategyListForm(forms, strategy).Show();
                return;
            }
            win = win ?? forms.FirstOrDefault();

            if (win == null)
            {
                //If none are open, open one.
                win = new StrategyListForm();
                win.Show();
            }
            // The window adds the strategy on its own thread, while the manager list is updated at
            // once on the caller's thread.
            win.Post(() => win.AddStrategy(strategy));
            _strategies.Add(strategy);
        }

        /// <summary>
        /// Removes a strategy from the Strategy Manager.
        /// </summary>
        /// <param name="strategy">The strategy to remove.</param>
        public void Remove(StrategyBase strategy)
        {
            // Dispose runs after the strategy leaves the list, so subscribers never see a disposed
            // strategy still present.
            _sync.PostOrExecute(() =>
                {
                    _strategies.Remove(strategy);
                    strategy.Dispose();
                });
        }

        /// <summary>
        /// Copies a strategy and adds it to the StrategyManager and UI.
        /// </summary>
        /// <param name="original">The strategy to copy.</param>
        /// <param name="win">The window to add the copy to.</param>
        public void Clone(StrategyBase original, StrategyListForm win)
        {
            _sync.PostOrExecute(() =>
                {
                    StrategyBase strategy = original.Copy();
                    // The leading asterisk marks the copy in the list.
                    strategy.Name = "*" + strategy.Name;
                    // The window is updated on the main UI thread, while the list, variable and
                    // order updates stay on the strategy thread.
                    Program.MainThread.BeginInvoke(new Action<StrategyBase>(win.AddStrategy), strategy);
                    _strategies.Add(strategy);
                    strategy.ForceVariableUpdates();
                    strategy.UpdateUIOrders();
                });
        }

        /// <summary>
        /// Copies a strategy, sets the primary instrument, and adds it to the StrategyManager and UI.
        /// </summary>
        /// <param name="original">The strategy to copy</param>
        /// <param name="win">The window to add the copy to.</param>
        /// <param name="instrument">The primary instrument to set the copy to.</param>
        public void CloneWithNewPrimary(StrategyBase original, StrategyListForm win, IInstrument instrument)
        {
            _sync.PostOrExecute(() =>
                {
                    StrategyBase strategy = original.Copy();
                    strategy.Instruments.Primary = instrument;
                    // The copy is named from the new primary's strike and call/put.
                    strategy.Name = strategy.Instruments.Primary.Strike + " " + strategy.Instruments.Primary.CallPut;
                    Program.MainThread.BeginInvoke(new Action<StrategyBase>(win.AddStrategy), strategy);
                    _strategies.Add(strategy);
                    strategy.ForceVariableUpdates();
                    strategy.UpdateUIOrders();
                });
        }

        /// <summary>
        /// Adds a strategy to theStrategyManager and UI. Use only with combinations from serialized workspaces.
        /// </summary>
        /// <param name="strat">The strategy to add.</param>
        public void AddFromWorkspace(StrategyBase strat)
        {
            _sync.PostOrExecute(() => _strategies.Add(strat));
        }

        #endregion

        /// <summary>
        /// Updates the order objects of all strategies in the manager. Intended to be used with PFills.
        /// </summary>
        public void UpdateAllStrategyUI()
        {
            // Runs on the caller's thread without going through _sync.
            foreach (StrategyBase strat in _strategies)
            {
                strat.UpdateUIOrders();
            }
        }

        /// <summary>
        /// Constructs T on the strategy thread and blocks until it is done. For a value type,
        /// default(T) is returned in place of a new instance.
        /// </summary>
        public T Create<T>() where T : new()
        {
            return _sync.SendOrExecute<T>(() =>
            {
                if (default(T) != null)
                {
                    return default(T);
                }
                return new T();
            });
        }

        /// <summary>
        /// Shuts down the strategy thread. Strategies in the list are not disposed here.
        /// </summary>
        public void Dispose()
        {
            _dispatcherHandle.Dispose();
        }

        #region ISynchronizeInvoke Interface Members

        public bool InvokeRequired
        {
            get { return _sync.InvokeRequired; }
        }

        public IAsyncResult BeginInvoke(Delegate method, params Object[] args)
        {
            return _sync.BeginInvoke(method, args);
        }

        public Object EndInvoke(IAsyncResult result)
        {
            return _sync.EndInvoke(result);
        }

        public Object Invoke(Delegate method, params Object[] args)
        {
            return _sync.Invoke(method, args);
        }

        #endregion
    }
}
