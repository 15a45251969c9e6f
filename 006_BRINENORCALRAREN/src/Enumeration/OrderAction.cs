namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Action of an order.
    /// </summary>
    public enum OrderAction : int
    {
        /// <summary>
        /// Null action.
        /// </summary>
        None = 0,

        /// <summary>
        /// Add action.
        /// </summary>
        Add,

        /// <summary>
        /// Change action.
        /// </summary>
        Change,

        /// <summary>
        /// Delete action.
        /// </summary>
        Delete,

        /// <summary>
        /// Submit action.
        /// </summary>
        Submit,

        /// <summary>
        /// Hold action.
        /// </summary>
        Hold,

        /// <summary>
        /// Replace action.
        /// </summary>
        Replace,

        /// <summary>
        /// Unknown action {'?'}.
        /// </summary>
        Unknown,

        /// <summary>
        /// Cancel all {'a'}.
        /// </summary>
        CancelAll,

        // Names that callers use for the actions above.
        Submission = Submit,
        Deletion = Delete,
        Cancel = Delete,
        Update = Change,
        NewOrReplace = Replace,
        Undefined = Unknown
    }
}
