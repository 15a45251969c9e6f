namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Simplified order status.
    /// </summary>
    public enum SimpleOrderStatus : int
    {
        /// <summary>
        /// No status specified.
        /// </summary>
        None = 0,

        /// <summary>
        /// Order is working.
        /// </summary>
        Working,

        /// <summary>
        /// Order is finished.
        /// </summary>
        Finished,

        /// <summary>
        /// Order was rejected.
        /// </summary>
        Rejected,

        /// <summary>
        /// Order is held.
        /// </summary>
        Held,

        /// <summary>
        /// Order status unknown.
        /// </summary>
        Unknown,

        // Names that callers use for the statuses above. CancelPending and every status after it
        // count as done.
        New = None,
        Opening = None,
        Active = Working,
        Open = Working,
        WorkingOrCancelled = Working,
        Filled = Finished,
        Cancelled = Finished,
        Closing = Finished,
        CancelPending = Finished,
        Suspended = Held,
        Undefined = Unknown
    }
}
