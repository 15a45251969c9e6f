namespace BRINENOR.OptionsMath.BlackScholes
{
    /// <summary>
    /// Class the captures the Black Scholes Vega
    /// </summary>
    public class Vega :BlackScholesBase
    {
        private double _value_Part;

        /// <summary>
        /// Part of Vega Calculation
        /// </summary>
        protected double Part(double time, double yield)
        {
            // The yield discount times the square root of time, cached until time or yield
            // changes.
            if ((VariablesChanged & (VariablesChanged.Time | VariablesChanged.Yield)) != 0)
                _value_Part = exp_negYield_Time(time, yield) * sqrt_Time(time);
            return _value_Part;
        }

        /// <summary>
        /// Compute Vega
        /// </summary>
        public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
        {
            UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
            // Price times the density at d1 times Part; the result is always non-negative for
            // positive inputs.
            return Price * Gaussian.Phi(D1(Price, Strike, Rate, Time, Volatility, Yield)) * Part(Time, Yield);
        }
    }
}
