Imports System.ComponentModel
Imports System.Net
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' Client of the server's AuthenticationBroker web service (SOAP 1.1, document/literal,
''' the service's default namespace). The vault uses it to check a download token.
''' </summary>
<WebServiceBinding(Name:="AuthenticationBrokerSoap", [Namespace]:="http://tempuri.org/")> _
Public Class AuthenticationBroker
    Inherits SoapHttpClientProtocol

    Public Sub New(ByVal uri As Uri, ByVal cookieContainer As CookieContainer)
        Url = uri.AbsoluteUri
        Me.CookieContainer = cookieContainer
    End Sub

    ''' <summary>
    ''' Returns the user token of the promoted session; the service answers a SOAP fault when the
    ''' token, the file or the user is not valid.
    ''' </summary>
    <SoapDocumentMethod("http://tempuri.org/ValidateFileDownloadTokenAndPromote", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function ValidateFileDownloadTokenAndPromote(ByVal token As String, ByVal param As FileDownloadParameters, ByVal userName As String, ByVal userPassword As String) As String
        Dim results() As Object = Invoke("ValidateFileDownloadTokenAndPromote", New Object() {token, param, userName, userPassword})
        Return CStr(results(0))
    End Function
End Class

''' <summary>
''' The file a download token is asked for or checked against.
''' </summary>
<XmlType([Namespace]:="http://tempuri.org/")> _
Public Class FileDownloadParameters
    Public fileId As String
    Public dbName As String
End Class

Public Class GetFileDownloadTokenCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Private ReadOnly _results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        _results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            RaiseExceptionIfNecessary()
            Return CStr(_results(0))
        End Get
    End Property
End Class

Public Class GetFilesDownloadTokensCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Private ReadOnly _results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        _results = results
    End Sub

    Public ReadOnly Property Result() As String()
        Get
            RaiseExceptionIfNecessary()
            Return CType(_results(0), String())
        End Get
    End Property
End Class

Public Class ValidateFileDownloadTokenAndPromoteCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Private ReadOnly _results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        _results = results
    End Sub

    Public ReadOnly Property Result() As String
        Get
            RaiseExceptionIfNecessary()
            Return CStr(_results(0))
        End Get
    End Property
End Class
