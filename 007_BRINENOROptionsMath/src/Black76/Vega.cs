using System;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the Vega of option.
  /// </summary>
  public class Vega : Black76Base
  {
    #region Evaluate

    /// <summary>
    /// Evaluates vega of the option.
    /// </summary>
    /// <param name="Future">Future.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <returns>The vega.</returns>
    public double Evaluate(double Future, double Strike, double Rate, double Time, double Volatility)
    {
      // Flags must be current before exp_negRate_Time is read.
      UpdateChanged(Future, Strike, Rate, Time, Volatility);
      // Example: F=100, t=1 gives a factor 100*exp(-r)*sqrt(1) times Phi(d1). It is the same for
      // calls and puts.
      return Future * exp_negRate_Time(Rate, Time) *
             Gaussian.Phi(D1(Future, Strike, Time, Volatility)) * Math.Sqrt(Time);
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates vega of the option once.
    /// </summary>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The vega.</returns>
    public static double EvaluateOnce(double future, double strike, double rate, double time, double volatility)
    {
      var instance = new Vega();
      return instance.Evaluate(future, strike, rate, time, volatility);
    }

    #endregion EvaluateOnce
  }
}
