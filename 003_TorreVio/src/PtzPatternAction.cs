namespace TorreVio {

    /// <summary>
    /// PTZ pattern action.
    /// </summary>
    public enum PtzPatternAction {
        /// <summary>
        /// Start recording the pattern.
        /// </summary>
        StartRecord = 0,

        /// <summary>
        /// Stop recording the pattern.
        /// </summary>
        StopRecord = 1,

        /// <summary>
        /// Run the selected pattern.
        /// </summary>
        Run = 2,
    }
}
