/*
 * Keeps a primary instrument plus an observable list of reference instruments, subscribes to each
 * of them, and re-raises their closing, update and price-model events as its own. Each distinct
 * instrument gets one private Entry that is reference-counted, because the same instrument can be
 * wired as primary and as a reference, or several times in the list. The Entry holds the
 * instrument's lease and price-model subscription until its count reaches zero. List changes
 * arrive through CollectionChanged and are mirrored into a snapshot array, and discovery-state
 * changes recompute a three-valued Availability.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.Serialization;
using BRINENOR.CALRAREN.Enumeration;
using BRINENOR.CALRAREN.Event;
using BRINENOR.CALRAREN.Leasing;

namespace BRINENOR.CALRAREN
{
  [DataContract]
  [System.Security.SuppressUnmanagedCodeSecurity]
  public sealed class InstrumentList : IDisposable, IReferenceLessee, ILeaseRoot
  {
    public delegate void PrimaryChangedEventHandler(object sender, PrimaryChangedEventArgs e);

    #region Fields

    /// <summary>
    /// Set only between OnDeserializing and OnDeserialized; while true UpdateAvailability returns
    /// at once, because the Primary setter may run before References has been deserialized.
    /// </summary>
    private bool _deserializing;
    private bool _disposed;
    private IInstrument _primaryInstrument;
    /// <summary>
    /// One Entry per distinct wired instrument, keyed by the default equality of IInstrument.
    /// </summary>
    private Dictionary<IInstrument, Entry> _entries;
    /// <summary>
    /// Snapshot of References as of the last change, needed because a Reset notification carries no
    /// old items.
    /// </summary>
    private IInstrument[] _referenceCache;
    /// <summary>
    /// Null means there is no primary or the instruments are a mix of discovered and undiscovered.
    /// </summary>
    private bool? _availability;

    #endregion

    #region Constructors

    public InstrumentList()
    {
      _entries = new Dictionary<IInstrument, Entry>();
      References = new ReferenceInstrumentList();
      References.CollectionChanged += References_CollectionChanged;
      UpdateCachedReferenceList();
    }

    /// <summary>
    /// The copied references were added before the CollectionChanged handler was attached, so they
    /// are wired explicitly; Primary goes through its setter, which wires it and computes
    /// Availability.
    /// </summary>
    public InstrumentList(InstrumentList orig)
    {
      _entries = new Dictionary<IInstrument, Entry>();
      References = new ReferenceInstrumentList(orig.References);
      References.CollectionChanged += References_CollectionChanged;
      WireAll(References);
      UpdateCachedReferenceList();
      Primary = orig.Primary;
    }

    #endregion

    #region Wiring

    /// <summary>
    /// Undoes one WireInstrument: removes one subscription of each handler and drops one count from
    /// the instrument's Entry, which disposes the Entry at zero; an instrument with no Entry is
    /// only detached from events.
    /// </summary>
    private void UnwireInstrument(IInstrument instrument)
    {
      instrument.DiscoveryStateChanged -= Instrument_DiscoveryStateChanged;
      instrument.Updated -= Instrument_Updated;
      instrument.Closing -= Instrument_Closing;

      Entry entry;
      if (_entries.TryGetValue(instrument, out entry))
        entry.DecrementReference();
    }

    private void WireInstrument(IInstrument instrument)
    {
      // Each wiring adds its own handlers, so an instrument wired both as primary and as a
      // reference has its events forwarded once per wiring.
      instrument.DiscoveryStateChanged += Instrument_DiscoveryStateChanged;
      instrument.Updated += Instrument_Updated;
      instrument.Closing += Instrument_Closing;

      // A first wiring creates the Entry with count 1; later wirings of the same instrument only
      // increment it.
      _entries.AddOrUpdate(instrument, instrument1 => new Entry(this, instrument1), (instrument1, entry) =>
      {
        entry.IncrementReferenceCount();
        return entry;
      });
    }

    /// <summary>
    /// Static callback handed to the price-model subscription; it receives the list as a target
    /// argument instead of capturing it.
    /// </summary>
    private static void Instrument_PriceModelChanged(InstrumentList target, IInstrument sender)
    {
      target.OnInstrumentPriceModelChanged(new InstrumentEventArgs(sender));
    }

    #endregion

    #region Serialization Event Handlers

    /// <summary>
    /// Data-contract deserialization skips constructors, so the dictionary is created here before
    /// the Primary setter wires anything into it.
    /// </summary>
    [OnDeserializing]
    private void OnDeserializing(StreamingContext context)
    {
      _deserializing = true;
      _entries = new Dictionary<IInstrument, Entry>();
    }

    /// <summary>
    /// References is complete only now, so its items are wired, the snapshot filled and the handler
    /// attached here.
    /// </summary>
    [OnDeserialized]
    private void OnDeserialized(StreamingContext context)
    {
      _deserializing = false;
      WireAll(References);
      UpdateCachedReferenceList();
      References.CollectionChanged += References_CollectionChanged;
      UpdateAvailability();
    }

    #endregion

    #region IDisposable Implementation

    /// <summary>
    /// Primary is cleared through its setter while _disposed is still false, since the setter
    /// throws afterwards; this also raises PrimaryChanged and sets Availability to null.
    /// </summary>
    public void Dispose()
    {
      if (_disposed) return;
      Owner = null;
      Primary = null;

      foreach (var reference in References)
        UnwireInstrument(reference);

      // If References.Clear raises a Reset, the handler unwires the snapshot again, but with
      // _entries already empty that only detaches handlers.
      _entries.Clear();
      References.Clear();
      _disposed = true;
    }

    #endregion

    /// <summary>
    /// Move changes no membership, so it only falls through to the snapshot refresh.
    /// </summary>
    private void References_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
    {
      switch (e.Action)
      {
        case NotifyCollectionChangedAction.Add:
          WireAll(e.NewItems.Cast<IInstrument>());
          break;

        case NotifyCollectionChangedAction.Remove:
          UnwireAll(e.OldItems.Cast<IInstrument>());
          break;

        case NotifyCollectionChangedAction.Replace:
          UnwireAll(e.OldItems.Cast<IInstrument>());
          WireAll(e.NewItems.Cast<IInstrument>());
          break;

        case NotifyCollectionChangedAction.Reset:
          // After a Reset the list is already empty and OldItems is null, so the previous snapshot
          // supplies the instruments to unwire.
          UnwireAll(_referenceCache);
          break;
      }
      UpdateCachedReferenceList();
    }

    /// <summary>
    /// Reallocates only when the count changed; otherwise the existing array is overwritten in
    /// place.
    /// </summary>
    private void UpdateCachedReferenceList()
    {
      if (_referenceCache == null || _referenceCache.Length != References.Count)
        _referenceCache = new IInstrument[References.Count];

      References.CopyTo(_referenceCache, 0);
    }

    private void WireAll(IEnumerable<IInstrument> instruments)
    {
      foreach (var addedInstrument in instruments)
        WireInstrument(addedInstrument);
    }

    private void UnwireAll(IEnumerable<IInstrument> instruments)
    {
      foreach (var removedInstrument in instruments)
        UnwireInstrument(removedInstrument);
    }

    private void Instrument_Closing(object sender, EventArgs e)
    {
      OnInstrumentClosing(new InstrumentEventArgs((IInstrument) sender));
    }

    private void Instrument_Updated(object sender, EventArgs e)
    {
      OnInstrumentUpdated(new InstrumentEventArgs((IInstrument) sender));
    }

    private void Instrument_DiscoveryStateChanged(object sender, EventArgs e)
    {
      // Guards against an event arriving after Dispose, where UpdateAvailability would throw.
      if (_disposed) return;
      UpdateAvailability();
    }


    public class PrimaryChangedEventArgs : EventArgs
    {
      public IInstrument OldValue { get; private set; }

      public IInstrument NewValue { get; private set; }

      public PrimaryChangedEventArgs(IInstrument oldValue, IInstrument newValue)
      {
        OldValue = oldValue;
        NewValue = newValue;
      }
    }

    #region IReferenceLessee Implementation

    /// <summary>
    /// Leases taken by this list report Owner as their root when one is set, otherwise the list
    /// itself.
    /// </summary>
    ILeaseRoot IReferenceLessee.GetLeaseRoot(LeasedReference leasedRef)
    {
      if (!ReferenceEquals(leasedRef.Lessee, this))
        throw new ArgumentException("I don't own this lease.", "leasedRef");

      return Owner ?? this;
    }

    void IReferenceLessee.Free(LeasedReference leasedRef)
    {
      if (!ReferenceEquals(leasedRef.Lessee, this))
        throw new ArgumentException("I don't own this lease.", "leasedRef");

      // Leases are released only through Entry disposal, never through the lessee.
      throw new InvalidOperationException("Lease in InstrumentList may never be freed this way.");
    }

    #endregion

    #region ILeaseRoot Implementation

    string ILeaseRoot.RootName
    {
      get { return typeof(InstrumentList).Name; }
    }

    #endregion

    #region Public Interface

    [DataMember]
    public IInstrument Primary
    {
      get { return _primaryInstrument; }
      // The old primary is unwired before the new one is wired, and Availability is recomputed
      // before PrimaryChanged fires, so handlers see the updated value.
      set
      {
        if (_disposed)
          throw new ObjectDisposedException(typeof(InstrumentList).Name);

        IInstrument oldPrimary = _primaryInstrument;

        // Reference identity, not Equals, decides whether anything changes.
        if (ReferenceEquals(value, oldPrimary)) return;

        if (oldPrimary != null)
          UnwireInstrument(oldPrimary);

        _primaryInstrument = value;

        if (_primaryInstrument != null)
          WireInstrument(_primaryInstrument);

        UpdateAvailability();
        OnPrimaryChanged(new PrimaryChangedEventArgs(oldPrimary, value));
      }
    }

    /// <summary>
    /// The <see cref="ILeaseRoot"/> that kicks off leases.
    /// </summary>
    public ILeaseRoot Owner { get; set; }


    [DataMember]
    public ReferenceInstrumentList References { get; private set; }


    public bool? Availability
    {
      get { return _availability; }
      private set
      {
        bool? oldValue = _availability;
        bool? newValue = value;

        // equals(a, false) == false does not imply equals(a, true) == false or even equals(a, null) == false
        // 3VL != 2VL
        if (oldValue == newValue) return;

        _availability = value;
        // Raised only when the stored value actually changes, including transitions to and from
        // null.
        OnAvailabilityChanged(EventArgs.Empty);
      }
    }


    #region Event Forwarding

    public event InstrumentEventHandler InstrumentClosing;

    private void OnInstrumentClosing(InstrumentEventArgs e)
    {
      var handler = InstrumentClosing;
      if (handler != null)
        handler(this, e);
    }

    public event InstrumentEventHandler InstrumentUpdated;

    private void OnInstrumentUpdated(InstrumentEventArgs e)
    {
      var handler = InstrumentUpdated;
      if (handler != null)
        handler(this, e);
    }

    public event EventHandler AvailabilityChanged;

    private void OnAvailabilityChanged(EventArgs e)
    {
      var handler = AvailabilityChanged;
      if (handler != null)
        handler(this, e);
    }

    #endregion


    /// <summary>
    /// Yields true when the primary and every reference are Discovered, false when none are, and
    /// null when there is no primary or the states are mixed.
    /// </summary>
    public void UpdateAvailability()
    {
      if (_disposed)
        throw new ObjectDisposedException(typeof(InstrumentList).Name);

      if (_deserializing) return;

      if (Primary == null)
      {
        Availability = null;
        return;
      }

      uint alive, expired;

      // The primary seeds the counts, so one of alive and expired is already 1 before the loop.
      if (Primary.DiscoveryState == DiscoveryState.Discovered)
      {
        alive = 1;
        expired = 0;
      }
      else
      {
        alive = 0;
        expired = 1;
      }

      foreach (var reference in References)
      {
        if (reference.DiscoveryState == DiscoveryState.Discovered)
        {
          ++alive;
          // Once both counts are nonzero the result is already null, so the scan stops; for
          // example a Discovered primary with references [Discovered, undiscovered] ends at alive
          // 2, expired 1 and yields null.
          if (expired != 0) break;
        }
        else
        {
          ++expired;
          if (alive != 0) break;
        }
      }

      if (alive != 0)
      {
        Availability = expired == 0 ? true : (bool?)null;
      }
      else if (expired != 0)
      {
        Availability = false;
      }
      else
      {
        Availability = null;
      }
    }

    #region IList<IInstrument> Forwarding

    /// <summary>
    /// Index 0 is Primary and index n is References[n - 1]; with no primary the list counts as
    /// empty even if References has items, and upper bounds are checked by References.
    /// </summary>
    public IInstrument this[int pos]
    {
      get
      {
        if (_disposed)
          throw new ObjectDisposedException(typeof(InstrumentList).Name);

        if (pos < 0)
          throw new ArgumentOutOfRangeException("pos", "pos may not be negative");

        if (_primaryInstrument == null)
          throw new ArgumentOutOfRangeException("pos", "There are no items in this InstrumentList");

        if (pos == 0)
          return Primary;

        return References[pos - 1];
      }
    }

    #endregion

    #region Nested Types

    /// <summary>
    /// Per-instrument bookkeeping: the lease and the price-model subscription live as long as the
    /// reference count stays above zero.
    /// </summary>
    private class Entry : IDisposable
    {
      private readonly InstrumentList _owner;
      private readonly IInstrument _instrument;

      public readonly LeasedReference LeasedReference;

      public readonly IDisposable PriceModelSubscription;

      private int _referenceCount;

      public Entry(InstrumentList owner, IInstrument instrument)
      {
        _owner = owner;
        _instrument = instrument;

        // The list itself is the lessee, which is why GetLeaseRoot and Free compare
        // leasedRef.Lessee with it.
        LeasedReference = instrument.LeaseStore.Add(owner);
        PriceModelSubscription = InstrumentHelper.SubscribePriceModelChanges(instrument, owner, Instrument_PriceModelChanged);
        _referenceCount = 1;
      }

      public void IncrementReferenceCount()
      {
        ++_referenceCount;
      }

      public void DecrementReference()
      {
        // A decrement below zero means wiring and unwiring are unbalanced, so it throws.
        if (_referenceCount == 0)
          throw new InvalidOperationException();

        if (--_referenceCount == 0)
        {
          // Removes itself from the owner's dictionary before disposing, so a later wiring of the
          // same instrument creates a fresh Entry.
          _owner._entries.Remove(_instrument);
          Dispose();
        }
      }

      ~Entry()
      {
        Dispose(false);
      }

      public int ReferenceCount
      {
        get { return _referenceCount; }
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      /// <summary>
      /// From the finalizer only the lease is freed; the subscription is another managed object
      /// that may already be finalized, so it is disposed only on explicit disposal.
      /// </summary>
      private void Dispose(bool disposing)
      {
        if (disposing)
          PriceModelSubscription.Dispose();

        LeasedReference.Free();
      }
    }

    #endregion

    public event InstrumentEventHandler InstrumentPriceModelChanged;

    private void OnInstrumentPriceModelChanged(InstrumentEventArgs e)
    {
      var handler = InstrumentPriceModelChanged;
      if (handler != null)
        handler(this, e);
    }

    public event PrimaryChangedEventHandler PrimaryChanged;

    private void OnPrimaryChanged(PrimaryChangedEventArgs e)
    {
      var handler = PrimaryChanged;
      if (handler != null) handler(this, e);
    }

    #endregion
  }
}
