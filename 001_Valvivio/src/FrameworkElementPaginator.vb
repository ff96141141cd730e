Imports System.Collections.Generic
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows

''' <summary>
''' DocumentPaginator used for paginating framework elements for printing
''' </summary>
Class FrameworkElementPaginator
    Inherits DocumentPaginator

#Region "Private vars"

    Private _pageSize As System.Windows.Size
    Private _currentPageIndex As Integer = 0

    ''' <summary>
    ''' Each element is one printed page. Page N is list item N, counting from zero.
    ''' </summary>
    Private _pageList As New List(Of FrameworkElement)

#End Region

#Region "Methods/Properties"

    ''' <summary>
    ''' Create a new instance of the DocumentPaginator
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Return the current page based on the current page index
    ''' </summary>
    Private ReadOnly Property CurrentPage() As FrameworkElement
        Get
            ' Gives Nothing for an empty list or an index past the end.
            If _pageList.Count > 0 AndAlso _pageList.Count > _currentPageIndex Then
                Return _pageList(_currentPageIndex)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the current page based on the pageNumber provided
    ''' </summary>
    ''' <param name="pageNumber">The current page number being printed</param>
    Public Overrides Function GetPage(ByVal pageNumber As Integer) _
             As System.Windows.Documents.DocumentPage
        _currentPageIndex = pageNumber
        Return New DocumentPage(CurrentPage)
    End Function

    ''' <summary>
    ''' Whether the number of pages in the paginator is valid
    ''' </summary>
    Public Overrides ReadOnly Property IsPageCountValid() As Boolean
        Get
            ' Depends on the last page passed to GetPage. It is False for an empty list and after
            ' a request past the end.
            Return _pageList.Count > 0 AndAlso _pageList.Count > _currentPageIndex
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount() As Integer
        Get
            Return _pageList.Count
        End Get
    End Property

    ''' <summary>
    ''' Option for selecting the page size
    ''' </summary>
    Public Overrides Property PageSize() As System.Windows.Size
        Get
            Return _pageSize
        End Get
        Set(ByVal value As System.Windows.Size)
            _pageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source() As System.Windows.Documents.IDocumentPaginatorSource
        Get
            'Not implemented as this is usually unused...
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Creates a new instance of the DocumentPaginator with the contents provided
    ''' </summary>
    Public Sub New(ByVal templateContents As List(Of FrameworkElement))
        MyBase.New()
        ' Copies the given list, so later changes to the caller's list do not alter the pages.
        ' Passing Nothing throws ArgumentNullException.
        _pageList = New List(Of FrameworkElement)(templateContents)
        _currentPageIndex = 0
    End Sub

    ''' <summary>
    ''' Use to add FrameworkElements to the Paginator
    ''' </summary>
    ''' <param name="cTemplateContent">Page to be added to the document</param>
    Public Sub AddElement(cTemplateContent As FrameworkElement)
        _pageList.Add(cTemplateContent)
    End Sub

#End Region
End Class
