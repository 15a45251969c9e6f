namespace BRINENOR.CALRAREN {
	/// <summary>
	/// Indicates the pricing convention used by CALRAREN
	/// </summary>
	public enum PriceDecimalType : int {
		/// <summary>
		/// Indicates the price is undefined.
		/// </summary>
		None = 0,

		/// <summary>
		/// Indicates the price is in decimal format.
		/// </summary>
		Default = 1,

		/// <summary>
		/// Indicates the instrument available to CALRAREN is using a custom price presentation convention.
		/// </summary>
		Custom = 2,

		/// <summary>
		/// Another name for None.
		/// </summary>
		Empty = None
	}
}
