/*
 * Runs a self-test of the message structures and of the byte conversion used to send them, and
 * returns a text report of how far it got. TestAll builds every message structure, fills it with
 * fixed sample values and nests them into the larger message and wrapper structures. It turns each
 * one into bytes through Serialize and reads some back through DeSerialize, DeSerializeMsg and
 * DeSerializeExtendedHeader. Serialize and DeSerialize both copy the data through a short-lived
 * block of unmanaged memory sized by Marshal.SizeOf. TestMarshalling does the same round trip for
 * a lock audit record, once through these helpers and once with the pointer calls written out
 * inline.
 */
using System;
using System.Runtime.InteropServices;

namespace EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools
{
	public partial class CM_DHSP : CBaseWorkingClass, ICloneable
	{
		/// <summary>
		/// Returns a report built in steps: construction, filling with sample values,
		/// serialization, then deserialization. Each step appends one line per structure. The first
		/// exception stops all later steps, and the report then ends with that exception's message.
		/// </summary>
		public string TestAll()
		{
            // strRet holds the construction and initialization lines. strSer holds the
            // serialization and deserialization lines and is appended to strRet only at the end,
            // or in the catch block.
            string strRet="", strSer="";
            byte[] bytArray;
            UInt32 nBuff;
            bool boolSignatureOK;
            eMHAL_MSG_TYPE enumMsgTyipe;
            MHAL_RESP objMHAL_RESP;
            MHAL_HEADER objMHAL_HEADER;
            MHAL_AUDITDATA objMHAL_AUDITDATA;
            MHAL_KEYDATA objMHAL_KEYDATA;
            MHAL_KEYUSED objMHAL_KEYUSED;
            MHAL_DEVICE_INFO objMHAL_DEVICE_INFO;
            MHAL_DEVICE_STATUS objMHAL_DEVICE_STATUS;
            MHAL_DATE_TIME_EVENT objMHAL_DATE_TIME_EVENT;
            MHAL_HUB_START objMHAL_HUB_START;
            MHAL_HUB_COMMISSION objMHAL_HUB_COMMISSION;
            MHAL_FWUPDATE objMHAL_FWUPDATE;
            MHAL_FIRMWARE_STATUS objMHAL_FIRMWARE_STATUS;
            MHAL_HUBSTATS_STATUS objMHAL_HUBSTATS_STATUS;
            MHAL_DHSP_MSG_UNION objMHAL_DHSP_MSG_UNION;
            MHAL_DHSP_BULK_MSG_UNION objMHAL_DHSP_BULK_MSG_UNION;
            MHAL_DHSP_MSG objMHAL_DHSP_MSG;
            MHAL_DHSP_BULK objMHAL_DHSP_BULK;
            MHAL_DHSP_MSGTYPE_UNION objMHAL_DHSP_MSGTYPE_UNION;
            MHAL_DHSP objMHAL_DHSP;
            int nrecs, nrec;


            byte[] bytMessageSerialized, bytAuditsSerialized;
            MHAL_DHSP_FIRMWARE objMHAL_DHSP_FIRMWARE;
            byte[] bytFirmwareSerialized;
            MHAL_DHSP_BULK_DEVICES objMHAL_DHSP_BULK_DEVICES;
            byte[] bytDeviceStatusSerialized;
            MHAL_DHSP_BULK_HUB_COMMISSION objMHAL_DHSP_BULK_HUB_COMMISSION;
            byte[] bytHubCommissionSerialized,bytMainMessageSerialized;
            MHAL_DHSP_SER objMHAL_DHSP_SER;
            byte[] bytSerializedMessage;
            MHAL_DHSP_EXT_HEADER objMHAL_DHSP_EXT_HEADER;
            int GuestTransNumber;
            string strNum;
            byte[] bytSerializedmessageExtendedHeader;

            MHAL_DHSP_BULK_SER_DEVICES objMHAL_DHSP_BULK_SER_DEVICES;
            MHAL_DHSP_SER_FIRMWARE objMHAL_DHSP_SER_FIRMWARE;
            MHAL_DHSP_SER_FIRMWARE_STATUS objMHAL_DHSP_SER_FIRMWARE_STATUS;
            MHAL_DHSP_BULK_SER_AUDITS objMHAL_DHSP_BULK_SER_AUDITS;
            MHAL_DHSP_BULK_SER_HUB_COMMISSION objMHAL_DHSP_BULK_SER_HUB_COMMISSION;
            byte[] bytMessageDeviceStatusSetByteArray;
            byte[] bytMessageFirmwareStatusSerialized;
            byte[] bytMessageFirmwareSerialized;
            byte[] bytMessageAuditsSerialized;
            byte[] bytMessageHubCommissionSerialized;
            MHAL_DHSP objMHAL_DHSP_TEST;
            eCM_DHSP_ErrorCodes enumRet;
            MHAL_DHSP_EXT_HEADER objMHAL_DHSP_EXT_HEADERT;
            eCM_DHSP_ErrorCodes enumRetDeSerEXT;
            MHAL_DHSP_BULK_AUDITS objMHAL_DHSP_BULK_AUDITS_TEST;
            object ABuffer;
            
            
            // Every step shares this one try block, so a failure in any structure skips every
            // structure after it.
            try
			{
				///First we CHECK that ALL structures either can be constructed as objects with new fuction
				///and that they can be initialized with DEFAULT values.

				
				////BASIC CONVERSION OF REGISTER OPERATION OK
				bytArray = new byte[4];
				// Only byte 1 is set, so the four bytes are {0x00, 0x10, 0x00, 0x00}.
				bytArray[1] = 0x10;
				// The bytes are put together with byte 0 as the lowest: 0x10 << 8 gives nBuff =
				// 4096.
				nBuff = (UInt32)bytArray[3] << 24;
				nBuff |= (UInt32)bytArray[2] << 16;
				nBuff |= (UInt32)bytArray[1] << 8;
				nBuff |= bytArray[0];
				// With nBuff = 4096, the check 4096 < 16658 holds, so boolSignatureOK is true.
				boolSignatureOK = (nBuff < 16658 ? true : false);
				// Enum.ToObject accepts 4096 even if no member of eMHAL_MSG_TYPE has that value,
				// so this line shows only that the conversion call itself runs.
				enumMsgTyipe = (eMHAL_MSG_TYPE)Enum.ToObject(typeof(eMHAL_MSG_TYPE), nBuff);
				////BASIC CONVERSION OF REGISTER OPERATION OK

				strRet += "*********** TESTING: All structures constructors ...\n\n";

		///All structures and sub structures initialized 
				
				///T-OK
				objMHAL_RESP = new MHAL_RESP();
				// Each structure is created in turn. Reaching this line means the constructor ran
				// without throwing.
				strRet += "MHAL_RESP new OK\n";

				///T-OK
				objMHAL_HEADER = new MHAL_HEADER();
				strRet += "MHAL_HEADER new OK\n";

				///T-OK
				objMHAL_AUDITDATA = new MHAL_AUDITDATA();
				strRet += "MHAL_AUDITDATA new OK\n";

				///T-OK
				objMHAL_KEYDATA = new MHAL_KEYDATA();
				strRet += "MHAL_KEYDATA new OK\n";

				///T-OK
				objMHAL_KEYUSED = new MHAL_KEYUSED();
				strRet += "MHAL_KEYUSED new OK\n";

				///T-OK NOT USED
				objMHAL_DEVICE_INFO = new MHAL_DEVICE_INFO();
				strRet += "MHAL_DEVICE_INFO new OK\n";

				///T-OK
				objMHAL_DEVICE_STATUS = new MHAL_DEVICE_STATUS() ;
				strRet += "MHAL_DEVICE_STATUS new OK\n";

				///T-OK
				objMHAL_DATE_TIME_EVENT= new MHAL_DATE_TIME_EVENT();
				strRet += "MHAL_DATE_TIME_EVENT new OK\n";

				///T-OK
				objMHAL_HUB_START = new MHAL_HUB_START();
				strRet += "MHAL_HUB_START new OK\n";

                ///T-OK
                objMHAL_HUB_COMMISSION = new MHAL_HUB_COMMISSION();
				strRet += "MHAL_HUB_COMMISSION new OK\n";

				///T-OK
				objMHAL_FWUPDATE = new MHAL_FWUPDATE();
                strRet += "MHAL_FWUPDATE new OK\n";

                ///T-OK
                objMHAL_FIRMWARE_STATUS = new MHAL_FIRMWARE_STATUS();
				strRet += "MHAL_FIRMWARE_STATUS OK\n";

                ///T-OK
                objMHAL_HUBSTATS_STATUS= new MHAL_HUBSTATS_STATUS();
				strRet += "MHAL_HUBSTATS_STATUS OK\n";

                ///T-OK
                objMHAL_DHSP_MSG_UNION = new MHAL_DHSP_MSG_UNION();
				strRet += "MHAL_DHSP_MSG_UNION new OK\n";

                ///T-OK
                objMHAL_DHSP_BULK_MSG_UNION = new MHAL_DHSP_BULK_MSG_UNION();
                strRet +=  "MHAL_DHSP_BULK_MSG_UNION new OK\n";

                ///T-OK
                objMHAL_DHSP_MSG = new MHAL_DHSP_MSG();
                strRet +=  "MHAL_DHSP_MSG new OK\n";

                ///T-OK
                objMHAL_DHSP_BULK = new MHAL_DHSP_BULK();
                strRet +=  "MHAL_DHSP_BULK new OK\n";

                ///T-OK
                objMHAL_DHSP_MSGTYPE_UNION = new MHAL_DHSP_MSGTYPE_UNION();
                strRet +=  "MHAL_DHSP_MSGTYPE_UNION new OK\n";

                ///T-OK
                objMHAL_DHSP = new MHAL_DHSP();
                strRet +=  "MHAL_DHSP new OK\n";

				// Reached only if every constructor above ran without an exception.
				strRet += "**** All structures constructor OK\n\n";


		///First we test if we can initialize members of all of them 
				///with default data
				///this part of the code is to initilie with default data all the 
				///structures 
				strRet += "*********** TESTING: All structures initialize with default data ...\n\n";

				///T-OK
				objMHAL_RESP.ack = e_ack.MHAL_ACK;
				// The fields get fixed sample values. Nothing later checks them; they only give
				// the serializer non-default data to copy.
				objMHAL_RESP.errorCode = eMHAL_HANDSHAKE.MHAL_ERROR_DATA;
				objMHAL_RESP.flowCtl = e_flowCtl.MHAL_STOP;
				objMHAL_RESP.transactionID = 9999;
				strRet += "MHAL_RESP Initialize OK\n";

				///T-OK
				objMHAL_HEADER.deviceID = 1;
				objMHAL_HEADER.deviceType = 2;
				objMHAL_HEADER.expiryTime = 3;
				objMHAL_HEADER.hubID = 4;
				objMHAL_HEADER.MHAL_hubClass = 5;
				objMHAL_HEADER.msgTag = 6;
				objMHAL_HEADER.msgTimestamp = 7;
				objMHAL_HEADER.priority = 8;
				objMHAL_HEADER.ExternalDeviceID = 9;
				objMHAL_HEADER.transactionID = 10;
				strRet += "MHAL_HEADER Initialize OK\n";

				///T-OK
				objMHAL_AUDITDATA.records = new MHAL_AUDITREC [18];
                for (nrecs = 0; nrecs < 18; nrecs++)
                {
                    objMHAL_AUDITDATA.records[nrecs].rec = new byte[22];
                    for (nrec = 0; nrec < 22; nrec++)
                    {
                        objMHAL_AUDITDATA.records[nrecs].rec[nrec] = (byte)'A';
                    }
                }

                objMHAL_AUDITDATA.recCount = 18;
				strRet += "MHAL_AUDITDATA Initialize OK\n";

				///T-OK
				objMHAL_KEYDATA.keyLen = 24;
				strRet += "MHAL_KEYDATA Initialize OK\n";

				///T-OK
				objMHAL_KEYUSED.keyErr = 0;
				objMHAL_KEYUSED.keyID = 1;
				objMHAL_KEYUSED.keyIndex = 2;
				objMHAL_KEYUSED.keyLevel = 3;
				objMHAL_KEYUSED.keySeq = 4;
				objMHAL_KEYUSED.keyType = 5;
				objMHAL_KEYUSED.MHAL_lockEvent1 = 6;
				objMHAL_KEYUSED.newkeyTime = 7;
				objMHAL_KEYUSED.propertyID = 8;
				objMHAL_KEYUSED.usedTime = 9;
				strRet += "MHAL_KEYUSED Initialize OK\n";

				///T-OK NOT USED
				objMHAL_DEVICE_INFO.commStatus = 0;
				objMHAL_DEVICE_INFO.deviceID = 1;
				objMHAL_DEVICE_INFO.deviceType = 2;
				objMHAL_DEVICE_INFO.devStatus = 4;
				objMHAL_DEVICE_INFO.lastComm = 5;
				objMHAL_DEVICE_INFO.pendingMsgs = 6;
				strRet += "MHAL_DEVICE_INFO Initialize OK\n";

				///T-OK
				objMHAL_DEVICE_STATUS.deviceInfo =new MHAL_DEVICE_INFO[32];

                for (nrecs = 0; nrecs < 32; nrecs++)
                {
                    objMHAL_DEVICE_STATUS.deviceInfo[nrecs] = objMHAL_DEVICE_INFO;
                }
                
                objMHAL_DEVICE_STATUS.hubDate = 1;
				objMHAL_DEVICE_STATUS.majorVer = 2;
				objMHAL_DEVICE_STATUS.minorVer = 3;
				objMHAL_DEVICE_STATUS.numDevices = 4;
				strRet += "MHAL_DEVICE_STATUS Initialize OK\n";

				///T-OK
				objMHAL_DATE_TIME_EVENT.currentTime = 0;
				objMHAL_DATE_TIME_EVENT.eDateTimeEventFilter = 64;
				strRet += "MHAL_DATE_TIME_EVENT Initialize OK\n";

				///T-OK
				objMHAL_HUB_START.hubIP = 1;
				strRet += "MHAL_HUB_START Initialize OK\n";

				///T-OK
				objMHAL_HUB_COMMISSION.deviceStatusUpdate = 1;
				objMHAL_HUB_COMMISSION.hostIP = 2;
				objMHAL_HUB_COMMISSION.hostPort = 3;
				objMHAL_HUB_COMMISSION.hubID = 4;
				objMHAL_HUB_COMMISSION.hubIP = 5;
				objMHAL_HUB_COMMISSION.hubPort = 6;
				objMHAL_HUB_COMMISSION.MHAL_flags = 7;
				objMHAL_HUB_COMMISSION.netMask = 8;
				objMHAL_HUB_COMMISSION.propertyNumber = 9;
				objMHAL_HUB_COMMISSION.ZigBee_Ch_Mask = 10;
				strRet += "MHAL_HUB_COMMISSION Initialize OK\n";

				///T-OK
				objMHAL_FIRMWARE_STATUS.data = new MHAL_LOCK_VERSION[32];
				objMHAL_FIRMWARE_STATUS.hubDate = 0;
				objMHAL_FIRMWARE_STATUS.majorVer = 1;
				objMHAL_FIRMWARE_STATUS.minorVer = 2;
				objMHAL_FIRMWARE_STATUS.numDevices = 3;
                for (nrecs = 0; nrecs < 32; nrecs++)
                {
                    objMHAL_FIRMWARE_STATUS.data[nrecs].deviceID = 0;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].deviceType = 1;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].lockFWVerYY = 2;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].lockFWVerDD = 3;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].lockFWVerMM = 4;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].lockFWVerREV = 5;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].lockRFFWVerX = 6;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].lockRFFWVerY = 7;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].zbFWVerX = 8;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].zbFWVerY = 9;
                    objMHAL_FIRMWARE_STATUS.data[nrecs].zbFWVerZ = 10;
                }
				strRet += "MHAL_FIRMWARE_STATUS Initialize OK\n";


				///T-OK
				objMHAL_DHSP_MSG_UNION.keyUsed = objMHAL_KEYUSED;

				strRet += "MHAL_DHSP_MSG_UNION Initialize OK\n";


				///T-OK
				objMHAL_DHSP_BULK_MSG_UNION.commData = objMHAL_HUB_COMMISSION;
                objMHAL_DHSP_BULK_MSG_UNION.devStatus = objMHAL_DEVICE_STATUS;
				objMHAL_DHSP_BULK_MSG_UNION.auditData = objMHAL_AUDITDATA;
                strRet +=  "MHAL_DHSP_BULK_MSG_UNION Initialize OK\n";

				///T-OK
                objMHAL_DHSP_MSG.MHAL_hdr = objMHAL_HEADER;
                objMHAL_DHSP_MSG.MHAL_msg = objMHAL_DHSP_MSG_UNION;
                strRet +=  "MHAL_DHSP_MSG Initialize OK\n";

				///T-OK
                objMHAL_DHSP_BULK.MHAL_hdr = objMHAL_HEADER;
                objMHAL_DHSP_BULK.MHAL_msg = objMHAL_DHSP_BULK_MSG_UNION;
                strRet +=  "MHAL_DHSP_BULK Initialize OK\n";

				///T-OK
				objMHAL_DHSP_MSGTYPE_UNION.msg = objMHAL_DHSP_MSG;
				strRet += "MHAL_DHSP_MSGTYPE_UNION Initialize OK\n";

				///T-OK
				objMHAL_DHSP.MHAL_msg = objMHAL_DHSP_MSGTYPE_UNION;
				// The type is set to key update, which matches the key-used payload placed in the
				// inner union.
				objMHAL_DHSP.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE;
				objMHAL_DHSP.MHAL_signature  = 1 ;
				strRet += "MHAL_DHSP Initialize OK\n";


				strRet += "**** All structures initialize with default data OK\n\n";

		//The 2nd step is to to check that we can serialize all these structures
				///and all their combinations
				strRet += "*********** TESTING: All structures initialize with default Serialization ...\n\n";

				////First we do the correctness of all the STRUCTURES. Then we do the COMBINATIONN
				////T-OK
	
				bytArray = Serialize(objMHAL_RESP, Marshal.SizeOf(objMHAL_RESP));
				strSer += "MHAL_RESP Serialized OK Length =" + bytArray.Length.ToString() + "\n";

				///T-OK
				bytArray = Serialize(objMHAL_HEADER, Marshal.SizeOf(objMHAL_HEADER));
				strSer += "MHAL_HEADER Serialized OK Length =" + bytArray.Length.ToString() + "\n";

				///T-OK
                bytArray = Serialize(objMHAL_AUDITDATA, Marshal.SizeOf(objMHAL_AUDITDATA));
                strSer += "MHAL_AUDITDATA Serialized OK Length =" + bytArray.Length.ToString() + "\n";

				///T-OK
				bytArray = Serialize(objMHAL_KEYDATA , Marshal.SizeOf(objMHAL_KEYDATA));
				strSer += "MHAL_KEYDATA Serialized OK Length =" + bytArray.Length.ToString() + "\n";

				///T-OK
                bytArray = Serialize(objMHAL_KEYUSED, Marshal.SizeOf(objMHAL_KEYUSED));
                strSer += "MHAL_KEYUSED Serialized OK Length =" + bytArray.Length.ToString() + "\n";

                ///T-OK
                bytArray = Serialize(objMHAL_DEVICE_INFO, Marshal.SizeOf(objMHAL_DEVICE_INFO));
                strSer += "MHAL_DEVICE_INFO Serialized OK Length =" + bytArray.Length.ToString() + "\n";


				///T-OK
                bytArray = Serialize(objMHAL_DEVICE_STATUS, Marshal.SizeOf(objMHAL_DEVICE_STATUS));
                strSer += "MHAL_DEVICE_STATUS Serialized OK Length =" + bytArray.Length.ToString() + "\n";

                
                ///T-OK
				bytArray = Serialize(objMHAL_DATE_TIME_EVENT, Marshal.SizeOf(objMHAL_DATE_TIME_EVENT));
                strSer += "MHAL_DATE_TIME_EVENT Serialized OK Length =" + bytArray.Length.ToString() + "\n";

                
                ///T-OK
				bytArray = Serialize(objMHAL_HUB_START, Marshal.SizeOf(objMHAL_HUB_START));
				strSer += "MHAL_HUB_START Serialized OK Length =" + bytArray.Length.ToString() + "\n";

                
                ///T-OK
				bytArray = Serialize(objMHAL_HUB_COMMISSION , Marshal.SizeOf(objMHAL_HUB_COMMISSION));
                strSer += "MHAL_HUB_COMMISSION Serialized OK Length =" + bytArray.Length.ToString() + "\n";

				
				///T-OK
                bytArray = Serialize(objMHAL_FWUPDATE, Marshal.SizeOf(objMHAL_FWUPDATE));
                strSer += "MHAL_FWUPDATE Serialized OK Length =" + bytArray.Length.ToString() + "\n";

				
				///T-OK
                bytArray = Serialize(objMHAL_FIRMWARE_STATUS, Marshal.SizeOf(objMHAL_FIRMWARE_STATUS));
                strSer += "MHAL_FIRMWARE_STATUS Serialized OK Length =" + bytArray.Length.ToString() + "\n";


                // For the message union only the marshaled size is reported; the union is
                // serialized as part of the message on the next lines.
                strSer += "Size of MHAL_DHSP_MSG_UNION=" + Marshal.SizeOf(objMHAL_DHSP_MSG_UNION).ToString() + "\n";

				
				///T-OK
                bytMessageSerialized = Serialize(objMHAL_DHSP_MSG, Marshal.SizeOf(objMHAL_DHSP_MSG));
                strSer += "MHAL_DHSP_MSG Serialized OK Length =" + bytMessageSerialized.Length.ToString() + "\n";

                // The audits message reuses the header and audit data already stored in the bulk
                // message, so its bytes match the values set above.
                objMHAL_DHSP_BULK_AUDITS = new MHAL_DHSP_BULK_AUDITS();
				objMHAL_DHSP_BULK_AUDITS.MHAL_hdr = objMHAL_DHSP_BULK.MHAL_hdr;
				objMHAL_DHSP_BULK_AUDITS.auditData  = objMHAL_DHSP_BULK.MHAL_msg.auditData;
				bytAuditsSerialized = Serialize(objMHAL_DHSP_BULK_AUDITS, Marshal.SizeOf(objMHAL_DHSP_BULK_AUDITS));
                strSer += "MHAL_DHSP_BULK AUDITS Serialized OK Length =" + bytAuditsSerialized.Length.ToString() + "\n";

                // The firmware message is built the same way, pairing the bulk header with the
                // firmware update structure. That structure was created but never given sample
                // values.
                objMHAL_DHSP_FIRMWARE = new MHAL_DHSP_FIRMWARE();
                objMHAL_DHSP_FIRMWARE.MHAL_hdr = objMHAL_DHSP_BULK.MHAL_hdr;
                objMHAL_DHSP_FIRMWARE.fwupdate = objMHAL_FWUPDATE;
                bytFirmwareSerialized = Serialize(objMHAL_DHSP_FIRMWARE, Marshal.SizeOf(objMHAL_DHSP_FIRMWARE));
                strSer += "MHAL_DHSP_BULK FIRMWARE Serialized OK Length =" + bytFirmwareSerialized.Length.ToString() + "\n";

                objMHAL_DHSP_BULK_DEVICES = new MHAL_DHSP_BULK_DEVICES();
                objMHAL_DHSP_BULK_DEVICES.MHAL_hdr = objMHAL_DHSP_BULK.MHAL_hdr;
                objMHAL_DHSP_BULK_DEVICES.devStatus = objMHAL_DEVICE_STATUS;
				bytDeviceStatusSerialized = Serialize(objMHAL_DHSP_BULK_DEVICES, Marshal.SizeOf(objMHAL_DHSP_BULK_DEVICES));
                strSer += "MHAL_DHSP_BULK DEVICES Serialized OK Length =" + bytDeviceStatusSerialized.Length.ToString() + "\n";


				 objMHAL_DHSP_BULK_HUB_COMMISSION = new MHAL_DHSP_BULK_HUB_COMMISSION();
				objMHAL_DHSP_BULK_HUB_COMMISSION.MHAL_hdr = objMHAL_DHSP_BULK.MHAL_hdr;
				objMHAL_DHSP_BULK_HUB_COMMISSION.hubCommission = objMHAL_HUB_COMMISSION;
				bytHubCommissionSerialized = Serialize(objMHAL_DHSP_BULK_HUB_COMMISSION, Marshal.SizeOf(objMHAL_DHSP_BULK_HUB_COMMISSION));
                strSer += "MHAL_DHSP_BULK HUB_COMMISSION Serialized OK Length =" + bytHubCommissionSerialized.Length.ToString() + "\n";



				// Serializes the whole nested key-update message: header, message and unions in
				// one block.
				bytMainMessageSerialized = Serialize(objMHAL_DHSP, Marshal.SizeOf(objMHAL_DHSP));
                strSer += "MHAL_DHSP Serialized OK Length =" + bytMainMessageSerialized.Length.ToString() + "\n";

                // The wrapper adds a signature and a message type in front of the message. Its
                // union is a new, empty instance, so the payload bytes keep their default values.
                objMHAL_DHSP_SER  = new MHAL_DHSP_SER();
				objMHAL_DHSP_SER.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE;
				objMHAL_DHSP_SER.MHAL_signature = 0xCABABEEF ;
				objMHAL_DHSP_SER.msg = new MHAL_DHSP_MSG();
				objMHAL_DHSP_SER.msg.MHAL_hdr = objMHAL_HEADER;
				objMHAL_DHSP_SER.msg.MHAL_msg = new MHAL_DHSP_MSG_UNION();

				bytSerializedMessage = Serialize(objMHAL_DHSP_SER, Marshal.SizeOf(objMHAL_DHSP_SER));
				strSer += ">>>>>MHAL_DHSP_SER Serialized OK Length =" + bytSerializedMessage.Length.ToString() + "\n";




				// The extended header gets fixed transaction and key values so it can be
				// serialized and then read back below.
				objMHAL_DHSP_EXT_HEADER = new MHAL_DHSP_EXT_HEADER();
				objMHAL_DHSP_EXT_HEADER.MessengerTransNumber = 1;
				objMHAL_DHSP_EXT_HEADER.TransRecordIndex = 0;
				objMHAL_DHSP_EXT_HEADER.MessageKeyType = 0x02;
				objMHAL_DHSP_EXT_HEADER.MessageKeyFunction = 0x03;
				objMHAL_DHSP_EXT_HEADER.TransRecordQty = 99;
				objMHAL_DHSP_EXT_HEADER.TransType = 1;
				objMHAL_DHSP_EXT_HEADER.GracePeriod = 2;
				GuestTransNumber = 999999;
				objMHAL_DHSP_EXT_HEADER.TransOperationType = eTransOperationType.NO_OPERATION_TYPE;
				objMHAL_DHSP_EXT_HEADER.GuestStaffName = new byte[96];
				// GuestStaffName has 96 bytes, but only the first 92 are set to 'G'; the last 4
				// stay zero.
				for (nrecs = 0; nrecs < 92; nrecs++)
                {
					objMHAL_DHSP_EXT_HEADER.GuestStaffName[nrecs] = (byte)'G';
				}

				// Formats the number as eight lowercase hex digits: 999999 becomes "000f423f".
				strNum = string.Format("{0:x8}",GuestTransNumber);


				bytSerializedmessageExtendedHeader=Serialize(objMHAL_DHSP_EXT_HEADER, Marshal.SizeOf(objMHAL_DHSP_EXT_HEADER));
				strSer += ">>>>>MHAL_DHSP_SER EXTENDED Header Serialized OK Length =" + bytSerializedmessageExtendedHeader.Length.ToString() + "\n";

                // The five wrappers below follow one pattern: the same signature, a message type,
                // the shared header and one payload.
                objMHAL_DHSP_BULK_SER_DEVICES = new MHAL_DHSP_BULK_SER_DEVICES();
                objMHAL_DHSP_SER_FIRMWARE = new MHAL_DHSP_SER_FIRMWARE();
                objMHAL_DHSP_SER_FIRMWARE_STATUS = new MHAL_DHSP_SER_FIRMWARE_STATUS();
                objMHAL_DHSP_BULK_SER_AUDITS = new MHAL_DHSP_BULK_SER_AUDITS();
                objMHAL_DHSP_BULK_SER_HUB_COMMISSION = new MHAL_DHSP_BULK_SER_HUB_COMMISSION();

				objMHAL_DHSP_BULK_SER_DEVICES.MHAL_signature = 0xCABABEEF ;
				objMHAL_DHSP_BULK_SER_DEVICES.msg = new MHAL_DHSP_BULK_DEVICES();
				objMHAL_DHSP_BULK_SER_DEVICES.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS;
				objMHAL_DHSP_BULK_SER_DEVICES.msg.MHAL_hdr = objMHAL_HEADER;
				objMHAL_DHSP_BULK_SER_DEVICES.msg.devStatus = objMHAL_DEVICE_STATUS;

				// This byte array is later passed to DeSerializeMsg, so it must keep the full
				// wrapper layout.
				bytMessageDeviceStatusSetByteArray = Serialize(objMHAL_DHSP_BULK_SER_DEVICES, Marshal.SizeOf(objMHAL_DHSP_BULK_SER_DEVICES));
				strSer += ">>>>>MHAL_DHSP_BULK_SER DEVICES Serialized OK Length =" + bytMessageDeviceStatusSetByteArray.Length.ToString() + "\n";


				objMHAL_DHSP_SER_FIRMWARE_STATUS.MHAL_signature = 0xCABABEEF ;
				objMHAL_DHSP_SER_FIRMWARE_STATUS.msg = new MHAL_DHSP_BULK_FIRMWARE_STATUS();
				objMHAL_DHSP_SER_FIRMWARE_STATUS.MHAL_msgType =	eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS;
				objMHAL_DHSP_SER_FIRMWARE_STATUS.msg.MHAL_hdr = objMHAL_HEADER;
				objMHAL_DHSP_SER_FIRMWARE_STATUS.msg.firmwareStatus = objMHAL_FIRMWARE_STATUS;

				bytMessageFirmwareStatusSerialized = Serialize(objMHAL_DHSP_SER_FIRMWARE_STATUS, Marshal.SizeOf(objMHAL_DHSP_SER_FIRMWARE_STATUS));
				strSer += ">>>>>MHAL_DHSP_SER_FIRMWARE_STATUS Serialized OK Length =" + bytMessageFirmwareStatusSerialized.Length.ToString() + "\n";


				objMHAL_DHSP_SER_FIRMWARE.MHAL_signature = 0xCABABEEF ;
				objMHAL_DHSP_SER_FIRMWARE.msg = new MHAL_DHSP_FIRMWARE();
				objMHAL_DHSP_SER_FIRMWARE.MHAL_msgType =	eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE;
				
				objMHAL_DHSP_SER_FIRMWARE.msg.MHAL_hdr = objMHAL_HEADER;
				objMHAL_DHSP_SER_FIRMWARE.msg.fwupdate = objMHAL_FWUPDATE;
				bytMessageFirmwareSerialized = Serialize(objMHAL_DHSP_SER_FIRMWARE, Marshal.SizeOf(objMHAL_DHSP_SER_FIRMWARE));
				strSer += ">>>>>MHAL_DHSP_BULK_SER FIRMWARE Serialized OK Length =" + bytMessageFirmwareSerialized.Length.ToString() + "\n";


				objMHAL_DHSP_BULK_SER_AUDITS.MHAL_signature = 0xCABABEEF ;
				objMHAL_DHSP_BULK_SER_AUDITS.msg = new MHAL_DHSP_BULK_AUDITS();
				// The audits wrapper and the hub commission wrapper both get the interrogate
				// message type.
				objMHAL_DHSP_BULK_SER_AUDITS.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE;
				objMHAL_DHSP_BULK_SER_AUDITS.msg.MHAL_hdr = objMHAL_HEADER;
				objMHAL_DHSP_BULK_SER_AUDITS.msg.auditData = objMHAL_AUDITDATA;
				bytMessageAuditsSerialized = Serialize(objMHAL_DHSP_BULK_SER_AUDITS, Marshal.SizeOf(objMHAL_DHSP_BULK_SER_AUDITS));
				strSer += ">>>>>MHAL_DHSP_BULK_SER AUDITS Serialized OK Length =" + bytMessageAuditsSerialized.Length.ToString() + "\n";

				objMHAL_DHSP_BULK_SER_HUB_COMMISSION.MHAL_signature = 0xCABABEEF ;
				objMHAL_DHSP_BULK_SER_HUB_COMMISSION.msg = new MHAL_DHSP_BULK_HUB_COMMISSION();
				objMHAL_DHSP_BULK_SER_HUB_COMMISSION.MHAL_msgType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE;
				objMHAL_DHSP_BULK_SER_HUB_COMMISSION.msg.MHAL_hdr = objMHAL_HEADER;
				objMHAL_DHSP_BULK_SER_HUB_COMMISSION.msg.hubCommission = objMHAL_HUB_COMMISSION;
				bytMessageHubCommissionSerialized = Serialize(objMHAL_DHSP_BULK_SER_HUB_COMMISSION, Marshal.SizeOf(objMHAL_DHSP_BULK_SER_HUB_COMMISSION));
				strSer += ">>>>>MHAL_DHSP_BULK_HUB_COMMISSION Serialized OK Length =" + bytMessageHubCommissionSerialized.Length.ToString() + "\n";




                strSer += "**** All structures serialized OK\n\n";


				strSer += "*********** TESTING: MAIN structures deSerialization ...\n\n";

				///Here we check the deserialization functions to deserialized
				///Messages
				objMHAL_DHSP_TEST = new MHAL_DHSP();
				enumRet = DeSerializeMsg(ref bytMessageDeviceStatusSetByteArray, ref objMHAL_DHSP_TEST, false);
				if (enumRet == eCM_DHSP_ErrorCodes.DHSP_VALID)
                {
                    strSer += "MHAL_DHSP_SER Full DESerialized OK\n";
                }
				else
				{
					strSer += "MHAL_DHSP_SER Full DESerialized Error: ";
					strSer += enumRet.ToString();
					strSer += "  \n";				
				}


				// Reads back the extended header serialized above and reports the result code the
				// same way.
				objMHAL_DHSP_EXT_HEADERT = new MHAL_DHSP_EXT_HEADER();
				enumRetDeSerEXT = DeSerializeExtendedHeader(ref bytSerializedmessageExtendedHeader, ref objMHAL_DHSP_EXT_HEADERT);
				if (enumRetDeSerEXT == eCM_DHSP_ErrorCodes.DHSP_VALID)
                {
                    strSer += "MHAL_DHSP_SER_EXT Full DESerialized OK\n";
                }
                else
				{
					strSer += "MHAL_DHSP_SER_EXT Full DESerialized Error: ";
					strSer += enumRetDeSerEXT.ToString();
					strSer += "  \n";				
				}


				// ABuffer starts as a fresh instance, so if DeSerialize fails and leaves it
				// unchanged, the cast below still succeeds and returns that empty instance.
				objMHAL_DHSP_BULK_AUDITS_TEST = new MHAL_DHSP_BULK_AUDITS();
				ABuffer = objMHAL_DHSP_BULK_AUDITS_TEST;
				// The full length of the serialized audits bytes is passed, and the target type is
				// taken from the audits message used to produce them.
				DeSerialize(ref bytAuditsSerialized, bytAuditsSerialized.Length, objMHAL_DHSP_BULK_AUDITS.GetType(), ref ABuffer);
				objMHAL_DHSP_BULK_AUDITS_TEST = (MHAL_DHSP_BULK_AUDITS)ABuffer;


				// DeSerialize returns no status, so this line is added whenever no exception
				// reaches this method.
				strSer += "MHAL_DHSP_BULK_AUDITS DESerialized OK\n";


		

				strSer += "****** MAIN structures deSerialization OK.\n\n";


                strRet += strSer;
            }
            catch (Exception pepe)
            {
				strRet += strSer;
				strRet += pepe.Message;
				return strRet;
			}
			return strRet;
		}


        /// <summary>
        /// Sends one lock audit record through Serialize and DeSerialize, then repeats the round
        /// trip with the unmanaged memory calls written out inline. Nothing is returned or checked;
        /// the results can only be inspected in a debugger.
        /// </summary>
        public void TestMarshalling()
        {
            //This function aims to test that the marshaller is not dependent 
            //The old marshalling method is depndent on:

            //operating system
            //Cpu Endianness (these are solved defining the byet order and the packing alignment in C#)
            //Cpu 64-32
            //compiler 32-64
            //compiler architecture
            //compiler options.

            LockAuditDescriptor LockAudit;
            LockStatusDescriptor LockStatus;
            byte[] AserializedStructBuffer;
            LockAudit = new LockAuditDescriptor();
            // CredentialId gets 7 bytes, and every byte is set to 'C' below.
            LockAudit.CredentialId = new byte[7];
           
            int i;
            int max;
            max = LockAudit.CredentialId.Length;
            for (i= 0; i< max ;i++)
            {
                LockAudit.CredentialId[i] = (byte)'C';
            }

            LockAudit.EventCode = 0x45;
            LockAudit.ReasonCode = 0xAB;
            LockAudit.SeqNb = 99666;
            LockAudit.Timestamp = 0;
            LockAudit.TransactionId = 11123;

            // The length comes from Marshal.SizeOf of the filled instance, which follows its
            // marshaling layout rather than the 7 bytes set above.
            AserializedStructBuffer = Serialize(LockAudit, Marshal.SizeOf(LockAudit));
            object ABuffer;
            LockAuditDescriptor DestObj;
            // The destination gets its own 7-byte CredentialId, so it has the same shape as the
            // source if DeSerialize leaves it unchanged.
            DestObj = new LockAuditDescriptor();
            DestObj.CredentialId = new byte[7];
            ABuffer = DestObj;
            // DeSerialize copies Marshal.SizeOf(DestObj) bytes, which equals the array length when
            // source and destination share one type.
            DeSerialize(ref AserializedStructBuffer, Marshal.SizeOf(DestObj), DestObj.GetType(), ref ABuffer);
            DestObj = (LockAuditDescriptor)ABuffer;


            ///OLD CODE TEST to  handle pointers
            // Allocate some unmanaged memory and store an
            // instance of the structure.
            IntPtr pUnmanagedMemory = Marshal.AllocHGlobal(Marshal.SizeOf(LockAudit));
            // fDeleteOld is false because the block is newly allocated and holds no earlier
            // structure whose contents would need releasing.
            Marshal.StructureToPtr(LockAudit, pUnmanagedMemory, false);

            // Create a byte[] and copy the unmanaged memory
            // to it.
            byte[] data = new byte[Marshal.SizeOf(LockAudit)];
            Marshal.Copy(pUnmanagedMemory, data, 0, Marshal.SizeOf(LockAudit));

            // Create a new instance of the structure and copy the
            // unmanaged memory back to it.
            LockAuditDescriptor anUnmanagedInstance;
            anUnmanagedInstance = new LockAuditDescriptor();
            anUnmanagedInstance.CredentialId = new byte[7];
            IntPtr pUnmanagedMemory2 = Marshal.AllocHGlobal(Marshal.SizeOf(anUnmanagedInstance));
            Marshal.Copy(data, 0, pUnmanagedMemory2, Marshal.SizeOf(anUnmanagedInstance));
            // PtrToStructure builds a new instance from the copied bytes, so the instance created
            // above only supplies the type.
            anUnmanagedInstance = (LockAuditDescriptor)Marshal.PtrToStructure(
                pUnmanagedMemory2,
                anUnmanagedInstance.GetType());

            //END OLD CODE TEST to handle pointers


            LockStatus = new LockStatusDescriptor();
            LockStatus.LockID = 0;
            LockStatus.ConfigTimestamp = 99;

        }



        /// <summary>
        /// True only when the message type is interrogate. Any other type, including key update,
        /// gives false.
        /// </summary>
        bool boolIsAUDITMessage(MHAL_DHSP hdr)
        {
            if (hdr.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE)
                return true;
            else
                return false;
        }

        /// <summary>
        /// True only when the message type is firmware.
        /// </summary>
        bool boolIsFIRMWAREMessage(MHAL_DHSP hdr)
        {
            if (hdr.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE )
                return true;
            else
                return false;
        }
		
        /// <summary>
        /// True only when the message type is device status.
        /// </summary>
        bool IsDeviceStatutsMsg(MHAL_DHSP hdr)
        {
            if (hdr.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS)
                return true;
            else
                return false;
        }


        /// <summary>
        /// Copies structLen bytes of the marshaled structure into a new managed array. The caller
        /// must pass Marshal.SizeOf of the same object, or StructureToPtr and Copy work on a block
        /// of the wrong size. On any exception it logs the exception and returns null.
        /// </summary>
        private byte[] Serialize(Object AStruct, int structLen)
		{
			IntPtr buffer;
			byte[] bytArray,bytRet;

			try
			{
				buffer = Marshal.AllocHGlobal(structLen);
				if (buffer == IntPtr.Zero)
				{
					throw new Exception("Unable to allocate memory to marshal " + AStruct.ToString());
				}
				// fDeleteOld is false because the block is fresh and holds no earlier structure to
				// release.
				Marshal.StructureToPtr(AStruct, buffer, false);
				bytArray = new byte[structLen];
				Marshal.Copy(buffer, bytArray, 0, structLen);
				// The block is freed only after its bytes are in the managed array, so the
				// returned array does not depend on unmanaged memory.
				Marshal.FreeHGlobal(buffer);
				bytRet = bytArray;
			}
			catch (Exception e)
			{
				LogExceptionMsg(e);
				bytRet = null;
			}
			return bytRet;
		}


		/// <summary>
		/// Rebuilds a structure of structType from the first structLen bytes of the array. If the
		/// array is shorter than structLen, Marshal.Copy throws. The exception is logged and
		/// DestObj keeps whatever the caller put in it.
		/// </summary>
		private void DeSerialize(ref byte[] MyByteArray, int structLen, Type structType, ref object DestObj)
		{
			try
			{
				IntPtr i = Marshal.AllocHGlobal(structLen);
				Marshal.Copy(MyByteArray, 0, i, structLen);
				// PtrToStructure creates a new object, so DestObj is replaced by it rather than
				// filled in place.
				DestObj = Marshal.PtrToStructure(i, structType);
				Marshal.FreeHGlobal(i);
			}
			catch (Exception e)
			{
				LogExceptionMsg(e);
			}
		}
	}
}
