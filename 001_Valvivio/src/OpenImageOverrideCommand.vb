' Replaces the editor's open command. Executing it only raises ImageOpenedEvent, with the owning
' editor as sender, so the actual opening is left to whatever handles that event.
Imports Telerik.Windows.Media.Imaging.ImageEditorCommands
Imports Telerik.Windows.Controls.ImageEditor
Imports Telerik.Windows.Media.Imaging
Imports Telerik.Windows.Media.Imaging.FormatProviders
Imports System.Windows
Friend Class OpenImageOverrideCommand
    Inherits OpenImageCommand
    ' ReSharper disable once EventNeverSubscribedTo.Global
    Public Event ImageOpenedEvent As EventHandler
    Public Sub New(owner As Telerik.Windows.Controls.RadImageEditor)
        MyBase.New(owner)
    End Sub
    Protected Overrides Sub ExecuteOverride(parameter As Object)
        ' MyBase.ExecuteOverride is not called, so the base open behaviour never runs.
        RaiseEvent ImageOpenedEvent(Owner, EventArgs.Empty)
    End Sub
    
End Class
