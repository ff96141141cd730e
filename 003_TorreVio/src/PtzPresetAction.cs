namespace TorreVio {
    /// <summary>
    /// The types of PTZ preset action that can be performed.
    /// </summary>
    public enum PtzPresetAction {
        /// <summary>
        /// Define a new preset.
        /// </summary>
        PresetSet = 0,
        /// <summary>
        /// Clear an existing preset.
        /// </summary>
        PresetClear = 1,
        /// <summary>
        /// Go to a certain preset position.
        /// </summary>
        PresetGoto = 2,
    }
}
