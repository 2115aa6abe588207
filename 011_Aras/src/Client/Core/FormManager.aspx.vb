' Passes a form's text between two requests through the ASP.NET runtime cache. A POST stores the
' form text taken from a SOAP envelope, and a later GET reads it back once. Both requests find the
' entry by the same SHA-256 key, built from the request parameters and the AUTHUSER and
' AUTHPASSWORD headers. The GET must therefore repeat every value the POST sent.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Web.Caching
Imports System.Security.Cryptography
Imports System.IO
Imports Aras.Net

Namespace Client.Core
  Public Class FormManager
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim reply As String = String.Empty
      Dim formId As String = Request.Params("formId")
      Dim itemTypeId As String = Request.Params("itemTypeId")
      Dim mode As String = Request.Params("mode")
      Dim languageCode As String = Request.Params("languageCode")
      Dim database As String = Request.Params("database")
      Dim formLastModifiedDate As String = Request.Params("formLastModifiedDate")
      Dim itemTypeLastModifiedDate As String = Request.Params("itemTypeLastModifiedDate")
      Dim user As String = Request.Headers("AUTHUSER")
      Dim password As String = Request.Headers("AUTHPASSWORD")

      ' Values are joined in this fixed order with no separators, and a missing parameter adds
      ' nothing.
      AppendParameter(reply, formId)
      AppendParameter(reply, itemTypeId)
      AppendParameter(reply, mode)
      AppendParameter(reply, languageCode)
      AppendParameter(reply, database)
      AppendParameter(reply, formLastModifiedDate)
      AppendParameter(reply, itemTypeLastModifiedDate)
      AppendParameter(reply, user)
      AppendParameter(reply, password)

      Using sha = SHA256.Create()
        Dim cacheKey = System.Convert.ToBase64String(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(reply)))

        Select Case Request.HttpMethod
          Case "POST"
            Using reader As New StreamReader(Request.InputStream)
              Dim postFormInstanceResult = reader.ReadToEnd()
              Dim postFormInstanceBody = WindowsAuthenticationHelper.CreateXmlDocument()
              postFormInstanceBody.LoadXml(postFormInstanceResult)

              Dim xnm As XmlNamespaceManager = New XmlNamespaceManager(postFormInstanceBody.NameTable)
              xnm.AddNamespace("SOAP-ENV", "http://schemas.xmlsoap.org/soap/envelope/")

              ' The body must contain SOAP-ENV:Envelope/SOAP-ENV:Body/PostFormInstance/form.
              ' PostFormInstance and form are matched without a namespace.
              Dim form As String = postFormInstanceBody.SelectSingleNode("SOAP-ENV:Envelope/SOAP-ENV:Body/PostFormInstance/form", xnm).InnerText

              ' Cache.Add keeps any existing entry under the same key. The entry has no absolute
              ' expiry and a one-minute sliding expiry.
              System.Web.HttpRuntime.Cache.Add(cacheKey, form, Nothing, DateTime.MaxValue, System.DateTime.Now.AddMinutes(1) - System.DateTime.Now, CacheItemPriority.Normal, Nothing)
            End Using
          Case Else 'GET
            Dim cache As Object = System.Web.HttpRuntime.Cache.[Get](cacheKey)
            Dim body = WindowsAuthenticationHelper.CreateXmlDocument()
            body.LoadXml("<form />")

            If cache IsNot Nothing Then
              With Response
                .ContentEncoding = System.Text.Encoding.UTF8
                .ContentType = "text/xml"
                Dim caching = .Cache
                caching.SetCacheability(HttpCacheability.Private)
                caching.AppendCacheExtension(String.Format(System.Globalization.CultureInfo.InvariantCulture, "max-age={0}", 365 * 24 * 60 * 60))
              End With

              ' The entry is removed once it is read, so a second GET with the same key gets a
              ' 404.
              System.Web.HttpRuntime.Cache.Remove(cacheKey)

              body.DocumentElement.InnerText = cache.ToString()
            Else
              ' When no entry is cached, the reply is an empty <form /> with status 404.
              Response.StatusCode = 404
            End If

            Response.Output.Write(body.InnerXml)
        End Select
      End Using
    End Sub

    Private Shared Sub AppendParameter(ByRef reply As String, ByVal value As String)
      reply += value
    End Sub
  End Class
End Namespace
