/*
 * Forwards events from a managed instrument object to a native owner that is reached through a raw
 * pointer. The constructor gets the underlying instrument from ManagedHost and builds one handler
 * delegate per event kind up front. setSubscription adds or removes those delegates under a write
 * lock, and a bit vector records which kinds are active, so a request that changes nothing returns
 * false. Each handler takes the read lock, reads the owner pointer and passes sender and arguments
 * to the matching ManagedHost callback. Dispose and Destroy remove every subscription and null the
 * owner inside the write lock, so handlers that run later do nothing.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Threading;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.SpreadBandit.@internal
{
    /// <summary>
    /// Owns the managed side of one native MInstrument: its event subscriptions, the cached
    /// delegates and the lock that orders subscription changes against event delivery.
    /// </summary>
    internal class MInstrumentGC : IDisposable
    {
        /// <summary>
        /// Native owner that receives forwarded events. ReleaseSubscriptions sets it to null while
        /// holding the write lock, and every handler checks it under the read lock before using it.
        /// </summary>
        public unsafe MInstrument* _owner;
        public InstrumentIdentifier _identifier;
        public IInstrument _underlying;
        /// <summary>
        /// Writers are setSubscription and ReleaseSubscriptions. Readers are the event handlers. A
        /// handler therefore never overlaps a subscription change or the clearing of the owner. The
        /// lock is built with the default no-recursion policy, so code reached from a forwarded
        /// callback must not call setSubscription on the same thread while the read lock is held.
        /// </summary>
        public readonly ReaderWriterLockSlim _subscriptionMutex;
        /// <summary>
        /// Each event kind's enum value is used as a BitVector32 mask, not as a bit position. Each
        /// kind therefore needs its own distinct nonzero bit for the idempotence check and for the
        /// all-clear check in ReleaseSubscriptions to work.
        /// </summary>
        public BitVector32 _subscribedEvents;
        public Dictionary<Order, OrderHandle> _orderWrappers;
        /// <summary>
        /// The delegates are built once and stored so that the instance removed with -= is the same
        /// one that was added with +=. Rebuilding them between subscribe and unsubscribe is not
        /// needed.
        /// </summary>
        public InstrumentDepthUpdatedEventHandler _instrumentDepthUpdatedDelegate;
        public EventHandler _instrumentUpdatedDelegate;
        public OrderActionRejectedEventHandler _orderActionRejectedDelegate;
        public OrderEventHandler _orderDeletedDelegate;
        public OrderFilledEventHandler _orderFilledDelegate;
        public OrderEventHandler _orderStatusUpdatedDelegate;
        public OrderRejectedEventHandler _orderRejectedDelegate;
        public OrderEventHandler _orderSubmittedDelegate;
        public OrderUpdatedEventHandler _orderUpdatedDelegate;
        public OrderAddedEventHandler _orderAddedDelegate;
        public PropertyChangedEventHandler _propertyChangedDelegate;
        public EventHandler _discoveryStateChangedDelegate;

        /// <summary>
        /// The constructor only prepares state. No event is attached here, and every subscription
        /// bit starts cleared until subscribeTo or setSubscription is called.
        /// </summary>
        public unsafe MInstrumentGC(MInstrument* owner)
        {
            this._owner = owner;
            this._subscriptionMutex = new ReaderWriterLockSlim();
            // Reinterprets the address 148 bytes past the start of the owner as a NativeBroker
            // pointer, and asks ManagedHost for the managed instrument behind it. All later
            // subscriptions attach to this object.
            this._underlying = MInstrument.ManagedHost.GetUnderlying((NativeBroker*) ((byte*) this._owner + 148));
            this._orderWrappers = new Dictionary<Order, OrderHandle>();
            this._instrumentDepthUpdatedDelegate = new InstrumentDepthUpdatedEventHandler(this.OnInstrumentDepthUpdated);
            this._instrumentUpdatedDelegate = new EventHandler(this.OnInstrumentUpdated);
            this._orderActionRejectedDelegate = new OrderActionRejectedEventHandler(this.OnOrderActionRejected);
            this._orderDeletedDelegate = new OrderEventHandler(this.OnOrderDeleted);
            this._orderFilledDelegate = new OrderFilledEventHandler(this.OnOrderFilled);
            this._orderStatusUpdatedDelegate = new OrderEventHandler(this.OnOrderStatusUpdated);
            this._orderRejectedDelegate = new OrderRejectedEventHandler(this.OnOrderRejected);
            this._orderSubmittedDelegate = new OrderEventHandler(this.OnOrderSubmitted);
            this._orderUpdatedDelegate = new OrderUpdatedEventHandler(this.OnOrderUpdated);
            this._orderAddedDelegate = new OrderAddedEventHandler(this.OnOrderAdded);
            this._propertyChangedDelegate = new PropertyChangedEventHandler(this.OnPropertyChanged);
            this._discoveryStateChangedDelegate = new EventHandler(this.OnDiscoveryStateChanged);
        }

        /// <summary>
        /// Performs the same teardown as Dispose: detaches all handlers and clears the owner.
        /// </summary>
        private void Destroy()
        {
            this.ReleaseSubscriptions();
        }

        /// <summary>
        /// Returns true only when this call actually attached the handler. It returns false if the
        /// event kind was already subscribed.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool subscribeTo(InstrumentEventSubscription evt)
        {
            return this.setSubscription(evt, true);
        }

        /// <summary>
        /// Returns true only when a handler was actually detached. Unsubscribing a kind that is not
        /// active returns false and changes nothing.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool unsubscribeFrom(InstrumentEventSubscription evt)
        {
            return this.setSubscription(evt, false);
        }

        /// <summary>
        /// Wraps setSubscriptionLockFree in the write lock, so no handler is mid-delivery while
        /// delegates and bits change. For example, calling subscribeTo(Updated) twice returns true
        /// and then false, and the handler is attached once.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool setSubscription(InstrumentEventSubscription evt, [MarshalAs(UnmanagedType.U1)] bool subscribe)
        {
            try
            {
                this._subscriptionMutex.EnterWriteLock();
                bool changed = this.setSubscriptionLockFree(evt, subscribe);
                return changed;
            }
            finally
            {
                this._subscriptionMutex.ExitWriteLock();
            }
        }

        /// <summary>
        /// The LockFree variants assume the caller already holds the write lock.
        /// ReleaseSubscriptions relies on this to clear every kind in one locked pass.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        private bool subscribeToLockFree(InstrumentEventSubscription evt)
        {
            return this.setSubscriptionLockFree(evt, true);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        private bool unsubscribeFromLockFree(InstrumentEventSubscription evt)
        {
            return this.setSubscriptionLockFree(evt, false);
        }

        /// <summary>
        /// Toggles one event kind, using the bit vector as the record of what is attached. The bit
        /// changes only after the add or remove succeeds, so an exception leaves the recorded state
        /// as it was.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        private bool setSubscriptionLockFree(InstrumentEventSubscription evt, [MarshalAs(UnmanagedType.U1)] bool subscribe)
        {
            // When the recorded state already equals the request, the method exits before the
            // switch. This check runs even for an enum value that has no case, so unsubscribing
            // such a value whose bits are clear returns false instead of throwing.
            if (this._subscribedEvents[(int) evt] == subscribe)
            {
                return false;
            }
            // Every case uses the same pattern. It adds or removes the stored delegate on the
            // matching event of the underlying instrument.
            switch (evt)
            {
                case InstrumentEventSubscription.DepthUpdated:
                    if (subscribe)
                    {
                        this._underlying.DepthUpdated += this._instrumentDepthUpdatedDelegate;
                    }
                    else
                    {
                        this._underlying.DepthUpdated -= this._instrumentDepthUpdatedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.Updated:
                    if (subscribe)
                    {
                        this._underlying.Updated += this._instrumentUpdatedDelegate;
                    }
                    else
                    {
                        this._underlying.Updated -= this._instrumentUpdatedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderActionRejected:
                    if (subscribe)
                    {
                        this._underlying.OrderActionRejected += this._orderActionRejectedDelegate;
                    }
                    else
                    {
                        this._underlying.OrderActionRejected -= this._orderActionRejectedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderDeleted:
                    if (subscribe)
                    {
                        this._underlying.OrderDeleted += this._orderDeletedDelegate;
                    }
                    else
                    {
                        this._underlying.OrderDeleted -= this._orderDeletedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderFilled:
                    if (subscribe)
                    {
                        this._underlying.OrderFilled += this._orderFilledDelegate;
                    }
                    else
                    {
                        this._underlying.OrderFilled -= this._orderFilledDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderStatusUpdated:
                    if (subscribe)
                    {
                        this._underlying.OrderStatusUpdated += this._orderStatusUpdatedDelegate;
                    }
                    else
                    {
                        this._underlying.OrderStatusUpdated -= this._orderStatusUpdatedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderRejected:
                    if (subscribe)
                    {
                        this._underlying.OrderRejected += this._orderRejectedDelegate;
                    }
                    else
                    {
                        this._underlying.OrderRejected -= this._orderRejectedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderAdded:
                    if (subscribe)
                    {
                        this._underlying.OrderAdded += this._orderAddedDelegate;
                    }
                    else
                    {
                        this._underlying.OrderAdded -= this._orderAddedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderSubmitted:
                    if (subscribe)
                    {
                        this._underlying.OrderSubmitted += this._orderSubmittedDelegate;
                    }
                    else
                    {
                        this._underlying.OrderSubmitted -= this._orderSubmittedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.OrderUpdated:
                    if (subscribe)
                    {
                        this._underlying.OrderUpdated += this._orderUpdatedDelegate;
                    }
                    else
                    {
                        this._underlying.OrderUpdated -= this._orderUpdatedDelegate;
                    }
                    break;
                // PropertyChanged is reached through a cast to INotifyPropertyChanged. If the
                // underlying object does not implement that interface, the cast throws
                // InvalidCastException and the bit stays unchanged.
                case InstrumentEventSubscription.PropertyChanged:
                    if (subscribe)
                    {
                        ((INotifyPropertyChanged) this._underlying).PropertyChanged += this._propertyChangedDelegate;
                    }
                    else
                    {
                        ((INotifyPropertyChanged) this._underlying).PropertyChanged -= this._propertyChangedDelegate;
                    }
                    break;
                case InstrumentEventSubscription.DiscoveryStateChanged:
                    if (subscribe)
                    {
                        this._underlying.DiscoveryStateChanged += this._discoveryStateChangedDelegate;
                    }
                    else
                    {
                        this._underlying.DiscoveryStateChanged -= this._discoveryStateChangedDelegate;
                    }
                    break;
                // A value with no case throws here, before the bit vector is written.
                default:
                    throw new ArgumentOutOfRangeException("evt");
            }
            // The state is recorded last, so the next call with the same request returns false at
            // the check above.
            this._subscribedEvents[(int) evt] = subscribe;
            return true;
        }

        /// <summary>
        /// Runs on whatever thread the instrument raises DepthUpdated on. Holding the read lock
        /// keeps ReleaseSubscriptions from clearing the owner in the middle of the forward.
        /// </summary>
        private unsafe void OnInstrumentDepthUpdated(object sender, InstrumentDepthUpdatedEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                // The owner is read only while the read lock is held. A null here means teardown
                // has completed, and the event is dropped.
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                // Passes the native owner along with the unchanged sender and arguments, so the
                // host can route the event back to native code.
                MInstrument.ManagedHost.OnInstrumentDepthUpdated(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Same guard-and-forward pattern as the depth handler, for the general instrument update
        /// event.
        /// </summary>
        private unsafe void OnInstrumentUpdated(object sender, EventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnInstrumentUpdated(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards rejections of order actions. It is dropped silently once the owner has been
        /// cleared.
        /// </summary>
        private unsafe void OnOrderActionRejected(object sender, OrderActionRejectedEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderActionRejected(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards order deletions under the read lock, with the same null-owner guard.
        /// </summary>
        private unsafe void OnOrderDeleted(object sender, OrderEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderDeleted(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards fill notifications unchanged to the host.
        /// </summary>
        private unsafe void OnOrderFilled(object sender, OrderFilledEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderFilled(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards order status changes. A null owner ends the call without reaching the host.
        /// </summary>
        private unsafe void OnOrderStatusUpdated(object sender, OrderEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderStatusUpdated(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards order rejections, following the same lock and owner check as the other
        /// handlers.
        /// </summary>
        private unsafe void OnOrderRejected(object sender, OrderRejectedEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderRejected(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards order submissions under the read lock.
        /// </summary>
        private unsafe void OnOrderSubmitted(object sender, OrderEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderSubmitted(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards order updates, passing the original arguments through.
        /// </summary>
        private unsafe void OnOrderUpdated(object sender, OrderUpdatedEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderUpdated(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards newly added orders to the host.
        /// </summary>
        private unsafe void OnOrderAdded(object sender, OrderAddedEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnOrderAdded(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards property changes. These only arrive when the underlying object was subscribed
        /// through the INotifyPropertyChanged cast.
        /// </summary>
        private unsafe void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnPropertyChanged(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Forwards discovery state changes, with the same read-lock and null-owner guard.
        /// </summary>
        private unsafe void OnDiscoveryStateChanged(object sender, EventArgs e)
        {
            try
            {
                this._subscriptionMutex.EnterReadLock();
                MInstrument* owner = this._owner;
                if (owner == null)
                {
                    return;
                }
                MInstrument.ManagedHost.OnDiscoveryStateChanged(owner, sender, e);
            }
            finally
            {
                this._subscriptionMutex.ExitReadLock();
            }
        }

        /// <summary>
        /// Detaches every event kind in one write-locked pass. The boolean results are ignored
        /// because kinds that were never subscribed simply return false. This makes the method
        /// repeatable: a second call finds every bit clear and touches no event.
        /// </summary>
        private unsafe void ReleaseSubscriptions()
        {
            try
            {
                this._subscriptionMutex.EnterWriteLock();
                this.setSubscriptionLockFree(InstrumentEventSubscription.DepthUpdated, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.Updated, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderActionRejected, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderDeleted, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderFilled, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderStatusUpdated, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderRejected, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderSubmitted, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderUpdated, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.OrderAdded, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.PropertyChanged, false);
                this.setSubscriptionLockFree(InstrumentEventSubscription.DiscoveryStateChanged, false);
                // Checks that every recorded bit was cleared. If any bit remains set, the
                // exception is thrown before the owner is nulled, so the owner pointer stays set.
                if (this._subscribedEvents.Data != 0)
                {
                    throw new InvalidOperationException("Didn't unsubscribe from all events");
                }
                // The owner is cleared before the write lock is released, so handlers that start
                // after this point see null and return at once.
                this._owner = null;
            }
            finally
            {
                this._subscriptionMutex.ExitWriteLock();
            }
        }

        /// <summary>
        /// Both branches run the same teardown, so the disposing flag does not change what is
        /// released.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.ReleaseSubscriptions();
            }
            else
            {
                this.ReleaseSubscriptions();
            }
        }

        /// <summary>
        /// Runs the full teardown and then tells the garbage collector not to finalize this object.
        /// A repeated call finds nothing subscribed and leaves the owner null.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
