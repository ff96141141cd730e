/*
 * Declares the monitoring contract, covering client heartbeats, client status and count by session
 * ticket, emergency start and stop, and message sending, with most results reported as
 * eMonRetCodes.
 */
using EVVETIA.EPLEX.BLayer.EPLEXTools;
using EVVETIA.GEN.Tools.EVVETIATools;

namespace EVVETIA.EPLEX.BLayer.ServerInterfaces
{
    public interface IEPLEXMonitoringManager
    {
        eMonRetCodes ClientSignalHeartbeat(CSessionAuthenticationInfo sessionAuth);
        ulong GetClientStatus(ulong ClientID, eClientType clientType, ulong ulSessionTicket);
        int GetLoggedClientQty(ulong ulSessionTicket);
        eMonRetCodes StartStopEmergency(bool bStart);
        eMonRetCodes SendClientMessage(CBaseClientMessage mesg);
        /// <summary>
        /// Payload is passed by ref, so a caller's array variable can be replaced by the callee.
        /// </summary>
        eMonRetCodes SendPayloadMessage(ref byte[] Payload);
    }
}
