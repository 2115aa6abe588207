' Carries update notification content together with its signature, read from XML in the namespace
' set by XmlType. RSACryptoHelper.Verify checks the signature against the content.
Imports System.Xml.Serialization
Imports System.IO

Namespace Common.Service

  ''' <summary>
  ''' Encapsulates update notification information.
  ''' </summary>
  <Serializable(), XmlType(Namespace:=("http://www.aras.com/Notifications"))> _
  Public Class UpdateInfo
    ''' <summary>
    ''' A single serializer is shared by every Deserialize call and built when the class is first
    ''' used.
    ''' </summary>
    Private Shared serializer As New XmlSerializer(GetType(UpdateInfo))
    Private p_Content As String
    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709")> _
    Property content() As String
      Get
        Return p_Content
      End Get

      Set(ByVal value As String)
        p_Content = value
      End Set
    End Property

    Private p_Signature As String
    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709")> _
    Property signature() As String
      Get
        Return p_Signature
      End Get

      Set(ByVal value As String)
        p_Signature = value
      End Set
    End Property

    ''' <summary>
    ''' XML that is malformed or does not match the type makes XmlSerializer throw
    ''' InvalidOperationException.
    ''' </summary>
    Friend Shared Function Deserialize(ByVal xml As String) As UpdateInfo
      Using reader As New StringReader(xml)
        Dim o As UpdateInfo = DirectCast(serializer.Deserialize(reader), UpdateInfo)
        Return o
      End Using
    End Function
  End Class
End Namespace
