' Declares private delegate types for MainWindow: one matches a handler for database state
' changes, and the other two take no arguments, for closing a popup and switching language.
Imports Valvivio.DAL

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Delegate Sub DatabaseStateChangedHandlerDelegate(sender As Object, e As DatabaseStateChangedEventArgs)
    '=============================================================================
    Private Delegate Sub ClosePopupDelegate()
    Private Delegate Sub LanguageSwitchDel()
    '=============================================================================

End Class
