/*
 * Plays a configured sound when trading events happen on instruments and strategies, and saves and
 * restores that setup. The constructor subscribes to every instrument and strategy already in the
 * program's collections, and the change handlers keep those subscriptions current as items are
 * added. Each event handler checks whether the sender's instrument source is selected and where
 * the order came from, picks a GKEvent, and PlayEventSound looks up the Sound mapped to it. The
 * EventSounds map and the selected source set are shared by all handlers and are round-tripped
 * through SoundManagerWorkspaceData.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;
using BRINENOR.GK3.Enumeration;
using BRINENOR.GK3.Strategies;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.GK3
{
    /// <summary>
    /// Routes trading notifications to sounds, filtered by a set of selected instrument sources;
    /// the adapter manager and a non-empty instrument collection must exist before it is
    /// constructed.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal class SoundManager
    {
        private static readonly ILog _logger = Log.ByType(typeof (Sound));
        /// <summary>
        /// Source names whose instruments may trigger sounds; ShouldPlay compares each instrument's
        /// Source against this set.
        /// </summary>
        private readonly HashSet<string> _selectedSources;

        /// <summary>
        /// Holds the sounds currently mapped in EventSounds; AddEventSound and RemoveEventSound
        /// update it together with the map.
        /// </summary>
        public HashSet<Sound> Sounds { get; private set; }
        /// <summary>
        /// At most one Sound per GKEvent; a duplicate key is refused rather than overwritten.
        /// </summary>
        public ConcurrentDictionary<GKEvent, Sound> EventSounds { get; private set; }

        public SoundManager()
        {
            Sounds = new HashSet<Sound>();
            EventSounds = new ConcurrentDictionary<GKEvent, Sound>();
            // The collections above are already created when either precondition check below
            // throws.
            if (Core.AdapterManager == null)
            {
                throw new ArgumentException("Adapter must be created before Sound Manager");
            }
            // Every adapter known at construction starts out selected, so sounds play for all
            // sources until the selection is cleared or narrowed.
            _selectedSources = new HashSet<string>(Core.AdapterManager.Adapters.Keys);
            if (Program.Instruments.IsEmpty)
                throw new ArgumentNullException("Instrument Collection must be created before Sound Manager");
            // The first callback walks the current snapshot, so instruments that already exist get
            // handlers; the second handles later changes.
            Program.Instruments.SubscribeWith(view =>
                                                  {
                                                      foreach (var i in view)
                                                      {
                                                          AddSubscription(i);
                                                      }
                                                  }, Instruments_CollectionChanged);
            Program.StrategyManager.Strategies.SubscribeWith(view => { foreach (var o in view) AddSubscription(o); },
                                                             Strategies_CollectionChanged);
        }

        public void ClearEventSounds()
        {
            EventSounds.Clear();
        }

        /// <summary>
        /// Returns false when the source is already selected.
        /// </summary>
        public bool AddInstrumentSource(string instrumentSource)
        {
            return _selectedSources.Add(instrumentSource);
        }

        public void ClearSelectedAdapter()
        {
            _selectedSources.Clear();
        }

        /// <summary>
        /// If the event already has a sound, nothing changes and false is returned; Sounds is only
        /// touched after the map accepts the entry.
        /// </summary>
        public bool AddEventSound(GKEvent e, Sound sound)
        {
            if (!EventSounds.TryAdd(e, sound))
                return false;
            Sounds.Add(sound);
            return true;
        }

        /// <summary>
        /// Returns false when the event had no sound; otherwise the removed Sound is also dropped
        /// from Sounds.
        /// </summary>
        public bool RemoveEventSound(GKEvent e)
        {
            Sound sound;
            if (!EventSounds.TryRemove(e, out sound))
                return false;
            Sounds.Remove(sound);
            return true;
        }

        public bool IsInstrumentSourceSelected(string adapterInfo)
        {
            return _selectedSources.Contains(adapterInfo);
        }

        #region Event Handling Stuff

        /// <summary>
        /// Only Add and Remove are handled; other actions such as Replace or Reset change no
        /// subscriptions.
        /// </summary>
        private void Instruments_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (IInstrument i in e.NewItems)
                    {
                        AddSubscription(i);
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (IInstrument i in e.OldItems)
                    {
                        RemoveSubscription(i);
                    }
                    break;
            }
        }

        private void Strategies_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (StrategyBase s in e.NewItems)
                    {
                        AddSubscription(s);
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    break;
            }
        }

        /// <summary>
        /// Hooks all six instrument events; RemoveSubscription detaches the same six handlers.
        /// </summary>
        private void AddSubscription(IInstrument instrument)
        {
            instrument.OrderSubmitted += Instrument_OrderSubmitted;
            instrument.OrderFilled += Instrument_OrderFilled;
            instrument.OrderRejected += Instrument_OrderRejected;
            instrument.OrderDeleted += Instrument_OrderDeleted;
            instrument.OrderActionRejected += Instrument_OrderActionRejected;
            instrument.RequestForQuote += Instrument_RequestForQuote;
        }

        private void RemoveSubscription(IInstrument instrument)
        {
            instrument.OrderSubmitted -= Instrument_OrderSubmitted;
            instrument.OrderFilled -= Instrument_OrderFilled;
            instrument.OrderRejected -= Instrument_OrderRejected;
            instrument.OrderDeleted -= Instrument_OrderDeleted;
            instrument.OrderActionRejected -= Instrument_OrderActionRejected;
            instrument.RequestForQuote -= Instrument_RequestForQuote;
        }

        private void AddSubscription(StrategyBase strategy)
        {
            strategy.StatusChanged += Strategy_StatusChanged;
        }

        private void RemoveSubscription(StrategyBase strategy)
        {
            strategy.StatusChanged -= Strategy_StatusChanged;
        }

        /// <summary>
        /// Submit, reject, delete and action-reject sounds play only for orders that did not come
        /// from a strategy.
        /// </summary>
        private void Instrument_OrderSubmitted(object sender, OrderEventArgs e)
        {
            if (!ShouldPlay((IInstrument)sender) || e.Order.Source == OrderSource.Strategy) return;
            PlayEventSound(GKEvent.OrderSubmit);
        }

        private void Instrument_OrderFilled(object sender, OrderEventArgs e)
        {
            if (!ShouldPlay((IInstrument)sender)) return;
            // Fills are the one order event that also sounds for strategy orders, using separate
            // events; a WorkingQuantity of 0 counts as a complete fill, so an order with 3 of 10
            // still working plays the partial-fill sound.
            if (e.Order.Source == OrderSource.Strategy)
                PlayEventSound(e.Order.WorkingQuantity == 0 ? GKEvent.StrategyOrderFilled : GKEvent.StrategyOrderPFilled);
            else
                PlayEventSound(e.Order.WorkingQuantity == 0 ? GKEvent.OrderFilled : GKEvent.OrderPFilled);
        }

        private void Instrument_OrderRejected(object sender, OrderEventArgs e)
        {
            if (!ShouldPlay((IInstrument)sender) || e.Order.Source == OrderSource.Strategy) return;
            PlayEventSound(GKEvent.OrderReject);
        }

        private void Instrument_OrderDeleted(object sender, OrderEventArgs e)
        {
            if (!ShouldPlay((IInstrument)sender) || e.Order.Source == OrderSource.Strategy) return;
            PlayEventSound(GKEvent.OrderDelete);
        }

        private void Instrument_OrderActionRejected(object sender, OrderEventArgs e)
        {
            if (!ShouldPlay((IInstrument)sender) || e.Order.Source == OrderSource.Strategy) return;
            PlayEventSound(GKEvent.OrderActionReject);
        }

        /// <summary>
        /// The instrument is taken from the event arguments rather than from the sender.
        /// </summary>
        private void Instrument_RequestForQuote(object sender, RequestForQuoteEventArgs e)
        {
            if (ShouldPlay(e.Instrument))
                PlayEventSound(GKEvent.RequestForQuote);
        }

        /// <summary>
        /// Senders that are not a StrategyBase are ignored, and only the Enabled and Disabled
        /// statuses make a sound.
        /// </summary>
        private void Strategy_StatusChanged(object sender, EventArgs e)
        {
            var strat = sender as StrategyBase;
            if (strat == null)
                return;

            switch (strat.Status)
            {
                case StrategyStatus.Enabled:
                    PlayEventSound(GKEvent.StrategyEnabled);
                    break;
                case StrategyStatus.Disabled:
                    PlayEventSound(GKEvent.StrategyDisabled);
                    break;
            }
        }

        #endregion

        /// <summary>
        /// Does nothing when the event has no mapped sound; a failing Play is logged as a warning
        /// and not rethrown, so the caller's event handling carries on.
        /// </summary>
        private void PlayEventSound(GKEvent e)
        {
            Sound sound;
            if (EventSounds.TryGetValue(e, out sound))
            {
                try
                {
                    sound.Play();
                }
                catch (Exception ex)
                {
                    //Don't want a sound error to halt the processes flow
                    _logger.WarnFormat("Failed to play sound: {0}", ex.Message);
                }
            }
        }

        /// <summary>
        /// A null instrument throws; an instrument with a null Source never plays.
        /// </summary>
        private bool ShouldPlay(IInstrument instrument)
        {
            if (instrument == null)
                throw new ArgumentNullException("instrument");
            return instrument.Source != null && _selectedSources.Contains(instrument.Source);
        }

        #region Serialization

        /// <summary>
        /// The workspace object receives the live EventSounds dictionary itself and a new list copy
        /// of the selected sources.
        /// </summary>
        public SoundManagerWorkspaceData ToWorkspace()
        {
            return new SoundManagerWorkspaceData(EventSounds, _selectedSources.ToList());
        }

        /// <summary>
        /// A null argument leaves all current settings as they are.
        /// </summary>
        public void FromWorkspace(SoundManagerWorkspaceData workspaceData)
        {
            if (workspaceData == null)
            {
                return;
            }

            // TryAdd keeps any mapping already present for the same event, so restored entries
            // never replace existing ones; these entries are not added to Sounds.
            foreach (var evt in workspaceData.EventSounds)
            {
                EventSounds.TryAdd(evt.Key, evt.Value);
            }

            // The saved selection replaces the current one, keeping only sources whose adapter is
            // present now; saving "A" and "B" with only adapter "A" loaded restores just "A".
            _selectedSources.Clear();
            foreach (string src in workspaceData.SelectedInstrumentSources)
            {
                if (Core.AdapterManager.Adapters.ContainsKey(src))
                {
                    _selectedSources.Add(src);
                }
            }
        }

        #endregion
    }

    /// <summary>
    /// Carries the event-to-sound map and the selected source names for a data-contract serializer;
    /// both properties have private setters and are set only in the constructor.
    /// </summary>
    [DataContract]
    internal class SoundManagerWorkspaceData
    {
        [DataMember]
        public ConcurrentDictionary<GKEvent, Sound> EventSounds { get; private set; }

        [DataMember]
        public List<string> SelectedInstrumentSources { get; private set; }

        public SoundManagerWorkspaceData(ConcurrentDictionary<GKEvent, Sound> eventSounds,
                                         List<string> selectedAdapters)
        {
            EventSounds = eventSounds;
            SelectedInstrumentSources = selectedAdapters;
        }
    }
}
