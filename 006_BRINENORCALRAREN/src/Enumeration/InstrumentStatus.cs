namespace BRINENOR.CALRAREN.Enumeration
{
	/// <summary>
	/// Instrument status constants.
	/// </summary>
	public enum InstrumentStatus : int {
		/// <summary>
		/// Any other representation not covered by this enumeration {'x'}.
		/// </summary>
		Other = -1,

		/// <summary>
		/// Unknown instrument status {'n'}.
		/// </summary>
		Unknown = 0,

		/// <summary>
		/// Instrument is in a pre-open state {'o'}.
		/// </summary>
		PreOpen = 1,

		/// <summary>
		/// Instrument is in an open state {'t'}.
		/// </summary>
		Open = 2,

		/// <summary>
		/// Instrument is in a restricted open state {'r'}.
		/// </summary>
		RestrictedOpen = 3,

		/// <summary>
		/// Instrument is in a pre-close state {'c'}.
		/// </summary>
		PreClosed = 4,

		/// <summary>
		/// Instrument is in a closed state {'l'}.
		/// </summary>
		Closed = 5,

		/// <summary>
		/// Instrument has failed to take orders {'f'}.
		/// </summary>
		Failed = 6,

		/// <summary>
		/// Instrument has expired {'e'}.
		/// </summary>
		Expired = 7,

		/// <summary>
		/// Instrument has rejected orders {'j'}.
		/// </summary>
		Rejected = 8,

		/// <summary>
		/// Instrument is unavailable {'m'}.
		/// </summary>
		Unavailable = 9,

		/// <summary>
		/// You do not have permission to the instrument {'n'}.
		/// </summary>
		NoPermission = 10,

		// Names that callers use for the statuses above.
		Start = Open,
		End = Closed,
		Gray = PreOpen,
		Offline = Unavailable,
		Halt = Failed,
		Ineligible = NoPermission,
		Restricted = RestrictedOpen,
		Limits = RestrictedOpen,
		Block = RestrictedOpen,
		TradeAtClose = PreClosed,
		Undefined = Unknown
	}
}
