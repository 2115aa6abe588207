' Copies a File item, then edits the copy so its permission_id is the File item type's default
' Allowed Permission and its team_id is that property's default value. The permission lookup runs
' first, then the copy, then the edit, and the method stops after the copy if it produced a fault.
' The edit runs with the super user identity granted, and a Finally block revokes that grant.
Imports System.Xml
Imports Aras.Server.Security

Namespace Aras.Server.Core
    Public Class FECopyFileToContainer
        Inherits CCProxy
        Implements IInternalMethod

        Sub New(ByVal callContext As CallContext)
            MyBase.New(callContext)
        End Sub

        Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument) Implements IInternalMethod.Main
            Dim typeInfo As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "File")
            Dim teamId As PropertyInfo = CCO.Cache.GetPropertyInfoFromCache(typeInfo.Id, "team_id")

            Dim getAllowedPermRefDoc As XmlDocument = XML.CreateNewXMLDocument()
            getAllowedPermRefDoc.LoadXml("<Item type='Allowed Permission' action='get' select='related_id(id)'>" & _
                  "	<is_default>1</is_default>" & _
                "	<source_id>" & typeInfo.Id & "</source_id>" & _
                 "</Item>")

            ' outDom serves as scratch space here; the copy below overwrites it.
            CCO.GetItem.GetItemInternal(getAllowedPermRefDoc, outDom)
            Dim resultItem As XmlElement = CCO.XML.GetNotNullResponseItem(outDom)
            Dim permId As String = resultItem.SelectSingleNode("related_id/Item/@id").Value

            CCO.ExportImport.CopyItem2Internal(inDom, outDom)
            If XML.HasAnyFault(outDom) Then Exit Sub
            Dim fileItemId As XmlElement = CCO.XML.GetNotNullResponseItem(outDom)

            ' This is an alias of the query document, so LoadXml replaces its content and
            ' ApplyItemInternal below receives this edit request.
            Dim applyItemDoc As XmlDocument = getAllowedPermRefDoc
            applyItemDoc.LoadXml("<Item type='File' id='" & fileItemId.GetAttribute("id") & "' action='edit'>" & _
                "	<permission_id>" & permId & "</permission_id>" & _
              "	<team_id>" & teamId.Default_value & "</team_id>" & _
            "</Item>")

            Dim superUser As Identity = Identity.GetById(SysIdentities.Super_User)
            Try
                Permissions.GrantIdentity(superUser)
                ApplyItemInternal(getAllowedPermRefDoc, outDom)
            Finally
                Permissions.RevokeIdentity(superUser)
            End Try
        End Sub
    End Class
End Namespace
