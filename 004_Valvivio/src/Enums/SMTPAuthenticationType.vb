' Numbers the SMTP authentication modes from 0 to 5, and each member carries a description key
' equal to its name. Anonymous takes 0, so a mail setting that is never assigned reads as
' Anonymous.
Imports Valvivio.My.Resources

Namespace Enums
    ' ----------------------------------------------------------------
    ' Enum : SMTPAuthenticationType
    '
    ' Use : Define the SMTP authentication mode
    ' ----------------------------------------------------------------
    Public Enum SMTPAuthenticationType
        <LocalizedDescription("Anonymous", GetType(EnumResource))> [Anonymous] = 0
        <LocalizedDescription("Basic", GetType(EnumResource))> [Basic] = 1
        <LocalizedDescription("Digest", GetType(EnumResource))> [Digest] = 2
        <LocalizedDescription("NTLM", GetType(EnumResource))> [NTLM] = 3
        <LocalizedDescription("Kerberos", GetType(EnumResource))> [Kerberos] = 4
        <LocalizedDescription("Negotiate", GetType(EnumResource))> [Negotiate] = 5
    End Enum
End Namespace
