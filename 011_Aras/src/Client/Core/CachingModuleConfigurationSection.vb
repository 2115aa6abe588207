' Defines the cachingModule configuration section that ClientConfig reads. ModuleEnabled defaults
' to True and FilesRevision defaults to "std". FilesRevision is checked on every read and every
' write, and it becomes the first part of ClientConfig.SaltForCachedUrls.
Imports System.Configuration

Namespace Client.Core
  Public Class CachingModuleConfigurationSection
    Inherits ConfigurationSection

    Private Const _defaultSaltValue = "std"

    <ConfigurationProperty("moduleEnabled", DefaultValue:=True, IsRequired:=False, IsKey:=False)>
    Public Property ModuleEnabled() As Boolean
      Get
        Return CBool(Me("moduleEnabled"))
      End Get
      Set(ByVal value As Boolean)
        Me("moduleEnabled") = value
      End Set
    End Property

    <ConfigurationProperty("filesRevision", DefaultValue:=_defaultSaltValue, IsKey:=False, IsRequired:=False)>
    Public Property FilesRevision() As String
      Get
        Dim value = CStr(Me("filesRevision"))
        ValidateFilesRevisionValue(value)
        Return value
      End Get
      Set(ByVal value As String)
        ValidateFilesRevisionValue(value)
        Me("filesRevision") = value
      End Set
    End Property

    Private Shared Sub ValidateFilesRevisionValue(ByVal value As String)
      If value Is Nothing Then
        Throw New ArgumentNullException(NameOf(value))
      End If

      ' A slash or backslash would split the salt across URL path segments, so either one throws
      ' ArgumentException. A Nothing value throws ArgumentNullException before this check.
      If -1 < value.IndexOf("/"c) OrElse -1 < value.IndexOf("\"c) Then
        Throw New ArgumentException("Characters '/' and '\' are prohibited in filesRevision value")
      End If
    End Sub
  End Class
End Namespace
