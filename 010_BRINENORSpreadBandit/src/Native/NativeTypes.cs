using System;
using System.Runtime.InteropServices;
using BRINENOR.CALRAREN.Event;

namespace BRINENOR.SpreadBandit.Native
{
	// The engine's native objects. They live in unmanaged memory (Module1.@new and Module1.delete)
	// and hold their managed counterparts through GCHandles, which the destructors in Module1 free.
	// The byte offsets that the wrappers read (MOrder+4, +412, +428, +432) are kept.

	/// <summary>
	/// The native face of a spread: its first member is the event sink through which the spread
	/// reaches its managed SpreadInstrument. It is the first member of Spread.
	/// </summary>
	internal unsafe struct IInstrument
	{
		public SpreadInstrumentNativeEvents* Events;
	}

	/// <summary>
	/// The sink that carries the engine's events to the managed SpreadInstrument (Host).
	/// </summary>
	internal struct SpreadInstrumentNativeEvents
	{
		public IntPtr Host;
	}

	/// <summary>
	/// A price the engine computed.
	/// </summary>
	internal struct Price
	{
		public double Value;
	}

	/// <summary>
	/// The engine root; Spreads holds the list of spreads running on it.
	/// </summary>
	internal struct SpreadBanditCore
	{
		public IntPtr Spreads;
	}

	/// <summary>
	/// Base of MOrder, the part through which order events are fired.
	/// </summary>
	[StructLayout( LayoutKind.Sequential, Size = 4 )]
	internal struct IOrder
	{
	}

	/// <summary>
	/// A leg order of a spread: the order (+4), the leg it works on (+16), its MOrderGC (+24)
	/// and the event sinks (+412, +428, +432).
	/// </summary>
	[StructLayout( LayoutKind.Explicit, Size = 436 )]
	internal unsafe struct MOrder
	{
		[FieldOffset( 4 )] public global::bq Order;
		[FieldOffset( 16 )] public MInstrument* Instrument;
		[FieldOffset( 24 )] public IntPtr Forwarder;
		[FieldOffset( 412 )] public Events.OrderStatusUpdated StatusUpdated;
		[FieldOffset( 428 )] public Events.OrderDeleted Deleted;
		[FieldOffset( 432 )] public Events.OrderSubmitted Submitted;
	}

	namespace Events
	{
		[StructLayout( LayoutKind.Sequential, Size = 4 )]
		internal struct OrderStatusUpdated
		{
		}

		[StructLayout( LayoutKind.Sequential, Size = 4 )]
		internal struct OrderDeleted
		{
		}

		[StructLayout( LayoutKind.Sequential, Size = 4 )]
		internal struct OrderSubmitted
		{
		}
	}
}

namespace BRINENOR.SpreadBandit
{
	/// <summary>
	/// One leg of a spread: the spread (+0), the leg's index (+8), its MInstrumentGC (+16) and the
	/// leg's instrument (+148).
	/// </summary>
	[StructLayout( LayoutKind.Explicit, Size = 156 )]
	internal unsafe struct MInstrument
	{
		[FieldOffset( 0 )] public Native.Spread* Spread;
		[FieldOffset( 8 )] public int Leg;
		[FieldOffset( 16 )] public IntPtr Forwarder;
		[FieldOffset( 148 )] public NativeBroker Broker;

		/// <summary>
		/// Takes the events of a leg's instrument into the engine.
		/// </summary>
		internal static class ManagedHost
		{
			public static CALRAREN.IInstrument GetUnderlying(NativeBroker* broker)
			{
				return (CALRAREN.IInstrument)global::Module1.Target( broker->Instrument );
			}

			private static void LegChanged(MInstrument* owner)
			{
				var spread = global::Module1.Host( owner->Spread );
				if( spread != null )
					spread.OnLegChanged( owner->Leg );
			}

			public static void OnInstrumentDepthUpdated(MInstrument* owner, object sender, InstrumentDepthUpdatedEventArgs e) { LegChanged( owner ); }
			public static void OnInstrumentUpdated(MInstrument* owner, object sender, EventArgs e) { LegChanged( owner ); }
			public static void OnDiscoveryStateChanged(MInstrument* owner, object sender, EventArgs e) { LegChanged( owner ); }
			public static void OnPropertyChanged(MInstrument* owner, object sender, System.ComponentModel.PropertyChangedEventArgs e) { LegChanged( owner ); }
			// The engine follows its own orders through MOrder, so the leg's order events at the
			// instrument level only mark a change of the leg.
			public static void OnOrderActionRejected(MInstrument* owner, object sender, OrderActionRejectedEventArgs e) { LegChanged( owner ); }
			public static void OnOrderDeleted(MInstrument* owner, object sender, OrderEventArgs e) { LegChanged( owner ); }
			public static void OnOrderFilled(MInstrument* owner, object sender, OrderFilledEventArgs e) { LegChanged( owner ); }
			public static void OnOrderStatusUpdated(MInstrument* owner, object sender, OrderEventArgs e) { LegChanged( owner ); }
			public static void OnOrderRejected(MInstrument* owner, object sender, OrderRejectedEventArgs e) { LegChanged( owner ); }
			public static void OnOrderSubmitted(MInstrument* owner, object sender, OrderEventArgs e) { LegChanged( owner ); }
			public static void OnOrderUpdated(MInstrument* owner, object sender, OrderUpdatedEventArgs e) { LegChanged( owner ); }
			public static void OnOrderAdded(MInstrument* owner, object sender, OrderAddedEventArgs e) { LegChanged( owner ); }
		}
	}

	/// <summary>
	/// Holds a leg's instrument for the native side.
	/// </summary>
	internal struct NativeBroker
	{
		public IntPtr Instrument;
	}
}

/// <summary>
/// Holds an order for the native side.
/// </summary>
internal struct bq
{
	public IntPtr Handle;
}
