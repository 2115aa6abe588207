''' <summary>
''' Declares the hooks a logon customization supplies: taking the application configuration
''' document, returning a client config value for a key, and giving HTML and JavaScript handler text
''' chosen by an integer dialog code or for the main window.
''' </summary>
Public Interface ILogonHooks

  <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes", MessageId:="System.Xml.XmlNode")> _
  Sub SetApplicationCfg(ByVal config As System.Xml.XmlDocument)

  Function Client_config(ByVal key As String, ByVal value As Object) As Object

  Function GetHtmlForUI(dt As Integer) As String

  Function GetJSHandlerForUI(dt As Integer) As String

  <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")> _
  Function GetJSHandlerForMainWindow() As String
End Interface
