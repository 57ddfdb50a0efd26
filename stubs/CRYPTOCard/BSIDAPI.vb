' Stand-in for the SafeNet (CRYPTOCard BlackShield ID) authentication API client: reads the service URL from the
' registry (HKEY_LOCAL_MACHINE\<registryKey>, value <valueName>) and talks to the SafeNet stand-in over HTTP.
Imports System.Collections.Specialized
Imports System.Net
Imports Microsoft.Win32

Namespace Global.CRYPTOCard

    Public Class BSIDAPI

        Private ReadOnly ServiceURL As String = ""

        Public Sub New(registryKey As String, Optional valueName As String = "ServiceURL")
            ' Open and close the key each time: Mono re-reads the emulated registry only for a freshly opened key.
            Using key = Registry.LocalMachine.OpenSubKey(registryKey)
                If key IsNot Nothing Then ServiceURL = CStr(key.GetValue(valueName, "")).TrimEnd("/"c)
            End Using
        End Sub

        ' 1 when the service answers its status call.
        Public Function CheckServerStatus() As Integer
            Try
                Return CInt(New WebClient().DownloadString(ServiceURL & "/status"))
            Catch
                Return 0
            End Try
        End Function

        ' Result code: 1 accepted, 0 rejected, 3/4 new PIN, 5 next passcode (challenge/state carry on), 6 new static password.
        Public Function Authenticate(userName As String, password As String, organization As String, passcode As String, ByRef challenge As String, ByRef state As String) As Integer
            Dim form As New NameValueCollection From {{"user", userName}, {"passcode", passcode}, {"challenge", challenge}, {"state", state}}
            Dim answer = Text.Encoding.UTF8.GetString(New WebClient().UploadValues(ServiceURL & "/authenticate", form)).Split(ControlChars.Lf)
            challenge = answer(1)
            state = answer(2)
            Return CInt(answer(0))
        End Function

    End Class

End Namespace
