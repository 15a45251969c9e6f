namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Rounding option.
    /// </summary>
    public enum RoundingOption : int
    {
        /// <summary>
        /// To buy side.
        /// </summary>
        Up = -Buy,

        /// <summary>
        /// To sell side.
        /// </summary>
        Sell = -1,

        /// <summary>
        /// To sell side.
        /// </summary>
        Down = +Buy,

        /// <summary>
        /// To buy side.
        /// </summary>
        Buy = +1,

        /// <summary>
        /// To nearest price.
        /// </summary>
        Nearest = int.MaxValue,

        /// <summary>
        /// The price must fall on an increment; it is not rounded.
        /// </summary>
        Exact = 0,

        /// <summary>
        /// No rounding option given.
        /// </summary>
        Undefined = int.MinValue,

        // Names that callers use for the options above.
        RoundUp = Up,
        RoundDown = Down,
        RoundToNearest = Nearest,
        ToNearest = Nearest,
        Closest = Nearest,
        Default = Nearest
    }
}
