' Serves a combined JavaScript response built from scripts listed in JSNamespaceConfig.xml. The
' comma-separated "classes" request parameter is resolved first, then "files". For each named
' entry, its dependencies are appended before its own script, and _LoadedScripts keeps any script
' path from being emitted twice in one response. The finished text is sent with public caching, an
' ETag derived from its MD5 hash, a last-modified time taken from the script files read, and a
' one-year expiry.
Imports System.Web
Imports System.Web.UI
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports Aras.Net

Namespace Client.Core
	Public Class JSManager
		Inherits System.Web.UI.Page

		Dim _JSPath As String = System.Web.HttpRuntime.AppDomainAppPath & "javascript\"
		Dim _JSNamespaceConfig As String = _JSPath & "JSNamespaceConfig.xml"
		''' <summary>
		''' Holds the src values already written in this request; it is shared by classes, files and
		''' dependencies so that a script is written only on first occurrence.
		''' </summary>
		Private _LoadedScripts As New List(Of String)
		Private _namespaceConfig As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
		''' <summary>
		''' Collects the response text in output order.
		''' </summary>
		Private _reply As New StringBuilder
		Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
			_namespaceConfig.Load(_JSNamespaceConfig)
			' Classes are processed before files, so class scripts appear first when a script is
			' reachable from both.
			Me.AppendClassesToReply(Request.Params("classes"))
			Me.AppendFilesToReply(Request.Params("files"))
			Dim content As String = _reply.ToString()

			Dim cacheSegment As String
			Using md5 As MD5 = MD5.Create()
				' The ETag is the Base64 MD5 hash of the final text, so it changes whenever the
				' selected scripts or any script's contents change.
				Dim data As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(content))
				cacheSegment = Convert.ToBase64String(data)
			End Using

			Me.Response.ContentType = "text/javascript"
			' This relies on the AddFileDependency calls made while the scripts were read, so it
			' must run after all content has been collected.
			Me.Response.Cache.SetLastModifiedFromFileDependencies()
			Me.Response.Cache.SetCacheability(HttpCacheability.Public)
			Me.Response.Cache.SetETag(cacheSegment)
			Me.Response.Cache.SetExpires(DateTime.Now.AddYears(1))
			Me.Response.Write(content)
		End Sub 'Page_Load

		''' <summary>
		''' Returns the file text prefixed by a comment header with the file name. A missing file
		''' produces an error comment in the output instead of an exception, so the rest of the
		''' response is still served.
		''' </summary>
		Private Function GetScriptContent(ByVal fileName As String) As String
			Dim scriptContent As String = String.Empty
			Dim filePath As String = _JSPath & fileName

			If File.Exists(filePath) Then
				scriptContent = Environment.NewLine & "/** " & fileName & " **/" & Environment.NewLine

				Using reader As New StreamReader(filePath)
					scriptContent &= reader.ReadToEnd()
				End Using

				' Registers the file so the response's last-modified value reflects it.
				Response.AddFileDependency(filePath)

				Return scriptContent
			End If

			Return Environment.NewLine & "/** Error occured: """ & fileName & """ not found **/" & Environment.NewLine
		End Function 'GetScriptContent

		''' <summary>
		''' Returns an empty string for a null node or for a missing or empty src attribute, which
		''' callers treat as "nothing to load".
		''' </summary>
		Private Shared Function GetScriptSrc(ByVal scriptNode As XmlNode) As String
			If (scriptNode Is Nothing) Then
				Return String.Empty
			End If

			Dim scriptSrc As String = String.Empty
			Dim srcAttr As XmlAttribute = scriptNode.Attributes("src")
			If ((Not srcAttr Is Nothing) AndAlso (Not String.IsNullOrEmpty(srcAttr.Value))) Then
				scriptSrc = srcAttr.Value
			End If

			Return scriptSrc
		End Function

		Private Sub AppendDependenciestoReply(ByVal currentNode As XmlNode)
			' Each dependency child either carries its own src or a name that refers to a class
			' entry. Only that class's src is used; its own dependencies are not followed.
			Dim dependencies As XmlNodeList = currentNode.SelectNodes("./dependencies/*")
			If (dependencies Is Nothing) Then
				Return
			End If

			Dim scriptSrc As String
			For Each dependency As XmlNode In dependencies
				scriptSrc = GetScriptSrc(dependency)
				If (String.IsNullOrEmpty(scriptSrc)) Then
					Dim nameAttr As XmlAttribute = dependency.Attributes("name")
					If ((Not nameAttr Is Nothing) AndAlso (Not String.IsNullOrEmpty(nameAttr.Value))) Then
						scriptSrc = GetScriptSrc(_namespaceConfig.SelectSingleNode("/JavaScriptNamespace/class[@name='" & nameAttr.Value & "']"))
					End If
				End If
				' Dependencies that cannot be resolved to a src are silently skipped.
				If (Not String.IsNullOrEmpty(scriptSrc)) AndAlso (Not _LoadedScripts.Contains(scriptSrc)) Then
					_LoadedScripts.Add(scriptSrc)
					_reply.Append(GetScriptContent(scriptSrc))
				End If
			Next dependency
		End Sub

		Private Sub AppendClassesToReply(ByVal scriptsNameList As String)
			If String.IsNullOrEmpty(scriptsNameList) Then Exit Sub
			' Names are split on commas and trimmed. For example, "A, B" looks up class "A" and
			' then class "B", and names with no matching class entry are ignored.
			Dim arrClasses As String() = scriptsNameList.Split(New Char() {","c})
			Dim className As String
			Dim classNode As XmlNode
			Dim scriptSrc As String
			For Each className In arrClasses
				className = className.Trim
				classNode = Me._namespaceConfig.SelectSingleNode("/JavaScriptNamespace/class[@name='" & className & "']")
				If (classNode Is Nothing) Then
					Continue For
				End If

				' Dependencies are appended before the class's own script so that they come first
				' in the combined output.
				AppendDependenciestoReply(classNode)
				scriptSrc = GetScriptSrc(classNode)
				If Not String.IsNullOrEmpty(scriptSrc) Then
					If Not _LoadedScripts.Contains(scriptSrc) Then
						_LoadedScripts.Add(scriptSrc)
						_reply.Append(GetScriptContent(scriptSrc))
					End If
				End If
			Next
		End Sub

		''' <summary>
		''' Handles "file" entries exactly as AppendClassesToReply handles "class" entries,
		''' including dependency ordering and deduplication.
		''' </summary>
		Private Sub AppendFilesToReply(ByVal fileNamesList As String)
			If String.IsNullOrEmpty(fileNamesList) Then Exit Sub
			Dim arrFiles As String() = fileNamesList.Split(New Char() {","c})
			Dim fileName As String
			Dim fileNode As XmlNode
			Dim scriptSrc As String
			For Each fileName In arrFiles
				fileName = fileName.Trim
				fileNode = Me._namespaceConfig.SelectSingleNode("/JavaScriptNamespace/file[@name='" & fileName & "']")
				If (fileNode Is Nothing) Then
					Continue For
				End If

				AppendDependenciestoReply(fileNode)
				scriptSrc = GetScriptSrc(fileNode)
				If Not String.IsNullOrEmpty(scriptSrc) Then
					If Not _LoadedScripts.Contains(scriptSrc) Then
						_LoadedScripts.Add(scriptSrc)
						_reply.Append(GetScriptContent(scriptSrc))
					End If
				End If
			Next
		End Sub
	End Class
End Namespace
