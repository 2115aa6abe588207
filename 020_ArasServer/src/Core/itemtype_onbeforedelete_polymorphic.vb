' Before an ItemType is deleted, reads its stored implementation_type, name and instance_data and
' copies them onto the request item. Requests for any other type are logged and left unchanged.
Imports System.Xml

Namespace Aras.Server.Core
Friend Class itemtype_onbeforedelete_polymorphic
  Inherits Aras.Server.Core.CCProxy
  Implements IInternalMethod

  Public Sub New(ByRef callContext As CallContext)
    MyBase.New(callContext)
  End Sub

  Friend Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
    Dim Item As XmlElement
    Dim ResultItem As XmlElement

    'Inputs
    Item = CCO.XML.GetNotNullRequestItem(inDom)
    Dim type As String = Item.GetAttribute("type")
    If (type <> "ItemType") Then
      Call CCO.Startup.debuglog("itemtype_onbeforedelete_polymorphic:inDom:ERROR", inDom)
      Return
    End If

    ' Looks up the same id, selecting only the three properties copied below.
    Dim miscDom As XmlDocument = CCO.XML.CreateXMLDocument("<Item type='ItemType' select='implementation_type,name,instance_data' />")
    miscDom.DocumentElement.SetAttribute("id", Item.GetAttribute("id"))

    ' outDom receives the lookup response, including any fault, whichever branch runs next.
    Call CCO.GetItem.Main(miscDom, outDom)
    If Not XML.HasAnyFault(outDom) Then
      ResultItem = CCO.XML.GetNotNullResponseItem(outDom)
      Call CCO.Startup.debuglog("itemtype_onbeforedelete_polymorphic", ResultItem)

      ' Values are copied as the lookup returns them, overwriting whatever the request held for
      ' these properties.
      For Each fieldName As String In New String() {"implementation_type", "name", "instance_data"}
        Call CCO.XML.SetItemProperty(Item, fieldName, CCO.XML.GetItemProperty(ResultItem, fieldName))
      Next

    Else
      Call CCO.Startup.debuglog("itemtype_onbeforedelete_polymorphic:error", outDom)
    End If

  End Sub

#Region "Wrappers for code running inside database (PLSQL, ORACLECODE)"
  ''' <summary>
  ''' The interface entry point only forwards to Main.
  ''' </summary>
  Private Sub itemtype_onbeforedelete_polymorphic(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument) Implements IInternalMethod.Main
    Me.Main(inDom, outDom)
  End Sub
#End Region


End Class
End Namespace
