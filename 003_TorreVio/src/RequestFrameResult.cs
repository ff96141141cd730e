namespace TorreVio {

    /// <summary>
    /// Called by <see cref="IGroup.RequestFrame(PlaybackMode, uint, DateTime, QueryMatch)"/>
    /// </summary>
    /// <param name="requestId">The identifier of the request.</param>
    /// <param name="error">The request error code, if applicable.</param>
    /// <param name="frame">The frame data object.</param>
    public delegate void RequestResultFrameHandler(uint requestId, AvgError error, IFrame frame);
}
