Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

Namespace ReportItems
''' <summary>
''' Builds the items of the plain report layouts (DeletedPeople, PeopleList, GroupAccess,
''' GroupAccessReaders, GatewayInformation, MemoryViewReport, HolidaySummarySchedules,
''' SiteDoorSchedules, SiteEPlexDoorSchedules, ResponseContacts, ContactOptionalFields,
''' EmergencyContacts): text boxes in the "Caption" and "Data" styles of
''' the designer-made layouts, list tables, and the page footer they all share. In a namespace of
''' its own, so Text and the rest reach only the layouts that import it.
''' </summary>
Friend Module ReportLayout

    ''' <summary>
    ''' A text box at left/top (cm), width cm wide and one line high.
    ''' </summary>
    Friend Function Text(ByVal name As String, ByVal value As String, ByVal left As Double, ByVal top As Double, ByVal width As Double, Optional ByVal styleName As String = "Data") As TextBox
        Dim box As New TextBox
        box.Name = name
        box.Value = value
        box.Location = New PointU(Unit.Cm(left), Unit.Cm(top))
        box.Size = New SizeU(Unit.Cm(width), Unit.Cm(0.6))
        box.StyleName = styleName
        box.Style.Font.Name = "Arial"
        box.Style.Font.Size = Unit.Point(10)
        box.Style.Font.Bold = (styleName = "Caption")
        box.Style.VerticalAlign = VerticalAlign.Middle
        Return box
    End Function

    ''' <summary>
    ''' A table with one caption and one value expression per column, one row per data row.
    ''' </summary>
    Friend Function ListTable(ByVal name As String, ByVal captions As String(), ByVal values As String(), ByVal left As Double, ByVal top As Double, ByVal columnWidth As Double) As Table
        Dim table As New Table
        table.Name = name
        table.Location = New PointU(Unit.Cm(left), Unit.Cm(top))
        table.Size = New SizeU(Unit.Cm(columnWidth * captions.Length), Unit.Cm(1.2))
        table.Body.Rows.Add(New TableBodyRow(Unit.Cm(0.6)))
        For column As Integer = 0 To captions.Length - 1
            table.Body.Columns.Add(New TableBodyColumn(Unit.Cm(columnWidth)))
            Dim caption = Text(name & "Caption" & column, captions(column), 0, 0, columnWidth, "Caption")
            Dim value = Text(name & "Value" & column, values(column), 0, 0, columnWidth)
            table.Body.SetCellContent(0, column, value)
            table.ColumnGroups.Add(New TableGroup With {.Name = name & "Column" & column, .ReportItem = caption})
            table.Items.AddRange({value, caption})
        Next
        Dim detailGroup As New TableGroup With {.Name = name & "Detail"}
        detailGroup.Groupings.Add(New Grouping(Nothing))
        table.RowGroups.Add(detailGroup)
        Return table
    End Function

    ''' <summary>
    ''' The footer of every report: page x of y, the time it was run and the program's version.
    ''' </summary>
    Friend Function PageFooter() As PageFooterSection
        Dim footer As New PageFooterSection
        footer.Name = "PageFooter"
        footer.Height = Unit.Cm(0.6)
        footer.Items.AddRange({Text("PageNumber", "=My.ReportPages(PageNumber, PageCount)", 0, 0, 6),
                               Text("ReportTime", "=NOW()", 6.5, 0, 6),
                               Text("AuroraVersion", "= My.AuroraVersion()", 13, 0, 6)})
        Return footer
    End Function

    ''' <summary>
    ''' A section of the given height holding the given items.
    ''' </summary>
    Friend Function Section(Of T As {ReportSectionBase, New})(ByVal name As String, ByVal height As Double, ByVal ParamArray items As ReportItemBase()) As T
        Dim result As New T
        result.Name = name
        result.Height = Unit.Cm(height)
        result.Items.AddRange(items)
        Return result
    End Function

End Module
End Namespace
