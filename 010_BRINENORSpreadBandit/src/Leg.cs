/*
 * Holds one spread leg's settings: the instrument, account, quoting flag, pay-up increments, order
 * and price multipliers and offset volume multiplier, serialized as a data contract. The
 * constructor and the deserialization callback both register this leg as a lessee in the
 * instrument's lease store and keep the returned leased reference. Dispose frees that lease and
 * clears the instrument and owner. The owner lease root is assigned by assembly-internal code and
 * returned through IReferenceLessee.GetLeaseRoot.
 */
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using BRINENOR.CALRAREN;
using BRINENOR.CALRAREN.Leasing;

namespace BRINENOR.SpreadBandit {
	[DataContract]
	public sealed class Leg : IReferenceLessee, IDisposable {
		[DataMember]
		private IInstrument _instrument;
		[DataMember]
		private Account _account;
		[DataMember]
		private bool _activeQuoting;
		[DataMember( Name = "_payupIncrements" )]
		private int _payUpIncrements;
		[DataMember]
		private int _orderMultiplier;
		[DataMember]
		private double _priceMultiplier;
		[DataMember]
		private uint _offsetVolumeMultiplier;
		/// <summary>
		/// Not a data member, so it is rebuilt in OnDeserialized from the deserialized _instrument.
		/// </summary>
		private LeasedReference<IInstrument> _instrumentRef;
		/// <summary>
		/// Not serialized, so after deserialization it stays null until the internal Owner setter
		/// assigns it.
		/// </summary>
		private ILeaseRoot _owner;

		public 
		Leg
		(
			IInstrument instrument,
			Account account,
			[MarshalAs(UnmanagedType.U1)] bool activeQuoting,
			int payUpIncrements,
			int orderMultiplier,
			double priceMultiplier,
			uint offsetVolumeMultiplier
		)
		{
			if ( instrument == null ) {
				throw new global::System.ArgumentNullException( "instrument" );
			}
			// Only zero is rejected; negative multipliers pass.
			if ( orderMultiplier == 0 ) {
				throw new global::System.ArgumentOutOfRangeException( "orderMultiplier", "orderMultiplier must be a non-zero value" );
			}
			if ( priceMultiplier == 0 ) {
				throw new global::System.ArgumentOutOfRangeException( "priceMultiplier", "priceMultiplier must be a non-zero value" );
			}
			// The instrument must implement IReferenceTenant, or this cast throws
			// InvalidCastException. The stored instrument is then read back from the lease, not
			// from the argument.
			LeasedReference<IInstrument> instrumentRef = ((IReferenceTenant)instrument).LeaseStore.Add<IInstrument>( this );
			_instrumentRef = instrumentRef;
			_instrument = instrumentRef.Reference;
			_account = account;
			_activeQuoting = activeQuoting;
			_payUpIncrements = payUpIncrements;
			_orderMultiplier = orderMultiplier;
			_priceMultiplier = priceMultiplier;
			_offsetVolumeMultiplier = offsetVolumeMultiplier;
		}

		private void
		Destroy
		(
		)
		{
			Release();
		}

		ILeaseRoot
		IReferenceLessee.GetLeaseRoot
		(
			LeasedReference leasedReference
		)
		{
			// This is a reference-identity check, so only a lease whose lessee is this exact leg
			// gets the owner.
			if ( (object)leasedReference.Lessee != this ) {
				throw new global::System.ArgumentException( "I don't own this leg", "leasedRef" );
			}
			return _owner;
		}

		void
		IReferenceLessee.Free
		(
			LeasedReference leasedReference
		)
		{
		}

		[OnDeserialized]
		private void
		OnDeserialized
		(
			StreamingContext context
		)
		{
			// _instrument must already be deserialized and non-null here, since the lease is
			// re-created from it.
			_instrumentRef = ((IReferenceTenant)_instrument).LeaseStore.Add<IInstrument>( this );
		}

		public IInstrument
		Instrument
		{
			get
			{
				return _instrument;
			}
		}

		public Account
		Account
		{
			get
			{
				return _account;
			}
		}

		public bool
		ActiveQuoting
		{
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				return _activeQuoting;
			}
		}

		public int
		PayUpIncrements
		{
			get
			{
				return _payUpIncrements;
			}
		}

		public int
		OrderMultiplier
		{
			get
			{
				return _orderMultiplier;
			}
		}

		public double
		PriceMultiplier
		{
			get
			{
				return _priceMultiplier;
			}
		}

		public uint
		OffsetVolumeMultiplier
		{
			get
			{
				return _offsetVolumeMultiplier;
			}
		}

		public ILeaseRoot
		Owner
		{
			get
			{
				return _owner;
			}
			internal set
			{
				_owner = value;
			}
		}

		private void
		Release
		(
		)
		{
			// After this, Instrument and Owner return null.
			_instrumentRef.Free();
			_owner = null;
			_instrument = null;
		}

		[HandleProcessCorruptedStateExceptions]
		protected void
		Dispose
		(
			[MarshalAs(UnmanagedType.U1)] bool disposing
		)
		{
			if ( disposing ) {
				Release();
			} else {
				Release();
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
