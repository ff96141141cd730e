/*
 * Holds a DHSP hub message and converts its fixed-layout structures between managed objects and
 * raw bytes using Marshal. A set of test methods checks that each interop structure can be sized
 * or round-tripped by the marshaler; each returns false and logs the exception if that fails.
 * CreateFromMetaDataKEYUSEDMsg reads a key-used record out of an incoming DHSP meta-attribute
 * message. It copies that record, together with this message's routing fields, into a new
 * instance. CreateKeyUsedMessage works the other way, packing key fields into the DHSP union held
 * by DHSPMsg.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Runtime.InteropServices;
using System.IO.Compression;
using System.Security.Cryptography;

using EVVETIA.Wireless.BLayer.WirelessTools;
using GeneralTools.ToolBox.Compression;

namespace EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools
{
    [Serializable()]
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable
    {
        #region members

		// LCI stuff
        private MHAL_DHSP_BULK_AUDITS objMHAL_DHSP_BULK_AUDITS; // Useful because it address pointer handle go out of scope

        /// <summary>
        /// Header of the NET message
        /// MHAL_HEADER EXTNetMHALHdr;
        /// </summary>
        private byte[] EXTHeaderPayload;

        /// <summary>
        /// DHSP payload
        /// </summary>
        private byte[] Payload;

        /// <summary>
        /// PMS related
        /// </summary>
        private uint mPMSTransNumber;
        private byte[] EXTPayload;
		
		/// <summary>
        /// Some msg header constants
        /// </summary>
        public static int M_DHSP_MSG_SIZE;
        public static int M_DHSP_BULK_SIZE_DEVICES;
        public static int M_DHSP_BULK_SIZE_FIRMWARE;
        public static int M_DHSP_BULK_SIZE_FIRMWARE_STATUS;
        public static int M_DHSP_BULK_SIZE_AUDITS;

        /// <summary>
        /// DHSP structures sizes
        /// </summary>
        private static MHAL_DHSP_SER DHSPMsgSize = new MHAL_DHSP_SER();
        /// <summary>
        /// Default instances of each serialized DHSP layout, one per size field above, are static
        /// and so shared by every instance of the class.
        /// </summary>
        private static MHAL_DHSP_BULK_SER_DEVICES DHSPBulkDevicesMsgSize = new MHAL_DHSP_BULK_SER_DEVICES();
        private static MHAL_DHSP_SER_FIRMWARE_STATUS DHSPBulkFirmwareStatusMsgSize = new MHAL_DHSP_SER_FIRMWARE_STATUS();
        private static MHAL_DHSP_SER_FIRMWARE DHSPBulkFirmwareMsgSize = new MHAL_DHSP_SER_FIRMWARE();
        private static MHAL_DHSP_BULK_SER_AUDITS DHSPBulkAuditsMsgSize = new MHAL_DHSP_BULK_SER_AUDITS();

        /// <summary>
        /// Constants
        /// </summary>
        public static uint EPOCH_UNIX_TIME_OFFSET_1980 = 315532800; // Seconds between 1.1.1970 TO 1.1.1980  
	
        #endregion

        #region TEST MARSHALING

        /// <summary>
        /// Returns true only if Marshal.SizeOf can compute a native size for the union, since it
        /// throws when a field layout cannot be marshaled; the size itself is discarded. Most test
        /// methods below follow the same pattern.
        /// </summary>
        public bool TestMHAL_DHSP_MSGTYPE_UNION()
        {
            try
            {
                int iSize = Marshal.SizeOf(new MHAL_DHSP_MSGTYPE_UNION());

                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }

        public bool TestMHAL_DHSP_MSG_UNION()
        {
            try
            {
                int iSize = Marshal.SizeOf(new MHAL_DHSP_MSG_UNION());

                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }

        public bool TestMHAL_HUB_COMMISSION()
        {
            try
            {
                int iSize = Marshal.SizeOf(new MHAL_HUB_COMMISSION());

                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }

        public bool TestMHAL_KEYDATA()
        {
            try
            {
                // 1. make keyData manually
                MHAL_KEYDATA keyData = new MHAL_KEYDATA();
                
                // Setting the key length to 99 gives the round trip below a field that is not
                // zero.
                keyData.keyLen = 99;

                IntPtr p = Marshal.AllocHGlobal(Marshal.SizeOf(keyData));
                // Passing false is correct here because the block was just allocated and holds no
                // earlier structure whose contents would need releasing first.
                Marshal.StructureToPtr(keyData, p, false);

                byte[] data1 = new byte[Marshal.SizeOf(keyData)];
                Marshal.Copy(p, data1, 0, Marshal.SizeOf(keyData));
                

                // 2. convert back to object
                MHAL_KEYDATA keyLockDataResult = new MHAL_KEYDATA();
                
                IntPtr pp = Marshal.AllocHGlobal(Marshal.SizeOf(keyLockDataResult));
                // The bytes go into a second, separate block, so PtrToStructure rebuilds the
                // struct only from what was copied into data1 and never reads the first block.
                Marshal.Copy(data1, 0, pp, Marshal.SizeOf(keyLockDataResult));

                keyLockDataResult = (MHAL_KEYDATA)Marshal.PtrToStructure(pp, typeof(MHAL_KEYDATA));
                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }

        public bool TestMHALHeader()
        {
            try
            {
                // The header values 11, 77 and 88 do not affect the result, because the marshaled
                // size comes from the type's declared layout and not from field contents.
                int iSize = Marshal.SizeOf(new MHAL_HEADER() { deviceID = 11, deviceType = 77, expiryTime = 88 });

                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }

        public bool TestMHAL_DHSP_BULK_MSG_UNION()
        {
            try
            {
                int iSize = Marshal.SizeOf(new MHAL_DHSP_BULK_MSG_UNION());

                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }

        public bool TestDHSPBulkStucture()
        {
            try
            {
                MHAL_DHSP_BULK bulkMsg = new MHAL_DHSP_BULK();

                bulkMsg.MHAL_hdr.deviceID = 11;
                bulkMsg.MHAL_hdr.deviceType = 77;
                bulkMsg.MHAL_hdr.expiryTime = 88;

                // The 18-element array is set before sizing, but SizeOf is still taken from the
                // type's declared layout.
                bulkMsg.MHAL_msg.auditData.records = new MHAL_AUDITREC[18];
                
                int iSize = Marshal.SizeOf(bulkMsg);

                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }
        public bool TestDHSPStructure()
        {
            try
            {
                MHAL_DHSP_MSG msg = new MHAL_DHSP_MSG();

                msg.MHAL_hdr.deviceID = 11;
                msg.MHAL_hdr.deviceType = 77;
                msg.MHAL_hdr.expiryTime = 88;

                int iSize = Marshal.SizeOf(msg);

                // Trial to place the msg into memory
                IntPtr p = Marshal.AllocHGlobal(Marshal.SizeOf(msg));
                Marshal.StructureToPtr(msg, p, false);

                // create byte array from memory
                byte[] data1 = new byte[Marshal.SizeOf(msg)];
                Marshal.Copy(p, data1, 0, Marshal.SizeOf(msg));

                // A trial to de-serialize the data from byte array
                MHAL_DHSP_MSG msgResult = new MHAL_DHSP_MSG();
                IntPtr pp = Marshal.AllocHGlobal(Marshal.SizeOf(msgResult));
                Marshal.Copy(data1, 0, pp, Marshal.SizeOf(msgResult));
                // This is the same round trip as TestMHAL_KEYDATA, except that the target type
                // comes from msgResult.GetType() rather than a typeof expression.
                msgResult = (MHAL_DHSP_MSG)Marshal.PtrToStructure(pp, msgResult.GetType());

                return true;
            }
            catch (Exception ex)
            {
                LogExceptionMsg(ex);
            }

            return false;
        }

        public string TestMichel()
        {
            string tmp = string.Empty;
            string tmp1 = string.Empty;

            // The message-type and signature sizes are fixed text, 4 each, and are not measured;
            // only the header and commission sizes come from Marshal.SizeOf.
            tmp = tmp + "MHAL_msgType SIZE = 4\r\n";
            tmp = tmp + "MHAL_signature SIZE = 4\r\n";

            MHAL_HEADER tmp2 = new MHAL_HEADER();
            // No line break follows the header size; the next append supplies its own leading
            // \r\n.
            tmp = tmp + "MHAL_HEADER SIZE = " + Marshal.SizeOf(tmp2).ToString();


            MHAL_HUB_COMMISSION tmp5 = new MHAL_HUB_COMMISSION();
            tmp = tmp + "\r\nMHAL_HUB_COMMISSION SIZE = " + Marshal.SizeOf(tmp5).ToString();

            return tmp;
        }

        #endregion // TEST MARSHALING


        #region LCI

        // Create Message from KEY - USED tracking status
        public bool CreateFromMetaDataKEYUSEDMsg(ref CM_DHSP KeyUsedMsg)
        {
            // Returns false without touching KeyUsedMsg unless this instance is a meta-attribute
            // message of class DHSP whose key data is at least the size of MHAL_KEYUSED. Any later
            // exception also yields false, and nothing is logged.
            try
            {
                // Is it META Data message
                if (eMessageType != eMHAL_MSG_TYPE.MHAL_MSG_CLASS_META_ATTRIBUTS)
                    return false;

                // Is is REAL META Data Message
                if ((int)MetaDataMessage.GetMessageClass() != ((int)(eMessageClassMetaType.META_TYPE_DHSP)))
                    return false;

                // The cast assumes a DHSP-class meta message carries an XDHSP_MessengerVIPEvent;
                // any other type throws InvalidCastException, which the catch turns into false.
                XDHSP_MessengerVIPEvent DHSPMessage = (XDHSP_MessengerVIPEvent)MetaDataMessage.GetMessage();

                // Sanity - User message payload equal or bigger than MHAL_KEYUSED
                MHAL_KEYUSED userData = new MHAL_KEYUSED();
                // Longer key data is accepted, and DeSerialize is told to use only
                // Marshal.SizeOf(userData) bytes. For example, with a 40-byte struct, 48 bytes of
                // KeyData pass this check and the last 8 are not used.
                if (DHSPMessage.KeyData == null || DHSPMessage.KeyData.Length < Marshal.SizeOf(userData))
                    return false;

                // Convert User messages to message (Little Endian)
                KeyUsedMsg = new CM_DHSP();

                // userData is boxed into sourceResult so DeSerialize can return the filled struct
                // through the ref object; it is unboxed again after the call.
                object sourceResult = userData;
                // DeSerialize takes the buffer by ref, so it receives a copy of KeyData instead of
                // the event's own array.
                byte[] userMsgBuffer = new byte[DHSPMessage.KeyData.Length];
                DHSPMessage.KeyData.CopyTo(userMsgBuffer, 0);
                DeSerialize(ref userMsgBuffer, Marshal.SizeOf(userData), userData.GetType(), ref sourceResult);

                // Assign Fields
                userData = (MHAL_KEYUSED)sourceResult;

                // The new message is retyped as KEY_USED, while the routing and timing fields
                // below are copied unchanged from this meta message.
                KeyUsedMsg.eMessageType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED;

                KeyUsedMsg.TransactionID = TransactionID;
                KeyUsedMsg.HubID = HubID;
                KeyUsedMsg.DeviceID = DeviceID;
                KeyUsedMsg.DeviceType = DeviceType;
                KeyUsedMsg.eHubClass = eHubClass;
                KeyUsedMsg.MessageTag = MessageTag;
                KeyUsedMsg.dtMsgTimestamp = dtMsgTimestamp; 
                KeyUsedMsg.dtMsgExpiryTimestamp = dtMsgExpiryTimestamp;
                KeyUsedMsg.Priority = Priority;
                KeyUsedMsg.ExternalDeviceID = ExternalDeviceID;
                // The MAC address is copied into a new array so the two messages never share one
                // buffer; a null address stays null on the new message.
                if (HubMACAddress != null)
                {
                    KeyUsedMsg.HubMACAddress = new byte[HubMACAddress.Length];
                    HubMACAddress.CopyTo(KeyUsedMsg.HubMACAddress, 0);
                }

                // KEY_USED
                KeyUsedMsg.KeyUsed_Err = userData.keyErr;
                // Each key field maps one-to-one from the MHAL_KEYUSED record, including its error
                // code, property ID and message sequence.
                KeyUsedMsg.KeyUsed_ID = userData.keyID;
                KeyUsedMsg.KeyUsed_Index = userData.keyIndex;
                KeyUsedMsg.KeyUsed_Level = userData.keyLevel;
                KeyUsedMsg.KeyUsed_Seq = userData.keySeq;
                KeyUsedMsg.KeyUsed_Type = userData.keyType;
                KeyUsedMsg.KeyUsed_lockEvent1 = userData.MHAL_lockEvent1;
                KeyUsedMsg.KeyUsed_newkeyTime = userData.newkeyTime;
                KeyUsedMsg.KeyUsed_usedTime = userData.usedTime;
                KeyUsedMsg.KeyUsed_PropertyID = userData.propertyID;
                KeyUsedMsg.KeyUsed_MsgSeq = userData.MsgSeq;
                

                return true;
            }
            catch (Exception ex)
            {
                // If the failure comes after the new instance was assigned, the caller's
                // KeyUsedMsg already points at that partly filled object.
                return false;
            }

        }

        #endregion // LCI

        #region PUBLIC METHODS
       
        /// <summary>
        /// Packs the given key fields into an MHAL_KEYUSED record inside a new DHSP message and
        /// stores it in DHSPMsg, replacing the message held there; returns false if any step
        /// throws.
        /// </summary>
        public bool CreateKeyUsedMessage(byte keyID, 
                                        ushort keyIndex,
                                        byte keyLevel,
                                        ushort keySeq,
                                        byte keyType,
                                        uint lockEvent1,
                                        uint newKeyTime,
                                        uint UsedTime,
                                        ushort propertyID)
        {
            
            try
            {
                // Create user data
                MHAL_KEYUSED keyMessage = new MHAL_KEYUSED();

                // keyErr is always 0 here, and MsgSeq is never set, so it keeps the struct's
                // default value.
                keyMessage.keyErr = 0;
                keyMessage.keyID = keyID;
                keyMessage.keyIndex = keyIndex;
                keyMessage.keyLevel = keyLevel;
                keyMessage.keySeq = keySeq;
                keyMessage.keyType = keyType;
                keyMessage.MHAL_lockEvent1 = lockEvent1;
                keyMessage.newkeyTime = newKeyTime;
                keyMessage.propertyID = propertyID;
                keyMessage.usedTime = UsedTime;

                // Union
                MHAL_DHSP_MSG_UNION dhspMessageUnion = new MHAL_DHSP_MSG_UNION();
                dhspMessageUnion.keyUsed = keyMessage;

                // Message to hub
                MHAL_DHSP_MSG dhspMessage = new MHAL_DHSP_MSG();
                // The header is left at its defaults; device ID, device type and expiry time are
                // not filled in by this method.
                MHAL_HEADER dhspHdr = new MHAL_HEADER();
                dhspMessage.MHAL_hdr = dhspHdr;
                dhspMessage.MHAL_msg = dhspMessageUnion;

                DHSPMsg.MHAL_msg.msg = dhspMessage;

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }            
        }

        
        #endregion

    }
}
