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
    }
}
