using System;
using System.Reflection;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Base for the Black-Scholes functions, which take a yield input. Cached pieces are chained and
  /// refreshed only through flags set by UpdateChanged.
  /// </summary>
  public abstract class BlackScholesBase : IFunction
  {
    private readonly MethodInfo _method;

    private double _value_log_Strike;
    private double _value_DPart;
    private double _value_inv_Vol_sqrt_Time;
    private double _value_Vol_sqrt_Time;
    private double _value_sqrt_Time;
    private double _value_exp_negRate_Time;
    private double _value_exp_negYield_Time;
    private VariablesChanged _variablesChanged;

    internal VariablesChanged VariablesChanged
    {
      get { return _variablesChanged; }
    }

    /// <summary>
    /// NaN start values: the first call flags every input except a NaN input, because
    /// NaN.Equals(NaN) is true.
    /// </summary>
    private double _prevPrice = double.NaN;
    private double _prevStrike = double.NaN;
    private double _prevRate = double.NaN;
    private double _prevTime = double.NaN;
    private double _prevVolatility = double.NaN;
    private double _prevYield = double.NaN;

    /// <summary>
    /// Constructur.
    /// </summary>
    protected BlackScholesBase()
    {
      // Each derived class must expose a single public method named Evaluate.
      _method = GetType().GetMethod("Evaluate");
    }

    #region Parameter Check

    /// <summary>
    /// Checks the variables changed.
    /// </summary>
    /// <param name="price">Price.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <param name="yield">Yield.</param>
    protected void UpdateChanged(double price, double strike, double rate, double time, double volatility, double @yield)
    {
      // Every public Evaluate must call this before any cached getter, or stale values from the
      // previous inputs are returned.
      _variablesChanged = 0;

      if (!price.Equals(_prevPrice))
      {
        _variablesChanged |= VariablesChanged.Price;
        _prevPrice = price;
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
      if (!@yield.Equals(_prevYield))
      {
        _variablesChanged |= VariablesChanged.Yield;
        _prevYield = @yield;
      }
    }

    #endregion Parameter Check

    #region Value Cache

    /// <summary>
    /// Gets the d-part in Black Sholes formula.
    /// </summary>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <param name="yield">Yield.</param>
    /// <returns>The value of D-Part.</returns>
    protected double DPart(double strike, double rate, double time, double volatility, double @yield)
    {
      // DPart = -ln K + (r - y + v²/2)*t. Together with ln S this gives the numerator of d1.
      // Example: K=100, r=0.05, y=0, v=0.2, t=1 gives -4.6052+0.07.
      if ((_variablesChanged & (VariablesChanged.Strike | VariablesChanged.Rate |
                                VariablesChanged.Time | VariablesChanged.Volatility | VariablesChanged.Yield)) != 0)
        _value_DPart = -log_Strike(strike) + (rate - @yield + volatility * volatility * 0.5) * time;
      return _value_DPart;
    }

    /// <summary>
    /// Gets the log_Strike.
    /// </summary>
    /// <param name="strike">Strike.</param>
    /// <returns>The value of log_Strike.</returns>
    protected double log_Strike(double strike)
    {
      // Non-positive strike gives NaN or -infinity from Math.Log.
      if ((_variablesChanged & VariablesChanged.Strike) != 0)
        _value_log_Strike = Math.Log(strike);
      return _value_log_Strike;
    }

    /// <summary>
    /// Gets the exp(-r*t).
    /// </summary>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <returns>The value exp(-r*t).</returns>
    protected double exp_negRate_Time(double rate, double time)
    {
      if ((_variablesChanged & (VariablesChanged.Rate | VariablesChanged.Time)) != 0)
        _value_exp_negRate_Time = Math.Exp(-rate * time);
      return _value_exp_negRate_Time;
    }

    /// <summary>
    /// Gets the exp(-y*t).
    /// </summary>
    /// <param name="time">Time.</param>
    /// <param name="yield">Yield.</param>
    /// <returns>The value exp(-y*t).</returns>
    protected double exp_negYield_Time(double time, double @yield)
    {
      // Dividend discount; y=0 gives 1.
      if ((_variablesChanged & (VariablesChanged.Time | VariablesChanged.Yield)) != 0)
        _value_exp_negYield_Time = Math.Exp(-@yield * time);
      return _value_exp_negYield_Time;
    }

    /// <summary>
    /// Gets the sqrt_Time.
    /// </summary>
    /// <param name="time">Time.</param>
    /// <returns>The value sqrt_Time.</returns>
    protected double sqrt_Time(double time)
    {
      if ((_variablesChanged & VariablesChanged.Time) != 0)
        _value_sqrt_Time = Math.Sqrt(time);
      return _value_sqrt_Time;
    }

    /// <summary>
    /// Gets the inv_Vol_sqrt_Time.
    /// </summary>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The value inv_Vol_sqrt_Time.</returns>
    protected double inv_Vol_sqrt_Time(double time, double volatility)
    {
      // Reads Vol_sqrt_Time under the same flags, so both refresh together. Zero vol or time gives
      // infinity.
      if ((_variablesChanged & (VariablesChanged.Time | VariablesChanged.Volatility)) != 0)
        _value_inv_Vol_sqrt_Time = 1.0 / Vol_sqrt_Time(time, volatility);
      return _value_inv_Vol_sqrt_Time;
    }

    /// <summary>
    /// Gets the Vol_sqrt_Time.
    /// </summary>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The value Vol_sqrt_Time.</returns>
    protected double Vol_sqrt_Time(double time, double volatility)
    {
      // Calls sqrt_Time, whose Time flag is a subset of this guard, so the inner cache is fresh
      // whenever this recomputes.
      if ((_variablesChanged & (VariablesChanged.Time | VariablesChanged.Volatility)) != 0)
        _value_Vol_sqrt_Time = volatility * sqrt_Time(time);
      return _value_Vol_sqrt_Time;
    }

    #endregion

    #region Common Operations

    /// <summary>
    /// Gets the D1 in Black-Scholes formula.
    /// </summary>
    /// <param name="price">The price of underlying asset.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <param name="yield">Yield.</param>
    /// <returns>The value of D1.</returns>
    protected double D1(double price, double strike, double rate, double time, double volatility, double @yield)
    {
      // d1 = (ln S + DPart)/(v*sqrt t) = (ln(S/K) + (r-y+v²/2)t)/(v√t). Only ln S is uncached.
      return (Math.Log(price) + DPart(strike, rate, time, volatility, @yield)) * inv_Vol_sqrt_Time(time, volatility);
    }

    /// <summary>
    /// Gets the D2 in Black-Scholes formula.
    /// </summary>
    /// <param name="price">The price of underlying asset.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <param name="yield">Yield.</param>
    /// <returns>The value of D2.</returns>
    protected double D2(double price, double strike, double rate, double time, double volatility, double @yield)
    {
      // d2 = d1 - v*sqrt(t); it recomputes d1 rather than taking it as an input.
      return D1(price, strike, rate, time, volatility, @yield) - Vol_sqrt_Time(time, volatility);
    }

    #endregion Common Operations

    #region IFunction メンバ

    /// <summary>
    /// Gets the context.
    /// </summary>
    /// <value>The context.</value>
    public object Context
    {
      get { return this; }
    }

    /// <summary>
    /// Gets the method.
    /// </summary>
    /// <value>The method.</value>
    public MethodInfo Method
    {
      get { return _method; }
    }

    #endregion
  }
}
