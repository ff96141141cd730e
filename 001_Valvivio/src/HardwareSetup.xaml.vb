' WPF setup page that creates a page manager owning it, initializes its XAML, then loads dialog
' styles into a private resource dictionary.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class HardwareSetup
    Inherits System.Windows.Controls.Page
    Implements IAuroraSetupControl

    Private stylesDictionary As New ResourceDictionary
    Private _previousTabIndex As Integer = 0

    Private _pageManager As AuroraSetupPageManager

    Public Sub New()
        ' The manager exists before InitializeComponent runs, and Owner ties it back to this page.
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}

        InitializeComponent()

        stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub
End Class
