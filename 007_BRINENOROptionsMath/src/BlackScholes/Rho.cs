/*
 * Computes rho as ±K·T·e^(−rT)·N(±d2), with the sign chosen by call or put, caching K·T·e^(−rT)
 * between calls.
 */
namespace BRINENOR.OptionsMath.BlackScholes
{
    /// <summary>
    /// Class that captures the Black Scholes Rho (sensitivity of option value to rate change)
    /// </summary>
    public class Rho: BlackScholesBase
    {
        private readonly double _callPutX;
        private double _value_Part;

        public Rho(bool isCall)
        {
            // Float literals ±1 convert to double exactly, giving +1 for a call and −1 for a put.
            _callPutX = isCall ? 1.0f : -1.0f;
        }

        protected double Part(double strike, double rate, double time)
        {
            // Recomputed only when UpdateChanged flagged strike, rate or time; otherwise the
            // previous value is returned.
            if ((VariablesChanged & (VariablesChanged.Strike | VariablesChanged.Rate | VariablesChanged.Time)) != 0)
                _value_Part = strike * time * exp_negRate_Time(rate, time);
            return _value_Part;
        }

        /// <summary>
        /// computes rho
        /// </summary>
        public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
        {
            // Must run before Part so the flags reflect this call's inputs.
            UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
            return _callPutX * Part(Strike, Rate, Time) * Gaussian.NormalDistribution(_callPutX * D2(Price, Strike, Rate, Time, Volatility, Yield));
        }


    }
}
