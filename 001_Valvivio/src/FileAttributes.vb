Imports S = System
Imports System.Reflection

''' <summary>
''' Class for displaying File attributes from the AssemblyInfo
''' </summary>
Public Class FileAttributes
    ''' <summary>
    ''' Returns the Assembly Title
    ''' </summary>
    ''' <returns>The formatted text based on the Assembly Title or AssemblyName</returns>
    Public Shared ReadOnly Property AssemblyTitle() As String
        Get
            ' The title comes from AssemblyTitleAttribute only when its text is non-empty; VB's <>
            ' treats a Nothing Title like an empty one, so both fall through to the file-name
            ' fallback below.
            If _assemblyTitle Is Nothing Then
                ' Typed Object, so Length and indexing below are late-bound at run time;
                ' GetCustomAttributes returns an empty array when the attribute is absent.
                Dim attributes As Object =
                        Assembly.GetExecutingAssembly().GetCustomAttributes(
                            GetType(AssemblyTitleAttribute), False)

                If attributes.Length > 0 Then
                    Dim titleAttribute As AssemblyTitleAttribute =
                            CType(attributes(0), AssemblyTitleAttribute)
                    If titleAttribute.Title <> "" Then
                        _assemblyTitle = titleAttribute.Title
                    End If
                End If

                If _assemblyTitle Is Nothing Then
                    ' CodeBase is a file URI; GetFileNameWithoutExtension keeps its last segment
                    ' without the extension, so a code base ending in /Valvivio.exe gives
                    ' Valvivio.
                    _assemblyTitle = IO.Path.GetFileNameWithoutExtension(
                        Assembly.GetExecutingAssembly().CodeBase)
                End If
            End If

            Return _assemblyTitle
        End Get
    End Property

    Public Shared ReadOnly Property AssemblyVersion() As String
        Get
            If _assemblyVersion Is Nothing Then
                ' Takes the version from the assembly name, in its dotted ToString form, for
                ' example 1.2.0.0.
                _assemblyVersion = _
                    Assembly.GetExecutingAssembly().GetName().Version.ToString()
            End If

            Return _assemblyVersion
        End Get
    End Property

    Public Shared ReadOnly Property AssemblyDescription() As String
        Get
            If _assemblyDescription Is Nothing Then
                Dim attributes As Object = _
                    Assembly.GetExecutingAssembly().GetCustomAttributes( _
                        GetType(AssemblyDescriptionAttribute), False)
                ' Only the first attribute is read; when there is none, an empty string is cached
                ' so the lookup is not repeated.
                If attributes.Length <> 0 Then
                    _assemblyDescription = _
                        CType(attributes(0), _
                            AssemblyDescriptionAttribute).Description
                Else
                    _assemblyDescription = ""
                End If
            End If

            Return _assemblyDescription
        End Get
    End Property

    Public Shared ReadOnly Property AssemblyProduct() As String
        Get
            If _assemblyProduct Is Nothing Then
                Dim attributes As Object = _
                    Assembly.GetExecutingAssembly().GetCustomAttributes( _
                        GetType(AssemblyProductAttribute), False)
                ' Uses the same rule as the description: the first attribute's text, or a cached
                ' empty string when the attribute is absent.
                If attributes.Length <> 0 Then
                    _assemblyProduct = _
                        CType(attributes(0), _
                            AssemblyProductAttribute).Product
                Else
                    _assemblyProduct = ""
                End If
            End If

            Return _assemblyProduct
        End Get
    End Property

    Public Shared ReadOnly Property AssemblyCopyright() As String
        Get
            If _assemblyCopyright Is Nothing Then
                Dim attributes As Object = _
                    Assembly.GetExecutingAssembly().GetCustomAttributes( _
                        GetType(AssemblyCopyrightAttribute), False)

                ' Same first-attribute-or-empty rule as description and product, written as one If
                ' expression.
                _assemblyCopyright = If(attributes.Length <> 0,
                                        DirectCast(attributes(0),
                                                   AssemblyCopyrightAttribute).Copyright,
                                        "")
            End If

            Return _assemblyCopyright
        End Get
    End Property

    Public Shared ReadOnly Property AssemblyCompany() As String
        Get
            If _assemblyCompany Is Nothing Then
                Dim attributes As Object = _
                    Assembly.GetExecutingAssembly().GetCustomAttributes( _
                        GetType(AssemblyCompanyAttribute), False)

                _assemblyCompany = If(attributes.Length <> 0,
                                      DirectCast(attributes(0),
                                                 AssemblyCompanyAttribute).Company,
                                      "")
            End If

            Return _assemblyCompany
        End Get
    End Property

#Region " Private Fields "

    ''' <summary>
    ''' Shared caches filled lazily by the getters above; Nothing means not yet computed.
    ''' </summary>
    Private Shared _assemblyTitle As String
    Private Shared _assemblyVersion As String
    Private Shared _assemblyDescription As String
    Private Shared _assemblyProduct As String
    Private Shared _assemblyCopyright As String
    Private Shared _assemblyCompany As String

#End Region
End Class
