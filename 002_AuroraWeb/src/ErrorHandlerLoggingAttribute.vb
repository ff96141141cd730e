' MVC exception filter that runs the standard HandleErrorAttribute handling first, then logs the
' exception.
Imports System.Web.Mvc

Public Class ErrorHandlerLoggingAttribute
    Inherits HandleErrorAttribute

    Public Overrides Sub OnException(filterContext As System.Web.Mvc.ExceptionContext)

        MyBase.OnException(filterContext)
        ' ToString records the exception type, message and stack trace.
        Valvivio.ErrorManagement.LogError(filterContext.Exception.ToString)

    End Sub

End Class
