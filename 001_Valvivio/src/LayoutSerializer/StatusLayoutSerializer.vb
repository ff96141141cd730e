' Saves and restores the status window layout through XML serialization. StatusWindow records the
' window's restore bounds, the names of blacklisted widgets, and a Docking tree taken from the
' window's RadDocking. Capture first prunes empty pane groups from the live docking tree, then
' keeps only the split containers that are tagged as the widget container or still hold items.
' Restore builds every RadSplitContainer before clearing and refilling the live control, so a
' failure while building keeps the current layout and shows a localized message.
Imports System.Windows
Imports System.Xml
Imports System.Xml.Serialization
Imports Telerik.Windows.Controls
Imports System.ComponentModel
Imports Telerik.Windows.Controls.Docking
Imports Telerik.Windows.Controls.ScheduleView
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Controls

Namespace LayoutSerializer

    <XmlRoot("StatusWindow")>
    Public Class StatusWindow
        ''' <summary>
        ''' When the value equals this default, XmlSerializer omits the attribute. The format is x,
        ''' y, width, height.
        ''' </summary>
        <XmlAttribute(), DefaultValueAttribute("256,192,512,384")>
        Public Property RestoreBounds As String

        <XmlArray()>
        Public Property WidgetBlacklist As String()

        <XmlElement()>
        Public Property Docking As Docking

        Public Shared Function CreateFromWindow(ByVal existingStatusDock As StatusDock) As StatusWindow

            Dim localStatusWindow As New StatusWindow()

            ' The bounds are written with the invariant culture, so values are separated with ','
            ' and use '.' as the decimal separator, for example "256,192,512,384".
            localStatusWindow.RestoreBounds = existingStatusDock.ParentWindow.RestoreBounds.ToString(CultureInfo.InvariantCulture).Replace(";", ",")
            localStatusWindow.Docking = Docking.CreateFromRadDocking(existingStatusDock.WidgetArea)

            ' With no blacklisted widgets this sets an upper bound of -1, which gives an empty
            ' array rather than Nothing.
            ReDim localStatusWindow.WidgetBlacklist(existingStatusDock.BlacklistedWidgets.Count - 1)

            For i As Integer = 0 To existingStatusDock.BlacklistedWidgets.Count - 1
                localStatusWindow.WidgetBlacklist(i) = existingStatusDock.BlacklistedWidgets(i)
            Next

            Return localStatusWindow
        End Function

    End Class

    <XmlRoot("RadDocking")>
    Public Class Docking
        <XmlArrayItem("RadSplitContainer")>
        Public Property SplitContainers As SplitContainer()

        Public Shared Function CreateFromRadDocking(ByVal existingRadDocking As RadDocking) As Docking
            Dim localDocking As New Docking

            ' Pruning changes the live docking control before it is read.
            For Each SplitContainer In existingRadDocking.SplitContainers
                PruneEmptyContainers(SplitContainer)
            Next

            Dim iTakenSlots = 0

            ' Kept containers are packed into consecutive slots, growing the array one slot at a
            ' time. For example, from three containers where only the second is empty and
            ' untagged, slots 0 and 1 hold the first and third. If none qualify, SplitContainers
            ' stays Nothing.
            For i = 0 To existingRadDocking.SplitContainers.Count - 1
                Dim sc = SplitContainer.CreateFromRadSplitContainer(existingRadDocking.SplitContainers(i))
                If String.Equals(sc.SerializationTag, "WidgetContainer") OrElse (sc.Items IsNot Nothing AndAlso sc.Items.Length > 0) Then
                    ReDim Preserve localDocking.SplitContainers(iTakenSlots)
                    localDocking.SplitContainers(iTakenSlots) = sc
                    iTakenSlots += 1
                End If
            Next

            Return localDocking
        End Function

        ''' <summary>
        ''' RadSplitContainers will throw an exception if there are no items in them at serialization,
        ''' so recursively drills down and removes the empty pane groups from the tree.
        ''' </summary>
        ''' <param name="item"></param>
        ''' <returns>number of items in parent container</returns>
        ''' <remarks></remarks>
        Private Shared Function PruneEmptyContainers(ByVal item As Object) As Integer
            Dim ToBeRemovedItems As New List(Of Object)

            ' item is typed Object, so Items is resolved late, at run time.
            For Each child In item.Items
                If TypeOf child Is RadSplitContainer OrElse TypeOf child Is RadPaneGroup Then
                    ' A child counts as empty when it has no items left after its own children are
                    ' pruned.
                    If PruneEmptyContainers(child) = 0 Then
                        ToBeRemovedItems.Add(child)
                    End If
                End If
            Next

            For Each r In ToBeRemovedItems
                ' Only pane groups are detached. An empty RadSplitContainer stays in the tree and
                ' only reports zero to its parent.
                If TypeOf r Is RadPaneGroup Then
                    DirectCast(r, RadPaneGroup).RemoveFromParent()
                End If
            Next

            ' The count is read after removals, so a container whose groups were all pruned
            ' reports zero.
            Return item.Items.Count
        End Function

        Public Sub PopulateRadDocking(ByVal existingRadDocking As RadDocking)
            ' With nothing saved, the current docking is left as it is.
            If SplitContainers Is Nothing Then
                Return
            End If

            Try
                Dim RadSplitContainerList As New List(Of Object)

                For Each splitContainer In SplitContainers
                    RadSplitContainerList.Add(splitContainer.GetRadSplitContainer)
                Next

                ' The control is cleared only after every container has been built.
                existingRadDocking.Items.Clear()

                For Each RadSplitContainer In RadSplitContainerList
                    existingRadDocking.Items.Add(RadSplitContainer)
                Next
            Catch ex As Exception
                MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("InvalidStatusLayoutMessage", Nothing)), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End Sub

    End Class

End Namespace
