' Keeps client update notices in a version file under the server's temp folder. UpdateInfoContent
' holds availability flags keyed by server version, messages keyed by language, a CSS value, a
' URL, the latest available version and the last update time. StoreToVersionFile verifies incoming
' signed data, loads the stored file, parses the incoming content with Load, merges it in,
' timestamps the result and rewrites the file. LoadFromVersionFile reads the file back through
' LoadFromXml, which understands the format SerializeToDom writes. A shared reader/writer lock
' guards file access, and a separate lock makes each load-merge-save step run one at a time.
Imports System.Xml.XPath
Imports Aras.Common.Service
Imports System.Reflection
Imports System.Threading
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Diagnostics.CodeAnalysis
Imports Aras.Common.Cryptography
Imports Aras.Net

Namespace Client.Core
	''' <summary>
	''' A localized message is a value type compared by its language, text and title.
	''' </summary>
	Public Structure Message
		Public Property Language As String
		Public Property Text As String
		Public Property Title As String

		Public Overrides Function GetHashCode() As Integer
			' The hash combines the same three fields that Equals compares, so equal messages
			' always hash alike.
			Return Title.GetHashCode() Xor Text.GetHashCode() Xor Language.GetHashCode()
		End Function

		Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
			Dim other As Message = CType(obj, Message)
			If Text = other.Text AndAlso Language = other.Language AndAlso Title = other.Title Then
				Return True
			End If
			Return False
		End Function

		Public Shared Operator =(ByVal objA As Message, ByVal objB As Message) As Boolean
			' Both operators defer to the overridden Equals through Object.Equals.
			Return Object.Equals(objA, objB)
		End Operator

		Public Shared Operator <>(ByVal objA As Message, ByVal objB As Message) As Boolean
			Return (Not Object.Equals(objA, objB))
		End Operator
	End Structure

	Public Class UpdateInfoContent
		''' <summary>
		''' Maps each server version to whether an update is available for it.
		''' </summary>
		Private p_UpdateAvailableCollection As New Dictionary(Of Version, Boolean)
		Private p_DateTime As DateTime

		''' <summary>
		''' Keyed by language code, with one message per language; adding a second message for the
		''' same language through Load or LoadFromXml throws.
		''' </summary>
		Private p_MessageCollection As New Dictionary(Of String, Message)()

		Private p_Url As String
		Private p_Css As String
		Private p_CurrentAvailableVersion As Version
		Private p_CurrentServerVersion As Version

		Public Sub New()
			' Without an explicit version, the version of the executing assembly is used as the
			' server version.
			p_CurrentServerVersion = Assembly.GetExecutingAssembly().GetName().Version
		End Sub

		Public Sub New(ByVal serverVersion As Version)
			Me.p_CurrentServerVersion = serverVersion
		End Sub

		Public ReadOnly Property UpdateAvailableCollection() As Dictionary(Of Version, Boolean)
			Get
				Return p_UpdateAvailableCollection
			End Get
		End Property

		<SuppressMessage("Microsoft.Design", "CA1056")> _
		Public Property Url() As String
			Get
				Return p_Url
			End Get
			Set(ByVal value As String)
				p_Url = value
			End Set
		End Property

		Public Property Css() As String
			Get
				Return p_Css
			End Get
			Set(ByVal value As String)
				p_Css = value
			End Set
		End Property

		Public Property CurrentServerVersion() As Version
			Get
				Return p_CurrentServerVersion
			End Get
			Set(ByVal value As Version)
				p_CurrentServerVersion = value
			End Set
		End Property

		Public Property CurrentAvailableVersion() As Version
			Get
				Return p_CurrentAvailableVersion
			End Get
			Set(ByVal value As Version)
				p_CurrentAvailableVersion = value
			End Set
		End Property

		Public ReadOnly Property Messages() As Dictionary(Of String, Message)
			Get
				Return p_MessageCollection
			End Get
		End Property

		Public Property LatestUpdateTime() As DateTime
			Get
				Return p_DateTime
			End Get
			Set(ByVal value As DateTime)
				p_DateTime = value
			End Set
		End Property

		''' <summary>
		''' Parses the incoming update format, in which availability is an "available" attribute on
		''' the Update element and applies only to this instance's server version.
		''' </summary>
		Friend Sub Load(ByVal update_info As UpdateInfo)
			Dim xmlDoc As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
			xmlDoc.LoadXml(update_info.content)

			Dim nav As XPathNavigator = xmlDoc.CreateNavigator()
			' Later MoveToChild calls are relative to Update, so each successful move is followed
			' by MoveToParent to return there.
			nav.MoveToChild("Update", String.Empty)

			If nav.MoveToChild("CurrentAvailableVersion", String.Empty) Then
				p_CurrentAvailableVersion = New Version(nav.Value)
				nav.MoveToParent()
			End If

			' For example, available="true" with server version 12.0 adds the entry 12.0 → True;
			' an absent or unparsable value adds nothing.
			Dim updateAvailableStr As String = nav.GetAttribute("available", String.Empty)
			Dim updateAvailable As Boolean

			If Not String.IsNullOrEmpty(updateAvailableStr) AndAlso Boolean.TryParse(updateAvailableStr, updateAvailable) Then
				p_UpdateAvailableCollection.Add(Me.p_CurrentServerVersion, updateAvailable)
			End If

			If nav.MoveToChild("LatestUpdateTime", String.Empty) Then
				' An unparsable time becomes DateTime.MinValue, not an error.
				If Not DateTime.TryParse(nav.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, p_DateTime) Then
					p_DateTime = DateTime.MinValue
				End If
				nav.MoveToParent()
			End If

			Dim messageNodes As XPathNodeIterator = nav.Select("Message")
			While messageNodes.MoveNext()
				Dim newMessage As New Message()
				' The language comes from the xml:lang attribute; GetNamespace("xml") resolves the
				' reserved xml prefix to its namespace URI.
				newMessage.Language = messageNodes.Current.GetAttribute("lang", messageNodes.Current.GetNamespace("xml"))
				' Every Message must contain both Text and Title children.
				newMessage.Text = messageNodes.Current.SelectSingleNode("Text").Value
				newMessage.Title = messageNodes.Current.SelectSingleNode("Title").Value
				p_MessageCollection.Add(newMessage.Language, newMessage)
			End While

			If nav.MoveToChild("CSS", String.Empty) Then
				p_Css = nav.Value
				nav.MoveToParent()
			End If

			If nav.MoveToChild("URL", String.Empty) Then
				' URL is read last, so the navigator does not need to move back.
				p_Url = nav.Value
			End If
		End Sub

		''' <summary>
		''' Parses the stored format written by SerializeToDom. A null string leaves every value at
		''' its default.
		''' </summary>
		Friend Sub LoadFromXml(ByVal xml As String)
			If xml Is Nothing Then Return

			Dim xmlDoc As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
			xmlDoc.LoadXml(xml)

			Dim nav As XPathNavigator = xmlDoc.CreateNavigator()
			nav.MoveToChild("Update", String.Empty)

			Dim updateAvailable As XPathNodeIterator = nav.Select("UpdateAvailable")
			While updateAvailable.MoveNext()
				Dim updateAvailableValue As Boolean
				' Each UpdateAvailable element needs a parsable server_version attribute. For
				' example, <UpdateAvailable server_version="12.0">true</UpdateAvailable> adds 12.0
				' → True, while a non-Boolean text skips the entry.
				Dim currentVersion As Version = New Version(updateAvailable.Current.GetAttribute("server_version", String.Empty))
				If Boolean.TryParse(updateAvailable.Current.Value, updateAvailableValue) Then
					Me.UpdateAvailableCollection.Add(currentVersion, updateAvailableValue)
				End If
			End While

			If nav.MoveToChild("LatestUpdateTime", String.Empty) Then
				If Not DateTime.TryParse(nav.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, p_DateTime) Then
					p_DateTime = DateTime.MinValue
				End If
				nav.MoveToParent()
			End If

			Dim messageNodes As XPathNodeIterator = nav.Select("Message")
			While messageNodes.MoveNext()
				Dim newMessage As New Message()
				newMessage.Language = messageNodes.Current.GetAttribute("lang", messageNodes.Current.GetNamespace("xml"))
				newMessage.Text = messageNodes.Current.SelectSingleNode("Text").Value
				newMessage.Title = messageNodes.Current.SelectSingleNode("Title").Value
				Me.Messages.Add(newMessage.Language, newMessage)
			End While

			If nav.MoveToChild("CSS", String.Empty) Then
				Me.Css = nav.Value
				nav.MoveToParent()
			End If

			If nav.MoveToChild("URL", String.Empty) Then
				Me.Url = nav.Value
				nav.MoveToParent()
			End If

			If nav.MoveToChild("CurrentAvailableVersion", String.Empty) Then
				Me.CurrentAvailableVersion = New Version(nav.Value)
				nav.MoveToParent()
			End If

		End Sub

		''' <summary>
		''' Writes URL, CSS, the update time, an optional CurrentAvailableVersion, one
		''' UpdateAvailable element per version and one Message per language under a single Update
		''' root, which is the layout LoadFromXml reads.
		''' </summary>
		Friend Function SerializeToDom() As XmlDocument
			Dim doc As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
			Dim nav As XPathNavigator = doc.CreateNavigator()
			nav.AppendChildElement(String.Empty, "Update", String.Empty, String.Empty)
			nav.MoveToChild("Update", String.Empty)

			nav.AppendChildElement(String.Empty, "URL", String.Empty, Me.Url)
			nav.AppendChildElement(String.Empty, "CSS", String.Empty, Me.Css)
			' Invariant formatting matches the invariant parsing in LoadFromXml, so the time
			' survives a save-and-load round trip.
			nav.AppendChildElement(String.Empty, "LatestUpdateTime", String.Empty, Me.LatestUpdateTime.ToString(CultureInfo.InvariantCulture))
			If Me.CurrentAvailableVersion IsNot Nothing Then
				nav.AppendChildElement(String.Empty, "CurrentAvailableVersion", String.Empty, Me.CurrentAvailableVersion.ToString())
			End If

			Dim update_available As XmlElement
			Dim update_available_nav As XPathNavigator
			Dim pair As KeyValuePair(Of Version, Boolean)
			For Each pair In Me.UpdateAvailableCollection
				Dim server_version As Version = pair.Key
				update_available = doc.CreateElement("UpdateAvailable")
				update_available_nav = update_available.CreateNavigator()
				If server_version IsNot Nothing Then
					update_available_nav.CreateAttribute(String.Empty, "server_version", String.Empty, server_version.ToString())
				End If
				update_available_nav.SetValue(pair.Value.ToString())

				' Appending through a navigator copies the separately built element under Update.
				nav.AppendChild(update_available_nav)
			Next

			Dim messageItem As Message
			Dim message_element As XmlElement
			Dim message_nav As XPathNavigator
			For Each pair2 As KeyValuePair(Of String, Message) In Me.Messages
				messageItem = pair2.Value
				message_element = doc.CreateElement("Message")
				message_nav = message_element.CreateNavigator()
				' Passing the xml namespace URI produces a standard xml:lang attribute, matching
				' what the loaders read.
				message_nav.CreateAttribute("xml", "lang", nav.GetNamespace("xml"), messageItem.Language)
				message_nav.AppendChildElement(String.Empty, "Text", String.Empty, messageItem.Text)
				message_nav.AppendChildElement(String.Empty, "Title", String.Empty, messageItem.Title)
				nav.AppendChild(message_nav)
			Next
			Return doc
		End Function

		''' <summary>
		''' Scalar values are taken from the incoming data even when they are Nothing. Availability
		''' entries and messages are upserted. For example, stored {11.0: False, 12.0: False} merged
		''' with {12.0: True} gives {11.0: False, 12.0: True}.
		''' </summary>
		Friend Sub Merge(ByVal additional_version_data As UpdateInfoContent)
			Me.Css = additional_version_data.Css
			Me.Url = additional_version_data.Url
			Me.CurrentAvailableVersion = additional_version_data.CurrentAvailableVersion
			Me.CurrentServerVersion = additional_version_data.CurrentServerVersion

			Dim pair As KeyValuePair(Of Version, Boolean)
			Dim key As Version
			For Each pair In additional_version_data.UpdateAvailableCollection
				key = pair.Key
				If p_UpdateAvailableCollection.ContainsKey(key) Then
					p_UpdateAvailableCollection(key) = pair.Value
				Else
					p_UpdateAvailableCollection.Add(key, pair.Value)
				End If
			Next pair

			Dim pair2 As KeyValuePair(Of String, Message)
			Dim newMessage As Message
			Dim olderMessage As Message
			For Each pair2 In additional_version_data.Messages
				newMessage = pair2.Value
				olderMessage = New Message()
				' Message is a structure, so the value obtained here is a copy, and it must be
				' written back to the dictionary for the new text and title to take effect.
				If p_MessageCollection.TryGetValue(newMessage.Language, olderMessage) Then
					olderMessage.Text = newMessage.Text
					olderMessage.Title = newMessage.Title
					p_MessageCollection(newMessage.Language) = olderMessage
				Else
					p_MessageCollection.Add(newMessage.Language, newMessage)
				End If
			Next pair2
		End Sub
	End Class

	Public NotInheritable Class VersionConfig
        Private Const [FileName] As String = "VersionClient.xml"

        ''' <summary>
        ''' The folder comes from the server's "temp_folder" operating parameter, defaulting to a
        ''' "temp" folder under the application base directory. It is resolved once, when the class
        ''' is first used.
        ''' </summary>
        Private Shared ReadOnly TempFolder As String = ClientConfig.GetServerConfig().GetOperatingParameter("temp_folder", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "temp"))

        Private Sub New()
        End Sub

		''' <summary>
		''' RwLock lets readers share the file while writers hold it exclusively. StoreLock makes
		''' each whole load-merge-save run on its own, so concurrent stores cannot overwrite each
		''' other's merged data.
		''' </summary>
		Private Shared ReadOnly RwLock As New ReaderWriterLock()
		Private Shared ReadOnly StoreLock As New Object()

		Friend Shared Sub StoreToVersionFile(ByVal updateInfo As UpdateInfo, ByVal serverVersion As Version)
			' Data that fails signature verification is dropped without any error.
			If Not RSACryptoHelper.Verify(updateInfo) Then
				Return
			End If

			SyncLock StoreLock
			' The reader lock taken inside LoadFromVersionFile is released before the writer lock
			' below is requested.
			Dim storedVersionDataContainer As UpdateInfoContent = VersionConfig.LoadFromVersionFile()
			Dim additionalVersionData As New UpdateInfoContent(serverVersion)
			additionalVersionData.Load(updateInfo)

			storedVersionDataContainer.Merge(additionalVersionData)
			' The timestamp is stored in UTC.
			storedVersionDataContainer.LatestUpdateTime = DateTime.Now.ToUniversalTime()
			Dim refreshedVersionFile As XmlDocument = storedVersionDataContainer.SerializeToDom()

			RwLock.AcquireWriterLock(Timeout.Infinite)
			Try
				' FileMode.Create replaces any existing file completely.
				Using stream As FileStream = File.Open(String.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName), FileMode.Create, FileAccess.Write)
					refreshedVersionFile.Save(stream)
				End Using
			Finally
				RwLock.ReleaseWriterLock()
			End Try
			End SyncLock
		End Sub

		''' <summary>
		''' Always returns content: a missing file or folder yields an empty Update document, and
		''' unreadable XML also rewrites the file with default content.
		''' </summary>
		Public Shared Function LoadFromVersionFile() As UpdateInfoContent
			Dim data As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
			Dim nav As XPathNavigator = data.CreateNavigator()

			Dim result As New UpdateInfoContent()

			Try
                LoadFromVersionFile_implementation(data)
            Catch ex As XmlException
                ReinitVersionFile()
                nav.AppendChildElement(String.Empty, "Update", String.Empty, String.Empty)
            Catch ex As FileNotFoundException
                nav.AppendChildElement(String.Empty, "Update", String.Empty, String.Empty)
            Catch ex As DirectoryNotFoundException
                nav.AppendChildElement(String.Empty, "Update", String.Empty, String.Empty)
            End Try

			' Every path converges here, so the result is always parsed through the stored-format
			' reader.
			result.LoadFromXml(data.OuterXml)
			Return result
		End Function

        Private Shared Sub LoadFromVersionFile_implementation(ByVal outDom As XmlDocument)

            RwLock.AcquireReaderLock(Timeout.Infinite)
            Try
                Using stream As FileStream = File.OpenRead(String.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName))
                    outDom.Load(stream)
                End Using
            Finally
                RwLock.ReleaseReaderLock()
            End Try
        End Sub

        ''' <summary>
        ''' Overwrites the version file with a freshly serialized default instance that has no
        ''' flags, messages or available version.
        ''' </summary>
        Private Shared Sub ReinitVersionFile()
            Dim v As UpdateInfoContent = New UpdateInfoContent()
            Dim FomDom As XmlDocument = v.SerializeToDom()

            RwLock.AcquireWriterLock(Timeout.Infinite)
            Try
                Using stream As FileStream = File.Open(String.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName), FileMode.Create, FileAccess.Write)
                    FomDom.Save(stream)
                End Using
            Finally
                RwLock.ReleaseWriterLock()
            End Try
        End Sub


    End Class
End Namespace
