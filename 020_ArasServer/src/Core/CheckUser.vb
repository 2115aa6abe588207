' Enforces a named-license seat limit when a User is saved with logon_enabled set to 1. Main reads
' the request item and acts only when the application's lic_type is Named. It then runs a get that
' counts other enabled users and compares that count with lic_count. If the count is larger it
' writes a fault into outDom; otherwise outDom is left untouched.
Imports System.Xml
Namespace Aras.Server.Core
Friend Class CheckUser
    Inherits Aras.Server.Core.CCProxy
    Implements IInternalMethod
    Public Sub New(ByRef callContext As CallContext)
      MyBase.New(callContext)
   End Sub
    Friend Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim reqItem As XmlElement         '/Item element of original request Item in inDoms
        Dim action As String
        Dim action_node As XmlNode        'action attribute of the Item element
        Dim userLoginEnabled As String
        Dim tItem As XmlNode

        reqItem = CCO.XML.GetNotNullRequestItem(inDom)
        userLoginEnabled = CCO.XML.GetItemProperty(reqItem, "logon_enabled")

        '  Action "checkuser" provides checks on the number of users during the add/set logon_enabled.
        action_node = reqItem.Attributes("action")
        ' A request without an action attribute is treated as an empty action, which takes the
        ' non-add branch below and so excludes the item's own id.
        action = "" 'initialize action to ''
        If Not action_node Is Nothing Then
            action = action_node.Value ' action has a value => reassign to real action's value
        End If

        'Mapping the user's logon_enabled property with AdminSeats
        If userLoginEnabled = "1" AndAlso CStr(Me.CCO.Application("lic_type")) = "Named" Then
            Dim innCmd As XmlDocument = Me.CCO.XML.CreateXMLDocument()
            Dim tQueryResults As XmlDocument
            Dim luser_count As Integer

            ' The query matches users with logon enabled but leaves out the vadmin, root and admin
            ' logins; only id is selected because only the itemmax count of the result is read.
            Dim innCmdXml As String = "<Item type='User' action='get' select='id'>" &
             "<logon_enabled>1</logon_enabled>" &
             "<and>" &
              "<login_name condition='ne'>vadmin</login_name>" &
              "<login_name condition='ne'>root</login_name>" &
              "<login_name condition='ne'>admin</login_name>"
            ' For any action other than add, the request's own id is excluded, so re-saving an
            ' already enabled user does not count that user against the limit.
            If action <> "add" Then
                innCmdXml = innCmdXml & "<id condition='ne'>" & System.Security.SecurityElement.Escape(reqItem.Attributes("id").Value) & "</id>"
            End If
            innCmdXml &= "</and></Item>"
            innCmd.LoadXml(innCmdXml)
            tQueryResults = Me.CCO.XML.CreateXMLDocument()
            CCO.GetItem.GetItem(innCmd, tQueryResults)
            luser_count = 0
            If XML.HasNonZeroFault(tQueryResults) Then
                XML.CopyXmlDocument(outDom, tQueryResults)
                Exit Sub
            Else
                ' A zero fault is treated as no other enabled users and leaves the count at 0;
                ' otherwise the itemmax attribute on the first User item gives the total number of
                ' matches.
                If Not XML.HasAnyFault(tQueryResults) Then
                    tItem = tQueryResults.SelectSingleNode("//Item[@type='User']")
                    luser_count = CInt(tItem.Attributes("itemmax").Value)
                End If
                ' Example: with lic_count 5, four or five other enabled users pass the check and
                ' six fail it.
                If luser_count > CInt(Me.CCO.Application("lic_count")) Then
                    XML.SetErrorMessage(outDom, Aras.Server.Core.FaultCodes.Aras_GeneralServerFault, "Named Licensing limit the number of User Items that can have the login_enabled=1 to the number of licenses purchased!")
                    Exit Sub
                End If
            End If
        End If
    End Sub 'Main

    ''' <summary>
    ''' Adapter for IInternalMethod; eventData is ignored.
    ''' </summary>
    Private Sub IInternalMethod_Main(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument, ByVal eventData As Object) Implements IInternalMethod.Main
        Main(inDom, outDom)
    End Sub
End Class
End Namespace
