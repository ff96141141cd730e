namespace TorreVio {

    /// <summary>
    /// Constants that can be used to determine the state of a text source.
    /// </summary>
    public enum TextSourceState {
        /// <summary>
        /// The state is unknown, either because text data are not available at the current
        /// playback time or because the client has not authenticated with this remote source.
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// The text source has been enabled on the selected camera.
        /// </summary>
        Enabled = 1,

        /// <summary>
        /// The text source has been disabled on the selected camera.
        /// </summary>
        Disabled = 2,

        /// <summary>
        /// The text source has been deleted from the selected camera.
        /// </summary>
        DeletedWithData = 3,

        /// <summary>
        /// The text source configuration is not available to the client.
        /// </summary>
        DataWithoutConfig = 4
    }
}
