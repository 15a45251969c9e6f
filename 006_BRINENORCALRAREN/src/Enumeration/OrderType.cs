namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Order type.
    /// </summary>
    public enum OrderType : int
    {
        /// <summary>
        /// Indicates that an order has been filled manually outside of GK.
        /// </summary>
        JALVANEX_Fill = -3,

        /// <summary>
        /// Unknown order type.
        /// </summary>
        Unknown = -2,

        /// <summary>
        /// Any other type not covered by this enumeration {'x'}.
        /// </summary>
        Other = -1,

        /// <summary>
        /// Limit order {'l'}.
        /// </summary>
        Limit = 1,

        /// <summary>
        /// Market order {'m'}.
        /// </summary>
        Market,

        /// <summary>
        /// Stop order {'s'}.
        /// </summary>
        Stop,

        /// <summary>
        /// Stop limit order {'h'}.
        /// </summary>
        StopLimit,

        /// <summary>
        /// Manual order fill {'f'}.
        /// </summary>
        ManualFill,

        /// <summary>
        /// No order type; every real type is ordered above it.
        /// </summary>
        None = 0,

        /// <summary>
        /// Spread order.
        /// </summary>
        Spread = 6,

        /// <summary>
        /// Limit order with a stop trigger.
        /// </summary>
        StopOrBetter = 7,

        Undefined = Unknown
    }
}
