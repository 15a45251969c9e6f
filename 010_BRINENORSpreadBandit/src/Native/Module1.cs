using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using BRINENOR.CALRAREN.Event;
using BRINENOR.SpreadBandit;
using BRINENOR.SpreadBandit.@internal;
using BRINENOR.SpreadBandit.Native;
using BRINENOR.SpreadBandit.Native.Events;
using Order = BRINENOR.CALRAREN.Order;

/// <summary>
/// The engine's native functions. Native objects are blocks of unmanaged memory; what they hold
/// of the managed world they hold through GCHandles (Root), which their destructors free.
/// </summary>
internal static unsafe class Module1
{
	/// <summary>
	/// operator new: a zeroed block for one T.
	/// </summary>
	internal static T* @new<T>() where T : unmanaged
	{
		var p = (T*)Marshal.AllocHGlobal( sizeof( T ) );
		*p = default( T );
		return p;
	}

	/// <summary>
	/// operator delete: frees the block, after its destructor has run. Null is ignored.
	/// </summary>
	public static void delete(void* p)
	{
		if( p != null )
			Marshal.FreeHGlobal( (IntPtr)p );
	}

	internal static IntPtr Root(object target)
	{
		return GCHandle.ToIntPtr( GCHandle.Alloc( target ) );
	}

	internal static object Target(IntPtr root)
	{
		return root == IntPtr.Zero ? null : GCHandle.FromIntPtr( root ).Target;
	}

	internal static void Free(ref IntPtr root)
	{
		if( root != IntPtr.Zero )
			GCHandle.FromIntPtr( root ).Free();
		root = IntPtr.Zero;
	}

	/// <summary>
	/// The managed spread of a native spread; null once its event sink is detached.
	/// </summary>
	internal static SpreadInstrument Host(Spread* spread)
	{
		var events = ((BRINENOR.SpreadBandit.Native.IInstrument*)spread)->Events;
		return events == null ? null : (SpreadInstrument)Target( events->Host );
	}

	/// <summary>
	/// ~SpreadBanditCore: the spreads still running on the core are disposed.
	/// </summary>
	public static void ddq(BRINENOR.SpreadBandit.Native.SpreadBanditCore* core)
	{
		var spreads = (List<SpreadInstrument>)Target( core->Spreads );
		if( spreads != null ) {
			SpreadInstrument[] running;
			lock( spreads ) {
				running = spreads.ToArray();
			}
			foreach( var spread in running )
				spread.Dispose();
		}
		Free( ref core->Spreads );
	}

	/// <summary>
	/// Detaches the event sink: the managed spread hears nothing more from its native half.
	/// </summary>
	public static void dji(SpreadInstrumentNativeEvents* events)
	{
		Free( ref events->Host );
	}

	public static Order bsm(bq* order)
	{
		return (Order)Target( order->Handle );
	}

	/// <summary>
	/// ~MInstrument: stops the leg's events and releases the leg's order wrappers.
	/// </summary>
	internal static void DestroyInstrument(MInstrument* instrument)
	{
		var forwarder = (MInstrumentGC)Target( instrument->Forwarder );
		if( forwarder != null ) {
			forwarder.Dispose();
			foreach( var order in forwarder._orderWrappers.Values )
				order.Dispose();
			forwarder._orderWrappers.Clear();
		}
		Free( ref instrument->Forwarder );
		Free( ref instrument->Broker.Instrument );
	}

	/// <summary>
	/// ~MOrder: stops the order's events.
	/// </summary>
	internal static void DestroyOrder(MOrder* order)
	{
		var forwarder = (MOrderGC)Target( order->Forwarder );
		if( forwarder != null )
			forwarder.Dispose();
		Free( ref order->Forwarder );
		Free( ref order->Order.Handle );
	}

	private static SpreadInstrument Host(MOrder* order)
	{
		return order->Instrument == null ? null : Host( order->Instrument->Spread );
	}

	private static void Changed(MOrder* order)
	{
		var spread = Host( order );
		if( spread != null )
			spread.OnLegOrderChanged( bsm( &order->Order ) );
	}

	public static void can(OrderStatusUpdated* sink, IOrder* order)
	{
		Changed( (MOrder*)order );
	}

	public static void bzt(OrderDeleted* sink, IOrder* order)
	{
		Changed( (MOrder*)order );
	}

	public static void cbh(OrderSubmitted* sink, IOrder* order)
	{
		var spread = Host( (MOrder*)order );
		if( spread != null )
			spread.OnLegOrderSubmitted( bsm( &((MOrder*)order)->Order ) );
	}

	public static void bwy(MOrder* order, object sender, OrderActionRejectedEventArgs e)
	{
		var spread = Host( order );
		if( spread != null )
			spread.OnLegOrderActionRejected( e );
	}

	public static void bwz(MOrder* order, object sender, OrderUpdatedEventArgs e)
	{
		Changed( order );
	}

	public static void bxa(MOrder* order, object sender, PropertyChangedEventArgs e)
	{
		Changed( order );
	}

	internal static void OrderFilled(MOrder* order, object sender, OrderFilledEventArgs e)
	{
		var spread = Host( order );
		if( spread != null )
			spread.OnLegFill( e.Order, e.FillData );
	}

	internal static void OrderRejected(MOrder* order, object sender, OrderRejectedEventArgs e)
	{
		var spread = Host( order );
		if( spread != null )
			spread.OnLegOrderRejected( e.Order, e.Message );
	}
}
