namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Calculates the Charm of option.
  /// </summary>
  public class Charm : BlackScholesBase
  {
    private readonly double _callPutX;
    /// <summary>
    /// Cached (r-y)/(v*sqrt T) and 1/(2T); each refreshes on its own flag set.
    /// </summary>
    private double _value_Part1;
    private double _value_Part2;

    /// <summary>
    /// Constructur.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public Charm(bool isCall)
    {
      // +1 for a call and -1 for a put. It signs the yield term and its N() argument, while the
      // Phi(d1) term keeps d1 unsigned.
      _callPutX = isCall ? 1.0 : -1.0;
    }

    #region Value Holder

    /// <summary>
    /// Gets the Part1 of charm.
    /// </summary>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <param name="yield">Yield.</param>
    /// <returns>The value of "(r-y)/(v*sqrt(T))".</returns>
    protected double Part1(double rate, double time, double volatility, double @yield)
    {
      if ((VariablesChanged & (VariablesChanged.Rate | VariablesChanged.Time | VariablesChanged.Volatility | VariablesChanged.Yield)) != 0)
        _value_Part1 = (rate - @yield) * inv_Vol_sqrt_Time(time, volatility);
      return _value_Part1;
    }

    /// <summary>
    /// Gets the Part2 of charm.
    /// </summary>
    /// <param name="time">Time.</param>
    /// <returns>The value of "1/(2*T)".</returns>
    protected double Part2(double time)
    {
      // Zero time gives infinity.
      if ((VariablesChanged & (VariablesChanged.Time)) != 0)
        _value_Part2 = 0.5 / time;
      return _value_Part2;
    }

    #endregion
    #region Evaluate

    /// <summary>
    /// Evaluates charm of the option.
    /// </summary>
    /// <param name="Price">Price.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <param name="Yield">Yield.</param>
    /// <returns>The charm.</returns>
    public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
    {
      // Flags must be refreshed before the cached Part1, Part2 and exp(-yt) are read.
      UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
      var d1 = D1(Price, Strike, Rate, Time, Volatility, Yield);
      var d2 = D2(Price, Strike, Rate, Time, Volatility, Yield);
      // The yield term uses cp*N(cp*d1); the second term uses Phi(d1) times ((r-y)/(v√T) - d2/(2T)).
      return exp_negYield_Time(Time, Yield) *
             (_callPutX * Yield * Gaussian.NormalDistribution(_callPutX * d1) - Gaussian.Phi(d1) * (Part1(Rate, Time, Volatility, Yield) - d2 * Part2(Time)));
    }

    #endregion Evaluate
  }
}
