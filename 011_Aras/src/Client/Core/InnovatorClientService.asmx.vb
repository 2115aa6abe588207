' Script-callable web service for the client. It forwards update information to VersionConfig to
' be verified and merged into the stored version file. It also returns the XML views the image
' browser needs for a requested folder path.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Xml
Imports System.Diagnostics.CodeAnalysis
Imports Aras.Client.Core.ImageBrowser

Namespace Client.Core
	<WebService(Namespace:="http://www.vendor.example/Notifications")> _
	<ScriptService()> _
	Public Class InnovatorClientService

		<WebMethod()> _
		Public Sub StoreToVersionFile(ByVal updateInfo As Aras.Common.Service.UpdateInfo, ByVal serverVersion As String)
			' serverVersion must be a valid version string such as "12.0"; the Version constructor
			' throws on anything else.
			VersionConfig.StoreToVersionFile(updateInfo, New Version(serverVersion))
		End Sub

		<WebMethod()> _
		<ScriptMethod(ResponseFormat:=ResponseFormat.Xml)> _
		<SuppressMessage("Microsoft.Design", "CA1059")> _
		Public Function GetXmlForImageBrowserDirectoryViewer(ByVal path As String) As XmlNode
			' The path is resolved and defaulted by the viewer's base constructor.
			Return New ImageBrowser.DirectoryViewer(path).GetView()
		End Function

		<WebMethod()> _
		<ScriptMethod(ResponseFormat:=ResponseFormat.Xml)> _
		Public Function GetDataForImageViewer(ByVal path As String) As ImageBrowser.ImageBrowserViewData
			' Two separate viewers read the same folder: the details view is returned as a whole
			' document, and the icons view only as the inner XML of its root element.
			Dim filesViewerIcons As New DirectoryFilesViewer(path, ViewMode.Icons)
			Dim filesViewerDetails As New DirectoryFilesViewer(path, ViewMode.Details)
			Dim filesData As New ImageBrowser.ImageBrowserViewData(filesViewerDetails.GetView(), filesViewerIcons.GetView().DocumentElement.InnerXml)
			Return filesData
		End Function

	End Class
End Namespace
