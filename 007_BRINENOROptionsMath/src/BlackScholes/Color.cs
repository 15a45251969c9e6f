namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Calculates the Color of option.
  /// </summary>
  public class Color : BlackScholesBase
  {
    private double _value_Part;

    #region Value Holder

    private double Part(double rate, double time, double volatility, double @yield)
    {
      // 2*(r-y)*t/(v*sqrt(t)), with the same flags as inv_Vol_sqrt_Time plus rate and yield.
      if ((VariablesChanged & (VariablesChanged.Rate | VariablesChanged.Time | VariablesChanged.Volatility | VariablesChanged.Yield)) != 0)
        _value_Part = 2 * (rate - @yield) * time * inv_Vol_sqrt_Time(time, volatility);
      return _value_Part;
    }

    #endregion
    #region Evaluate

    /// <summary>
    /// Evaluates color of the option.
    /// </summary>
    /// <param name="Price">Price.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <param name="Yield">Yield.</param>
    /// <returns>The color.</returns>
    public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
    {
      UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
      var d1 = D1(Price, Strike, Rate, Time, Volatility, Yield);
      var d2 = D2(Price, Strike, Rate, Time, Volatility, Yield);
      // e = y*T + 0.5 + 0.5*(2(r-y)T/(v√T) - d2)*d1.
      var e = Yield * Time + 0.5 + 0.5 * (Part(Rate, Time, Volatility, Yield) - d2) * d1;
      // Divisor S*T*v*sqrt(T); zero price, time or vol makes it zero.
      var f = Price * Time * Vol_sqrt_Time(Time, Volatility);
      var nd1 = Gaussian.Phi(d1);
      var temp = nd1 * e / f;
      return -exp_negYield_Time(Time, Yield) * temp;
    }

    #endregion Evaluate
  }

}
