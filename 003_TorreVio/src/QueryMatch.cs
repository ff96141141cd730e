namespace TorreVio {
    /// <summary>
    /// The type of match to perform for a query.
    /// </summary>
    public enum QueryMatch {
        /// <summary>
        /// Returns results that match (or equal) this query.
        /// </summary>
        Equal = 0,

        /// <summary>
        /// Returns results that match the exact timestamp, or if no data is available
        /// at that timestamp, returns the next available data that is closest to this timestamp..
        /// </summary>
        Closest = 1,

        /// <summary>
        /// Returns results that are greater than this query.
        /// </summary>
        Greater = 2,

        /// <summary>
        /// Returns results that are greater or equal to this query.
        /// </summary>
        GreaterOrEqual = 3,

        /// <summary>
        /// Returns results that are less than this query.
        /// </summary>
        Less = 4,

        /// <summary>
        /// Returns results that are less or equal to this query.  
        /// </summary>
        LessOrEqual = 5,
    }
}
