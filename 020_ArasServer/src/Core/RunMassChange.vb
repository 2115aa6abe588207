' Runs a bulk edit: the items a query template finds are changed in memory by an action template,
' each root item is saved with its own edit request, and an HTML report of every change is written
' to a log file and returned. Main first adds keyed_name to every select in the query so report
' lines can name items. It then fetches the items and applies each action-template Item to each
' fetched root. Add templates create a new relationship item under the path their xpath names;
' other templates change properties of the nodes their xpath selects. A fault in the query
' response, or a bad add xpath, ends the run before any item is saved.
Imports System.Xml

Namespace Aras.Server.Core
''' <summary>
''' Obsolete with False gives only a compiler warning where the class is used, so callers still
''' build.
''' </summary>
<Obsolete("Obsolete", False)> _
  Public Class RunMassChange
    Inherits Aras.Server.Core.CCProxy
    Implements IInternalMethod

    Public Sub New(ByRef callContext As CallContext)
      MyBase.New(callContext)
    End Sub

    Public Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, ByVal eventData As Object) Implements IInternalMethod.Main

      Dim Item As XmlElement
      Dim dom As XmlDocument
      Dim qry_template As String
      Dim action_template As String
      Dim XPathNodes As XmlNodeList
      Dim XPathNode As XmlNode
      Dim Items As XmlNodeList
      Dim itemsChangedCount As Integer
      Dim itemsAddedCount As Integer
      Dim xpathArray() As String
      Dim xpathItem As String
      Dim foundKeyedName As Boolean
      Dim a As Integer

      '
      'Get qry_template and action_template from the request item
      '
      Item = CCO.XML.GetNotNullRequestItem(inDom)
      qry_template = CCO.XML.GetItemProperty(Item, "qry_template")
      action_template = CCO.XML.GetItemProperty(Item, "action_template")

      ' An empty template becomes a bare element so the LoadXml calls below get a well-formed
      ' document instead of failing.
      If qry_template = "" Then qry_template = "<Empty />"
      If action_template = "" Then action_template = "<Empty />"

      Dim qryDoc As XmlDocument
      Dim result2 As String
      Dim response As XmlDocument
      Dim Node2 As XmlElement

      qryDoc = CreateXMLDocument()
      response = CreateXMLDocument()
      result2 = "<b><u>Items changed: </u></b><br />"

      qryDoc.LoadXml(qry_template)
      response.LoadXml("<Empty />")
      'Make sure keyed_name is in every @select
      XPathNodes = qryDoc.SelectNodes("//Item/@select")
      For Each XPathNode In XPathNodes
        ' Tokens are matched exactly with no trimming, so a select of "id, keyed_name" does not
        ' count as containing it and gets a second keyed_name appended.
        xpathArray = XPathNode.InnerText.Split(","c)
        foundKeyedName = False
        For a = 0 To xpathArray.Length - 1
          If xpathArray(a) = "keyed_name" Then foundKeyedName = True
        Next
        If Not foundKeyedName Then XPathNode.InnerText &= ",keyed_name"
      Next
      Call GetItem(qryDoc, response)

      ' A fault from the query is passed back unchanged; nothing is edited, saved or logged.
      If XML.HasNonZeroFault(response) Then
        outDom.LoadXml(response.OuterXml)
        Exit Sub
      Else
        Dim i As Integer
        Items = response.SelectNodes("//Result/Item")

        For Each Node2 In Items
          ' Roots start marked skip; each is set to edit again just before it is saved below.
          Node2.SetAttribute("action", "skip")
        Next

        dom = CreateXMLDocument()
        dom.LoadXml(action_template)
        itemsChangedCount = 0
        itemsAddedCount = 0

        Dim Items2 As XmlNodeList
        Dim xpath As String
        Dim rel_itemtype As String
        Dim xpathItemArray() As String
        ' Every root is matched against each Item under the action template's AML element, in
        ' template order, so later templates see the edits and added items of earlier ones.
        For Each Item In Items

          Items2 = dom.SelectNodes("/AML/Item")

          For Each Node2 In Items2
            xpath = Node2.GetAttribute("xpath")
            Dim Action As String
            Action = Node2.GetAttribute("action")

            If Action = "add" Then
              If xpath.IndexOf("/", StringComparison.Ordinal) = -1 Then
                ' Items2 is reassigned while the enclosing For Each walks it; VB captured the
                ' template list when that loop began, so the iteration is not affected.
                Items2 = Item.SelectNodes(".")
              Else
                ' The last step names the type to add: for "Item/Relationships/Item[@type='Doc']"
                ' the step "Item[@type='Doc']" splits on quotes into three pieces and rel_itemtype
                ' becomes "Doc"; a step without exactly one quoted value is rejected.
                xpathItem = Microsoft.VisualBasic.Strings.Right(xpath, xpath.Length - xpath.LastIndexOf("/", StringComparison.Ordinal) - 1)
                xpathItemArray = xpathItem.Split("'"c)
                If xpathItemArray.Length = 3 Then
                  rel_itemtype = xpathItemArray(1)
                Else
                  Call CCO.XML.MakeBorders(outDom)
                  Dim errArray As String = CCO.ErrorLookup.Lookup("Main_InternalErrorXPathInvalid")
                  Call XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errArray)
                  Exit Sub
                End If
                ' Dropping that step leaves the container path, e.g. "Item/Relationships"; its
                ' last step may not be Item, because a new item placed directly under an item is
                ' refused.
                xpath = Microsoft.VisualBasic.Strings.Left(xpath, xpath.LastIndexOf("/", StringComparison.Ordinal))
                If xpath.IndexOf("/", StringComparison.Ordinal) = -1 Then
                  xpathItem = xpath
                Else
                  xpathItem = Microsoft.VisualBasic.Strings.Right(xpath, xpath.Length - xpath.LastIndexOf("/", StringComparison.Ordinal) - 1)
                End If
                If xpathItem = "Item" Then
                  Call CCO.XML.MakeBorders(outDom)
                  Dim errArray As String = CCO.ErrorLookup.Lookup("Main_InternalErrorItemInPropertyNew")
                  Call XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errArray)
                  Exit Sub
                Else
                  ' Dropping the container step gives the parent item's path: a single step means
                  ' the root itself ("."); otherwise the leading root step is cut off, e.g.
                  ' "Item/Relationships/Item[@type='A']" becomes "Relationships/Item[@type='A']",
                  ' evaluated from the root.
                  xpath = Microsoft.VisualBasic.Strings.Left(xpath, xpath.LastIndexOf("/", StringComparison.Ordinal))
                  If xpath.IndexOf("/", StringComparison.Ordinal) = -1 Then
                    xpath = "."
                  Else
                    xpath = Microsoft.VisualBasic.Strings.Right(xpath, xpath.Length - xpath.IndexOf("/", StringComparison.Ordinal) - 1)
                  End If
                  '
                  ' Find relationships element. If element not found
                  ' create it and add it to XML-package.
                  '
                  ' Perform searching relationships element only
                  ' from children nodes of parent item node
                  '
                  Dim parentNode As XmlNode = Item.SelectSingleNode(xpath)
                  Dim relationshipsNode As XmlNode = parentNode.SelectSingleNode("Relationships")
                  If relationshipsNode Is Nothing Then
                    relationshipsNode = parentNode.AppendChild(parentNode.OwnerDocument.CreateElement("Relationships"))
                  End If
                  ' create item of rel_itemtype type
                  Dim tempItem As XmlElement = CType(relationshipsNode.AppendChild(relationshipsNode.OwnerDocument.CreateElement("Item")), XmlElement)
                  tempItem.SetAttribute("type", rel_itemtype)
                  ' The new item has a fresh id and, unless the template sets keyed_name, the
                  ' report lists it by this id.
                  tempItem.SetAttribute("id", CCO.Utilities.NewID())
                  tempItem.SetAttribute("action", "add")

                  'to get recently created relationship item below
                  'this node used
                  '
                  ' select only the item just created, not existing
                  ' relationships of the same type
                  '
                  Items2 = tempItem.SelectNodes(".")

                  ' Counted once per added item, however many properties the template then sets on
                  ' it.
                  itemsAddedCount = itemsAddedCount + 1
                End If
              End If
            Else ' Not "add"
              If xpath.IndexOf("/", StringComparison.Ordinal) = -1 Then
                Items2 = Item.SelectNodes(".")
              Else
                ' Non-add paths also lose their first step and are evaluated from the root, so
                ' "Item/Relationships/Item[@type='A']" selects every existing A relationship of
                ' that root.
                xpath = Microsoft.VisualBasic.Strings.Right(xpath, xpath.Length - xpath.IndexOf("/", StringComparison.Ordinal) - 1)
                Items2 = Item.SelectNodes(xpath)
              End If
            End If
            '
            ' Process all elements in the list of "Item[@type=xxx]" nodes
            '
            Dim item_node As XmlElement
            For Each item_node In Items2
              ' Only an empty template action is turned into edit on the target; other non-add
              ' values are compared here but never copied onto the node.
              If Action = "" Then item_node.SetAttribute("action", "edit") 'Default action
              Dim Node3 As XmlElement
              For Each Node3 In Node2.SelectNodes("*")
                Dim replacementString As String = Node3.GetAttribute("replace")
                Dim PropertyNode As XmlNode = item_node.SelectSingleNode(Node3.LocalName)
                If PropertyNode Is Nothing AndAlso Action = "add" Then PropertyNode = item_node.AppendChild(item_node.OwnerDocument.CreateElement(Node3.LocalName))
                If PropertyNode Is Nothing Then
                  ' Edits skip properties the target lacks. For adds an element is created above,
                  ' then set and logged below.
                Else
                  ' A non-empty replace attribute does substring replacement in the current value,
                  ' e.g. "Rev A draft" with replace="draft" and text "final" gives "Rev A final";
                  ' without it the value is overwritten.
                  If Not replacementString = "" Then
                    PropertyNode.InnerText = PropertyNode.InnerText.Replace(replacementString, Node3.InnerText)
                  Else
                    PropertyNode.InnerText = Node3.InnerText
                  End If
                  ' Indent is three spaces per enclosing Item: a root gets none, its relationship
                  ' items one level, their relationships two.
                  Dim list As XmlNodeList = item_node.SelectNodes("ancestor::node()[local-name()='Item']")
                  Dim indent As String = ""
                  For i = 0 To list.Count - 1
                    indent &= "&nbsp;&nbsp;&nbsp;"
                  Next
                  ' Queried items have keyed_name because of the select step above; items with no
                  ' keyed_name fall back to their id.
                  Dim NameNode As XmlNode = item_node.SelectSingleNode("keyed_name")
                  Dim item_name As String
                  If Not NameNode Is Nothing Then
                    item_name = NameNode.InnerText
                  Else
                    item_name = item_node.GetAttribute("id")
                  End If
                  ' Counts property writes on existing items, even when the new value equals the
                  ' old one.
                  If Not Action = "add" Then itemsChangedCount = itemsChangedCount + 1
                  ' Type, name, property and value are HTML-encoded because the report is returned
                  ' and saved as HTML.
                  result2 &= indent & "<b>" & System.Net.WebUtility.HtmlEncode(item_node.GetAttribute("type")) & "</b> " & Chr(34) & System.Net.WebUtility.HtmlEncode(item_name) & Chr(34) & ": <i>" & System.Net.WebUtility.HtmlEncode(Node3.LocalName) & "</i> "
                  If Action = "add" Then result2 &= "set" Else result2 &= "changed"
                  result2 &= " to " & System.Net.WebUtility.HtmlEncode(PropertyNode.InnerText) & "<br />"
                End If
              Next
            Next
          Next
          result2 &= "<br/>"
        Next
        result2 &= ("<b><u>Updated total: " & Items.Count & " root item(s), " & itemsChangedCount & " properties, " & itemsAddedCount & " item(s) added. </u></b><br />")

        'do edit items
        For Each Item In Items
          ' Each root is saved by its own ApplyItem call, with qryDoc reused as the request; a
          ' fault stops the loop and stays in outDom, roots before it were already sent, and no
          ' log is written.
          Item.SetAttribute("action", "edit")
          qryDoc.LoadXml(Item.OuterXml)
          outDom.LoadXml("<Empty />")
          Call ApplyItem(qryDoc, outDom)
          If XML.HasNonZeroFault(outDom) Then
            Exit Sub
          End If
        Next
      End If

      Dim searchingvariable As String

      Dim log_file_name As String
      Dim masschange_times As Date
      masschange_times = Now()
      ' Built from the local time's month, day, year, hour, minute, second and millisecond, with
      ' no zero padding.
      log_file_name = "MassChange " & masschange_times.Month & "-" & masschange_times.Day & "-" & masschange_times.Year & " " & masschange_times.Hour & "." & masschange_times.Minute & "." & masschange_times.Second & "." & masschange_times.Millisecond
      searchingvariable = GetLogsFolderPath() & "\" & log_file_name & ".log.html"

      Call SaveTextData(searchingvariable, result2, True)
      ' outDom still holds the last ApplyItem response here; the HTML report is then set as the
      ' result.
      Call CCO.XML.MakeBorders(outDom)
      Call CCO.XML.SetResult(outDom, result2)

    End Sub
  End Class
End Namespace
