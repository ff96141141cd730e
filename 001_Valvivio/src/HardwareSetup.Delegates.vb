' Declares three parameterless delegate types on the HardwareSetup page class.
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls
Imports System.Windows.Forms

Partial Public Class HardwareSetup
    Inherits System.Windows.Controls.Page
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Private, so only code within HardwareSetup can use it.
    ''' </summary>
    Private Delegate Sub ClosePopupDelegate()
    Public Delegate Sub DetailsDisplayedEventHandler()
    Public Delegate Sub SearchDisplayedEventHandler()

End Class
