using System.Linq;
using EPLEXW950CardAssembler;
using Xunit;

public class W950CardAssemblerTests
{
    [Fact]
    public void CommandCardCarriesSentinelsSiteIdParityAndLrc()
    {
        var info = new CEPLEXW950CardInfo
        {
            eCardTypeCat = eEPLEXW950CardTypeCategory.CMDCARD,
            eCardTypeCmd = eEPLEXW950CardTypeCommand.COMMUNICATION_CARD,
            SiteID = new byte[] { 1, 2, 3, 4, 5, 6 }
        };

        Assert.True(new CEPLEXW950CardAssembler().AssembleCard(info));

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
        info.CardRawData[0] = 0xFF;

        new CEPLEXW950CardAssembler().AssembleCard(info);

        Assert.All(info.CardRawData.Take(6), b => Assert.Equal(0, b));
        Assert.All(info.CardRawData.Skip(6), b => Assert.Equal(0x10, b));
    }
}
