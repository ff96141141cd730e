Imports System.Data.Common
Imports System.Security

''' <summary>
''' The stored transaction reports of the installation.
''' </summary>
Public Class TransactionReportList
    Inherits HelperClasses.MTObservableCollection(Of TransactionReport)

    ''' <summary>
    ''' The base collection starts with the reports LoadReports reads, so the list is filled once,
    ''' at construction.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New(LoadReports())
    End Sub

    Private Shared Function LoadReports() As IEnumerable(Of TransactionReport)
        ' The table is filled first; each of its rows then becomes one TransactionReport, listed
        ' immediately rather than on first enumeration.
        DAL.TransactionReports.Populate()
        Return (From row As DataRow In DAL.TransactionReports.Rows() Select New TransactionReport(row)).ToList()
    End Function

    ''' <summary>
    ''' Deletes the report, with its filters, from the database and the list; needs the
    ''' CanRunReports role.
    ''' </summary>
    Public Sub Delete(ByVal report As TransactionReport)
        ' The role is checked before anything changes, so a refused caller alters neither database
        ' nor list.
        If Not Threading.Thread.CurrentPrincipal.IsInRole("CanRunReports") Then Throw New SecurityException()

        ' An unsaved report has no database row, so rejecting its changes is enough to drop it.
        If Not report.IsNew Then
            If Not DAL.DbExtensions.DatabaseState.CanConnect Then Throw New ValvivioDatabaseConnectionLostException()

            ' The report is marked deleted before connecting, so every failure path below must
            ' call RejectChanges to restore it.
            report.Delete()
            Using connection As DbConnection = DAL.Common.GetNewConnection()
                If Not DAL.Common.OpenConnection(connection) Then
                    report.RejectChanges()
                    Throw New ValvivioDatabaseConnectionLostException()
                End If
                Using transaction As DbTransaction = connection.BeginTransaction()
                    Try
                        report.Save(transaction)
                        transaction.Commit()
                    Catch ex As DBConcurrencyException
                        transaction.Rollback()
                        report.RejectChanges()
                        Throw New ValvivioConcurrencyException()
                    End Try
                End Using
            End Using
            ' Accepted only after the commit, so the deletion becomes final here.
            report.AcceptChanges()
        Else
            report.RejectChanges()
        End If

        Remove(report)
    End Sub

    ''' <summary>
    ''' Reloads the reports: those gone from the database leave the list, new ones join it.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        DAL.TransactionReports.Populate(keepChanges)

        ' A snapshot is iterated because Remove changes Items during the loop.
        For Each report As TransactionReport In Me.Items.ToList()
            If report._row.RowState = DataRowState.Detached Then Remove(report)
        Next
        For Each row As DataRow In DAL.TransactionReports.Rows().ToList()
            ' Row IDs are boxed, hence Object.Equals; for example, list {A,B} and table {B,C} adds
            ' only C.
            If Not Me.Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Add(New TransactionReport(row))
        Next
    End Sub

End Class
