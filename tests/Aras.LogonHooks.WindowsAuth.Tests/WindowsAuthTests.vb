Imports System.IO
Imports System.Web
Imports System.Xml
Imports Aras.LogonHooks
Imports Xunit

Public Class WindowsAuthTests

    ' The hook as ClientConfig loads it: by name, then SetApplicationCfg in a request.
    Private Shared Function NewHook(context As HttpContext, clientLogon As String) As ILogonHooks
        ' HttpContext.Current is set first so the request is in place while the hook is created,
        ' configured and then queried through Client_config.
        HttpContext.Current = context
        Dim config As New XmlDocument()
        ' The ClientLogon element is wrapped in an Innovator root, which is the document shape
        ' SetApplicationCfg receives here.
        config.LoadXml("<Innovator>" & clientLogon & "</Innovator>")
        ' If the type cannot be found, CreateInstance returns Nothing and DirectCast passes
        ' Nothing on, so the failure appears at SetApplicationCfg.
        Dim hook As ILogonHooks = DirectCast(System.Reflection.Assembly.Load("Aras.LogonHooks.WindowsAuth").CreateInstance("Aras.LogonHooks.WindowsAuth"), ILogonHooks)
        hook.SetApplicationCfg(config)
        Return hook
    End Function

    Private Shared Function QueryContext(query As String) As HttpContext
        ' This request has only a query string and no Windows logon user, which is what the
        ' direct-user cases need.
        Return New HttpContext(New HttpRequest("", "http://127.0.0.1/Client/", query), New HttpResponse(TextWriter.Null))
    End Function

    ' A request that IIS authenticated as a Windows user.
    Private Class DomainRequest
        Inherits Hosting.SimpleWorkerRequest
        Private ReadOnly _logonUser As String
        Public Sub New(logonUser As String)
            MyBase.New("default.aspx", "", TextWriter.Null)
            _logonUser = logonUser
        End Sub
        ''' <summary>
        ''' Only LOGON_USER is answered from the constructor argument; every other server variable
        ''' comes from the base worker request.
        ''' </summary>
        Public Overrides Function GetServerVariable(name As String) As String
            If name = "LOGON_USER" Then Return _logonUser
            Return MyBase.GetServerVariable(name)
        End Function
    End Class

    <Fact>
    Public Sub DomainUserGetsThePasswordDerivedFromTheSharedSecret()
        ' The lowercase patterns accept the uppercase domain, and the user is not matched by the
        ' denied pattern. The login name comes back without its domain prefix, and the hash flag
        ' is false because the password is derived from the shared secret instead of being typed
        ' in.
        Dim hook = NewHook(New HttpContext(New DomainRequest("CORP\JSmith")), "<ClientLogon allowed_domain_names='^corp$' allowed_domain_users='.' denied_domain_users='^admin$' shared_secret='s3cret'/>")
        Assert.Equal("JSmith", hook.Client_config("login_username", Nothing))
        Assert.Equal("false", hook.Client_config("hash_password_flag", Nothing))
        Assert.Equal("D7F7FB68A8C5AF85D397B75A5556EF1C", hook.Client_config("login_password", Nothing))
    End Sub

    <Fact>
    Public Sub WithoutDeniedUsersDomainUserLogsOn()
        ' With only shared_secret configured, no domain or user filter applies and the domain user
        ' is still let in.
        Dim hook = NewHook(New HttpContext(New DomainRequest("CORP\JSmith")), "<ClientLogon shared_secret='s3cret'/>")
        Assert.Equal("JSmith", hook.Client_config("login_username", Nothing))
    End Sub

    <Fact>
    Public Sub AllowedDirectUserLogsOnWithThePasswordGiven()
        ' The lowercase pattern matches the capitalised name. A matching direct user keeps the
        ' password from the query, which is marked for hashing and not hidden.
        Dim hook = NewHook(QueryContext("username=Admin&password=secret"), "<ClientLogon allowed_direct_users='^admin$'/>")
        Assert.Equal("Admin", hook.Client_config("login_username", Nothing))
        Assert.Equal("secret", hook.Client_config("login_password", Nothing))
        Assert.Equal("true", hook.Client_config("hash_password_flag", Nothing))
        Assert.Equal("false", hook.Client_config("login_hide_password", Nothing))
    End Sub

    <Fact>
    Public Sub OtherDirectUsersAreDenied()
        ' A name outside the pattern is not logged on: login_username holds a denial text naming
        ' the user, and the password is empty.
        Dim hook = NewHook(QueryContext("username=mallory&password=x"), "<ClientLogon allowed_direct_users='^admin$'/>")
        Assert.Equal("Denied direct mallory", hook.Client_config("login_username", Nothing))
        Assert.Equal("", hook.Client_config("login_password", Nothing))
    End Sub

End Class
