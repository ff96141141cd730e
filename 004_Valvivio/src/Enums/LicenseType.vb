Imports Valvivio.Enums.EnumExtensions

Namespace Enums
    ''' <summary>
    ''' Values are implicit, from Basic = 0 to the last member at 18, so inserting a member
    ''' renumbers every later one. Resource keys add a License suffix to most member names.
    ''' </summary>
    Public Enum LicenseType
        <LocalizedDescription("BasicLicense", GetType(My.Resources.EnumResource))> Basic
        <LocalizedDescription("EnterpriseLicense", GetType(My.Resources.EnumResource))> Enterprise
        <LocalizedDescription("WebLicense", GetType(My.Resources.EnumResource))> Web
        <LocalizedDescription("VideoLicense", GetType(My.Resources.EnumResource))> Video
        <LocalizedDescription("SDKLicense", GetType(My.Resources.EnumResource))> SDK
        <LocalizedDescription("ActiveDirectoryLicense", GetType(My.Resources.EnumResource))> ActiveDirectory
        <LocalizedDescription("IntrusionLicense", GetType(My.Resources.EnumResource))> Intrusion
        <LocalizedDescription("CardScanningLicense", GetType(My.Resources.EnumResource))> CardScanning
        <LocalizedDescription("FullSQLLicense", GetType(My.Resources.EnumResource))> FullSQL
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
        <LocalizedDescriptionAttribute("KONELicense", GetType(My.Resources.EnumResource))> KONELicense
    End Enum
End Namespace
