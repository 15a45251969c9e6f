using System;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the Theta of option.
  /// </summary>
  public class Theta : Black76Base
  {
    private readonly double _callPutX;
    private readonly bool _isCall;

    /// <summary>
    /// Initializes a new instance of the <see cref="Theta"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public Theta(bool isCall)
    {
      // Kept separately because the rate term uses nd1 for a call but N(-d1) for a put.
      _isCall = isCall;
      _callPutX = isCall ? 1.0 : -1.0;
    }

    #region Evaluate

    /// <summary>
    /// Evaluates theta of the option.
    /// </summary>
    /// <param name="Future">Future.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <returns>The theta.</returns>
    public double Evaluate(double Future, double Strike, double Rate, double Time, double Volatility)
    {
      UpdateChanged(Future, Strike, Rate, Time, Volatility);
      double d1 = D1(Future, Strike, Time, Volatility);
      double d2 = D2(Future, Strike, Time, Volatility);
      // N(d1) feeds the rate term in the call case.
      var nd1 = Gaussian.NormalDistribution(d1);

      // The decay term -F*n(d1)*v/(2*sqrt(t)), with the normal density n, has the same sign for
      // calls and puts; only the rate term carries cp.
      return exp_negRate_Time(Rate, Time) *
             (_callPutX * Rate * (Future * (_isCall ? nd1 : Gaussian.NormalDistribution(-d1)) - Strike * Gaussian.NormalDistribution(_callPutX * d2)) -
              Future * Gaussian.Phi(d1) * Volatility / (2 * Math.Sqrt(Time)));
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates theta of the option once.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The theta.</returns>
    public static double EvaluateOnce(bool isCall, double future, double strike, double rate, double time, double volatility)
    {
      var instance = new Theta(isCall);
      return instance.Evaluate(future, strike, rate, time, volatility);
    }

    #endregion EvaluateOnce
  }
}
