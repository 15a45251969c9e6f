/*
 * Converts a price to another decimal type without changing its number. It is reachable only
 * through IPriceModel, and ToString reports its formula.
 */
using System;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// Identity price model (y=x)
    /// </summary>
    [Serializable()]
    public struct IdentityPriceModel : IPriceModel
    {
        /// <summary>
        /// Convert the specified price...
        /// </summary>
        PriceDecimal IPriceModel.Convert(PriceDecimal price, PriceDecimalType newType)
        {
            // A None target is handled before the source is checked, so even an empty price
            // converts to Empty rather than throwing.
            if (newType == PriceDecimalType.None) return PriceDecimal.Empty;

            PriceDecimalType type = price.Type;
            if (type == PriceDecimalType.None) throw new ArgumentException("PriceDecimal.Empty may not be converted", "price");

            double value = (double)price;

            // Default and Custom keep the number and change only the type, so Default 101.5
            // becomes Custom 101.5; any other source type throws NotSupportedException.
            switch (type)
            {
                case PriceDecimalType.Default: return new PriceDecimal(value, newType);
                case PriceDecimalType.Custom: return new PriceDecimal(value, newType);
                default: throw new NotSupportedException(string.Format("Unsupported price type encountered: {0}", type));
            }
        }
        /// <summary>
        /// Explain the price model
        /// </summary>
        public override string ToString()
        {
            return ("y = x");
        }
        
    }
}
