/*
 * Checks the card assembler against fixed expectations with xUnit facts: the full raw image of a
 * command card, the blank image and field placement of a user card, and reading a command card
 * back. Each test builds a CEPLEXW950CardInfo, calls AssembleCard or DisassembleCard, and compares
 * CardRawData or the decoded fields with literal values. A change to the card layout therefore
 * means updating these arrays and positions.
 */
using System.Linq;
using EPLEXW950CardAssembler;
using Xunit;

public class W950CardAssemblerTests
{
    [Fact]
    public void CommandCardCarriesSentinelsSiteIdParityAndLrc()
    {
        // The command card sets only its category, its command and six site-ID bytes; every other
        // byte of the image comes from the assembler.
        var info = new CEPLEXW950CardInfo
        {
            eCardTypeCat = eEPLEXW950CardTypeCategory.CMDCARD,
            eCardTypeCmd = eEPLEXW950CardTypeCommand.COMMUNICATION_CARD,
            SiteID = new byte[] { 1, 2, 3, 4, 5, 6 }
        };

        Assert.True(new CEPLEXW950CardAssembler().AssembleCard(info));

        // Assert.Equal on arrays also compares their lengths, so this 44-byte literal fixes the
        // size of CardRawData as well as its contents.
        byte[] expected =
        {
            0x00, 0x00, 0x00, 0x00, 0x0B, 0x1A, 0x10, 0x10, 0x10, 0x15, 0x16, 0x15, 0x04, 0x13, 0x02, 0x01,
            0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10,
            0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x10, 0x1F, 0x1C
        };
        Assert.Equal(expected, info.CardRawData);
    }

    [Fact]
    public void UserCardGetsParityFromByteSixOnly()
    {
        var info = new CEPLEXW950CardInfo { eCardTypeCat = eEPLEXW950CardTypeCategory.USERCARD };
        // Byte 0 is dirtied first, so the next assertion shows that the assembler writes zeros
        // over the first six bytes rather than leaving what was there.
        info.CardRawData[0] = 0xFF;

        new CEPLEXW950CardAssembler().AssembleCard(info);

        Assert.All(info.CardRawData.Take(6), b => Assert.Equal(0, b));
        // With no fields set, every byte from index 6 to the end is expected to come out as 0x10.
        Assert.All(info.CardRawData.Skip(6), b => Assert.Equal(0x10, b));
    }

    [Fact]
    public void UserCardPlacesItsFieldsAndRefusesOneThatDoesNotFit()
    {
        // The fields sit back to back: the site ID at 6 for 6 bytes, the user ID at 12 for 9 bytes
        // and the sequence at 21 for 4 bytes, ending before index 25. Past that point the image
        // must keep its 0x10 filler.
        var info = new CEPLEXW950CardInfo
        {
            eCardTypeCat = eEPLEXW950CardTypeCategory.USERCARD,
            SiteID = new byte[] { 1, 2, 3, 4, 5, 6 }, SiteIDPos = 6, SiteIDLength = 6,
            UserID = new byte[] { 9, 8, 7, 6, 5, 4, 3, 2, 1 }, UserIDPos = 12, UserIDLength = 9,
            CardSequence = new byte[] { 0, 0, 0, 7 }, CardSequencePos = 21, CardSequenceLength = 4
        };
        var assembler = new CEPLEXW950CardAssembler();

        Assert.True(assembler.AssembleCard(info));

        Assert.Equal(new byte[] { 0x01, 0x02, 0x13, 0x04, 0x15, 0x16 }, info.CardRawData.Skip(6).Take(6));
        Assert.Equal(new byte[] { 0x19, 0x08, 0x07, 0x16, 0x15, 0x04, 0x13, 0x02, 0x01 }, info.CardRawData.Skip(12).Take(9));
        Assert.Equal(new byte[] { 0x10, 0x10, 0x10, 0x07 }, info.CardRawData.Skip(21).Take(4));
        Assert.All(info.CardRawData.Skip(25), b => Assert.Equal(0x10, b));

        // A sequence at 42 with length 4 would need indices 42 to 45, past the last index 43 of
        // the 44-byte image, so AssembleCard is expected to return false.
        info.CardSequencePos = 42;
        Assert.False(assembler.AssembleCard(info));
    }

    [Fact]
    public void CommandCardReadsBackAndOtherImagesAreRefused()
    {
        var assembler = new CEPLEXW950CardAssembler();
        var card = new CEPLEXW950CardInfo
        {
            eCardTypeCat = eEPLEXW950CardTypeCategory.CMDCARD,
            eCardTypeCmd = eEPLEXW950CardTypeCommand.MANUAL_PASSAGE_MODE,
            SiteID = new byte[] { 1, 2, 3, 4, 5, 6 }
        };
        Assert.True(assembler.AssembleCard(card));

        // read shares card's byte array and starts as UNKNOWN, so DisassembleCard must recover the
        // category, command and site ID from the bytes alone.
        var read = new CEPLEXW950CardInfo { eCardTypeCat = eEPLEXW950CardTypeCategory.UNKNOWN, CardRawData = card.CardRawData };
        Assert.True(assembler.DisassembleCard(ref read));
        Assert.Equal(eEPLEXW950CardTypeCategory.CMDCARD, read.eCardTypeCat);
        Assert.Equal(eEPLEXW950CardTypeCommand.MANUAL_PASSAGE_MODE, read.eCardTypeCmd);
        Assert.Equal(new byte[] { 1, 2, 3, 4, 5, 6 }, read.SiteID);

        // Flipping one bit of byte 20 changes the shared array after read was checked, and
        // DisassembleCard must then reject the card.
        card.CardRawData[20] ^= 0x01;
        Assert.False(assembler.DisassembleCard(ref card));

        // A user card assembled with default fields is expected to be refused by DisassembleCard.
        var user = new CEPLEXW950CardInfo { eCardTypeCat = eEPLEXW950CardTypeCategory.USERCARD };
        assembler.AssembleCard(user);
        Assert.False(assembler.DisassembleCard(ref user));
    }
}
