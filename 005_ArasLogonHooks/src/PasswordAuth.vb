''' <summary>
''' Implements the logon hooks for password-based signing. It ignores the configuration document and
''' passes client config values through unchanged. Only the voting dialog gets content: a password
''' and e-signature form, and a JavaScript handler that returns the MD5 hash of the password field.
''' Every other dialog code, and the main window, gets an empty string.
''' </summary>
Public Class PasswordAuth
  Implements ILogonHooks

  Public Sub New()

  End Sub

  Public Sub SetApplicationCfg(ByVal config As System.Xml.XmlDocument) Implements Aras.LogonHooks.ILogonHooks.SetApplicationCfg

  End Sub

  ''' <summary>
  ''' Returns the supplied value whatever the key, so no client setting is changed.
  ''' </summary>
  Public Function Client_config(ByVal key As String, ByVal value As Object) As Object Implements Aras.LogonHooks.ILogonHooks.Client_config
    Return value
  End Function

  ''' <summary>
  ''' Dialog codes matched against dt in both UI methods: 1 selects the voting dialog and 2 the
  ''' session-expiry dialog.
  ''' </summary>
  Private Const VotingDialog As Integer = 1
  Private Const SessionExpiresDialog  As Integer = 2

  Public Function GetHtmlForUI(dt As Integer) As String Implements Aras.LogonHooks.ILogonHooks.GetHtmlForUI
    'dependent dialogs
    If dt = VotingDialog Then
      ' The labels carry resource keys instead of text. The first input is named password, and the
      ' voting handler reads it by that name, so both must change together.
      Return "<table cellpadding=""0"" cellspacing=""0"" border=""0"" width=""90%"" cols=""4"">" & vbCrLf & "" & _
       " <tr>" & vbCrLf & "" & _
       "  <td align=""right"">" & vbCrLf & "" & _
       "    <b aras_ui_resource_key=""inbasketvd.password""></b>&nbsp;</td>" & vbCrLf & "" & _
       "  <td align=""left"">" & vbCrLf & "" & _
       "    <input type=""password"" name=""password"" size=""25"" class=""dynamicBkColor"">" & vbCrLf & "" & _
       "  </td>" & vbCrLf & "" & _
       "  <td align=""right"">" & vbCrLf & "" & _
       "    <b aras_ui_resource_key=""inbasketvd.e_signature""></b>&nbsp;</td>" & vbCrLf & "" & _
       "  <td align=""left"">" & vbCrLf & "" & _
       "    <input type=""password"" name=""esignature"" size=""30"" class=""dynamicBkColor"">" & vbCrLf & "" & _
       "  </td>" & vbCrLf & "" & _
       " </tr>" & vbCrLf & "" & _
       "</table>"
    ElseIf dt = SessionExpiresDialog  Then
      'return html for this dialog - this dialog will request this html and insert into itself
      Return ""
    End If
    ' Any other code, such as 0 or 3, also yields an empty string.
    Return ""
  End Function

  Public Function GetJSHandlerForUI(dt As Integer) As String Implements Aras.LogonHooks.ILogonHooks.GetJSHandlerForUI
    If dt = VotingDialog Then
      ' Returned as JavaScript source text; it relies on a calcMD5 function being defined where
      ' the dialog runs it.
      Return "function(){return calcMD5(password.value)}"
    ElseIf dt = SessionExpiresDialog Then
      Return ""
    End If
    Return ""
  End Function

  Public Function GetJSHandlerForMainWindow() As String Implements Aras.LogonHooks.ILogonHooks.GetJSHandlerForMainWindow
    ' No main-window handler is supplied.
    Return ""
  End Function
End Class
