using System;
using System.Reflection;
using BRINENOR.FormulaMasterUtil;

namespace BRINENOR.OptionsMath.Black76
{
  /// <summary>
  /// Calculates the implied volatility of option.
  /// </summary>
  public class ImpliedVolatility : IFunction
  {
    /// <summary>
    /// Private Price instance; each bisection step changes only the volatility, so the exp(-rt)
    /// cache is reused.
    /// </summary>
    private readonly Price _price;

    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="ImpliedVolatility"/> class.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    public ImpliedVolatility(bool isCall)
    {
      _price = new Price(isCall);
    }

    #endregion Constructor
    #region Evaluate

    /// <summary>
    /// Evaluates implied volatility of the option.
    /// </summary>
    /// <param name="Future">Future.</param>
    /// <param name="Strike">Strike.</param>
    /// <param name="Rate">Rate.</param>
    /// <param name="Time">Time.</param>
    /// <param name="Price">Price.</param>
    /// <returns>The implied volatility.</returns>
    public double Evaluate(double Future, double Strike, double Rate, double Time, double Price)
    {
      // Below the lowest price reachable at vol 0.0001 there is no solution, so NaN is returned.
      double minVol = 0.0001;
      double minPrice = _price.Evaluate(Future, Strike, Rate, Time, minVol);
      if (minPrice > Price)
        return double.NaN;

      // Doubling starts from 0.3 (0.15 doubled first) and gives up past 1e10.
      double maxVol = 0.15;
      double maxPrice;
      do
      {
        maxVol = 2 * maxVol;
        maxPrice = _price.Evaluate(Future, Strike, Rate, Time, maxVol);
        if (maxVol > 1e10)
          return double.NaN;
      } while (maxPrice < Price);

      // Bisection assumes price increases with volatility; 100 halvings narrow the bracket well
      // past double precision.
      for (int i = 0; i < 100; ++i)
      {
        // cv is the midpoint; maxPrice is reused here to hold the price at cv.
        double cv = (minVol + maxVol) * 0.5;
        maxPrice = _price.Evaluate(Future, Strike, Rate, Time, cv);

        var check = maxPrice - Price;
        // Tolerance is on price, not volatility. Example: a target of 5.0 accepts any vol pricing
        // within 4.99999 to 5.00001.
        if (Math.Abs(check) < 0.00001)
          return cv;
        if (check < 0.0)
          minVol = cv;
        else
          maxVol = cv;
      }

      return double.NaN;
    }

    #endregion Evaluate
    #region EvaluateOnce

    /// <summary>
    /// Evaluates implied volatility of the option once.
    /// </summary>
    /// <param name="isCall">if set to <c>true</c> [is call].</param>
    /// <param name="future">Future.</param>
    /// <param name="strike">Strike.</param>
    /// <param name="rate">Rate.</param>
    /// <param name="time">Time.</param>
    /// <param name="price">Price.</param>
    /// <returns>The implied volatility.</returns>
    public static double EvaluateOnce(bool isCall, double future, double strike, double rate, double time, double price)
    {
      var instance = new ImpliedVolatility(isCall);
      return instance.Evaluate(future, strike, rate, time, price);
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
      get
      {
        return
          new Func<double, double, double, double, double, double>(Evaluate).Method;
      }
    }

    #endregion
  }

}
