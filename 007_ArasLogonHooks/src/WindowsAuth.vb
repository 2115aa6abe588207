Imports System.Text
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices


<ComVisible(False)> _
Public Class WindowsAuth
    Implements ILogonHooks

    ''' <summary>
    ''' Values of the dt argument to GetHtmlForUI and GetJSHandlerForUI. Both return an empty string
    ''' for SessionExpiresDialog and for any other value.
    ''' </summary>
    Private Const VotingDialog As Integer = 1
    Private Const SessionExpiresDialog As Integer = 2

    ''' <summary>
    ''' Captured from the current request in SetApplicationCfg and read by GetGs and
    ''' SetupComputation, so query and server variables come from the request that supplied the
    ''' configuration.
    ''' </summary>
    Private context As System.Web.HttpContext
    Private cfg_document As System.Xml.XmlDocument
    ''' <summary>
    ''' The ClientLogon element whose attributes GetCfg reads. When the section is absent this is a
    ''' new, unattached element with no attributes, so every GetCfg call returns its default.
    ''' </summary>
    Private cfg As System.Xml.XmlElement

    ''' <summary>
    ''' Set once SetupComputation has finished, so the login values are computed at most once per
    ''' instance.
    ''' </summary>
    Private setup_flag As Boolean
    ''' <summary>
    ''' These defaults remain when there is no username query parameter, the server variable is
    ''' empty and empty_logon_user_allow_direct is not true. All flags are the strings true and
    ''' false, not Booleans.
    ''' </summary>
    Private login_username As String = "NotValidUser"
    Private login_password As String = ""
    Private hash_password_flag As String = "false"
    Private login_hide_password As String = "true"
    Private login_noprompt_username As String = "true"
    Private login_ignore_cookies As String = "true"

    Public Sub SetApplicationCfg(config As System.Xml.XmlDocument) Implements Aras.LogonHooks.ILogonHooks.SetApplicationCfg
        context = System.Web.HttpContext.Current
        cfg_document = config
        cfg = DirectCast(Me.cfg_document.SelectSingleNode("/Innovator/ClientLogon"), System.Xml.XmlElement)
        If cfg Is Nothing Then
            context.Trace.Write("Aras.LogonHooks.WindowsAuth", "No ClientLogon configured")
            cfg = Me.cfg_document.CreateElement("ClientLogon")
        End If
    End Sub

    ''' <summary>
    ''' Answers the logon page's setting lookups by key. Keys that depend on the caller's identity
    ''' run Setup first, while login_noprompt_username and login_ignore_cookies return the current
    ''' field, which is still the initial true unless an earlier key already triggered Setup.
    ''' </summary>
    Public Function Client_config(key As String, value As Object) As Object Implements Aras.LogonHooks.ILogonHooks.Client_config

        Select Case key

            ' setup_qs, login_hide_database and login_database all return the caller's value
            ' unchanged and ignore the configuration.
            Case "setup_qs"
                Return value

            Case "hash_password_flag"
                Setup()
                Return Me.hash_password_flag

            Case "login_noprompt_username"
                Return Me.login_noprompt_username

            Case "login_username"
                Setup()
                Return Me.login_username

            Case "login_ignore_cookies"
                Return Me.login_ignore_cookies

            Case "login_hide_password"
                Setup()
                Return Me.login_hide_password

            Case "login_password"
                Setup()
                Return Me.login_password

            Case "login_hide_database"
                Return value

            Case "login_database"
                Return value

            ' Decides automatic submission. A bypass_logon_form=false query forces the form;
            ' otherwise bypass is considered only when the password is hidden, the username is not
            ' prompted and cookies are ignored.
            Case "login_onload_submit"
                Setup()

                'bypass_logon_form=false forces logon form
                'bypass_logon_form=true forces autologin
                'bypass_logon_form=NULL is the default

                Dim is_bypass As String = GetGs("bypass_logon_form", "NULL")

                If (is_bypass = "false") Then
                    Return "false"
                End If

                ' Force bypass when non-interactive login is possible

                If _
                    (Me.login_hide_password = "true") _
                    And (Me.login_noprompt_username = "true") _
                    And (Me.login_ignore_cookies = "true") _
                Then

                    If (is_bypass = "true") Then
                        Return "true"
                    End If

                    ' For example, a domain user leaves all three flags true, so with no query
                    ' parameter and no bypass_logon_form attribute this returns false. A direct
                    ' user has login_hide_password false and falls through to value.
                    Return GetCfg("bypass_logon_form", "false")

                End If

                ' When interactive input is needed, the caller's default stands, apart from the
                ' explicit false above.
                Return value

            Case "bypass_logon_wait"

                ' Returns the configured wait or an empty string, never the caller's value.
                Return GetCfg("bypass_logon_wait", "")

            Case Else

                ' Any other key is read as a ClientLogon attribute of the same name, falling back
                ' to the caller's value converted to String.
                Return GetCfg(key, CType(value, String))

        End Select

    End Function

    ''' <summary>
    ''' For the voting dialog, returns markup with a zero-size object that loads InnovatorPwdGetter
    ''' from the Windows-auth assembly, plus password and e-signature inputs whose labels carry
    ''' aras_ui_resource_key attributes.
    ''' </summary>
    Public Function GetHtmlForUI(ByVal dt As Integer) As String Implements ILogonHooks.GetHtmlForUI
        If dt = WindowsAuth.VotingDialog Then
            Return _
                " <object id=" & Chr(34) & "winauthhooks" & Chr(34) & " style=" & Chr(34) & "width:0%;height:0%" & Chr(34) _
                & " classid=" & Chr(34) & "../../cbin/Aras.LogonHooks.WindowsAuth.dll#Aras.LogonHooks.InnovatorPwdGetter" & Chr(34) & ">" _
                & "</object>" + Chr(13) + Chr(10) _
                & "<table cellpadding=" & Chr(34) & "0" & Chr(34) & " cellspacing=" & Chr(34) & "0" & Chr(34) _
                & " border=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "90%" & Chr(34) _
                & " cols=" & Chr(34) & "4" & Chr(34) & ">" + Chr(13) + Chr(10) _
                & " <tr>" + Chr(13) + Chr(10) _
                & "  <td align=" & Chr(34) & "right" & Chr(34) & ">" + Chr(13) + Chr(10) _
                & "    <b aras_ui_resource_key=" & Chr(34) & "inbasketvd.password" & Chr(34) & "></b>&nbsp;</td>" + Chr(13) + Chr(10) _
                & "  <td align=" & Chr(34) & "left" & Chr(34) & ">" + Chr(13) + Chr(10) _
                & "    <input type=" & Chr(34) & "password" & Chr(34) & " name=" & Chr(34) & "password" & Chr(34) _
                & " size=" & Chr(34) & "25" & Chr(34) & " class=" & Chr(34) & "dynamicBkColor" & Chr(34) & ">" + Chr(13) + Chr(10) _
                & "  </td>" + Chr(13) + Chr(10) _
                & "  <td align=" & Chr(34) & "right" & Chr(34) & ">" + Chr(13) + Chr(10) _
                & "    <b aras_ui_resource_key=" & Chr(34) & "inbasketvd.e_signature" & Chr(34) & "></b>&nbsp;</td>" + Chr(13) + Chr(10) _
                & "  <td align=" & Chr(34) & "left" & Chr(34) & ">" + Chr(13) + Chr(10) _
                & "    <input type=" & Chr(34) & "password" & Chr(34) & " name=" & Chr(34) & "esignature" & Chr(34) _
                & " size=" & Chr(34) & "30" & Chr(34) & " class=" & Chr(34) & "dynamicBkColor" & Chr(34) & ">" + Chr(13) + Chr(10) _
                & "  </td>" + Chr(13) + Chr(10) _
                & " </tr>" + Chr(13) + Chr(10) _
                & "</table>"
        ElseIf dt = WindowsAuth.SessionExpiresDialog Then
            Return ""
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' For the voting dialog, returns the source of a JavaScript function that yields a password.
    ''' Login names matching allowed_direct_users get the MD5 of the typed password computed in the
    ''' page; other names go through getUserPasswordViaWinAuth, evaluated into a local function and
    ''' called with the window, the login name and the typed password.
    ''' </summary>
    Public Function GetJSHandlerForUI(ByVal dt As Integer) As String Implements ILogonHooks.GetJSHandlerForUI
        If dt = WindowsAuth.VotingDialog Then
            ' The browser RegExp built from this pattern is case-sensitive, whereas the
            ' server-side match in SetupComputation ignores case. An empty pattern matches every
            ' login name.
            Dim userconf As String = GetCfg("allowed_direct_users")
            ' Any exception from the Windows-auth call is caught and ignored, so the generated
            ' function then returns undefined.
            Dim data As String = "function (){" & Chr(13) & Chr(10) _
                & "  var re = new RegExp(" & Chr(34) & userconf & Chr(34) & ");" & Chr(13) & Chr(10) _
                & "  var uname = aras.getLoginName(); " & Chr(13) & Chr(10) _
                & "  if( re.test(uname) ){" & Chr(13) & Chr(10) _
                & "     return calcMD5(password.value);" & Chr(13) & Chr(10) _
                & "  }" & Chr(13) & Chr(10) _
                & "  else{" & Chr(13) & Chr(10) _
                & "     var result,func;" & Chr(13) & Chr(10) _
                & "func = 'func=' + aras.browserHelper.getUserPasswordViaWinAuth.toString(); eval(func);" & Chr(13) & Chr(10) _
                & "     try{" & Chr(13) & Chr(10) _
                & "      result = func(window, uname, password.value);" & Chr(13) & Chr(10) _
                & "     }" & Chr(13) & Chr(10) _
                & "     catch(exc)" & Chr(13) & Chr(10) _
                & "     {}" & Chr(13) & Chr(10) _
                & "     return result;" & Chr(13) & Chr(10) _
                & "  }" & Chr(13) & Chr(10) _
                & "}"
            Return data
        ElseIf dt = WindowsAuth.SessionExpiresDialog Then
            Return ""
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Registers the Windows-auth logout handler on the main window's AfterLogout event.
    ''' </summary>
    Public Function GetJSHandlerForMainWindow() As String Implements ILogonHooks.GetJSHandlerForMainWindow
        Return "aras.registerEventHandler('AfterLogout', window , aras.browserHelper.winAuthLogout);"
    End Function

    ''' <summary>
    ''' Runs SetupComputation at most once. The flag is set only after it returns, so an exception
    ''' lets the next call try again.
    ''' </summary>
    Private Sub Setup()
        If setup_flag Then
            Return
        End If
        SetupComputation()
        Me.setup_flag = True
    End Sub

    Private Function GetCfg(ByVal key As String) As String
        Return GetCfg(key, "")
    End Function

    ''' <summary>
    ''' GetAttribute returns an empty string for a missing attribute, so a missing or empty
    ''' attribute both give defval.
    ''' </summary>
    Private Function GetCfg(ByVal key As String, defval As String) As String
        Dim value As String = cfg.GetAttribute(key)
        If String.IsNullOrEmpty(value) Then
            Return defval
        End If
        Return value
    End Function

    ''' <summary>
    ''' Reads the query string of the captured request; a missing or empty parameter gives defval.
    ''' </summary>
    Private Function GetGs(ByVal key As String, defval As String) As String
        Dim value As String = context.Request.QueryString.Item(key)
        If String.IsNullOrEmpty(value) Then
            Return defval
        End If
        Return value
    End Function

    ''' <summary>
    ''' Fills login_username, login_password, hash_password_flag and the UI flags. A username query
    ''' parameter takes precedence and is checked against allowed_direct_users; otherwise the
    ''' Windows logon name is split into domain and user, filtered by the denied and allowed
    ''' patterns, and given either the debugging password or a password derived from shared_secret.
    ''' </summary>
    Private Sub SetupComputation()
        Dim Guser As String = context.Request.QueryString.Item("username")
        Dim Gpass As String = context.Request.QueryString.Item("password")

        ' A missing or empty allowed_direct_users gives an empty pattern, which matches every
        ' username.
        Dim allowed_direct_users As String = GetCfg("allowed_direct_users")

        If (Not String.IsNullOrEmpty(Guser)) Then

            context.Trace.Write("Aras.LogonHooks.WindowsAuth", "username=" & Guser & " allowed=" & allowed_direct_users)

            Dim reg1 As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(allowed_direct_users, Text.RegularExpressions.RegexOptions.IgnoreCase)

            If (reg1.IsMatch(Guser)) Then

                If Gpass Is Nothing Then
                    Gpass = ""
                End If

                Me.login_username = Guser
                Me.login_password = Gpass
                ' A 32-character password is taken as already hashed and leaves hash_password_flag
                ' false. Any other length, e.g. 6 for secret, sets it to true.
                If (Me.login_password.Length <> 32) Then
                    Me.hash_password_flag = "true"
                End If
                ' Setting login_hide_password to false also stops login_onload_submit from forcing
                ' a bypass for this user.
                Me.login_hide_password = "false"

                context.Trace.Write("Aras.LogonHooks.WindowsAuth", "allowed direct access")

            Else

                context.Trace.Write("Aras.LogonHooks.WindowsAuth", "not allowed direct access")
                ' A rejected direct user gets a prefixed placeholder name and an empty password,
                ' with the hash flag true and the password hidden.
                Me.login_username = "Denied direct " & Guser
                Me.login_password = ""
                Me.hash_password_flag = "true"
                Me.login_hide_password = "true"

            End If

            ' Any username parameter, allowed or not, skips the Windows logon path.
            Return

        End If

        ' windows domain login
        Dim ServerVariableKey As String = GetCfg("logon_user_server_variable", "LOGON_USER")
        ' The server variable defaults to LOGON_USER and can be renamed through
        ' logon_user_server_variable.
        Dim Suser As String = context.Request.ServerVariables.Item(ServerVariableKey)

        ' VB compares Nothing as equal to an empty string, so a missing variable also lands here.
        If Suser = "" Then

            ' Only with empty_logon_user_allow_direct=true does an anonymous request get a blank,
            ' prompted, cookie-using form. Otherwise the NotValidUser defaults stay.
            If GetCfg("empty_logon_user_allow_direct") = "true" Then

                Me.login_username = ""
                Me.login_password = ""
                Me.hash_password_flag = "true"
                Me.login_hide_password = "false"
                Me.login_noprompt_username = "false"
                Me.login_ignore_cookies = "false"

            End If

            Return

        End If

        Dim domain_delim As String = GetCfg("logon_user_domain_delimiter", "\")
        Dim position As Int32 = Suser.IndexOf(domain_delim, StringComparison.Ordinal)

        Dim domain_name As String = ""
        Dim domain_user As String = ""

        ' With no delimiter the whole value is the user and the domain stays empty, so
        ' allowed_domain_names must match an empty string.
        If position < 0 Then
            domain_user = Suser
        Else

            If (GetCfg("logon_user_domain_first", "true") = "true") Then
                domain_name = Suser.Substring(0, position)
                domain_user = Suser.Substring(position + 1)
            Else
                domain_user = Suser.Substring(0, position)
                domain_name = Suser.Substring(position + 1)
            End If

        End If

        context.Trace.Write("Aras.LogonHooks.WindowsAuth", "domain_name=" & domain_name & " domain_user=" & domain_user)

        Dim denied_domain_users As String = GetCfg("denied_domain_users")
        Dim reg2 As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(denied_domain_users, Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' The emptiness check is needed because an empty pattern matches everything and would
        ' otherwise deny every user.
        If (denied_domain_users <> "" AndAlso reg2.IsMatch(domain_user)) Then

            context.Trace.Write("Aras.LogonHooks.WindowsAuth", "not allowed domain user access")
            ' The denied branches change only the username and leave the password and flags at
            ' their initial values.
            Me.login_username = "Denied user " & Suser
            Return

        End If

        ' An empty allowed_domain_names or allowed_domain_users pattern matches any value,
        ' admitting every domain or user.
        Dim allowed_domain_names As String = GetCfg("allowed_domain_names")
        Dim reg3 As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(allowed_domain_names, Text.RegularExpressions.RegexOptions.IgnoreCase)

        If (Not reg3.IsMatch(domain_name)) Then

            context.Trace.Write("Aras.LogonHooks.WindowsAuth", "not in allowed domain names=" & allowed_domain_names)
            Me.login_username = "Denied domain [" & domain_name & "]"
            Return

        End If

        Dim allowed_domain_users As String = GetCfg("allowed_domain_users")
        Dim reg4 As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(allowed_domain_users, Text.RegularExpressions.RegexOptions.IgnoreCase)

        If (Not reg4.IsMatch(domain_user)) Then

            context.Trace.Write("Aras.LogonHooks.WindowsAuth", "not in allowed domain users=" & allowed_domain_users)
            Me.login_username = "Denied user " & Suser
            Return

        End If

        Me.login_username = domain_user

        ' A configured debugging_password replaces the derived password and is flagged for
        ' hashing, like a typed password.
        Dim plain_password As String = GetCfg("debugging_password")
        If plain_password <> "" Then
            hash_password_flag = "true"
            Me.login_password = plain_password
            context.Trace.Write("Aras.LogonHooks.WindowsAuth", "using debugging_password value")
            Return
        End If

        Dim shared_secret As String = GetCfg("shared_secret")
        ' Lower-casing with the invariant culture makes User1 and user1 derive the same password.
        Dim SuserLow As String = domain_user.ToLower(System.Globalization.CultureInfo.InvariantCulture)

        ' The derived value below is already hex MD5, so it is flagged as not to be hashed again.
        Me.hash_password_flag = "false"

        ' The password is the MD5 hex of MD5(secret) + MD5(lowercased user) + lowercased user +
        ' secret, each inner MD5 as 32 uppercase hex digits. For user1, the hashed input is 32 +
        ' 32 + 5 characters plus the secret's length.
        Me.login_password = _
            md5string16( _
                md5string16(shared_secret) _
                + md5string16(SuserLow) _
                + SuserLow _
                + shared_secret _
            )

    End Sub

    ''' <summary>
    ''' Also called by InnovatorPwdGetter. Returns 32 uppercase hex characters, two per digest byte,
    ''' for any input, including an empty string.
    ''' </summary>
    Friend Shared Function md5string16(ByVal input As String) As String
        ' compute the uppercase hex digits of the MD5 of the ASCII string

        Using myMD5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()

            Dim myASCIIEncoder As ASCIIEncoding = New ASCIIEncoding

            ' ASCIIEncoding replaces characters outside 0 to 127 with a question mark, so
            ' different non-ASCII strings can give the same digest.
            Dim inputBuffer() As Byte = myASCIIEncoder.GetBytes(input)
            Dim Bytes() As Byte = myMD5.ComputeHash(inputBuffer)

            Dim builder As System.Text.StringBuilder = New System.Text.StringBuilder(16)

            Dim BytesIndex As Int32

            ' MD5 always produces 16 bytes, so indices 0 to 15 cover the whole digest.
            For BytesIndex = 0 To 15
                builder.AppendFormat("{0:X2}", Bytes(BytesIndex))
            Next

            Return builder.ToString()

        End Using

    End Function

End Class
