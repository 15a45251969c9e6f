namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// The life of a strategy, from created to complete. A new strategy is Disabled (the default
    /// value), which its constructor relies on before its synchronizing object exists.
    /// </summary>
    public enum StrategyStatus
    {
        // Names that callers use for a strategy that is not running; Disabled stands between
        // them, where a status's name is looked up among equal values, so that it prints.
        Unknown = Disabled,
        Disabled = 0,
        NotStarted = Disabled,
        Enabling,
        Enabled,
        Disabling,
        RecoveryMode,
        Complete
    }
}
