' Lists the files of the queried directory as XML. It renders them through either a details
' stylesheet or an icons stylesheet, chosen by the view mode given at construction.
Imports Aras.Net

Namespace Client.Core.ImageBrowser
  Friend Class DirectoryFilesViewer
    Inherits ImageBrowserViewer

    Private ReadOnly pViewMode As ViewMode
    Private ReadOnly pDirUrl As String

    Public Sub New(ByVal path As String, ByVal viewMode As ViewMode)
      MyBase.New(path)
      Me.pViewMode = viewMode
      ' Prefixes the base-class queryPath with "../../", so "images/x" becomes "../../images/x".
      ' The stylesheet receives this as baseUrl.
      pDirUrl = String.Format(Globalization.CultureInfo.InvariantCulture, "../../{0}", Me.queryPath)
    End Sub

    Protected Overrides Function GetDataSource() As System.Xml.XmlDocument
      Dim xmlDoc = WindowsAuthenticationHelper.CreateXmlDocument()
      xmlDoc.LoadXml("<directory/>")

      Utils.ReadDirectoryFiles(Me.queryDirInfo, xmlDoc.DocumentElement)

      Return xmlDoc
    End Function

    Public Overrides Function GetView() As System.Xml.XmlDocument
      Dim viewArgs = New Dictionary(Of String, String) From {{"baseUrl", Me.pDirUrl}}

      ' Only Details and Icons have stylesheets, and any other mode throws
      ' InvalidOperationException. The directory is read again on every call.
      Select Case Me.pViewMode
        Case ViewMode.Details
          Return TransformData(GetDataSource(), "DetailsFilesView.xslt", viewArgs)
        Case ViewMode.Icons
          Return TransformData(GetDataSource(), "IconsFilesView.xslt", viewArgs)
        Case Else
          Throw New InvalidOperationException(String.Format(Globalization.CultureInfo.CurrentCulture, "ViewMode.{0} not supported", Me.pViewMode))
      End Select
    End Function
  End Class
End Namespace
