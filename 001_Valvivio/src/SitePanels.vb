''' <summary>
''' One detail band per unit; the communication fields are stacked in the same places and shown or
''' hidden by Fields.CommsType.
''' </summary>
Public Class SitePanels
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Builds a portrait, zero-margin, 19 cm wide Letter report. A header section holds a localized
    ''' title between two rules, and a detail section is bound to each data row's Fields. Captions
    ''' come from My.Localize, and coded values pass through helpers such as My.PanelType and
    ''' My.PanelCommunicationType. Each item's visibility is set per row by its own
    ''' ConditionalFormatting rule.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PanelName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Hidden when AntiPassbackMode is null, as are the executive checkbox and subreport.
    ''' </summary>
    Friend WithEvents AntiPassBackHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Server and port rows have no rule, so they print for every CommsType.
    ''' </summary>
    Friend WithEvents CommsServer As Telerik.Reporting.TextBox
    Friend WithEvents CommsServerHeader As Telerik.Reporting.TextBox
    Friend WithEvents Firmware As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shares its slot with CommsBaudRate and CommsMasterPanel; only one shows, for CommsType 1, 0
    ''' and 2 respectively.
    ''' </summary>
    Friend WithEvents CommsIPAddress As Telerik.Reporting.TextBox
    Friend WithEvents PanelPassword As Telerik.Reporting.TextBox
    Friend WithEvents SerialNumber As Telerik.Reporting.TextBox
    Friend WithEvents PanelType As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents CommsIPAddressHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommunicationHeader As Telerik.Reporting.TextBox
    Friend WithEvents SubReportExecutiveGroups As Telerik.Reporting.SubReport
    Friend WithEvents ReportHeaderSection As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    ''' <summary>
    ''' Starts hidden, and its rule turns it visible when AntiPassbackMode is not null, the reverse
    ''' of the header's hide rule.
    ''' </summary>
    Friend WithEvents AntiPassbackGlobalExecutive As Telerik.Reporting.CheckBox
    Friend WithEvents CommsPortHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommsPort As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Hidden unless CommsType is 0. For example, CommsType 1 makes the NotEqual filter true, so
    ''' this hides and the IP pair fills the 4.8 cm row instead.
    ''' </summary>
    Friend WithEvents CommsBaudRateHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Any stored rate other than 0 prints as 115200, so 0 gives 57600 and 1 or 2 give 115200.
    ''' </summary>
    Friend WithEvents CommsBaudRate As Telerik.Reporting.TextBox
    ''' <summary>
    ''' If CommsType is none of 0, 1 or 2, the baud, IP and master boxes all hide, leaving the 4.8
    ''' cm slot empty.
    ''' </summary>
    Friend WithEvents CommsMasterPanel As Telerik.Reporting.TextBox
    Friend WithEvents CommsMasterPanelHeader As Telerik.Reporting.TextBox
    Friend WithEvents PanelTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents SerialNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents PanelPasswordHeader As Telerik.Reporting.TextBox
    Friend WithEvents FirmwareHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The value beside it is formatted by My.AESKeyLength from Fields.EncryptionLength.
    ''' </summary>
    Friend WithEvents CommsEncryptionLengthHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommsEncryptionLength As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Receiver, failover and encryption fields appear only for CommsType 2.
    ''' </summary>
    Friend WithEvents CommsReceiverIP As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Receiver sits on the 3.6 cm row and failover on the 4.2 cm row, in the 9–19 cm column beside
    ''' server and port.
    ''' </summary>
    Friend WithEvents CommsReceiverIPHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommsFailoverIP As Telerik.Reporting.TextBox
    Friend WithEvents CommsFailoverIPHeader As Telerik.Reporting.TextBox

    ''' <summary>
    ''' All items, rules and styles are created here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule10, FormattingRule11, FormattingRule12, FormattingRule13, FormattingRule14, FormattingRule15 As Telerik.Reporting.Drawing.FormattingRule
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule4 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule5, FormattingRule6, FormattingRule7, FormattingRule8, FormattingRule9 As Telerik.Reporting.Drawing.FormattingRule
        Dim InstanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        FormattingRule5 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule6 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule7 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule8 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule9 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule10 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule11 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule12 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule13 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule14 = New Telerik.Reporting.Drawing.FormattingRule()
        FormattingRule15 = New Telerik.Reporting.Drawing.FormattingRule()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.CommsIPAddressHeader = New Telerik.Reporting.TextBox()
        Me.CommunicationHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.PanelName = New Telerik.Reporting.TextBox()
        Me.AntiPassBackHeader = New Telerik.Reporting.TextBox()
        Me.CommsServer = New Telerik.Reporting.TextBox()
        Me.CommsServerHeader = New Telerik.Reporting.TextBox()
        Me.Firmware = New Telerik.Reporting.TextBox()
        Me.CommsIPAddress = New Telerik.Reporting.TextBox()
        Me.PanelPassword = New Telerik.Reporting.TextBox()
        Me.SerialNumber = New Telerik.Reporting.TextBox()
        Me.PanelType = New Telerik.Reporting.TextBox()
        Me.SubReportExecutiveGroups = New Telerik.Reporting.SubReport()
        Me.AntiPassbackGlobalExecutive = New Telerik.Reporting.CheckBox()
        Me.CommsPortHeader = New Telerik.Reporting.TextBox()
        Me.CommsPort = New Telerik.Reporting.TextBox()
        Me.CommsBaudRateHeader = New Telerik.Reporting.TextBox()
        Me.CommsBaudRate = New Telerik.Reporting.TextBox()
        Me.CommsMasterPanel = New Telerik.Reporting.TextBox()
        Me.CommsMasterPanelHeader = New Telerik.Reporting.TextBox()
        Me.PanelTypeHeader = New Telerik.Reporting.TextBox()
        Me.SerialNumberHeader = New Telerik.Reporting.TextBox()
        Me.PanelPasswordHeader = New Telerik.Reporting.TextBox()
        Me.FirmwareHeader = New Telerik.Reporting.TextBox()
        Me.CommsEncryptionLengthHeader = New Telerik.Reporting.TextBox()
        Me.CommsEncryptionLength = New Telerik.Reporting.TextBox()
        Me.CommsReceiverIP = New Telerik.Reporting.TextBox()
        Me.CommsReceiverIPHeader = New Telerik.Reporting.TextBox()
        Me.CommsFailoverIP = New Telerik.Reporting.TextBox()
        Me.CommsFailoverIPHeader = New Telerik.Reporting.TextBox()
        Me.ReportHeaderSection = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'CommsIPAddressHeader
        '
        Me.CommsIPAddressHeader.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=1"))
        FormattingRule1.Style.Visible = False
        Me.CommsIPAddressHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.CommsIPAddressHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5000001788139343R), Telerik.Reporting.Drawing.Unit.Cm(4.800200462341309R))
        Me.CommsIPAddressHeader.Name = "CommsIPAddressHeader"
        Me.CommsIPAddressHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsIPAddressHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsIPAddressHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsIPAddressHeader.Style.Visible = True
        Me.CommsIPAddressHeader.StyleName = "Caption"
        Me.CommsIPAddressHeader.Value = "= My.Localize(""IPAddress"")"
        '
        'CommunicationHeader
        '
        Me.CommunicationHeader.CanGrow = True
        Me.CommunicationHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(2.799999475479126R))
        Me.CommunicationHeader.Name = "CommunicationHeader"
        Me.CommunicationHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.49989891052246R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommunicationHeader.Style.Color = System.Drawing.Color.Navy
        Me.CommunicationHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.CommunicationHeader.StyleName = "Caption"
        Me.CommunicationHeader.Value = "= My.Localize(""Communication"") + "":  "" + My.PanelCommunicationType(Fields.CommsType)"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(5.800001621246338R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PanelName, Me.AntiPassBackHeader, Me.CommsServer, Me.CommsServerHeader, Me.Firmware, Me.CommsIPAddress, Me.PanelPassword, Me.SerialNumber, Me.PanelType, Me.SubReportExecutiveGroups, Me.AntiPassbackGlobalExecutive, Me.CommunicationHeader, Me.CommsIPAddressHeader, Me.CommsPortHeader, Me.CommsPort, Me.CommsBaudRateHeader, Me.CommsBaudRate, Me.CommsMasterPanel, Me.CommsMasterPanelHeader, Me.PanelTypeHeader, Me.SerialNumberHeader, Me.PanelPasswordHeader, Me.FirmwareHeader, Me.CommsEncryptionLengthHeader, Me.CommsEncryptionLength, Me.CommsReceiverIP, Me.CommsReceiverIPHeader, Me.CommsFailoverIP, Me.CommsFailoverIPHeader})
        Me.Detail.Name = "Detail"
        '
        'PanelName
        '
        Me.PanelName.CanGrow = True
        Me.PanelName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999046325684R))
        Me.PanelName.Name = "PanelName"
        Me.PanelName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PanelName.Style.Font.Bold = True
        Me.PanelName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.PanelName.StyleName = "Data"
        Me.PanelName.Value = "= Fields.Name"
        '
        'AntiPassBackHeader
        '
        Me.AntiPassBackHeader.CanGrow = True
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("= Fields.AntiPassbackMode Is Null", Telerik.Reporting.FilterOperator.Equal, "= True"))
        FormattingRule2.Style.Visible = False
        Me.AntiPassBackHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule2})
        Me.AntiPassBackHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(5.600000381469727R))
        Me.AntiPassBackHeader.Name = "AntiPassBackHeader"
        Me.AntiPassBackHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AntiPassBackHeader.Style.Color = System.Drawing.Color.Navy
        Me.AntiPassBackHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.AntiPassBackHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.AntiPassBackHeader.StyleName = "Caption"
        Me.AntiPassBackHeader.Value = "= My.Localize(""Antipassback"") + "":  "" + My.AntiPassbackMode(Fields.AntiPassbackMode)"
        '
        'CommsServer
        '
        Me.CommsServer.CanGrow = True
        Me.CommsServer.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(3.6002004146575928R))
        Me.CommsServer.Name = "CommsServer"
        Me.CommsServer.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsServer.StyleName = "Data"
        Me.CommsServer.Value = "= Fields.CommsName"
        '
        'CommsServerHeader
        '
        Me.CommsServerHeader.CanGrow = True
        Me.CommsServerHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(3.6002004146575928R))
        Me.CommsServerHeader.Name = "CommsServerHeader"
        Me.CommsServerHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsServerHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsServerHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsServerHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.CommsServerHeader.StyleName = "Caption"
        Me.CommsServerHeader.Value = "= My.Localize(""Server"")"
        '
        'Firmware
        '
        Me.Firmware.CanGrow = True
        Me.Firmware.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.0R), Telerik.Reporting.Drawing.Unit.Cm(1.9999996423721313R))
        Me.Firmware.Name = "Firmware"
        Me.Firmware.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Firmware.StyleName = "Data"
        Me.Firmware.Value = "=Fields.FirmwareVersion"
        '
        'CommsIPAddress
        '
        Me.CommsIPAddress.CanGrow = True
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=1"))
        FormattingRule3.Style.Visible = False
        Me.CommsIPAddress.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3})
        Me.CommsIPAddress.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(4.800600528717041R))
        Me.CommsIPAddress.Name = "CommsIPAddress"
        Me.CommsIPAddress.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsIPAddress.Style.Visible = True
        Me.CommsIPAddress.StyleName = "Data"
        Me.CommsIPAddress.Value = "=Fields.CommsIPAddress"
        '
        'PanelPassword
        '
        Me.PanelPassword.CanGrow = True
        Me.PanelPassword.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(1.9999996423721313R))
        Me.PanelPassword.Name = "PanelPassword"
        Me.PanelPassword.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PanelPassword.StyleName = "Data"
        Me.PanelPassword.Value = "=Fields.Password"
        '
        'SerialNumber
        '
        Me.SerialNumber.CanGrow = True
        Me.SerialNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(1.9999996423721313R))
        Me.SerialNumber.Name = "SerialNumber"
        Me.SerialNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SerialNumber.StyleName = "Data"
        Me.SerialNumber.Value = "=Fields.SerialNumber"
        '
        'PanelType
        '
        Me.PanelType.CanGrow = True
        Me.PanelType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5000001788139343R), Telerik.Reporting.Drawing.Unit.Cm(1.9999996423721313R))
        Me.PanelType.Name = "PanelType"
        Me.PanelType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PanelType.StyleName = "Data"
        Me.PanelType.Value = "= My.PanelType(Fields.Type)"
        '
        'SubReportExecutiveGroups
        '
        FormattingRule4.Filters.Add(New Telerik.Reporting.Filter("= Fields.AntiPassbackMode Is Null", Telerik.Reporting.FilterOperator.Equal, "= False"))
        FormattingRule4.Style.Visible = True
        Me.SubReportExecutiveGroups.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule4})
        Me.SubReportExecutiveGroups.KeepTogether = False
        Me.SubReportExecutiveGroups.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(5.7000017166137695R))
        Me.SubReportExecutiveGroups.Name = "SubReportExecutiveGroups"
        InstanceReportSource1.ReportDocument = Nothing
        Me.SubReportExecutiveGroups.ReportSource = InstanceReportSource1
        Me.SubReportExecutiveGroups.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportExecutiveGroups.Style.Visible = False
        '
        'AntiPassbackGlobalExecutive
        '
        FormattingRule5.Filters.Add(New Telerik.Reporting.Filter("= Fields.AntiPassbackMode Is Null", Telerik.Reporting.FilterOperator.Equal, "= False"))
        FormattingRule5.Style.Visible = True
        Me.AntiPassbackGlobalExecutive.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule5})
        Me.AntiPassbackGlobalExecutive.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(5.600001811981201R))
        Me.AntiPassbackGlobalExecutive.Name = "AntiPassbackGlobalExecutive"
        Me.AntiPassbackGlobalExecutive.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AntiPassbackGlobalExecutive.Style.Visible = False
        Me.AntiPassbackGlobalExecutive.StyleName = "Caption"
        Me.AntiPassbackGlobalExecutive.Text = "= My.Localize(""GlobalExecutiveAccess"")"
        Me.AntiPassbackGlobalExecutive.Value = "= Fields.AntiPassbackGlobalExecutive"
        '
        'CommsPortHeader
        '
        Me.CommsPortHeader.CanGrow = True
        Me.CommsPortHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(4.199999809265137R))
        Me.CommsPortHeader.Name = "CommsPortHeader"
        Me.CommsPortHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsPortHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsPortHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsPortHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.CommsPortHeader.Style.Visible = True
        Me.CommsPortHeader.StyleName = "Caption"
        Me.CommsPortHeader.Value = "= My.Localize(""Port"")"
        '
        'CommsPort
        '
        Me.CommsPort.CanGrow = True
        Me.CommsPort.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(4.199999809265137R))
        Me.CommsPort.Name = "CommsPort"
        Me.CommsPort.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsPort.Style.Visible = True
        Me.CommsPort.StyleName = "Data"
        Me.CommsPort.Value = "= Fields.CommsPort"
        '
        'CommsBaudRateHeader
        '
        Me.CommsBaudRateHeader.CanGrow = True
        FormattingRule6.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=0"))
        FormattingRule6.Style.Visible = False
        Me.CommsBaudRateHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule6})
        Me.CommsBaudRateHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5000001788139343R), Telerik.Reporting.Drawing.Unit.Cm(4.80019998550415R))
        Me.CommsBaudRateHeader.Name = "CommsBaudRateHeader"
        Me.CommsBaudRateHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsBaudRateHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsBaudRateHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsBaudRateHeader.Style.Visible = True
        Me.CommsBaudRateHeader.StyleName = "Caption"
        Me.CommsBaudRateHeader.Value = "= My.Localize(""BaudRate"")"
        '
        'CommsBaudRate
        '
        Me.CommsBaudRate.CanGrow = True
        FormattingRule7.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=0"))
        FormattingRule7.Style.Visible = False
        Me.CommsBaudRate.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule7})
        Me.CommsBaudRate.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(4.800600528717041R))
        Me.CommsBaudRate.Name = "CommsBaudRate"
        Me.CommsBaudRate.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsBaudRate.Style.Visible = True
        Me.CommsBaudRate.StyleName = "Data"
        Me.CommsBaudRate.Value = "=IIF(Fields.CommsBaudRate=0,""57600"",""115200"")"
        '
        'CommsMasterPanel
        '
        Me.CommsMasterPanel.CanGrow = True
        FormattingRule8.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule8.Style.Visible = False
        Me.CommsMasterPanel.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule8})
        Me.CommsMasterPanel.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(4.800600528717041R))
        Me.CommsMasterPanel.Name = "CommsMasterPanel"
        Me.CommsMasterPanel.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsMasterPanel.Style.Visible = True
        Me.CommsMasterPanel.StyleName = "Data"
        Me.CommsMasterPanel.Value = "=Fields.MasterSerialNumber"
        '
        'CommsMasterPanelHeader
        '
        Me.CommsMasterPanelHeader.CanGrow = True
        FormattingRule9.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule9.Style.Visible = False
        Me.CommsMasterPanelHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule9})
        Me.CommsMasterPanelHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R), Telerik.Reporting.Drawing.Unit.Cm(4.800199508666992R))
        Me.CommsMasterPanelHeader.Name = "CommsMasterPanelHeader"
        Me.CommsMasterPanelHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsMasterPanelHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsMasterPanelHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsMasterPanelHeader.Style.Visible = True
        Me.CommsMasterPanelHeader.StyleName = "Caption"
        Me.CommsMasterPanelHeader.Value = "= My.Localize(""MasterSerial"")"
        '
        'PanelTypeHeader
        '
        Me.PanelTypeHeader.CanGrow = True
        Me.PanelTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5000001788139343R), Telerik.Reporting.Drawing.Unit.Cm(1.3999996185302734R))
        Me.PanelTypeHeader.Name = "PanelTypeHeader"
        Me.PanelTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PanelTypeHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.PanelTypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.PanelTypeHeader.Style.Font.Bold = True
        Me.PanelTypeHeader.Style.Font.Name = "Arial"
        Me.PanelTypeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PanelTypeHeader.StyleName = "Caption"
        Me.PanelTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'SerialNumberHeader
        '
        Me.SerialNumberHeader.CanGrow = True
        Me.SerialNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(1.3999996185302734R))
        Me.SerialNumberHeader.Name = "SerialNumberHeader"
        Me.SerialNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SerialNumberHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.SerialNumberHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.SerialNumberHeader.Style.Font.Bold = True
        Me.SerialNumberHeader.Style.Font.Name = "Arial"
        Me.SerialNumberHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.SerialNumberHeader.StyleName = "Caption"
        Me.SerialNumberHeader.Value = "= My.Localize(""SerialNumber"")"
        '
        'PanelPasswordHeader
        '
        Me.PanelPasswordHeader.CanGrow = True
        Me.PanelPasswordHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3999996185302734R))
        Me.PanelPasswordHeader.Name = "PanelPasswordHeader"
        Me.PanelPasswordHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PanelPasswordHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.PanelPasswordHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.PanelPasswordHeader.Style.Font.Bold = True
        Me.PanelPasswordHeader.Style.Font.Name = "Arial"
        Me.PanelPasswordHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PanelPasswordHeader.StyleName = "Caption"
        Me.PanelPasswordHeader.Value = "= My.Localize(""Password"")"
        '
        'FirmwareHeader
        '
        Me.FirmwareHeader.CanGrow = True
        Me.FirmwareHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3999996185302734R))
        Me.FirmwareHeader.Name = "FirmwareHeader"
        Me.FirmwareHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.FirmwareHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.FirmwareHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.FirmwareHeader.Style.Font.Bold = True
        Me.FirmwareHeader.Style.Font.Name = "Arial"
        Me.FirmwareHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.FirmwareHeader.StyleName = "Caption"
        Me.FirmwareHeader.Value = "= My.Localize(""Firmware"")"
        '
        'CommsEncryptionLengthHeader
        '
        Me.CommsEncryptionLengthHeader.CanGrow = True
        FormattingRule10.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule10.Style.Visible = False
        Me.CommsEncryptionLengthHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule10})
        Me.CommsEncryptionLengthHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(4.799999713897705R))
        Me.CommsEncryptionLengthHeader.Name = "CommsEncryptionLengthHeader"
        Me.CommsEncryptionLengthHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsEncryptionLengthHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsEncryptionLengthHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsEncryptionLengthHeader.Style.Visible = True
        Me.CommsEncryptionLengthHeader.StyleName = "Caption"
        Me.CommsEncryptionLengthHeader.Value = "= My.Localize(""EncryptionLength"")"
        '
        'CommsEncryptionLength
        '
        Me.CommsEncryptionLength.CanGrow = True
        FormattingRule11.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule11.Style.Visible = False
        Me.CommsEncryptionLength.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule11})
        Me.CommsEncryptionLength.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(4.800200462341309R))
        Me.CommsEncryptionLength.Name = "CommsEncryptionLength"
        Me.CommsEncryptionLength.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsEncryptionLength.Style.Visible = True
        Me.CommsEncryptionLength.StyleName = "Data"
        Me.CommsEncryptionLength.Value = "= My.AESKeyLength(Fields.EncryptionLength)"
        '
        'CommsReceiverIP
        '
        Me.CommsReceiverIP.CanGrow = True
        FormattingRule12.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule12.Style.Visible = False
        Me.CommsReceiverIP.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule12})
        Me.CommsReceiverIP.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(3.5999999046325684R))
        Me.CommsReceiverIP.Name = "CommsReceiverIP"
        Me.CommsReceiverIP.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsReceiverIP.Style.Visible = True
        Me.CommsReceiverIP.StyleName = "Data"
        Me.CommsReceiverIP.Value = "=Fields.CommsReceiverIPAddress"
        '
        'CommsReceiverIPHeader
        '
        Me.CommsReceiverIPHeader.CanGrow = True
        FormattingRule13.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule13.Style.Visible = False
        Me.CommsReceiverIPHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule13})
        Me.CommsReceiverIPHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(3.5999999046325684R))
        Me.CommsReceiverIPHeader.Name = "CommsReceiverIPHeader"
        Me.CommsReceiverIPHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsReceiverIPHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsReceiverIPHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsReceiverIPHeader.Style.Visible = True
        Me.CommsReceiverIPHeader.StyleName = "Caption"
        Me.CommsReceiverIPHeader.Value = "= My.Localize(""ReceiverIP"")"
        '
        'CommsFailoverIP
        '
        Me.CommsFailoverIP.CanGrow = True
        FormattingRule14.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule14.Style.Visible = False
        Me.CommsFailoverIP.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule14})
        Me.CommsFailoverIP.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(4.1999993324279785R))
        Me.CommsFailoverIP.Name = "CommsFailoverIP"
        Me.CommsFailoverIP.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsFailoverIP.Style.Visible = True
        Me.CommsFailoverIP.StyleName = "Data"
        Me.CommsFailoverIP.Value = "=Fields.CommsFailoverIPAddress"
        '
        'CommsFailoverIPHeader
        '
        Me.CommsFailoverIPHeader.CanGrow = True
        FormattingRule15.Filters.Add(New Telerik.Reporting.Filter("= Fields.CommsType", Telerik.Reporting.FilterOperator.NotEqual, "=2"))
        FormattingRule15.Style.Visible = False
        Me.CommsFailoverIPHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule15})
        Me.CommsFailoverIPHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(4.199999809265137R))
        Me.CommsFailoverIPHeader.Name = "CommsFailoverIPHeader"
        Me.CommsFailoverIPHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommsFailoverIPHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CommsFailoverIPHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CommsFailoverIPHeader.Style.Visible = True
        Me.CommsFailoverIPHeader.StyleName = "Caption"
        Me.CommsFailoverIPHeader.Value = "= My.Localize(""FailoverIP"")"
        '
        'ReportHeaderSection
        '
        Me.ReportHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(1.5R)
        Me.ReportHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine1, Me.ReportTitle, Me.TitleLine2})
        Me.ReportHeaderSection.Name = "ReportHeaderSection"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""AccessControlUnits"")"
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'SitePanels
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail, Me.ReportHeaderSection})
        Me.Name = "SitePanels"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Navy
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule3.Style.Font.Bold = True
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        StyleRule4.Style.Color = System.Drawing.Color.Navy
        StyleRule4.Style.Font.Bold = True
        StyleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        StyleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3, StyleRule4})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
