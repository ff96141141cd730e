Imports Valvivio.My.Resources

Namespace Enums

    ' ----------------------------------------------------------------
    ' Enum : ReturnStatus
    '
    ' Use : Utility return status
    ' ----------------------------------------------------------------
    Public Enum ReturnStatus
        ''' <summary>
        ''' No is 0, Yes is 1 and NoDatabaseConnection is 2, so an unset result reads as No.
        ''' </summary>
        No
        Yes
        NoDatabaseConnection
        ''' <summary>
        ''' The name the client's maintenance page gives NoDatabaseConnection.
        ''' </summary>
        NotConnected = NoDatabaseConnection
    End Enum


End Namespace
