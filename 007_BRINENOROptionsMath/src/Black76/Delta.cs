namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the Delta of option.
  /// </summary>
  public class Delta : Black76Base
  {
    /// <summary>
    /// Subtracted from N(d1): 0 for a call, 1 for a put, so put delta = exp(-rt)*(N(d1)-1).
    /// </summary>
    private readonly double _callPutC;

    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="Delta"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public Delta(bool isCall)
    {
      _callPutC = isCall ? 0.0 : 1.0;
    }

    #endregion Constructor
    #region Evaluate

    /// <summary>
    /// Evaluates delta of the option.
    /// </summary>
    /// <param name="Future">Future.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <returns>The delta.</returns>
    public double Evaluate(double Future, double Strike, double Rate, double Time, double Volatility)
    {
      // Must precede exp_negRate_Time, which reads the flags set here.
      UpdateChanged(Future, Strike, Rate, Time, Volatility);
      double k = D1(Future, Strike, Time, Volatility);
      // Example: call, N(d1)=0.54, exp(-rt)=0.95 gives 0.513.
      return exp_negRate_Time(Rate, Time) * (Gaussian.NormalDistribution(k) - _callPutC);
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates delta of the option once.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The delta.</returns>
    public static double EvaluateOnce(bool isCall, double future, double strike, double rate, double time, double volatility)
    {
      // A fresh instance has an empty cache, so every value is computed on the first call.
      var instance = new Delta(isCall);
      return instance.Evaluate(future, strike, rate, time, volatility);
    }

    #endregion EvaluateOnce
  }

}
