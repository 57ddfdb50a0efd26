' One password list as the home page's list shows it.
Public Class PasswordList
    Public Property PasswordListID As Integer
    Public Property PasswordList As String
    Public Property Description As String
    Public Property CombinedTreePath As String
    Public Property ImageFileName As String
End Class
