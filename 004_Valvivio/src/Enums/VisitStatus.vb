' Lists visit states with localized description keys; the last four members are extra names for
' existing values, not new states.
#Region " Imports "


#End Region

Namespace Enums

    Public Enum VisitStatus

        <LocalizedDescription("Expected", GetType(My.Resources.EnumResource))>
        Expected

        <LocalizedDescription("DelayedArrival", GetType(My.Resources.EnumResource))>
        DelayedArrival

        <LocalizedDescription("Arrived", GetType(My.Resources.EnumResource))>
        Arrived

        <LocalizedDescription("Departed", GetType(My.Resources.EnumResource))>
        Departed

        <LocalizedDescription("Cancelled", GetType(My.Resources.EnumResource))>
        Cancelled

        ''' <summary>
        ''' Cancelled is 4 by position, so the explicit 5 matches what Preregistered would get
        ''' anyway and pins it.
        ''' </summary>
        <LocalizedDescription("Preregistered", GetType(My.Resources.EnumResource))>
        Preregistered = 5

        ''' <summary>
        ''' Other names the client's quick status changes and filters use for the same states.
        ''' </summary>
        <LocalizedDescription("Expected", GetType(My.Resources.EnumResource))>
        Scheduled = Expected
        ''' <summary>
        ''' HasArrived equals Arrived (2), so code comparing either name sees the same state.
        ''' </summary>
        <LocalizedDescription("Arrived", GetType(My.Resources.EnumResource))>
        HasArrived = Arrived
        ''' <summary>
        ''' HasCheckedOut and CheckedOut both equal Departed (3), giving three names for one value.
        ''' </summary>
        <LocalizedDescription("Departed", GetType(My.Resources.EnumResource))>
        HasCheckedOut = Departed
        <LocalizedDescription("Departed", GetType(My.Resources.EnumResource))>
        CheckedOut = Departed

    End Enum

End Namespace
