namespace BRINENOR.CALRAREN
{
  using System;

  [Serializable]
  public class Leg
  {
    public Leg(InstrumentIdentifier identifier, double priceMultiplier, double orderMultiplier)
    {
      Identifier = identifier;
      PriceMultiplier = priceMultiplier;
      OrderMultiplier = orderMultiplier;
    }

    public readonly InstrumentIdentifier Identifier;
    /// <summary>
    /// Applies to corresponding leg when calculating the synthetic instrument's price.
    /// </summary>
    public readonly double PriceMultiplier;
    /// <summary>
    /// Used to construct synthetic orders when translating external orders.
    /// </summary>
    public readonly double OrderMultiplier;
  }
}
