Imports System.Windows.Documents

''' <summary>
''' Prints a list of laid-out elements (the card print preview's front and back), one element a page,
''' each page PageSize in size.
''' </summary>
Public Class FrameworkElementPaginator
    Inherits DocumentPaginator

    Private ReadOnly _elements As List(Of FrameworkElement)
    Private _pageSize As Size

    Public Sub New(ByVal elements As List(Of FrameworkElement))
        _elements = elements
    End Sub

    Public Overrides Function GetPage(ByVal pageNumber As Integer) As DocumentPage
        Dim element As FrameworkElement = _elements(pageNumber)
        Return New DocumentPage(element, _pageSize, New Rect(_pageSize), New Rect(_pageSize))
    End Function

    Public Overrides ReadOnly Property IsPageCountValid As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount As Integer
        Get
            Return _elements.Count
        End Get
    End Property

    Public Overrides Property PageSize As Size
        Get
            Return _pageSize
        End Get
        Set(ByVal value As Size)
            _pageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source As IDocumentPaginatorSource
        Get
            Return Nothing
        End Get
    End Property

End Class
