namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// What makes a strategy's event order fire: a fill of one of its orders.
    /// </summary>
    public enum StrategyEventType
    {
        Fill
    }
}
