' Builds and sends notification mail to an identity, expanding group identities into their member
' users. SendEmailExternal pulls an identity name and an EMail Message item out of a request item
' and passes both to SendEmailEx. SendEmailEx resolves the sender, can run the message's query
' string, fills in the subject and bodies from the item or the query results, and calls
' SendEmailToIdentityEx. Each public SendEmailToIdentity variant starts a fresh Hashtable, which
' the recursive internal method uses so that each identity name is handled once per call.
' setup_smtpmail_server_and_send then drops the message, writes it to a text file, or sends it
' over SMTP.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Net.Mail

Namespace Aras.Server.Core
Public Class EMail : Inherits CCProxy
	Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

#Region "Email Template"

    ''' <summary>
    ''' Both inputs are required. If either is missing, a general server fault is written into
    ''' responseDom and the method returns without sending anything.
    ''' </summary>
    Public Sub SendEmailExternal( ByRef itemDom As XmlDocument,  ByRef responseDom As XmlDocument)
        Dim item As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
		Dim identityName As String = GetItemProperty(item, "___aras_email_identity_name___")
		If (identityName Is Nothing) Then
			Dim errMsg As String = CCO.ErrorLookup.Lookup("SendEmail_identityNotInDom")
			XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errMsg, "Identity name not found in Dom")
			Exit Sub
		End If

		Dim email As XmlElement = item.SelectSingleNode("___aras_email_item___/Item[@type='EMail Message']")
		If (email Is Nothing) Then
			Dim errMsg As String = CCO.ErrorLookup.Lookup("SendEmail_emailNotInDom")
			XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errMsg, "EMail Message not found in Dom")
			Exit Sub
		End If

        ' The wrapper node is removed before item is passed on, so the embedded message is not
        ' part of the item later imported as the substitution context or given to
        ' GetSystemIdentity.
        item.RemoveChild(item.SelectSingleNode("___aras_email_item___"))
        SendEmailEx(item, email, identityName, responseDom)
	End Sub

    ''' <summary>
    ''' The sender is resolved first, then the template context is built, then the templates are
    ''' filled in, then the mail is sent. Errors before sending are reported in responseDom rather
    ''' than thrown.
    ''' </summary>
    Public Sub SendEmailEx(ByRef item As XmlElement, ByRef email As XmlElement, ByVal identityName As String, ByRef responseDom As XmlDocument)
        Dim queryResultDom As XmlDocument = CreateXMLDocument()

        Dim subject As String = GetItemProperty(email, "subject")
        Dim body As String = GetItemProperty(email, "body_plain")
        Dim html_body As String = GetItemProperty(email, "body_html")
        Dim sender As String = GetItemProperty(email, "from_user")
        Dim qstring As String = GetItemProperty(email, "query_string")

        Dim db As InnovatorDatabase = InnDatabase
        Dim pc As New InnovatorDBCommandParameterCollection
        ' from_user holds a User id. It is replaced by that user's login_name, but if the row
        ' exists and login_name is null, sender keeps the id.
        pc.Add("@id", InnovatorDataType.item_, sender)

        Dim sql_cmd As String = "SELECT login_name FROM " & InnDatabase.GetTableName("USER") & " WHERE id=@id"
        Dim ds As InnovatorDataSet = db.ExecuteSelectCommand(sql_cmd, pc)
        ' No matching user ends the call with an error response, and nothing is sent.
        If (Not ds.Eof)Then
			If Not ds.IsNull("login_name") Then
				sender = CStr(ds("login_name"))
			End If
		Else
			Dim errMsg As String = CCO.ErrorLookup.Lookup("SendEmail_UserNotFound")
			XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errMsg, "Sender User " & sender & "not found")
            Exit Sub
        End If

		'apply QString
		If qstring <> "" Then
			queryResultDom.LoadXml("<AML />")
			queryResultDom.DocumentElement.AppendChild(queryResultDom.ImportNode(item, True))
			qstring = CCO.Transformation.Substitution(qstring, True, "AML", queryResultDom.DocumentElement)
		End If

		' subst Body and Subject.
		queryResultDom.LoadXml("<AML />")
		If qstring <> "" Then
			Dim queryOutDom As XmlDocument = CreateXMLDocument()
			Dim queryArgDom As XmlDocument = CreateXMLDocument()
			' qstring is wrapped in an AML root and applied. Any non-zero fault in the result
			' aborts with a SendEmail_ApplyQStringFailed error.
			queryOutDom.LoadXml("<AML>" + qstring + "</AML>")
			CCO.Utilities.ApplyAML(queryOutDom, queryArgDom)
			Dim errMsg As String
			If XML.HasNonZeroFault(queryArgDom) Then
				errMsg = CCO.ErrorLookup.Lookup("SendEmail_ApplyQStringFailed")
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errMsg)
				Exit Sub
			End If
			Dim it As XmlElement
			' Every Item under any Result element is copied, so templates can refer to all
			' returned items.
			For Each it In queryArgDom.SelectNodes("//Result/Item")
				queryResultDom.DocumentElement.AppendChild(queryResultDom.ImportNode(it, True))
			Next
        Else
            queryResultDom.DocumentElement.AppendChild(queryResultDom.ImportNode(item, True))
        End If

        ' Empty templates are left unchanged; only non-empty subject and bodies go through
        ' substitution.
        If html_body <> "" Then
            html_body = CCO.Transformation.Substitution(html_body, True, "AML", queryResultDom.DocumentElement)
        End If

        If body <> "" Then
            body = CCO.Transformation.Substitution(body, True, "AML", queryResultDom.DocumentElement)
        End If

        If subject <> "" Then
            subject = CCO.Transformation.Substitution(subject, True, "AML", queryResultDom.DocumentElement)
        End If

        ' The request's identity name is mapped through GetSystemIdentity, using item, before it
        ' is used as the recipient name.
        identityName = CCO.Utilities.GetSystemIdentity(identityName, item)
        '=====================================================================================
        ' Send email to identity
        '=====================================================================================
		CCO.Email.SendEmailToIdentityEx(identityName, subject, body, html_body, sender)
		' "Ok." is set once the send call returns. The internal send method returns silently in
		' several cases, such as an unknown sender or a lookup fault, so "Ok." does not prove that
		' a message went out.
		MakeResponseMessage(responseDom, "Ok.")
    End Sub

    ''' <summary>
    ''' Plain-text variant: it passes an empty HTML body. A new Hashtable per call limits the
    ''' duplicate check to this one send.
    ''' </summary>
    Public Sub SendEmailToIdentity( ByRef to_identity As String,  ByRef subject As String,  ByRef body As String,  ByRef from_user As String)
        Dim dict As New Hashtable
        SendEmailToIdentity_internal(to_identity, subject, body, "", from_user, dict)
        dict = Nothing
    End Sub

    ''' <summary>
    ''' Same as SendEmailToIdentity but also carries an HTML body. Each call again gets its own
    ''' duplicate-check table.
    ''' </summary>
    Public Sub SendEmailToIdentityEx( ByRef to_identity As String,  ByRef subject As String,  ByRef plain_body As String,  ByRef html_body As String,  ByRef from_user As String)
        Dim dict As New Hashtable
        SendEmailToIdentity_internal(to_identity, subject, plain_body, html_body, from_user, dict)
        dict = Nothing
    End Sub

    '=====================================================================================
    Private Sub SendEmailToIdentity_internal( ByVal to_identity As String,  ByVal subject As String,  ByVal body As String,  ByVal html_body As String,  ByVal from_user As String, _
     ByVal dict As Hashtable)
        ' dict collects the identity names already visited in this top-level send. It is checked
        ' and filled before any lookup, so a name reached twice or through a cycle is handled once
        ' and the recursion ends. Example: A has members B and C, and both contain D, so D is
        ' processed once.
        If dict.Contains(to_identity) Then
            Return
        End If

        dict.Add(to_identity, to_identity)
        '----------------------------------------------------------------------
        Dim identity_id As String
        Dim identity_name As String

        Dim from_user_item As XmlElement
        Dim to_identity_item As XmlElement

        '-----------------------------------------------------------------------------
        ' get email address of from_user
        '-----------------------------------------------------------------------------
        Dim requestDom As XmlDocument = CCO.XML.CreateXMLDocument()
        Dim responseDom As XmlDocument = CCO.XML.CreateXMLDocument()

        ' The sender is looked up as a User. An empty from_user means the current session user's
        ' id; otherwise the user is matched by login_name.
        Dim node As XmlNode = requestDom.AppendChild(requestDom.CreateElement("Item"))
        XML.SetAttribute(node, "type", "User")
        XML.SetAttribute(node, "select", "email,first_name,last_name")
        If String.IsNullOrEmpty(from_user) Then
            XML.SetAttribute(node, "id", CCO.Variables.GetUserID())
        Else
            CCO.XML.SetItemProperty(node, "login_name", from_user)
        End If

        CCO.GetItem.h(requestDom, responseDom)
        ' The XPath accepts Envelope and Body either in the SOAP envelope namespace or with no
        ' namespace.
        from_user_item = responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='User']")
        If from_user_item Is Nothing Then
            Exit Sub
        End If

        ' Despite its name, identity_id holds the sender's email address, which becomes the From
        ' address below. An unknown sender, or a missing or empty address, ends the call silently.
        identity_id = CCO.XML.GetItemProperty(from_user_item, "email")
        If identity_id Is Nothing Then
            Exit Sub
        End If

        If identity_id.Length = 0 Then
            Exit Sub
        End If

        ' The sender display name is built as "first last".
        identity_name = CCO.XML.GetItemProperty(from_user_item, "first_name") + " " + CCO.XML.GetItemProperty(from_user_item, "last_name")

        from_user_item = Nothing
        '-----------------------------------------------------------------------------
        ' read identity in DB
        '-----------------------------------------------------------------------------
        requestDom.RemoveAll()
        responseDom.RemoveAll()

        node = CType(requestDom.AppendChild(requestDom.CreateElement("Item")), XmlElement)
        XML.SetAttribute(node, "type", "Identity")
        XML.SetAttribute(node, "select", "id, is_alias")
        CCO.XML.SetItemProperty(requestDom.DocumentElement, "name", to_identity)

        CCO.GetItem.h(requestDom, responseDom)
        If XML.HasAnyFault(responseDom) Then
            Exit Sub
        End If

        to_identity_item = responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Identity']")
        ' An alias identity resolves to a single user and gets one message. Otherwise the identity
        ' is treated as a group and expanded.
        If (CCO.XML.GetItemProperty(to_identity_item, "is_alias") = "1") Then
            '-----------------------------------------------------------------------------
            ' read user represented by alias
            '-----------------------------------------------------------------------------
            requestDom.LoadXml("<Item type='Alias' select='source_id(email,first_name,last_name)'><related_id>" + to_identity_item.GetAttribute("id") + "</related_id></Item>")
            responseDom.RemoveAll()

            CCO.GetItem.h(requestDom, responseDom)
            Dim user_item As XmlElement = responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Alias']/source_id/Item[@type='User']")
            If user_item Is Nothing Then
                Exit Sub
            End If

            '-----------------------------------------------------------------------------
            ' send email
            '-----------------------------------------------------------------------------
            Dim to_email As String = CCO.XML.GetItemProperty(user_item, "email")
            ' A missing recipient address rolls back transactions and throws, unlike a missing
            ' sender address, which returns quietly.
            If to_email Is Nothing OrElse to_email.Length = 0 Then
                CCO.Utilities.RollbackTransactionsAndThrowException("Email address for to_identity not found or invalid")
                Return
            End If

            Dim to_name As String = CCO.XML.GetItemProperty(user_item, "first_name") + " " + CCO.XML.GetItemProperty(user_item, "last_name")

            ' UTF-8 is used for the display names, so non-ASCII names can be encoded.
            Dim from_address As New MailAddress(identity_id, identity_name, System.Text.Encoding.UTF8)
            Dim to_address As New MailAddress(to_email, to_name, System.Text.Encoding.UTF8)

            Using msg As New MailMessage(from_address, to_address)
                msg.Subject = subject

                ' Case by case: no plain body but HTML gives an HTML-only message; neither body
                ' gives an empty plain message; both give an HTML body with the plain text as an
                ' alternate view; plain only gives a plain message.
                If (String.IsNullOrEmpty(body)) Then

                    If (html_body <> "") Then
                        msg.IsBodyHtml = True
                        msg.Body = html_body
                    Else
                        msg.IsBodyHtml = False
                        msg.Body = ""
                    End If

                ElseIf (html_body <> "") Then
                    msg.IsBodyHtml = True
                    msg.Body = html_body

                    Dim alternateView As AlternateView = AlternateView.CreateAlternateViewFromString(body)
                    msg.AlternateViews.Add(alternateView)
                Else
                    msg.IsBodyHtml = False
                    msg.Body = body
                End If

                ' The UTF-8 body encoding applies in every branch above.
                msg.BodyEncoding = System.Text.Encoding.UTF8

                ' The message is sent inside the Using block, so it is disposed once sending or
                ' writing finishes.
                setup_smtpmail_server_and_send(msg)
            End Using

        Else
            '-----------------------------------------------------------------------------
            ' read and iterate members
            '-----------------------------------------------------------------------------
            requestDom.LoadXml("<Item type='Identity' select='id'><name/><Relationships><Item type='Member' action='get' select='related_id(name)' isCriteria='0'/></Relationships></Item>")
            CCO.XML.SetItemProperty(requestDom.DocumentElement, "name", to_identity)
            responseDom.RemoveAll()

            CCO.GetItem.h(requestDom, responseDom)
            If XML.HasAnyFault(responseDom) Then
                Exit Sub
            End If

            to_identity_item = responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Identity']")
            If to_identity_item Is Nothing Then
                Exit Sub
            End If

            Dim member As XmlElement
            ' Each member name recurses with the same dict and the same sender and content. A
            ' non-alias identity with no members sends nothing.
            For Each member In to_identity_item.SelectNodes("Relationships/Item[@type='Member']/related_id/Item[@type='Identity']")
                ' to_identity is passed ByVal, so reusing it here does not affect the caller's
                ' value.
                to_identity = CCO.XML.GetItemProperty(member, "name")
                SendEmailToIdentity_internal(to_identity, subject, body, html_body, from_user, dict)
            Next
        End If

    End Sub
    ''' <summary>
    ''' The mode comes from the email_debug_option operating parameter and defaults to "send".
    ''' </summary>
    Public Sub setup_smtpmail_server_and_send( ByVal msg As MailMessage)
        Dim opt As String = CStr(InnovatorApplication.GetOperatingParameter(CCO.Session, "email_debug_option", "send"))
        ' With debug logging on, the sender, all recipients and the subject are logged along with
        ' the mode.
        If CCO.Startup.debuglogp() Then
            Dim from As String = msg.From.DisplayName + " <" + msg.From.Address + ">"
            Dim tos As String = String.Empty
            Dim to_ As MailAddress
            For Each to_ In msg.To
                tos &= to_.DisplayName + " <" + to_.Address + ">; "
            Next

            CCO.Startup.debuglog("email(" + opt + ")", "FROM={" + from + "} TO={" + tos + "} SUBJECT={" + msg.Subject + "}")
        End If
        Select Case (opt)
            ' "supress" must match exactly as spelled. The message is dropped without logging
            ' beyond the debug line.
            Case "supress"
            Case "file"
                ' The folder comes from the temp_folder parameter, defaulting to the server's temp
                ' path. The name joins a timestamp down to hundredths of a second with a new id,
                ' so files created in the same instant still get different names.
                Dim txt_path As String = CStr(InnovatorApplication.GetOperatingParameter(CCO.Session, "temp_folder", Utilities.ServerMapPath("temp")))
                Dim txt_file As String = DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss-ff", System.Globalization.DateTimeFormatInfo.InvariantInfo) + "-" + CCO.Utilities.NewID() + ".txt"
                Dim txt_pathname As String = txt_path + "\" + txt_file

                CCO.Startup.debuglog("file", txt_pathname)

                Dim objWrtr As System.IO.StreamWriter = Nothing
                Try
                    objWrtr = New System.IO.StreamWriter(txt_pathname)
                    objWrtr.Write("TO: ")
                    objWrtr.Write(msg.To)
                    objWrtr.Write(ControlChars.CrLf)
                    objWrtr.Write("FROM: ")
                    objWrtr.Write(msg.From)
                    objWrtr.Write(ControlChars.CrLf)
                    objWrtr.Write("SUBJECT: ")
                    objWrtr.Write(msg.Subject)
                    objWrtr.Write(ControlChars.CrLf)
                    ' Only the main Body is written, so an alternate plain view added above does
                    ' not appear in the file.
                    objWrtr.Write(msg.Body)
                Finally
                    ' The Finally block closes the file even if a write fails.
                    If objWrtr IsNot Nothing Then
                        objWrtr.Close()
                    End If
                End Try

            Case Else
                ' Every other value, including the default "send", uses SMTP. A configured address
                ' of "queue", in any case, switches to the IIS pickup directory instead of a
                ' server host.
                Dim config As InnovatorServerConfig = InnovatorServerConfig.GetServerConfig()
                Dim serveraddr As String = config.GetSMTPServerInfo().GetSMTPServerAddress()
                Dim smtp As SmtpClient
                If LCase(serveraddr) <> "queue" Then
                    smtp = New SmtpClient(serveraddr)
                Else
                    smtp = New SmtpClient()
                    smtp.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis
                End If
                Try
                    smtp.Send(msg)
                Catch exp As System.Exception
                    ' The innermost exception's message is passed on when transactions are rolled
                    ' back, so the caller sees the root cause. The Finally block disposes the
                    ' client either way.
                    exp = exp.GetBaseException()
                    CCO.Utilities.RollbackTransactionsAndThrowException(exp.Message)
                Finally
                    smtp.Dispose()
                End Try
        End Select
    End Sub


    '=====================================================
#End Region
End Class
End Namespace
