using System;
using System.Reflection;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.BlackScholes
{
  /// <summary>
  /// Calculates the Implied Price of option.
  /// </summary>
  public class ImpliedPrice : IFunction
  {
    /// <summary>
    /// Private instances, so repeated x values reuse their caches independently of the registered
    /// Price and Delta.
    /// </summary>
    private readonly Price _price;
    private readonly Delta _delta;

    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="ImpliedPrice"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public ImpliedPrice(bool isCall)
    {
      _price = new Price(isCall);
      _delta = new Delta(isCall);
    }

    #endregion Constructor
    #region Evaluate

    /// <summary>
    /// Evaluates implied price of the option.
    /// </summary>
    /// <param name="Initial">Initial.</param>
    /// <param name="Price">Price.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Volatility">Volatility.</param>
    /// <param name="Yield">Yield.</param>
    /// <returns>The option price implied by the option-quote.</returns>
    public double Evaluate(double Initial, double Price, double Strike, double Rate, double Time, double Volatility, double Yield)
    {
      // Root in the underlying price x, where model price minus the quote equals 0.
      Func<double, double> function = x => _price.Evaluate(x, Strike, Rate, Time, Volatility, Yield) - Price;
      // Delta with respect to the underlying is the Newton slope; near-zero delta deep out of the
      // money can stall the step.
      Func<double, double> derivative = x => _delta.Evaluate(x, Strike, Rate, Time, Volatility, Yield);
      // Tolerance 1e-5 and at most 100 iterations.
      return NewtonRaphson.Evaluate(function, derivative, Initial, 0.00001, 100);
    }

    #endregion Evaluate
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
      get
      {
        // The delegate type fixes the seven-argument signature used for reflection.
        return
          new Func<double, double, double, double, double, double, double, double>(Evaluate).Method;
      }
    }

    #endregion
  }
}
