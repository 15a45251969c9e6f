namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// String constants for instrument greek properties.
    /// </summary>
    public static class InstrumentGreekProperties
    {
        /// <summary>
        /// Delta - Delta.
        /// </summary>
        public const string Delta = "Delta";

        /// <summary>
        /// Gamma - Gamma.
        /// </summary>
        public const string Gamma = "Gamma";

        /// <summary>
        /// Im. Vol. - Implied Volatility.
        /// </summary>
        public const string ImpliedVolatility = "ImpliedVolatility";

        /// <summary>
        /// Rho - Rho.
        /// </summary>
        public const string Rho = "Rho";

        /// <summary>
        /// Theta - Theta.
        /// </summary>
        public const string Theta = "Theta";

        /// <summary>
        /// Vega - Vega.
        /// </summary>
        public const string Vega = "Vega";
    }
}
