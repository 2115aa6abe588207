Imports System.Xml
Namespace Aras.Server.Core
''' <summary>
''' Gives a user a private copy of a permission. It copies the permission and adds an Access row for
''' the user's alias identity, with get and update but no change-access. It then saves the copy and
''' points the user's permission_id at it.
''' </summary>
Friend Class AddSelfAccessForUser
    Inherits Aras.Server.Core.CCProxy
    Implements IInternalMethod
    Public Sub New(ByRef callContext As CallContext)
      MyBase.New(callContext)
   End Sub
    Friend Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        '<Item type="User" action="add_self_access">
        '    <id>242C2400EE9840BEBB9E7088AD2BA8EE</id> 
        '    <permission_id>C400A05F14444BE8908B7026D42AD5B4</permission_id> 
        '</Item>

        Dim reqItem As XmlElement         '/Item element of original request Item in inDom 
        Dim locked_by_id As XmlNode = Nothing
        reqItem = Me.CCO.XML.GetNotNullRequestItem(inDom)
        ' The search covers the whole request document. Its text decides at the end whether the
        ' user is edited or updated.
        locked_by_id = reqItem.SelectSingleNode("//locked_by_id")

        Dim tQuery As XmlDocument = Me.CCO.XML.CreateXMLDocument()
        Dim tResults As XmlDocument = Me.CCO.XML.CreateXMLDocument()

        Dim aliasElem As XmlElement
        Dim aliasID As String
        Dim permissionID As String
        Dim userID As String = reqItem.GetAttribute("id")
        Dim aliasRelatedID As String
        Dim tRelationships As XmlNode

        If locked_by_id Is Nothing Then
            aliasID = ""
        Else
            aliasID = locked_by_id.InnerText
        End If

        ' The user's Alias supplies the identity that is granted access in the copy.
        tQuery.LoadXml("<Item type='Alias'><source_id>" & System.Security.SecurityElement.Escape(userID) & "</source_id></Item>")
        CCO.XML.GetItem(tQuery, tResults)
        If XML.HasAnyFault(tResults) Then
            XML.CopyXmlDocument(outDom, tResults)
            ' A fault with code zero, which in these handlers means nothing was found, is turned
            ' into a general server fault so the caller still gets an error.
            If XML.HasZeroFault(outDom) Then
                XML.SetFaultCode(outDom, Aras.Server.Core.FaultCodes.Aras_GeneralServerFault)
            End If
            Exit Sub
        Else
            aliasElem = Me.CCO.XML.GetNotNullRequestItem(tResults)
            aliasRelatedID = Me.CCO.XML.GetItemProperty(aliasElem, "related_id")

            permissionID = Me.CCO.XML.GetItemProperty(reqItem, "permission_id")

            'Copy an existing permission/access definition. 
            'This includes all the permission data: views and access.
            tQuery.LoadXml("<Item type=""Permission"" id=""" & System.Security.SecurityElement.Escape(permissionID) & """ do_add=""0"" />")
            Me.CCO.ExportImport.CopyItem(tQuery, tResults)
            'If error then return error
            If XML.HasAnyFault(tResults) Then
                XML.CopyXmlDocument(outDom, tResults)
                Exit Sub
            End If
            reqItem = Me.CCO.XML.GetNotNullRequestItem(tResults)  'new item not original

            'Change the name of the permission 
            permissionID = reqItem.GetAttribute("id")
            'set the is_private flag so this won't show up to the user when they use group_access
            Me.CCO.XML.SetItemProperty(reqItem, "name", permissionID)
            Me.CCO.XML.SetItemProperty(reqItem, "is_private", "1")
            If reqItem Is Nothing Then
                Dim errorString As String = Me.CCO.ErrorLookup.Lookup("Main_CopyItemDidntReturnItem", "Add self access for user")
                XML.SetErrorMessage(outDom, Aras.Server.Core.FaultCodes.Aras_GeneralServerFault, errorString)
                Exit Sub
            End If

            'Find the item to insert an Access child item.
            tRelationships = reqItem.SelectSingleNode("Relationships")  'Get the Relationships node.
            ' The copy may come back without a Relationships node, so one is created for the
            ' Access item.
            If (tRelationships Is Nothing) Then
                'Create a Relationships node to hold the new Access elements.
                tRelationships = reqItem.AppendChild(tResults.CreateElement("Relationships"))
            End If

            'Add Access node
            tQuery.LoadXml("<Item type='Access' action='add'><can_update>1</can_update><can_get>1</can_get><can_change_access>0</can_change_access><related_id>" & System.Security.SecurityElement.Escape(aliasRelatedID) & "</related_id></Item>")
            ' The Access item is imported, because tQuery is a separate document and is reloaded
            ' later.
            tRelationships.AppendChild(tRelationships.OwnerDocument.ImportNode(tQuery.DocumentElement, True))

            'Apply the updated permission item
            tQuery.ReplaceChild(tQuery.ImportNode(reqItem.CloneNode(True), True), tQuery.DocumentElement)
            CCO.AddItem.AddItem(tQuery, outDom)
            If XML.HasAnyFault(outDom) Then
                Exit Sub
            End If

            'Finally update the user
            tQuery.LoadXml("<Item type='User' action='edit' id='" & System.Security.SecurityElement.Escape(userID) & "' serverEvents='0'><permission_id>" & System.Security.SecurityElement.Escape(permissionID) & "</permission_id></Item>")
            If (aliasID = "") Then 'Edit user if locked_by_id is empty
                CCO.ApplyItem.EditItem(tQuery, outDom)
            Else           'Update user if locked_by_id is set
                CCO.UpdateItem.UpdateItem(tQuery, outDom)
            End If
            If XML.HasAnyFault(outDom) Then
                Exit Sub
            End If
        End If
    End Sub 'Main

    Private Sub IInternalMethod_Main(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument, ByVal eventData As Object) Implements IInternalMethod.Main
        Main(inDom, outDom)
    End Sub
End Class
End Namespace
