Imports System.Data.Common

''' <summary>
''' The person types and optional field definitions every part of the program shares, each made
''' on first use.
''' </summary>
Partial Public Class ApplicationSettings

    Private Shared _personTypes As Model.PersonTypeList
    Private Shared _commonOptionalFields As OptionalFieldList
    Private Shared _siteOptionalFields As OptionalFieldList

    Public Shared ReadOnly Property PersonTypes As Model.PersonTypeList
        Get
            SyncLock _listsLock
                If _personTypes Is Nothing Then _personTypes = New Model.PersonTypeList
            End SyncLock
            Return _personTypes
        End Get
    End Property

    ''' <summary>
    ''' The optional fields every person has.
    ''' </summary>
    Public Shared ReadOnly Property CommonOptionalFields As OptionalFieldList
        Get
            SyncLock _listsLock
                If _commonOptionalFields Is Nothing Then _commonOptionalFields = New OptionalFieldList(True)
            End SyncLock
            Return _commonOptionalFields
        End Get
    End Property

    ''' <summary>
    ''' The optional fields sites may use; each site lists its own in Site.OptionalFields.
    ''' </summary>
    Public Shared ReadOnly Property SiteOptionalFields As OptionalFieldList
        Get
            SyncLock _listsLock
                If _siteOptionalFields Is Nothing Then _siteOptionalFields = New OptionalFieldList(False)
            End SyncLock
            Return _siteOptionalFields
        End Get
    End Property

    ''' <summary>
    ''' Validates and writes the common and the site optional field definitions in one
    ''' transaction. Invalid fields raise ValvivioValidationException and nothing is written; a
    ''' failed write leaves the changes pending.
    ''' </summary>
    Public Shared Sub SaveOptionalFields()
        Dim errors As New List(Of ValvivioValidationError)
        CommonOptionalFields.Validate(errors)
        SiteOptionalFields.Validate(errors)
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    CommonOptionalFields.Save(transaction)
                    SiteOptionalFields.Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch ex As Exception
                    transaction.Rollback()
                    ErrorManagement.LogError(ex.ToString)
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using

        CommonOptionalFields.AcceptChanges()
        SiteOptionalFields.AcceptChanges()
    End Sub

End Class
