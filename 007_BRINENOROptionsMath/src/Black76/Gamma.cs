using System;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the Gamma of option.
  /// </summary>
  public class Gamma : Delta
  {
    /// <summary>
    /// Cached 1/(F*sqrt(t)*v); refreshed only when future, time or volatility changed.
    /// </summary>
    private double _value_inv_future_sqrtTime_vol;
    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="Gamma"/> class.
    /// </summary>
    public Gamma()
      : base(true)
    {
    }

    #endregion Constructor
    #region Value Holder

    /// <summary>
    /// Gets the 1/(S*sqrt(t)*v).
    /// </summary>
    /// <param name="future">Future.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The value 1/(S*sqrt(t)*v).</returns>
    protected double inv_future_sqrtTime_vol(double future, double time, double volatility)
    {
      // Flags come from the UpdateChanged call made inside base.Evaluate, so that call must happen
      // first.
      if ((VariablesChanged & (VariablesChanged.Future | VariablesChanged.Time | VariablesChanged.Volatility)) != 0)
        _value_inv_future_sqrtTime_vol = 1 / (future * Math.Sqrt(time) * volatility);
      return _value_inv_future_sqrtTime_vol;
    }

    #endregion

    #region Evaluate

    /// <summary>
    /// Evaluates gamma of the option.
    /// </summary>
    /// <param name="Future">Future.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <returns>The gamma.</returns>
    public new double Evaluate(double Future, double Strike, double Rate, double Time, double Volatility)
    {
      // base.Evaluate refreshes the change flags; gamma is exp(-rt)*n(d1)/(F*sqrt(t)*v) with the
      // normal density n.
      base.Evaluate(Future, Strike, Rate, Time, Volatility);
      return exp_negRate_Time(Rate, Time) * Gaussian.Phi(D1(Future, Strike, Time, Volatility)) *
             inv_future_sqrtTime_vol(Future, Time, Volatility);
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates gamma of the option once.
    /// </summary>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The gamma.</returns>
    public static double EvaluateOnce(double future, double strike, double rate, double time, double volatility)
    {
      var instance = new Gamma();
      return instance.Evaluate(future, strike, rate, time, volatility);
    }

    #endregion EvaluateOnce
  }

}
