/*
 * Declares enums for thread-pool, firmware-update, message-result, delivery, queue and poll
 * states, which the records in GWYInfo.cs and the monitor interfaces use, together with
 * ThreadPoolThreadInfo for one pool thread's queue figures. Members number upward from zero unless
 * a value is given.
 */
using EVVETIA.GEN.Tools;
using EVVETIA.Wireless.BLayer.WirelessTools;
using System;

namespace EVVETIA.HMSEx.BLayer.ServerInterfaces
{
    #region Enumerators
    public enum eThreadPoolThreadInstanceState
    {
        /// <summary>
        /// Each member carries a StringValue text that is a mixed-case form of its name.
        /// </summary>
        [StringValue("Initiated")]
        INITIATED,
        [StringValue("Idle")]
        IDLE,
        [StringValue("Busy")]
        BUSY,
        [StringValue("Disposed")]
        DISPOSED
    }
    
    [Serializable]
    public enum eFirmwareUpdateState
    {
        /// <summary>
        /// The explicit 0 makes INITIAL the default for any unset field of this type.
        /// </summary>
        FWUPDATESTATE_INITIAL = 0,
        FWUPDATESTATE_CLEARINGHUBBUFFER,
        FWUPDATESTATE_BUFFERCLEARED,
        FWUPDATESTATE_PENDING,
        FWUPDATESTATE_TRANSFERRING,
        FWUPDATESTATE_TRANSFERRED,
        FWUPDATESTATE_WRITINGFLASH,
        FWUPDATESTATE_COMPLETEDFWUPGRADE_FAILED,
        FWUPDATESTATE_COMPLETEDFWUPGRADE_SUCCESSFUL,
        FWUPDATESTATE_COMPLETEDHUBCLEARING_FAILED,
        FWUPDATESTATE_COMPLETEDHUBCLEARING_SUCCESSFUL,
        FWUPDATESTATE_UNKNOWN
    }
    [Serializable]
    public enum eHMSToMONITOR
    {
        HMSToMONITOR_HMSToServer,
        HMSToMONITOR_ServerToHMS,
        HMSToMONITOR_HMSToGWY,
        HMSToMONITOR_GWYToHMS,
        HMSToMONITOR_LOGMSG,
        HMSToMONITOR_REFRESHNODELIST,
        HMSToMONITOR_REFRESHFWUPDATE,
        HMSToMONITOR_REFRESHMETRICS,
        HMSToMONITOR_NONE
    }

    [Serializable]
    public enum eMSGHMSToGWYResult
    {
        RESULT_SUCCESSFUL,
        RESULT_FAILED_SOCKETERROR,
        RESULT_FAILED_MSGEXPIRED,
        RESULT_FAILED_MSGACK,
        /// <summary>
        /// The explicit 8 leaves 4 to 7 unused, so RESULT_FAILED_ONCOLLISION is 9 and UNKNOWN is
        /// 10; stored numbers must use these values.
        /// </summary>
        RESULT_FAILED_WAITINGHANDLE = 8,
        RESULT_FAILED_ONCOLLISION,
        UNKNOWN
    }

    [Serializable]
    public enum eMSGDeliveryStatus
    {
        MSG_DELIVERY_SUCCESSFUL,
        MSG_DELIVERY_FAILED_HUB_OFFLINE,
        MSG_DELIVERY_FAILED_EXPIRED,
        MSG_DELIVERY_FAILED_MSGACK_FAILED,
        UNKNOWN
    }

    [Serializable]
    public enum eMessageQueueType
    {
        QUEUETYPE_HMS_Server2HMS,
        QUEUETYPE_HMS_HMS2Server,
        QUEUETYPE_UNKNOWN
    }

    [Serializable]
    public enum eMetricsPollState
    {
        /// <summary>
        /// SUCCESS is the zero value, which is why fields of this type are initialised to
        /// POLLSTATE_INITIAL explicitly.
        /// </summary>
        POLLSTATE_SUCCESS,
        POLLSTATE_PENDING_RESPONSE,
        POLLSTATE_FAILED,
        POLLSTATE_INITIAL,
        POLLSTATE_COMPLETED
    }
    #endregion

    #region Classes
    [Serializable]
    public class ThreadPoolThreadInfo
    {
        public int QueueCnt;
        public int QueuePeak;
        public eThreadPoolThreadInstanceState ThreadState;
        public string QueuePeakOnNodeUniqueID;
        /// <summary>
        /// Not initialised, so it starts at default(DateTime) until set.
        /// </summary>
        public DateTime dtLastUsed;
    }
    #endregion
}
