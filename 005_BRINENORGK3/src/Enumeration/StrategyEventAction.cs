namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// What an event order does when it fires: it places an order.
    /// </summary>
    public enum StrategyEventAction
    {
        PlaceOrder
    }
}
