namespace BRINENOR.CALRAREN.Enumeration
{
    /// <summary>
    /// Instrument discovery state.
    /// </summary>
    public enum DiscoveryState : int
    {
        /// <summary>
        /// An offline instrument is not known by its adapter.
        /// </summary>
        Offline = 0,

        /// <summary>
        /// An unavailable instrument is known by its adapter but the adapter cannot retrieve prices for it.
        /// </summary>
        Unavailable = 1,

        /// <summary>
        /// An instrument is available when its adapter can retrieve prices for it.
        /// </summary>
        Available = 2,

        // Names that callers use for the states above.
        Discovered = Available,
        Finished = Available,
        Subscribed = Available,
        NotFound = Unavailable
    }
}
