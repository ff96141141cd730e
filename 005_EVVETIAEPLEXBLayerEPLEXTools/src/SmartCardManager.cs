/*
 * Enumerations assigning fixed numeric codes to smart card types and one list control.
 */
namespace EVVETIA.EPLEX.BLayer.EPLEXTools
{
    public enum EPlexSmartCardTypes
    {
        iCLASSSmartCard = 11,
        MIFARESmartCard = 12,
        DESFireEnterpriseSmartCard = 13,
    }

    public enum EPlexSmartNetListControls
    {
        /// <summary>
        /// -1 differs from every card type code above.
        /// </summary>
        ClearAllSmartNetCredentialTypes = -1,
    }
}
