' The JSON answer of every sign-in action: the page shows Message, and on Success goes to ReturnFlag.
Public Class JsonResponse
    Public Property Success As Boolean
    Public Property Message As String
    Public Property ReturnFlag As String
End Class
