namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Order status.
    /// </summary>
    public enum OrderStatus : int
    {
        /// <summary>
        /// Order has just been created but never entered {'.'}.
        /// </summary>
        New = 129,

        /// <summary>
        /// Order is working {'>'}.
        /// </summary>
        Working = 2,

        /// <summary>
        /// Order is partial {'*'}.
        /// </summary>
        Partial = 6,

        /// <summary>
        /// Order is filled {' '}.
        /// </summary>
        Filled = 4,

        /// <summary>
        /// Order in held state {'<'}.
        /// </summary>
        Hold = 10,

        /// <summary>
        /// Order has been deleted {'D'}.
        /// </summary>
        Deleted = 16,

        /// <summary>
        /// Order is expired.
        /// </summary>
        Expired = 32,

        /// <summary>
        /// Order has been rejected {'J'}.
        /// </summary>
        Rejected = 64,

        /// <summary>
        /// Order is in a pending state.
        /// </summary>
        Pending = 128,

        /// <summary>
        /// Order is in an unknown state.
        /// </summary>
        Unknown = 256,

        // Names that callers use for the statuses above.
        Acknowledged = Working,
        PendingAcknowledgement = Pending,
        PendingSubmission = Pending,
        Suspended = Hold,
        PartialFilled = Partial,
        Complete = Filled,

        /// <summary>
        /// Order was cancelled on request; it keeps the Deleted flag.
        /// </summary>
        Cancelled = Deleted | 512,
        Canceled = Cancelled,

        /// <summary>
        /// Order was changed and keeps working.
        /// </summary>
        Replaced = Working | 1024,

        /// <summary>
        /// A cancel request was refused; the order keeps working.
        /// </summary>
        CancelReject = Working | 4096,

        /// <summary>
        /// A change request was refused; the order keeps working.
        /// </summary>
        ReplaceReject = Working | 8192,

        /// <summary>
        /// One part of a combined order was filled.
        /// </summary>
        IndividualFill = Filled | 16384,

        /// <summary>
        /// One part of a combined order was cancelled.
        /// </summary>
        IndividualCancel = Deleted | 32768
    }
}
