namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// How prices are shown and typed: in the instrument's own quote format, as decimals, or as typed by the user.
    /// </summary>
    public enum PriceDisplayMode
    {
        Native,
        Decimal,
        Manual
    }
}
