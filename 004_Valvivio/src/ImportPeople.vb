Imports System.Data.Common

Public Class ImportPeople

    ''' <summary>
    ''' Saves the whole batch in one transaction. Returns False when no connection could be opened,
    ''' and True only after commit. Other failures are rethrown.
    ''' </summary>
    Public Shared Function Save(ByVal importedPeople As List(Of ImportPerson), ByVal importSites As List(Of Site)) As Boolean

        'Check if we can connect to the SQL server
        If DAL.DbExtensions.DatabaseState.CanConnect = False Then Return False


        ' The current principal must be a ValvivioPrincipal. Its ID is stored with every person
        ' saved, and its People list is refreshed after a successful save.
        Dim p As ValvivioPrincipal = Threading.Thread.CurrentPrincipal
        Dim fullName As String = Environment.MachineName

        Dim loggingLevel As Enums.LoggingLevel = ApplicationSettings.LoggingLevel

        Dim saved As Boolean = False

        Using ts As DbConnection = DAL.Common.GetNewConnectionNoSQLServerCheck

            Try
                ts.Open()

            Catch ex As Exception 'Should catch sql-, invalid operation, timeout etc.
                ErrorManagement.LogError(ex.ToString)
                ' Later calls will return False at the first check, without trying to open a
                ' connection.
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return False
            End Try

            'Start Transaction
            Using t As DbTransaction = ts.BeginTransaction
                'Try to Save
                Try

                    'Save our People
                    For Each ip As ImportPerson In importedPeople
                        DAL.ImportPeople.SavePerson(ip, p.ID, fullName, loggingLevel, t)
                    Next

                    DAL.ImportPeople.ImportUpload(importSites, t)

                    'Mark ePlex doors dirty if saving the first person of type EPLEX
                    If importedPeople.FirstOrDefault IsNot Nothing AndAlso importedPeople.FirstOrDefault.PersonType.EPlexPersonType <> Enums.EPlexPersonTypes.NotUsed Then

                        For Each s As Site In importSites

                            ' For this site, this collects the IDs of ePlex groups assigned across
                            ' every credential of every person. Duplicates are kept when several
                            ' credentials share a group.
                            DAL.DeviceStatus.MarkEPlexDoorDirty(t, (From c As ImportCredential In importedPeople.SelectMany(Function(x) x.Credentials)
                                                                   From csg As ImportCredentialSiteGroups In c.CredentialSiteGroups.Where(Function(x) x.Site = s)
                                                                   From ag As Group In csg.AssignedGroups.Where(Function(x) x.IsEPlex)
                                                                   Select ag.ID).ToList, s)
                        Next

                    End If

                    'If we got here, then we can commit our changes
                    t.Commit()

                    ' This is set only after Commit succeeds, so the refresh below never runs for
                    ' a rolled-back save.
                    saved = True

                Catch dbCon As DBConcurrencyException

                    t.Rollback()
                    ' Concurrency conflicts are not logged here; the caller gets
                    ' ValvivioConcurrencyException instead.
                    Throw New ValvivioConcurrencyException

                Catch sqlEx As SqlClient.SqlException ' Low level exception when DB is not availble. Should not occur as connection is tested right before saving.
                    ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, sqlEx.ToString, sqlEx.StackTrace))
                    DAL.DbExtensions.DatabaseState.CanConnect = False
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), sqlEx)

                Catch ex As Exception

                    t.Rollback()
                    ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)

                End Try
            End Using

        End Using

        'Did we save our People?
        If saved Then
            p.People.Refresh(False)
        End If

        Return saved

    End Function
End Class
