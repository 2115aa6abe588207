Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.SessionState
Imports SharedSessionState
Imports Xunit

' Render.aspx of the started report server (/ReportServer), which renders through the reporting
' service stand-in (/ReportingService) the report /Main/Parts (parameters State, and
' Classification with a default).
Public Class RenderTests

    Private Const Page As String = "/ReportServer/Render.aspx?irs:Folder=Main&irs:Report="

    ' A session of a user logged in to the server: the values the server's login puts in it,
    ' written to the session store that the server and the report server share.
    Private Shared Function LoggedInSession() As String
        Dim id As String = New SessionIDManager().CreateSessionID(Nothing)
        Dim store As New FileSessionStateStore()
        store.Initialize("SharedFiles", New NameValueCollection())
        Dim data = store.CreateNewStoreData(Nothing, 20)
        data.Items("arasSESSID") = Guid.NewGuid().ToString("N")
        data.Items("DatabaseName") = "Main"
        store.SetAndReleaseItemExclusive(Nothing, id, data, Nothing, True)
        Return id
    End Function

    Private Shared Function [Get](query As String, Optional session As String = Nothing) As Tuple(Of Integer, String, String)
        Dim request = DirectCast(WebRequest.Create(ConfigurationManager.AppSettings("Site") & Page & query), HttpWebRequest)
        If session IsNot Nothing Then request.Headers.Add("Cookie", "ASP.NET_SessionId=" & session)
        Dim response As HttpWebResponse
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch e As WebException When e.Response IsNot Nothing
            response = DirectCast(e.Response, HttpWebResponse)
        End Try
        Using response
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return Tuple.Create(CInt(response.StatusCode), reader.ReadToEnd(), response.ContentType)
            End Using
        End Using
    End Function

    <Fact>
    Public Sub WithoutServerSessionTheReportIsRefused()
        Dim reply = [Get]("Parts&rs:Format=HTML4.0&np:State=Released")

        Assert.Contains("<Result>Invalid Session parameter. Access Denied!</Result>", reply.Item2)
        Assert.DoesNotContain("Parts by state", reply.Item2)
    End Sub

    <Fact>
    Public Sub BehindTheLoginTheReportIsRenderedWithTheGivenParametersAndFormat()
        Dim reply = [Get]("Parts&rs:Format=HTML4.0&np:State=Released&np:Classification=Component&np:Empty=", LoggedInSession())

        Assert.Equal(200, reply.Item1)
        Assert.Equal("text/html", reply.Item3)
        Assert.Contains("<h1>Parts by state</h1>", reply.Item2)
        Assert.Contains("<tr><td>State</td><td>Released</td></tr>", reply.Item2)
        Assert.Contains("<tr><td>Classification</td><td>Component</td></tr>", reply.Item2)
    End Sub

    <Fact>
    Public Sub PdfIsTheDefaultFormatAndMhtmlIsSentAsAMessage()
        Dim session = LoggedInSession()
        Dim pdf = [Get]("Parts&np:State=Released", session)
        Assert.Equal("application/pdf", pdf.Item3)
        Assert.StartsWith("%PDF-", pdf.Item2)
        Assert.Contains("(State: Released)", pdf.Item2)

        Dim mhtml = [Get]("Parts&rs:Format=MHTML&np:State=Released", session)
        Assert.Equal("message/rfc822", mhtml.Item3)
        Assert.StartsWith("MIME-Version: 1.0", mhtml.Item2)
    End Sub

    <Fact>
    Public Sub AFaultOfTheReportingServiceIsWrittenAsAmlResult()
        Dim reply = [Get]("Parts&rs:Format=EXCEL&np:State=Released", LoggedInSession())

        Assert.StartsWith("<SOAP-ENV:Envelope", reply.Item2)
        Assert.Contains("<Result>The rendering extension 'EXCEL' is not available.</Result>", reply.Item2)
    End Sub
End Class
