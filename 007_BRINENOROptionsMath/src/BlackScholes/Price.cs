/*
 * Prices a call as F·e^(−yT)·N(d1) − K·e^(−rT)·N(d2); a put comes from flipping signs.
 */
namespace BRINENOR.OptionsMath.BlackScholes
{
    /// <summary>
    /// Class to Capture the BlackScholes for Options on Futures
    /// </summary>
    public class Price : BlackScholesBase
    {

        /// <summary>
        /// Holds +1 for a call and −1 for a put; applying it to d1, d2 and the result turns the
        /// call formula into the put formula.
        /// </summary>
        private readonly double _callPutX;
        private double _value_Part;
        public Price(bool isCall)
        {
            _callPutX = isCall ? 1.0 : -1.0;
        }

        protected double Part(double strike, double rate, double time)
        {
            // Reuses the cached discounted strike unless UpdateChanged, which Evaluate must call
            // first, flagged strike, rate or time.
            if ((VariablesChanged & (VariablesChanged.Strike | VariablesChanged.Rate | VariablesChanged.Time)) != 0)
                _value_Part = strike * exp_negRate_Time(rate, time);
            return _value_Part;
        }

        public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
        {
            UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
            double d1 = D1(Price, Strike, Rate, Time, Volatility, Yield);
            double d2 = D2(Price, Strike, Rate, Time, Volatility, Yield);
            return _callPutX * (Price * exp_negYield_Time(Time, Yield) * Gaussian.NormalDistribution(_callPutX * d1) - Part(Strike, Rate, Time) * Gaussian.NormalDistribution(_callPutX * d2));
        }

    }
}
