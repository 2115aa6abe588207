' Adds one new item, described by an XML request, to the database table of its item type, and runs
' the server events, defaults, lifecycle, workflow and nested relationship adds that go with it.
' Every AddItem and AddItemEx overload passes its work to AddItem_Implementation. That method
' either hands relationship items to AddRelationshipEx, or builds a parameter row with
' GenerateRowInfoForInsert, inserts it, and calls the Before and After hooks for ItemType,
' RelationshipType, Property and Allowed Permission items. Failures are mostly written as a fault
' into outDom, or into a scratch errorDom that is then copied to outDom, followed by an early
' return; some failures throw instead. The NewIsRelationshipItemTypes table is shared by nested
' calls on one instance, so BeforeRelationshipTypeAdd and AfterItemTypeWithRelationshipsAdd do not
' both create a RelationshipType for the same ItemType.
Imports System.Globalization
Imports System.Xml
Imports Aras.I18N
Imports Aras.Utils
Imports Innovator.Server

Namespace Aras.Server.Core
  ''' <summary>
  ''' Reaches the cache, XML helpers, database, events, lifecycle and workflow through the base
  ''' class's CCO object. Because AddItemEx and AddItem call back into this same instance for
  ''' LockedItems and RelationshipType records, the registration table below lives for the whole
  ''' chain of nested adds made from one instance.
  ''' </summary>
  Public Class AddItem
    Inherits Aras.Server.Core.CCProxy
    ''' <summary>
    ''' Marker placed in propValue for created_on, modified_on and, for Workflow Process or Activity
    ''' items, pending_date. The date branch of GenerateRowInfoForInsert recognises it and stores
    ''' DateTime.UtcNow instead of parsing it as a local time.
    ''' </summary>
    Private Const Const_SetCurrentDateTime As String = "__now()"

    ''' <summary>
    ''' Used as a set of ItemType ids (the value is always True). RegisterNewIsRelationshipItemType
    ''' fills it, and AfterItemTypeWithRelationshipsAdd reads it to decide whether a
    ''' RelationshipType still has to be created.
    ''' </summary>
    Private NewIsRelationshipItemTypes As Hashtable

    ''' <summary>
    ''' The call context goes to the base class; each instance starts with an empty registration
    ''' table.
    ''' </summary>
    Friend Sub New(ByRef callContext As CallContext)
      MyBase.New(callContext)
      Me.NewIsRelationshipItemTypes = New Hashtable
    End Sub

    ''' <summary>
    ''' Entry point with no extra options: passes a Nothing info holder, which
    ''' AddItem_Implementation replaces with a default instance whose flags are all False and whose
    ''' strings are Nothing.
    ''' </summary>
    Public Sub AddItem(ByRef itemDom As XmlDocument, _
      ByRef responseDom As XmlDocument)

      Dim AdditionalItemInfo As AddItemImplementationAdditionalInfo = Nothing
      AddItem(itemDom, _
        AdditionalItemInfo, _
        responseDom)
    End Sub

    ''' <summary>
    ''' AdditionalItemInfo is ByRef all the way down, so a caller that passes Nothing gets back the
    ''' default instance created inside AddItem_Implementation.
    ''' </summary>
    Friend Sub AddItem(ByRef inDom As XmlDocument, _
    ByRef AdditionalItemInfo As AddItemImplementationAdditionalInfo, _
    ByRef outDom As XmlDocument)
      AddItem_Implementation(inDom, _
        AdditionalItemInfo, _
        outDom)
    End Sub

    ''' <summary>
    ''' Creates an info object only when a parent type name is given, so an empty name behaves
    ''' exactly like AddItem. When relatedItemDom is given, its root is grafted under related_id of
    ''' a relationship item that has no valid related_id attribute.
    ''' </summary>
    Friend Sub AddItemEx(ByRef inDom As XmlDocument, _
      ByRef outDom As XmlDocument, _
      ByVal parentTypeName As String, _
      Optional ByRef relatedItemDom As XmlDocument = Nothing)

      Dim additionalItemInfo As AddItemImplementationAdditionalInfo = Nothing
      If Not String.IsNullOrEmpty(parentTypeName) Then
        additionalItemInfo = New AddItemImplementationAdditionalInfo()
        additionalItemInfo.typeNameOfParentItem = parentTypeName
      End If
      AddItem_Implementation(inDom, _
        additionalItemInfo, _
        outDom, _
        relatedItemDom)
    End Sub

    ''' <summary>
    ''' Takes an info object built by the caller; the ByVal parameter means the caller's variable is
    ''' not replaced even if it was Nothing, but any fields changed on a passed object (for example
    ''' tableNameOfParentItem) stay visible to the caller.
    ''' </summary>
    Friend Sub AddItemEx(ByRef inDom As XmlDocument, _
        ByRef outDom As XmlDocument, _
        ByVal AddItemInfo As AddItemImplementationAdditionalInfo, _
        ByRef relatedItemDom As XmlDocument)

      AddItem_Implementation(inDom, _
        AddItemInfo, _
        outDom, _
        relatedItemDom)
    End Sub

    ''' <summary>
    ''' Main add routine: resolves the item type, lets onAdd take over, assigns or checks the id,
    ''' then either redirects relationships or inserts the row and runs every follow-up step in a
    ''' fixed order. Results and faults end up in outDom.
    ''' </summary>
    Private Sub AddItem_Implementation(ByRef inDom As XmlDocument, _
      ByRef AdditionalItemInfo As AddItemImplementationAdditionalInfo, _
      ByRef outDom As XmlDocument, _
      Optional ByRef relatedItemDom As XmlDocument = Nothing)

      ' Fetches the request Item element and its cached item type; every later branch depends on
      ' the type's flags and name.
      Dim item As XmlElement = Me.CCO.XML.GetNotNullRequestItem(inDom)
      'Получение информации о typе
      Dim itemType As ItemTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(item)
      ' Проверяем, нужно ли запустить серверное событие onAdd, при его выполнении пропускаем выполнение
      If Me.CCO.ApplyItem.ExecuteOnXxxServerEvent(inDom, itemType.Id, "onAdd", outDom) Then
        Return
      End If
      ' An empty id gets a new one written back onto the request element, so the insert, the
      ' nested relationships' source_id, and the later GetItem requests all use the same value. A
      ' supplied id is checked with Utilities.IsIdValid; its return value is not used here.
      Dim itemId As String = item.GetAttribute("id")
      If String.IsNullOrEmpty(itemId) Then
        itemId = Me.CCO.Utilities.NewID()
        item.SetAttribute("id", itemId)
      Else
        ' validates itemId
        Utilities.IsIdValid(itemId, True)
      End If

      ' Class-related properties are converted before the classification is validated, because
      ' ValidateClassification reads them from the same element.
      ClassStructure.ConvertForCompatibility(item, MyBase.CCO)

      ClassStructure.ConvertClassSpecificProperty(item, "class_path", MyBase.CCO)
      ClassStructure.ConvertClassSpecificProperty(item, "form_classification", MyBase.CCO)
      ClassStructure.ConvertClassSpecificProperty(item, "classification", MyBase.CCO)
      Dim itemTypeName As String
      itemTypeName = itemType.Name
      Dim error_message As String

      Dim newClassification As String
      ' The validated classification feeds both the add-permission check (HasCanAdd) and the
      ' choice of default lifecycle map. GenerateRowInfoForInsert repeats these same three calls
      ' on the same element.
      newClassification = itemType.ValidateClassification(MyBase.CCO, item)
      Dim item_relationship_props As PropertiesList

      Dim lc_map As LCMapInfo
      itemType.HasCanAdd(MyBase.CCO, item, newClassification, True)
      lc_map = itemType.GetDefaultLCMap(MyBase.CCO, newClassification)

      '----------Get additional information----------------------------
      Me.CCO.Utilities.SetDoGetItemAttribute(item)

      Dim executedOnAfterAdd As Boolean
      ' Only the exact string "1" in do_skipOnAfterAdd suppresses the onAfterAdd event later; a
      ' missing attribute leaves the event enabled.
      executedOnAfterAdd = String.Equals(item.GetAttribute("do_skipOnAfterAdd"), "1", StringComparison.Ordinal)

      Dim doGetItem As Boolean
      ' The created item is re-read unless doGetItem is exactly "0" or the type is
      ' DatabaseUpgrade, so a missing attribute means True.
      doGetItem = (Not (String.Equals(item.GetAttribute("doGetItem"), "0", StringComparison.Ordinal)) AndAlso _
           Not (String.Equals("DatabaseUpgrade", itemType.Name, StringComparison.Ordinal)))

      Dim ServerEvents As Boolean
      ' False only for serverEvents="0"; the flag is copied into the serverEvents attribute of the
      ' internal GetItem requests, so the re-reads follow the caller's choice.
      ServerEvents = (Not (String.Equals(item.GetAttribute("serverEvents"), "0", StringComparison.Ordinal)))

      Dim instanceDataTable As String
      instanceDataTable = itemType.Instance_data

      '''''''''Пустые параметры заполняем значениями по умолчанию''''''''''''''''
      If AdditionalItemInfo Is Nothing Then
        AdditionalItemInfo = New AddItemImplementationAdditionalInfo
      End If
      ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

      '''Перенаправление для обработки связей в отдельных реализациях AddRelationship------------
      If itemType.Is_relationship AndAlso Not AdditionalItemInfo.isCalledFromAddRelationshipEx Then
        Dim parent_type_name As String = AdditionalItemInfo.typeNameOfParentItem
        If String.IsNullOrEmpty(parent_type_name) Then
          Dim source_id_is_null As Boolean
          Dim relType As String
          source_id_is_null = Me.IsItemPropertyNull(item, "source_id")
          relType = Me.CCO.XML.GetRelId(item, "source_id")
          ' A RelationshipType's parent is the ItemType referenced by its source_id. When
          ' source_id is null, empty or not in the cache, parent_type_name stays empty.
          If String.Equals(itemType.Name, "RelationshipType", StringComparison.Ordinal) Then
            If Not String.IsNullOrEmpty(relType) AndAlso Not source_id_is_null Then
              Dim parentItemType As ItemTypeInfo
              parentItemType = Me.CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, relType)
              If Not parentItemType Is Nothing Then
                parent_type_name = parentItemType.Name
              End If
              parentItemType = Nothing
            End If
          Else
            Dim relTypeInfo As RelationshipTypeInfo
            ' Looks up the relationship type defined on this item type's id; the name of its
            ' parent item type becomes the parent type name.
            relTypeInfo = Me.CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipTypeId, itemType.Id, True)
            parent_type_name = relTypeInfo.Parent_itemtype_name
            relTypeInfo = Nothing
          End If
        End If
        ' This branch inserts nothing itself; everything after the Else belongs to non-redirected
        ' adds.
        Me.CCO.ItemMethods.AddRelationshipEx(inDom, outDom, True, parent_type_name)
      Else

        ''''''''''''Начало добавления итема''''''''''''''

        '''''''''Объявление локальных переменных''''''''''''''''''''''''''''''''''
        Dim DB As InnovatorDatabase
        Dim strSql As String
        Dim dataset As InnovatorDataSet
        ' One parameter collection is reused for several queries below; it is cleared before each
        ' later reuse so an old @id value is not carried into the next query.
        DB = InnDatabase
        strSql = Nothing
        Dim ProcessesMlPropName As InnovatorDBCommandParameterCollection
        ProcessesMlPropName = New InnovatorDBCommandParameterCollection
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim parent_item_id As String
        ' The source_id value is used later to clear caches for Server Event, relationship and
        ' Allowed Permission items.
        parent_item_id = Me.GetItemProperty(item, "source_id")

        ''''''''''''''''' Проверка аргументов'''''''''''''''''''''''''''''''''''''''''''''
        If String.IsNullOrEmpty(itemType.Default_permission_id) AndAlso Not itemType.IsRelationshipAndUseSrcAccess Then
          error_message = Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_noDefaultPermission", itemType.Name)
          XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, error_message)
          Return
        End If

        Dim rel_types_list As RelTypesList
        Dim strSql_union() As String
        Dim i As Integer
        Dim used_as_table_name As String
        'проверка, если айтем не релейшипен и зависимый
        If Not itemType.Is_relationship AndAlso itemType.Is_dependent AndAlso Not AdditionalItemInfo.safeAddDependent AndAlso _
          String.IsNullOrEmpty(AdditionalItemInfo.sourceItemId) Then
          'проверка наличия хоть одной связи

          rel_types_list = Me.CCO.Cache.GetUsedasRelTypesListFromCache(itemType.Id)

          If Not rel_types_list Is Nothing AndAlso rel_types_list.Count > 0 Then
            ProcessesMlPropName.Add("@id", InnovatorDataType.item_, itemId)
            Dim len As Integer
            ' New String(len) creates len+1 elements because VB array bounds are inclusive, so
            ' with 2 relationship types len is 1 and the array holds one SELECT per type.
            len = rel_types_list.Count - 1
            strSql_union = New String(len) {}
            Dim rel_type_instance_data As String

            'в SQL формируется команда, которая выполнится в этом же запросе
            'что то вроде
            'SELECT [ID] FROM TABLE_HOME WHERE [ID] = @id UNION ALL
            'SELECT [ID] FROM TABLE_Conference WHERE [ID] = @id
            'между отдельными SELECT применяем UNION ALL
            For i = 0 To len
              rel_type_instance_data = rel_types_list(i).Parent_instance_data
              used_as_table_name = InnDatabase.GetTableName(rel_type_instance_data)
              strSql_union(i) = "SELECT [ID] FROM " & used_as_table_name & " WHERE [ID] = @id"
            Next
            ' With two parent tables A and B the query becomes "SELECT [ID] FROM A WHERE [ID] =
            ' @id UNION ALL SELECT [ID] FROM B WHERE [ID] = @id"; any returned row allows the add.
            strSql = String.Join(" UNION ALL ", strSql_union)

          End If

          ' OrElse means no query runs when the type is used in no relationship types; the SQL
          ' then stays Nothing and the add is refused.
          If String.IsNullOrEmpty(strSql) OrElse DB.ExecuteSelectCommand(strSql, ProcessesMlPropName).Eof Then
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_cantCreateDependent", itemType.Name))
            Return
          End If

        End If

        ' Server Event cache entries for the parent and the named event are cleared before the
        ' insert, so cached event lists are rebuilt to include the new one.
        If String.Equals(itemType.Name, "Server Event", StringComparison.Ordinal) Then
          Me.CCO.Cache.ClearServerEventsCache(parent_item_id, Me.GetItemProperty(item, "server_event"))
        End If

        ' The related_id attribute is read before the related_id property is removed, so it can be
        ' put back for the onAfterAdd event.
        Dim relatedId As String = item.GetAttribute("related_id")

        ' For relationships, the parent's cache is cleared (except for RelationshipType items). A
        ' valid related_id attribute becomes the related_id property; otherwise relatedItemDom, if
        ' given, is imported as a nested Item under related_id.
        If itemType.Is_relationship Then
          If Not String.Equals(itemType.Name, "RelationshipType") Then
            Me.CCO.Cache.ClearCacheByID("ClearCacheofParent", parent_item_id)
          End If
          If Not String.IsNullOrEmpty(relatedId) AndAlso Utilities.IsIdValid(relatedId, True) Then
            Me.SetItemProperty(item, "related_id", relatedId)
          Else
            If Not relatedItemDom Is Nothing Then
              Dim relatedItem As XmlElement
              relatedItem = Me.CCO.XML.CreateItemProperty(item, "related_id")
              relatedItem.AppendChild(inDom.ImportNode(relatedItemDom.DocumentElement.CloneNode(True), True))
            End If
          End If
        End If

        ' Both branches run onBeforeAdd the same way; a False result ends the add with outDom as
        ' the event left it.
        If itemType.Is_relationship Then
          'serverEvent
          If Not Me.CCO.ApplyItem.ExecuteServerEvent(inDom, outDom, itemType.Id, "onBeforeAdd") Then
            Return
          End If
        Else
          If Not Me.CCO.ApplyItem.ExecuteServerEvent(inDom, outDom, itemType.Id, "onBeforeAdd") Then
            Return
          End If
        End If

        'write - call item-specific function - before add ----
        If itemType.Is_relationship Then 'item is relationship
          ' related_id is removed after onBeforeAdd has seen it, so the insert row is not built
          ' from the request's related_id value.
          Me.RemoveItemProperty(item, "related_id")
        End If
        ' Scratch document: type hooks write faults into it, and later steps overwrite it with
        ' LoadXml or ReplaceChild to build requests for nested calls. Each reuse replaces earlier
        ' content, so every fault check on it has to come right after the step that fills it.
        Dim errorDom As XmlDocument = CreateXMLDocument()

        ' Type-specific preparation before the row is built. Only the RelationshipType and
        ' Property hooks write faults into errorDom; the other hooks change the request element in
        ' place.
        If String.Equals(itemType.Name, "ItemType") Then
          Me.BeforeItemTypeAdd(item)
        ElseIf String.Equals(itemType.Name, "RelationshipType") Then
          BeforeRelationshipTypeAdd(item, errorDom)
        ElseIf String.Equals(itemType.Name, "Property") Then
          BeforePropertyAdd(item, errorDom)
        ElseIf String.Equals(itemType.Name, "Allowed Permission") Then
          Me.BeforeAllowedPermissionAdd(item)
        ElseIf String.Equals(itemType.Name, "Access") Then
          Utilities.setCanDiscoverPeopertyForAccessIfNeed(item)
        ElseIf String.Equals(itemType.Name, "ItemType Life Cycle") Then
          CCO.Utilities.beforeItemTypeLifeCycleSave(item)
        End If


        If XML.HasAnyFault(errorDom) Then
          XML.CopyXmlDocument(outDom, errorDom)
          Return
        End If


        ' The property list is taken after the hooks, because they may have changed the request
        ' that ClearPropsWithWrongClassPath and the row builder read.
        item_relationship_props = itemType.GetProperties(MyBase.CCO)

        Dim itemClassification As String = _
            MyBase.CCO.XML.GetItemProperty(item, "classification")
        ClassStructure.ClearPropsWithWrongClassPath(MyBase.CCO.XML, item, itemClassification, item_relationship_props, itemType.ClassStructure)
        'write - generate the new row to put in -----
        Dim rowInfo As InnovatorDBCommandParameterCollection
        ' GenerateRowInfoForInsert returns Nothing after writing a fault into outDom. Bad date or
        ' number formats throw instead and do not reach this check.
        rowInfo = Me.GenerateRowInfoForInsert(itemType, item, itemId, AdditionalItemInfo, inDom, outDom, relatedItemDom)
        If rowInfo Is Nothing Then
          Return
        End If
        ' Only a primary-key violation becomes a fault here, using the looked-up message with the
        ' database text as detail; any other insert exception propagates. The normalizer receives
        ' the id, type and item for those exceptions.
        Try
          Dim normalizer As New ExceptionNormalizer(itemId, itemType, Me.CCO, item)
          DB.InsertOneRowParametrized(instanceDataTable, rowInfo, normalizer)
        Catch e As DBPrimaryKeyConstraintViolationException
          error_message = MyBase.CCO.ErrorLookup.Lookup("AddItem_Implementation_primaryKeyViolation", itemType.Name)
          XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, error_message, e.Message)
          Return
        End Try
        ' keyed_name was stored as the id; it is updated only after the row exists.
        Me.CCO.Utilities.UpdateKeyedNameIfNeed(itemType, New String() {itemId}, errorDom)

        'write - call item-specific function - after add
        Dim itemTypeTableName As String = Nothing
        ' After-insert hooks. The ItemType hook fills itemTypeTableName ByRef, and that name is
        ' passed to the nested relationship adds below so Property items can add columns to the
        ' new table. Property items of data type federated or foreign get no column.
        If String.Equals(itemType.Name, "ItemType") Then
          Me.AfterItemTypeAdd(item, errorDom, itemTypeTableName)
        ElseIf String.Equals(itemType.Name, "RelationshipType") Then
          Me.AfterRelationshipTypeAdd(itemId, errorDom)
        ElseIf String.Equals(itemType.Name, "Property") Then
          Dim propertyDataType As String = Me.GetItemProperty(item, "data_type")
          If (Not String.Equals(propertyDataType, "federated")) AndAlso (Not String.Equals(propertyDataType, "foreign")) Then
            AfterPropertyAdd(item, AdditionalItemInfo.tableNameOfParentItem)
          End If
        End If

        If XML.HasAnyFault(errorDom) Then
          XML.CopyXmlDocument(outDom, errorDom)
          Return
        End If

        ' Registers each relationship type of this item type with the transaction, together with
        ' the new id, for whatever check it performs when needed.
        rel_types_list = Me.CCO.Cache.GetRelTypesListFromCache(itemType.Id, True)
        For i = 0 To rel_types_list.Count - 1
          Me.CCO.Transaction.TransactionAddRelToCheckIfNeed(rel_types_list(i), itemId)
        Next
        Dim relsToAdd As XmlNode = item.SelectSingleNode("Relationships")
        If Not relsToAdd Is Nothing Then
          ' Only nested Items whose action is add, create or merge are processed. For create and
          ' merge, an item whose id already has a row in its type's table is skipped, so re-sent
          ' relationships are not inserted twice.
          Dim relationshipNodes As XmlNodeList = relsToAdd.SelectNodes("./*[@action='add' or @action='create' or @action='merge']")
          For i = 0 To relationshipNodes.Count - 1
            Dim relationshipNode As XmlNode = relationshipNodes(i) 'item node
            Dim relationshipAction As String = XML.GetAttribute(relationshipNode, "action")
            If String.Equals(relationshipAction, "create") OrElse String.Equals(relationshipAction, "merge") Then
              Dim relItemType As ItemTypeInfo
              relItemType = Me.CCO.Cache.GetItemTypeFromCache(CType(relationshipNode, XmlElement))
              strSql = String.Concat("SELECT id ", vbNewLine, _
                "FROM   ", InnDatabase.GetTableName(relItemType), vbNewLine, _
                "WHERE  id = @id ")
              ProcessesMlPropName.Clear()
              ProcessesMlPropName.Add("@id", InnovatorDataType.item_, XML.GetAttribute(relationshipNode, "id"))
              dataset = DB.ExecuteSelectCommand(strSql, ProcessesMlPropName)
              If Not dataset.Eof Then
                Continue For
              End If
            End If
            ' Each nested relationship gets the new item's id as source_id and is loaded into
            ' errorDom as its own request; the loop stops at the first non-zero fault in outDom.
            Me.CCO.XML.SetItemProperty(relationshipNode, "source_id", itemId)
            errorDom.LoadXml(relationshipNode.OuterXml)
            Me.CCO.ItemMethods.AddRelationshipEx(errorDom, outDom, False, itemType.Name, itemTypeTableName)
            If XML.HasNonZeroFault(outDom) Then
              Return
            End If
          Next
        End If

        ' These hooks run only after the nested relationships, so for example the new ItemType's
        ' source_id and related_id Property items are already stored when the RelationshipType is
        ' built from them.
        If String.Equals(itemType.Name, "ItemType") Then
          Me.AfterItemTypeWithRelationshipsAdd(item, errorDom, itemTypeTableName)
        ElseIf String.Equals(itemType.Name, "RelationshipType") Then
          Me.AfterRelationshipTypeWithRelationshipsAdd(item, errorDom)
        End If

        If XML.HasAnyFault(errorDom) Then
          XML.CopyXmlDocument(outDom, errorDom)
          Return
        End If

        ' onAfterAdd is skipped when the caller's flag or the request attribute asks for it.
        ' Otherwise the event works on the item as re-read from the database, with the original
        ' related_id put back for the event and removed again afterwards.
        If Not AdditionalItemInfo.skipOnAfterAdd AndAlso Not executedOnAfterAdd Then
          Dim onAfterAddEvent As EventsList = Me.CCO.Cache.GetEventFromCache(itemType.Id, "onAfterAdd")
          If onAfterAddEvent.Count > 0 Then
            errorDom.LoadXml("<Item type='" & itemType.Name & "' serverEvents='" & CStr(IIf(ServerEvents, "1", "0")) & "'><id>" & itemId & "</id></Item>")
            Me.CCO.GetItem.GetItem(errorDom, outDom)
            If XML.HasAnyFault(outDom) Then
              ' A fault with a zero code from GetItem is turned into a general server fault, so
              ' the caller cannot mistake it for success.
              If XML.HasZeroFault(outDom) Then
                XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault)
              End If
              Return
            End If
            item = Me.CCO.XML.GetNotNullResponseItem(outDom)
            If Not String.IsNullOrEmpty(relatedId) Then
              Me.SetItemProperty(item, "related_id", relatedId)
            End If
            If Not Me.CCO.ApplyItem.ExecuteServerEvent(outDom, errorDom, itemType.Id, "onAfterAdd") Then
              ' On event failure, the event's error document replaces outDom's root element.
              outDom.ReplaceChild(outDom.ImportNode(errorDom.DocumentElement, True), outDom.DocumentElement)
              Return
            End If
            If itemType.Is_relationship Then 'item is relationship
              Me.RemoveItemProperty(item, "related_id")
            End If
          End If
        End If

        ' When the type has a default lifecycle map, the new item is moved into its start state;
        ' LeaveNewVersionValueAsIs keeps the new_version value already set by the row builder.
        If Not lc_map Is Nothing Then
          Dim sstSpecialParams As New SetItemStateInstructions
          sstSpecialParams.LeaveNewVersionValueAsIs = True
          Me.CCO.LifeCycle.SetItemState(itemType, New String() {itemId}, Nothing, lc_map.StartStateID, sstSpecialParams, errorDom)
          If XML.HasAnyFault(errorDom) Then
            XML.CopyXmlDocument(outDom, errorDom)
            Return
          End If
        End If

        ' With a default workflow, a process is created; a non-zero fault throws. The item is then
        ' re-read, linked to the process through a Workflow relationship and applied, and the
        ' process is started only when wf_is_default is "1".
        Dim default_workflow As String = Me.CCO.Cache.GetDefaultWorkflowFromCache(itemType.Id)
        If Not String.IsNullOrEmpty(default_workflow) Then
          Dim errorDom1 As XmlDocument = CreateXMLDocument()
          Me.CCO.Workflow.InstantiateWorkflow(errorDom, default_workflow, itemTypeName, itemId, errorDom1)
          If XML.HasNonZeroFault(errorDom1) Then
            Throw New InnovatorServerException(errorDom1)
          Else
            Dim processNode As XmlElement, is_default_value, process_id As String
            processNode = Me.CCO.XML.GetNotNullResponseItem(errorDom1)
            is_default_value = processNode.GetAttribute("wf_is_default")
            process_id = processNode.GetAttribute("id")
            Dim errorDom2 As XmlDocument = CreateXMLDocument()
            errorDom2.LoadXml("<Item type='" & itemType.Name & "' id='" & itemId & "'  serverEvents='" & CStr(IIf(ServerEvents, "1", "0")) & "'/>")
            Me.CCO.GetItem.GetItem(errorDom2, outDom)
            If XML.HasAnyFault(outDom) Then
              If XML.HasZeroFault(outDom) Then
                XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault)
              End If
              Return
            End If
            errorDom2 = Nothing
            item = Me.CCO.XML.GetNotNullResponseItem(outDom)
            Me.CreateNewRelationship("Workflow", item, process_id, outDom)
            If XML.HasNonZeroFault(outDom) Then
              Return
            End If
            ' source_type on the Workflow relationship is set to this item type's id before the
            ' item is applied.
            Dim detachedWorkflow As XmlElement = CType(item.SelectSingleNode("Relationships/Item[@type='Workflow']"), XmlElement)
            If Not detachedWorkflow Is Nothing Then
              Me.SetItemProperty(detachedWorkflow, "source_type", itemType.Id)
            End If
            errorDom.ReplaceChild(errorDom.ImportNode(item, True), errorDom.DocumentElement)
            Me.ApplyItem(errorDom, outDom)

            If XML.HasNonZeroFault(outDom) Then
              Return
            End If
            If String.Equals(is_default_value, "1") Then
              errorDom1.LoadXml("<Item type='Workflow Process' id='" & process_id & "' />")
              Me.CCO.Workflow.startWorkflow(errorDom1, outDom)
            End If
            If XML.HasNonZeroFault(outDom) Then
              Return
            End If
            errorDom1 = Nothing
          End If
        End If

        '----------------------------------------------------------
        'read - get the created item
        If doGetItem Then
          errorDom.LoadXml("<Item type='" & itemType.Name & "' id='" & itemId & "'  serverEvents='" & CStr(IIf(ServerEvents, "1", "0")) & "'/>")
          Me.CCO.GetItem.GetItem(errorDom, outDom)
          If XML.HasAnyFault(outDom) Then
            If XML.HasZeroFault(outDom) Then
              XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault)
            End If
            Return
          End If
        Else
          ' return only some of the information
          Dim bordersElement As XmlElement
          Dim nodeItem As XmlElement

          bordersElement = MakeBorders(outDom)
          nodeItem = outDom.CreateElement("Item")
          nodeItem.SetAttribute("type", itemType.Name)
          nodeItem.SetAttribute("id", itemId)
          bordersElement.AppendChild(nodeItem)

          nodeItem = Nothing
          bordersElement = Nothing
        End If
        ' For unlock-on-logout types, the stored locked_by_id is compared with the current user,
        ' and a LockedItems record linking the item and the user is added only when they match. A
        ' missing row throws ItemNotFound, and a fault from the nested add throws too.
        If itemType.Unlock_on_logout Then
          Dim lockedBy_id As String
          strSql = String.Concat("SELECT locked_by_id ", vbNewLine, _
            "FROM   ", InnDatabase.GetTableName(instanceDataTable), vbNewLine, _
            "WHERE  id = @id ")
          ProcessesMlPropName.Clear()
          ProcessesMlPropName.Add("@id", InnovatorDataType.item_, itemId)
          dataset = DB.ExecuteSelectCommand(strSql, ProcessesMlPropName)
          If dataset.Eof Then
            Throw ItemNotFoundException.Create(Me.CCO.ErrorLookup, New FailedItemDetails(itemType.Name, CriteriaType.Id, itemId))
          End If
          lockedBy_id = CStr(dataset("locked_by_id", Nothing))
          If String.Equals(Me.CCO.Variables.GetUserID(), lockedBy_id, StringComparison.Ordinal) Then
            Dim childErrorDom As XmlDocument = CreateXMLDocument()
            errorDom.LoadXml("<Item type='LockedItems' action='add' doGetItem='0'><source_id>" & itemId & _
                 "</source_id><source_type>" & itemType.Id & _
                 "</source_type><related_id>" & GetUserID() & "</related_id></Item>")
            Me.AddItemEx(errorDom, childErrorDom, itemType.Name)
            If XML.HasAnyFault(childErrorDom) Then
              Throw New InnovatorServerException(childErrorDom)
            End If
            childErrorDom = Nothing
          End If
        End If
        errorDom = Nothing

        ' A new Allowed Permission changes its parent ItemType, so the cached ItemType is cleared.
        If String.Equals(itemType.Name, "Allowed Permission") Then
          Me.CCO.Cache.ClearCachedItem("ItemType", parent_item_id)
        End If

        ' Both history calls come last, after the item and all its follow-up records exist.
        Me.CCO.history.BeforeAction(HistorableActions.Add, itemType, itemId)
        Me.CCO.history.AfterAction(HistorableActions.Add, itemType, itemId)

      End If
    End Sub

    ''' <summary>
    ''' Returns the property's own default when it is non-empty. Otherwise list properties get ""
    ''' and sequence properties get "Server Assigned", and any other type gets Nothing, which means
    ''' no default.
    ''' </summary>
    Private Function GetDefaultValueForProperty(ByVal propInfo As PropertyInfo) As String
      Dim result As String = Nothing
      'надо вставить значение по умолчанию если его можно подставить
      If Not String.IsNullOrEmpty(propInfo.Default_value) Then
        result = propInfo.Default_value
      Else
        Select Case propInfo.Data_type
          Case InnovatorDataType.list_
            result = ""
          Case InnovatorDataType.sequence_
            result = "Server Assigned"
        End Select
      End If
      Return result
    End Function

    ''' <summary>
    ''' Builds one command parameter named "@" plus the property name for each stored property,
    ''' converting values to their data types and filling system-managed fields. It returns Nothing
    ''' after writing a fault into outDom for a missing permission, a missing behavior, a damaged
    ''' data source, a revision error or a sequence error. Malformed or overflowing dates and
    ''' numbers throw PropertyValueFormatException or PropertyValueOverflowException.
    ''' </summary>
    Private Function GenerateRowInfoForInsert(ByVal ct As ItemTypeInfo, ByVal item As XmlElement, ByVal itemId As String, _
      ByRef AdditionalItemInfo As AddItemImplementationAdditionalInfo, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, _
      Optional ByRef relatedItemDom As XmlDocument = Nothing) As InnovatorDBCommandParameterCollection
      Dim decimalValue As Decimal
      Dim doubleValue As Double
      Dim intValue As Integer
      Dim props As PropertiesList
      props = ct.GetProperties(Me.CCO)
      Dim ErrorDom As XmlDocument
      ErrorDom = CreateXMLDocument()
      Dim DB As InnovatorDatabase = Me.CCO.DB.InnDatabase
      Dim datasetParams As InnovatorDBCommandParameterCollection
      datasetParams = New InnovatorDBCommandParameterCollection

      Dim rowParams As InnovatorDBCommandParameterCollection
      rowParams = New InnovatorDBCommandParameterCollection
      Dim newClassification As String
      ' Repeats the classification, permission and lifecycle-map steps of AddItem_Implementation
      ' on the same element; the lifecycle map is needed here for the permission fallback and
      ' new_version.
      newClassification = ct.ValidateClassification(Me.CCO, item)
      ct.HasCanAdd(Me.CCO, item, newClassification, True)
      Dim DefaultLCMapInfo As LCMapInfo = ct.GetDefaultLCMap(Me.CCO, newClassification)
      Dim itemClassification As String = _
          Me.CCO.XML.GetItemProperty(item, "classification")
      ClassStructure.ClearPropsWithWrongClassPath(Me.CCO.XML, item, itemClassification, props, ct.ClassStructure)

      Dim typeNameOfParentItem As String
      typeNameOfParentItem = ""
      ' A Nothing info is replaced locally; only a non-empty parent type name is copied, so
      ' typeNameOfParentItem is "" otherwise.
      If AdditionalItemInfo Is Nothing Then
        AdditionalItemInfo = New AddItemImplementationAdditionalInfo
      ElseIf Not String.IsNullOrEmpty(AdditionalItemInfo.typeNameOfParentItem) Then
        typeNameOfParentItem = AdditionalItemInfo.typeNameOfParentItem
      End If

      Dim parent_item_id As String
      parent_item_id = Me.GetItemProperty(item, "source_id")

      Dim UsedAsRelTypeInfo As ItemTypeInfo = Nothing

      Dim propIndex As Integer, propInfo As PropertyInfo

      ' First pass: for every multilingual string property, moves translated values in the request
      ' to the translation of the language the item is created in, before any value is read.
      For propIndex = 0 To props.Count - 1
        propInfo = props(propIndex)
        If propInfo.Data_type = InnovatorDataType.ml_string_ Then
          ''When adding new items replace all translated properties values in item by a translation of language
          ''in which new item created.
          I18NHelper.MoveMLPropNdToRequiredTranslationPropNd(item, propInfo.Name, props)
        End If
      Next

      Dim propName, propPath As String, propValue As String, propDataType As InnovatorDataType, propInfoIndex As Integer
      Dim propInfoValueIsNull As Boolean
      Dim propNd As XmlNode
      Dim propParamName As String
      For propInfoIndex = 0 To props.Count - 1
        propInfo = props(propInfoIndex)
        propDataType = propInfo.Data_type
        propName = propInfo.Name
        propPath = propInfo.Xpath
        '' Skip these data_types for processing
        Select Case propDataType
          Case InnovatorDataType.foreign_, _
               InnovatorDataType.federated_, InnovatorDataType.ml_string_
            Continue For
        End Select

        propValue = Nothing
        propInfoValueIsNull = False
        ' GetNodeIfExists reports an explicit null through propInfoValueIsNull; such a property
        ' gets neither a request value nor a default. Item properties are read with GetRelId, so a
        ' nested Item gives its id; a missing value falls back to GetDefaultValueForProperty.
        propNd = Me.CCO.XML.GetNodeIfExists(item, propPath, propInfoValueIsNull)
        Dim isDateProperty, isIntProperty, isFloatProperty, isDecimalProperty As Boolean
        Dim dateValue As DateTime
        isDateProperty = False
        isIntProperty = False
        isFloatProperty = False
        isDecimalProperty = False
        dateValue = Nothing
        If Not propInfoValueIsNull Then
          If Not propNd Is Nothing Then
            If propDataType = InnovatorDataType.item_ Then
              propValue = Me.CCO.XML.GetRelId(item, propName)
            Else
              propValue = Me.GetItemProperty(item, propPath)
            End If
          End If
          If propValue Is Nothing Then
            propValue = GetDefaultValueForProperty(propInfo)
          End If
        End If
        ' A relationship cannot be stored without a behavior: when the request gives none, the
        ' relationship type looked up by this type's name must define one, or the add fails.
        If propDataType = InnovatorDataType.list_ AndAlso String.Equals(propName, "behavior") AndAlso _
          ct.Is_relationship AndAlso String.IsNullOrEmpty(propValue) Then
          Dim UsedAsRelTypeInfo_behavior As RelationshipTypeInfo
          UsedAsRelTypeInfo_behavior = Me.CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipDefId, ct.Name, True)
          If String.IsNullOrEmpty(UsedAsRelTypeInfo_behavior.Behavior) Then
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_BehaviorRequiredForRelType", ct.Name))
            Return Nothing
          End If
        End If

        ' System fields override request values. id, config_id and keyed_name all get the new id.
        If String.Equals("id", propName) OrElse String.Equals(propName, "config_id") _
          OrElse String.Equals(propName, "keyed_name") Then
          propValue = itemId
        ElseIf String.Equals("permission_id", propName) Then
          ' permission_id fallback order: request value, then the type's default permission, then
          ' the permission of the default lifecycle's start state. If all are empty, the add
          ' fails.
          If String.IsNullOrEmpty(propValue) Then
            propValue = ct.Default_permission_id
            If String.IsNullOrEmpty(propValue) Then
              If Not DefaultLCMapInfo Is Nothing AndAlso Not String.IsNullOrEmpty(DefaultLCMapInfo.StartStateID) Then
                Dim startState_LCS As LCSInfo
                startState_LCS = Me.CCO.Cache.GetLCSFromCache_New(DefaultLCMapInfo.StartStateID)
                If Not startState_LCS Is Nothing AndAlso Not String.IsNullOrEmpty(startState_LCS.State_permission_id) Then
                  propValue = startState_LCS.State_permission_id
                End If
              End If
            End If
            If String.IsNullOrEmpty(propValue) Then
              XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_noDefaultPermission", ct.Name))
              Return Nothing
            End If
          End If
        ElseIf String.Equals(propName, "created_on") OrElse String.Equals(propName, "modified_on") Then
          propValue = Const_SetCurrentDateTime
        ElseIf String.Equals(propName, "locked_by_id") AndAlso (Not propValue Is Nothing) AndAlso Not String.IsNullOrEmpty(propValue.Trim()) Then
          propValue = Me.CCO.Variables.GetUserID()
        ElseIf String.Equals(propName, "modified_by_id") OrElse String.Equals(propName, "created_by_id") Then
          propValue = Me.CCO.Variables.GetUserID()
        ElseIf String.Equals(propName, "pending_date") Then
          If String.Equals(ct.Name, "Workflow Process") OrElse String.Equals(ct.Name, "Activity") Then
            propValue = Const_SetCurrentDateTime
          End If
        ElseIf String.Equals(propName, "current_state") OrElse String.Equals(propName, "state") Then
          ' State fields start as NULL, because any lifecycle state is set after the insert.
          propValue = Nothing
          propInfoValueIsNull = True
        ElseIf String.Equals(propName, "generation") Then
          propValue = "1"
        ElseIf String.Equals(propName, "sort_order") Then
          If String.IsNullOrEmpty(propValue) Then
            ' Example: a relationship without sort_order is stored with 128, while an explicit
            ' value such as 5 is kept.
            propValue = "128"
          End If
        ElseIf String.Equals(propName, "major_rev") Then
          ' The revision is checked and possibly replaced by ValidateRevision; a fault it reports
          ' is copied to outDom and stops the add.
          propValue = Me.CCO.Utilities.ValidateRevision(ct, propValue, ErrorDom)
          If XML.HasAnyFault(ErrorDom) Then
            XML.CopyXmlDocument(outDom, ErrorDom)
            Return Nothing
          End If
        ElseIf String.Equals(propName, "is_current") Then
          propValue = "1"
        End If
        ' Empty values of these types become NULL and jump past conversion, so an empty integer is
        ' stored as NULL instead of failing in Convert.ToInt32.
        If String.IsNullOrEmpty(propValue) AndAlso ((propDataType = InnovatorDataType.color_list_) OrElse _
                                            (propDataType = InnovatorDataType.date_) OrElse _
                                            (propDataType = InnovatorDataType.decimal_) OrElse _
                                            (propDataType = InnovatorDataType.filter_list_) OrElse _
                                            (propDataType = InnovatorDataType.float_) OrElse _
                                            (propDataType = InnovatorDataType.image_) OrElse _
                                            (propDataType = InnovatorDataType.integer_) OrElse _
                                            (propDataType = InnovatorDataType.item_) OrElse _
                                            (propDataType = InnovatorDataType.md5_)) _
                                            Then
          propValue = Nothing
          propInfoValueIsNull = True
          GoTo FinishStartProcessingProps
        End If
        ' new_version is worked out by the item type from the request and lifecycle map. Other
        ' booleans are normalised: empty gives "0", "0" stays, and any other text, such as "true",
        ' gives "1".
        If propDataType = InnovatorDataType.boolean_ Then
          If String.Equals("new_version", propName) Then
            propValue = CStr(ct.GetNewVersionValueForNewItem(item, DefaultLCMapInfo, Me.CCO.XML))
          Else
            If String.IsNullOrEmpty(propValue) Then
              propValue = "0"
            ElseIf propValue <> "0" Then
              propValue = "1"
            End If
          End If
        ElseIf propDataType = InnovatorDataType.date_ Then
          isDateProperty = True
          ' The marker gives the current UTC time; any other text is parsed as local time in the
          ' session's time zone, and a FormatException becomes a PropertyValueFormatException
          ' carrying the property and value.
          If propValue = Const_SetCurrentDateTime Then
            dateValue = DateTime.UtcNow
          Else
            Try
              dateValue = Aras.I18NUtils.DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(), propValue)
            Catch ex As FormatException
              Dim formatEx As InnovatorServerException
              formatEx = ServerExceptionFactory.Create( _
                 Me.CCO.ErrorLookup, _
                 GetType(PropertyValueFormatException), _
                 ct.Name, itemId, Me.CCO.Cache.GetPropertyInfoFromCache(ct.Id, propName), _
                 propValue, item, ex, Me.CCO.XML)
              Throw formatEx
            End Try
          End If
        ElseIf propDataType = InnovatorDataType.decimal_ Then
          isDecimalProperty = True
          Try
            ' Parsed with the invariant culture, so "12.5" is read the same way whatever the
            ' session culture is. A value too large for Decimal becomes an overflow error.
            decimalValue = Convert.ToDecimal(propValue, System.Globalization.NumberFormatInfo.InvariantInfo)
          Catch ex As FormatException
            Dim formatEx As InnovatorServerException
            formatEx = ServerExceptionFactory.Create( _
               Me.CCO.ErrorLookup, _
               GetType(PropertyValueFormatException), _
               ct.Name, itemId, Me.CCO.Cache.GetPropertyInfoFromCache(ct.Id, propName), _
               propValue, item, ex, Me.CCO.XML)
            Throw formatEx
          Catch ex As OverflowException
            Dim overflowEx As InnovatorServerException
            overflowEx = ServerExceptionFactory.Create( _
              Me.CCO.ErrorLookup, _
              GetType(PropertyValueOverflowException), _
              ct.Name, itemId, Me.CCO.Cache.GetPropertyInfoFromCache(ct.Id, propName), _
              propValue, item, ex, Me.CCO.XML)
            Throw overflowEx
          End Try
        ElseIf propDataType = InnovatorDataType.float_ Then
          Dim typedValue As Double
          isFloatProperty = True
          Try
            typedValue = Convert.ToDouble(propValue, System.Globalization.NumberFormatInfo.InvariantInfo)
          Catch ex As FormatException
            Dim formatEx As InnovatorServerException
            formatEx = ServerExceptionFactory.Create( _
              Me.CCO.ErrorLookup, _
              GetType(PropertyValueFormatException), _
              ct.Name, itemId, Me.CCO.Cache.GetPropertyInfoFromCache(ct.Id, propName), _
              propValue, item, ex, Me.CCO.XML)
            Throw formatEx
          Catch ex As OverflowException
            Dim overflowEx As InnovatorServerException
            overflowEx = ServerExceptionFactory.Create( _
              Me.CCO.ErrorLookup, _
              GetType(PropertyValueOverflowException), _
              ct.Name, itemId, Me.CCO.Cache.GetPropertyInfoFromCache(ct.Id, propName), _
              propValue, item, ex, Me.CCO.XML)
            Throw overflowEx
          End Try
          doubleValue = typedValue
        ElseIf propDataType = InnovatorDataType.integer_ Then
          isIntProperty = True
          Try
            ' Example: "42" is stored as 42, while "3000000000" exceeds Int32 and raises the
            ' overflow error.
            intValue = Convert.ToInt32(propValue, System.Globalization.NumberFormatInfo.InvariantInfo)
          Catch ex As FormatException
            Dim formatEx As InnovatorServerException
            formatEx = ServerExceptionFactory.Create( _
               Me.CCO.ErrorLookup, _
               GetType(PropertyValueFormatException), _
               ct.Name, itemId, Me.CCO.Cache.GetPropertyInfoFromCache(ct.Id, propName), _
               propValue, item, ex, Me.CCO.XML)
            Throw formatEx
          Catch ex As OverflowException
            Dim overflowEx As InnovatorServerException
            overflowEx = ServerExceptionFactory.Create( _
               Me.CCO.ErrorLookup, _
               GetType(PropertyValueOverflowException), _
               ct.Name, itemId, Me.CCO.Cache.GetPropertyInfoFromCache(ct.Id, propName), _
               propValue, item, ex, Me.CCO.XML)
            Throw overflowEx
          End Try
        ElseIf propDataType = InnovatorDataType.item_ Then
          ' Only valid ids on non-system properties are checked; the referenced item type must
          ' have both a name and a table, or the add fails with a damaged-data-source fault.
          If Utilities.IsIdValid(propValue, True) AndAlso Not propInfo.Is_System Then
            Dim dataSourceIt As ItemTypeInfo
            dataSourceIt = Me.CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, propInfo.Data_source)
            If String.IsNullOrEmpty(dataSourceIt.Name) OrElse String.IsNullOrEmpty(dataSourceIt.Instance_data) Then
              XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_DamagedDataSource", propName, ct.Name))
              Return Nothing
            End If
            Dim propDataSourceId As String
            Dim propItemBehaviour As String
            propDataSourceId = propInfo.Data_source
            propItemBehaviour = propInfo.Item_behavior
            ' For float references to a versionable type, a non-current version is replaced by the
            ' current version with the same config_id; if no current row is found, the given id is
            ' kept.
            If String.Equals(propItemBehaviour, "float") Then
              'проверка типа ссылки
              Dim info As ItemTypeInfo
              Dim strSql As String
              Dim dataset As InnovatorDataSet
              info = Me.CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, propDataSourceId)
              'ссылка версионируемая из таблицы итемов
              If Not info Is Nothing AndAlso info.Is_versionable Then
                Dim sourceItemTypeInstanceDataName As String
                sourceItemTypeInstanceDataName = DB.GetTableName(info)
                strSql = "SELECT is_current, " & vbNewLine & _
                  "       config_id " & vbNewLine & _
                  "FROM   " & sourceItemTypeInstanceDataName & vbNewLine & _
                  "WHERE  id = @id "
                datasetParams.Clear()
                datasetParams.Add("@id", InnovatorDataType.item_, propValue)
                dataset = DB.ExecuteSelectCommand(strSql, datasetParams)
                If Not dataset.Eof Then
                  If Not CBool(dataset("is_current", False)) Then
                    strSql = "SELECT id " & vbNewLine & _
                      "FROM   " & sourceItemTypeInstanceDataName & vbNewLine & _
                      "WHERE  is_current = @is_current " & vbNewLine & _
                      "       AND config_id = @id "
                    datasetParams.Clear()
                    ' Column 1 of the first query is config_id, which identifies the version
                    ' family of the referenced item.
                    datasetParams.Add("@id", InnovatorDataType.item_, dataset(1).ToString)
                    datasetParams.Add("@is_current", InnovatorDataType.boolean_, "1")
                    dataset = DB.ExecuteSelectCommand(strSql, datasetParams)
                    If Not dataset.Eof Then
                      propValue = CStr(dataset(0, Nothing))
                    End If 'if a record could not be found, keep the ID (float references to the last version)
                  End If
                End If

              End If
            End If
          End If
          ' Adding a Property changes its parent ItemType, so that ItemType's cached properties
          ' and cached entry are cleared.
          If String.Equals(ct.Name, "Property") AndAlso String.Equals(propName, "source_id") Then
            Me.CCO.Cache.ClearPropertiesInCache(propValue)
            Me.CCO.Cache.ClearServerCache("ItemType", propValue)
          End If


        ElseIf propDataType = InnovatorDataType.list_ Then
          'Analysing list
          Dim isBehavior As Boolean = String.Equals(propName, "behavior")
          ' A relationship's behavior comes from its relationship type, not from the request. When
          ' that behavior is missing, fixed or float and the related type is versionable, the
          ' item_behavior of the parent item's current lifecycle state is used instead, if that
          ' state defines a non-empty one.
          If ct.Is_relationship AndAlso isBehavior AndAlso Not String.Equals(ct.Name, "RelationshipType") Then
            Dim relTypeInfo As RelationshipTypeInfo
            relTypeInfo = Me.CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipTypeId, ct.Id, True)
            If Not String.IsNullOrEmpty(relTypeInfo.Behavior) Then
              propValue = relTypeInfo.Behavior
            Else
              propValue = Nothing
            End If
            If propValue Is Nothing OrElse (String.Equals(propValue, "fixed") OrElse String.Equals(propValue, "float")) Then
              Dim itemTypeId As String
              itemTypeId = relTypeInfo.Related_id
              If Not String.IsNullOrEmpty(itemTypeId) Then
                Dim relatedItemType As ItemTypeInfo
                relatedItemType = Me.CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeId)
                If relatedItemType.Is_versionable Then 'relationshiptype's related type is versionable
                  ' The parent's item type is looked up by typeNameOfParentItem only once per call
                  ' and reused for later properties.
                  If UsedAsRelTypeInfo Is Nothing Then
                    UsedAsRelTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, typeNameOfParentItem)
                  End If
                  Dim tableLP As String
                  Dim dataset As InnovatorDataSet
                  tableLP = " SELECT item_behavior " & _
                      " FROM " & InnDatabase.GetTableName("Life_Cycle_State") & _
                      " WHERE id=(SELECT current_state" & _
                      "            FROM " & _
                      DB.GetTableName(UsedAsRelTypeInfo.Instance_data) & _
                          "           WHERE id=@id)" & _
                          "  AND NULLIF(item_behavior,'') IS NOT NULL"
                  datasetParams.Clear()
                  datasetParams.Add("@id", InnovatorDataType.item_, parent_item_id)
                  dataset = DB.ExecuteSelectCommand(tableLP, datasetParams)
                  If Not dataset.Eof Then
                    propValue = CStr(dataset("item_behavior", ""))
                  End If
                End If
              End If
            End If
          ElseIf Not isBehavior AndAlso String.IsNullOrEmpty(propValue) Then
            propValue = Nothing
            propInfoValueIsNull = True
          End If
        ElseIf propDataType = InnovatorDataType.sequence_ Then
          'Сгенерировать новое значение для поля типа Sequence
          Dim errorMessage As String = Nothing
          ' Takes the next value from the sequence named in the property's data source; the add
          ' fails if the data source is empty or no value comes back.
          Dim sourceSequence As String
          sourceSequence = propInfo.Data_source
          If String.IsNullOrEmpty(sourceSequence) Then
            errorMessage = Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_CantFindSourceSequence", propName, ct.Name)
          End If
          propValue = DB.GetNextSequenceValue("id", sourceSequence)
          If String.IsNullOrEmpty(propValue) Then
            errorMessage = Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_CantGetNextSeqValue", propName, ct.Name)
          End If
          If Not String.IsNullOrEmpty(errorMessage) Then
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorMessage)
            Return Nothing
          End If
        ElseIf propDataType = InnovatorDataType.string_ Then
          Dim propMlName As String
          propMlName = propName
          ' Translation properties are judged by the name of their multilingual property, so every
          ' translation of label is treated as label.
          If propInfo.Is_translation Then propMlName = propInfo.Ml_prop_name
          If String.Equals("label", propMlName) AndAlso String.IsNullOrEmpty(propValue) Then
            propValue = Nothing
            propInfoValueIsNull = True
          End If
          ' Pattern checks are skipped for label, major_rev (already checked) and keyed_name
          ' (which holds the id at this point).
          If Not String.Equals("label", propMlName) AndAlso Not String.Equals(propName, "major_rev") AndAlso Not String.Equals(propName, "keyed_name") Then
            Me.CCO.Utilities.TestForPatternMistmatch(ct, propInfo, propValue)
          End If
        ElseIf propDataType = InnovatorDataType.mv_list_ Then
          'Анализируем список
          Dim listItemsOfValue As XmlNodeList 'value is list value
          listItemsOfValue = item.SelectNodes(propPath & "/Item")
          ' An empty value with no nested Item children is stored as NULL; otherwise the list
          ' cached for the data source converts the property element into its stored form.
          If String.IsNullOrEmpty(propValue) AndAlso listItemsOfValue.Count = 0 Then
            propValue = Nothing
            propInfoValueIsNull = True
          Else
            propValue = Me.CCO.Cache.GetListFromCache(propInfo.Data_source, CriteriaType.Id).MVList.ConvertToSaveInDB(propInfo.XmlElement(item, False), Me.CCO)
          End If
        End If
' Parameters are added in this priority: null, date, integer, float, decimal, then text.
' voting_weight stores its default instead of NULL. When propValue is still Nothing and not marked
' null, for example an absent string with no default, no parameter is added for that property.
FinishStartProcessingProps:
        propParamName = "@" & propName
        If propInfoValueIsNull Then
          If String.Equals(propName, "voting_weight") Then 'hook for voting weight as default value
            rowParams.Add(propParamName, propDataType).Value = propInfo.Default_value
          Else
            rowParams.Add(propParamName, propDataType).Value = DBNull.Value
          End If
        ElseIf isDateProperty Then
          rowParams.Add(propParamName, propDataType).Value = dateValue
        ElseIf isIntProperty Then
          rowParams.Add(propParamName, propDataType).Value = intValue
        ElseIf isFloatProperty Then
          rowParams.Add(propParamName, propDataType).Value = doubleValue
        ElseIf isDecimalProperty Then
          rowParams.Add(propParamName, propDataType).Value = decimalValue
        ElseIf Not propValue Is Nothing Then
          rowParams.Add(propParamName, propDataType).Value = propValue
        End If
      Next
      'check that value set for multilanguage property
      If String.Equals(ct.Name, "Property") AndAlso _
        rowParams("@data_type") IsNot Nothing AndAlso _
        String.Equals(TryCast(rowParams("@data_type").Value, String), "ml_string", StringComparison.Ordinal) Then
        I18NHelper.HandleUnchangebleProps(rowParams)
      End If

      Return rowParams
    End Function

    ''' <summary>
    ''' Adding an id twice has no effect, so callers may register without checking first.
    ''' </summary>
    Private Sub RegisterNewIsRelationshipItemType(ByVal ItemTypeID As String)
      If Not NewIsRelationshipItemTypes.Contains(ItemTypeID) Then
        NewIsRelationshipItemTypes.Add(ItemTypeID, True)
      End If
    End Sub

    ''' <summary>
    ''' Sets use_src_access only when the request leaves it empty. is_relationship="1" gives "1",
    ''' and is_dependent="1" gives "0"; the dependent check runs second, so a type with both flags
    ''' set gets "0".
    ''' </summary>
    Private Sub BeforeItemTypeAdd(ByVal ItemType As XmlElement)
      Dim use_src_access As String
      use_src_access = CCO.XML.GetItemProperty(ItemType, "use_src_access")
      If Not String.IsNullOrEmpty(use_src_access) Then
        'value was set in item
        Return
      End If
      If String.Equals(CCO.XML.GetItemProperty(ItemType, "is_relationship"), "1", StringComparison.Ordinal) Then
        use_src_access = "1"
      End If
      If String.Equals(CCO.XML.GetItemProperty(ItemType, "is_dependent"), "1", StringComparison.Ordinal) Then
        use_src_access = "0"
      End If
      CCO.XML.SetItemProperty(ItemType, "use_src_access", use_src_access)
    End Sub

    ''' <summary>
    ''' Prepares the ItemType that holds the relationship. A nested Item under relationship_id must
    ''' be an ItemType with an add-like action, or the add fails; it gets an id if it has none and
    ''' is registered. With no nested Item and an empty relationship_id, a new ItemType is created,
    ''' registered, placed under relationship_id and given this RelationshipType's name.
    ''' </summary>
    Private Sub BeforeRelationshipTypeAdd(ByRef RelationshipType As XmlElement, ByRef errorDom As XmlDocument)
      Dim error_message As String = ""
      Dim itemType As XmlElement
      ' errorDom starts as a bare element, so a fault check finds nothing unless this method sets
      ' one.
      errorDom.LoadXml("<empty />")
      itemType = CType(RelationshipType.SelectSingleNode("relationship_id/Item"), XmlElement)
      Dim needCreateIsRelationshipItemType As Boolean

      If Not itemType Is Nothing Then
        Dim ItemType_type As String
        Dim ItemTypeAction As String
        Dim ItemTypeID As String
        ItemType_type = itemType.GetAttribute("type")
        ItemTypeAction = itemType.GetAttribute("action")
        needCreateIsRelationshipItemType = (ItemType_type = "ItemType" AndAlso Constants.sysAddLikeActions.IsMatch(ItemTypeAction))
        If Not needCreateIsRelationshipItemType Then
          error_message = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeAdd_RelTypeCorrupted")
          XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, error_message, "ItemType inside relationship_id tag is corrupted")
          Return
        End If
        ItemTypeID = itemType.GetAttribute("id")
        If ItemTypeID = "" Then
          ItemTypeID = Me.CCO.Utilities.NewID()
          itemType.SetAttribute("id", ItemTypeID)
        End If
        ' Registration stops AfterItemTypeWithRelationshipsAdd on this instance from adding a
        ' second RelationshipType for this ItemType.
        RegisterNewIsRelationshipItemType(ItemTypeID)
      Else
        If GetItemProperty(RelationshipType, "relationship_id") = "" Then 'если nothing то нужно создать новое поле
          Dim field As XmlElement
          If itemType Is Nothing Then
            ' automatically create a new ItemType if this property is not set
            itemType = CCO.XML.CreateNewItem("ItemType", errorDom)
            Dim ItemTypeID As String = itemType.GetAttribute("id")
            RegisterNewIsRelationshipItemType(ItemTypeID)
            Me.SetItemProperty(RelationshipType, "relationship_id", "")
            field = CType(RelationshipType.SelectSingleNode("relationship_id"), XmlElement)
            itemType = CType(field.AppendChild(field.OwnerDocument.ImportNode(itemType, True)), XmlElement)
          End If
          Me.SetItemProperty(itemType, "name", GetItemProperty(RelationshipType, "name"))
          ' The created ItemType is a relationship that takes access from its source and has
          ' discovery enforcement off.
          Me.SetItemProperty(itemType, "is_relationship", "1")
          Me.SetItemProperty(itemType, "use_src_access", "1")
          Me.SetItemProperty(itemType, "enforce_discovery", "0")
        End If
      End If
      Dim parent_item_id As String
      parent_item_id = GetItemProperty(RelationshipType, "source_id")
      ' keyed_name updates
      Me.CCO.Cache.ClearCachedItem("ItemType", parent_item_id)
    End Sub

    ''' <summary>
    ''' Property names are lowercased before validation and stored lowercased, so "Part_Number"
    ''' becomes "part_number". A name that fails IsPropertyNameValid leaves a fault in errorDom and
    ''' the request unchanged.
    ''' </summary>
    Private Sub BeforePropertyAdd(ByRef PropertyType As XmlElement, ByRef errorDom As XmlDocument)
      Dim error_message As String

      errorDom.LoadXml("<empty />")
      Dim PropertyTypeName As String
      'Проверяем, чтобы имя свойства начиналось с алфавитного символа и содержало только алфавитные символы,
      'числа и нижние подчеркивания
      PropertyTypeName = GetItemProperty(PropertyType, "name")
      'Нормализуем регистр
      PropertyTypeName = LCase(PropertyTypeName)
      'Проверяем на корректность имени local name
      If CCO.Utilities.IsPropertyNameValid(PropertyTypeName) = False Then
        error_message = CCO.ErrorLookup.Lookup("BeforePropertyAdd_PropNameInvalid", PropertyTypeName)
        XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, error_message)
        Return
      End If
      Me.SetItemProperty(PropertyType, "name", PropertyTypeName)
    End Sub

    ''' <summary>
    ''' Only an Allowed Permission marked as default is registered with the transaction, together
    ''' with its parent ItemType id, for the default-permission check.
    ''' </summary>
    Private Sub BeforeAllowedPermissionAdd(ByRef AllowedPermission As XmlElement)
      Dim is_default As String
      Dim parent_item_id As String
      is_default = GetItemProperty(AllowedPermission, "is_default")
      If String.Equals(is_default, "1", StringComparison.Ordinal) Then
        'Добавляет в проверяемые на дефолтность permissions
        parent_item_id = GetItemProperty(AllowedPermission, "source_id")
        Me.CCO.Transaction.TransactionAddPermissionToCheck(parent_item_id, is_default)
      End If
    End Sub

    ''' <summary>
    ''' Runs after a new ItemType row is inserted: adds the standard Property items to its
    ''' Relationships, records the generated table name in instance_data, and creates the table. The
    ''' table name is returned through ItemTypeTableName.
    ''' </summary>
    Private Sub AfterItemTypeAdd(ByVal ItemType As XmlElement, _
                                 ByVal errorDom As XmlDocument, _
                                 ByRef ItemTypeTableName As String)
      ' Clears errorDom so a fault left by an earlier step is not reported again after this hook.
      errorDom.RemoveAll()
      Dim itemId As String
      Dim SQlPropertyExtension As String
      Dim languageCode As String

      itemId = ItemType.GetAttribute("id")
      Dim itemTypeName As String
      itemTypeName = GetItemProperty(ItemType, "name") 'all itemtypes should have a name
      If IsNothing(itemTypeName) OrElse String.IsNullOrEmpty(itemTypeName) Then
        Dim errorDescription As String
        Dim error_message As String
        errorDescription = "GetItemProperty of name returned Nothing"
        error_message = Me.CCO.ErrorLookup.Lookup("AddItem_Implementation_ItemTypeNameNotFound")
        XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, error_message, errorDescription)
        Return
      End If

      Dim relationships As XmlNode
      relationships = ItemType.SelectSingleNode("Relationships")
      ' A Relationships element is created if missing, so the standard properties always have a
      ' place to be merged into.
      If IsNothing(relationships) Then
        relationships = ItemType.AppendChild(ItemType.OwnerDocument.CreateElement("Relationships"))
      End If
      Dim lifecyclestate_it As String
      Dim accessListId As String
      Dim userid As String
      Dim identityid As String
      Dim teamid As String
      ' Ids of these system item types become the data_source values of the standard item
      ' properties below.
      userid = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "User").Id
      identityid = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Identity").Id
      teamid = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Team").Id
      lifecyclestate_it = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Life Cycle State").Id
      accessListId = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Permission").Id
      Dim itemTypeImplementationType As String
      itemTypeImplementationType = CCO.XML.GetItemProperty(ItemType, "implementation_type")
      If String.IsNullOrEmpty(itemTypeImplementationType) Then
        itemTypeImplementationType = "table"
      End If
      languageCode = I18nSessionContext.Current.GetDefaultLanguageCode()
      SQlPropertyExtension = ""

      ' Polymorphic item types also get a read-only itemtype list property with a new List named
      ' after the type. That text is formatted on its own first, so its placeholders are filled
      ' before it is embedded in the larger template.
      If itemTypeImplementationType = "polymorphic" Then
        SQlPropertyExtension = String.Format(CultureInfo.InvariantCulture, "<Item type='Property' action='add' doGetItem='0'>" & _
            "<is_required>0</is_required>" & _
            "<is_indexed>0</is_indexed>" & _
            "<is_keyed>0</is_keyed>" & _
            "<is_hidden>0</is_hidden>" & _
            "<is_hidden2>0</is_hidden2>" & _
            "<name>itemtype</name>" & _
            "<{0}:label xml:lang='{1}'>ItemType</{0}:label>" & _
            "<data_type>list</data_type>" & _
            "<readonly>1</readonly>" & _
            "<data_source>" & _
            "<Item type='List' action='add'>" & _
            "<name>" & itemTypeName & "</name>" & _
            "</Item>" & _
            "</data_source>" & _
            "</Item>", _
        "i18n", languageCode)
      End If

      Dim cDoc As String
      ' In the template, {0} is the i18n prefix, {1} its namespace URI and {2} the default
      ' language code used for labels.
      cDoc = String.Format(CultureInfo.InvariantCulture, "<?xml version='1.0'?>" & _
        "<augment xmlns:{0}='{1}'>" & _
        SQlPropertyExtension & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>classification</name>" & _
        "<{0}:label xml:lang='{2}'>Classification</{0}:label>" & _
        "<data_type>string</data_type>" & _
        "<stored_length>512</stored_length>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>keyed_name</name>" & _
        "<data_type>string</data_type>" & _
        "<stored_length>128</stored_length>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>1</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & itemId & "</data_source>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>1</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>created_on</name>" & _
        "<data_type>date</data_type>" & _
        "<pattern>short_date_time</pattern>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>1</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>created_by_id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & userid & "</data_source>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>owned_by_id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & identityid & "</data_source>" & _
        "<readonly>0</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>managed_by_id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & identityid & "</data_source>" & _
        "<readonly>0</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>modified_on</name>" & _
        "<data_type>date</data_type>" & _
        "<pattern>short_date_time</pattern>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>modified_by_id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & userid & "</data_source>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>current_state</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & lifecyclestate_it & "</data_source>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>state</name>" & _
        "<data_type>string</data_type>" & _
        "<stored_length>32</stored_length>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>locked_by_id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & userid & "</data_source>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>is_current</name>" & _
        "<data_type>boolean</data_type>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>major_rev</name>" & _
        "<data_type>string</data_type>" & _
        "<stored_length>8</stored_length>" & _
        "<readonly>0</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>minor_rev</name>" & _
        "<data_type>string</data_type>" & _
        "<stored_length>8</stored_length>" & _
        "<readonly>0</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>is_released</name>" & _
        "<{0}:label xml:lang='{2}'>Released</{0}:label>" & _
        "<data_type>boolean</data_type>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>not_lockable</name>" & _
        "<{0}:label xml:lang='{2}'>Not Lockable</{0}:label>" & _
        "<data_type>boolean</data_type>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>css</name>" & _
        "<data_type>text</data_type>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>generation</name>" & _
        "<data_type>integer</data_type>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>0</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>new_version</name>" & _
        "<data_type>boolean</data_type>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>1</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>config_id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & itemId & "</data_source>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "<Item type='Property' action='add' doGetItem='0'>" & _
        "<is_required>1</is_required>" & _
        "<is_indexed>0</is_indexed>" & _
        "<is_keyed>0</is_keyed>" & _
        "<is_hidden>1</is_hidden>" & _
        "<is_hidden2>1</is_hidden2>" & _
        "<name>permission_id</name>" & _
        "<data_type>item</data_type>" & _
        "<data_source>" & accessListId & "</data_source>" & _
        "<readonly>1</readonly>" & _
        "</Item>" & _
        "</augment>", _
        "i18n", _
        "http://www.aras.com/I18N", _
        languageCode)

      Dim augmentDom As XmlDocument
      augmentDom = CreateXMLDocument()

      augmentDom.LoadXml(cDoc)

      ' Merges the template into the request's Relationships; because merge_properties keeps
      ' template child values over request values, settings such as stored_length of these
      ' standard properties cannot be changed by the request.
      merge_properties(relationships, augmentDom.SelectNodes("/augment/Item"))
      'If is_relationship, add source_id and related_id

      If GetItemProperty(ItemType, "is_relationship") = "1" Then
        Dim BehaviourOfId As String
        BehaviourOfId = Me.CCO.Cache.GetListFromCache("Item Behavior", CriteriaType.ItemTypeName).Id
        cDoc = String.Format(CultureInfo.InvariantCulture, "<?xml version='1.0'?>" & _
                  "<augment xmlns:{0}='{1}'>" & _
                  "<Item type='Property' action='add' doGetItem='0'>" & _
                  "<is_required>0</is_required>" & _
                  "<is_indexed>1</is_indexed>" & _
                  "<is_keyed>0</is_keyed>" & _
                  "<is_hidden>1</is_hidden>" & _
                  "<is_hidden2>1</is_hidden2>" & _
                  "<name>source_id</name>" & _
                  "<data_type>item</data_type>" & _
                  "<readonly>0</readonly>" & _
                  "</Item>" & _
                  "<Item type='Property' action='add' doGetItem='0'>" & _
                  "<is_required>0</is_required>" & _
                  "<is_indexed>1</is_indexed>" & _
                  "<is_keyed>0</is_keyed>" & _
                  "<is_hidden2>1</is_hidden2>" & _
                  "<name>related_id</name>" & _
                  "<data_type>item</data_type>" & _
                  "<readonly>0</readonly>" & _
                  "</Item>" & _
                  "<Item type='Property' action='add' doGetItem='0'>" & _
                  "<is_required>0</is_required>" & _
                  "<is_indexed>0</is_indexed>" & _
                  "<is_keyed>0</is_keyed>" & _
                  "<is_hidden>1</is_hidden>" & _
                  "<is_hidden2>1</is_hidden2>" & _
                  "<name>behavior</name>" & _
                  "<data_type>list</data_type>" & _
                  "<data_source>" & BehaviourOfId & "</data_source>" & _
                  "<readonly>0</readonly>" & _
                  "</Item>" & _
                  "<Item type='Property' action='add' doGetItem='0'>" & _
                  "<is_required>0</is_required>" & _
                  "<is_indexed>0</is_indexed>" & _
                  "<is_keyed>0</is_keyed>" & _
                  "<is_hidden>1</is_hidden>" & _
                  "<is_hidden2>1</is_hidden2>" & _
                  "<name>sort_order</name>" & _
                  "<data_type>integer</data_type>" & _
                  "<readonly>0</readonly>" & _
                  "</Item>" & _
                  "</augment>", _
                  "i18n", _
                  "http://www.aras.com/I18N")
        augmentDom.LoadXml(cDoc)
        merge_properties(relationships, augmentDom.SelectNodes("/augment/Item"))
      End If

      Dim is_versionable As Boolean = False
      ' Versionable types get the extra version properties produced by ItemTypeInfo.
      If "1" = GetItemProperty(ItemType, "is_versionable") Then
        is_versionable = True
        'Добавление свойств версионности
        cDoc = ItemTypeInfo.GetXmlForSpecificPropertiesOfVersionableItemType("action='add' doGetItem='0'", _
        "action='add' doGetItem='0'", "action='add' doGetItem='0'")
        augmentDom.LoadXml(cDoc)
        merge_properties(relationships, augmentDom.SelectNodes("/augment/Item"))
      End If
      ' team_id is added to every new item type.
      cDoc = String.Format(CultureInfo.InvariantCulture, "<?xml version='1.0'?>" & _
          "<augment xmlns:{0}='{1}'>" & _
          "<Item type='Property' action='add' doGetItem='0'>" & _
          vbTab & "<is_required>0</is_required>" & _
          vbTab & "<is_indexed>0</is_indexed>" & _
          vbTab & "<is_keyed>0</is_keyed>" & _
          vbTab & "<is_hidden>1</is_hidden>" & _
          vbTab & "<is_hidden2>1</is_hidden2>" & _
          vbTab & "<name>team_id</name>" & _
          vbTab & "<{0}:label xml:lang='{2}'>Team</{0}:label>" & _
          vbTab & "<data_type>item</data_type>" & _
          vbTab & "<data_source>" & teamid & "</data_source>" & _
          vbTab & "<readonly>0</readonly>" & _
          "</Item>" & _
          "</augment>", _
          "i18n", _
          "http://www.aras.com/I18N", _
          languageCode)
      augmentDom.LoadXml(cDoc)
      merge_properties(relationships, augmentDom.SelectNodes("/augment/Item"))
      'Update instance_data column with the name of the new table
      ''''Строку таблицы записываем в ItemTypeTableName в случае если это нужно в вызывающей функции
      ItemTypeTableName = CCO.DB.GenerateTableName(GetItemProperty(ItemType, "name"))
      Dim database As InnovatorDatabase = InnDatabase
      Dim pamCollection As InnovatorDBCommandParameterCollection = _
        New InnovatorDBCommandParameterCollection
      Dim executeLine As String
      executeLine = "UPDATE " & InnDatabase.GetTableName("ItemType") & " SET [INSTANCE_DATA]=@instance_data WHERE [ID]=@id"
      pamCollection.Add("@instance_data", InnovatorDataType.string_, ItemTypeTableName)
      pamCollection.Add("@id", InnovatorDataType.item_, itemId)
      database.ExecuteSQL(executeLine, pamCollection)
      If itemTypeImplementationType <> "polymorphic" Then
        database.CreateTable(ItemTypeTableName)
      End If

      ''Add versioning uniqueness helper column
      ''
      If is_versionable AndAlso _
       "polymorphic" <> GetItemProperty(ItemType, "implementation_type") Then
        Dim aristUniquenessHelper As InnovatorDBColumn
        aristUniquenessHelper = New InnovatorDBColumn("ARAS:UNIQUENESS_HELPER", InnovatorDataType.item_)
        aristUniquenessHelper.Nullable = True
        CCO.DB.InnDatabase.AddColumn(ItemTypeTableName, aristUniquenessHelper)
      End If

    End Sub

    ''' <summary>
    ''' Runs after the nested Property items are stored. For a relationship ItemType not yet
    ''' registered, it registers the id and adds a RelationshipType whose relationship_id is this
    ''' ItemType and whose source and related types come from the data_source of its source_id and
    ''' related_id properties (empty when absent). Versionable, non-polymorphic tables then get the
    ''' version unique constraint.
    ''' </summary>
    Private Sub AfterItemTypeWithRelationshipsAdd(ByVal ItemType As XmlElement, _
                                 ByVal errorDom As XmlDocument, _
                                 ByVal itemTypeTableName As String)
      errorDom.RemoveAll()
      Dim itemId As String
      Dim is_relationship As Boolean

      itemId = ItemType.GetAttribute("id")
      Dim itemTypeName As String
      itemTypeName = CCO.XML.GetItemProperty(ItemType, "name")

      If CCO.XML.GetItemProperty(ItemType, "is_relationship") = "1" Then
        is_relationship = True
      Else
        is_relationship = False
      End If
      'Creating RelationshipType for a new relationship ItemType
      'that isn't registered in NewIsRelationshipItemTypes yet
      If is_relationship AndAlso Not NewIsRelationshipItemTypes.Contains(itemId) Then
        Dim server_id As String
        Dim related_id As String
        ' Registering before the nested AddItem keeps a later pass for the same id on this
        ' instance from creating another RelationshipType.
        RegisterNewIsRelationshipItemType(itemId)

        Dim sourceNode As XmlNode
        Dim relatedNode As XmlNode
        sourceNode = ItemType.SelectSingleNode("Relationships/Item[@type='Property' and name='source_id']")
        relatedNode = ItemType.SelectSingleNode("Relationships/Item[@type='Property' and name='related_id']")
        If sourceNode IsNot Nothing Then
          server_id = CCO.XML.GetItemProperty(sourceNode, "data_source")
        Else
          server_id = ""
        End If
        If relatedNode IsNot Nothing Then
          related_id = CCO.XML.GetItemProperty(relatedNode, "data_source")
        Else
          related_id = ""
        End If
        Dim IfItemTypeDomXml As XmlDocument
        IfItemTypeDomXml = CreateXMLDocument()
        Dim ItemTypeRequestString As String

        ItemTypeRequestString = "<Item type='RelationshipType' action='add' " & _
         "doGetItem='0'><name>" & itemTypeName & "</name><relationship_id>" & _
         itemId & "</relationship_id><source_id>" & server_id & "</source_id><related_id>" & related_id & "</related_id></Item>"
        IfItemTypeDomXml.LoadXml(ItemTypeRequestString)
        ' Recursive add on this same instance; any fault stays in errorDom for the caller to copy
        ' to outDom.
        AddItem(IfItemTypeDomXml, errorDom)
        If XML.HasAnyFault(errorDom) Then
          Return
        End If
      End If

      If CCO.XML.GetItemProperty(ItemType, "is_versionable") = "1" AndAlso _
          "polymorphic" <> CCO.XML.GetItemProperty(ItemType, "implementation_type") Then

        CCO.DB.InnDatabase.AddVersionUniqueConstraint(itemTypeTableName)

      End If

    End Sub

    ''' <summary>
    ''' Adds foreign keys on the relationship ItemType's table: source_id referencing the source
    ''' type's table and related_id referencing the related type's table, each only when that
    ''' property is set. A source or related type with no table yet gives a fault.
    ''' </summary>
    Private Sub AfterRelationshipTypeWithRelationshipsAdd(ByVal RelationshipType As XmlElement, _
                                 ByVal errorDom As XmlDocument)
      errorDom.RemoveAll()
      Dim DB As InnovatorDatabase = InnDatabase
      Dim instanceDataTable As String
      Dim strSql As String
      Dim sqlParams As InnovatorDBCommandParameterCollection
      sqlParams = New InnovatorDBCommandParameterCollection

      ' The relationship table is found by id when relationship_id holds plain text, or by the
      ' name of a nested ItemType Item.
      Dim itemType As XmlNode = RelationshipType.SelectSingleNode("relationship_id/Item")
      If itemType Is Nothing Then
        Dim relationship_id_Item As XmlNode
        relationship_id_Item = RelationshipType.SelectSingleNode("relationship_id")
        If IsNothing(relationship_id_Item) Then
          Dim error_message As String
          error_message = CCO.ErrorLookup.Lookup("AddItem_Implementation_RelNotFound")
          XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, error_message, "relationship_id could not be found")
          Return
        End If
        strSql = "SELECT instance_data FROM " & DB.GetTableName("ITEMTYPE") & " WHERE id=@id"
        sqlParams.Clear()
        sqlParams.Add("@id", InnovatorDataType.item_, relationship_id_Item.InnerText)
      Else
        Dim ItemTypeName As XmlNode
        ItemTypeName = itemType.SelectSingleNode("name")
        If IsNothing(ItemTypeName) Then
          Dim error_message As String
          error_message = CCO.ErrorLookup.Lookup("AddItem_Implementation_ItemTypeNameNotFound")
          XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, error_message, "SelectSingleNode of name returned Nothing")
          Return
        End If
        strSql = "SELECT instance_data FROM " & DB.GetTableName("ITEMTYPE") & " WHERE name=@name"
        sqlParams.Clear()
        sqlParams.Add("@name", InnovatorDataType.string_, ItemTypeName.InnerText)
      End If
      instanceDataTable = CStr(DB.ExecuteSelectCommand(strSql, sqlParams)("instance_data"))

      Dim sql_fkey_name As String
      Dim sql_cmd_arr() As String
      Dim source_instanceDataTable As String
      If Not String.IsNullOrEmpty(GetItemProperty(RelationshipType, "source_id")) Then
        Dim relSourceNd As XmlNode
        Dim itemTypeStruct As ItemTypeInfo
        relSourceNd = RelationshipType.SelectSingleNode("source_id/Item")
        If relSourceNd Is Nothing Then
          ' The source type is looked up by id, or by name when source_id contains a nested Item.
          itemTypeStruct = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, Me.GetItemProperty(RelationshipType, "source_id"))
        Else
          itemTypeStruct = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, Me.GetItemProperty(relSourceNd, "name"))
        End If
        source_instanceDataTable = itemTypeStruct.Instance_data
        If String.IsNullOrEmpty(source_instanceDataTable) Then
          Dim error_message As String
          error_message = CCO.ErrorLookup.Lookup("AddItem_Implementation_RelTypeSourceUnsaved")
          XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, error_message, "ItemType is unsaved because the instance_data property is empty.")
          Return
        End If
        ' Each constraint gets a new name from the database helper, so the two foreign keys do not
        ' collide.
        sql_fkey_name = DB.GetNewFKName()
        sql_cmd_arr = New String() {
        "ALTER TABLE ",
        InnDatabase.GetTableName(instanceDataTable),
        " ADD CONSTRAINT ",
        sql_fkey_name,
        " FOREIGN KEY (source_id) REFERENCES ",
        InnDatabase.GetTableName(source_instanceDataTable),
        " (id)"
       }
        strSql = String.Concat(sql_cmd_arr)
        DB.ExecuteSQL(strSql)

      End If
      If Not String.IsNullOrEmpty(GetItemProperty(RelationshipType, "related_id")) Then
        Dim relRelatedNd As XmlNode
        Dim related_instanceDataTable As String
        Dim error_message As String
        relRelatedNd = RelationshipType.SelectSingleNode("related_id/Item")
        If IsNothing(relRelatedNd) Then
          related_instanceDataTable = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, Me.GetItemProperty(RelationshipType, "related_id")).Instance_data
        Else
          related_instanceDataTable = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, GetItemProperty(relRelatedNd, "name")).Instance_data
        End If
        If String.IsNullOrEmpty(related_instanceDataTable) Then
          error_message = CCO.ErrorLookup.Lookup("AddItem_Implementation_RelTypeRelatedUnsaved")
          XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, error_message)
          Return
        End If
        'добавление традиционной проверки FKEY

        sql_fkey_name = DB.GetNewFKName()
        sql_cmd_arr = {
        "ALTER TABLE ",
        InnDatabase.GetTableName(instanceDataTable),
        " ADD CONSTRAINT ",
        sql_fkey_name,
        " FOREIGN KEY (related_id) REFERENCES ",
        InnDatabase.GetTableName(related_instanceDataTable),
        " (id)"
       }
        strSql = String.Concat(sql_cmd_arr)
        DB.ExecuteSQL(strSql)
      End If

    End Sub

    ''' <summary>
    ''' For each template Property, looks for an existing Property with the same name under
    ''' itemRels. When none is found, the template is imported; when one is found, its id attribute
    ''' and any child elements the template lacks are copied onto the template, which then replaces
    ''' it. Example: a request keyed_name with stored_length 64 and a label ends up with the
    ''' template's 128 plus the request's label. newprops must not be empty, since its first node
    ''' supplies the source document.
    ''' </summary>
    Private Sub merge_properties(ByVal itemRels As XmlNode,
          ByVal newprops As XmlNodeList)

      Dim targetDom As XmlDocument
      Dim sourceDom As XmlDocument
      Dim newprop As XmlElement 'property element
      Dim oldprop As XmlNode 'element's node in DomXml

      targetDom = itemRels.OwnerDocument
      sourceDom = newprops(0).OwnerDocument

      Dim old_prop_child As XmlNodeList
      Dim old_prop_child_len, j As Integer
      Dim old_prop_child_Node As XmlNode

      For Each newprop In newprops
        oldprop = itemRels.SelectSingleNode("Item[@type='Property']" & "[name='" & GetItemProperty(newprop, "name") & "']")
        If IsNothing(oldprop) Then
          itemRels.AppendChild(targetDom.ImportNode(newprop, True))
        Else
          RescueNotNullProperty(newprop, CType(oldprop, XmlElement), "id", XmlNodeType.Attribute)
          old_prop_child = oldprop.SelectNodes("*")
          old_prop_child_len = old_prop_child.Count
          For j = 0 To old_prop_child_len - 1
            old_prop_child_Node = old_prop_child(j)
            If newprop.SelectSingleNode(old_prop_child_Node.Name) Is Nothing Then
              newprop.AppendChild(sourceDom.ImportNode(old_prop_child_Node, True))
            End If
          Next
          itemRels.ReplaceChild(targetDom.ImportNode(newprop, True), oldprop)
        End If

      Next
    End Sub

    ''' <summary>
    ''' Copies one attribute from the old element to the new one, only for the Attribute node type
    ''' and only when the old value is non-empty, so an existing Property keeps its id.
    ''' </summary>
    Private Shared Sub RescueNotNullProperty(ByVal newElement As XmlElement,
                    ByVal oldElement As XmlElement,
                    ByVal prop_name As String,
                    ByVal type As XmlNodeType)
      Dim Value As String
      If Not type = XmlNodeType.Attribute Then
        Return
      End If
      Value = oldElement.GetAttribute(prop_name)
      If String.IsNullOrEmpty(Value) Then
        Return
      End If
      newElement.SetAttribute(prop_name, Value)
    End Sub

    ''RelationshipTypes AddItem After'
    Private Sub AfterRelationshipTypeAdd(ByRef relationshipTypeID As String, ByRef errorDom As XmlDocument)
      ' After a RelationshipType row is inserted, points the data_source of the relationship
      ' ItemType's source_id Property at the RelationshipType's source type, with both values read
      ' by subqueries on its id, and then clears the cached relationship types for it.
      errorDom.LoadXml("<empty />")
      Dim DB As InnovatorDatabase = InnDatabase
      Dim sqlParams As InnovatorDBCommandParameterCollection = New InnovatorDBCommandParameterCollection

      Dim strSQL As String

      Dim helpSelect As String = " SELECT relationship_id " &
        " FROM " & InnDatabase.GetTableName("RELATIONSHIPTYPE") &
        " WHERE id=@id"
      strSQL = " UPDATE " & InnDatabase.GetTableName("PROPERTY") & " SET data_source=(" &
          "SELECT source_id " &
                  "                  FROM " & InnDatabase.GetTableName("RELATIONSHIPTYPE") &
                  "                  WHERE id=@id" &
              ") " & _
      " WHERE name=@name AND source_id=(" & helpSelect & ")"

      sqlParams.Add("@id", InnovatorDataType.item_, relationshipTypeID)
      sqlParams.Add("@name", InnovatorDataType.string_, "source_id")

      DB.ExecuteSQL(strSQL, sqlParams)
      CCO.Cache.ClearRelTypes(relationshipTypeID)
    End Sub

    'Properties AddItem After'
    ''tablename содержит значение,если это значение пришло из вызывающий функции
    Private Sub AfterPropertyAdd(ByVal aProperty As XmlElement, ByRef tableName As String)
      Dim PropertyName As String
      PropertyName = GetItemProperty(aProperty, "name")
      If Constants.AutoGeneratedColumns.IsMatch(PropertyName) Then
        Return
      End If

      Dim SqlType As String
      Dim afterPropertyColumn As InnovatorDBColumn
      Dim PropertyDataType As InnovatorDataType
      Dim propIDa, strDefault As String
      PropertyDataType = DataTypesConverter.StringToInnDataTypes(GetItemProperty(aProperty, "data_type"))

      propIDa = aProperty.GetAttribute("id")

      Dim propSize As String
      propSize = GetItemProperty(aProperty, "stored_length")
      Dim prec_prop As String, scale_prop As String
      prec_prop = GetItemProperty(aProperty, "prec")
      scale_prop = GetItemProperty(aProperty, "scale")
      Dim nullFlag As Boolean, is_keyed_prop As Boolean, is_indexed_prop As Boolean
      ' The column allows NULL unless is_required is exactly "1".
      nullFlag = Not (String.Equals(GetItemProperty(aProperty, "is_required"), "1", StringComparison.Ordinal))

      is_keyed_prop = String.Equals(GetItemProperty(aProperty, "is_keyed"), "1", StringComparison.Ordinal)
      is_indexed_prop = String.Equals(GetItemProperty(aProperty, "is_indexed"), "1", StringComparison.Ordinal)

      Dim data_source_val As String
      data_source_val = GetItemProperty(aProperty, "source_id")

      strDefault = GetItemProperty(aProperty, "default_value")
      ' With no table name from the caller, the parent ItemType's instance_data is used. Because
      ' the parameter is ByRef on AdditionalItemInfo's field, the found name is written back into
      ' that info object.
      If String.IsNullOrEmpty(tableName) Then
        Dim dataSource As String
        Dim data_source_it As ItemTypeInfo
        data_source_it = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, data_source_val)
        dataSource = data_source_it.Instance_data
        tableName = dataSource
      End If
      Dim languages As PropertyTranslationsList = Nothing
      ' Translations are loaded for multilingual properties, and also when there is no default
      ' value so a translation's default can be used.
      If PropertyDataType = InnovatorDataType.ml_string_ OrElse String.IsNullOrEmpty(strDefault) Then
        languages = I18NHelper.GetTranslationsList4Property(PropertyName, data_source_val, True)
      End If
      ' A multilingual property gets one string column per translation, each with that
      ' translation's default, collation, length and nullability, and no column under the
      ' property's own name.
      If PropertyDataType = InnovatorDataType.ml_string_ Then
        For Each translation In languages
          afterPropertyColumn = New InnovatorDBColumn(translation.Name, InnovatorDataType.string_)
          afterPropertyColumn.DefaultValue = translation.Default_value
          afterPropertyColumn.Collation = translation.Lang_collation
          If Not String.IsNullOrEmpty(propSize) Then
            afterPropertyColumn.StoredLength = Convert.ToInt32(propSize, CultureInfo.InvariantCulture)
          End If
          afterPropertyColumn.Nullable = nullFlag
          InnDatabase.AddColumn(tableName, afterPropertyColumn)
        Next

        Return
      End If

      ' Decimal properties also get a user-defined type named after the property id, with the
      ' computed SQL type and NULL or NOT NULL; an empty scale counts as 0.
      If PropertyDataType = InnovatorDataType.decimal_ Then
        SqlType = InnDatabase.GetSQLType(PropertyDataType, Nothing, prec_prop, If(String.IsNullOrEmpty(scale_prop), 0, CInt(scale_prop)))
        Dim nullStr As String
        If nullFlag Then
          nullStr = " NULL"
        Else
          nullStr = " NOT NULL"
        End If
        InnDatabase.CreateUserDifinedDataType("DATA_TYPE_" & propIDa, SqlType, nullStr)
      End If
      'Дальнейший код обрабатывает свойства не "ml_string" - не требующий перевод
      afterPropertyColumn = New InnovatorDBColumn(PropertyName, PropertyDataType)
      If Not String.IsNullOrEmpty(scale_prop) Then
        afterPropertyColumn.Scale = Convert.ToInt32(scale_prop, CultureInfo.InvariantCulture)
      End If
      afterPropertyColumn.Precision = prec_prop
      afterPropertyColumn.Nullable = nullFlag
      If Not String.IsNullOrEmpty(propSize) Then
        afterPropertyColumn.StoredLength = Convert.ToInt32(propSize, CultureInfo.InvariantCulture)
      End If
      ''''''''''Добавление DEFAULT-ного значения в случае его наличия'
      If String.IsNullOrEmpty(strDefault) AndAlso Not languages Is Nothing Then
        For Each translation In languages
          strDefault = translation.Default_value
          If Not String.IsNullOrEmpty(strDefault) Then
            Exit For
          End If
        Next
      End If
      afterPropertyColumn.DefaultValue = strDefault
      'Обновляем структуру данных в инстанс-дата, что соответствует спецификации переданой в вызывающей функции'
      InnDatabase.AddColumn(tableName, afterPropertyColumn)
      ' Md5 columns get extra protection after the column is added, and indexed and keyed
      ' properties then get an index and a place in the type's unique constraint.
      If PropertyDataType = InnovatorDataType.md5_ Then
        InnDatabase.AddMd5ColumnProtection(tableName, PropertyName)
      End If
      If is_indexed_prop Then
        'function for adding index on INSTANCE_DATA table column
        InnDatabase.AddIndex(tableName, PropertyName)
      End If
      If is_keyed_prop Then
        CCO.DB.AddToUniqueConstraint(InnDatabase, data_source_val, tableName, propIDa, PropertyName)
      End If


    End Sub

    ''' <summary>
    ''' Options passed down the add chain; a new instance has every flag False and every string
    ''' Nothing.
    ''' </summary>
    Friend Class AddItemImplementationAdditionalInfo
      ''' <summary>
      ''' Parent item type name, used for the relationship redirect and for the behavior lookup of
      ''' versionable related types.
      ''' </summary>
      Friend typeNameOfParentItem As String
      ''' <summary>
      ''' When True, a dependent item is added without checking for a parent row with its id.
      ''' </summary>
      Friend safeAddDependent As Boolean
      ''' <summary>
      ''' Set by AddRelationshipEx so that relationship items are inserted here instead of being
      ''' redirected back to it.
      ''' </summary>
      Friend isCalledFromAddRelationshipEx As Boolean
      ''' <summary>
      ''' Table that receives columns for new Property items; AfterPropertyAdd fills it in when it
      ''' is empty.
      ''' </summary>
      Friend tableNameOfParentItem As String
      ''' <summary>
      ''' A non-empty value also skips the dependent-item parent check.
      ''' </summary>
      Friend sourceItemId As String
      ''' <summary>
      ''' When True, the onAfterAdd event is not run for this add.
      ''' </summary>
      Friend skipOnAfterAdd As Boolean

      Friend Sub New()
      End Sub
    End Class
  End Class
End Namespace
