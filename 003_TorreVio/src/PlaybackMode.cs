namespace TorreVio {
    /// <summary>
    /// The mode used to play data from a stream.
    /// </summary>
    public enum PlaybackMode {
        /// <summary>
        /// Fetches recorded video from the server.
        /// </summary>
        Recorded = 1,

        /// <summary>
        /// Fetches live video from the server.
        /// </summary>
        Live = 0,
    }
}
