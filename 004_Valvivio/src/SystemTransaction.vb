Imports System.Data.Common

''' <summary>
''' One entry of the system log: what was done (the type and its description), to which objects,
''' at which site, by whom and from which workstation. An entry is written once, by Save; callers
''' that save inside a larger transaction call AcceptChanges after the commit or RejectChanges after
''' a rollback.
''' </summary>
Public Class SystemTransaction
    Implements IDisposable

#Region "Fields"
    Private _row As DataRow
    ''' <summary>
    ''' One SystemTransactionItems row per object, in the order the objects were given.
    ''' </summary>
    Private _itemRows As New List(Of DataRow)
    ''' <summary>
    ''' Set by AcceptChanges once the entry is in the database, so a second Save writes nothing.
    ''' </summary>
    Private _accepted As Boolean
#End Region

#Region "Properties"
    Public ReadOnly Property Type As Enums.SystemTransactionType
        Get
            Return CType(_row("Type"), Enums.SystemTransactionType)
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return CStr(_row("DescriptionFormat"))
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds the entry. The objects are the items the action concerned; the first one names the
    ''' entry's object type and, unless objectString is given, its object text. site may be Nothing
    ''' for actions outside any site. details, when given, follows the description on a new line.
    ''' </summary>
    Public Sub New(ByVal type As Enums.SystemTransactionType, ByVal description As String, ByVal objects As List(Of Object), ByVal site As Object,
                   Optional ByVal details As String = "", Optional ByVal objectString As String = Nothing)
        Dim firstObject As Object = If(objects IsNot Nothing AndAlso objects.Count > 0, objects(0), Nothing)
        Dim descriptionFormat As String = If(String.IsNullOrEmpty(details), description, String.Concat(description, Environment.NewLine, details))
        If objectString Is Nothing AndAlso firstObject IsNot Nothing Then objectString = firstObject.ToString

        _row = DAL.SystemTransaction.Create(type, ObjectID(site), descriptionFormat, ObjectTypeName(firstObject), objectString)

        If objects IsNot Nothing Then
            For position As Integer = 0 To objects.Count - 1
                If objects(position) IsNot Nothing Then
                    _itemRows.Add(DAL.SystemTransactionItems.Create(_row("ID"), ObjectTypeName(objects(position)), ObjectID(objects(position)), position))
                End If
            Next
        End If
    End Sub
#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Logs an action at once, on its own connection; see DAL.SystemTransaction.InsertNew.
    ''' </summary>
    Friend Shared Function InsertNew(ByVal type As Integer, ByVal objectType As Enums.ObjectType, ByVal objectID As Guid, ByVal siteID As Guid,
                                     ByVal transactionDate As DateTime, ByVal principalID As Guid, ByVal workstation As String,
                                     ByVal descriptionFormat As String, ByVal objectString As String) As Integer
        Return DAL.SystemTransaction.InsertNew(type, objectType, objectID, siteID, transactionDate, principalID, workstation, descriptionFormat, objectString)
    End Function

    ''' <summary>
    ''' The ID of a business object, or Guid.Empty for Nothing or an object without one.
    ''' </summary>
    Private Shared Function ObjectID(ByVal item As Object) As Guid
        If item Is Nothing Then Return Guid.Empty
        Dim idProperty As Reflection.PropertyInfo = item.GetType.GetProperty("ID", GetType(Guid))
        Return If(idProperty IsNot Nothing, CType(idProperty.GetValue(item, Nothing), Guid), Guid.Empty)
    End Function

    ''' <summary>
    ''' The log stores object types by their ObjectType name, which is the class name.
    ''' </summary>
    Private Shared Function ObjectTypeName(ByVal item As Object) As String
        Return If(item Is Nothing, String.Empty, item.GetType.Name)
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Writes the entry in a transaction of its own and accepts it. Nothing is written while the
    ''' database is marked unreachable; a failure is logged and marks it so.
    ''' </summary>
    Public Sub Save()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Exit Sub
        Try
            Using connection As DbConnection = DAL.Common.GetNewConnection
                connection.Open()
                Using transaction As DbTransaction = connection.BeginTransaction
                    Try
                        Save(transaction)
                        transaction.Commit()
                    Catch ex As Exception
                        transaction.Rollback()
                        Throw
                    End Try
                End Using
            End Using
            AcceptChanges()
        Catch ex As SqlClient.SqlException
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            DAL.DbExtensions.DatabaseState.CanConnect = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes the entry and its items inside the caller's transaction.
    ''' </summary>
    Public Sub Save(ByVal transaction As DbTransaction)
        If _accepted OrElse _row Is Nothing Then Exit Sub
        DAL.SystemTransaction.Save(_row, transaction)
        For Each itemRow As DataRow In _itemRows
            DAL.SystemTransactionItems.Save(itemRow, transaction)
        Next
    End Sub

    ''' <summary>
    ''' Marks the entry as stored, after the transaction that saved it was committed.
    ''' </summary>
    Public Sub AcceptChanges()
        _accepted = True
    End Sub

    ''' <summary>
    ''' After a rollback the entry counts as unsaved again, so a later Save writes it.
    ''' </summary>
    Public Sub RejectChanges()
        _accepted = False
    End Sub

    Public Overrides Function ToString() As String
        Return If(_row Is Nothing, String.Empty, Description)
    End Function
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _itemRows.Clear()
                _row = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Log entries gathered while a list is edited and written together with it.
''' </summary>
Public Class SystemTransactionList
    Inherits List(Of SystemTransaction)

    Public Sub Save(ByVal transaction As DbTransaction)
        For Each entry As SystemTransaction In Me
            entry.Save(transaction)
        Next
    End Sub

    Public Sub AcceptChanges()
        For Each entry As SystemTransaction In Me
            entry.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each entry As SystemTransaction In Me
            entry.RejectChanges()
        Next
    End Sub

End Class
