namespace BRINENOR.OptionsMath.BlackScholes
{
    /// <summary>
    /// Reuses the Vega result and scales it by d1*d2/volatility.
    /// </summary>
    public class Volga : Vega
    {
        public new double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
        {
            UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
            double d1 = D1(Price, Strike, Rate, Time, Volatility, Yield);
            double d2 = D2(Price, Strike, Rate, Time, Volatility, Yield);
            // base.Evaluate calls UpdateChanged again with the same inputs before Vega's cached
            // Part is read.
            return base.Evaluate(Price, Strike, Rate, Time, Volatility, Yield) * d1 * d2/Volatility;
        }
    }
}
