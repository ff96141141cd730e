/*
 * Builds a 44-byte card image in the card info's CardRawData and reads command-card images back.
 * AssembleCard clears the image and then takes one of two paths. A user card gets its fields
 * copied at positions the caller gives. A command card gets a fixed header, a command code and a
 * reversed site ID or ZAC ID, the site ID written through SetCCSiteID. Both paths then use
 * CalculateParity to force odd parity over the five low bits of each byte from index 6, and
 * command cards also get an end marker and an XOR LRC. DisassembleCard checks those same marks,
 * parity and LRC before decoding, and the assembler keeps no state of its own.
 */
using System;

namespace EPLEXW950CardAssembler
{
    /// <summary>
    /// Card assembler class
    /// </summary>
    public class CEPLEXW950CardAssembler
    {
        /// <summary>
        /// Populate site ID based on the command type
        /// </summary>
        /// <param name="CardInfoVal">Pointer to card info struct</param>
        /// <returns>Successfully populated Site ID?</returns>
        public bool SetCCSiteID(ref CEPLEXW950CardInfo CardInfoVal)
        {
            try
            {
                // Writes the six site ID bytes in reverse order to image bytes 10 to 15, so
                // SiteID[5] lands at 10 and SiteID[0] at 15; the card info is a class, so these
                // writes reach the caller's object.
                CardInfoVal.CardRawData[10] = CardInfoVal.SiteID[5];
                CardInfoVal.CardRawData[11] = CardInfoVal.SiteID[4];
                CardInfoVal.CardRawData[12] = CardInfoVal.SiteID[3];
                CardInfoVal.CardRawData[13] = CardInfoVal.SiteID[2];
                CardInfoVal.CardRawData[14] = CardInfoVal.SiteID[1];
                CardInfoVal.CardRawData[15] = CardInfoVal.SiteID[0];

                return true;
            }
            catch (Exception)
            {
                // Any exception ends here, such as a SiteID shorter than six bytes or an image
                // shorter than 16. Bytes already copied stay written, and AssembleCard ignores
                // this result.
                return false;
            }
        }
    
        /// <summary>
        /// Assemble card
        /// </summary>
        /// <param name="CardInfo">Card information</param>
        public bool AssembleCard(CEPLEXW950CardInfo CardInfo)
        {
            try
            {
                Int32 i;
                byte OnesRetVal;
                Int32 LRCVal;

                // Make sure everything is 0 first
                for (i = 0; i < CardInfo.CardRawData.Length; i++)
                {
                    // Clearing first means any byte no branch writes starts at 0 and then only
                    // gains its parity bit, so nothing from an earlier image in the same array
                    // survives.
                    CardInfo.CardRawData[i] = (byte)0;
                }

                // A category other than USERCARD or CMDCARD leaves the image all zeros, with no
                // parity bits.
                switch (CardInfo.eCardTypeCat)
                {
                    case (eEPLEXW950CardTypeCategory.USERCARD):
                        {
                            // Each field goes in at its position for its length, as given; a
                            // field that doesn't fit the image refuses the card.
                            if (!PlaceField(CardInfo.UserID, CardInfo.UserIDPos, CardInfo.UserIDLength, CardInfo.CardRawData) ||
                                !PlaceField(CardInfo.SiteID, CardInfo.SiteIDPos, CardInfo.SiteIDLength, CardInfo.CardRawData) ||
                                !PlaceField(CardInfo.CardSequence, CardInfo.CardSequencePos, CardInfo.CardSequenceLength, CardInfo.CardRawData))
                                return false;

                            OnesRetVal = 0x00;

                            // Bytes 0 to 5 get no parity bit, so a field placed there keeps its
                            // raw value; a user card also gets no end marker and no LRC.
                            for (i = 6; i < CardInfo.CardRawData.Length; i++)
                            {
                                // When the low four bits hold an even number of ones, bit 4 (0x10)
                                // is set so the five low bits hold an odd count: 0x03 becomes
                                // 0x13, 0x07 stays 0x07, and an untouched 0 becomes 0x10.
                                OnesRetVal = CalculateParity(CardInfo.CardRawData[i]);
                                if (0 == OnesRetVal)
                                    CardInfo.CardRawData[i] |= (byte)0x10;
                            }

                            break;
                        }
                    // Layout: 0x0B and 0x1A at 4 and 5, a four-byte command code at 6 to 9, the
                    // reversed ID from 10, the 0x1F marker at 42 and the LRC at 43; bytes 0 to 3
                    // stay 0.
                    case (eEPLEXW950CardTypeCategory.CMDCARD):
                        {
                            //LRC Fixed offset
                            CardInfo.CardRawData[4] = 0x0B;
                            CardInfo.CardRawData[5] = 0x1A;

                            // Bytes 6 to 9 hold the command's enum value plus one as decimal
                            // digits, one digit per byte: FACTORY_CARD (0) gives 0,0,0,1.
                            // DisassembleCard reads the digits back and subtracts one.
                            switch (CardInfo.eCardTypeCmd)
                            {
                                
                                case(eEPLEXW950CardTypeCommand.FACTORY_CARD):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x01;

                                        break;
                                    }
                                case(eEPLEXW950CardTypeCommand.FACTORY_COMMUNICATION_CARD):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x02;

                                        break;
                                    }
                                case(eEPLEXW950CardTypeCommand.ZAC_CARD):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x03;

                                        // The eight ZAC ID bytes go in reversed, ZACID[7] at 10
                                        // through ZACID[0] at 17; this case does not call
                                        // SetCCSiteID, so no site ID is written.
                                        CardInfo.CardRawData[10] = CardInfo.ZACID[7];
                                        CardInfo.CardRawData[11] = CardInfo.ZACID[6];
                                        CardInfo.CardRawData[12] = CardInfo.ZACID[5];
                                        CardInfo.CardRawData[13] = CardInfo.ZACID[4];
                                        CardInfo.CardRawData[14] = CardInfo.ZACID[3];
                                        CardInfo.CardRawData[15] = CardInfo.ZACID[2];
                                        CardInfo.CardRawData[16] = CardInfo.ZACID[1];
                                        CardInfo.CardRawData[17] = CardInfo.ZACID[0];

                                        break;
                                    }
                                case(eEPLEXW950CardTypeCommand.RESET_TO_FACTORY_CARD):
                                    {
                                        // Every case from here to CANCEL_MANUAL_PASSAGE_MODE
                                        // differs only in its code digits and then writes the site
                                        // ID at 10 to 15.
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x04;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }

                                case(eEPLEXW950CardTypeCommand.COMMUNICATION_CARD):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x05;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }

                                case (eEPLEXW950CardTypeCommand.SITE_EMERGENCY_LOCKDOWN_OVER_OTA):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x06;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }
                                case (eEPLEXW950CardTypeCommand.SITE_EMERGENCY_PASSAGE_OVER_OTA):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x07;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }
                                case (eEPLEXW950CardTypeCommand.SITE_EMERGENCY_CANCEL):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x08;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }
                                case (eEPLEXW950CardTypeCommand.ROOM_LOCKOUT):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x00;
                                        CardInfo.CardRawData[9] = 0x09;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }
                                case (eEPLEXW950CardTypeCommand.ROOM_LOCKOUT_CANCEL):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x01;
                                        // The code counts in decimal, not hex: value 9 plus one is
                                        // 10, so the digits are 0,0,1,0.
                                        CardInfo.CardRawData[9] = 0x00;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }
                                case (eEPLEXW950CardTypeCommand.MANUAL_PASSAGE_MODE):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x01;
                                        CardInfo.CardRawData[9] = 0x01;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }
                                case (eEPLEXW950CardTypeCommand.CANCEL_MANUAL_PASSAGE_MODE):
                                    {
                                        CardInfo.CardRawData[6] = 0x00;
                                        CardInfo.CardRawData[7] = 0x00;
                                        CardInfo.CardRawData[8] = 0x01;
                                        // CANCEL_MANUAL_PASSAGE_MODE (11) gives 0,0,1,2, the
                                        // highest code DisassembleCard accepts.
                                        CardInfo.CardRawData[9] = 0x02;

                                        // Popualte Site ID
                                        SetCCSiteID(ref CardInfo);

                                        break;
                                    }
                                // UNKNOWN and any value outside the enum leave bytes 6 to 9 at 0
                                // apart from parity; DisassembleCard reads that code 0 back as
                                // UNKNOWN.
                                case(eEPLEXW950CardTypeCommand.UNKNOWN):
                                    {
                                        break;
                                    }

                                default:
                                    {
                                        break;
                                    }
                            }

                            OnesRetVal = 0x00;

                            // Parity runs before bytes 42 and 43 are set and before the LRC is
                            // taken, so the LRC covers the parity bits; the parity given here to
                            // bytes 42 and 43 is overwritten right after.
                            for (i = 6; i < CardInfo.CardRawData.Length; i++)
                            {
                                OnesRetVal = CalculateParity(CardInfo.CardRawData[i]);
                                if (0 == OnesRetVal)
                                    CardInfo.CardRawData[i] |= (byte)0x10;
                            }

                            // Last byte
                            CardInfo.CardRawData[42] = (byte)0x1F;

                            // Last byte - LRC
                            LRCVal = 0x00;

                            // The LRC is the XOR of bytes 4 to 42, marker included. For a
                            // FACTORY_CARD, 0x0B^0x1A is 0x11 and bytes 6 to 9 after parity
                            // (0x10,0x10,0x10,0x01) give 0x11, which cancel. The 32 bytes of 0x10
                            // at 10 to 41 also cancel, so 0x1F is stored at 43.
                            for (i = 4; i <= 42; i++)
                            {
                                LRCVal = LRCVal ^ CardInfo.CardRawData[i];
                            }

                            // An XOR of byte values never exceeds 0xFF, so this conversion cannot
                            // throw; byte 43 gets no parity bit.
                            CardInfo.CardRawData[43] = Convert.ToByte(LRCVal);
                            
                            break;
                        }
                    default:
                        {
                            break;
                        }
                        
                }
                // Past the user card's field check, true means only that no exception was thrown.
                // A failed SetCCSiteID inside a case does not change this result.
                return true;
            }
            catch (Exception)
            {
                // An image shorter than 44 bytes, a short ZACID or a null array lands here. The
                // image may already be cleared or partly written when false comes back.
                return false;
            }
        }

        // Copies the first Length bytes of a field into the image at Pos; false when they don't fit
        private bool PlaceField(byte[] Field, UInt32 Pos, UInt32 Length, byte[] CardRawData)
        {
            // A field may end on the last byte: Pos 35 with Length 9 on a 44-byte image passes and
            // fills 35 to 43. A Length of 0 copies nothing and succeeds whenever Pos is at most
            // the image length.
            if (Length > Field.Length || Pos + Length > CardRawData.Length)
                return false;

            // Where ranges overlap, a field placed later in AssembleCard's order overwrites an
            // earlier one. Bytes are copied as given, and parity is added only afterwards.
            Array.Copy(Field, 0, CardRawData, Pos, Length);
            return true;
        }

        // Function to calculate parity
        private byte CalculateParity(byte OriginalData)
        {
            Int32 i;
            Int32 OnesCount = 0;
            Int32 RetVal;
            byte LocalData = OriginalData;

            // Only the low four bits are counted, and bit 4 and the higher bits are ignored: 0x1B
            // (low bits 1011) returns 1 and 0x0C returns 0.
            for (i = 0; i < 4; i++)
            {
                RetVal = LocalData & (byte)1;
                if (RetVal != 0)
                    OnesCount++;
                LocalData = (byte)(LocalData >> 1);
            }

            return (byte)(OnesCount % 2);
        }

        /// <summary>
        /// Disassemble card
        /// </summary>
        /// <param name="CardInfo">Card Info struct</param>
        /// <returns>False when the image isn't a command card as AssembleCard writes one</returns>
        public bool DisassembleCard(ref CEPLEXW950CardInfo CardInfo)
        {
            // Reads a command card back: the fixed bytes, parity, end marker and LRC must hold,
            // bytes 6-9 give the command code and 10 onward the reversed site ID or ZAC ID.
            try
            {
                Int32 i;
                Int32 LRCVal = 0x00;
                Int32 Code = 0;
                // Raw refers to the same array as CardInfo.CardRawData, and nothing in this method
                // writes to it.
                byte[] Raw = CardInfo.CardRawData;

                // Checked first so the fixed-index reads below stay in range; a user card image
                // fails here unless its fields happen to put these values at 4, 5 and 42.
                if (Raw.Length != 44 || Raw[4] != 0x0B || Raw[5] != 0x1A || Raw[42] != 0x1F)
                    return false;

                for (i = 4; i <= 42; i++)
                    LRCVal = LRCVal ^ Raw[i];
                // Uses the same XOR range as AssembleCard, so any single flipped bit in bytes 4 to
                // 43 rejects the image.
                if (LRCVal != Raw[43])
                    return false;

                // Every byte from 6 carries odd parity over its five low bits
                for (i = 6; i < 42; i++)
                {
                    // A byte passes when bit 4 differs from the low-nibble parity, so 0x10 passes
                    // and 0x00 fails. The loop stops before 42 because byte 42 was already checked
                    // as 0x1F and byte 43 holds the LRC.
                    if (CalculateParity(Raw[i]) == ((Raw[i] & 0x10) >> 4))
                        return false;
                }

                // The code is the command's value plus one, one decimal digit a byte; 0 for UNKNOWN
                for (i = 6; i <= 9; i++)
                {
                    // The parity bit is masked off before the digit test, and a nibble from 0xA to
                    // 0xF rejects the card.
                    if ((Raw[i] & 0x0F) > 9)
                        return false;
                    Code = Code * 10 + (Raw[i] & 0x0F);
                }
                // Codes above 12 (CANCEL_MANUAL_PASSAGE_MODE plus one) are refused; digits 0,0,1,0
                // give 10, which maps to ROOM_LOCKOUT_CANCEL (9).
                if (Code > (Int32)eEPLEXW950CardTypeCommand.UNKNOWN)
                    return false;

                CardInfo.eCardTypeCat = eEPLEXW950CardTypeCategory.CMDCARD;
                // The category and command are written before any ID is copied, so a later
                // exception returns false with these two fields already changed.
                CardInfo.eCardTypeCmd = (Code == 0) ? eEPLEXW950CardTypeCommand.UNKNOWN : (eEPLEXW950CardTypeCommand)(Code - 1);

                switch (CardInfo.eCardTypeCmd)
                {
                    case (eEPLEXW950CardTypeCommand.FACTORY_CARD):
                    case (eEPLEXW950CardTypeCommand.FACTORY_COMMUNICATION_CARD):
                    case (eEPLEXW950CardTypeCommand.UNKNOWN):
                        break;
                    case (eEPLEXW950CardTypeCommand.ZAC_CARD):
                        // Reverses AssembleCard's order so Raw[10] goes to ZACID[7]; only the low
                        // four bits of each byte are kept, since bit 4 carries parity.
                        for (i = 0; i < 8; i++)
                            CardInfo.ZACID[7 - i] = (byte)(Raw[10 + i] & 0x0F);
                        break;
                    default:
                        // Every other command, from RESET_TO_FACTORY_CARD on, reads six site ID
                        // bytes from 10 to 15 the same way, and ZACID is left as it was.
                        for (i = 0; i < 6; i++)
                            CardInfo.SiteID[5 - i] = (byte)(Raw[10 + i] & 0x0F);
                        break;
                }

                return true;
            }
            catch (Exception)
            {
                // Reached when SiteID or ZACID is shorter than needed or the image is null; by
                // then the category and command may already be set.
                return false;
            }
        }
    }
}
