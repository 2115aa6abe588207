' Works out how an ItemType update reshapes its class structure (the nested class tree stored as
' XML in class_structure) and carries the resulting path changes over to stored instances and
' relationship items. The constructor loads the stored ItemType and makes sure the incoming item
' carries a class structure. It then maps each class id to its slash-joined name path in both the
' stored and the incoming tree, and records the differences in listOfChanges.
' UpdateInstancesOfItem turns those changes into SQL on the instance table. UpdateClassification
' rewrites classification values on fetched relationship items and merges them into the request's
' Relationships; both methods rely on the constructor having filled listOfChanges.
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath

Imports Aras.Server
Imports Aras.Server.Core
Imports Aras.IOM

Namespace Aras.Server.Core
    Friend Class ItemForUpdate
        ''' <summary>
        ''' One recorded difference for a class id: its path in the stored tree and in the incoming
        ''' tree, e.g. "A/B" and "A/C". For a deleted class the new path is Nothing, because a
        ''' failed TryGetValue sets its output to the default value.
        ''' </summary>
        Private Structure ChangeStructure
            Dim OldPathList As String
            Dim NewPathList As String
            Dim ChangeType As ClassStructureChangeType
            Public Sub New(ByVal oldPath As String, ByVal newPath As String, ByVal changeTypeValue As ClassStructureChangeType)
                OldPathList = oldPath
                NewPathList = newPath
                Me.ChangeType = changeTypeValue
            End Sub
        End Structure

        ''' <summary>
        ''' NotChanged is only ever returned by GetClassStructureChangeType; entries of that kind
        ''' are never stored.
        ''' </summary>
        Private Enum ClassStructureChangeType
            Modified
            NewParent
            Deleted
            NotChanged
        End Enum

        Sub New(ByVal CCO As CallContext, ByVal item As XmlElement)
            Me.item = item
            itemId = CCO.XML.GetNotEmptyId(item)
            Me.CCO = CCO
            dbItem = GetItemFromDB()
            dbItemName = CCO.Cache.GetItemProperty(dbItem, "name")
            newItemName = CCO.Cache.GetItemProperty(item, "name")
            typeinfo = ItemTypeInfo.Create(CCO, itemId, CCO.DB.InnDatabase)

            ' A request that omits name keeps the stored name.
            If newItemName Is Nothing Then
                newItemName = dbItemName
            End If

            ' UpdateClassStructure must run before BuildListOfChanges. When the request has no
            ' class structure, it copies the stored one into the item, so the comparison finds no
            ' differences instead of treating every class as deleted.
            listOfChanges = New List(Of ChangeStructure)()
            UpdateClassStructure()
            BuildListOfChanges()
        End Sub

        ''' <summary>
        ''' Builds a get request for this ItemType by id. Callers reuse it and overwrite select or
        ''' add criteria.
        ''' </summary>
        Private Function CreateBaseRequestForItemType() As XmlDocument
            Dim result As New XmlDocument()
            Dim requestTemplate As String = "<Item></Item>"

            result.LoadXml(requestTemplate)
            result.DocumentElement.SetAttribute("type", "ItemType")
            result.DocumentElement.SetAttribute("id", itemId)
            result.DocumentElement.SetAttribute("select", "name,instance_data")
            result.DocumentElement.SetAttribute("action", "get")

            Return result
        End Function

        Private Function GetItemFromDB() As XmlElement
            Dim getItemRequest As XmlDocument = CreateBaseRequestForItemType()
            Dim dbItemDocument As New XmlDocument
            Dim dbItem As XmlElement

            CCO.DB.GetItem(getItemRequest, dbItemDocument)
            dbItem = CCO.XML.GetNotNullRequestItem(dbItemDocument)

            Return dbItem
        End Function


        ''' <summary>
        ''' Requests the relName relationships of this ItemType, selecting only the classification
        ''' property under an OR of "is not null" and "ne" conditions on it; the response is written
        ''' into outDom.
        ''' </summary>
        Private Sub GetItemRelationshipsWithClassification(ByVal outDom As XmlDocument, ByVal relName As String, ByVal classificationPropertyName As String)
            Dim result As XmlDocument = CreateBaseRequestForItemType()

            result.DocumentElement.SetAttribute("select", classificationPropertyName)

            Dim orElem As XmlElement = result.CreateElement("OR")
            Dim classificationElem As XmlElement

            classificationElem = result.CreateElement(classificationPropertyName)
            classificationElem.SetAttribute("condition", "is not null")
            orElem.AppendChild(classificationElem)
            classificationElem = result.CreateElement(classificationPropertyName)
            classificationElem.SetAttribute("condition", "ne")

            orElem.AppendChild(classificationElem)
            result.DocumentElement.AppendChild(orElem)
            result.DocumentElement.SetAttribute("relName", relName)

            CCO.GetItem.GetItemRelationships(result, outDom)
        End Sub

        ''' <summary>
        ''' When itm has no class structure, returns a lone root class with a fresh id. That root
        ''' has no named children, so every stored class then counts as deleted.
        ''' </summary>
        Private Function GetNotNullClassStructure(ByVal itm As XmlElement) As XmlDocument
            Dim CS_as_XML As String
            Dim resultDom As New XmlDocument

            CS_as_XML = CCO.Cache.GetItemProperty(itm, "class_structure")

            If String.IsNullOrEmpty(CS_as_XML) Then
                CS_as_XML = String.Format(Globalization.CultureInfo.InvariantCulture, "<class id='{0}'/>", CCO.Utilities.NewID())
            End If

            resultDom.LoadXml(CS_as_XML)

            Return resultDom
        End Function

        ''' <summary>
        ''' Walks a class tree depth-first and maps each class id to the path of name attributes
        ''' from the top. For example, &lt;class&gt;&lt;class name='A' id='1'&gt;&lt;class name='B'
        ''' id='2'/&gt;&lt;/class&gt;&lt;/class&gt; gives 1→"A" and 2→"A/B". The Static stack holds
        ''' the names on the current branch across the recursive calls; each push is matched by a
        ''' pop after the children, so the stack is empty again when the outer call returns. A
        ''' repeated id makes Dictionary.Add throw.
        ''' </summary>
        Private Function GetXpathIdPairs(ByVal element As XmlNode, ByVal result As Dictionary(Of String, String)) As Dictionary(Of String, String)
            If result Is Nothing Then
                result = New Dictionary(Of String, String)
            End If

            Static stack As New Stack(Of String)()
            ' The document element is the unnamed root: it adds no entry and no segment, so paths
            ' start at its children.
            Dim isNeedToAdd = Not element.ParentNode.Equals(element.OwnerDocument)

            If isNeedToAdd Then
                stack.Push(element.Attributes("name").Value)

                Dim arrayOfNames() As String = stack.ToArray()
                Dim id As String = element.Attributes("id").Value
                Dim pathBuilder As New StringBuilder()

                ' Stack.ToArray lists the newest name first, so walking it backwards joins the
                ' names root first.
                For i As Integer = arrayOfNames.Length - 1 To 0 Step -1
                    If i <> arrayOfNames.Length - 1 Then
                        pathBuilder.Append("/")
                    End If
                    pathBuilder.Append(arrayOfNames(i))
                Next i

                result.Add(id, pathBuilder.ToString())
            End If

            For i As Integer = 0 To element.ChildNodes.Count - 1
                GetXpathIdPairs(element.ChildNodes(i), result)
            Next
            If isNeedToAdd Then
                stack.Pop()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Stored class_structure XML, cached after the first non-empty fetch; every call still
        ''' parses a fresh document from it.
        ''' </summary>
        Private oldClassStructureXML As String
        Private Function GetClassStructureFromDB() As XmlDocument
            If String.IsNullOrEmpty(oldClassStructureXML) Then
                Dim request As XmlDocument
                Dim result As XmlDocument
                Dim dbItem As XmlElement

                request = CreateBaseRequestForItemType()
                result = New XmlDocument()

                request.DocumentElement.SetAttribute("select", "class_structure")

                CCO.GetItem.OmitItemTypeNameCheck(request, result)
                dbItem = CCO.XML.GetNotNullRequestItem(result)
                oldClassStructureXML = CCO.Cache.GetItemProperty(dbItem, "class_structure")

                If String.IsNullOrEmpty(oldClassStructureXML) Then
                    Return Nothing
                End If
            End If

            Dim dom As New XmlDocument()
            dom.LoadXml(oldClassStructureXML)

            Return dom
        End Function

        Private Shared Function BuildSqlForUpdate(ByVal itemTableName As String, ByVal listOfChanges As System.Collections.Generic.IList(Of ChangeStructure), ByRef pars As InnovatorDBCommandParameterCollection) As String
            pars = New InnovatorDBCommandParameterCollection
            Dim paramCounter As Integer

            Dim result As New StringBuilder()
            paramCounter = 0
            For Each classStructChange As ChangeStructure In listOfChanges
                Dim newText As String = classStructChange.NewPathList
                Dim oldText As String = classStructChange.OldPathList

                If oldText IsNot Nothing AndAlso oldText <> newText Then
                    result.AppendFormat("UPDATE {0} SET [{2}]=@new_cpath{1} WHERE [classification] LIKE @old_cpath{1};", itemTableName, paramCounter, _TempColumnName)
                    ' The old path passes through DB.EscapeLikeParameter and gets no added
                    ' wildcards, so the LIKE compares against the whole path rather than a prefix.
                    Dim old_cpath As String = DB.EscapeLikeParameter(oldText)
                    pars.Add(String.Format(Globalization.CultureInfo.CurrentCulture, "@new_cpath{0}", paramCounter), InnovatorDataType.string_, newText)
                    pars.Add(String.Format(Globalization.CultureInfo.CurrentCulture, "@old_cpath{0}", paramCounter), InnovatorDataType.string_, old_cpath)
                    paramCounter += 1
                End If
            Next

            Return result.ToString()
        End Function

        ''' <summary>
        ''' Records nothing when the stored ItemType has no class structure. The first loop keeps
        ''' ids present in both trees whose change type is not NotChanged. The second loop adds ids
        ''' found only in the stored tree as Deleted. As a result, listOfChanges lists surviving
        ''' classes in new-tree order followed by deleted ones, and GetPathForUpdate uses the first
        ''' match.
        ''' </summary>
        Private Sub BuildListOfChanges()
            Dim oldCSDom As XmlDocument = GetClassStructureFromDB()

            If oldCSDom Is Nothing Then
                Return
            End If

            Dim oldIdPathDictionary As Dictionary(Of String, String) = GetXpathIdPairs(oldCSDom.DocumentElement, Nothing)
            Dim newCSDom As XmlDocument = GetNotNullClassStructure(item)
            Dim newIdPathDictionary As Dictionary(Of String, String) = GetXpathIdPairs(newCSDom.DocumentElement, Nothing)
            Dim newPath As String
            Dim oldPath As String
            Dim changeType As ClassStructureChangeType

            For Each newStructure As KeyValuePair(Of String, String) In newIdPathDictionary
                oldPath = String.Empty
                Dim res As Boolean = oldIdPathDictionary.TryGetValue(newStructure.Key, oldPath)

                ' An id missing from the stored tree is a newly added class, so no existing value
                ' refers to it.
                If Not res Then
                    Continue For
                End If

                newPath = newStructure.Value
                changeType = GetClassStructureChangeType(oldCSDom, newCSDom, oldPath, newPath)
                If changeType <> ClassStructureChangeType.NotChanged Then
                    listOfChanges.Add(New ChangeStructure(oldPath, newPath, changeType))
                End If
            Next

            For Each deletedStructure As KeyValuePair(Of String, String) In oldIdPathDictionary
                newPath = String.Empty
                Dim res As Boolean = newIdPathDictionary.TryGetValue(deletedStructure.Key, newPath)

                If Not res Then
                    listOfChanges.Add(New ChangeStructure(deletedStructure.Value, newPath, ClassStructureChangeType.Deleted))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Rewrites classification on the instance table in four ordered steps. It adds a nullable
        ''' temporary string column, runs the per-change UPDATEs into it, copies every non-null
        ''' temporary value back to classification, then drops the column. Rows that no change
        ''' matched keep a null temporary value and therefore keep their classification. Nothing
        ''' runs when no statement was built.
        ''' </summary>
        Friend Sub UpdateInstancesOfItem()
            Dim tableName As String = CCO.DB.InnDatabase.GetTableName(typeinfo.Instance_data)
            Dim pars As InnovatorDBCommandParameterCollection

            Dim updateSql As String = BuildSqlForUpdate(tableName, listOfChanges, pars)

            If String.IsNullOrEmpty(updateSql) Then
                Return
            End If

            Dim tempColumn As New InnovatorDBColumn(_TempColumnName, InnovatorDataType.string_)

            tempColumn.StoredLength = _TempColumnLength
            tempColumn.Nullable = True

            CCO.DB.InnDatabase.AddColumn(typeinfo.Instance_data, tempColumn)
            CCO.DB.InnDatabase.ExecuteSQL(updateSql.ToString(), pars)

            Dim s As String = String.Format(Globalization.CultureInfo.InvariantCulture, "UPDATE {0} SET [classification] = [{1}] WHERE [{1}] IS NOT NULL", tableName, _TempColumnName)
            CCO.DB.InnDatabase.ExecuteSQL(s, Nothing)
            CCO.DB.InnDatabase.DropColumn(typeinfo.Instance_data, _TempColumnName)
        End Sub

        ''' <summary>
        ''' Puts the structure to be compared into the item's class_structure: the request's own
        ''' when present, otherwise the stored one. When neither exists, the item is left unchanged.
        ''' </summary>
        Private Sub UpdateClassStructure()
            Dim newCS_as_XML As String

            newCS_as_XML = CCO.Cache.GetItemProperty(item, "class_structure")

            Dim result As New XmlDocument

            If String.IsNullOrEmpty(newCS_as_XML) Then
                result = GetClassStructureFromDB()
                If result Is Nothing Then Return
                If String.IsNullOrEmpty(result.InnerXml) Then Return
            Else
                result.LoadXml(newCS_as_XML)
            End If

            Dim navig As XPathNavigator = item.CreateNavigator()
            Dim cs As XPathNavigator = navig.SelectSingleNode("class_structure")
            If Not cs Is Nothing Then
                ' Writes the serialized XML as text, either replacing the existing value or
                ' appending a new class_structure child.
                cs.SetValue(result.OuterXml)
            Else
                navig.AppendChildElement("", "class_structure", "", result.OuterXml)
            End If
        End Sub

        ''' <summary>
        ''' Returns the new path of the first change whose old path has exactly the segments of
        ''' currPath, e.g. "A/B" matches "A/B" but not "A/B/C" or "A". An empty string means no
        ''' rewrite.
        ''' </summary>
        Private Function GetPathForUpdate(ByVal currPath As String) As String
            Dim currNodeList As String()

            currNodeList = currPath.Split("/".ToCharArray())

            For Each changeItem As ChangeStructure In listOfChanges
                If changeItem.OldPathList IsNot Nothing Then
                    Dim oldNodeList As String() = changeItem.OldPathList.Split("/".ToCharArray())

                    If currNodeList.Length = oldNodeList.Length Then
                        Dim isPathsEquivalent As Boolean = True

                        For index As Integer = 0 To currNodeList.Length - 1
                            If currNodeList(index) <> oldNodeList(index) Then
                                isPathsEquivalent = False
                                Exit For
                            End If
                        Next

                        If isPathsEquivalent Then
                            ' A Deleted entry has no new path, so a value matching a deleted class
                            ' comes back empty and callers leave it unchanged.
                            If changeItem.NewPathList IsNot Nothing Then
                                Return changeItem.NewPathList
                            End If

                            Return String.Empty
                        End If
                    End If
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' A class that had no subclasses and now has some is NewParent; this is checked first, so
        ''' it wins even when the path also changed. Otherwise a different path gives Modified. For
        ''' example, "A" staying "A" but gaining child "A/X" gives NewParent, while "A/B" becoming
        ''' "C/B" gives Modified.
        ''' </summary>
        Private Function GetClassStructureChangeType(ByVal oldCSDom As XmlDocument, ByVal newCSDom As XmlDocument, ByVal oldPath As String, ByVal newPath As String) As ClassStructureChangeType
            Dim oldClassStructWalker As XmlNode = GetClassStructureNode(oldPath, oldCSDom)
            Dim newClassStructWalker As XmlNode = GetClassStructureNode(newPath, newCSDom)

            If newClassStructWalker.ChildNodes.Count > 0 AndAlso oldClassStructWalker.ChildNodes.Count = 0 Then
                'class gets new parent. assign update to it only
                Return ClassStructureChangeType.NewParent
            ElseIf Not String.Equals(newPath, oldPath) Then
                'paths differ. update all dependent class elements and their items, for new path
                Return ClassStructureChangeType.Modified
            Else
                Return ClassStructureChangeType.NotChanged
            End If
        End Function

        ''' <summary>
        ''' NewParent entries with an unchanged path do not count. Deleted entries do count, since
        ''' VB compares a Nothing new path as an empty string.
        ''' </summary>
        Private Function IsClassStructureChanged() As Boolean
            For Each item As ChangeStructure In listOfChanges
                If item.OldPathList <> item.NewPathList Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Function GetClassStructureNode(ByVal classPath As String, ByVal dom As XmlDocument) As XmlNode
            Dim classArray() As String = classPath.Split("/".ToCharArray())
            Dim sb As New StringBuilder("/class")
            Dim _escapedClassName As String

            For Each className As String In classArray
                _escapedClassName = XML.EscapeXPathStringCriteria(className)
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "/class[@name={0}]", _escapedClassName)
            Next

            Return dom.SelectSingleNode(sb.ToString)
        End Function

        ''' <summary>
        ''' Rewrites the classification of each fetched relationship item through GetPathForUpdate
        ''' and merges the result into the request's Relationships, so the new values are saved with
        ''' the update. Items whose value maps to no change are left out.
        ''' </summary>
        Friend Sub UpdateClassification(ByVal relName As String, ByVal classificationPropertyName As String)
            If Not IsClassStructureChanged() Then
                Return
            End If

            Dim _dbRelationships As New XmlDocument()

            GetItemRelationshipsWithClassification(_dbRelationships, relName, classificationPropertyName)

            Dim navDOM As XPathNavigator = _dbRelationships.CreateNavigator()
            ' Accepts response items under Envelope/Body/Result whether or not the envelope uses
            ' the SOAP namespace.
            Dim relationItems As XPathNodeIterator = navDOM.Select("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")
            Dim navItem As XPathNavigator = item.CreateNavigator
            Dim navItemChangeNode As XPathNavigator
            Dim navRelationChangeNode As XPathNavigator
            Dim classificationStr As String

            While relationItems.MoveNext()
                If relationItems.Current.Name <> "Item" Then Continue While

                navItemChangeNode = relationItems.Current.SelectSingleNode(classificationPropertyName)

                classificationStr = GetPathForUpdate(navItemChangeNode.Value)

                If String.IsNullOrEmpty(classificationStr) Then Continue While

                navItemChangeNode.SetValue(classificationStr)
                ' Relationships is created on the request item only when an item actually needs
                ' rewriting.
                navRelationChangeNode = navItem.SelectSingleNode("Relationships")

                If navRelationChangeNode Is Nothing Then
                    navItem.AppendChildElement("", "Relationships", "", "")
                    navRelationChangeNode = navItem.SelectSingleNode("Relationships")
                End If

                Dim currentRelationId As String = relationItems.Current.GetAttribute("id", "")
                Dim navItemForModifyingPath As XPathNavigator = navRelationChangeNode.SelectSingleNode("Item[@id='" + currentRelationId + "']")

                ' MoveToAttribute moves the navigator onto the attribute when it exists, so
                ' MoveToParent returns it to the item. Otherwise the fetched item is marked
                ' action="update".
                If relationItems.Current.MoveToAttribute("action", "") Then
                    Call relationItems.Current.MoveToParent()
                Else
                    relationItems.Current.CreateAttribute("", "action", "", "update")
                End If

                If Not navItemForModifyingPath Is Nothing Then
                    ' The request's own class_path is rewritten when it is present; otherwise the
                    ' classification element is copied into the request item.
                    Dim relationshipsPathNode As XPathNavigator = navItemForModifyingPath.SelectSingleNode("class_path")

                    If Not relationshipsPathNode Is Nothing Then
                        Dim classPath As String = GetPathForUpdate(relationshipsPathNode.Value)

                        If Not String.IsNullOrEmpty(classPath) Then
                            relationshipsPathNode.SetValue(classPath)
                        End If
                    Else
                        ' navItemChangeNode already holds the rewritten path, so this call applies
                        ' the mapping again to the new value.
                        Dim classificationNodeValue As String = GetPathForUpdate(navItemChangeNode.Value)

                        If Not String.IsNullOrEmpty(classificationNodeValue) Then
                            navItemChangeNode.SetValue(classificationNodeValue)
                        End If
                        navItemForModifyingPath.AppendChild(navItemChangeNode.OuterXml)
                    End If

                    If navItemForModifyingPath.MoveToAttribute("action", "") Then
                        Call navItemForModifyingPath.MoveToParent()
                    Else
                        navItemForModifyingPath.CreateAttribute("", "action", "", "update")
                    End If
                Else
                    ' When the request sends no relationship with this id, the whole fetched item
                    ' is appended, with its new classification and action.
                    Call navRelationChangeNode.AppendChild(relationItems.Current.OuterXml)
                End If
            End While
        End Sub

        Private CCO As CallContext
        Private listOfChanges As List(Of ChangeStructure)
        Private item As XmlElement, dbItem As XmlElement
        Private typeinfo As ItemTypeInfo
        Private itemId As String
        Private dbItemName As String, newItemName As String
        ''' <summary>
        ''' Scratch column that UpdateInstancesOfItem adds and then drops; its length caps the
        ''' rewritten path text.
        ''' </summary>
        Private Const _TempColumnName As String = "classification_tmp_column"
        Private Const _TempColumnLength As Integer = 512
    End Class
End Namespace
