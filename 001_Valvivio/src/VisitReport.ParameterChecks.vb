Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Partial Public Class VisitReport

    ''' <summary>
    ''' Checks the page before a run or an export and reads its choices into ReportType,
    ''' VisitStatus, StartReport, EndReport and ReportOptionalField. The first failure shows its
    ''' message and returns False.
    ''' </summary>
    Private Function ParametersCorrect() As Boolean
        If Not DbExtensions.DatabaseState.CanConnect Then
            DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then
            DisplayErrorMessage(String.Format(CStr(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing)), Title), Title)
            Return False
        End If

        ' The report kinds in the order ReportViewerPage numbers them.
        Select Case True
            Case SingleVisitRadioButton.IsChecked : ReportType = 0
            Case ReturningVisitsRadioButton.IsChecked : ReportType = 1
            Case TotalByMonthRadioButton.IsChecked : ReportType = 2
            Case TotalByWeekRadioButton.IsChecked : ReportType = 3
            Case ListAllVisitorsRadioButton.IsChecked : ReportType = 4
            Case Else
                DisplayErrorMessage(Utils.GetResource("PleaseSelectReport"), Title)
                Return False
        End Select

        ' The first entry of the status box stands for every status.
        VisitStatus = CType(VisitStatusComboBox.SelectedIndex - 1, VisitStatus)

        If FromDate.SelectedValue Is Nothing OrElse ToDate.SelectedValue Is Nothing Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Title)
            Return False
        End If
        StartReport = FromDate.SelectedValue.Value
        EndReport = ToDate.SelectedValue.Value
        If StartReport > EndReport Then
            DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Title)
            Return False
        End If

        ' A field chosen on an earlier run is not kept once the option is unchecked.
        ReportOptionalField = Nothing
        If IncludeOptionalField.IsChecked Then
            ReportOptionalField = TryCast(OptionalFieldsGridView.SelectedItem, OptionalField)
            If ReportOptionalField Is Nothing Then
                DisplayErrorMessage(Utils.GetResource("PleaseSelectOptionalField"), Title)
                Return False
            End If
        End If

        Return True
    End Function

End Class
