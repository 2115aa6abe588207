' Runs after an ItemType is deleted and, if the request marks it as polymorphic, removes the List
' named after the ItemType and the database view named by its instance_data. The implementation
' type, name and instance_data are read from the request item rather than from the database. The
' List is looked up first, unlocked if needed and deleted, and the view is dropped last.
Imports System.Xml
Namespace Aras.Server.Core
Friend Class itemtype_onafterdelete_polymorphic
    Inherits Aras.Server.Core.CCProxy
    Implements IInternalMethod
    Public Sub New(ByRef callContext As CallContext)
      MyBase.New(callContext)
   End Sub
    'inDom - contains original itemtype body
    'outDom - error result only
    'onAfterDelete method
    Friend Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim reqItem As XmlElement         '/Item element of original request Item in inDom 
        Dim imp_type As String

        'Find request item element
        reqItem = CCO.XML.GetNotNullRequestItem(inDom)
        ' A missing implementation_type does not equal polymorphic, so nothing is removed.
        imp_type = CCO.XML.GetItemProperty(reqItem, "implementation_type")

        'Check if it was polymorphic
        If imp_type <> "polymorphic" Then
            Exit Sub
        End If

        CCO.Startup.debuglog("itemtype_onafterdelete_polymorphic", inDom)

        Dim instance_data As String
        Dim itemtype_name As String

        itemtype_name = CCO.XML.GetItemProperty(reqItem, "name")
        instance_data = CCO.XML.GetItemProperty(reqItem, "instance_data")
        'try to delete associated list
        Dim tQuery As XmlDocument = Me.CCO.XML.CreateXMLDocument()
        Dim tResults As XmlDocument = Me.CCO.XML.CreateXMLDocument()
        tQuery.LoadXml("<Item type='List' levels='1'>" &
                  "<name>" & System.Security.SecurityElement.Escape(itemtype_name) & "</name>" &
                  "<Relationships/>" &
                  "</Item>")
        CCO.GetItem.GetItem(tQuery, tResults)
        ' A nonzero fault is returned as an error; a zero fault means no List exists, which skips
        ' the delete but still drops the view.
        If XML.HasNonZeroFault(tResults) Then
            XML.CopyXmlDocument(outDom, tResults)
            Exit Sub
        End If
        If Not XML.HasZeroFault(tResults) Then
            Dim goodlist As XmlElement
            Dim goodlist_item As XmlElement
            ' The query document is reused as the delete request, carrying the found List's id.
            goodlist = CType(CCO.XML.GetNotNullRequestItem(tQuery), XmlElement)
            goodlist_item = CType(CCO.XML.GetNotNullResponseItem(tResults), XmlElement)
            goodlist.SetAttribute("action", "delete")
            goodlist.SetAttribute("id", goodlist_item.GetAttribute("id"))
            ' A locked List is unlocked before the delete.
            If (Me.CCO.XML.GetItemProperty(goodlist_item, "locked_by_id") <> "") Then
                CCO.LockUnlock.UnlockItem(tQuery, outDom)
            End If
            CCO.ItemMethods.DeleteItem(tQuery, tResults)
            If XML.HasAnyFault(tResults) Then
                XML.CopyXmlDocument(outDom, tResults)
                Exit Sub
            End If
        End If

        ' The view is dropped even when no List was found, but not after a failed lookup or a
        ' failed delete.
        InnDatabase.DropView(instance_data)

    End Sub 'Main

    ''' <summary>
    ''' Adapter for IInternalMethod that forwards to Main.
    ''' </summary>
    Private Sub IInternalMethod_Main(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument) Implements IInternalMethod.Main
        Main(inDom, outDom)
    End Sub
End Class
End Namespace
