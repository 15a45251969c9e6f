using System;
using System.Reflection;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// The base class of Black76 class.
  /// </summary>
  public abstract class Black76Base : IFunction
  {
    /// <summary>
    /// Resolved by name from the runtime type, so each derived class must declare exactly one
    /// public method named Evaluate; none throws AmbiguousMatchException and none leaves this null.
    /// </summary>
    private readonly MethodInfo _method;

    private double _value_exp_negRate_Time;

    private VariablesChanged _variablesChanged;

    internal VariablesChanged VariablesChanged
    {
      get { return _variablesChanged; }
    }

    /// <summary>
    /// Previous inputs start as NaN. NaN.Equals(NaN) is true in .NET, so a NaN input on the first
    /// call is not flagged as changed and cached values stay unset.
    /// </summary>
    private double _prevFuture = double.NaN;
    private double _prevStrike = double.NaN;
    private double _prevRate = double.NaN;
    private double _prevTime = double.NaN;
    private double _prevVolatility = double.NaN;

    /// <summary>
    /// Constructur.
    /// </summary>
    protected Black76Base()
    {
      _method = GetType().GetMethod("Evaluate");
    }

    #region Parameter Check

    /// <summary>
    /// Checks the variables changed.
    /// </summary>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    protected void UpdateChanged(double future, double strike, double rate, double time, double volatility)
    {
      // Must run before any cached getter in each Evaluate. Getters recompute only when a flag
      // they depend on is set here.
      _variablesChanged = 0;

      // Equals compares exact bit values, so 0.1+0.2 and 0.3 count as different and trigger a
      // recompute.
      if (!future.Equals(_prevFuture))
      {
        _variablesChanged |= VariablesChanged.Future;
        _prevFuture = future;
      }
      if (!strike.Equals(_prevStrike))
      {
        _variablesChanged |= VariablesChanged.Strike;
        _prevStrike = strike;
      }
      if (!rate.Equals(_prevRate))
      {
        _variablesChanged |= VariablesChanged.Rate;
        _prevRate = rate;
      }
      if (!time.Equals(_prevTime))
      {
        _variablesChanged |= VariablesChanged.Time;
        _prevTime = time;
      }
      if (!volatility.Equals(_prevVolatility))
      {
        _variablesChanged |= VariablesChanged.Volatility;
        _prevVolatility = volatility;
      }
    }

    #endregion Parameter Check

    #region Value Cache

    /// <summary>
    /// Gets the exp(-r*t).
    /// </summary>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <returns>The value exp(-r*t).</returns>
    protected double exp_negRate_Time(double rate, double time)
    {
      // Recomputed only when rate or time changed since the previous call on this instance.
      // Example: r=0.05, t=2 gives exp(-0.1)≈0.9048.
      if ((_variablesChanged & (VariablesChanged.Rate | VariablesChanged.Time)) != 0)
        _value_exp_negRate_Time = Math.Exp(-rate * time);
      return _value_exp_negRate_Time;
    }

    #endregion

    #region Common Operations

    /// <summary>
    /// Gets the D1 in Black76 formula.
    /// </summary>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The value of D1.</returns>
    protected static double D1(double future, double strike, double time, double volatility)
    {
      return D(future, strike, time, volatility, 0.5);
    }
    /// <summary>
    /// Gets the D2 in Black76 formula.
    /// </summary>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The value of D2.</returns>
    protected static double D2(double future, double strike, double time, double volatility)
    {
      return D(future, strike, time, volatility, -0.5);
    }
    /// <summary>
    /// m=+0.5 gives d1 and m=-0.5 gives d2, so d2=d1-v*sqrt(t). Zero time or volatility divides by
    /// zero and yields infinity or NaN.
    /// </summary>
    private static double D(double future, double strike, double time, double volatility, double m)
    {
      // Example: F=100, K=100, v=0.2, t=1 gives d1=0.1 and d2=-0.1.
      return (Math.Log(future / strike) + m * volatility * volatility * time) / (volatility * Math.Sqrt(time));
    }

    #endregion Common Operations

    #region IFunction メンバ

    /// <summary>
    /// Gets the method.
    /// </summary>
    /// <value>The method.</value>
    public MethodInfo Method
    {
      get { return _method; }
    }

    /// <summary>
    /// Gets the context.
    /// </summary>
    /// <value>The context.</value>
    public object Context
    {
      get { return this; }
    }
    #endregion
  }
}
