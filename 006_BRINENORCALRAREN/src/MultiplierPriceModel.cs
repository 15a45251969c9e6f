/*
 * Converts prices between the Default and Custom PriceDecimal types with an arbitrary nonzero
 * factor, where Custom = Default × Multiplier. The inverse factor is not serialized and is
 * recomputed after deserialization. Convert follows the same Empty and type rules as
 * ExponentPriceModel.
 */
namespace BRINENOR.CALRAREN
{
  using System;
  using System.Diagnostics;
  using System.Runtime.Serialization;

  /// <summary>
  /// A price conversion model using some multiplier.
  /// </summary>
  [Serializable]
  [DebuggerDisplay("Multiplier={Multiplier, nq}")]
  public sealed class MultiplierPriceModel : IPriceModel
  {
    readonly double _multiplier;
    [NonSerialized]
    double _invMultiplier;

    public MultiplierPriceModel(double multiplier)
    {
      // Zero is rejected because its inverse would not be finite; so is any value that
      // RealHelper.IsFinite rejects.
      if (multiplier == 0 || !RealHelper.IsFinite(multiplier))
      {
        throw new ArgumentOutOfRangeException("multiplier");
      }

      _multiplier = multiplier;
      _invMultiplier = 1 / multiplier;
    }

    public double Multiplier
    {
      get { return _multiplier; }
    }

    [OnDeserialized]
    void OnDeserialized(StreamingContext context)
    {
      // Rebuilds the inverse from the serialized multiplier.
      _invMultiplier = 1 / _multiplier;
    }

    public PriceDecimal Convert(PriceDecimal price, PriceDecimalType newType)
    {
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

    private PriceDecimal ConvertFromDefault(double priceValue, PriceDecimalType newType)
    {
      switch (newType)
      {
        case PriceDecimalType.Custom:
          // Example with multiplier 4: Default 2.5 becomes Custom 10.
          return new PriceDecimal(priceValue * _multiplier, newType);
        default:
          return new PriceDecimal(priceValue, newType);
      }
    }

    private PriceDecimal ConvertFromCustom(double val, PriceDecimalType newType)
    {
      switch (newType)
      {
        case PriceDecimalType.Default:
          // Multiplying by the stored inverse reverses the scaling: with multiplier 4, Custom 10
          // becomes Default 2.5 through the factor 0.25.
          return new PriceDecimal(val * _invMultiplier, newType);
        default:
          return new PriceDecimal(val, newType);
      }
    }

    public override string ToString()
    {
      // For example, multiplier 4 gives "y = x * 4".
      return "y = x * " + _multiplier;
    }
  }
}
