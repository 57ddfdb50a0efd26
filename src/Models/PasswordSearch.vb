' One record in a list's records or in the search across lists.
Public Class PasswordSearch
    Public Property PasswordListID As Integer
    Public Property PasswordID As Integer
    Public Property Title As String
    Public Property Description As String
    Public Property ImageFileName As String
    Public Property PasswordList As String
    Public Property CombinedTreePath As String
End Class
