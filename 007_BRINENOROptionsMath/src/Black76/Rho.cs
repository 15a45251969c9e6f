namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the Rho of option.
  /// </summary>
  public class Rho : Black76Base
  {
    private readonly double _callPutX;
    /// <summary>
    /// Cache of cp*exp(-rt)*t*K; it depends on strike, rate and time only.
    /// </summary>
    private double _value_Part;

    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="Rho"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public Rho(bool isCall)
    {
      _callPutX = isCall ? 1.0 : -1.0;
    }

    #endregion Constructor
    #region Value Holder

    /// <summary>
    /// Calls exp_negRate_Time inside the guard. That is only correct because both share the rate
    /// and time flags, so the exp cache is also due for refresh whenever this runs.
    /// </summary>
    private double Part(double strike, double rate, double time)
    {
      if ((VariablesChanged & (VariablesChanged.Strike | VariablesChanged.Rate | VariablesChanged.Time)) != 0)
        _value_Part = _callPutX * exp_negRate_Time(rate, time) * time * strike;
      return _value_Part;
    }

    #endregion

    #region Evaluate

    /// <summary>
    /// Evaluates rho of the option.
    /// </summary>
    /// <param name="Future">Future.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <returns>The rho.</returns>
    public double Evaluate(double Future, double Strike, double Rate, double Time, double Volatility)
    {
      UpdateChanged(Future, Strike, Rate, Time, Volatility);
      return Part(Strike, Rate, Time) * Gaussian.NormalDistribution(_callPutX * D2(Future, Strike, Time, Volatility));
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates rho of the option once.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The rho.</returns>
    public static double EvaluateOnce(bool isCall, double future, double strike, double rate, double time, double volatility)
    {
      var instance = new Rho(isCall);
      return instance.Evaluate(future, strike, rate, time, volatility);
    }

    #endregion EvaluateOnce
  }

}
