' Stands in for System.Data.OleDb (Mono's throws NotImplementedException, even in finalizers): the members the
' controllers call, handed on to System.Data.SqlClient. "Provider=...;" is dropped from the connection string and
' each ? placeholder becomes @p0, @p1, ... bound in the order the parameters are added.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As SqlConnection

        Public Sub New(ByVal connectionString As String)
            Connection = New SqlConnection(Regex.Replace(connectionString, "Provider\s*=[^;]*;", "", RegexOptions.IgnoreCase))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly Command As SqlCommand
        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Dim text As New Text.StringBuilder()
            Dim quoted = False, count = 0
            For Each c In commandText
                If c = "'"c Then quoted = Not quoted
                If c = "?"c AndAlso Not quoted Then
                    text.Append("@p" & count)
                    count += 1
                Else
                    text.Append(c)
                End If
            Next
            Command = New SqlCommand(text.ToString(), connection.Connection)
            Parameters = New OleDbParameterCollection(Command.Parameters)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    ''' <summary>OleDb binds by position, so the name given is ignored.</summary>
    Public Class OleDbParameterCollection
        Private ReadOnly Parameters As SqlParameterCollection

        Friend Sub New(ByVal parameters As SqlParameterCollection)
            Me.Parameters = parameters
        End Sub

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlParameter
            ' Nothing is sent as DBNull here, whereas a parameter whose value is null is left
            ' unsupplied in the real provider. The call also returns the SqlParameter where the
            ' real collection returns an OleDbParameter.
            Return Parameters.AddWithValue("@p" & Parameters.Count, If(value, DBNull.Value))
        End Function
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly Reader As SqlDataReader

        Friend Sub New(ByVal reader As SqlDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

End Namespace
