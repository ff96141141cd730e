Imports System.Security
Imports System.Windows
Imports Valvivio.ResourceTools

''' <summary>
''' The save and leave prompts shared by the site setup pages written around one site list
''' (Present3Setup, TimeZoneSetup, AssignTimeZones, SiteHolidaySetup, SiteOptionalFieldAssignment):
''' the same messages HardwareSetup shows for each outcome of a save.
''' </summary>
Friend Module SiteSetupPageHelper

    ''' <summary>
    ''' Runs save and returns True when it completed. A concurrency conflict asks whether to take
    ''' the stored values (refresh keeping nothing) or to keep the changes and save again.
    ''' </summary>
    Friend Function SaveWithMessages(ByVal title As String, ByVal save As Action, ByVal refresh As Action(Of Boolean)) As Boolean
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        Using New WaitCursor
            Try
                save()
                Return True
            Catch ex As SecurityException
                MessageBox.Show(String.Format(CStr(GetResource("NoPermissionToEdit", Nothing)), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioValidationException
                MessageBox.Show(ex.Message, title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                If MessageBox.Show(CStr(GetResource("ConcurrencyExceptionMessage", Nothing)), CStr(GetResource("ConcurrencyExceptionTitle", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                    refresh(False)
                Else
                    refresh(True)
                    Return SaveWithMessages(title, save, refresh)
                End If
            Catch ex As ItemAlreadyDeleted
                MessageBox.Show(CStr(GetResource("DevicesDeleted", Nothing)), CStr(GetResource("ItemDeleted", Nothing)), MessageBoxButton.OK, MessageBoxImage.Asterisk)
                refresh(False)
            Catch ex As NoLicensesAvailableException
                MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                MessageBox.Show(CStr(GetResource("SaveError", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                ErrorManagement.LogError(ex.ToString)
            End Try
        End Using
        Return False
    End Function

    ''' <summary>
    ''' True when leaving is allowed: nothing changed, the changes were dropped, or they were saved.
    ''' </summary>
    Friend Function ConfirmLeaving(ByVal name As String, ByVal wasModified As Boolean, ByVal save As Func(Of Boolean), ByVal rejectChanges As Action) As Boolean
        If Not wasModified Then Return True
        Select Case MessageBox.Show(String.Format(CStr(GetResource("SaveChangesToQuestion", Nothing)), name), CStr(GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
            Case MessageBoxResult.Yes
                Return save()
            Case MessageBoxResult.No
                Using New WaitCursor
                    rejectChanges()
                End Using
                Return True
            Case Else
                Return False
        End Select
    End Function

End Module
