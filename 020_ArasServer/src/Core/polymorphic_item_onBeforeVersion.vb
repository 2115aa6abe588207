' Refuses every new version of a polymorphic item by writing a general server fault whose message
' is looked up under this class's name; the request itself is never read.
Imports System.Xml

Namespace Aras.Server.Core
Friend Class polymorphic_item_onBeforeVersion
  Inherits Aras.Server.Core.CCProxy
  Implements IInternalMethod

  Public Sub New(ByRef callContext As CallContext)
    MyBase.New(callContext)
  End Sub

  Friend Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
    ' inDom is ignored; the fault is the whole response.
    Call XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("polymorphic_item_onBeforeVersion"))
  End Sub

#Region "Wrappers for code running inside database (PLSQL, ORACLECODE)"
  ''' <summary>
  ''' The interface entry point only forwards to Main.
  ''' </summary>
  Private Sub polymorphic_item_onBeforeVersion(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument) Implements IInternalMethod.Main
    Me.Main(inDom, outDom)
  End Sub
#End Region
End Class
End Namespace
