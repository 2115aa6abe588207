Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Text
Imports Xunit

' FormManager.aspx of the started Client application: a posted form is kept for one later GET.
Public Class FormManagerTests

    ''' <summary>
    ''' Every request in the test uses this one query, so the post and the later GETs all address
    ''' the same form.
    ''' </summary>
    Private Const Page As String = "/Client/FormManager.aspx?formId=F1&mode=edit&languageCode=en"

    ''' <summary>
    ''' Sends one request as the given user and returns its status code, body and Cache-Control
    ''' header. Passing a body turns the request into an XML POST. Error statuses still produce a
    ''' result: a WebException that carries a response is caught, and that response is read in its
    ''' place.
    ''' </summary>
    Private Shared Function Send(query As String, user As String, Optional body As String = Nothing) As Tuple(Of Integer, String, String)
        Dim request = DirectCast(WebRequest.Create(ConfigurationManager.AppSettings("Site") & query), HttpWebRequest)
        request.Headers.Add("AUTHUSER", user)
        request.Headers.Add("AUTHPASSWORD", "pw")
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "text/xml"
            Dim bytes = Encoding.UTF8.GetBytes(body)
            Using stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch e As WebException When e.Response IsNot Nothing
            response = DirectCast(e.Response, HttpWebResponse)
        End Try
        Using response
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return Tuple.Create(CInt(response.StatusCode), reader.ReadToEnd(), response.Headers("Cache-Control"))
            End Using
        End Using
    End Function

    <Fact>
    Public Sub PostedFormIsServedOnceToTheSameUser()
        ' A new user name on each run keeps a form posted by an earlier run from being served to
        ' this one.
        Dim user = "user" & Guid.NewGuid().ToString("N")
        Send(Page, user, "<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>" &
             "<PostFormInstance><form>&lt;div id='F1'&gt;&lt;/div&gt;</form></PostFormInstance></SOAP-ENV:Body></SOAP-ENV:Envelope>")

        ' When another user asks first, the answer is 404, and that request must not use up the
        ' form, because the owner still receives it on the next call.
        Assert.Equal(404, Send(Page, "other" & user).Item1)
        Dim reply = Send(Page, user)
        Assert.Equal(200, reply.Item1)
        Assert.Equal("<form>&lt;div id='F1'&gt;&lt;/div&gt;</form>", reply.Item2)
        Assert.Equal("private, max-age=31536000", reply.Item3)
        ' The owner's second GET finds nothing, so the form is served only once. The miss comes
        ' back as 404 with an empty form element.
        Dim again = Send(Page, user)
        Assert.Equal(404, again.Item1)
        Assert.Equal("<form />", again.Item2)
    End Sub
End Class
