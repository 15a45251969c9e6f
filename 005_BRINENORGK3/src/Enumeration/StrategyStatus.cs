namespace BRINENOR.GK3.Enumeration
{
    /// <summary>
    /// The life of a strategy, from created to complete.
    /// </summary>
    public enum StrategyStatus
    {
        Unknown,
        NotStarted,
        Enabling,
        Enabled,
        Disabling,
        Disabled,
        RecoveryMode,
        Complete
    }
}
