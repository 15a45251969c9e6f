namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Calculates the DualGamma of option.
  /// </summary>
  public class DualGamma : BlackScholesBase
  {
    private double _value_Part;

    #region Value Holder

    /// <summary>
    /// Gets the Part of DualGamma.
    /// </summary>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The value of "E*K^-1*V-1*T3-1".</returns>
    protected double Part(double strike, double rate, double time, double volatility)
    {
      // exp(-rt)/(K*v*sqrt t); both inner caches share these flags, so the values are fresh when
      // this runs.
      if ((VariablesChanged & (VariablesChanged.Strike | VariablesChanged.Rate | VariablesChanged.Time | VariablesChanged.Volatility)) != 0)
        _value_Part = exp_negRate_Time(rate, time) * inv_Vol_sqrt_Time(time, volatility) / strike;
      return _value_Part;
    }

    #endregion
    #region Evaluate

    /// <summary>
    /// Evaluates dual-gamma of the option.
    /// </summary>
    /// <param name="Price">Price.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <param name="Yield">Yield.</param>
    /// <returns>The dual-gamma.</returns>
    public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
    {
      UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
      // The same for calls and puts, hence a single registered instance.
      return Gaussian.Phi(D2(Price, Strike, Rate, Time, Volatility, Yield)) * Part(Strike, Rate, Time, Volatility);
    }

    #endregion Evaluate
  }
}
