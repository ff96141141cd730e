/*
 * Declares the monitor contract. A client passes an IMessageReceiverMonitor and a nickname to
 * IChatServerMonitor.EnterToChatRoom and gets back an IChatRoomMonitor for queries and settings,
 * while the implementer can call back through the receiver it was given.
 */
using System;
using System.Collections;

using EVVETIA.Wireless.BLayer.WirelessTools;
using EVVETIA.GEN.Tools;

namespace EVVETIA.HMSEx.BLayer.ServerInterfaces
{
    public interface IChatServerMonitor
    {
        IChatRoomMonitor EnterToChatRoom(IMessageReceiverMonitor iMessageReceiver, string nickname);
        /// <summary>
        /// Leaving also returns an IChatRoomMonitor, just as entering does.
        /// </summary>
        IChatRoomMonitor ExitChatRoom(IMessageReceiverMonitor iMessageReceiver, string nickname);
    }
    
    public interface IChatRoomMonitor
    {
        /// <summary>
        /// Every query returns a bool and hands its data back through ref parameters, so callers
        /// must assign those variables before the call.
        /// </summary>
        bool GetConfigKeyValues(ref string HMSConfigKeys, ref string ServerSConfigKeys);
        bool GetVersions(ref string sHMSVersion, ref string sServerVersion);
        bool GetConnectionStatus(ref bool bGatewayConnectionEnabled, ref uint uiPort, ref bool bSecuredConnection, ref bool bServerConnectionEnabled);
        bool GetGatewayList(ref Hashtable GatewayList);
        /// <summary>
        /// MsgQueueType selects which of the two message queues to report on.
        /// </summary>
        bool GetQueueCntHistory(ref ArrayList QueueCntHistory, eMessageQueueType MsgQueueType);
        bool GetVariousInfo(ref VariousInfo VarInfo);

        bool IsMetricsRunning(ref bool MetricsRunning, ref DateTime MetricsStartedAt, ref DateTime MetricsEndingAt);

        bool IsLoggingEnabled(ref bool LoggingEnabled, ref uint DebugLevel);
        bool IsLogHandshakingToFileEnabled(ref bool bLogHandshakingToFileEnabled);
        bool UpdateMetricsList(ArrayList MetricsList);
        bool SendPQueueObjectToGatewaySim(PQueueObject PQueueMsg);
        bool SetLogHandshakingToFile(bool bEnable, bool bLowLevelHandshaking);
        bool GetLogHandshakingToFile(ref bool bEnable, ref bool bLowLevelHandshaking);
        bool ResetQueueInfo();

        /// <summary>
        /// Several settings come in pairs with the same parameters, such as SetCollisionRetryValues
        /// and GetCollisionRetryValues.
        /// </summary>
        bool RunMetrics(bool bRun, uint PollDuration, uint PollExpiry, uint InterPollDelay);
        bool ToggleLogging(bool bEnableLogging, uint LogLevel);
        bool PauseMessaging(bool bPauseMessaging);
        bool SetCollisionRetryValues(bool bEnableCollisionRetry, uint CollisionRetryMinSeconds, uint CollisionRetryMaxSeconds, uint CollisionRetryExpirySeconds);
        bool GetCollisionRetryValues(ref bool bCollisionEnableRetry, ref uint CollisionRetryMinSeconds, ref uint CollisionRetryMaxSeconds, ref uint CollisionRetryExpirySeconds);

    }
    public interface IMessageReceiverMonitor
    {
        bool SendMessage(string LogMessage);
        /// <summary>
        /// This overload carries a full message with its type and result; the one above carries log
        /// text alone.
        /// </summary>
        bool SendMessage(M_XDHSP message, eHMSToMONITOR eHMSToMONITORType, int Result, string LogMessage);
    }
}
