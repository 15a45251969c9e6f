namespace BRINENOR.CALRAREN.Leasing {
	/// <summary>
	/// Provides the requirements for leasing a reference from a lessee.
	/// </summary>
	public interface IReferenceLessee {
		/// <summary>
		/// Takes the concrete LeasedReference type, not the ILeasedReference interface. Only that
		/// type can be passed to the lessee.
		/// </summary>
		ILeaseRoot GetLeaseRoot(LeasedReference leasedRef);
		/// <summary>
		/// Releases a lease granted by this lessee. It takes the concrete LeasedReference rather
		/// than the interface.
		/// </summary>
		void Free(LeasedReference leasedRef);
	}
}
