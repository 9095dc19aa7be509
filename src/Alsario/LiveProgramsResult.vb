''' <summary>
''' Holds one page of a paged program listing: the current and total page numbers and the programs
''' on that page. The list is created with the object and exposed read-only, so callers fill it
''' rather than replace it.
''' </summary>
Public Class LiveProgramsResult
    Private _currentPage As Integer
    Public Property CurrentPage() As Integer
        Get
            Return _currentPage
        End Get
        Set(ByVal value As Integer)
            _currentPage = value
        End Set
    End Property

    Private _totalPage As Integer
    Public Property TotalPage() As Integer
        Get
            Return _totalPage
        End Get
        Set(ByVal value As Integer)
            _totalPage = value
        End Set
    End Property

    Private _livePrograms As New List(Of LiveProgram)
    Public ReadOnly Property LivePrograms() As IList(Of LiveProgram)
        Get
            Return _livePrograms
        End Get
    End Property
End Class
