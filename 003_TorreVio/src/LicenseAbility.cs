/*
 * Kinds of licensed capacity, numbered 1 to 10 with no zero member, so default(LicenseAbility)
 * matches no named value.
 */
namespace TorreVio
{
    public enum LicenseAbility
    {
        Cameras = 1,
        Clients = 2,
        Lpr = 3,
        Sdk = 4,
        Integrations = 5,
        AudioChannels = 6,
        TextTransatcionSources = 7,
        SimultaneousServerLogins = 8,
        SpeakerChannels = 9,
        Gateways = 10
    };
}
