namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// The events that a sound can be set for (saved in the workspace by name).
    /// </summary>
    public enum GKEvent
    {
        OrderSubmit,
        OrderFilled,
        OrderPFilled,
        OrderReject,
        OrderDelete,
        OrderActionReject,
        RequestForQuote,
        StrategyEnabled,
        StrategyDisabled,
        StrategyOrderFilled,
        StrategyOrderPFilled
    }
}
