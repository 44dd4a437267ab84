''' <summary>
''' The filters of one context (type and name) of one application and version.
''' </summary>
Public Class cFilters
    Public Property AppName As String
    Public Property AppVersion As Integer
    Public Property ContextName As String
    Public Property ContextType As Integer
    Public Property Filters As New List(Of cFilter)

    ''' <summary>The context of these filters: its ContextType and, as FilterName, its ContextName.</summary>
    Public ReadOnly Property FilterContext As cFilters
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property FilterName As String
        Get
            Return ContextName
        End Get
    End Property
End Class
