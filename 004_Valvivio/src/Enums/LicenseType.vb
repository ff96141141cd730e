Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    ''' <summary>
    ''' Values are implicit, from Basic = 0 to KONELicense at 18 and from ValvivioXML = 19 on,
    ''' so inserting a member renumbers every later one. Resource keys add a License suffix to most member names.
    ''' </summary>
    Public Enum LicenseType
        ''' <summary>
        ''' Basic is value 0, so a LicenseType field or variable that is never assigned reads as
        ''' Basic.
        ''' </summary>
        <LocalizedDescription("BasicLicense", GetType(My.Resources.EnumResource))> Basic
        <LocalizedDescription("EnterpriseLicense", GetType(My.Resources.EnumResource))> Enterprise
        <LocalizedDescription("WebLicense", GetType(My.Resources.EnumResource))> Web
        <LocalizedDescription("VideoLicense", GetType(My.Resources.EnumResource))> Video
        <LocalizedDescription("SDKLicense", GetType(My.Resources.EnumResource))> SDK
        <LocalizedDescription("ActiveDirectoryLicense", GetType(My.Resources.EnumResource))> ActiveDirectory
        <LocalizedDescription("IntrusionLicense", GetType(My.Resources.EnumResource))> Intrusion
        <LocalizedDescription("CardScanningLicense", GetType(My.Resources.EnumResource))> CardScanning
        <LocalizedDescription("FullSQLLicense", GetType(My.Resources.EnumResource))> FullSQL
        ''' <summary>
        ''' AdditionalSingleClient, AdditionalFivePackClient and AdditionalTenPackClient take 9, 10
        ''' and 11. The Enterprise triple follows at 12 to 14 and the ReverseNetwork triple at 15 to
        ''' 17, each in the same single, five, ten order.
        ''' </summary>
        <LocalizedDescription("AdditionalSingleClientLicense", GetType(My.Resources.EnumResource))> AdditionalSingleClient
        <LocalizedDescription("AdditionalFivePackClientLicense", GetType(My.Resources.EnumResource))> AdditionalFivePackClient
        <LocalizedDescription("AdditionalTenPackClientLicense", GetType(My.Resources.EnumResource))> AdditionalTenPackClient
        <LocalizedDescription("EnterpriseSingleClientLicense", GetType(My.Resources.EnumResource))> EnterpriseSingleClient
        <LocalizedDescription("EnterpriseFivePackClientLicense", GetType(My.Resources.EnumResource))> EnterpriseFivePackClient
        <LocalizedDescription("EnterpriseTenPackClientLicense", GetType(My.Resources.EnumResource))> EnterpriseTenPackClient
        ''' <summary>
        ''' Member names say ReverseNetwork, but the resource keys say Reverse...ClientLicense, so a
        ''' search by one name misses the other.
        ''' </summary>
        <LocalizedDescription("ReverseSingleClientLicense", GetType(My.Resources.EnumResource))> ReverseNetworkSingle
        <LocalizedDescription("ReverseFivePackClientLicense", GetType(My.Resources.EnumResource))> ReverseNetworkFivePack
        <LocalizedDescription("ReverseTenPackClientLicense", GetType(My.Resources.EnumResource))> ReverseNetworkTenPack
        ''' <summary>
        ''' LocalizedDescriptionAttribute is the same attribute as the short form used on the other
        ''' members. Here the key equals the member name, since that name already ends in License.
        ''' </summary>
        <LocalizedDescriptionAttribute("KONELicense", GetType(My.Resources.EnumResource))> KONELicense
        ''' <summary>
        ''' The name IsLicensedFor("Scanning") maps to CardScanning, as a second name of its value.
        ''' </summary>
        <LocalizedDescription("CardScanningLicense", GetType(My.Resources.EnumResource))> Scanning = CardScanning
        ''' <summary>
        ''' The explicit 19 is required. Without it the value would follow Scanning = 7 and become
        ''' 8, colliding with FullSQL; with it, numbering resumes just after KONELicense at 18.
        ''' </summary>
        <LocalizedDescription("ValvivioXMLLicense", GetType(My.Resources.EnumResource))> ValvivioXML = 19
        <LocalizedDescription("IMLogixAPILicense", GetType(My.Resources.EnumResource))> IMLogixAPI
        <LocalizedDescription("MDBReplicationLicense", GetType(My.Resources.EnumResource))> MDBReplication
        ''' <summary>
        ''' ReverseNetwork is 22 and has its own key, ReverseNetworkLicense, separate from the pack
        ''' members at 15 to 17.
        ''' </summary>
        <LocalizedDescription("ReverseNetworkLicense", GetType(My.Resources.EnumResource))> ReverseNetwork
        <LocalizedDescription("PCSCLicense", GetType(My.Resources.EnumResource))> PCSC
        <LocalizedDescription("OSDPLicense", GetType(My.Resources.EnumResource))> OSDP
        <LocalizedDescription("LocksetLicense", GetType(My.Resources.EnumResource))> Lockset
        <LocalizedDescription("ElevatorLicense", GetType(My.Resources.EnumResource))> Elevator
        <LocalizedDescription("VLoopLicense", GetType(My.Resources.EnumResource))> VLoop
        <LocalizedDescription("SharedIdentityLicense", GetType(My.Resources.EnumResource))> SharedIdentity
        <LocalizedDescription("CustomLogoLicense", GetType(My.Resources.EnumResource))> CustomLogo
        ''' <summary>
        ''' BaseClassLibrary is 30, the highest value. Members added after it leave every earlier
        ''' value unchanged.
        ''' </summary>
        <LocalizedDescription("BaseClassLibraryLicense", GetType(My.Resources.EnumResource))> BaseClassLibrary
    End Enum
End Namespace
