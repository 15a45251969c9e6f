namespace BRINENOR.CALRAREN.Enumeration
{
	/// <summary>
	/// Indicates the type of instrument.
	/// </summary>
	public enum InstrumentType : int
	{
		/// <summary>
		/// The instrument type is unknown {Enum ID: 'n'}.
		/// </summary>
		Unknown = 0,

		/// <summary>
		/// The instrument is a future {Enum ID: 'f'}.
		/// </summary>
		Future = 1,

		/// <summary>
		/// The instrument is an option {Enum ID: 'o'}.
		/// </summary>
		Option = 2,

		/// <summary>
		/// The instrument is a binary option {Enum ID: 'b'}.
		/// </summary>
		BinaryOption = 3,

		/// <summary>
		/// The instrument is a spread {Enum ID: 's'}.
		/// </summary>
		Spread = 4,

		/// <summary>
		/// The instrument is a GK spread {Enum ID: 'g'}.
		/// </summary>
		GKSpread = 5,

		/// <summary>
		/// Strip of options.
		/// </summary>
		OptionStrip = 6,

		/// <summary>
		/// Index.
		/// </summary>
		Index = 7,

		FSpread = Spread,
		Undefined = Unknown
	}
}
