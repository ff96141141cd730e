namespace TorreVio {

    /// <summary>
    /// The reason why a reboot request has been made.
    /// </summary>
    public enum RebootReason {
        /// <summary>
        /// Unknown reason for the reboot.
        /// </summary>
        Unknown=0,
        /// <summary>
        /// Upgrade process communicates that it has completed upgrading.
        /// </summary>
        UpgradeDone=1
    }

}
