namespace BRINENOR.OptionsMath.BlackScholes
{
    /// <summary>
    /// Reuses the Vega result and scales it by d1*d2/volatility.
    /// </summary>
    public class Volga : Vega
    {
        public new double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
        {
            // base.Evaluate refreshes the change flags and Vega's cached Part before d1 and d2
            // read the caches.
            double vega = base.Evaluate(Price, Strike, Rate, Time, Volatility, Yield);
            double d1 = D1(Price, Strike, Rate, Time, Volatility, Yield);
            double d2 = D2(Price, Strike, Rate, Time, Volatility, Yield);
            return vega * d1 * d2/Volatility;
        }
    }
}
