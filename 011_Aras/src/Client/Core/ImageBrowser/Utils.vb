' Builds XML descriptions of an image folder on disk for the image browser. ReadDirectoryRecursive
' walks the subfolder tree and appends nested "directory" elements under a given parent element.
' Each of these carries a rootRelativePath that extends its parent's path. ReadDirectoryFiles
' appends one "file" element per JPEG or GIF image found directly in a single folder. Both methods
' create elements through the parent's OwnerDocument and return without changes when the folder
' does not exist.
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Globalization

Namespace Client.Core.ImageBrowser
	Friend Class Utils
		''' <summary>
		''' The private constructor prevents instances, because the class has only shared members.
		''' </summary>
		Private Sub New()
		End Sub

		Public Shared Sub ReadDirectoryRecursive(ByVal directoryInfo As DirectoryInfo, ByVal xParentDir As XmlElement)
			If (Not directoryInfo.Exists) Then
				Return
			End If

			Dim dirs() As DirectoryInfo = directoryInfo.GetDirectories()
			Dim subDir As DirectoryInfo
			For Each subDir In dirs

				'exclude service images
				If (subDir.Name.StartsWith("_", StringComparison.OrdinalIgnoreCase)) Then
					Continue For
				End If

				'create subdirectory
				Dim elSubDir As XmlElement = xParentDir.OwnerDocument.CreateElement("directory")
				elSubDir.SetAttribute("name", subDir.Name)

				Dim rootRelativePath As String = xParentDir.GetAttribute("rootRelativePath")
				' At the top level the parent has no rootRelativePath, so the folder's own name
				' starts the path. For example, folder "images" with subfolder "icons" gives
				' "images/icons", and a further "small" below it gives "images/icons/small".
				If (String.IsNullOrEmpty(rootRelativePath)) Then
					rootRelativePath = directoryInfo.Name
				End If
				Dim fullSubDirPath As String = String.Format(CultureInfo.InvariantCulture, "{0}/{1}", rootRelativePath, subDir.Name)
				elSubDir.SetAttribute("rootRelativePath", fullSubDirPath)

				' append current directory node to parent
				xParentDir.AppendChild(elSubDir)
				' The recursion reads the new element's rootRelativePath, so the attribute must be
				' set before this call.
				ReadDirectoryRecursive(subDir, elSubDir)
			Next
		End Sub

		Public Shared Sub ReadDirectoryFiles(ByVal directoryInfo As DirectoryInfo, ByVal xDirectory As XmlElement)
			If (Not directoryInfo.Exists) Then
				Return
			End If


			Dim files() As FileInfo = directoryInfo.GetFiles()
			Dim fileInfo As FileInfo
			For Each fileInfo In files
				'create elements for images
				Dim extension As String = fileInfo.Extension.ToUpper(CultureInfo.InvariantCulture)
				If (extension = ".JPEG" Or extension = ".JPG" Or extension = ".GIF") Then
					Dim elFile As XmlElement = xDirectory.OwnerDocument.CreateElement("file")
					elFile.SetAttribute("name", fileInfo.Name)
					' The stored extension has no dot. For example, ".JPEG" becomes "JPEG".
					elFile.SetAttribute("extension", extension.Replace(".", ""))
					elFile.SetAttribute("filelength", CStr(fileInfo.Length))
					' append current file to directory
					xDirectory.AppendChild(elFile)
				End If
			Next
		End Sub
	End Class
End Namespace
