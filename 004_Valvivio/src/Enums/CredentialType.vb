' Lists the credential formats, numbered 0 to 15 with no gaps, each with a resource key for its
' display text. The three members after AgencyCard add no new values. They rename MobileBLE,
' AgencyCard and SymelorIntegratedCredential17Byte and reuse those members' resource keys, so both
' names show the same text.
Namespace Enums
	Public Enum CredentialType
        ''' <summary>
        ''' Valvivio is 0, which is also the default value of any CredentialType field that has not
        ''' been assigned.
        ''' </summary>
        <LocalizedDescription("Valvivio", GetType(My.Resources.EnumResource))>
        Valvivio = 0
        <LocalizedDescription("Corporate1000", GetType(My.Resources.EnumResource))>
        Corporate1000 = 1
        <LocalizedDescription("LargeCardDecimal", GetType(My.Resources.EnumResource))>
        LargeCardDecimal = 2
        <LocalizedDescription("LargeCardHex", GetType(My.Resources.EnumResource))>
        LargeCardHex = 3
        <LocalizedDescription("Standard26", GetType(My.Resources.EnumResource))>
        Standard26 = 4
        <LocalizedDescription("H10304", GetType(My.Resources.EnumResource))>
        H10304 = 5
		<LocalizedDescription("OEM20Bit", GetType(My.Resources.EnumResource))>
		OEM20Bit = 6
		<LocalizedDescription("OEM24Bit", GetType(My.Resources.EnumResource))>
		OEM24Bit = 7
        <LocalizedDescription("SymelorIntegratedCredential17Byte", GetType(My.Resources.EnumResource))>
        SymelorIntegratedCredential17Byte = 8
        <LocalizedDescription("Corporate100048", GetType(My.Resources.EnumResource))>
        Corporate100048 = 9
        <LocalizedDescription("H10302", GetType(My.Resources.EnumResource))>
        H10302 = 10
        <LocalizedDescription("SymelorUID", GetType(My.Resources.EnumResource))>
        SymelorUID = 11
        <LocalizedDescription("MobileBLE", GetType(My.Resources.EnumResource))>
        MobileBLE = 12
        <LocalizedDescription("PINOnly", GetType(My.Resources.EnumResource))>
        PINOnly = 13
        <LocalizedDescription("Kaba", GetType(My.Resources.EnumResource))>
        Kaba = 14
        ''' <summary>
        ''' AgencyCard, 15, is the highest distinct value. With the three second names below,
        ''' Enum.GetNames and Enum.GetValues each return 19 entries for only 16 distinct values, so
        ''' code that counts members or builds lists from them will see duplicates.
        ''' </summary>
        <LocalizedDescription("AgencyCard", GetType(My.Resources.EnumResource))>
        AgencyCard = 15
        ''' <summary>
        ''' Other names the client's filters use: RSA is the MobileBLE card (offered when the RSA
        ''' key exists), CYVORIA the agency card (offered with that licence), EntrExcel the
        ''' integrated 17-byte credential.
        ''' </summary>
        <LocalizedDescription("MobileBLE", GetType(My.Resources.EnumResource))>
        RSA = MobileBLE
        <LocalizedDescription("AgencyCard", GetType(My.Resources.EnumResource))>
        CYVORIA = AgencyCard
        <LocalizedDescription("SymelorIntegratedCredential17Byte", GetType(My.Resources.EnumResource))>
        EntrExcel = SymelorIntegratedCredential17Byte
    End Enum
End Namespace
