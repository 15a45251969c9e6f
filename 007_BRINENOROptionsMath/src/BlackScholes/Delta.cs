namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Calculates the Delta of option.
  /// </summary>
  public class Delta : BlackScholesBase
  {
    private readonly double _callPutC;

    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="Delta"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public Delta(bool isCall)
    {
      // 0 for a call and 1 for a put, so put delta = exp(-yt)*(N(d1)-1).
      _callPutC = isCall ? 0.0 : 1.0;
    }

    #endregion Constructor
    #region IFunction メンバ

    /// <summary>
    /// Evaluates delta of the option.
    /// </summary>
    /// <param name="Price">Price.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <param name="Yield">Yield.</param>
    /// <returns>The delta.</returns>
    public double Evaluate(double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
    {
      UpdateChanged(Price, Strike, Rate, Time, Volatility, Yield);
      // Example: y=0, N(d1)=0.6 gives 0.6 for a call and -0.4 for a put.
      return exp_negYield_Time(Time, Yield) * (Gaussian.NormalDistribution(D1(Price, Strike, Rate, Time, Volatility, Yield)) - _callPutC);
    }

    #endregion
  }
}
