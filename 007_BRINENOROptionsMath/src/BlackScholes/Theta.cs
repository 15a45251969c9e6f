namespace BRINENOR.OptionsMath.BlackScholes
{
    /// <summary>
    /// Class that captures the Black Scholes Theta
    /// </summary>
    public class Theta : BlackScholesBase
    {
        private readonly double _callPutX;
        private double _value_Part;

        public Theta(bool isCall)
        {
            _callPutX = isCall ? 1.0: -1.0;
        }

        /// <summary>
        /// Part of Theta Calculation
        /// </summary>
        protected double Part(double time, double volatility)
        {
            // Cached until time or volatility changes; zero time makes this divide by zero.
            if ((VariablesChanged & (VariablesChanged.Time | VariablesChanged.Volatility)) != 0)
                _value_Part = volatility * 0.5 / sqrt_Time(time);
            return _value_Part;
        }

        /// <summary>
        /// Compute Theta
        /// </summary>
        public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
        {

            // Change flags must be refreshed before Part checks them.
            UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
            double d1 = D1(Price, Strike, Rate, Time, Volatility, Yield);
            double d2 = D2(Price, Strike, Rate, Time, Volatility, Yield);
 
            // The first term is the decay from the density and the yield; the last term adds the
            // discounted rate part; both are signed for call or put.
            return -exp_negYield_Time(Time, Yield) * (Price * (Gaussian.Phi(d1) * Part(Time, Volatility) - _callPutX * Yield * Gaussian.NormalDistribution(_callPutX * d1))) - _callPutX * Rate * Strike * exp_negRate_Time(Rate, Time) * Gaussian.NormalDistribution(_callPutX * d2);
            
        }
    }
}
