namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// Interface to convert prices to different formats.
    /// </summary>
    public interface IPriceModel
    {
        /// <summary>
        /// Converts the price to the specified type of pricing format.
        /// </summary>
        /// <param name="price">The price to convert.</param>
        /// <param name="newType">New type of price to convert to.</param>
        /// <returns>Price of newType.</returns>
        PriceDecimal Convert(PriceDecimal price, PriceDecimalType newType);
    }
}
