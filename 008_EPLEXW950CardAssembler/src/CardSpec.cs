using System;

namespace EPLEXW950CardAssembler
{
    public enum eEPLEXW950CardTypeCategory
    {
        USERCARD = 0x00,

        CMDCARD = 0x01,

        UNKNOWN = 99
    }

    public enum eEPLEXW950CardTypeCommand
    {
        FACTORY_CARD = 0x00,

        FACTORY_COMMUNICATION_CARD = 0x01,

        ZAC_CARD = 0x02,

        RESET_TO_FACTORY_CARD = 0x03,

        COMMUNICATION_CARD = 0x04,

        SITE_EMERGENCY_LOCKDOWN_OVER_OTA = 0x05,

        SITE_EMERGENCY_PASSAGE_OVER_OTA = 0x06,

        SITE_EMERGENCY_CANCEL = 0x07,

        ROOM_LOCKOUT = 0x08,

        ROOM_LOCKOUT_CANCEL = 0x09,

        MANUAL_PASSAGE_MODE = 0x0A,

        CANCEL_MANUAL_PASSAGE_MODE = 0x0B,

        UNKNOWN = 0x0C
    }

    /// <summary>
    /// User card kinds. The assembler reads none of them, so only the default stands.
    /// </summary>
    public enum eEPLEXW950CardTypeUser
    {
        UNKNOWN = 0x00
    }
    /// <summary>
    /// Holds the input fields and the 44-byte output image. A user card takes UserID, SiteID and
    /// CardSequence at their Pos for their Length; a command card takes the command type, SiteID
    /// or ZACID.
    /// </summary>
    public class CEPLEXW950CardInfo
    {
        public eEPLEXW950CardTypeCategory eCardTypeCat;
        public eEPLEXW950CardTypeUser eCardTypeUser;
        public eEPLEXW950CardTypeCommand eCardTypeCmd;

        /// <summary>
        /// SiteID needs at least six bytes and ZACID at least eight. They are copied into the image
        /// in reverse order, so index 0 lands last.
        /// </summary>
        public byte[] SiteID = new byte[6];
        public byte[] CardSequence = new byte[4];
        public byte[] UserID = new byte[9];
        public byte[] ZACID = new byte[8];

        public UInt32 SiteIDLength = 0;
        public UInt32 CardSequenceLength = 0;
        public UInt32 UserIDLength = 0;

        public UInt32 SiteIDPos = 0;
        public UInt32 CardSequencePos = 0;
        public UInt32 UserIDPos = 0;

        /// <summary>
        /// Layout for command cards: bytes 0-3 are zero, 4-5 are fixed, 6-9 hold the command code,
        /// 10 onward hold the ID, 42 is the end marker and 43 is the checksum.
        /// </summary>
        public byte[] CardRawData = new byte[44];
    }
}
