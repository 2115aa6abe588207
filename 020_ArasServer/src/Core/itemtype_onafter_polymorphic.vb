' Runs after an ItemType is saved and, when the ItemType's database row is marked polymorphic,
' rebuilds its supporting objects in a fixed order. First comes a List whose Value items name each
' Morphae ItemType, then a database view that unions the instance tables of those ItemTypes, then
' Server Event links to polymorphic_item_* Methods. Main stops after the list or the view step if
' outDom holds any fault, so a later step never runs after a failed earlier one. The list step
' also handles a renamed ItemType by renaming its List and dropping the view under the previous
' name. outDom carries faults and, from the event step, the last query result.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml
Namespace Aras.Server.Core
Friend Class itemtype_onafter_polymorphic
    Inherits Aras.Server.Core.CCProxy
    Implements IInternalMethod
    Friend Sub New(ByRef callContext As CallContext)
      MyBase.New(callContext)
   End Sub
    ''' <summary>
    ''' Results of checkprop; 0 means the property may be used as a view column.
    ''' </summary>
    Private Enum CheckPropResult
        OK = 0
        DoesNotExist = 1
        WrongDataType = 2
    End Enum
    ''' <summary>
    ''' Matches the data types federated or foreign exactly, ignoring case; checkprop refuses
    ''' properties of these types as view columns.
    ''' </summary>
    Private fantomDataTypes As New Regex("^federated$|^foreign$", RegexOptions.IgnoreCase)
    'inDom - contains original itemtype body
    'outDom - error result only
    Friend Sub Main(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim reqItem As XmlElement         '/Item element of original request Item in inDom 
        Dim id As String  'id of request itemtype

        'Find request item element
        reqItem = CCO.XML.GetNotNullRequestItem(inDom)

        'Find id request item
        id = reqItem.GetAttribute("id")
        ' The polymorphic flag is read from the ItemType table by id rather than from the request;
        ' parameters keep the id and the type value out of the SQL text.
        Dim sql As String = "SELECT [ID] FROM " & InnDatabase.GetTableName("ItemType") & " WHERE [ID]=@id AND [IMPLEMENTATION_TYPE]=@imp_type"
        Dim parameters As InnovatorDBCommandParameterCollection = New InnovatorDBCommandParameterCollection
        parameters.Add("@id", InnovatorDataType.item_, id)
        parameters.Add("@imp_type", InnovatorDataType.string_, "polymorphic")
        Dim tempDS As InnovatorDataSet = InnDatabase.ExecuteSelectCommand(sql, parameters)
        ' Eof means no matching row, so the ItemType is not polymorphic and nothing is done.
        Dim isPolymorphic As Boolean = Not tempDS.Eof

        If Not isPolymorphic Then
            Exit Sub
        End If

        'create/update list
        Me.create_polyitem_list(inDom, outDom)
        ' HasAnyFault also stops on a zero fault, so a step that leaves an empty-result fault in
        ' outDom halts the chain as well.
        If XML.HasAnyFault(outDom) Then
            Exit Sub
        End If

        'create/update view
        Me.create_polyitem_view(inDom, outDom)
        If XML.HasAnyFault(outDom) Then
            Exit Sub
        End If

        'create events
        Me.create_polyitem_events(inDom, outDom)

    End Sub 'Main

    ''' <summary>
    ''' Adapter for IInternalMethod that forwards to Main.
    ''' </summary>
    Private Sub IInternalMethod_Main(ByVal inDom As System.Xml.XmlDocument, ByVal outDom As System.Xml.XmlDocument) Implements IInternalMethod.Main
        Main(inDom, outDom)
    End Sub

    'Creates and add polyitem-list
    'See specification in inDom.
    'If error occured -> error  generates in outDom.
    Private Sub create_polyitem_list(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim reqItem As XmlElement         '/Item element of original request Item in inDoms 
        Dim relItems As XmlNodeList
        Dim it As XmlElement
        Dim it_id As String
        Dim old_name As String
        Dim prop_name As String

        'load incoming request
        reqItem = Me.CCO.XML.GetNotNullRequestItem(inDom)
        it_id = reqItem.GetAttribute("id")

        Dim tQuery As XmlDocument = Me.CCO.XML.CreateXMLDocument()
        Dim tResults As XmlDocument = Me.CCO.XML.CreateXMLDocument()

        ' levels='1' returns the ItemType together with its Property and Morphae relationships,
        ' which the loops below read.
        tQuery.LoadXml("<Item type='ItemType' action='get' levels='1'>" &
                  "<id>" & System.Security.SecurityElement.Escape(it_id) & "</id>" &
                  "</Item>")
        Me.CCO.ApplyItem.applyItem(tQuery, tResults)
        it = Me.CCO.XML.GetNotNullRequestItem(tResults)
        ' old_name is the ItemType's name as the cache holds it. The itemtype property's
        ' data_source keyed_name is compared against it, and a difference is handled as a rename.
        Dim tmp_itm As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, it_id)
        old_name = tmp_itm.Name

        'Find 'Relationships/Item[@type="Property"]/name[.="itemtype"]'
        relItems = it.SelectNodes("Relationships/Item[@type='Property']")
        Dim propName As String
        Dim propElem As XmlElement
        Dim itemTypeValue As String
        Dim relElem As XmlElement
        Dim tQueryforlist As XmlDocument
        Dim tResultsforlist As XmlDocument
        Dim goodlist As XmlElement
        For Each propElem In relItems
            propName = propElem.SelectSingleNode("name").InnerText
            ' Only the property named itemtype is examined; its data_source keyed_name is used
            ' below as the name of the List to rename.
            If "itemtype" = propName Then
                itemTypeValue = propElem.SelectSingleNode("data_source").Attributes("keyed_name").InnerText

                ' Example: if keyed_name is A and old_name is B, the List named A is renamed to B,
                ' the property is repointed to B and the view named A is dropped.
                If (itemTypeValue <> old_name) Then
                    'get the list under the previous name and rename it
                    tQueryforlist = Me.CCO.XML.CreateXMLDocument()
                    tResultsforlist = Me.CCO.XML.CreateXMLDocument()
                    tQueryforlist.LoadXml("<Item type='List' levels='1'>" &
                        "<name>" & System.Security.SecurityElement.Escape(itemTypeValue) & "</name>" &
                        "<Relationships/>" &
                        "</Item>")
                    CCO.GetItem.GetItem(tQueryforlist, tResultsforlist)
                    goodlist = CCO.XML.GetNotNullResponseItem(tResultsforlist)
                    goodlist.SetAttribute("action", "update")
                    goodlist.SelectSingleNode("name").InnerText = old_name
                    ' Any existing lock is released first so that LockItem below can take the List
                    ' for this session; the List is then applied with action update and unlocked
                    ' again.
                    If (Me.CCO.XML.GetItemProperty(goodlist, "locked_by_id") <> "") Then
                        CCO.LockUnlock.UnlockItem(tResultsforlist, outDom)

                        If XML.HasAnyFault(outDom) Then
                            Exit Sub
                        End If
                    End If

                    CCO.LockUnlock.LockItem(tResultsforlist, outDom)

                    If XML.HasAnyFault(outDom) Then
                        Exit Sub
                    End If
                    CCO.ApplyItem.applyItem(tResultsforlist, outDom)
                    If XML.HasAnyFault(outDom) Then
                        Exit Sub
                    End If
                    CCO.LockUnlock.UnlockItem(tResultsforlist, outDom)
                    If XML.HasAnyFault(outDom) Then
                        Exit Sub
                    End If
                    'update reference to it's name
                    relElem = CType(propElem.SelectSingleNode("data_source"), XmlElement)
                    relElem.SetAttribute("keyed_name", old_name)
                    it.SetAttribute("action", "update")
                    'update item
                    CCO.ApplyItem.applyItem(tResults, outDom)
                    If XML.HasAnyFault(outDom) Then
                        Exit Sub
                    End If
                    'remove the old view, the right one will be created later
                    InnDatabase.DropView(itemTypeValue)
                End If
            End If
        Next
        'Update subset and related-Item reference
        Dim morphs As XmlNodeList
        Dim morph As XmlElement

        ' Each Morphae relationship's related_id carries the member ItemType as a nested Item,
        ' whose id becomes one Value of the List.
        morphs = it.SelectNodes("Relationships/Item[@type='Morphae']/related_id/Item")

        Dim tQueryList As XmlDocument = Me.CCO.XML.CreateXMLDocument()
        Dim tResultsList As XmlDocument = Me.CCO.XML.CreateXMLDocument()
        Dim itemlist As XmlElement
        Dim itemlist_item As XmlElement
        Dim itemlist_relationships As XmlElement

        ' The List is looked up by the current name, and the same query document is then turned
        ' into the create or edit request that is applied at the end.
        tQueryList.LoadXml("<Item type='List' levels='1'>" &
                   "<name>" & System.Security.SecurityElement.Escape(old_name) & "</name>" &
                   "<Relationships/>" &
                   "</Item>")
        CCO.GetItem.GetItem(tQueryList, tResultsList)
        ' A nonzero fault is returned as an error; a zero fault is treated below as no existing
        ' List, which switches the request to create.
        If XML.HasNonZeroFault(tResultsList) Then
            XML.CopyXmlDocument(outDom, tResultsList)
            Exit Sub
        End If
        itemlist = Me.CCO.XML.GetNotNullRequestItem(tQueryList)
        Dim respItemList As XmlElement
        If XML.HasZeroFault(tResultsList) Then
            respItemList = Nothing
            itemlist.SetAttribute("action", "create")
        Else
            respItemList = Me.CCO.XML.GetNotNullResponseItem(tResultsList)
            itemlist.SetAttribute("id", respItemList.GetAttribute("id"))
            itemlist.SetAttribute("action", "edit")
            ' A locked List is unlocked before the edit; tQueryList already holds the List's id
            ' for UnlockItem to use.
            If (Me.CCO.XML.GetItemProperty(respItemList, "locked_by_id") <> "") Then
                CCO.LockUnlock.UnlockItem(tQueryList, outDom)
                If XML.HasAnyFault(outDom) Then
                    Exit Sub
                End If
            End If
        End If
        itemlist_relationships = CType(itemlist.SelectSingleNode("Relationships"), XmlElement)
        Dim itmid As String
        Dim itmtype As ItemTypeInfo

        For Each morph In morphs
            itmid = morph.GetAttribute("id")
            ' The member's cache entry is cleared before it is read, so the label and name come
            ' from freshly loaded data.
            CCO.Cache.ClearCacheByID("", itmid)
            itmtype = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, itmid)

            'Update or Create new Value child items
            itemlist_item = tQueryList.CreateElement("Item")
            itemlist_relationships.AppendChild(itemlist_item)
            itemlist_item.SetAttribute("type", "Value")
            Me.CCO.XML.SetItemProperty(itemlist_item, "value", itmid)
            ' The Value label is the member ItemType's label, or its name when the label is empty.
            prop_name = itmtype.Label
            If prop_name = "" Then
                prop_name = itmtype.Name
            End If
            Me.CCO.XML.SetItemProperty(itemlist_item, "label", prop_name)

            ' Matching on value means a Value already stored for this member is edited under its
            ' own id instead of being added again, so repeated runs keep one Value per member.
            Dim query As String = "Relationships/Item[@type='Value'][value='" & itmid & "']"
            Dim goodValue As XmlElement = Nothing
            If respItemList IsNot Nothing Then
                goodValue = CType(respItemList.SelectSingleNode(query), XmlElement)
            End If
            If goodValue Is Nothing Then
                itemlist_item.SetAttribute("action", "add")
            Else
                itemlist_item.SetAttribute("action", "edit")
                itemlist_item.SetAttribute("id", goodValue.GetAttribute("id"))
            End If
        Next

        'Check and delete extra values  
        If respItemList IsNot Nothing Then
            Dim value As XmlElement
            Dim value_val As String
            Dim values As XmlNodeList
            values = respItemList.SelectNodes("Relationships/Item[@type='Value']/value")
            For Each value In values
                value_val = value.InnerText

                ' Find a Value element where outputList/Relationships/Item[@type="Value"][value=<value_val>]
                ' If not found create one with action="delete"
                If (itemlist.SelectSingleNode("Relationships/Item[@type='Value'][value='" & value_val & "']") Is Nothing) Then
                    ' The shallow import copies only the stored Value element and its attributes,
                    ' without its child properties.
                    Dim del_valueitem As XmlElement = CType(tQueryList.ImportNode(value.ParentNode, False), XmlElement)
                    del_valueitem.SetAttribute("action", "delete")
                    itemlist_relationships.AppendChild(del_valueitem)
                End If
            Next
        End If

        ' All Value adds, edits and deletes are sent together with the List in one apply.
        Me.CCO.ApplyItem.applyItem(tQueryList, tResultsList)
        If XML.HasAnyFault(tResultsList) Then
            'error -> return
            XML.CopyXmlDocument(outDom, tResultsList)
            Exit Sub
        End If

    End Sub 'create_polyitem_list


    'Checks that prop satisfies the requirements of virtual property
    'Returns zero or CheckPropResult.* enum value
    Private Function checkprop(ByVal itmid As String, ByVal propname As String) As Integer
        Dim cmd As InnovatorDBCommand

        Dim sql As String = "SELECT [id], [data_type] FROM " + InnDatabase.GetTableName("Property") + " WHERE [source_id]=@itemid AND [name]=@propname"
        Dim parameters As InnovatorDBCommandParameterCollection = New InnovatorDBCommandParameterCollection
        parameters.Add("@itemid", InnovatorDataType.item_, itmid)
        parameters.Add("@propname", InnovatorDataType.string_, propname)
        cmd = InnDatabase.CreateCommand(sql, parameters)
        Dim ds As InnovatorDataSet = cmd.ExecuteReader()

        If ds.Eof Then
            Return CheckPropResult.DoesNotExist
        End If
        If fantomDataTypes.IsMatch(CStr(ds("data_type"))) Then
            Return CheckPropResult.WrongDataType
        End If

        Return 0

    End Function 'checkprop

    'Creates and add polyitem-view
    'See specification in inDom.
    'If error occured -> error  generates in outDom.
    Private Sub create_polyitem_view(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim reqItem As XmlElement         '/Item element of original request Item in inDom 
        Dim itemType As ItemTypeInfo
        Dim it As XmlElement
        Dim it_id As String
        Dim inst_data As String
        Dim it_prop As XmlElement
        Dim it_type As XmlElement
        Dim data_type As String

        Dim prop_name As String
        Dim sql As String

        'load incoming request
        reqItem = Me.CCO.XML.GetNotNullRequestItem(inDom)
        it_id = reqItem.GetAttribute("id")

        Dim tQuery As XmlDocument = Me.CCO.XML.CreateXMLDocument()
        Dim tResults As XmlDocument = Me.CCO.XML.CreateXMLDocument()

        tQuery.LoadXml("<Item type='ItemType' action='get' levels='1' >" &
                      "<id>" & System.Security.SecurityElement.Escape(it_id) & "</id>" &
                      "</Item>")
        CCO.ApplyItem.applyItem(tQuery, tResults)
        it = CCO.XML.GetNotNullRequestItem(tResults)
        ' itemType is the polymorphic ItemType itself; its Instance_data names the view that is
        ' created at the end.
        itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, it_id)
        CCO.Startup.debuglog("itemtype", it)
        CCO.Startup.debuglog("itmtype", itemType)

        ' Create polyitem view

        '    Find instance table - <ItemType>/Instance data
        inst_data = itemType.Instance_data
        '    For each morphae ( Item[@type="Morphae]/related_id/Item )

        Dim morphs As XmlNodeList
        Dim morph As XmlElement

        morphs = it.SelectNodes("Relationships/Item[@type='Morphae']/related_id/Item")
        sql = ""

        ' With no Morphae, the view selects the ItemType table's columns under WHERE 1=0, so it
        ' exists with those columns but returns no rows; the member loop below then adds nothing.
        If morphs.Count = 0 Then
            itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "ItemType")
            sql = String.Format(CultureInfo.InvariantCulture, "SELECT " & itemType.GetPropertyNamesForSelectAll(CCO) & " FROM {0} WHERE 1=0", InnDatabase.GetTableName("ITEMTYPE"))
        End If
        Dim propNames As New ArrayList
        Dim propNames_name As String
        Dim propNames_value As Hashtable = New Hashtable
        ' The column list comes from the polymorphic ItemType's own properties, except itemtype,
        ' which each SELECT supplies as a constant. An ml_string property expands to one column
        ' per translation name from I18NHelper, and propNames_value maps each such column back to
        ' its property name for checkprop.
        For Each it_prop In it.SelectNodes("Relationships/Item[@type='Property']/name")
            prop_name = it_prop.InnerText
            it_type = CType(it_prop.ParentNode.SelectSingleNode("data_type"), XmlElement)
            data_type = ""
            If (Not it_type Is Nothing) Then
                data_type = it_type.InnerText
            End If
            If prop_name <> "itemtype" Then
                If data_type = "ml_string" Then
                    Dim list As PropertyTranslationsList = I18NHelper.GetTranslationsList4Property(prop_name, "faked_src_id", False)
                    For q As Integer = 0 To list.Count - 1
                        propNames_name = CType(list(q).Name, String)
                        propNames.Add(propNames_name)
                        propNames_value.Add(propNames_name, prop_name)
                    Next
                Else
                    propNames.Add(prop_name)
                End If
            End If
        Next
        Dim check_prop As Integer
        For Each morph In morphs
            Dim morphid As String
            morphid = CType(morph.GetAttribute("id"), String)
            Dim morphitm As ItemTypeInfo
            morphitm = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, morphid)
            Dim inst_tbl As String
            inst_tbl = morphitm.Instance_data
            Dim isversioned As Boolean = morphitm.Is_versionable
            ' The first column is the member's id as a constant named itemtype, so every view row
            ' carries the id of the ItemType it came from.
            Dim propNames_select As String = "COALESCE('" + morphid + "', NULL) as itemtype"
            For Each el As String In propNames
                check_prop = checkprop(morphid, CStr(IIf(propNames_value.ContainsKey(el), propNames_value(el), el)))
                ' Any other column that is missing or federated/foreign on a member aborts the
                ' whole method with an error naming the view, the member table and the column; no
                ' drop or create happens in that case.
                If el <> "effective_date" And el <> "release_date" And el <> "superseded_date" And check_prop <> 0 Then
                    XML.SetErrorMessage(outDom, Aras.Server.Core.FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("create_polyitem_view_bad_property", inst_data, inst_tbl, el))
                    Return
                End If
                ' The three date columns skip the existence check and become NULL for
                ' non-versionable members; for versionable members they are read from the instance
                ' table.
                If ((Not isversioned) And ((el = "effective_date") Or (el = "release_date") Or (el = "superseded_date"))) Then
                    propNames_select = propNames_select + ",NULL as " + el
                Else
                    propNames_select = propNames_select + ", " + InnDatabase.GetTableName(inst_tbl) + "." + el + " as " + el
                End If
            Next
            If sql <> "" Then
                sql = sql + " UNION ALL "
            End If
            ' Example: members A and B with one property name give SELECT COALESCE('idA', NULL) as
            ' itemtype, tA.name as name FROM tA UNION ALL SELECT COALESCE('idB', NULL) as
            ' itemtype, tB.name as name FROM tB, where tA and tB are the table names returned for
            ' each member's instance data.
            sql = sql + "SELECT " + propNames_select + " FROM " + InnDatabase.GetTableName(inst_tbl)
        Next

        ' Both a table and a view under the instance_data name are dropped first, so CREATE VIEW
        ' does not collide with either.
        Dim query As String = "CREATE VIEW " + InnDatabase.GetDBObjectOwnerPrefix() + InnDatabase.GetTableName(inst_data) + " AS " + sql
        InnDatabase.DropTable(inst_data)
        InnDatabase.DropView(inst_data)
        InnDatabase.ExecuteSQL(query)

    End Sub 'create_polyitem_view

    'Call create_polyitem_event for every event
    'Add each created items
    'If error occured -> error  generates in outDom.
    Private Sub create_polyitem_events(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        ' Each event gets a fresh eventDom, and outDom is overwritten by each event's result,
        ' including success results, until it holds a nonzero fault.
        Dim item_event As String
        ' All seven events are processed even if one fails. The first nonzero fault is kept in
        ' outDom.
        For Each item_event In New String() {"onBeforeDelete", "onBeforeLock", "onBeforeUnlock", "onBeforeVersion", "onBeforeUpdate", "onBeforeAdd", "onBeforeCopy"}
            Dim eventDom As XmlDocument = Me.CCO.XML.CreateXMLDocument()
            Me.create_polyitem_event(inDom, eventDom, item_event)
            If Not XML.HasNonZeroFault(outDom) Then
                XML.CopyXmlDocument(outDom, eventDom)
            End If
        Next
        If XML.HasNonZeroFault(outDom) Then
            Exit Sub
        End If

    End Sub 'create_polyitem_events

    'Adds polyitem_* Method item and adds
    '<Item type="Server Event">
    '   <source_id>id of thid itemtype item</source_id>
    '   <related_id type="Method">id of polyitem_* method</related_id>
    '   <server_event>Server Event AKA event_name</server_event>
    'If error occured -> error  generates in outDom.
    Private Sub create_polyitem_event(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, ByVal event_name As String)
        Dim reqItem As XmlElement         '/Item element of original request Item in inDom 
        Dim it_id As String
        Dim method_id As String

        reqItem = CCO.XML.GetNotNullRequestItem(inDom)
        it_id = reqItem.GetAttribute("id")

        Dim tQuery As XmlDocument = Me.CCO.XML.CreateXMLDocument
        ' The Method is looked up by polymorphic_item_ plus the event name, such as
        ' polymorphic_item_onBeforeDelete; any fault, including no matching Method, ends this
        ' event.
        tQuery.LoadXml("<Item type='Method' select='id'>" &
                    "<name>" & "polymorphic_item_" & event_name & "</name>" &
                    "</Item>")
        CCO.GetItem.GetItem(tQuery, outDom)
        If XML.HasAnyFault(outDom) Then
            Exit Sub
        End If

        ' Only the id of the first returned Method is used.
        method_id = CCO.XML.GetNotNullResponseItem(outDom).GetAttribute("id")

        ' The same query document serves as the existence check and, if nothing is found, as the
        ' item to add, so an existing Server Event is left as it is and reruns add no duplicates.
        tQuery.LoadXml("<Item type='Server Event' select='id'>" &
                  "<source_id>" & System.Security.SecurityElement.Escape(it_id) & "</source_id>" &
                  "<related_id>" & System.Security.SecurityElement.Escape(method_id) & "</related_id>" &
                  "<server_event>" & event_name & "</server_event>" &
                  "</Item>")
        CCO.GetItem.GetItem(tQuery, outDom)

        ' A nonzero fault is an error; a remaining zero fault means no matching Server Event,
        ' which triggers the add.
        If XML.HasNonZeroFault(outDom) Then
            Exit Sub
        End If
        If XML.HasAnyFault(outDom) Then
            CCO.Startup.debuglog("create_polyitem_events", tQuery)
            CCO.AddItem.AddItem(tQuery, outDom)
        End If
    End Sub 'create_polyitem_event
End Class
End Namespace
