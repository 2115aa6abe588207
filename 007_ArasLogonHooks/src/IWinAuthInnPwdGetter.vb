Imports System.Runtime.InteropServices
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Text
Imports Aras.Net
Imports Aras.Diagnostics
''' <summary>
''' Exposed to COM through IDispatch, so callers bind to GetMD5PasswordForInnovator by name at run
''' time rather than through a fixed vtable.
''' </summary>
<ComVisible(True)> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IWinAuthInnPwdGetter
    Function GetMD5PasswordForInnovator(baseUrl As String, uname As String, pwd As String) As String
End Interface

''' <summary>
''' ClassInterfaceType.None keeps COM clients on the IWinAuthInnPwdGetter dispatch interface instead
''' of a generated class interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
Public Class InnovatorPwdGetter
    Implements IWinAuthInnPwdGetter
    ''' <summary>
    ''' Posts a minimal XML item to the login page under Windows authentication with the given
    ''' credentials, then turns the returned Result element into the password string to use. Returns
    ''' Nothing when the reply is empty, has no Result, or has an empty password.
    ''' </summary>
    Public Function GetMD5PasswordForInnovator(ByVal baseUrl As String, ByVal uname As String, ByVal pwd As String) As String Implements IWinAuthInnPwdGetter.GetMD5PasswordForInnovator
        Try
            Dim serviceUrl As String = baseUrl & "/scripts/IOMLogin.aspx"
            Dim enc As UTF8Encoding = New UTF8Encoding()
            Dim soapBytes() As Byte = enc.GetBytes("<?xml version='1.0' encoding='utf-8' ?><Item/>")
            Dim uri As New Uri(serviceUrl)
            ' Credentials are registered for scheme, host and port only, so the cache matches the
            ' login page and any other path on the same server.
            Dim rootUri As New Uri(uri.GetLeftPart(UriPartial.Authority))
            Dim cookieContainerProvider As ICookieContainerProvider = CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(uri)
            Dim request As HttpWebRequest = DirectCast(ApplicationRequestProvider.Instance.GetWebRequest(uri, cookieContainerProvider), HttpWebRequest)

            Dim networkCred As New NetworkCredential(uname, pwd)

            Dim cc As CredentialCache = New CredentialCache()
            ' The same credential is offered for NTLM, Negotiate and Kerberos, letting the
            ' server's challenge choose the scheme.
            cc.Add(rootUri, "Ntlm", networkCred)
            cc.Add(rootUri, "Negotiate", networkCred)
            cc.Add(rootUri, "Kerberos", networkCred)

            request.Credentials = cc
            ' The proxy is given the same credential cache, so an authenticating proxy receives
            ' the same identity.
            request.Proxy.Credentials = request.Credentials
            request.Method = "POST"
            request.ContentLength = soapBytes.Length
            request.ContentType = "text/xml"
            request.KeepAlive = False

            Dim rutStream As Stream = Nothing
            Dim rsrStream As StreamReader = Nothing
            Dim resultString As String = Nothing
            Dim response As WebResponse = Nothing
            Dim resultDoc As XmlDocument = Nothing

            resultDoc = WindowsAuthenticationHelper.CreateXmlDocument()

            Try
                ' Closing the request stream in Finally completes the ContentLength bytes of the
                ' body before the response is requested.
                rutStream = request.GetRequestStream()
                rutStream.Write(soapBytes, 0, soapBytes.Length)
            Finally

                If Not rutStream Is Nothing Then
                    rutStream.Close()
                End If

            End Try

            Try
                response = request.GetResponse()
                rsrStream = New StreamReader(response.GetResponseStream())
                resultString = rsrStream.ReadToEnd()
                ' The reader and the response are closed even when loading the XML throws, and the
                ' exception still propagates to the outer handler.
                resultDoc.LoadXml(resultString)
            Finally

                If Not rsrStream Is Nothing Then
                    rsrStream.Close()
                End If

                If Not response Is Nothing Then
                    response.Close()
                End If

            End Try

            ' An empty document yields Nothing, in the same way a missing Result or empty password
            ' does below.
            If (String.IsNullOrEmpty(resultDoc.InnerXml)) Then
                Return Nothing
            End If
            ' //Result finds the first Result element at any depth of the reply.
            Dim resultNode As XmlElement = DirectCast(resultDoc.SelectSingleNode("//Result"), XmlElement)
            If resultNode Is Nothing Then
                Return Nothing
            End If

            Dim password As String = resultNode.SelectSingleNode("password").InnerText
            If String.IsNullOrEmpty(password) Then
                Return Nothing
            End If

            Dim hash_flag As String = resultNode.SelectSingleNode("hash").InnerText
            ' Only a hash value of FALSE, ignoring case and surrounding spaces, returns the
            ' password as sent. Any other value, e.g. true or blank, replaces it with the
            ' 32-character uppercase hex MD5 from md5string16.
            If (Not hash_flag.Trim().ToUpperInvariant() = "FALSE") Then
                password = WindowsAuth.md5string16(password)
            End If

            Return password
        Catch e As Exception
            ' Errors are passed to the shared handler and then rethrown unchanged, so the COM
            ' caller still sees the failure.
            UnhandledErrorHandler.HandleException(e)
            Throw
        End Try
    End Function
End Class
