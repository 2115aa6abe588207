' Builds an XML directory tree of the queried directory, adds the application's customer/images
' tree, and renders both with SubDirectoryTree.xslt.
Imports System.IO
Imports Aras.Net

Namespace Client.Core.ImageBrowser
  Friend Class DirectoryViewer
    Inherits ImageBrowserViewer

    Private ReadOnly customerDireInfo As DirectoryInfo

    Public Sub New(ByVal path As String)
      MyBase.New(path)
      ' The path is resolved against the current request's physical application path, so
      ' construction needs an active HttpContext.
      customerDireInfo = New DirectoryInfo(System.Web.HttpContext.Current.Request.PhysicalApplicationPath + "customer/images")
    End Sub

    Public Overrides Function GetView() As System.Xml.XmlDocument
      Return TransformData(GetDataSource(), "SubDirectoryTree.xslt", Nothing)
    End Function

    Protected Overrides Function GetDataSource() As System.Xml.XmlDocument
      Dim xmlDoc = WindowsAuthenticationHelper.CreateXmlDocument()
      xmlDoc.LoadXml("<root />")
      Utils.ReadDirectoryRecursive(Me.queryDirInfo, xmlDoc.DocumentElement)

      ' The customer tree sits under a "Customer" directory element appended after the queried
      ' tree. That element carries the relative path .\customer\images.
      Dim rootCustomerElement = xmlDoc.CreateElement("directory")
      rootCustomerElement.SetAttribute("name", "Customer")
      rootCustomerElement.SetAttribute("rootRelativePath", ".\customer\images")
      xmlDoc.DocumentElement.AppendChild(rootCustomerElement)

      Utils.ReadDirectoryRecursive(customerDireInfo, rootCustomerElement)

      Return xmlDoc
    End Function
  End Class
End Namespace
