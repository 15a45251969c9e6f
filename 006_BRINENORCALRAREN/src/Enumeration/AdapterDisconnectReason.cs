namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Possible reasons why an adapter has been disconnected.
    /// </summary>
    public enum AdapterDisconnectReason : int
    {
        /// <summary>
        /// The adapter was disconnected manually.
        /// </summary>
        Manual = 1,

        /// <summary>
        /// The adapter was disconnected unexpectedly but the API will attempt to automatically reconnect.
        /// </summary>
        UnexpectedRetry = 2,

        /// <summary>
        /// The adapter was disconnected unexpectedly and the API will not attempt to automatically reconnect.
        /// </summary>
        UnexpectedNoRetry = 3,

        /// <summary>
        /// Not disconnected.
        /// </summary>
        Normal = 0
    }
}
