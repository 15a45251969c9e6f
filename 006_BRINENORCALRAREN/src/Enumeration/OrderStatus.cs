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
        Unknown = 256
    }
}
