Imports System.Reflection
Imports System.Resources

Partial Public Class Utils

    Private Shared _regularExpressionResources As ResourceManager

    ''' <summary>
    ''' The patterns of RegularExpressions.resx (card formats, licence keys, e-mail addresses).
    ''' Created on first use like the other managers of this class; with the project import of
    ''' Valvivio.Utils callers name it without the class.
    ''' </summary>
    Public Shared ReadOnly Property RegularExpressionResources As ResourceManager
        Get
            If _regularExpressionResources Is Nothing Then
                _regularExpressionResources = New ResourceManager("Valvivio.RegularExpressions", Assembly.GetExecutingAssembly())
            End If
            Return _regularExpressionResources
        End Get
    End Property

End Class
