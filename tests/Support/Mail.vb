Imports System.IO
Imports System.Threading

''' <summary>The mail the site sent, as the SMTP receiver (aiosmtpd) left it in run/maildir.</summary>
Public Module Mail
    ''' <summary>Waits up to 20 s for a message to the address; returns it and removes it from the maildir.</summary>
    Public Function WaitFor(ByVal address As String) As String
        Dim folder = Path.Combine(Secrets.RepoRoot(), "run", "maildir", "new")
        For attempt = 1 To 40
            If Directory.Exists(folder) Then
                For Each file In Directory.GetFiles(folder)
                    Dim text = IO.File.ReadAllText(file)
                    If text.IndexOf(address, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        IO.File.Delete(file)
                        Return text
                    End If
                Next
            End If
            Thread.Sleep(500)
        Next
        Return ""
    End Function

    ''' <summary>Removes every message, so that only what a test causes is found.</summary>
    Public Sub Clear()
        Dim folder = Path.Combine(Secrets.RepoRoot(), "run", "maildir", "new")
        If Directory.Exists(folder) Then Array.ForEach(Directory.GetFiles(folder), AddressOf IO.File.Delete)
    End Sub
End Module
