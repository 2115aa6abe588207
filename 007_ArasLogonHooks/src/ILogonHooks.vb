Imports System.Xml
Imports System.Diagnostics.CodeAnalysis

''' <summary>
''' Implemented by WindowsAuth. SetApplicationCfg must be called before any other member there,
''' because the other members read the configuration and request context that it stores.
''' </summary>
Public Interface ILogonHooks

    <SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes", MessageId:="System.Xml.XmlNode")> _
    Sub SetApplicationCfg(config As XmlDocument)

    Function Client_config(key As String, value As Object) As Object

    Function GetHtmlForUI(dt As Integer) As String

    Function GetJSHandlerForUI(dt As Integer) As String

    <SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")> _
    Function GetJSHandlerForMainWindow() As String

End Interface
