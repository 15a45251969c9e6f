/*
 * Converts prices between the Default and Custom PriceDecimal types by scaling with a power of ten
 * fixed at construction, where Custom = Default × 10^Exponent. Powers from 10^-10 to 10^10 are
 * precomputed once in static tables. Each instance keeps its exponent and the two matching
 * factors; the factors are not serialized and are rebuilt after deserialization.
 */
namespace BRINENOR.CALRAREN
{
  using System;
  using System.Diagnostics;
  using System.Runtime.Serialization;

  /// <summary>
  /// A price conversion model using powers of 10.
  /// </summary>
  [Serializable]
  [DebuggerDisplay("Exponent={Exponent, nq}")]
  public sealed class ExponentPriceModel : IPriceModel
  {
    /// <summary>
    /// Index i holds 10^i in the positive table and 10^-i in the negative table, for i from 0 to
    /// MaxExponent; GetPow picks the table by the sign of the exponent.
    /// </summary>
    static readonly double[] s_posExps;
    static readonly double[] s_negExps;

    readonly int _exponent;
    [NonSerialized]
    double _multiplier;
    [NonSerialized]
    double _invMultiplier;

    static ExponentPriceModel()
    {
      s_posExps = new double[MaxExponent + 1];
      s_negExps = new double[MaxExponent + 1];
      for (var i = 0; i <= MaxExponent; ++i)
      {
        s_posExps[i] = Math.Pow(10, i);
        s_negExps[i] = Math.Pow(10, -i);
      }
    }

    /// <summary>
    /// Gets an <see cref="IPriceModel"/> for the specified exponent of 10.
    /// </summary>
    /// <param name="exponent">The exponent.</param>
    /// <returns>The <see cref="IPriceModel"/></returns>
    /// <remarks>
    /// Slightly more efficient than using the public constructor because this method uses <see cref="IdentityPriceModel"/> for exponent 0.
    /// </remarks>
    public static IPriceModel For(int exponent)
    {
      if (exponent == 0)
      {
        return default(IdentityPriceModel);
      }
      else
      {
        return new ExponentPriceModel(exponent);
      }
    }

    /// <summary>
    /// Gets the power, possibly negative, of 10
    /// </summary>
    /// <param name="exponent">The exponent.</param>
    /// <returns></returns>
    private static double GetPow(int exponent)
    {
      if (exponent < 0)
      {
        return s_negExps[-exponent];
      }
      else
      {
        return s_posExps[exponent];
      }
    }

    public ExponentPriceModel(int exponent)
    {
      // Checking the range first keeps GetPow's table indexes in bounds; e.g. exponent 11 or -11
      // throws.
      if (Math.Abs(exponent) > MaxExponent)
      {
        throw new ArgumentOutOfRangeException("exponent", string.Format("exponent is beyond the accepted range of [-{0}, {0}]", MaxExponent));
      }

      _exponent = exponent;
      _multiplier = GetPow(exponent);
      // The inverse factor is 10^-exponent; e.g. exponent 3 gives 1000 and 0.001.
      _invMultiplier = GetPow(-exponent);
    }

    public int Exponent
    {
      get { return _exponent; }
    }

    public const int MaxExponent = 10;

    [OnDeserialized]
    void OnDeserialized(StreamingContext context)
    {
      // Repeats the constructor's range check, because a deserialized exponent never passes
      // through the constructor, then rebuilds the factors with Math.Pow instead of the tables.
      if (Math.Abs(_exponent) > MaxExponent)
      {
        throw new SerializationException("Invalid Exponent value");
      }
      _multiplier = Math.Pow(10, _exponent);
      _invMultiplier = Math.Pow(10, -_exponent);
    }

    public PriceDecimal Convert(PriceDecimal price, PriceDecimalType newType)
    {
      // An Empty target yields Empty for any input, even an Empty one; otherwise an Empty source
      // throws.
      if (newType == PriceDecimalType.Empty)
      {
        return PriceDecimal.Empty;
      }
      else
      {
        var curType = price.Type;
        if (curType == PriceDecimalType.Empty)
        {
          throw new ArgumentException("PriceDecimal.Empty may not be converted", "price");
        }

        var priceValue = (double)price;
        switch (curType)
        {
          case PriceDecimalType.Default:
            return ConvertFromDefault(priceValue, newType);
          case PriceDecimalType.Custom:
            return ConvertFromCustom(priceValue, newType);
          default:
            throw new NotSupportedException(string.Format("Unsupported price type encountered: {0}", curType));
        }
      }
    }

    /// <summary>
    /// Only a conversion from Default to Custom scales the value; e.g. with exponent 2, Default
    /// 1.25 becomes Custom 125. Any other target type keeps the value and only relabels it.
    /// </summary>
    private PriceDecimal ConvertFromDefault(double priceValue, PriceDecimalType newType)
    {
      switch (newType)
      {
        case PriceDecimalType.Custom:
          return new PriceDecimal(priceValue * _multiplier, newType);
        default:
          return new PriceDecimal(priceValue, newType);
      }
    }

    /// <summary>
    /// Custom to Default multiplies by the inverse factor; e.g. with exponent 2, Custom 125 becomes
    /// Default 1.25. Any other target keeps the value.
    /// </summary>
    private PriceDecimal ConvertFromCustom(double priceValue, PriceDecimalType newType)
    {
      switch (newType)
      {
        case PriceDecimalType.Default:
          return new PriceDecimal(priceValue * _invMultiplier, newType);
        default:
          return new PriceDecimal(priceValue, newType);
      }
    }

    public override string ToString()
    {
      // Exponent 0 can still reach this method through the public constructor.
      if (_exponent != 0)
      {
        return "y = x * 10^" + _exponent;
      }
      else
      {
        return "y = x";
      }
    }
  }
}
