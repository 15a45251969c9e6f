using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the price of option.
  /// </summary>
  public class Price : Black76Base
  {
    /// <summary>
    /// Sign +1 for a call and -1 for a put. It flips both the N() arguments and the overall sign,
    /// giving put = exp(-rt)*(K*N(-d2)-F*N(-d1)).
    /// </summary>
    private readonly double _callPutX;

    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="Price"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public Price(bool isCall)
    {
      _callPutX = isCall ? 1.0 : -1.0;
    }

    #endregion Constructor
    #region Evaluate

    /// <summary>
    /// Evaluates the price of the option.
    /// </summary>
    /// <param name="Future">Future.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <returns>The price.</returns>
    /// <remarks>
    /// <para>f=cp*exp{-rT}[S * N(cp*d1) - X * N(cp*d2)]</para>
    /// <para>d1=(log{S/X}+v^2*T/2)/(v*sqrt(T))</para>
    /// <para>d2=d1-v*sqrt(T)</para>
    /// </remarks>
    public double Evaluate(double Future, double Strike, double Rate, double Time, double Volatility)
    {
      // Refreshes the change flags before the cached exp(-rt) is read.
      UpdateChanged(Future, Strike, Rate, Time, Volatility);
      double d1 = D1(Future, Strike, Time, Volatility);
      double d2 = D2(Future, Strike, Time, Volatility);

      // Example: F=K=100, v=0.2, t=1, r=0: the call is 100*(N(0.1)-N(-0.1))≈7.97.
      return _callPutX * exp_negRate_Time(Rate, Time) * (Future * Gaussian.NormalDistribution(_callPutX * d1) -
              Strike * Gaussian.NormalDistribution(_callPutX * d2));
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates the price of the option once.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The price.</returns>
    /// <remarks>
    /// <para>f=cp*exp{-rT}[S * N(cp*d1) - X * N(cp*d2)]</para>
    /// <para>d1=(log{S/X}+v^2*T/2)/(v*sqrt(T))</para>
    /// <para>d2=d1-v*sqrt(T)</para>
    /// </remarks>
    public static double EvaluateOnce(bool isCall, double future, double strike, double rate, double time, double volatility)
    {
      var instance = new Price(isCall);
      return instance.Evaluate(future, strike, rate, time, volatility);
    }

    #endregion EvaluateOnce
  }

}
