namespace BRINENOR.CALRAREN.Leasing {
	/// <summary>
	/// Defines the requirements for a tenant reference.
	/// </summary>
	public interface IReferenceTenant {
		/// <summary>
		/// Store in which the tenant's leases are recorded. It is read-only, so the tenant owns
		/// which store is used.
		/// </summary>
		LeaseStore LeaseStore {get;}
	}
}
