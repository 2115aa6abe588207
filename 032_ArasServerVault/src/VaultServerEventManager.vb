' Tells a remote server that a vault event touched a list of file IDs, then logs off.
' SendInitiatingEvent reads the vault ID, credentials and database from the current request and
' builds an ApplyItem body. It posts the body asynchronously. SetHeaders applies headers from an
' InitiatingEventData object. OnCompleteInitiatingEvent logs the reply, changes that same object
' to a logoff, and sends the logoff synchronously with the same cookie container, so it ends the
' session the first request opened.
Imports System.IO
Imports Aras.Net
Imports System.Web

Friend Class VaultServerEventManager

    Private ReadOnly _context As IHttpContext
    Private ReadOnly _innovatorServerUrl As String

    Friend Sub New(ByVal vaultServer As VaultServer)
        _innovatorServerUrl = vaultServer.InnovatorServerUrl
        _context = vaultServer.Context
    End Sub

    ''' <summary>
    ''' Nothing is sent for an empty ID list or when no vault ID can be found.
    ''' </summary>
    Friend Sub SendInitiatingEvent(ByVal idlist As List(Of String), ByVal notificationType As NotificationEventType, Optional ByVal userToken As String = Nothing)
        If Not idlist.Any Then _
            Return

        Dim request As IHttpRequest = _context.Request
        Dim vaultId As String = Nothing
        Dim authuser As String = Nothing
        Dim db As String = Nothing
        Dim authpassword As String = Nothing

        ' onDemand prefers headers and falls back to form fields, and takes the database from
        ' dbName or else DATABASE. onChange reads only form fields. Any other type leaves the
        ' vault ID Nothing and returns.
        If notificationType = NotificationEventType.onDemand Then
            vaultId = request.Params.Get("VAULTID")
            authuser = If(request.Headers.Get("AUTHUSER"), request.Form.Get("AUTHUSER"))
            authpassword = If(request.Headers.Get("AUTHPASSWORD"), request.Form.Get("AUTHPASSWORD"))
            db = If(request.Params.Get("dbName"), request.Params.Get("DATABASE"))
        ElseIf notificationType = NotificationEventType.onChange Then
            vaultId = request.Form.Get("VAULTID")
            authuser = request.Form.Get("AUTHUSER")
            authpassword = request.Form.Get("AUTHPASSWORD")
            db = request.Form.Get("DATABASE")
        End If

        If [String].IsNullOrEmpty(vaultId) Then Return

        Const xmlTemplate As String = "<Item type='File' action='VaultServerEvent' idlist='{0}' event='{1}'>" &
                                      vbTab & "<Relationships>" &
                                      vbTab & vbTab & "<Item type='Located'>" &
                                      vbTab & vbTab & vbTab & "<related_id>" &
                                      vbTab & vbTab & vbTab & vbTab & "<Item type='Vault' id='{2}'/>" &
                                      vbTab & vbTab & vbTab & "</related_id>" &
                                      vbTab & vbTab & "</Item>" &
                                      vbTab & "</Relationships>" &
                                      "</Item>"

        ' IDs are joined with commas, the event type is written as its enum name, and the vault ID
        ' is XML-escaped before insertion.
        Dim body As String = [String].Format(System.Globalization.CultureInfo.InvariantCulture, xmlTemplate, String.Join(",", idlist), notificationType, System.Security.SecurityElement.Escape(vaultId))
        Dim cookieContainerProvider As ICookieContainerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider()

        Utils.SendAsyncRequest(New Uri(_innovatorServerUrl), body, cookieContainerProvider, AddressOf OnCompleteInitiatingEvent, AddressOf SetHeaders,
                         New InitiatingEventData(cookieContainerProvider, "ApplyItem", authuser, authpassword, db, True, userToken), 0)
    End Sub

    Private Shared Sub SetHeaders(ByVal wReq As System.Net.HttpWebRequest, ByVal data As Object)
        Dim eventData As InitiatingEventData = DirectCast(data, InitiatingEventData)
        Utils.SetStandardHeaders(wReq, eventData.SoapAction, eventData.User, eventData.Pwd, eventData.Db, eventData.UserToken)
        If eventData.AutoAuth Then
            ' Sent only with the first request; the completion handler clears AutoAuth before the
            ' logoff.
            wReq.Headers.Add("LIKEVALIDATEUSER", "1")
        End If
    End Sub

    Private Sub OnCompleteInitiatingEvent(ByVal result As AsyncResponseState)
        System.Diagnostics.Trace.WriteLine("The initiating event was sent with result: " & (If(result.Doc Is Nothing, "[unknown]", result.Doc.OuterXml)))

        Dim eventData As InitiatingEventData = DirectCast(result.Data, InitiatingEventData)
        ' The object is reused so the logoff carries the same credentials and cookie container as
        ' the event request.
        eventData.SoapAction = "Logoff"
        eventData.AutoAuth = False

        Dim uri As New Uri(_innovatorServerUrl)
        Utils.SendSyncRequest(uri, "<logoff skip_unlock='1'/>", eventData.CookieContainerProvider, AddressOf SetHeaders, eventData)
    End Sub

    ''' <summary>
    ''' Passed through the async call so the completion handler can reach the cookie container and
    ''' header values.
    ''' </summary>
    Private Class InitiatingEventData
        Inherits HttpHeaderData

        Friend ReadOnly CookieContainerProvider As ICookieContainerProvider
        Friend AutoAuth As Boolean
        Friend UserToken As String

        Friend Sub New(cookieContainerProvider As ICookieContainerProvider, soapAction As String, user As String, pwd As String, db As String, autoAuth As Boolean, userToken As String)
            MyBase.New(soapAction, user, pwd, db)
            Me.CookieContainerProvider = cookieContainerProvider
            Me.AutoAuth = autoAuth
            Me.UserToken = userToken
        End Sub
    End Class

End Class
