namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Calculates the DualDelta of option.
  /// </summary>
  public class DualDelta : BlackScholesBase
  {
    private readonly double _callPutX;

    /// <summary>
    /// Initializes a new instance of the <see cref="DualDelta"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public DualDelta(bool isCall)
    {
      _callPutX = isCall ? 1.0 : -1.0;
    }

    #region Evaluate

    /// <summary>
    /// Evaluates dual-delta of the option.
    /// </summary>
    /// <param name="Price">Price.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <param name="Yield">Yield.</param>
    /// <returns>The dual-delta.</returns>
    public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
    {
      UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
      // Uses exp(-rt), not exp(-yt). Call: -exp(-rt)*N(d2); put: exp(-rt)*N(-d2).
      return _callPutX * -exp_negRate_Time(Rate, Time) * Gaussian.NormalDistribution(_callPutX * D2(Price, Strike, Rate, Time, Volatility, Yield));
    }

    #endregion Evaluate
  }
}
