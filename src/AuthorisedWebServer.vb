Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Whether this web server's host name is registered in the AuthorisedWebServers table.
''' </summary>
Public Class AuthorisedWebServer

    ''' <summary>
    ''' Runs on each read: it opens a new connection and counts AuthorisedWebServers rows whose
    ''' WebServerName equals Environment.MachineName. Any count above zero gives True, including
    ''' when the name appears more than once.
    ''' </summary>
    Public Shared ReadOnly Property WebServerRegistered As Boolean
        Get
            Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                conn.Open()
                Dim cmd As New SqlCommand("SELECT COUNT(*) FROM [AuthorisedWebServers] WHERE WebServerName = @WebServerName", conn)
                cmd.Parameters.AddWithValue("@WebServerName", Environment.MachineName)
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Get
    End Property

End Class
