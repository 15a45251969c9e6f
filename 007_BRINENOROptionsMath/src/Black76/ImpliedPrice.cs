using System;
using System.Reflection;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the implied option price.
  /// </summary>
  public class ImpliedPrice : IFunction
  {
    /// <summary>
    /// Each solver owns private Price and Delta instances, so repeated x values hit their caches
    /// without disturbing the registered functions.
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
    /// <returns>The implied price.</returns>
    public double Evaluate(double Initial, double Price, double Strike, double Rate, double Time, double Volatility)
    {
      // Root of model price minus the target price, solved for the underlying x.
      Func<double, double> function =
        x => _price.Evaluate(x, Strike, Rate, Time, Volatility) - Price;
      // Delta is the derivative of price with respect to the underlying, used as the Newton slope.
      Func<double, double> derivative = x =>
        _delta.Evaluate(x, Strike, Rate, Time, Volatility);

      // Tolerance 1e-5 and at most 100 iterations; the result on non-convergence is decided by
      // NewtonRaphson.
      return NewtonRaphson.Evaluate(function, derivative, Initial, 0.00001, 100);
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates implied price of the option once.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    /// <param name="initial">Initial.</param>
    /// <param name="price">Price.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="volatility">Volatility.</param>
    /// <returns>The implied price.</returns>
    public static double EvaluateOnce(bool isCall, double initial, double price, double strike, double rate, double time, double volatility)
    {
      var instance = new ImpliedPrice(isCall);
      return instance.Evaluate(initial, price, strike, rate, time, volatility);
    }

    #endregion EvaluateOnce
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
      // Method taken from a delegate so that the reflected signature matches the six-argument
      // Evaluate.
      get { return
        new Func<double, double,double,double,double,double, double>(Evaluate).Method;
      }
    }

    #endregion
  }

}
