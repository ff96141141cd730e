/*
 * Turns outgoing MHAL_DHSP messages and extended headers into byte buffers, and turns a received
 * buffer back into an extended header. SerializeMsg is the entry point for messages. Bulk types go
 * to SerializeBulkMsg, which builds a wrapper struct for each type; all other types are packed
 * into one MHAL_DHSP_SER that carries a single union member. Every path ends in the class's
 * Serialize or DeSerialize helper, with Marshal.SizeOf giving the length for serialization. Each
 * method returns an eCM_DHSP_ErrorCodes value, and any exception is logged and returned as
 * INVALID_MESSAGE_MARSHALING. The meta attribute path also reads instance state (transaction, hub
 * and device IDs, MAC address, timestamps and MetaDataMessage) to fill in the XDHSP message that
 * is appended after the wrapper.
 */
using System;
using System.Runtime.InteropServices;

namespace EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools
{
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable 
    {
        /// <summary>
        /// Builds the bulk wrapper that matches AGMsg.MHAL_msgType and copies in the signature, the
        /// type, the bulk header and the one payload member for that type, then marshals it into
        /// SendBuf. Returns DHSP_VALID on success and INVALID_MESSAGE_TYPE for a type with no case
        /// here. Returns INVALID_MESSAGE_TYPE_SIZE when the meta data payload is too large. Returns
        /// INVALID_MESSAGE_MARSHALING on any exception or when the meta data message class is not a
        /// meta attribute read class.
        /// </summary>
        private EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools.eCM_DHSP_ErrorCodes SerializeBulkMsg(ref MHAL_DHSP AGMsg, ref byte[] SendBuf)
        {
            try
            {
                switch (AGMsg.MHAL_msgType)
                {
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB:
                        MHAL_DHSP_BULK_SER_HUB_COMMISSION cHubCommission = new MHAL_DHSP_BULK_SER_HUB_COMMISSION();
                        cHubCommission.MHAL_signature = AGMsg.MHAL_signature;
                        cHubCommission.msg = new MHAL_DHSP_BULK_HUB_COMMISSION();
                        cHubCommission.MHAL_msgType = AGMsg.MHAL_msgType;
                        cHubCommission.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                        cHubCommission.msg.hubCommission = AGMsg.MHAL_msg.bulk.MHAL_msg.commData;
                        // Marshal.SizeOf on the filled wrapper gives its fixed unmanaged size, so
                        // the buffer length depends on the struct layout and not on how much of
                        // the payload is in use.
                        SendBuf = this.Serialize(cHubCommission, Marshal.SizeOf(cHubCommission));
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE:
                        MHAL_DHSP_BULK_SER_AUDITS cAuditsMsg = new MHAL_DHSP_BULK_SER_AUDITS();
                        cAuditsMsg.MHAL_signature = AGMsg.MHAL_signature;
                        cAuditsMsg.msg = new MHAL_DHSP_BULK_AUDITS();
                        cAuditsMsg.MHAL_msgType = AGMsg.MHAL_msgType;
                        cAuditsMsg.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                        cAuditsMsg.msg.auditData = AGMsg.MHAL_msg.bulk.MHAL_msg.auditData;
                        SendBuf = this.Serialize(cAuditsMsg, Marshal.SizeOf(cAuditsMsg));
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS:
                        MHAL_DHSP_BULK_SER_DEVICES cDeviceStatus = new MHAL_DHSP_BULK_SER_DEVICES();
                        cDeviceStatus.MHAL_signature = AGMsg.MHAL_signature;
                        cDeviceStatus.msg = new MHAL_DHSP_BULK_DEVICES();
                        cDeviceStatus.MHAL_msgType = AGMsg.MHAL_msgType;
                        cDeviceStatus.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                        cDeviceStatus.msg.devStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.devStatus;
                        SendBuf = this.Serialize(cDeviceStatus, Marshal.SizeOf(cDeviceStatus));
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_GET_LOCK_STATS:
                    // Both types use the hub stats wrapper and the hubSTATSStatus payload member;
                    // only the copied MHAL_msgType tells them apart.
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_GET_HUB_INFO:
                        MHAL_DHSP_SER_HUBSTATS_STATUS cHubStatsStatus = new MHAL_DHSP_SER_HUBSTATS_STATUS();
                        cHubStatsStatus.MHAL_signature = AGMsg.MHAL_signature;
                        cHubStatsStatus.msg = new MHAL_DHSP_BULK_HUBSTATS_STATUS();
                        cHubStatsStatus.MHAL_msgType = AGMsg.MHAL_msgType;
                        cHubStatsStatus.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                        cHubStatsStatus.msg.hubStatsStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.hubSTATSStatus;
                        SendBuf = this.Serialize(cHubStatsStatus, Marshal.SizeOf(cHubStatsStatus));
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS:
                        MHAL_DHSP_SER_FIRMWARE_STATUS cFWstatus = new MHAL_DHSP_SER_FIRMWARE_STATUS();
                        cFWstatus.MHAL_signature = AGMsg.MHAL_signature;
                        cFWstatus.msg = new MHAL_DHSP_BULK_FIRMWARE_STATUS();
                        cFWstatus.MHAL_msgType = AGMsg.MHAL_msgType;
                        cFWstatus.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                        cFWstatus.msg.firmwareStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus;
                        SendBuf = this.Serialize(cFWstatus, Marshal.SizeOf(cFWstatus));
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS:
                        MHAL_DHSP_SER_FIRMWARE_XSTATUS cFWXstatus = new MHAL_DHSP_SER_FIRMWARE_XSTATUS();
                        cFWXstatus.MHAL_signature = AGMsg.MHAL_signature;
                        cFWXstatus.msg = new MHAL_DHSP_BULK_FIRMWARE_XSTATUS();
                        cFWXstatus.MHAL_msgType = AGMsg.MHAL_msgType;
                        cFWXstatus.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;
                        cFWXstatus.msg.firmwareXStatus = AGMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus;
                        SendBuf = this.Serialize(cFWXstatus, Marshal.SizeOf(cFWXstatus));
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_META_ATTRIBUTS:
                        // This wrapper carries only the bulk header and no payload member. The
                        // attribute data comes from MetaDataMessage, which is serialized
                        // separately and appended after the wrapper bytes.
                        MHAL_DHSP_SER_METADATA_ATTRIBUTS metadata_attrib = new MHAL_DHSP_SER_METADATA_ATTRIBUTS();
                        metadata_attrib.MHAL_signature = AGMsg.MHAL_signature;
                        metadata_attrib.msg = new MHAL_DHSP_BULK_METADATA_ATTRIBUTS();
                        metadata_attrib.MHAL_msgType = AGMsg.MHAL_msgType;
                        metadata_attrib.msg.MHAL_hdr = AGMsg.MHAL_msg.bulk.MHAL_hdr;

                        // Update the Meta Data message.
                        EVVETIA.Wireless.BLayer.WirelessTools.XDHSP TmpXDHSP = MetaDataMessage.GetMessage();

                        // Fills the XDHSP fields from this instance's transaction, hub, timestamp
                        // and device state before it is serialized.
                        TmpXDHSP.TransactionID = this.TransactionID;
                        TmpXDHSP.GatewayID = this.HubID;
                        // With a MAC address, its bytes are copied into GatewayUniqueID from index
                        // 0, into the existing array or a new 6-byte one. CopyTo throws if the MAC
                        // is longer than that array, and the catch below turns this into
                        // INVALID_MESSAGE_MARSHALING. Without a MAC, a 6-byte identifier of all
                        // 0xFF is used.
                        if (HubMACAddress != null)
                        {
                            if (TmpXDHSP.GatewayUniqueID == null)
                            { 
                                TmpXDHSP.GatewayUniqueID = new byte[6]; 
                            }
                            this.HubMACAddress.CopyTo(TmpXDHSP.GatewayUniqueID, 0);
                        }
                        else
                        {
                            TmpXDHSP.GatewayUniqueID = new byte[6];
                            for (int i = 0; i < 6; i++) TmpXDHSP.GatewayUniqueID[i] = 0xFF;
                        }
                        TmpXDHSP.MessageTime = this.dtMsgTimestamp;
                        // The TTL in minutes uses the whole span, days included, and leftover
                        // seconds do not count. For example, an expiry 1 h 30 min 45 s after the
                        // timestamp gives 90, and one of 2 days 10 min gives 2890.
                        TimeSpan TmpMsgTimespan = TimeSpan.FromTicks(this.dtMsgExpiryTimestamp.Ticks - this.dtMsgTimestamp.Ticks);
                        // The cast truncates toward zero, so an expiry 59 s after the timestamp
                        // gives 0, and an expiry before the timestamp gives a negative value.
                        int TmpTTL = (int)TmpMsgTimespan.TotalMinutes;
                        if (TmpTTL == 0) { TmpTTL = 1; } // The serialized message would force it to 1 minute anyway. This prevents problems if the events that are generated are processed by devices or other services.
                        // Convert.ToByte throws OverflowException for a TTL below 0 or above 255,
                        // that is more than 4 h 15 min. The exception is caught below and returned
                        // as INVALID_MESSAGE_MARSHALING.
                        TmpXDHSP.MessageTTL = System.Convert.ToByte(TmpTTL);
                        TmpXDHSP.Priority = 0xff;
                        TmpXDHSP.DeviceID = (UInt32)this.DeviceID;
                        // The device type follows the sign of DeviceID: a positive ID marks a
                        // lock, and zero or below marks the hub.
                        if (this.DeviceID > 0)
                        {
                            TmpXDHSP.DeviceType = EVVETIA.Wireless.BLayer.WirelessTools.eDeviceTypes.Lock;
                        }
                        else
                        {
                            TmpXDHSP.DeviceType = EVVETIA.Wireless.BLayer.WirelessTools.eDeviceTypes.Hub;
                        }
                        // This check runs after the fields are filled in. Any class other than the
                        // two meta attribute read classes stops here with
                        // INVALID_MESSAGE_MARSHALING and leaves SendBuf as it was.
                        if (!this.IsMetaDataMessage())
                        {
                            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
                        }

                        // Allocate a buffer for the meta data message, which may hold up to 412 bytes of attribute data.
                        int TmpBufferSize = (EVVETIA.Wireless.BLayer.WirelessTools.XDHSP.M_XDHSP_HEADER_SIZE + EVVETIA.Wireless.BLayer.WirelessTools.XDHSP.M_XDHSP_HEADER_SIZE_EXTENDED); // Account for the headers as well.
                        int TmpWorkBufferSize = 36; // Account for the header and such in the work buffer serialize operation.

                        // Serialize the meta data attribute message.
                        byte[] WorkBuffer = this.MetaDataMessage.Serialize(false);
                        // The upper limit for WorkBuffer is both XDHSP headers plus one 412-byte
                        // attribute block. Anything longer leaves SendBuf unchanged and returns
                        // INVALID_MESSAGE_TYPE_SIZE.
                        if (WorkBuffer.Length <= (TmpBufferSize + (412 * 1))) // Account for only one full meta data message size for now.
                        {
                            // Serialize the rest of the message and copy it over to the send buffer.
                            byte[] TmpSerializeBuffer = this.Serialize(metadata_attrib, Marshal.SizeOf(metadata_attrib));
                            // SendBuf always has the full length of both headers + 412 + 36,
                            // whatever the real content, and bytes after the copied data stay
                            // zero. The wrapper bytes go first and WorkBuffer follows them, so
                            // both copies fit only if their lengths together are at most that
                            // total. Otherwise CopyTo throws, the catch returns
                            // INVALID_MESSAGE_MARSHALING, and SendBuf already points at this
                            // partly filled array.
                            SendBuf = new byte[TmpBufferSize + (412 * 1) + TmpWorkBufferSize];
                            TmpSerializeBuffer.CopyTo(SendBuf, 0);
                            WorkBuffer.CopyTo(SendBuf, TmpSerializeBuffer.Length);
                        }
                        else
                        {
                            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE_SIZE;
                        }
                        break;

                    default:
                        return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE;
                }
                return eCM_DHSP_ErrorCodes.DHSP_VALID;
            }
            catch (Exception Ex)
            {
                LogExceptionMsg(Ex);
            }
            // Reached only after a caught exception, because every switch path returns inside the
            // try.
            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }

        /// <summary>
        /// Returns true only for the META_ATTRIBUTS_READ and META_ATTRIBUTS_READ_RESPONSE classes
        /// of MetaDataMessage and false for every other class. SerializeBulkMsg uses it to reject
        /// other meta data messages.
        /// </summary>
        private bool IsMetaDataMessage()
        {
            switch (this.MetaDataMessage.GetMessageClass())
            {
                case EVVETIA.Wireless.BLayer.WirelessTools.eMessageClass.M_XDHSP_CLASS_META_ATTRIBUTS_READ:
                case EVVETIA.Wireless.BLayer.WirelessTools.eMessageClass.M_XDHSP_CLASS_META_ATTRIBUTS_READ_RESPONSE:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Marshals the extended header into SendBuf. A null GuestStaffName is first replaced with
        /// a zeroed 96-byte array. Because ExtendedHdr is passed by ref, the caller's header keeps
        /// that array afterwards.
        /// </summary>
        private EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools.eCM_DHSP_ErrorCodes SerializeExtendedHeader(ref MHAL_DHSP_EXT_HEADER ExtendedHdr, ref byte[] SendBuf)
        {
            try
            {
                if (ExtendedHdr.GuestStaffName == null)
                {
                    ExtendedHdr.GuestStaffName = new byte[96];
                }
                SendBuf = this.Serialize(ExtendedHdr, Marshal.SizeOf(ExtendedHdr));
                return eCM_DHSP_ErrorCodes.DHSP_VALID;
            }
            catch (Exception Ex)
            {
                LogExceptionMsg(Ex);
            }
            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }

        /// <summary>
        /// Bulk types are handed off at once, so their result and error codes are those of
        /// SerializeBulkMsg. Every other type is copied into one MHAL_DHSP_SER with the header from
        /// the non-bulk view of AGMsg, plus the single union member that belongs to the type.
        /// </summary>
        private EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools.eCM_DHSP_ErrorCodes SerializeMsg(ref MHAL_DHSP AGMsg, ref byte[] SendBuf) 
        {
            try
            {
                if (IsBulkMsg(AGMsg.MHAL_msgType))  return SerializeBulkMsg(ref AGMsg, ref SendBuf);
                MHAL_DHSP_SER send = new MHAL_DHSP_SER();
                send.MHAL_msgType = AGMsg.MHAL_msgType;
                send.MHAL_signature = AGMsg.MHAL_signature;
                send.msg = new MHAL_DHSP_MSG();
                send.msg.MHAL_hdr = AGMsg.MHAL_msg.msg.MHAL_hdr;
                // A new union is set here, so types that copy no payload member still marshal with
                // a default union.
                send.msg.MHAL_msg = new MHAL_DHSP_MSG_UNION();
                switch (AGMsg.MHAL_msgType)
                {
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE:
                        send.msg.MHAL_msg.keyData = AGMsg.MHAL_msg.msg.MHAL_msg.keyData;
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED:
                        send.msg.MHAL_msg.keyUsed = AGMsg.MHAL_msg.msg.MHAL_msg.keyUsed;
                        break;
                    // On this non-bulk path these four types are rejected with
                    // INVALID_MESSAGE_TYPE. SerializeBulkMsg has cases for them, so they serialize
                    // only when IsBulkMsg reports them as bulk.
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS:
                        return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE;

                    // Event, date-time and set-lock-time messages all carry the dateTime union
                    // member.
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_EVENT:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DATE_TIME:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_SETLOCK_TIME:
                        send.msg.MHAL_msg.dateTime = AGMsg.MHAL_msg.msg.MHAL_msg.dateTime;
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN:
                        send.msg.MHAL_msg.deviceAssign = AGMsg.MHAL_msg.msg.MHAL_msg.deviceAssign;
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_ENDPOINT_ACK:
                        send.msg.MHAL_msg.FWType = AGMsg.MHAL_msg.msg.MHAL_msg.FWType;
                        break;
                    // These types send only the signature, type and header, and the union keeps
                    // its default contents. FIRMWARE_XSTATUS also has a bulk case, which is used
                    // whenever IsBulkMsg treats it as bulk.
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_DEL:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_VERIFY:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_OFF:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_RF_ON:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_PING_HUB:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_LOCK_TRANS_PENDING:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ONLINE:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_OFFLINE:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_UNKNOWN:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_RF_ON:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_RF_OFF:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_HUB_ADDED:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK_ACK:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UN_JOIN:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UN_JOIN_ACK:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_UNDELIVERED_MESSAGE:
                        break;
                    // Renewing the hub IP uses the hubStart payload, the same member as hub reset
                    // and hub start.
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_RENEW_HUB_IP_MESSAGE:
                        send.msg.MHAL_msg.hubStart = AGMsg.MHAL_msg.msg.MHAL_msg.hubStart;
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_ERR:
                        send.msg.MHAL_msg.hubError = AGMsg.MHAL_msg.msg.MHAL_msg.hubError;
                        break;

                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_RESET:
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_HUB_START:
                        send.msg.MHAL_msg.hubStart = AGMsg.MHAL_msg.msg.MHAL_msg.hubStart;
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED:
                        send.msg.MHAL_msg.hubCommissioningRequest = AGMsg.MHAL_msg.msg.MHAL_msg.hubCommissioningRequest;
                        break;
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE:
                        send.msg.MHAL_msg.fwupdate = AGMsg.MHAL_msg.msg.MHAL_msg.fwupdate;
                        break;
                    default:
                        // Any type not listed above gets INVALID_MESSAGE_TYPE, and SendBuf is left
                        // as it was.
                        return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_TYPE;
                }
                // Every successful non-bulk type uses the same wrapper type, so the buffer length
                // is the same whichever union member was set.
                SendBuf = this.Serialize(send, Marshal.SizeOf(send));
                return eCM_DHSP_ErrorCodes.DHSP_VALID;
            }
            catch (Exception Ex)
            {
                LogExceptionMsg(Ex);
            }
            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }
        /// <summary>
        /// Deserializes RecvBuf into the extended header. Boxing the header into an object lets
        /// DeSerialize replace it through its ref parameter and gives it the runtime type to build.
        /// The result is then unboxed back into AExtHeaderMsg. The whole buffer length is passed as
        /// the size. A null RecvBuf throws when Length is read, and the catch returns
        /// INVALID_MESSAGE_MARSHALING with AExtHeaderMsg unchanged.
        /// </summary>
        private EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools.eCM_DHSP_ErrorCodes DeSerializeExtendedHeader(ref byte[] RecvBuf, ref MHAL_DHSP_EXT_HEADER AExtHeaderMsg)
        {
            try
            {
                object obj = AExtHeaderMsg;
                this.DeSerialize(ref RecvBuf, RecvBuf.Length, obj.GetType(), ref obj);
                AExtHeaderMsg = (MHAL_DHSP_EXT_HEADER)obj;
                return eCM_DHSP_ErrorCodes.DHSP_VALID;
            }
            catch (Exception Ex)
            {
                LogExceptionMsg(Ex);
            }
            return eCM_DHSP_ErrorCodes.INVALID_MESSAGE_MARSHALING;
        }
    }
}
