/*
 * Obsolete callback that delivers a request id, an AvgError and an IImage result.
 */
using System;

namespace TorreVio
{
    [Obsolete( "RequestResultHandler has been replaced by RequestResultFrameHandler" )]
    public delegate void RequestResultHandler(System.UInt32 requestId, AvgError error, IImage image);
}
