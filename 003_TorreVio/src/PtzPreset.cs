 namespace TorreVio {

    /// <summary>
    /// Represents a preset in the SDK.
    /// </summary>
    public struct PtzPreset {

        /// <summary>
        /// The preset name.
        /// </summary>
        public string name;
        /// <summary>
        /// The preset index on the device.
        /// </summary>
        public uint index;
    }
}
