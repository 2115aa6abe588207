Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Aras.LogonHooks
Imports Xunit

Public Class InnovatorPwdGetterTests

    ' A local stand-in for the server's scripts/IOMLogin.aspx on a free port of 127.0.0.1: it
    ' answers every POST with the given result.
    Private Shared Function StartServer(result As String, ByRef baseUrl As String) As HttpListener
        ' Binding to port 0 lets the system choose a free port. The probe is stopped straight away
        ' so that the HTTP listener can take that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        baseUrl = "http://127.0.0.1:" & port & "/Server"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(baseUrl & "/scripts/")
        listener.Start()
        ' The background task handles a single request and then ends. The result is returned only
        ' for a POST whose body contains an empty Item element; anything else gets a Fault, so the
        ' expected values below are reached only if the getter posts such a body.
        Task.Run(Sub()
                     Dim context As HttpListenerContext = listener.GetContext()
                     Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                     Using writer As New StreamWriter(context.Response.OutputStream)
                         writer.Write(If(context.Request.HttpMethod = "POST" AndAlso body.Contains("<Item/>"), result, "<Fault/>"))
                     End Using
                 End Sub)
        Return listener
    End Function

    <Fact>
    Public Sub PasswordFromTheServerIsHashedUnlessHashIsFalse()
        Dim baseUrl As String = Nothing
        ' With hash set to true, the getter hashes the password the server returned, and the test
        ' expects that hash as uppercase hex.
        Using listener = StartServer("<Envelope><Result><password>secret</password><hash>true</hash></Result></Envelope>", baseUrl)
            Assert.Equal("5EF50BDFAEBA5BE9DABDC9804099A663", New InnovatorPwdGetter().GetMD5PasswordForInnovator(baseUrl, "jsmith", "pw"))
        End Using
        ' The value " False " has spaces and a capital letter and is still read as false, so the
        ' stored value is returned unchanged. It equals the result of the first case, so both
        ' paths give the same string.
        Using listener = StartServer("<Envelope><Result><password>5EF50BDFAEBA5BE9DABDC9804099A663</password><hash> False </hash></Result></Envelope>", baseUrl)
            Assert.Equal("5EF50BDFAEBA5BE9DABDC9804099A663", New InnovatorPwdGetter().GetMD5PasswordForInnovator(baseUrl, "jsmith", "pw"))
        End Using
    End Sub

    <Fact>
    Public Sub AnAnswerWithoutResultGivesNothing()
        Dim baseUrl As String = Nothing
        ' A reply with no Result element gives Nothing instead of throwing.
        Using listener = StartServer("<Envelope><Fault/></Envelope>", baseUrl)
            Assert.Null(New InnovatorPwdGetter().GetMD5PasswordForInnovator(baseUrl, "jsmith", "pw"))
        End Using
    End Sub

End Class
