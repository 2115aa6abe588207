' Holds a grid XML node and body HTML for an image browser view, with equality defined over both
' fields.
Imports System.Xml.XPath

Namespace Client.Core.ImageBrowser
  Public Structure ImageBrowserViewData

    Private pGridXml As IXPathNavigable

    Private pBodyHtml As String

    Public Sub New(ByVal gridXml As IXPathNavigable, ByVal bodyHtml As String)
      Me.New
      Me.pGridXml = gridXml
      Me.pBodyHtml = bodyHtml
    End Sub

    ''' <remarks>The type of XmlDocument provides cloning for the best performance using XmlDocument.CloneNode().</remarks>
    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes")> _
    Public Property GridXml() As Xml.XmlNode
      Get
        ' DirectCast throws InvalidCastException when the constructor was given a navigable that
        ' is not an XmlNode. The setter only ever stores an XmlNode.
        Return DirectCast(Me.pGridXml, Xml.XmlNode)
      End Get
      Set(ByVal value As Xml.XmlNode)
        Me.pGridXml = value
      End Set
    End Property

    Public Property BodyHtml() As String
      Get
        Return Me.pBodyHtml
      End Get
      Set(ByVal value As String)
        Me.pBodyHtml = value
      End Set
    End Property

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If obj Is Nothing Then
        Return False
      End If

      ' Only a boxed ImageBrowserViewData can compare equal.
      If obj.GetType IsNot GetType(ImageBrowserViewData) Then
        Return False
      End If

      Dim imageBrowserData As ImageBrowserViewData = CType(obj, ImageBrowserViewData)

      ' XmlNode does not override Equals, so two grids match only when both hold the same node
      ' instance. The HTML is compared as text.
      Dim xmlCompare As Boolean = Me.pGridXml.Equals(imageBrowserData.pGridXml)
      Dim htmlCompare As Boolean = Me.pBodyHtml = imageBrowserData.pBodyHtml

      Return xmlCompare AndAlso htmlCompare
    End Function

    Public Overrides Function GetHashCode() As Integer
      Dim hash As Integer
      ' Both fields must be set here and in Equals, since each is dereferenced. Equal values share
      ' the same node and string, so they produce the same hash.
      hash = Me.pGridXml.GetHashCode() Xor Me.pBodyHtml.GetHashCode()
      Return hash
    End Function


    Public Shared Operator =(ByVal left As ImageBrowserViewData, ByVal right As ImageBrowserViewData) As Boolean
      Return left.Equals(right)
    End Operator

    Public Shared Operator <>(ByVal left As ImageBrowserViewData, ByVal right As ImageBrowserViewData) As Boolean
      Return Not left.Equals(right)
    End Operator
  End Structure
End Namespace
