/*
 * Unsafe callback that receives a request id, an error code and a pointer to a dk result.
 */
using System;

using Galrarel;

namespace TorreVio
{
	internal unsafe delegate void QueryResponseDelegate(System.UInt32 requestId, AvgError_t error, dk* pResult);
}
