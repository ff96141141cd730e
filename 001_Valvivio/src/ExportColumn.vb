''' <summary>
''' Pairs one export column with the names it may carry in an export file. Update picks the matching
''' file column as Type.
''' </summary>
Public Class ExportColumn

#Region " Class Members "

    ''' <summary>
    ''' Export Column ID
    ''' </summary>
    Private _ID As Integer

    ''' <summary>
    ''' Guid of optional field
    ''' </summary>
    Private _OptionalField_ID As Guid

    ''' <summary>
    ''' whether this export column is for cardholders, credentials, access groups, visitors, or a cardholder optional field
    ''' </summary>
    Private _ExportType As Integer

    ''' <summary>
    ''' Label stored in the database for this column
    ''' </summary>
    Private _LabelContent As String

    ''' <summary>
    ''' Base Names inside the exported xml document equivalent to the 
    ''' Aurora Equivalent
    ''' </summary>
    Private _ExportContent As List(Of String)

    ''' <summary>
    ''' Determines if the selected value for this export type cannot be empty
    ''' </summary>
    Private _Required As Boolean

    ''' <summary>
    ''' Define here what type of data this export column will hold
    ''' </summary>
    Private _Type As String

    ''' <summary>
    ''' Identifies if the item has been selected for transfer
    ''' </summary>
    Private _Selected As Boolean

    ''' <summary>
    ''' List of export column types found in the first excel tab for the appropriate tab.
    ''' </summary>
    Private _types As List(Of String)

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' Export Column ID
    ''' </summary>
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property


    ''' <summary>
    ''' Export Column Field ID(Optional field guid for Cardholders)
    ''' </summary>
    Public Property OptionalField_ID As Guid
        Get
            Return _OptionalField_ID
        End Get
        Set(value As Guid)
            _OptionalField_ID = value
        End Set
    End Property

    ''' <summary>
    ''' whether this export column is for cardholders, credentials, access groups, visitors, or a cardholder optional field
    ''' </summary>
    Public Property ExportType As Integer
        Get
            Return _ExportType
        End Get
        Set(value As Integer)
            _ExportType = value
        End Set
    End Property

    ''' <summary>
    ''' Label stored in the database for this column
    ''' </summary>
    Public Property LabelContent As String
        Get
            Return _LabelContent
        End Get
        Set(value As String)
            _LabelContent = value
        End Set
    End Property

    ''' <summary>
    ''' Base Names inside the exported xml document equivalent to the 
    ''' Aurora Equivalent
    ''' </summary>
    Public Property ExportContent As List(Of String)
        Get
            Return _ExportContent
        End Get
        Set(value As List(Of String))
            _ExportContent = value
        End Set
    End Property

    ''' <summary>
    ''' Determines if the selected value for this export type cannot be empty
    ''' </summary>
    Public Property Required As Boolean
        Get
            Return _Required
        End Get
        Set(value As Boolean)
            _Required = value
        End Set
    End Property

    ''' <summary>
    ''' Define here what type of data this export column will hold
    ''' </summary>
    Public Property Type As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' Identifies if the item has been selected for transfer
    ''' </summary>
    Public Property Selected As Boolean
        Get
            Return _Selected
        End Get
        Set(value As Boolean)
            _Selected = value
        End Set
    End Property

    ''' <summary>
    ''' List of export column types found in the first excel tab for the appropriate tab.
    ''' </summary>
    Public ReadOnly Property Types As List(Of String)
        Get
            ' This is Nothing until Update has been called.
            Return _types
        End Get
    End Property

#End Region

#Region " Constructor "


    ''' <summary>
    ''' Constructor for export columns object
    ''' </summary>
    ''' <param name="export">Export type of this column</param>
    ''' <param name="label">Temp label for ui purposes</param>
    ''' <param name="isRequired">Determines if the selected type is required</param>
    Public Sub New _
        (newID As Integer, export As Integer, label As String, content As List(Of String), Optional isRequired As Boolean = False, Optional fieldID As Guid = Nothing)
        ID = newID
        ExportType = export

        ' The optional field Guid is kept only for export types 2 and 3. For every other type it
        ' stays Guid.Empty.
        If ExportType = Enums.HeaderType.CommonOptionalFields OrElse ExportType = Enums.HeaderType.SiteOptionalFields Then
            If fieldID <> Guid.Empty Then
                OptionalField_ID = fieldID
            End If
        End If

        LabelContent = label
        ExportContent = content
        Required = isRequired
    End Sub

#End Region

#Region " Class functions "

    ''' <summary>
    ''' updates this object based on the options found on the export file. 
    ''' the option should match either one of the base names or be left blank
    ''' if there is no match for the label.
    ''' </summary>
    ''' <param name="exportFileColumns"></param>
    Public Sub Update(ByVal exportFileColumns As List(Of String))
        ' Each call replaces Types. The leading "" is the blank choice for a column with no match,
        ' e.g. file columns {"Name","Badge"} give Types {"", "Name", "Badge"}.
        _types = New List(Of String)
        _types.Add("")
        For xlColZero = 0 To exportFileColumns.Count - 1
            ' A Nothing entry in exportFileColumns throws here.
            _types.Add(exportFileColumns(xlColZero).ToString())
        Next

        'now test for equivalent values for autocompletion purposes.
        For Each item In _types
            ' Matching ignores case. Exit For leaves only this inner loop, so the last matching
            ' file column wins. For example, ExportContent {"FIRST NAME"} with columns {"First
            ' Name","first name"} sets Type to "first name". With no match, Type keeps its earlier
            ' value. ExportContent must not be Nothing.
            For Each content In ExportContent
                If content.ToUpper = item.ToUpper Then
                    Type = item
                    Exit For
                End If
            Next
        Next
    End Sub

#End Region
End Class
