/*
 * Two serializable classes, one per direction, each wrap an M_XDHSP object with a text tag. The
 * outbound one also holds raw serialized bytes and a re-enqueued flag.
 */
using System;
using EVVETIA.Wireless.BLayer;
using EVVETIA.Wireless.BLayer.ServerInterface;
using EVVETIA.Wireless.BLayer.WirelessTools;

namespace EVVETIA.Wireless.BLayer.ServerInterface
{
    [Serializable]
    public class ServerToHMSMsgEx
    {
        public byte[] SerializedRawData;
        /// <summary>
        /// Created at construction, so the field is non-null on every new instance.
        /// </summary>
        public M_XDHSP m_xDHSPmsgObj = new M_XDHSP();
        public bool bReenqueued = false;
        public string Tag = "";
    }

    [Serializable]
    public class HMSToServerMsgEx	
    {
        public string Tag = "";
        public M_XDHSP m_xDHSPmsgObj = new M_XDHSP();
    }

}
