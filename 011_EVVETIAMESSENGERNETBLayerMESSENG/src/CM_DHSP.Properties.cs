/*
 * Exposes typed accessors over the fields of the DHSPMsg message held by this partial class, and
 * most of them check DHSPMsg.MHAL_msgType first, so a field is only touched when the message class
 * owns the union branch that holds it. Commission and status fields live under MHAL_msg.bulk,
 * while firmware, interrogate, key and endpoint-ack fields live under MHAL_msg.msg. IP addresses
 * are stored as 32-bit integers with the first octet in the high byte and are converted to and
 * from IPAddress here. On a class mismatch, getters return a fallback value and setters discard
 * the write, so callers must set MHAL_msgType before filling fields. The LockFwPackage and wFWType
 * getters and both KeyLen accessors skip the type check.
 */
using System;
using System.Net;

namespace EVVETIA.MESSENGERNET.BLayer.MESSENGERNETTools
{
    public partial class CM_DHSP : CBaseWorkingClass, ICloneable
    {
        #region Properties

        /// <summary>
        /// Hub address in the commission data, held as a UInt32 with the first octet in bits 24 to
        /// 31.
        /// </summary>
        public IPAddress CommissionHubIP
        {
            // Unpacks the integer from the high byte down, e.g. hubIP 0xC0A80101 gives bytes C0,
            // A8, 01, 01, which is 192.168.1.1.
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB) {
                    return new IPAddress(new Byte[] { (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP >> 24), 
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP >> 16),
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP >> 8),
                                                        (Byte)DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP});
                }
                else
                    return new IPAddress(0);
            }
            // Writes are dropped without error when the message is not a commission-hub message,
            // so assigning before MHAL_msgType is set has no effect.
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    // Only the first four bytes are read, so the value must not be null and must
                    // hold at least four bytes, such as an IPv4 address.
                    Byte[] bytes = value.GetAddressBytes();
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP = (UInt32)bytes[0] << 24;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP |= (UInt32)bytes[1] << 16;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP |= (UInt32)bytes[2] << 8;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubIP |= (UInt32)bytes[3];
                }
                else
                    return;
            }
        }

        /// <summary>
        /// Registered hub address, packed and unpacked exactly like CommissionHubIP but in the
        /// registeredHubIP field.
        /// </summary>
        public IPAddress CommissionRegisteredHubIP
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    return new IPAddress(new Byte[] { (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP >> 24), 
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP >> 16),
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP >> 8),
                                                        (Byte)DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP});
                }
                else
                    return new IPAddress(0);
            }
            // Setter keeps the same rule: the address must have at least four bytes, and writes
            // are ignored outside commission-hub messages.
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    Byte[] bytes = value.GetAddressBytes();
                    // The first octet goes into the top byte with a plain assignment so that no
                    // bits from the old value remain.
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP = (UInt32)bytes[0] << 24;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP |= (UInt32)bytes[1] << 16;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP |= (UInt32)bytes[2] << 8;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.registeredHubIP |= (UInt32)bytes[3];
                }
                else
                    return;
            }
        }


        /// <summary>
        /// Gateway address in the commission data, using the same big-endian packing of four octets
        /// into GatewayIP.
        /// </summary>
        public IPAddress CommissionGatewayIP
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    return new IPAddress(new Byte[] { (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP >> 24), 
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP >> 16),
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP >> 8),
                                                        (Byte)DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP});
                }
                else
                    return new IPAddress(0);
            }
            // Ignored unless the message class is commission-hub.
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    Byte[] bytes = value.GetAddressBytes();
                    // The first assignment overwrites GatewayIP completely, and the three
                    // following ORs fill in the lower octets.
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP = (UInt32)bytes[0] << 24;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP |= (UInt32)bytes[1] << 16;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP |= (UInt32)bytes[2] << 8;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.GatewayIP |= (UInt32)bytes[3];
                }
                else
                    return;
            }
        }

        /// <summary>
        /// DNS server address in the commission data, stored in dnsIP with the same octet order as
        /// the other commission addresses.
        /// </summary>
        public IPAddress CommissionDNSIP
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    return new IPAddress(new Byte[] { (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP >> 24), 
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP >> 16),
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP >> 8),
                                                        (Byte)DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP});
                }
                else
                    return new IPAddress(0);
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    // value must not be null and must expose at least four address bytes; only
                    // bytes 0 to 3 are used.
                    Byte[] bytes = value.GetAddressBytes();
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP = (UInt32)bytes[0] << 24;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP |= (UInt32)bytes[1] << 16;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP |= (UInt32)bytes[2] << 8;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.dnsIP |= (UInt32)bytes[3];
                }
                else
                    return;
            }
        }

        /// <summary>
        /// Hub port copied straight from the commission data with no conversion, so the full UInt32
        /// range passes through unchecked.
        /// </summary>
        public UInt32 CommissionHubPort
        {
            get
            {
                // Returns 0 for other message classes, which callers cannot tell apart from a
                // stored port of 0.
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubPort;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubPort = value;
                else
                    return;
            }
        }

		/// <summary>
		/// Host port in the commission data, behaving the same way as CommissionHubPort.
		/// </summary>
		public UInt32 CommissionHostPort
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostPort;
                else
                    return 0;
            }
			// The value is stored only on commission-hub messages and is ignored otherwise.
			set {
				if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
					DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hostPort = value;
				else
					return;
			}
        }


        /// <summary>
        /// Subnet mask, packed like the commission addresses, e.g. netMask 0xFFFFFF00 unpacks to
        /// 255.255.255.0.
        /// </summary>
        public IPAddress CommissionNetMask
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    return new IPAddress(new Byte[] { (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask >> 24), 
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask >> 16),
                                                        (Byte)(DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask >> 8),
                                                        (Byte)DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask});
                }
                else
                    return new IPAddress(0);
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                {
                    Byte[] bytes = value.GetAddressBytes();
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask = (UInt32)bytes[0] << 24;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask |= (UInt32)bytes[1] << 16;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask |= (UInt32)bytes[2] << 8;
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.netMask |= (UInt32)bytes[3];
                }
                else
                    return;
            }
        }

        /// <summary>
        /// Hub identifier in the commission data; returns 0 on a class mismatch and ignores writes
        /// in that case.
        /// </summary>
        public UInt16 CommissionHubID
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubID;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.hubID = value;
                else
                    return;
            }
        }

        /// <summary>
        /// The getter reads the firmware branch without checking MHAL_msgType, so on other message
        /// classes it interprets whatever byte shares that union position.
        /// </summary>
        public eFIRMWARE_UPDATE_LOCK_PACKAGE_TYPE LockFwPackage
        {
            get
            {
                int value = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.lockFwPackage;
                // 0xFF is mapped to None; Enum.ToObject accepts any other byte, including values
                // with no named member, without throwing.
                if (value == 0xFF)
                    return eFIRMWARE_UPDATE_LOCK_PACKAGE_TYPE.None;
                else
                return (eFIRMWARE_UPDATE_LOCK_PACKAGE_TYPE)Enum.ToObject(typeof(eFIRMWARE_UPDATE_LOCK_PACKAGE_TYPE), value);
            }
            // Only firmware messages accept the write, and the enum is truncated to a byte to fit
            // lockFwPackage.
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.lockFwPackage = (byte)value;
            }
        }

        /// <summary>
        /// CRC value held in the firmware-update header; returns 0 outside firmware messages.
        /// </summary>
        public UInt32 FirmwareCRCValue
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.crc32;
                else
                    return 0;    
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.crc32 = value;
                else
                    return;
            }
        }

        /// <summary>
        /// Total firmware data length from the firmware-update header; returns 0 and ignores writes
        /// on other message classes.
        /// </summary>
        public UInt32 FirmwareDataLength
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
                  return DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.totalLen;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
                  DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.totalLen = value;
                else
                    return;
            }
        }

        /// <summary>
        /// Stores hub firmware major and minor bytes into the version block, and only on firmware
        /// messages.
        /// </summary>
        public void SetHUBFirmwareVersion(Byte bMajor, Byte bMinor)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.hubVersionMajor = bMajor;
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.hubVersionMinor = bMinor;
            }
        }

        /// <summary>
        /// The ref arguments are left exactly as the caller passed them when the message is not a
        /// firmware message, so callers should initialise them to a known value.
        /// </summary>
        public void GetHUBFirmwareVersion(ref Byte bMajor, ref Byte bMinor)
        {
            if(DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                bMajor = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.hubVersionMajor;
                bMinor = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.hubVersionMinor;
            }
        }

        /// <summary>
        /// Lock firmware version is kept as four separate bytes for day, month, year and revision,
        /// written in that order.
        /// </summary>
        public void SetLOCKFirmwareVersion(Byte bDay, Byte bMonth, Byte bYear, Byte bRev)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerDD = bDay;
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerMM = bMonth;
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerYY = bYear;
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerREV = bRev;
            }
        }

        /// <summary>
        /// Returns nothing on a class mismatch: all four ref arguments keep the values the caller
        /// passed in.
        /// </summary>
        public void GetLOCKFirmwareVersion(ref Byte bDay, ref Byte bMonth, ref Byte bYear, ref Byte bRev)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                bDay = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerDD;
                bMonth = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerMM;
                bYear = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerYY;
                bRev = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.lockFWVerREV;

            }
        }

        /// <summary>
        /// RF firmware version stored as two bytes, X and Y, only for firmware messages.
        /// </summary>
        public void SetRFFirmwareVersion(Byte bX, Byte bY)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.RFFWVerX = bX;
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.RFFWVerY = bY;
            }
        }

        /// <summary>
        /// Leaves bX and bY untouched unless the message is a firmware message.
        /// </summary>
        public void GetRFFirmwareVersion(ref Byte bX, ref Byte bY)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                bX = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.RFFWVerX;
                bY = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.RFFWVerY;
            }
        }

        /// <summary>
        /// Reads the three-part Zigbee version into the ref arguments, and only on firmware
        /// messages.
        /// </summary>
        public void GetZigbeeFirmwareVersion(ref Byte bX, ref Byte bY, ref Byte bZ)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                bX = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.zbFWVerX ;
                bY = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.zbFWVerY;
                bZ = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.zbFWVerZ;
            }
        }

        /// <summary>
        /// Counterpart to GetZigbeeFirmwareVersion; it writes the same three fields and ignores
        /// other message classes.
        /// </summary>
        public void SetZigbeeFirmwareVersion(Byte bX, Byte bY, Byte bZ)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.zbFWVerX = bX;
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.zbFWVerY = bY;
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.zbFWVerZ = bZ;
            }
        }

        /// <summary>
        /// Sets the beginUpdate byte in the firmware version block; the byte is stored as given
        /// with no range check.
        /// </summary>
        public void SetFWBeginUpdate(Byte bFWUpdate)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE)
            {
                DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.version.beginUpdate = bFWUpdate;
            }
        }

        /// <summary>
        /// On endpoint-ack messages the byte goes into MHAL_msg.msg.MHAL_msg.FWType, a different
        /// field from fwupdate.FWType used by wFWType.
        /// </summary>
        public void SetEndPointACKResponseType(Byte bFWUpdate)
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_ENDPOINT_ACK)
            {
                DHSPMsg.MHAL_msg.msg.MHAL_msg.FWType = bFWUpdate;
            }
        }

        /// <summary>
        /// Returns 0 for any message class other than endpoint-ack.
        /// </summary>
        public Byte GetEndPointACKResponseType()
        {
            if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_ENDPOINT_ACK)
            {
                return DHSPMsg.MHAL_msg.msg.MHAL_msg.FWType;
            }
            else
                return 0;
        }

        /// <summary>
        /// Property number in the commission data; returns 0 on other message classes.
        /// </summary>
        public UInt16 CommissionPropertyNumber
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.propertyNumber;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.propertyNumber = value;
                else
                    return;
            }
        }

        /// <summary>
        /// Raw MHAL flag byte from the commission data, passed through without interpreting
        /// individual bits.
        /// </summary>
        public Byte CommissionMHALFlags
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.MHAL_flags;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.MHAL_flags = value;
                else
                    return;
            }
        }

        /// <summary>
        /// Zigbee channel mask passed through as a raw 32-bit value for commission-hub messages
        /// only.
        /// </summary>
        public UInt32 CommissionZigbeeChMask
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.ZigBee_Ch_Mask;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.ZigBee_Ch_Mask = value;
                else
                    return;
            }
        }

        /// <summary>
        /// Event mask in the commission data, passed through as a raw 32-bit value.
        /// </summary>
        public UInt32 CommissionEventMask
        {
            get
            {
                // Unlike the other commission getters, a mismatch returns 0xFFFFFFFF, all bits
                // set, rather than 0.
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.eventMask;
                else
                    return 0xFFFFFFFF;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.eventMask = value;
                else
                    return;
            }
        }

        /// <summary>
        /// Device-status refresh byte in the commission data; returns 0 outside commission-hub
        /// messages.
        /// </summary>
        public Byte CommissionHubDeviceStatusRefreshRate
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.deviceStatusUpdate;
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.commData.deviceStatusUpdate = value;
                else
                    return;
            }
        }

        /// <summary>
        /// The interrogate-request accessors are read-only and each returns 0 unless the message
        /// class is interrogate.
        /// </summary>
        public UInt32 InterrogateRequest_DumpLen
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.interrogateRequest.dumpLen;
                else
                    return 0;
            }
        }

        /// <summary>
        /// 16-bit pointer field of the interrogate request.
        /// </summary>
        public UInt16 InterrogateRequest_Pointer
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.interrogateRequest.pointer;
                else
                    return 0;
            }
        }

        /// <summary>
        /// The three XPKcomb fields are exposed individually, each with the same type check.
        /// </summary>
        public UInt16 InterrogateRequest_XPKcomb1
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.interrogateRequest.XPKcomb1;
                else
                    return 0;
            }
        }

        public UInt16 InterrogateRequest_XPKcomb2
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.interrogateRequest.XPKcomb2;
                else
                    return 0;
            }
        }

        public UInt16 InterrogateRequest_XPKcomb3
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.interrogateRequest.XPKcomb3;
                else
                    return 0;
            }
        }

        /// <summary>
        /// Dump type byte of the interrogate request, returned as a raw byte rather than an enum.
        /// </summary>
        public Byte InterrogateRequest_DumpType
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_INTERROGATE)
                    return DHSPMsg.MHAL_msg.msg.MHAL_msg.interrogateRequest.dumpType;
                else
                    return 0;
            }
        }

        /// <summary>
        /// Like LockFwPackage, the getter reads fwupdate.FWType regardless of MHAL_msgType.
        /// </summary>
        public eFIRMWARE_UPDATE_TYPE wFWType
        {
            get
            {
                int value = DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.FWType;
                // 0xFF maps to MHAL_FW_TYPE_LAST; other bytes are converted with Enum.ToObject, so
                // undefined numbers come back as unnamed enum values.
                if (value == 0xFF)
                    return eFIRMWARE_UPDATE_TYPE.MHAL_FW_TYPE_LAST;
                else
                    return (eFIRMWARE_UPDATE_TYPE)Enum.ToObject(typeof(eFIRMWARE_UPDATE_TYPE), value);
            }
            // Only firmware messages accept the value, which is truncated to a byte.
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE  )
                    DHSPMsg.MHAL_msg.msg.MHAL_msg.fwupdate.FWType = (byte)value;
            }
        }

        /// <summary>
        /// Exposes the 24 separate key bytes of a key-update message as one array.
        /// </summary>
        public Byte[] KeyData
        {
            get
            {
                // Any class other than key-update falls through to the null return, so callers
                // must check for null.
                switch (DHSPMsg.MHAL_msgType)
                {
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE:
                        // Builds a new 24-byte array on every read in field order keyData1 to
                        // keyData24, so changing the returned array does not change the message.
                        return new Byte[]
                        {
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData1, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData2, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData3,
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData4, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData5, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData6,
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData7, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData8, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData9,
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData10, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData11, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData12,
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData13, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData14, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData15,
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData16, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData17, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData18,
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData19, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData20, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData21,
                            DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData22, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData23, DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData24
                           };
                        
                    default:
                        break;
                }
                return null;
            }
            // Does nothing unless the message class is key-update.
            set
            {
                switch(DHSPMsg.MHAL_msgType)
                {
                    case eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_UPDATE:
                        // Copies value[0] to value[23] into keyData1 to keyData24 in order. value
                        // must hold at least 24 bytes, and any extra bytes are ignored. A shorter
                        // array throws partway through, after the earlier fields have already been
                        // written.
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData1 = value[0]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData2 = value[1]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData3 = value[2];
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData4 = value[3]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData5 = value[4]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData6 = value[5];
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData7 = value[6]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData8 = value[7]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData9 = value[8];
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData10 = value[9]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData11 = value[10]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData12 = value[11];
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData13 = value[12]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData14 = value[13]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData15 = value[14];
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData16 = value[15]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData17 = value[16]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData18 = value[17];
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData19 = value[18]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData20 = value[19]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData21 = value[20];
                        DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData22 = value[21]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData23 = value[22]; DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyData24 = value[23];
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// keyLen is read and written with no MHAL_msgType check, so on other message classes it
        /// accesses whatever data overlaps that union position.
        /// </summary>
        public UInt32 KeyLen
        {
            get
            {
                return DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyLen;
            }
            set
            {
                DHSPMsg.MHAL_msg.msg.MHAL_msg.keyData.keyLen = value;
            }
        }

        /// <summary>
        /// Hub timestamp shared by three message classes, each with its own hubDate field,
        /// converted through ConvertToDateTime.
        /// </summary>
        public DateTime dtHubDeviceStatusTimestamp
        {
            get
            {
                // Device status, firmware status and firmware extended status are checked in turn,
                // and any other class returns DateTime.MinValue.
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS)
                    return ConvertToDateTime(DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.hubDate);
                else if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS)
                    return ConvertToDateTime(DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.hubDate);
                else if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS)
                    return ConvertToDateTime(DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.hubDate);
                else
                    return DateTime.MinValue;
            }
            set
            {
                // The value is converted with ConvertDateTimeToMessenger and written to the
                // hubDate field of the matching class only.
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.hubDate = ConvertDateTimeToMessenger(value);
                // These are separate ifs rather than else-ifs, but MHAL_msgType has a single
                // value, so at most one branch runs. Other classes ignore the value.
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_STATUS)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareStatus.hubDate = ConvertDateTimeToMessenger(value);
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_FIRMWARE_XSTATUS)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.firmwareXStatus.hubDate = ConvertDateTimeToMessenger(value);
            }
        }

        /// <summary>
        /// Device count from a device-status message; returns 0 and ignores writes for every other
        /// class.
        /// </summary>
        public UInt16 HubDeviceCT
        {
            get
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS)
                {
                    return DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.numDevices;
                }
                else
                    return 0;
            }
            set
            {
                if (DHSPMsg.MHAL_msgType == eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_STATUS)
                    DHSPMsg.MHAL_msg.bulk.MHAL_msg.devStatus.numDevices = value;
            }
        }
        #endregion Properties

    }
}
