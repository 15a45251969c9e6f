namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// The life of a strategy, from created to complete. A new strategy is Disabled (the default
    /// value), which its constructor relies on before its synchronizing object exists.
    /// </summary>
    public enum StrategyStatus
    {
        Disabled,
        // Names that callers use for a strategy that is not running.
        Unknown = Disabled,
        NotStarted = Disabled,
        Enabling,
        Enabled,
        Disabling,
        RecoveryMode,
        Complete
    }
}
