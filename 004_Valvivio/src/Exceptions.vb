''' <summary>
''' Thrown by Save when a business object fails validation; InvalidPropertyErrors lists the
''' failures and the message joins them, one per line.
''' </summary>
Public Class ValvivioValidationException
    Inherits Exception

    Private ReadOnly _invalidPropertyErrors As List(Of ValvivioValidationError)

    Public Sub New(ByVal invalidPropertyErrors As List(Of ValvivioValidationError))
        MyBase.New(String.Join(Environment.NewLine, invalidPropertyErrors.Select(Function(e) e.ErrorMessage)))
        _invalidPropertyErrors = invalidPropertyErrors
    End Sub

    Public ReadOnly Property InvalidPropertyErrors() As List(Of ValvivioValidationError)
        Get
            Return _invalidPropertyErrors
        End Get
    End Property

End Class

''' <summary>
''' A row changed or vanished in the database since it was loaded, so the save was rolled back.
''' </summary>
Public Class ValvivioConcurrencyException
    Inherits Exception
End Class

''' <summary>
''' The item was deleted in the database while it was being edited here.
''' </summary>
Public Class ItemAlreadyDeleted
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

''' <summary>
''' No licence of the kind needed is free; the message names the licence.
''' </summary>
Public Class NoLicensesAvailableException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

''' <summary>
''' The database could not be reached for an operation that needs it.
''' </summary>
Public Class ValvivioDatabaseConnectionLostException
    Inherits Exception
End Class

''' <summary>
''' A database maintenance operation failed.
''' </summary>
Public Class ValvivioDatabaseException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

''' <summary>
''' The database is older than this program, or carries no version, and has to be upgraded.
''' </summary>
Public Class ValvivioDatabaseVersionException
    Inherits Exception

    Public Sub New()
        MyBase.New(Utils.GetResource("DatabaseVersionIncorrect"))
    End Sub

End Class

''' <summary>
''' The database is newer than this program, which has to be updated.
''' </summary>
Public Class ValvivioClientOutOfDateException
    Inherits Exception
End Class

''' <summary>
''' A new password does not meet the complexity rule.
''' </summary>
Public Class PasswordComplexityException
    Inherits Exception

    Public Sub New()
        MyBase.New(Utils.GetDataValidationResource("PasswordComplexityCheckFailed"))
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

''' <summary>
''' The account is locked out after too many failed logins.
''' </summary>
Public Class FailedLoginAttemptsExceededException
    Inherits Exception

    Public Sub New()
        MyBase.New(Utils.GetDataValidationResource("FailedLoginAccountLockedOutException"))
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
