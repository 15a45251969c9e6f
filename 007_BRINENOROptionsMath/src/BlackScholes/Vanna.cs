namespace BRINENOR.OptionsMath.BlackScholes
{
    /// <summary>
    /// Class Capturing the BlackScholes' formula for Vanna
    /// Vanna is the sensitivity of the dually sensetive delta with vol
    /// </summary>
    public class Vanna: BlackScholesBase
    {
        private double _value_Part;

        /// <summary>
        /// Computes the part of the formula that depends on time, volatility and yield
        /// </summary>
        protected double Part(double time, double volatility, double yield)
        {
            // Recomputed only when time, volatility or yield changes; zero volatility divides by
            // zero.
            if ((VariablesChanged & (VariablesChanged.Time | VariablesChanged.Volatility | VariablesChanged.Yield)) != 0)
                _value_Part = -exp_negYield_Time(time, yield)/volatility;
            return _value_Part;
        }

        /// <summary>
        /// We're capturing the BlackScholes' formula for Vanna
        /// </summary>
        public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
        {
            // Refreshes the flags that control the cached Part value.
            UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
            double d1 = D1(Price, Strike, Rate, Time, Volatility, Yield);
            double d2 = D2(Price, Strike, Rate, Time, Volatility, Yield);
            // Density of d1 times d2, times minus the yield discount over volatility.
            return Gaussian.Phi(d1)*d2*Part(Time, Volatility, Yield);
        }
    }
}
