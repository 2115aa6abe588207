Imports System.Web
Imports System.Text.RegularExpressions

Namespace Client.Core
  ''' <summary>
  ''' Adds appropriate caching headers to HTTP responses based on relative URIs.
  ''' </summary>
  Public Class CachingModule
    Implements IHttpModule


#Region "State"

    ''' <summary>
    ''' Matches a path segment "/X-salt=&lt;word characters, dots or hyphens&gt;&lt;four dot-separated number
    ''' groups&gt;-X/". This is the shape of SaltForCachedUrls, "filesRevision_a.b.c.d", so a
    ''' revision with dots or hyphens still matches through [\w.\-]+.
    ''' </summary>
    Private Shared saltRegex As New Regex("\/X-salt=[\w.\-]+(\d{1,}\.){3}\d{1,}-X\/", RegexOptions.Compiled)
#End Region

#Region "HTTP handlers"

    Private Shared Sub BeginRequestHandler(ByVal sender As Object, ByVal e As EventArgs)
      Dim httpApplication = TryCast(sender, HttpApplication)
      If httpApplication Is Nothing Then
        Return
      End If

      Dim context = httpApplication.Context
      Dim requestPath = context.Request.RawUrl
      ' Only URLs carrying the salt marker are rewritten and later given long-lived caching
      ' headers.
      If -1 <> requestPath.IndexOf("/X-salt=", StringComparison.OrdinalIgnoreCase) Then
        Dim newPath = RemoveSaltFromPath(requestPath)
        ' This flag is the only signal EndRequestHandler uses to decide that the request came
        ' through a salted URL.
        context.Items.Add("isRedirected", True)

        ' Login pages get a real 307 so the browser moves to the unsalted URL and keeps the method
        ' and body. Every other path is rewritten on the server with no round trip.
        If (requestPath.ToUpperInvariant().Contains("LOGIN.ASPX")) Or (requestPath.ToUpperInvariant().Contains("IOMLOGIN.ASPX")) Then
          context.Response.Status = "307 Temporary Redirect"
          context.Response.AddHeader("Location", newPath)
          httpApplication.CompleteRequest()
        Else
          context.RewritePath(newPath)
        End If

      End If
    End Sub


    Private Shared Sub EndRequestHandler(ByVal sender As Object, ByVal e As EventArgs)
      Dim httpApplication = TryCast(sender, HttpApplication)
      ' Only salted requests that end with 200 are made cacheable, so the 307 above and any error
      ' response are never cached for a year.
      If httpApplication IsNot Nothing AndAlso httpApplication.Context.Items("isRedirected") IsNot Nothing And httpApplication.Context.Response.StatusCode = 200 Then
        Dim context = httpApplication.Context
        SetCacheHeaders(context)
      End If
    End Sub

#End Region

    ''' <summary>
    ''' Marks the response public for about a year. A new salt value makes a new URL, so a cached
    ''' copy is used only while its salt stays the same.
    ''' </summary>
    Private Shared Sub SetCacheHeaders(ByVal context As HttpContext)
      Dim cache = context.Response.Cache
      cache.SetCacheability(HttpCacheability.Public)
      Dim sliding As Long = (System.DateTime.Now.AddYears(1)).Ticks
      Dim duration As TimeSpan = New System.TimeSpan(sliding)
      cache.SetMaxAge(duration)
      cache.SetExpires(System.DateTime.UtcNow.AddYears(1))
    End Sub


    Private Shared Function RemoveSaltFromPath(ByVal path As String) As String
      Dim result = saltRegex.Replace(path, "/")
      Return result
    End Function

#Region "IHttpModule Members"

    ''' <summary>
    ''' Disposes of the resources (other than memory) used by the module that implements 
    ''' <see cref="T:System.Web.IHttpModule" />.
    ''' </summary>
    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

    ''' <summary>
    ''' Initializes a module and prepares it to handle requests.
    ''' </summary>
    ''' <param name="context">An <see cref="T:System.Web.HttpApplication" /> that provides access to the methods, properties, and events common to all application objects within an ASP.NET application</param>
    Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
      If context IsNot Nothing Then
        AddHandler context.BeginRequest, AddressOf BeginRequestHandler
        AddHandler context.EndRequest, AddressOf EndRequestHandler 'because form authentication always redirects to login.aspx, thus response code would be 302
      End If
    End Sub

#End Region
  End Class
End Namespace
