' Resolves a requested folder, relative to the web application's physical root, into a
' DirectoryInfo that subclasses use to build their XML views. An empty path, or one containing
' "..", falls back to "images". Each subclass builds an XML data source through GetDataSource and
' returns its view from GetView. TransformData turns such a document into the view by running an
' XSLT stylesheet embedded in this assembly, passing string parameters, and parsing the output
' into a new XmlDocument.
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Reflection
Imports Aras.Net

Namespace Client.Core.ImageBrowser
	Friend MustInherit Class ImageBrowserViewer
		Protected queryDirInfo As DirectoryInfo
		Protected queryPath As String
		Public MustOverride Function GetView() As XmlDocument

		Protected Sub New(ByVal path As String)
			' A null, empty or ".."-containing request resolves to the fixed "images" folder.
			If (String.IsNullOrEmpty(path) OrElse path.Contains("..")) Then
				queryPath = "images"
			Else
				queryPath = path
			End If

			' No separator is inserted, so queryPath is appended directly to the physical path.
			' For example, "images/icons" gives the root path followed by "images/icons".
			queryDirInfo = New DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath & queryPath)
		End Sub

		Protected MustOverride Function GetDataSource() As XmlDocument

		Protected Shared Function TransformData(ByVal data As XmlDocument, ByVal xsltResourceName As String, ByVal arguments As Dictionary(Of String, String)) As XmlDocument
			Dim outputDocument As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
			Using memoryStream As New MemoryStream()
				Dim xslt As New XslCompiledTransform()
				' xsltResourceName must be the full manifest resource name of a stylesheet
				' embedded in this assembly.
				Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(xsltResourceName)
					Dim xsltSource As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
					xsltSource.Load(stream)
					xslt.Load(xsltSource)
					Dim xslArguments As New XsltArgumentList()
					If (arguments IsNot Nothing) Then
						Dim item As KeyValuePair(Of String, String)
						For Each item In arguments
							' Parameters are registered with an empty namespace URI, so the
							' stylesheet must declare them as unqualified xsl:param names matching
							' the dictionary keys.
							xslArguments.AddParam(item.Key, String.Empty, item.Value)
						Next
					End If

					xslt.Transform(data, xslArguments, memoryStream)
				End Using

				memoryStream.Flush()
				' The transform leaves the stream positioned at its end, so it must be rewound
				' before the output can be parsed back into outputDocument.
				memoryStream.Seek(0, SeekOrigin.Begin)
				outputDocument.Load(memoryStream)
			End Using

			Return outputDocument
		End Function
	End Class
End Namespace
