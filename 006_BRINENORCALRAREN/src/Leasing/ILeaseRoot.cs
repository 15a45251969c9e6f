namespace BRINENOR.CALRAREN.Leasing {
	/// <summary>
	/// Defines a generic lease root.
	/// </summary>
	public interface ILeaseRoot {
		/// <summary>
		/// Name of the root that a leased reference resolves to through the lessee's GetLeaseRoot.
		/// The contract does not say whether it is unique or null.
		/// </summary>
		string RootName {get;}
	}
}
