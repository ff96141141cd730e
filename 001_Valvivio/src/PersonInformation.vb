''' <summary>
''' Report with one page per person, because PersonDetails breaks the page after each row.
''' </summary>
Public Class PersonInformation
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' InitializeComponent only builds the layout and its expressions. The nested tables get their
    ''' rows later, in detail_ItemDataBinding, so OptionalFields, Credentials and CredentialGroups
    ''' can be assigned after construction as long as that happens before the report is processed.
    ''' </summary>
    Public Sub New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the Telerik Reporting Designer Or the code editor.
    Private Sub InitializeComponent()
        Dim ConditionalFormattingObject2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim ConditionalFormattingObject3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim ConditionalFormattingObject5 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim TableGroup1 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup2 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup3 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup4 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup5 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup6 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup7 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup8 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup9 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup10 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup11 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup12 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup13 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup14 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup15 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup16 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup17 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup18 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup19 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup20 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup21 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup22 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup23 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup24 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PersonInformation))
        Dim labelsGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.EmptyColumn3 = New Telerik.Reporting.TextBox()
        Me.EmptyColumn1 = New Telerik.Reporting.TextBox()
        Me.GroupAccessHeader = New Telerik.Reporting.TextBox()
        Me.EmptyColumn2 = New Telerik.Reporting.TextBox()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PersonDetails = New Telerik.Reporting.DetailSection()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.PersonType = New Telerik.Reporting.TextBox()
        Me.PersonExtendedEntry = New Telerik.Reporting.CheckBox()
        Me.PersonActive = New Telerik.Reporting.CheckBox()
        Me.PersonPicture = New Telerik.Reporting.PictureBox()
        Me.CredentialTable = New Telerik.Reporting.Table()
        Me.CredentialNumber = New Telerik.Reporting.TextBox()
        Me.CredentialType = New Telerik.Reporting.TextBox()
        Me.CredentialName = New Telerik.Reporting.TextBox()
        Me.CredentialTypeHeader = New Telerik.Reporting.TextBox()
        Me.CredentailNameHeader = New Telerik.Reporting.TextBox()
        Me.CredentialSiteName = New Telerik.Reporting.TextBox()
        Me.CredentialValid = New Telerik.Reporting.TextBox()
        Me.CredentialLimited = New Telerik.Reporting.TextBox()
        Me.GroupTable = New Telerik.Reporting.Table()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.EmptyColumn4 = New Telerik.Reporting.TextBox()
        Me.EmptyRow1 = New Telerik.Reporting.TextBox()
        Me.EmptyRow2 = New Telerik.Reporting.TextBox()
        Me.EmptyRow3 = New Telerik.Reporting.TextBox()
        Me.EmptyRow4 = New Telerik.Reporting.TextBox()
        Me.EmptyRow5 = New Telerik.Reporting.TextBox()
        Me.EmptySpace2 = New Telerik.Reporting.TextBox()
        Me.EmptySpace1 = New Telerik.Reporting.TextBox()
        Me.CredentialsHeader = New Telerik.Reporting.TextBox()
        Me.OptionalFieldTable = New Telerik.Reporting.Table()
        Me.OptionalFieldName = New Telerik.Reporting.TextBox()
        Me.OptionalFieldValue = New Telerik.Reporting.TextBox()
        Me.OptionalFieldSite = New Telerik.Reporting.TextBox()
        Me.OptionalFieldsHeader = New Telerik.Reporting.TextBox()
        Me.Comment = New Telerik.Reporting.TextBox()
        Me.CommentHeader = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        DirectCast(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EmptyColumn3
        '
        Me.EmptyColumn3.Name = "EmptyColumn3"
        Me.EmptyColumn3.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.491902470588684R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EmptyColumn3.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.EmptyColumn3.Style.BorderColor.Default = System.Drawing.Color.BlanchedAlmond
        Me.EmptyColumn3.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EmptyColumn3.Style.Color = System.Drawing.Color.Black
        Me.EmptyColumn3.Style.Font.Bold = True
        Me.EmptyColumn3.Style.LineColor = System.Drawing.Color.Empty
        Me.EmptyColumn3.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EmptyColumn3.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.EmptyColumn3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EmptyColumn3.Style.Visible = False
        Me.EmptyColumn3.StyleName = ""
        '
        'EmptyColumn1
        '
        Me.EmptyColumn1.Name = "EmptyColumn1"
        Me.EmptyColumn1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.491902470588684R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyColumn1.Style.Font.Bold = True
        Me.EmptyColumn1.Style.LineColor = System.Drawing.Color.Empty
        Me.EmptyColumn1.Style.Visible = False
        Me.EmptyColumn1.StyleName = ""
        '
        'GroupAccessHeader
        '
        Me.GroupAccessHeader.Name = "GroupAccessHeader"
        Me.GroupAccessHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.508098602294922R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupAccessHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupAccessHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupAccessHeader.Style.Color = System.Drawing.Color.Navy
        Me.GroupAccessHeader.Style.Font.Bold = True
        Me.GroupAccessHeader.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupAccessHeader.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupAccessHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupAccessHeader.Value = "= My.Localize(""GroupAccess"")"
        '
        'EmptyColumn2
        '
        Me.EmptyColumn2.Name = "EmptyColumn2"
        Me.EmptyColumn2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.508098602294922R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyColumn2.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.EmptyColumn2.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EmptyColumn2.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EmptyColumn2.Style.Font.Bold = True
        Me.EmptyColumn2.Style.LineColor = System.Drawing.Color.Empty
        Me.EmptyColumn2.Style.Visible = False
        Me.EmptyColumn2.StyleName = ""
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.Visible = False
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'PersonDetails
        '
        Me.PersonDetails.Height = Telerik.Reporting.Drawing.Unit.Cm(12.108894348144531R)
        Me.PersonDetails.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonName, Me.PersonType, Me.PersonExtendedEntry, Me.PersonActive, Me.PersonPicture, Me.CredentialTable, Me.CredentialsHeader, Me.OptionalFieldTable, Me.OptionalFieldsHeader, Me.Comment, Me.CommentHeader})
        Me.PersonDetails.Name = "PersonDetails"
        Me.PersonDetails.PageBreak = Telerik.Reporting.PageBreak.After
        Me.PersonDetails.Style.BackgroundColor = System.Drawing.Color.Transparent
        '
        'PersonName
        '
        Me.PersonName.Action = Nothing
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.Style.Color = System.Drawing.Color.Navy
        Me.PersonName.Style.Font.Bold = True
        Me.PersonName.Style.Font.Name = "Arial"
        Me.PersonName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.PersonName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonName.StyleName = ""
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'PersonType
        '
        Me.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.PersonType.Name = "PersonType"
        Me.PersonType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonType.Style.Color = System.Drawing.Color.Black
        Me.PersonType.Style.Font.Bold = True
        Me.PersonType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonType.Value = "=My.Localize(Fields.PersonType)"
        '
        'PersonExtendedEntry
        '
        Me.PersonExtendedEntry.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(3.299999952316284R))
        Me.PersonExtendedEntry.Name = "PersonExtendedEntry"
        Me.PersonExtendedEntry.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonExtendedEntry.Style.Color = System.Drawing.Color.Black
        Me.PersonExtendedEntry.Style.Font.Bold = True
        Me.PersonExtendedEntry.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PersonExtendedEntry.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonExtendedEntry.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonExtendedEntry.Text = "= My.Localize(""ExtendedEntry"")"
        Me.PersonExtendedEntry.Value = "= Fields.Accessibility"
        '
        'PersonActive
        '
        Me.PersonActive.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(2.4000000953674316R))
        Me.PersonActive.Name = "PersonActive"
        Me.PersonActive.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonActive.Style.Color = System.Drawing.Color.Black
        Me.PersonActive.Style.Font.Bold = True
        Me.PersonActive.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PersonActive.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonActive.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonActive.Text = "= My.Localize(""Active"")"
        Me.PersonActive.Value = "= Fields.IsActive"
        '
        'PersonPicture
        '
        Me.PersonPicture.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonPicture.MimeType = ""
        Me.PersonPicture.Name = "PersonPicture"
        Me.PersonPicture.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(6.0R))
        Me.PersonPicture.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.PersonPicture.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.PersonPicture.Value = "= IsNull(Fields.Contents, My.DefaultImage())"
        '
        'CredentialTable
        '
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.625239372253418R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(1.554161548614502R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.4382100105285645R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(1.6596577167510986R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.722731113433838R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.5495507717132568R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.5093435645103455R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R)))
        Me.CredentialTable.Body.SetCellContent(0, 0, Me.CredentialNumber)
        Me.CredentialTable.Body.SetCellContent(0, 2, Me.CredentialType)
        Me.CredentialTable.Body.SetCellContent(0, 4, Me.CredentialName)
        Me.CredentialTable.Body.SetCellContent(0, 1, Me.CredentialTypeHeader)
        Me.CredentialTable.Body.SetCellContent(0, 3, Me.CredentailNameHeader)
        Me.CredentialTable.Body.SetCellContent(1, 0, Me.CredentialSiteName, 1, 2)
        Me.CredentialTable.Body.SetCellContent(1, 2, Me.CredentialValid, 1, 2)
        Me.CredentialTable.Body.SetCellContent(1, 4, Me.CredentialLimited)
        Me.CredentialTable.Body.SetCellContent(2, 0, Me.GroupTable, 1, 5)
        Me.CredentialTable.Body.SetCellContent(3, 0, Me.EmptyRow1)
        Me.CredentialTable.Body.SetCellContent(3, 1, Me.EmptyRow2)
        Me.CredentialTable.Body.SetCellContent(3, 2, Me.EmptyRow3)
        Me.CredentialTable.Body.SetCellContent(3, 3, Me.EmptyRow4)
        Me.CredentialTable.Body.SetCellContent(3, 4, Me.EmptyRow5)
        TableGroup1.Name = "tableGroup3"
        TableGroup2.Name = "group"
        TableGroup3.Name = "tableGroup4"
        TableGroup4.Name = "group1"
        TableGroup5.Name = "tableGroup5"
        Me.CredentialTable.ColumnGroups.Add(TableGroup1)
        Me.CredentialTable.ColumnGroups.Add(TableGroup2)
        Me.CredentialTable.ColumnGroups.Add(TableGroup3)
        Me.CredentialTable.ColumnGroups.Add(TableGroup4)
        Me.CredentialTable.ColumnGroups.Add(TableGroup5)
        Me.CredentialTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.CredentialNumber, Me.CredentialType, Me.CredentialName, Me.CredentialTypeHeader, Me.CredentailNameHeader, Me.CredentialSiteName, Me.CredentialValid, Me.CredentialLimited, Me.GroupTable, Me.EmptyRow1, Me.EmptyRow2, Me.EmptyRow3, Me.EmptyRow4, Me.EmptyRow5, Me.EmptySpace2, Me.EmptySpace1})
        Me.CredentialTable.KeepTogether = False
        Me.CredentialTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0001000221527647227R), Telerik.Reporting.Drawing.Unit.Cm(9.449999809265137R))
        Me.CredentialTable.Name = "CredentialTable"
        TableGroup7.Name = "group2"
        TableGroup8.Name = "group3"
        TableGroup9.Name = "group4"
        TableGroup6.ChildGroups.Add(TableGroup7)
        TableGroup6.ChildGroups.Add(TableGroup8)
        TableGroup6.ChildGroups.Add(TableGroup9)
        TableGroup6.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup6.Name = "detailTableGroup1"
        TableGroup11.Name = "group11"
        TableGroup10.ChildGroups.Add(TableGroup11)
        TableGroup10.Name = "group10"
        Me.CredentialTable.RowGroups.Add(TableGroup6)
        Me.CredentialTable.RowGroups.Add(TableGroup10)
        Me.CredentialTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(2.6588940620422363R))
        '
        'CredentialNumber
        '
        ConditionalFormattingObject2.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        ConditionalFormattingObject2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.CredentialNumber.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {ConditionalFormattingObject2})
        Me.CredentialNumber.Name = "CredentialNumber"
        Me.CredentialNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.625239372253418R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialNumber.Style.Font.Bold = True
        Me.CredentialNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialNumber.Value = "= My.CredentialNumber(Fields.CredentialNumber)"
        '
        'CredentialType
        '
        Me.CredentialType.Name = "CredentialType"
        Me.CredentialType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.4382100105285645R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialType.Value = "= My.CredentialType(Fields.CredentialType)"
        '
        'CredentialName
        '
        Me.CredentialName.Name = "CredentialName"
        Me.CredentialName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.722731113433838R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialName.Value = "=Fields.CredentialName"
        '
        'CredentialTypeHeader
        '
        Me.CredentialTypeHeader.Name = "CredentialTypeHeader"
        Me.CredentialTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.554161548614502R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialTypeHeader.Style.Font.Bold = True
        Me.CredentialTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.CredentialTypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialTypeHeader.StyleName = ""
        Me.CredentialTypeHeader.Value = "= My.Localize(""Type"") + "": """
        '
        'CredentailNameHeader
        '
        Me.CredentailNameHeader.Name = "CredentailNameHeader"
        Me.CredentailNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.6596577167510986R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentailNameHeader.Style.Font.Bold = True
        Me.CredentailNameHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.CredentailNameHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentailNameHeader.StyleName = ""
        Me.CredentailNameHeader.Value = "= My.Localize(""Name"") + "": """
        '
        'CredentialSiteName
        '
        Me.CredentialSiteName.Name = "CredentialSiteName"
        Me.CredentialSiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.17940092086792R), Telerik.Reporting.Drawing.Unit.Cm(0.5093435645103455R))
        Me.CredentialSiteName.Style.Font.Bold = True
        Me.CredentialSiteName.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.CredentialSiteName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialSiteName.StyleName = ""
        Me.CredentialSiteName.Value = "=Fields.SiteName"
        '
        'CredentialValid
        '
        Me.CredentialValid.CanGrow = True
        ConditionalFormattingObject3.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsTemporary", Telerik.Reporting.FilterOperator.Equal, "=False"))
        ConditionalFormattingObject3.Style.Visible = False
        Me.CredentialValid.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {ConditionalFormattingObject3})
        Me.CredentialValid.Name = "CredentialValid"
        Me.CredentialValid.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.097867965698242R), Telerik.Reporting.Drawing.Unit.Cm(0.5093435645103455R))
        Me.CredentialValid.Style.Font.Name = "Arial"
        Me.CredentialValid.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CredentialValid.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialValid.StyleName = "Data"
        Me.CredentialValid.Value = "= My.CredentialValid(Fields.ValidFrom,Fields.ValidTo)"
        '
        'CredentialLimited
        '
        Me.CredentialLimited.CanGrow = True
        ConditionalFormattingObject5.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsTemporary", Telerik.Reporting.FilterOperator.Equal, "=False"))
        ConditionalFormattingObject5.Style.Visible = False
        Me.CredentialLimited.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {ConditionalFormattingObject5})
        Me.CredentialLimited.Name = "CredentialLimited"
        Me.CredentialLimited.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.722731113433838R), Telerik.Reporting.Drawing.Unit.Cm(0.5093435645103455R))
        Me.CredentialLimited.Style.Font.Name = "Arial"
        Me.CredentialLimited.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CredentialLimited.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialLimited.StyleName = "Data"
        Me.CredentialLimited.Value = "= My.CredentialLimited(Fields.LimitedUses,Fields.OriginalLimitedUses)"
        '
        'GroupTable
        '
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(1.491902470588684R)))
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(14.694169044494629R)))
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(2.4278271198272705R)))
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(0.3861023187637329R)))
        Me.GroupTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)))
        Me.GroupTable.Body.SetCellContent(0, 1, Me.GroupName, 1, 3)
        Me.GroupTable.Body.SetCellContent(0, 0, Me.EmptyColumn4)
        TableGroup14.Name = "group9"
        TableGroup13.ChildGroups.Add(TableGroup14)
        TableGroup13.Name = "group8"
        TableGroup13.ReportItem = Me.EmptyColumn3
        TableGroup12.ChildGroups.Add(TableGroup13)
        TableGroup12.Name = "group7"
        TableGroup12.ReportItem = Me.EmptyColumn1
        TableGroup17.Name = "group5"
        TableGroup18.Name = "tableGroup7"
        TableGroup19.Name = "tableGroup8"
        TableGroup16.ChildGroups.Add(TableGroup17)
        TableGroup16.ChildGroups.Add(TableGroup18)
        TableGroup16.ChildGroups.Add(TableGroup19)
        TableGroup16.Name = "group6"
        TableGroup16.ReportItem = Me.GroupAccessHeader
        TableGroup15.ChildGroups.Add(TableGroup16)
        TableGroup15.Name = "tableGroup6"
        TableGroup15.ReportItem = Me.EmptyColumn2
        Me.GroupTable.ColumnGroups.Add(TableGroup12)
        Me.GroupTable.ColumnGroups.Add(TableGroup15)
        Me.GroupTable.Filters.Add(New Telerik.Reporting.Filter("=Cstr(Fields.SiteID)", Telerik.Reporting.FilterOperator.Equal, "=My.PersonInformationGroupTableFilter(ReportItem.DataObject,'Site')"))
        Me.GroupTable.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.CredentialID)", Telerik.Reporting.FilterOperator.Equal, "=My.PersonInformationGroupTableFilter(ReportItem.DataObject,'Credential')"))
        Me.GroupTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.EmptyColumn4, Me.EmptyColumn1, Me.EmptyColumn3, Me.EmptyColumn2, Me.GroupAccessHeader})
        Me.GroupTable.Name = "GroupTable"
        TableGroup20.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup20.Name = "detailTableGroup2"
        Me.GroupTable.RowGroups.Add(TableGroup20)
        Me.GroupTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        '
        'GroupName
        '
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.508098602294922R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupName.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupName.Value = "= Fields.GroupName"
        '
        'EmptyColumn4
        '
        Me.EmptyColumn4.Name = "EmptyColumn4"
        Me.EmptyColumn4.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.491902470588684R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EmptyColumn4.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.EmptyColumn4.Style.Visible = False
        Me.EmptyColumn4.StyleName = ""
        '
        'EmptyRow1
        '
        Me.EmptyRow1.Name = "EmptyRow1"
        Me.EmptyRow1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.625239372253418R), Telerik.Reporting.Drawing.Unit.Cm(0.19999998807907104R))
        Me.EmptyRow1.Style.Visible = False
        Me.EmptyRow1.StyleName = ""
        '
        'EmptyRow2
        '
        Me.EmptyRow2.Name = "EmptyRow2"
        Me.EmptyRow2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.554161548614502R), Telerik.Reporting.Drawing.Unit.Cm(0.19999998807907104R))
        Me.EmptyRow2.Style.Visible = False
        Me.EmptyRow2.StyleName = ""
        '
        'EmptyRow3
        '
        Me.EmptyRow3.Name = "EmptyRow3"
        Me.EmptyRow3.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.4382100105285645R), Telerik.Reporting.Drawing.Unit.Cm(0.19999998807907104R))
        Me.EmptyRow3.Style.Visible = False
        Me.EmptyRow3.StyleName = ""
        '
        'EmptyRow4
        '
        Me.EmptyRow4.Name = "EmptyRow4"
        Me.EmptyRow4.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.6596577167510986R), Telerik.Reporting.Drawing.Unit.Cm(0.19999998807907104R))
        Me.EmptyRow4.Style.Visible = False
        Me.EmptyRow4.StyleName = ""
        '
        'EmptyRow5
        '
        Me.EmptyRow5.Name = "EmptyRow5"
        Me.EmptyRow5.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.722731113433838R), Telerik.Reporting.Drawing.Unit.Cm(0.19999998807907104R))
        Me.EmptyRow5.Style.Visible = False
        Me.EmptyRow5.StyleName = ""
        '
        'EmptySpace2
        '
        Me.EmptySpace2.Name = "EmptySpace2"
        Me.EmptySpace2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.417917013168335R), Telerik.Reporting.Drawing.Unit.Cm(0.4708332419395447R))
        Me.EmptySpace2.Style.Font.Bold = True
        Me.EmptySpace2.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.EmptySpace2.Style.Visible = False
        Me.EmptySpace2.StyleName = ""
        '
        'EmptySpace1
        '
        Me.EmptySpace1.Name = "EmptySpace1"
        Me.EmptySpace1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.550208330154419R), Telerik.Reporting.Drawing.Unit.Cm(0.4708332419395447R))
        Me.EmptySpace1.Style.Font.Bold = True
        Me.EmptySpace1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.EmptySpace1.Style.Visible = False
        Me.EmptySpace1.StyleName = ""
        '
        'CredentialsHeader
        '
        Me.CredentialsHeader.CanGrow = True
        Me.CredentialsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(8.799999237060547R))
        Me.CredentialsHeader.Multiline = False
        Me.CredentialsHeader.Name = "CredentialsHeader"
        Me.CredentialsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CredentialsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.CredentialsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.None
        Me.CredentialsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialsHeader.Style.Color = System.Drawing.Color.Navy
        Me.CredentialsHeader.Style.Font.Bold = True
        Me.CredentialsHeader.Style.Font.Name = "Arial"
        Me.CredentialsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.CredentialsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialsHeader.StyleName = ""
        Me.CredentialsHeader.Value = "= My.Localize(""Credentials"")"
        '
        'OptionalFieldTable
        '
        Me.OptionalFieldTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.999999523162842R)))
        Me.OptionalFieldTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.999999523162842R)))
        Me.OptionalFieldTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.0R)))
        Me.OptionalFieldTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)))
        Me.OptionalFieldTable.Body.SetCellContent(0, 0, Me.OptionalFieldName)
        Me.OptionalFieldTable.Body.SetCellContent(0, 1, Me.OptionalFieldValue)
        Me.OptionalFieldTable.Body.SetCellContent(0, 2, Me.OptionalFieldSite)
        TableGroup21.Name = "tableGroup"
        TableGroup22.Name = "tableGroup1"
        TableGroup23.Name = "tableGroup2"
        Me.OptionalFieldTable.ColumnGroups.Add(TableGroup21)
        Me.OptionalFieldTable.ColumnGroups.Add(TableGroup22)
        Me.OptionalFieldTable.ColumnGroups.Add(TableGroup23)
        Me.OptionalFieldTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.OptionalFieldName, Me.OptionalFieldValue, Me.OptionalFieldSite})
        Me.OptionalFieldTable.KeepTogether = False
        Me.OptionalFieldTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(7.650000095367432R))
        Me.OptionalFieldTable.Name = "OptionalFieldTable"
        TableGroup24.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup24.Name = "detailTableGroup"
        Me.OptionalFieldTable.RowGroups.Add(TableGroup24)
        Me.OptionalFieldTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        '
        'OptionalFieldName
        '
        Me.OptionalFieldName.Name = "OptionalFieldName"
        Me.OptionalFieldName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldName.Value = "=Fields.Name" & Global.Microsoft.VisualBasic.ChrW(9)
        '
        'OptionalFieldValue
        '
        Me.OptionalFieldValue.Name = "OptionalFieldValue"
        Me.OptionalFieldValue.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldValue.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldValue.Value = "=Fields.Value"
        '
        'OptionalFieldSite
        '
        Me.OptionalFieldSite.Name = "OptionalFieldSite"
        Me.OptionalFieldSite.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldSite.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldSite.Value = "=Fields.SiteName"
        '
        'OptionalFieldsHeader
        '
        Me.OptionalFieldsHeader.CanGrow = True
        Me.OptionalFieldsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(7.0R))
        Me.OptionalFieldsHeader.Multiline = False
        Me.OptionalFieldsHeader.Name = "OptionalFieldsHeader"
        Me.OptionalFieldsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.OptionalFieldsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.OptionalFieldsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.None
        Me.OptionalFieldsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.OptionalFieldsHeader.Style.Color = System.Drawing.Color.Navy
        Me.OptionalFieldsHeader.Style.Font.Bold = True
        Me.OptionalFieldsHeader.Style.Font.Name = "Arial"
        Me.OptionalFieldsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.OptionalFieldsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldsHeader.StyleName = ""
        Me.OptionalFieldsHeader.Value = "= My.Localize(""OptionalFields"")"
        '
        'Comment
        '
        Me.Comment.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.4999003410339355R), Telerik.Reporting.Drawing.Unit.Cm(4.800000190734863R))
        Me.Comment.Name = "Comment"
        Me.Comment.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.500100135803223R), Telerik.Reporting.Drawing.Unit.Cm(1.8000003099441528R))
        Me.Comment.Style.Color = System.Drawing.Color.Black
        Me.Comment.Style.Font.Bold = False
        Me.Comment.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.Comment.Value = "= My.PersonComment(Fields.Comment)"
        '
        'CommentHeader
        '
        Me.CommentHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.4999003410339355R), Telerik.Reporting.Drawing.Unit.Cm(4.199800491333008R))
        Me.CommentHeader.Name = "CommentHeader"
        Me.CommentHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.CommentHeader.Style.Color = System.Drawing.Color.Black
        Me.CommentHeader.Style.Font.Bold = True
        Me.CommentHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CommentHeader.Value = "=My.Localize(""Comments"")"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.Visible = False
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportImage, Me.ReportTitle})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(82.14961242675781R), Telerik.Reporting.Drawing.Unit.Pixel(50.0R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Style.Visible = True
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.700000047683716R), Telerik.Reporting.Drawing.Unit.Cm(0.5116667151451111R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(16.299999237060547R), Telerik.Reporting.Drawing.Unit.Cm(0.8999000191688538R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Style.Visible = True
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""PeopleInformationReport"")"
        '
        'labelsGroup
        '
        labelsGroup1.GroupFooter = Me.GroupFooter
        labelsGroup1.GroupHeader = Me.GroupHeader
        labelsGroup1.Name = "labelsGroup"
        '
        'PersonInformation
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageFooter, Me.ReportHeader, Me.PersonDetails, Me.PageHeader})
        Me.Name = "PersonInformation"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.Transparent
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        DirectCast(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its ItemDataBinding handler re-binds OptionalFieldTable, CredentialTable and GroupTable for
    ''' each person row. A new nested table that should show per-person rows needs its own Select
    ''' there.
    ''' </summary>
    Friend WithEvents PersonDetails As Telerik.Reporting.DetailSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents PersonType As Telerik.Reporting.TextBox
    Friend WithEvents PersonExtendedEntry As Telerik.Reporting.CheckBox
    Friend WithEvents PersonActive As Telerik.Reporting.CheckBox
    ''' <summary>
    ''' Its value falls back to My.DefaultImage() when Fields.Contents is null, and the image is
    ''' stretched to 4.5 × 6 cm.
    ''' </summary>
    Friend WithEvents PersonPicture As Telerik.Reporting.PictureBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    ''' <summary>
    ''' It sits at 7.65 cm, between OptionalFieldsHeader at 7.0 cm and CredentialsHeader at 8.8 cm.
    ''' Because KeepTogether is False, a long list may split across pages.
    ''' </summary>
    Friend WithEvents OptionalFieldTable As Telerik.Reporting.Table
    Friend WithEvents OptionalFieldName As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldValue As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldSite As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldsHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The five body columns add up to the 19 cm report width: 4.63 + 1.55 + 4.44 + 1.66 + 6.72.
    ''' Rows 0 to 2 sit under the detail group (number, type and name; then site, validity and use
    ''' limit; then GroupTable spanning all five columns), so they repeat for each credential. Row 3
    ''' is a hidden 0.2 cm spacer in a separate group.
    ''' </summary>
    Friend WithEvents CredentialTable As Telerik.Reporting.Table
    ''' <summary>
    ''' A conditional rule recolours this text when Fields.IsActive equals False.
    ''' </summary>
    Friend WithEvents CredentialNumber As Telerik.Reporting.TextBox
    Friend WithEvents CredentialType As Telerik.Reporting.TextBox
    Friend WithEvents CredentialName As Telerik.Reporting.TextBox
    Friend WithEvents CredentialTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentailNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents EmptySpace1 As Telerik.Reporting.TextBox
    Friend WithEvents EmptySpace2 As Telerik.Reporting.TextBox
    ''' <summary>
    ''' It is nested in CredentialTable row 2, so ReportItem.DataObject in its filters is the
    ''' current credential row. A group row is shown only when both its SiteID and its CredentialID
    ''' match. Its height is a 0.2 cm hidden header plus the 0.6 cm GroupAccessHeader plus a 0.6 cm
    ''' body row, which gives 1.4 cm and equals that host row.
    ''' </summary>
    Friend WithEvents GroupTable As Telerik.Reporting.Table
    Friend WithEvents CredentialsHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' GroupName spans columns 1 to 3, so its width is 14.694 + 2.428 + 0.386 = 17.508 cm, the same
    ''' as GroupAccessHeader above it.
    ''' </summary>
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn4 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn3 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn1 As Telerik.Reporting.TextBox
    Friend WithEvents GroupAccessHeader As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn2 As Telerik.Reporting.TextBox
    Friend WithEvents CredentialSiteName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' It is hidden unless Fields.IsTemporary is True, and CanGrow lets long validity text add
    ''' height to the row.
    ''' </summary>
    Friend WithEvents CredentialValid As Telerik.Reporting.TextBox
    ''' <summary>
    ''' It uses the same IsTemporary rule as CredentialValid, so the use limit shows only for
    ''' temporary credentials.
    ''' </summary>
    Friend WithEvents CredentialLimited As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow1 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow2 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow3 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow4 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow5 As Telerik.Reporting.TextBox
    Friend WithEvents Comment As Telerik.Reporting.TextBox
    Friend WithEvents CommentHeader As Telerik.Reporting.TextBox

    ''' <summary>
    ''' Each of these tables must have a PersonID column for the per-person Select.
    ''' </summary>
    Public Property OptionalFields As System.Data.DataTable
    ''' <summary>
    ''' It drives CredentialTable. When it is Nothing, CredentialGroups is ignored too, because
    ''' GroupTable is bound only inside the Credentials check.
    ''' </summary>
    Public Property Credentials As System.Data.DataTable
    ''' <summary>
    ''' The rows also need SiteID, CredentialID and GroupName for the GroupTable filters and cell.
    ''' </summary>
    Public Property CredentialGroups As System.Data.DataTable

    ''' <summary>
    ''' Runs once per person, before the detail section binds. The three tables hold rows for all
    ''' people, so each nested table gets only the current PersonID's rows. The data row must have a
    ''' PersonID column that converts to a Guid.
    ''' </summary>
    Private Sub detail_ItemDataBinding(sender As Object, e As System.EventArgs) Handles PersonDetails.ItemDataBinding
        ' Get from the sender object the current instance of the detail section.
        ' When the report is processed, these objects or members are mapped to the actual processing section.
        Dim detailSection As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        ' TryCast gives Nothing for any other sender, and then no nested table is re-bound.
        If (detailSection Is Nothing) Then
            Return
        End If

        ' Access the raw data object, in this example DataRowView
        Dim CardholderID As Guid = detailSection.DataObject.RawData.Row("PersonID")
        ' Modify the data item - pass the original data source to a filter expression
        If OptionalFields IsNot Nothing Then
            ' DataTable.Select needs the Guid quoted in the filter string. When OptionalFields is
            ' Nothing, the table's DataSource is left as it was.
            OptionalFieldTable.DataSource = OptionalFields.Select(String.Format("PersonID = '{0}'", CardholderID), Nothing)
        End If
        If Credentials IsNot Nothing Then
            ' Select returns a new DataRow array. A person with no credentials gets an empty
            ' array, which leaves the table with no rows.
            CredentialTable.DataSource = Credentials.Select(String.Format("PersonID = '{0}'", CardholderID), Nothing)
            ' Without group data the nested table is hidden, and credential rows still render.
            If CredentialGroups Is Nothing Then
                ' Visibility is set on both branches because this one definition item is reused
                ' for every person, so a value left from an earlier binding would otherwise carry
                ' over.
                GroupTable.Visible = False
            Else
                GroupTable.Visible = True
                ' Only the PersonID match happens here. The table's own filters then compare each
                ' row's CStr of SiteID and CredentialID with
                ' My.PersonInformationGroupTableFilter(ReportItem.DataObject, ...), once per
                ' credential row.
                GroupTable.DataSource = CredentialGroups.Select(String.Format("PersonID = '{0}'", CardholderID), Nothing)
            End If
        End If
    End Sub

End Class
