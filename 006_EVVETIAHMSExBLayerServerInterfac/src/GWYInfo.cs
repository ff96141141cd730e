/*
 * Declares serializable records that hold GWY state and monitoring data. GWYInfo keeps one unit's
 * address, link and Zigbee status, counters, poll timestamps and component versions. FWRefVersions
 * pairs reference version numbers with file names. FWUpgradeObject and MetricsObject carry per-MAC
 * settings and a cut-down set of poll counters, while VariousInfo and QueueCntHistory carry
 * aggregate counters and queue samples. None of the classes has methods, so any agreement between
 * related counters, such as PollOKCnt and PollSuccessRatio, depends entirely on the code that
 * fills them.
 */
using System;
using System.Collections;

namespace EVVETIA.HMSEx.BLayer.ServerInterfaces
{
    #region Enumerators

    [Serializable]
    public enum eGWYConnectionStatus
    { OFFLINE, ONLINE, UNKNOWN }

    [Serializable]
    public enum eGWYZigbeeStatus
    {
        JOIN_OFF, JOIN_ON, UNKNOWN
    }


    #endregion

    #region Classes

    [Serializable]
    public class GWYInfo
    {
        public string sMACAddress;
        public string sIPAddress;
        public string sPort;
        public uint uiGWYID = 0;
        /// <summary>
        /// Not initialised, so both start at default(DateTime), which equals the DateTime.MinValue
        /// used by the poll fields below.
        /// </summary>
        public DateTime LastDataIn;
        public DateTime LastDataOut;
        /// <summary>
        /// Held as text rather than a number, and starts as an empty string instead of null.
        /// </summary>
        public string LOCKCnt = string.Empty;
        /// <summary>
        /// Not initialised, so a new record reads OFFLINE, the enum's zero value; GWYZigbeeStatus
        /// likewise starts at JOIN_OFF.
        /// </summary>
        public eGWYConnectionStatus GWYConnectionStatus;
        public eGWYZigbeeStatus GWYZigbeeStatus;
        public uint GWYConnectCnt = 0;
        public uint GWYCollisionCnt = 0;
        #region FWUpgrade Related
        public bool EnableFWUpgrade = false;
        #endregion
        #region Metrics
        public bool EnableMetrics = false;

        public int PollCnt = 0;
        public int PollFailedCnt = 0;
        /// <summary>
        /// Failed polls are split by cause across these counters; nothing here checks that they add
        /// up to PollFailedCnt.
        /// </summary>
        public int PollExpiredInternalPreHandshakeCnt = 0;
        public int PollExpiredInternalPostHandshakeCnt = 0;
        public int PollExpiredExternalCnt = 0;
        public int PollCollisionCnt = 0;
        public int PollOKCnt = 0;
        public int PollSuccessRatio = 0;
        public int PollAverageResponseDelay = 0;

        /// <summary>
        /// POLLSTATE_INITIAL has the value 3, not 0, so this initializer is needed; without it a
        /// new record would read POLLSTATE_SUCCESS.
        /// </summary>
        public eMetricsPollState ePollState = eMetricsPollState.POLLSTATE_INITIAL;

        /// <summary>
        /// These start at DateTime.MinValue, so any real timestamp compares later than an unset
        /// one.
        /// </summary>
        public DateTime PollSent = DateTime.MinValue;
        public DateTime PollReadyToHandshake = DateTime.MinValue;
        public DateTime PollSentOverSocket = DateTime.MinValue;
        public DateTime PollExpiry = DateTime.MinValue;
        public DateTime PollNext = DateTime.MinValue;

        /// <summary>
        /// Apart from ZigbeeChannel, each field here has a same-typed counterpart in FWRefVersions,
        /// with a GWY prefix for the unit's own parts.
        /// </summary>
        public ushort ControlerVersion = 0;
        public ushort AVRVersion = 0;
        public ushort AVRBootVersion = 0;
        public ushort Lock460iMainVersion = 0;
        public ushort Lock460iBootVersion = 0;
        public ushort Lock660iMainVersion = 0;
        public ushort Lock660iBootVersion = 0;
        public ushort EmberVersion = 0;
        public DateTime ControllerBuildDate = DateTime.MinValue;
        public byte ZigbeeChannel = 0;
        #endregion

        public eFirmwareUpdateState eFWUpdateState = eFirmwareUpdateState.FWUPDATESTATE_INITIAL;
    }

    /// <summary>
    /// Its Payload, eHMSToMONITORType, Result and LogMsg fields match the four parameters of the
    /// fuller IMessageReceiverMonitor.SendMessage overload.
    /// </summary>
    [Serializable]
    public class HMSObject
    {
        /// <summary>
        /// Untyped, so readers must cast it, and its runtime type must itself be serializable for
        /// the record to serialize.
        /// </summary>
        public object obj;
        /// <summary>
        /// HMSToMONITOR_NONE is the last member, so an unset record reads HMSToMONITOR_HMSToServer,
        /// not NONE.
        /// </summary>
        public eHMSToMONITOR eHMSToMONITORType;
        public int Result;
        public string LogMsg;
        public EVVETIA.Wireless.BLayer.WirelessTools.M_XDHSP Payload;
    }

    [Serializable]
    public class FWUpgradeObject
    {
        public string MACAddress;
        public bool EnableFWUpgrade;
    }

    [Serializable]
    public class FWRefVersions
    {
        /// <summary>
        /// Each version number is paired with a file name; until filled they hold 0 and an empty
        /// string.
        /// </summary>
        public ushort GWYControlerVersion = 0;
        public string GWYControlerFileName = string.Empty;
        public ushort GWYAVRVersion = 0;
        public string GWYAVRFileName = string.Empty;
        public ushort GWYAVRBootVersion = 0;
        public string GWYAVRBootFileName = string.Empty;
        public ushort GWYEmberVersion = 0;
        public string GWYEmberFileName = string.Empty;
        public ushort Lock460iMainVersion = 0;
        public string Lock460iMainFileName = string.Empty;
        public ushort Lock460iBootVersion = 0;
        public string Lock460iBootFileName = string.Empty;
        public DateTime GWYControllerBuildDate = DateTime.MinValue;
        public ushort Lock660iMainVersion = 0;
        public string Lock660iMainFileName = string.Empty;
        public ushort Lock660iBootVersion = 0;
        public string Lock660iBootFileName = string.Empty;
    }

    [Serializable]
    public class MetricsObject
    {
        /// <summary>
        /// Keyed by MAC string; holds only the summary poll fields of GWYInfo, without the
        /// per-cause failure counters or the poll timestamps.
        /// </summary>
        public string MACAddress;
        public bool EnableMetrics;
        
        public int PollCnt = 0;
        public int PollFailedCnt = 0;
        public int PollOKCnt = 0;
        public int PollSuccessRatio = 0;
        public int PollAverageResponseDelay = 0;
        
        public eMetricsPollState ePollState = eMetricsPollState.POLLSTATE_INITIAL;
    }

    [Serializable]
    public class QueueCntHistory
    {
        /// <summary>
        /// A double, not the System.DateTimeOffset type; inside this class the name refers to the
        /// field.
        /// </summary>
        public double DateTimeOffset = 0;
        public double QueueCnt = 0;
    }

    [Serializable]
    public class VariousInfo
    {
        public int HMSProcessThreadCnt;
        public int SendToGatewayThreadPoolSpawnCnt;
        public int SendToGatewayThreadPoolLimit;
        public int FromServerQueueCntPeak;
        public int ToServerQueueCntPeak;
        public int FromServerQueueCnt;
        public int ToServerQueueCnt;
        /// <summary>
        /// An untyped ArrayList, so the compiler does not check its element type and readers must
        /// cast each entry.
        /// </summary>
        public ArrayList ThreadPoolThreadInfo;
        public bool ThreadPoolThresholdReached;

        /// <summary>
        /// These totals use the same cause split as the per-unit poll counters in GWYInfo.
        /// </summary>
        public int MetricsTotalPolls;
        public int MetricsTotalSuccess;
        public int MetricsTotalFailed;
        public int MetricsTotalFailedExpiredPreHandshakeInternal;
        public int MetricsTotalFailedExpiredPostHandshakeInternal;
        public int MetricsTotalFailedExpiredExternal;
        public int MetricsTotalFailedCollision;
        public int MetricsSuccessRatio;
    }
    #endregion
}
