namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// What a formula entry edits: the value that the formula computes for a strategy order.
    /// </summary>
    public enum FormulaEditType
    {
        Price,
        Quantity,
        Midpoint,
        Interval,
        LotSize,
        ProfitTarget,
        IsActive
    }
}
