' Exposes a contiguous slice of another paginator's pages, given as a one-based PageRange, as its
' own zero-based document: the constructor converts and clamps the range, PageCount derives the
' slice length from it, GetPage shifts each index by the start, and page size and source pass
' straight through to the wrapped paginator.
Imports System.Windows.Controls
Imports System.Windows.Documents

Public NotInheritable Class PageRangePaginator
    Inherits DocumentPaginator

    Private _startIndex As Integer
    Private _endIndex As Integer
    Private _paginator As DocumentPaginator

    Public Sub New(paginator As DocumentPaginator, pageRange As PageRange)
        _startIndex = pageRange.PageFrom - 1
        _endIndex = pageRange.PageTo - 1
        _paginator = paginator
        ' Clamps to the wrapped paginator's last page as counted at construction; for example 10
        ' pages and range 3–15 give indices 2 to 9.
        _endIndex = Math.Min(_endIndex, _paginator.PageCount - 1)
    End Sub

    Public Overrides Function GetPage(pageNumber As Integer) As DocumentPage
        Return _paginator.GetPage(pageNumber + _startIndex)
    End Function

    Public Overrides ReadOnly Property IsPageCountValid As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount As Integer
        Get
            If _startIndex > _paginator.PageCount - 1 Then
                PageCount = 0
            ElseIf _startIndex > _endIndex Then
                PageCount = 0
            Else
                ' The example above yields 9 - 2 + 1 = 8 pages, and GetPage(0) returns the wrapped
                ' paginator's page 2, its third page.
                PageCount = _endIndex - _startIndex + 1
            End If
        End Get
    End Property

    Public Overrides Property PageSize As System.Windows.Size
        Get
            Return _paginator.PageSize
        End Get
        Set(value As System.Windows.Size)
            _paginator.PageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source As IDocumentPaginatorSource
        Get
            Return _paginator.Source
        End Get
    End Property
End Class
