Imports System.Net
Imports System.Web

Namespace Global.Aras.Utils
    ''' <summary>
    ''' The vault's copy of the request-cookie helper that 020 and 029 keep internal.
    ''' </summary>
    Friend Module HttpUtilities

        ''' <summary>
        ''' Forwards the request's cookies only behind a single sign-on agent (an SMSESSION cookie)
        ''' and when the host is a name, not an address; each cookie gets the host's parent domain.
        ''' </summary>
        Friend Function GetCookieCollectionFromRequest(ByVal request As HttpRequest, Optional ByVal ignoreAspSession As Boolean = False) As CookieCollection
            Dim networkCookies As New CookieCollection()
            Dim cookieCollection As HttpCookieCollection = request.Cookies
            Dim host As String = request.Url.Host

            If Not IsHostIP(host) AndAlso HasSmsessionCookie(cookieCollection) Then
                For i As Integer = 0 To cookieCollection.Count - 1
                    Dim cookie As HttpCookie = cookieCollection.Get(i)
                    If Not (ignoreAspSession AndAlso cookie.Name = "ASP.NET_SessionId") AndAlso host.IndexOf(".", StringComparison.Ordinal) > 0 Then
                        networkCookies.Add(New Cookie() With {
                            .Domain = host.Remove(0, host.IndexOf(".", StringComparison.Ordinal)),
                            .Expires = cookie.Expires,
                            .Name = cookie.Name,
                            .Path = cookie.Path,
                            .Secure = cookie.Secure,
                            .Value = cookie.Value})
                    End If
                Next
            End If
            Return networkCookies
        End Function

        Private Function IsHostIP(ByVal host As String) As Boolean
            Return Dns.GetHostAddresses(host).Select(Function(address) address.ToString()).Contains(host)
        End Function

        Private Function HasSmsessionCookie(ByVal cookieCollection As HttpCookieCollection) As Boolean
            For i As Integer = 0 To cookieCollection.Count - 1
                If cookieCollection(i).Name = "SMSESSION" Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Module
End Namespace
