Imports System.Threading
Imports Valvivio.ResourceTools

Partial Public Class CumulativeHoursReport

    ''' <summary>
    ''' Checks the page before a run or an export and reads the report period into StartReport and
    ''' EndReport. The checks run in the order connection, permission, sites, people, readers,
    ''' period; the first failure shows its message and returns False.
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

        If SiteGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Return False
        End If

        If PeopleGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectPeople"), Title)
            Return False
        End If

        ' Hours are counted from an in reader to an out reader, so both are needed.
        If ReaderInGridView.SelectedItems.Count = 0 OrElse ReaderOutGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(CStr(LocalizationExtension.GetResource("PleaseSelectInAndOutReader", Nothing)), Title)
            Return False
        End If

        If FromTime.SelectedTime Is Nothing OrElse ToTime.SelectedTime Is Nothing Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Title)
            Return False
        End If
        Dim fromTimeOfDay As TimeSpan = FromTime.SelectedTime.Value
        Dim toTimeOfDay As TimeSpan = ToTime.SelectedTime.Value

        ' The period's days come from the checked period button; the times of day from the time
        ' pickers. One Day uses the From date for both ends.
        Select Case True
            Case DateRangeRadioButton.IsChecked, OneDayRadioButton.IsChecked
                If FromDateTime.SelectedValue Is Nothing OrElse ToDateTime.SelectedValue Is Nothing Then
                    DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Title)
                    Return False
                End If
                StartReport = FromDateTime.SelectedValue.Value.Date.Add(fromTimeOfDay)
                If OneDayRadioButton.IsChecked Then
                    EndReport = FromDateTime.SelectedValue.Value.Date.Add(toTimeOfDay)
                Else
                    EndReport = ToDateTime.SelectedValue.Value.Date.Add(toTimeOfDay)
                End If
            Case LastDaysRadioButton.IsChecked
                Dim days As Integer
                If Not Integer.TryParse(DayPicker.Text, days) OrElse days > (Date.Today - Date.MinValue).Days Then
                    DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Title)
                    Return False
                End If
                StartReport = Date.Today.AddDays(-days).Add(fromTimeOfDay)
                EndReport = Date.Today.Add(toTimeOfDay)
            Case Else
                DisplayErrorMessage(Utils.GetResource("PleaseSelectReportPeriod"), Title)
                Return False
        End Select

        If StartReport > EndReport Then
            DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Title)
            Return False
        End If

        Return True
    End Function

End Class
