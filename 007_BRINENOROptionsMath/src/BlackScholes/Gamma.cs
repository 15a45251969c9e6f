namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Calculates the Gamma of option.
  /// </summary>
  public class Gamma : BlackScholesBase
  {
    /// <summary>
    /// Cached exp(-yt)/(v*sqrt t); it does not depend on price, strike or rate.
    /// </summary>
    private double _value_Part;
    #region Value Holder

    /// <summary>
    /// Gets the Part of Gamma.
    /// </summary>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <param name="yield">Yield.</param>
    /// <returns>The value of "e^(-y*t)/(V*T1/2)".</returns>
    protected double Part(double time, double volatility, double @yield)
    {
      if ((VariablesChanged & (VariablesChanged.Time | VariablesChanged.Volatility | VariablesChanged.Yield)) != 0)
        _value_Part = exp_negYield_Time(time, @yield) * inv_Vol_sqrt_Time(time, volatility);
      return _value_Part;
    }

    #endregion
    #region Evaluate

    /// <summary>
    /// Evaluates gamma of the option.
    /// </summary>
    /// <param name="Price">Price.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <param name="Yield">Yield.</param>
    /// <returns>The gamma.</returns>
    public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
    {
      UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
      // Divided by price after the cached part, so zero price gives infinity.
      return Part(Time, Volatility, Yield) * Gaussian.Phi(D1(Price, Strike, Rate, Time, Volatility, Yield)) / Price;
    }

    #endregion Evaluate
  }

}
