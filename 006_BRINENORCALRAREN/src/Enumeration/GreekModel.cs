namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Greek model.
    /// </summary>
    public enum GreekModel : int
    {
        /// <summary>
        /// Black-76 model.
        /// </summary>
        Black76 = 0,

        /// <summary>
        /// Black-Scholes model.
        /// </summary>
        BlackScholes = 1,

        American = BlackScholes
    }
}
