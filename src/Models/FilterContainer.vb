' The filter a list view posts: logic ("and"/"or") and its filters, bound from logic and filters[0].value.
Public Class FilterContainer
    Public Property logic As String
    Public Property filters As List(Of FilterDescription)
End Class

Public Class FilterDescription
    Public Property field As String
    Public Property [operator] As String
    Public Property value As String
End Class
