' Stands in for the Ais.Net.Radius library: a RADIUS client (RFC 2865) that sends an Access-Request
' (User-Name, PAP User-Password, NAS-IP-Address, Service-Type) over UDP and reads the answer's code.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.Ais.Net.Radius

    Public Enum PacketType
        AccessRequest = 1
        AccessAccept = 2
        AccessReject = 3
    End Enum

    Namespace Attributes
        Public Enum ServiceType
            Login = 1
            Framed = 2
        End Enum
    End Namespace

    Public Class Packet
        Public Property PacketType As PacketType
    End Class

    Public Class ClientResponse
        Public Property Packet As Packet
    End Class

    Public Class Client
        Public Property SendTimeout As Integer
        Public Property ReceiveTimeout As Integer
        Public Property Ttl As Integer
        Private ReadOnly server As String, port As Integer
        Friend ReadOnly Secret As Byte()

        Public Sub New(server As String, port As Integer, secret As String)
            Me.server = server : Me.port = port : Me.Secret = Encoding.UTF8.GetBytes(secret)
        End Sub

        ''' <summary>Sends the request, and again up to retries times while no (verified) answer comes within ReceiveTimeout.</summary>
        Public Function Send(request As AccessRequest, verifyResponse As Boolean, retries As Integer) As ClientResponse
            Using udp As New UdpClient(AddressFamily.InterNetwork)
                udp.Client.SendTimeout = SendTimeout : udp.Client.ReceiveTimeout = ReceiveTimeout : udp.Ttl = CShort(Ttl)
                udp.Connect(server, port)
                For attempt = 0 To retries
                    Try
                        udp.Send(request.Data, request.Data.Length)
                        Dim from As IPEndPoint = Nothing
                        Dim answer = udp.Receive(from)
                        If answer.Length >= 20 AndAlso answer(1) = request.Data(1) AndAlso (Not verifyResponse OrElse Verified(answer, request.Data)) Then
                            Return New ClientResponse With {.Packet = New Packet With {.PacketType = answer(0)}}
                        End If
                    Catch ex As SocketException ' timed out, or nothing listening (ICMP port unreachable)
                    End Try
                Next
            End Using
            Throw New TimeoutException("No answer from the RADIUS server " & server & ":" & port & ".")
        End Function

        ' Response Authenticator = MD5(Code + Identifier + Length + Request Authenticator + Attributes + Secret)
        Private Function Verified(answer As Byte(), request As Byte()) As Boolean
            Dim signed = CType(answer.Clone(), Byte())
            Array.Copy(request, 4, signed, 4, 16)
            Using md5 = System.Security.Cryptography.MD5.Create()
                Return md5.ComputeHash(signed.Concat(Secret).ToArray()).SequenceEqual(answer.Skip(4).Take(16))
            End Using
        End Function
    End Class

    Public Class AccessRequest
        Friend ReadOnly Data As Byte()

        Public Sub New(nasIPAddress As String, serviceType As Attributes.ServiceType, userName As String, password As String, client As Client)
            Dim authenticator(15) As Byte, id(0) As Byte
            Using random = RandomNumberGenerator.Create()
                random.GetBytes(authenticator) : random.GetBytes(id)
            End Using
            Dim p As New List(Of Byte) From {PacketType.AccessRequest, id(0), 0, 0}
            p.AddRange(authenticator)
            AddAttribute(p, 1, Encoding.UTF8.GetBytes(userName))
            AddAttribute(p, 2, Hide(Encoding.UTF8.GetBytes(password), client.Secret, authenticator))
            AddAttribute(p, 4, IPAddress.Parse(nasIPAddress).GetAddressBytes())
            AddAttribute(p, 6, {0, 0, 0, CByte(serviceType)})
            p(2) = CByte(p.Count >> 8) : p(3) = CByte(p.Count And 255)
            Data = p.ToArray()
        End Sub

        Private Shared Sub AddAttribute(p As List(Of Byte), type As Byte, value As Byte())
            p.Add(type) : p.Add(CByte(value.Length + 2)) : p.AddRange(value)
        End Sub

        ' RFC 2865 5.2: the password padded to 16-byte blocks, each XORed with MD5(secret + previous block)
        Private Shared Function Hide(password As Byte(), secret As Byte(), authenticator As Byte()) As Byte()
            Dim hidden(Math.Max(1, (password.Length + 15) \ 16) * 16 - 1) As Byte
            password.CopyTo(hidden, 0)
            Dim previous = authenticator
            Using md5 = System.Security.Cryptography.MD5.Create()
                For i = 0 To hidden.Length - 1 Step 16
                    Dim b = md5.ComputeHash(secret.Concat(previous).ToArray())
                    For j = 0 To 15
                        hidden(i + j) = hidden(i + j) Xor b(j)
                    Next
                    previous = hidden.Skip(i).Take(16).ToArray()
                Next
            End Using
            Return hidden
        End Function
    End Class

End Namespace
