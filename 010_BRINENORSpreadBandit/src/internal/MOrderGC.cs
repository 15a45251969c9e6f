/*
 * Connects a managed order's events to a native MOrder reached through a raw pointer. The
 * constructor stores the pointer and gets the managed order from Module1.bsm, using an address 4
 * bytes past the owner. It also creates one delegate per event, so the same instance can later be
 * both attached and detached. setSubscription attaches or detaches a handler under a mutex and
 * records the state in a BitVector32. Each handler forwards to Module1 with the owner pointer
 * while that pointer is set. Dispose(true) clears the pointer first and then detaches every
 * handler.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using BRINENOR.CALRAREN.Event;
using BRINENOR.SpreadBandit.Native;
using BRINENOR.SpreadBandit.Native.Events;

namespace BRINENOR.SpreadBandit.@internal {
	internal partial class MOrderGC : IDisposable {
		public unsafe MOrder* _owner;
		public BRINENOR.CALRAREN.Order _underlying;
		/// <summary>
		/// Guards _subscribedEvents and every attach or detach on _underlying.
		/// </summary>
		public readonly object _subscriptionMutex;
		/// <summary>
		/// Holds one bit per event currently attached to _underlying.
		/// </summary>
		public BitVector32 _subscribedEvents;
		public readonly OrderEventHandler _statusUpdatedDelegate;
		public readonly OrderFilledEventHandler _filledDelegate;
		public readonly OrderActionRejectedEventHandler _actionRejectedDelegate;
		public readonly OrderRejectedEventHandler _rejectedDelegate;
		public readonly OrderEventHandler _deletedDelegate;
		public readonly OrderEventHandler _submittedDelegate;
		public readonly OrderUpdatedEventHandler _updatedDelegate;
		public readonly global::System.ComponentModel.PropertyChangedEventHandler _propertyChangedDelegate;

		public unsafe MOrderGC
		(
			MOrder* owner
		)
		{
			_owner = owner;
			_subscriptionMutex = new object();
			_underlying = global::Module1.bsm( (global::bq*)( (byte*)owner + 4 ) );
			_statusUpdatedDelegate = new OrderEventHandler( OnOrderStatusUpdated );
			_filledDelegate = new OrderFilledEventHandler( OnOrderFilled );
			_actionRejectedDelegate = new OrderActionRejectedEventHandler( OnOrderActionRejected );
			_rejectedDelegate = new OrderRejectedEventHandler( OnOrderRejected );
			_deletedDelegate = new OrderEventHandler( OnOrderDeleted );
			_submittedDelegate = new OrderEventHandler( OnOrderSubmitted );
			_updatedDelegate = new OrderUpdatedEventHandler( OnOrderUpdated );
			_propertyChangedDelegate = new global::System.ComponentModel.PropertyChangedEventHandler( OnPropertyChanged );
		}

		private void
		UnsubscribeAll
		(
		)
		{
			// Monitor locks are reentrant, so the nested lock in each setSubscription call does
			// not deadlock.
			lock ( _subscriptionMutex ) {
				setSubscription( OrderEventSubscription.StatusUpdated, false );
				setSubscription( OrderEventSubscription.Filled, false );
				setSubscription( OrderEventSubscription.ActionRejected, false );
				setSubscription( OrderEventSubscription.Rejected, false );
				setSubscription( OrderEventSubscription.Deleted, false );
				setSubscription( OrderEventSubscription.Submitted, false );
				setSubscription( OrderEventSubscription.Updated, false );
				setSubscription( OrderEventSubscription.PropertyChanged, false );
				// Each of the eight calls above clears its own bit. Data stays non-zero only if a
				// bit outside those eight was set, which throws InvalidOperationException.
				if ( _subscribedEvents.Data != 0 ) {
					throw new InvalidOperationException( "Didn't unsubscribe from all events" );
				}
			}
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool
		subscribeTo
		(
			OrderEventSubscription evt
		)
		{
			return setSubscription( evt, true);
		}

		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool
		unsubscribeFrom
		(
			OrderEventSubscription evt
		)
		{
			return setSubscription( evt, false);
		}

		/// <summary>
		/// Returns true only when the subscription state actually changed. Asking for the current
		/// state returns false and touches no handler, so a delegate is never attached twice.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool
		setSubscription
		(
			OrderEventSubscription evt,
			[MarshalAs(UnmanagedType.U1)] bool subscribe
		)
		{
			lock ( _subscriptionMutex ) {
				// BitVector32's int indexer treats the value as a bit mask. An enum value of 4,
				// for example, reads and writes bit 2.
				if ( _subscribedEvents[ (int)evt ] == subscribe ) {
					return false;
				}
				switch ( evt ) {
				case OrderEventSubscription.StatusUpdated:
					if ( subscribe ) {
						_underlying.StatusUpdated += _statusUpdatedDelegate;
					} else {
						_underlying.StatusUpdated -= _statusUpdatedDelegate;
					}
					break;
				case OrderEventSubscription.Filled:
					if ( subscribe ) {
						_underlying.Filled += _filledDelegate;
					} else {
						_underlying.Filled -= _filledDelegate;
					}
					break;
				case OrderEventSubscription.ActionRejected:
					if ( subscribe ) {
						_underlying.ActionRejected += _actionRejectedDelegate;
					} else {
						_underlying.ActionRejected -= _actionRejectedDelegate;
					}
					break;
				case OrderEventSubscription.Rejected:
					if ( subscribe ) {
						_underlying.Rejected += _rejectedDelegate;
					} else {
						_underlying.Rejected -= _rejectedDelegate;
					}
					break;
				case OrderEventSubscription.Deleted:
					if ( subscribe ) {
						_underlying.Deleted += _deletedDelegate;
					} else {
						_underlying.Deleted -= _deletedDelegate;
					}
					break;
				case OrderEventSubscription.Submitted:
					if ( subscribe ) {
						_underlying.Submitted += _submittedDelegate;
					} else {
						_underlying.Submitted -= _submittedDelegate;
					}
					break;
				case OrderEventSubscription.Updated:
					if ( subscribe ) {
						_underlying.Updated += _updatedDelegate;
					} else {
						_underlying.Updated -= _updatedDelegate;
					}
					break;
				case OrderEventSubscription.PropertyChanged:
					if ( subscribe ) {
						_underlying.PropertyChanged += _propertyChangedDelegate;
					} else {
						_underlying.PropertyChanged -= _propertyChangedDelegate;
					}
					break;
				default:
					// Throws before the bit is written, so an unknown value leaves the recorded
					// state unchanged.
					throw new ArgumentOutOfRangeException( "evt" );
				}
				// The bit is recorded only after the add or remove on _underlying returned without
				// throwing.
				_subscribedEvents[ (int)evt ] = subscribe;
				return true;
			}
		}

		private unsafe void
		OnOrderStatusUpdated
		(
			object sender,
			OrderEventArgs e
		)
		{
			// Reading the field once into a local means a concurrent ReleaseOwner cannot null it
			// between the check and the call below.
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				// The offset is taken from the local pointer, not the field.
				global::Module1.can( (OrderStatusUpdated*)( (byte*)tmp + 412 ), (IOrder*)tmp );
			}
		}

		private unsafe void
		OnOrderActionRejected
		(
			object sender,
			OrderActionRejectedEventArgs e
		)
		{
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				global::Module1.bwy( tmp, sender, e );
			}
		}

		private unsafe void
		OnOrderDeleted
		(
			object sender,
			OrderEventArgs e
		)
		{
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				global::Module1.bzt( (OrderDeleted*)( (byte*)tmp + 428 ), (IOrder*)tmp );
			}
		}

		private unsafe void
		OnOrderSubmitted
		(
			object sender,
			OrderEventArgs e
		)
		{
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				global::Module1.cbh( (OrderSubmitted*)( (byte*)tmp + 432 ), (IOrder*)tmp );
			}
		}

		private unsafe void
		OnOrderUpdated
		(
			object sender,
			OrderUpdatedEventArgs e
		)
		{
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				global::Module1.bwz( tmp, sender, e );
			}
		}

		private unsafe void
		OnPropertyChanged
		(
			object sender,
			PropertyChangedEventArgs e
		)
		{
			MOrder* tmp = _owner;
			if ( tmp != null ) {
				global::Module1.bxa( tmp, sender, e );
			}
		}

		private unsafe void
		ReleaseOwner
		(
		)
		{
			// Once cleared, every handler returns without forwarding.
			_owner = null;
		}

		[HandleProcessCorruptedStateExceptions]
		protected virtual unsafe void
		Dispose
		(
			[MarshalAs(UnmanagedType.U1)] bool disposing
		)
		{
			// The owner is cleared before detaching, so any event raised during UnsubscribeAll is
			// ignored.
			if ( disposing ) {
				ReleaseOwner();
				UnsubscribeAll();
			} else {
				// On this path only the pointer is cleared, and _underlying is left untouched.
				ReleaseOwner();
			}
		}

		public void
		Dispose
		(
		)
		{
			Dispose( true );
			global::System.GC.SuppressFinalize(this);
		}
	}
}
