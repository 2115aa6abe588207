' Before an ItemType is added, makes a polymorphic one versionable when the request gives no
' is_versionable value, then logs the request; other item types pass through unchanged.
Imports System.Xml

Namespace Aras.Server.Core
Friend Class itemtype_onbeforeadd_polymorphic
  Inherits Aras.Server.Core.CCProxy
  Implements IInternalMethod

  Public Sub New(ByRef callContext As CallContext)
    MyBase.New(callContext)
  End Sub

  Friend Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
    Dim Item As XmlElement
    'Inputs
    Item = CCO.XML.GetNotNullRequestItem(inDom)
    If Item Is Nothing Then Return
    If CCO.XML.GetItemProperty(Item, "implementation_type") <> "polymorphic" Then Return

    ' Is Nothing tests the reference, so only a missing value is defaulted to 1; an empty string
    ' is left as it is.
    If CCO.XML.GetItemProperty(Item, "is_versionable") Is Nothing Then
      Call CCO.XML.SetItemProperty(Item, "is_versionable", "1")
    End If

    Call CCO.Startup.debuglog("itemtype_onbeforeadd_polymorphic", inDom)

  End Sub

#Region "Wrappers for code running inside database (PLSQL, ORACLECODE)"
  ''' <summary>
  ''' The interface entry point only forwards to Main.
  ''' </summary>
  Private Sub itemtype_onbeforeadd_polymorphic(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument) Implements IInternalMethod.Main
    Me.Main(inDom, outDom)
  End Sub
#End Region

End Class
End Namespace
