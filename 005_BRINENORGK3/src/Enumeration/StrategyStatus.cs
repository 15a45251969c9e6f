namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// The life of a strategy, from created to complete. A new strategy is Disabled (the default
    /// value), which its constructor relies on before its synchronizing object exists.
    /// </summary>
    public enum StrategyStatus
    {
        Disabled,
        Unknown,
        NotStarted,
        Enabling,
        Enabled,
        Disabling,
        RecoveryMode,
        Complete
    }
}
