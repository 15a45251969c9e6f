namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Time in force.
    /// </summary>
    public enum TimeInForce : int
    {
        /// <summary>
        /// Time in force not known.
        /// </summary>
        Unknown = -2,

        /// <summary>
        /// Any other time in force not covered by this enumeration {'x'}.
        /// </summary>
        Other = -1,

        /// <summary>
        /// Good until end date specified {'d'}
        /// </summary>
        GTD = 1,

        /// <summary>
        /// Good until canceled {'c'}
        /// </summary>
        GTC = 2,

        /// <summary>
        /// Good for the trading day.
        /// </summary>
        Day = 3,

        // Names that callers use for the values above.
        GoodTillCancel = GTC,
        GoodTillCanceled = GTC,
        Gtc = GTC,
        GoodTillDate = GTD,
        Undefined = Unknown
    }
}
