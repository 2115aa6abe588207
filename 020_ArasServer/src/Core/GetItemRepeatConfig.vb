Imports System.Xml
Namespace Aras.Server.Core
    ''' <summary>
    ''' Builds an item structure in which the Relationships/Item marked with repeatProp is repeated
    ''' repeatTimes times. The work is done by a strategy chosen from the root's resolution
    ''' attribute.
    ''' </summary>
    Friend Class GetItemRepeatConfig
        Inherits Aras.Server.Core.CCProxy

        ' Summary:
        '     Initializes a new instance of the Aras.Server.Core.GetItemRepeatConfig class
        '     that allows retrieval of an item structure with given repetition count of a
        '     path segment. I.e. one segment of a path in item structure of specific type
        '     repeats multiple (i.e. repeatTimes) times.
        Friend Sub New(ByVal CCO As CallContext, ByVal itemDom As System.Xml.XmlDocument)
            MyBase.New(CCO)

            ' The source XML data something like:
            '
            '  <Item typeId="replaceToTypeId" action="GetItemRepeatConfig">
            '    <id isnull="1"></id>
            '    <config_id isnull="0">replaceToItemId</config_id>
            '    <Relationships>
            '      <Item type="testConfigurableItemB6" action="get" repeatProp="source_id" repeatTimes="3">
            '        <Relationships>
            '          <Item type="Property" action="get">
            '            <relationship_id>replaceToConfigPropertyId</relationship_id>
            '          </Item>
            '          <Item type="Property" action="get">
            '            <relationship_id>replaceToItemPropertyId</relationship_id>
            '          </Item>
            '        </Relationships>
            '      </Item>
            '      <Item type="testConfigurableItemB6" action="get" order_by="related_id">
            '        <Relationships>
            '          <Item type="Property" action="get">
            '            <relationship_id>replaceToItemPropertyId</relationship_id>
            '          </Item>
            '        </Relationships>
            '      </Item>
            '    </Relationships>
            '  </Item>

            Dim root As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
            ' Only the first element carrying repeatProp below the root, in document order,
            ' becomes the repeating segment. Any later ones are left as they are.
            Dim repeatItem As XmlElement = DirectCast(root.SelectSingleNode(".//Relationships/Item[@repeatProp]"), XmlElement)

            ' A request without a repeating segment is rejected before any cache or database
            ' lookup.
            If repeatItem Is Nothing Then
                Throw New ArgumentException(".//Relationships/Item[@repeatProp] is missing", "itemDom")
            End If

            Me.pRepeatPropertyName = repeatItem.GetAttribute("repeatProp")
            ' The match is exact and case-sensitive. The attribute is set on the request element
            ' itself before any strategy is built, so every strategy sees it through root.
            If String.Equals(Me.pRepeatPropertyName, "related_id", StringComparison.Ordinal) Then
                repeatItem.SetAttribute("related_expand", "0")
            End If

            ' A missing attribute reads as an empty string, and that or a non-numeric value makes
            ' Convert.ToInt32 throw FormatException.
            Me.pRepeatTimes = Convert.ToInt32(repeatItem.GetAttribute("repeatTimes"), Globalization.CultureInfo.InvariantCulture)

            Me.pRootItemID = CCO.XML.GetNotEmptyId(root)
            Me.pRootItemType = CCO.Cache.GetItemTypeFromCache(root)
            Me.pRepeatItemType = CCO.Cache.GetItemTypeFromCache(repeatItem)

            Dim resolutionStrategy As String = root.GetAttribute("resolution")
            ' The match is exact and case-sensitive. A missing, empty or unknown resolution
            ' selects the legacy strategy.
            Select Case resolutionStrategy
                Case "AsSaved"
                    Me.getItemRepeatConfigStrategy = New AsSavedGetItemRepeatConfigStrategy(CCO, root, Me.pRootItemID, Me.pRootItemType, Me.pRepeatPropertyName, Me.pRepeatItemType, Me.pRepeatTimes)
                Case "Released"
                    Me.getItemRepeatConfigStrategy = New ReleasedGetItemRepeatConfigStrategy(CCO, root, Me.pRootItemID, Me.pRootItemType, Me.pRepeatPropertyName, Me.pRepeatItemType, Me.pRepeatTimes)
                Case "Current"
                    Me.getItemRepeatConfigStrategy = New CurrentGetItemRepeatConfigStrategy(CCO, root, Me.pRootItemID, Me.pRootItemType, Me.pRepeatPropertyName, Me.pRepeatItemType, Me.pRepeatTimes)
                Case Else
                    Me.getItemRepeatConfigStrategy = New LegacyGetItemRepeatConfigStrategy(CCO, root, Me.pRootItemID, Me.pRootItemType, Me.pRepeatPropertyName, Me.pRepeatItemType, Me.pRepeatTimes)
            End Select
        End Sub

        ' Desc: Performs the item request in the format of "<Item type="Person" id="4B35F289E88046AD97FCC82CC8AAC463" resolution="AsSaved" action="GetItemRepeatConfig"/>".
        '       Action "GetItemRepeatConfig" provides item structure with given repetition count of a path segment. I.e. one segment of a path in item structure of specific type repeats multiple (i.e. repeatTimes) times.
        '       The root element of item request provides attribute "resolution" which indicate the algorithm to be applied on the item structure.
        '       Valid values: "AsSaved", "Released" and "Current". The legacy algorithm is applied if attribute has any other value.
        ' Returns: An item structure. 
        Friend Function Main() As System.Xml.XmlDocument
            ' These steps must run in this order because each feeds the next. The dependency
            ' dictionary is also passed to BuildItemStructure.
            Dim itemDependenciesDictionary As IDictionary = Me.getItemRepeatConfigStrategy.GetDictionaryOfItemDependencies()
            Dim itemIDListOfDependencies As List(Of String) = Me.getItemRepeatConfigStrategy.GetFlatIDListOfItemDependencies(itemDependenciesDictionary)
            Dim getItemQueryTemplate As XmlDocument = Me.getItemRepeatConfigStrategy.GetGetItemQueryTemplate(itemIDListOfDependencies)

            Dim getItemResultDom As New XmlDocument()
            CCO.GetItem.GetItem(getItemQueryTemplate, getItemResultDom)
            If getItemResultDom.SelectSingleNode("/*[local-name()='Envelope']/*[local-name()='Body']/*[local-name()='Fault']") IsNot Nothing Then
                Return getItemResultDom
            End If

            ' Envelope and Body are accepted in the SOAP 1.1 envelope namespace or with no
            ' namespace. Result itself must be unqualified.
            Dim getItemResultItemRoot As XmlElement = DirectCast(getItemResultDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result"), XmlElement)
            ' The root item is cloned, so BuildItemStructure can change the structure while still
            ' reading the unchanged result list.
            Dim itemStructure As XmlElement = DirectCast(getItemResultItemRoot.SelectSingleNode("Item[@id='" & Me.pRootItemID & "']").CloneNode(True), XmlElement)
            Me.getItemRepeatConfigStrategy.BuildItemStructure(getItemResultItemRoot, itemStructure, itemDependenciesDictionary)

            Dim resultsDOM As New XmlDocument
            ' ImportNode copies the finished structure into a new document, where it becomes the
            ' only child.
            resultsDOM.AppendChild(resultsDOM.ImportNode(itemStructure, True))

            Return resultsDOM
        End Function

#Region "members"
        Dim getItemRepeatConfigStrategy As IGetItemRepeatConfigStrategy

        Dim pRepeatTimes As Integer
        Dim pRootItemID As String
        Dim pRootItemType As ItemTypeInfo

        'Name of a share property.
        Dim pRepeatPropertyName As String
        Dim pRepeatItemType As ItemTypeInfo
#End Region
    End Class
End Namespace
