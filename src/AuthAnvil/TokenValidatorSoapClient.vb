' The AuthAnvil service reference: the proxy "Add Service Reference" generates for the token validator's SOAP 1.1
' endpoint (TokenValidator.asmx, namespace http://tempuri.org/), reduced to the Authenticate operation the site calls.
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace AuthAnvil
    <ServiceContract([Namespace]:="http://tempuri.org/", ConfigurationName:="AuthAnvil.TokenValidatorSoap")>
    Public Interface TokenValidatorSoap
        <OperationContract(Action:="http://tempuri.org/Authenticate", ReplyAction:="*")>
        Function Authenticate(username As String, passcode As String, tokenType As Integer, siteId As Integer) As Boolean
    End Interface

    Partial Public Class TokenValidatorSoapClient
        Inherits ClientBase(Of TokenValidatorSoap)
        Implements TokenValidatorSoap

        Public Sub New(binding As Binding, remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function Authenticate(username As String, passcode As String, tokenType As Integer, siteId As Integer) As Boolean Implements TokenValidatorSoap.Authenticate
            Return Channel.Authenticate(username, passcode, tokenType, siteId)
        End Function
    End Class
End Namespace
