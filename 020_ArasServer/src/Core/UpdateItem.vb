Option Strict On
Option Explicit On
Imports System.Xml
Imports Aras.IOM

Namespace Aras.Server.Core
''' <summary>
''' The class declares no fields of its own. Every method works only from its arguments and from the
''' context reached through Me.CCO and Me.InnDatabase, so calls on the same instance share nothing
''' but that context.
''' </summary>
Public Class UpdateItem
    Inherits CCProxy
    ''' <summary>
    ''' Only forwards the call context to the CCProxy base constructor; no other setup happens here.
    ''' </summary>
    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub
#Region "Interface functions"

    ''' <summary>
    ''' Updates item if all of additional instructions for updating item can take the default values 
    ''' (such defaults can be found in constructor of UpdateItemInstructions class).
    ''' </summary>
    ''' <param name="itemDom">contains item to update</param>
    ''' <param name="responseDom">contains result of updating item or error</param>
    Public Sub UpdateItem(ByVal itemDom As XmlDocument, ByVal responseDom As XmlDocument)
        ' A newly built UpdateItemInstructions carries the flags read later: AllowDoVersion and
        ' IgnorePermissions in UpdateItem_Implementation, and PostponeUniqueConstraintModification
        ' and RebuildUniqueConstraint in HandleUniqueConstraintChange.
        UpdateItem(itemDom, New UpdateItemInstructions(), responseDom)
    End Sub

    ''' <summary>
    ''' Updates item.
    ''' </summary>
    ''' <param name="itemDom">contains item to update</param>
    ''' <param name="responseDom">contains result of updating item or error</param>
    ''' <remarks>
    ''' This overload available only inside of Innovator Assembly.
    ''' </remarks>
    Friend Sub UpdateItem(ByVal itemDom As XmlDocument, ByVal instructions As UpdateItemInstructions, ByVal responseDom As XmlDocument)
        ' GetIdsToProcess turns the request item into the id array that is checked here and then
        ' handed unchanged to UpdateItem_Implementation, so the name check and the update act on
        ' the same ids.
        Dim item As XmlElement = Me.CCO.XML.GetNotNullRequestItem(itemDom)
        Dim ItemType As ItemTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(item)
        Dim IDs As String() = Me.CCO.Utilities.GetIdsToProcess(item, ItemType)
        ' The List-name check runs only when the item being updated is an ItemType definition. For
        ' every other type the loop is skipped and the update starts at once.
        If (String.Equals(ItemType.Name, "ItemType", StringComparison.Ordinal)) Then

            For i As Integer = 0 To IDs.Count - 1
                Dim id As String = IDs(i)
                ' The request's implementation_type and name are the same for every id, so with
                ' several ids the same requested name is compared against each stored ItemType row
                ' in turn.
                If String.Equals(GetItemProperty(item, "implementation_type"), "polymorphic", StringComparison.Ordinal) Then
                    Dim newName As String = GetItemProperty(item, "name")
                    Dim itemType2 As XmlDocument = Me.CCO.GetItem.GetItemById("ItemType", id, 0, "", "name,implementation_type")
                    Dim item2 As XmlElement = Me.CCO.XML.GetNotNullResponseItem(itemType2)
                    Dim oldName As String = GetItemProperty(item2, "name")
                    Dim oldImplType As String = GetItemProperty(item2, "implementation_type")

                    ' The List lookup runs when the stored type is not polymorphic yet, or is
                    ' polymorphic and the name changes. Example: stored single and requested
                    ' polymorphic named Parts gives a lookup; stored polymorphic Parts and
                    ' requested polymorphic Parts gives none.
                    If Not (String.Equals(oldImplType, "polymorphic", StringComparison.Ordinal)) _
                        OrElse (String.Equals(oldImplType, "polymorphic", StringComparison.Ordinal) AndAlso Not (String.Equals(oldName, newName, StringComparison.Ordinal))) Then

                        Dim listsTV As XmlDocument = Me.CCO.GetItem.GetItemByName("List", newName, 0, "", "id,name")
                        ' GetItemByName returns a fault when no List has that name, so a result
                        ' without any fault means the name is taken. The error then goes to
                        ' responseDom and the method returns before any row is written.
                        If Not XML.HasAnyFault(listsTV) Then
                            Dim err As String = "List with name " + newName + " already exists."
                            XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, err)
                            Return
                        End If
                    End If
                End If
            Next
        End If
        ' Reached only when no id tripped the List-name check, or when the item is not an ItemType
        ' at all.
        UpdateItem_Implementation(itemDom, responseDom, instructions, IDs)
    End Sub

    ''' <summary>
    ''' Updates item with itemID.
    ''' </summary>
    ''' <param name="itemDom">contains item</param>
    ''' <param name="responseDom">contains result of updating item or error</param>
    ''' <param name="itemID">contains id of item</param>
    Friend Sub UpdateItem(ByVal itemDom As XmlDocument, ByVal instructions As UpdateItemInstructions, ByVal responseDom As XmlDocument, ByVal itemID As String)
        ' New String(0) {itemID} builds a one-element array. This overload skips the polymorphic
        ' List-name check that the other Friend overload performs.
        UpdateItem_Implementation(itemDom, responseDom, instructions, New String(0) {itemID})
    End Sub

    'itemDom is the request with the item to update
    'responseDom receives the result of updating or the error message
    'instructions are additional instructions for updating
    'idsToUpdate contains the ids of the rows to update in DB
    Private Sub UpdateItem_Implementation(ByVal itemDom As XmlDocument, ByVal responseDom As XmlDocument, ByVal instructions As UpdateItemInstructions, ByVal idsToUpdate As String())
        ' instructions must not be Nothing because its flags are read inside the per-row loop. All
        ' three public and Friend entry points pass a non-Nothing object, so this guard concerns
        ' only other callers.
        If instructions Is Nothing Then
            Throw New ArgumentNullException("instructions")
        End If
        Dim requestNode As XmlElement = Me.CCO.XML.GetNotNullRequestItem(itemDom)
        Dim ItemType As ItemTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(requestNode)
        ' doGetItem and serverEvents count as on unless the attribute is exactly "0", so a missing
        ' attribute enables them. unlock is the reverse: it takes effect only for an explicit "1".
        Dim doGetItemAttr As Boolean = requestNode.GetAttribute("doGetItem") <> "0"
        Dim serverEvents As Boolean = requestNode.GetAttribute("serverEvents") <> "0"

        Dim bUnlock As Boolean = String.Equals(requestNode.GetAttribute("unlock"), "1", StringComparison.Ordinal)
        Dim updatableIds As String() = Nothing
        ' GetUpdatableItemsInfo returns one record per matching row, holding the stored
        ' permission, team, locker, lifecycle state, release flag, lifecycle map and
        ' classification, and passes the matching ids back through updatableIds. History and the
        ' permission check use updatableIds, while keyed names, the result, unlock and the final
        ' history use idsToUpdate.
        Dim itemsInfo As UpdatableItemInfo() = ItemType.GetUpdatableItemsInfo( _
            Me.InnDatabase, New ItemCriteria(Me.CCO, "i.[ID]", idsToUpdate), updatableIds)
        ' No row at all means none of the requested ids exist for this type. The exception names
        ' every requested id joined by commas, for example "A1,B2".
        If (0 = itemsInfo.Length) Then
            Throw ItemNotFoundException.Create(Me.CCO.ErrorLookup, _
                New FailedItemDetails(ItemType.Name, CriteriaType.Id, String.Join(",", idsToUpdate)))
        End If
        Dim requestToVersionOnUpdateDom As XmlDocument = Me.CreateXMLDocument()

        'processing properties, that received differently from earlier relase - now through "fld"  
        ClassStructure.ConvertForCompatibility(requestNode, Me.CCO)
        ' class_path and form_classification are rewritten in the request before
        ' ValidateClassification runs and before any property value is read below.
        ClassStructure.ConvertClassSpecificProperty(requestNode, "class_path", Me.CCO)
        ClassStructure.ConvertClassSpecificProperty(requestNode, "form_classification", Me.CCO)
        ' A Nothing result skips the whole classification branch in the loop. A non-Nothing value
        ' selects the default lifecycle map looked up next.
        Dim validClassification As String = ItemType.ValidateClassification(Me.CCO, requestNode)


        ' The map is looked up once for the requested classification and compared with each row's
        ' stored map. Because it lives outside the loop, a replacement made for one row stays in
        ' effect for the rows after it.
        Dim defaultLCMap As LCMapInfo = ItemType.GetDefaultLCMap(Me.CCO, validClassification)

        Dim currentClassification As String = validClassification

        'Server events
        If Me.CCO.ApplyItem.ExecuteOnXxxServerEvent(itemDom, ItemType.Id, "onUpdate", responseDom) Then
            ' When the onUpdate check returns True, the method stops here, before history,
            ' permissions and any DB write; responseDom then holds whatever that call put there.
            Exit Sub
        End If
        ' set attribute '@doGetItem' value to '0' in satement below if item type has attribute 'new_version' is set us no
        Me.CCO.Utilities.SetDoGetItemAttribute(requestNode)

        ' History is opened only for the ids that matched in the database, and before the
        ' permission check, so a denied update has already been announced to history.
        Me.CCO.history.BeforeAction(HistorableActions.Update, ItemType, updatableIds)

        ' With IgnorePermissions the can_update check is skipped. Otherwise GetPermissions fills
        ' responseDom on denial and the method returns without writing any row.
        If Not instructions.IgnorePermissions AndAlso Not Me.CCO.Permissions.GetPermissions(ItemType, updatableIds, "can_update", responseDom) Then
            Exit Sub
        End If

        Dim Query As String
        Query = Nothing

        ' Set per row only for relationship types and read only when ItemType.Is_relationship is
        ' true, so for other types its value never matters. makeVersionable is passed on to
        ' AfterItemTypeUpdate.
        Dim allowHardFloatDynRelLink As Boolean
        Dim makeVersionable As Boolean

        Dim fcid As Integer = 0


        ' One pass per matching row. Several steps inside return early or throw, so rows handled
        ' in earlier passes have already been written to the table by then.
        For fcid = 0 To itemsInfo.Length - 1

            ' Receives flags from BeforePropertyUpdate, where rebuild_keyed_name is the only key
            ' added, and is read by AfterPropertyUpdate for the same row.
            Dim fillProp As New Hashtable 'properties gotten from items
            Dim lstSrsDataSources As ArrayList
            Dim dataSource As String
            Dim oldDefaultLCMap As LCMapInfo
            Dim itemInfo As UpdatableItemInfo = itemsInfo(fcid)
            Dim itemId As String = itemInfo.id
            ' itemLockId holds the row's stored permission_id. It is the fallback and comparison
            ' value when the request's permission_id is examined below.
            Dim itemLockId As String = itemInfo.permission_id
            Dim itemTeamId As String = itemInfo.team_id
            Dim itemLockedByID As String = itemInfo.locked_by_id
            Dim currentState As String = itemInfo.current_state
            Dim isRelease As Boolean = itemInfo.set_is_released
            ' setCanAccess with canAccessID, and setTeamId with canAccessName, carry permission
            ' and team changes found for this row. They reach updateRelationshipsPerms after the
            ' row and its relationships are written.
            Dim setCanAccess As Boolean = False
            Dim canAccessID As String = Nothing
            Dim setTeamId As Boolean = False
            Dim canAccessName As String = Nothing
            Dim changeDefaultLCS As Boolean = False


            'determine current and old lifecylce maps
            Dim oldLCMId As String = itemInfo.old_default_lcm_id
            ' Reset for each row; it stays Nothing when the row has no stored lifecycle map id.
            oldDefaultLCMap = Nothing

            If Not String.IsNullOrEmpty(oldLCMId) Then
                oldDefaultLCMap = Me.CCO.Cache.GetLCMapFromCache(oldLCMId)
            End If
            'process classification
            If validClassification IsNot Nothing Then
                Dim itemClassification As String = itemInfo.classification
                ' changeDefaultLCS is true when exactly one of the old and new maps exists, or
                ' when both exist with different ids. Example: old M1 and new M2 gives true; both
                ' M1 gives false; neither map gives false.
                changeDefaultLCS = (oldDefaultLCMap Is Nothing AndAlso defaultLCMap IsNot Nothing) OrElse _
                     (oldDefaultLCMap IsNot Nothing AndAlso defaultLCMap Is Nothing) OrElse (oldDefaultLCMap IsNot Nothing AndAlso defaultLCMap IsNot Nothing AndAlso Not oldDefaultLCMap.Id = defaultLCMap.Id)
                ' A map switch is allowed only while the item is still in the old map's start
                ' state. Example: start state S0 with current state S3 throws
                ' ClassificationCannotBeChangedException, naming the classification property and
                ' the requested value.
                If changeDefaultLCS _
                   AndAlso Not oldDefaultLCMap Is Nothing _
                   AndAlso oldDefaultLCMap.StartStateID <> currentState Then
                    Throw ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(ClassificationCannotBeChangedException), _
                        New FailedItemDetails(ItemType.Name, CriteriaType.Id, itemId, _
                        New FailedPropertyDetails() {New FailedPropertyDetails(Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, "classification"), validClassification)}, requestNode), _
                        Nothing, Me.CCO.XML)
                End If

                ' itemClassInfo resolves the requested classification and itemClassInfoFromDB the
                ' stored one, each to a class-structure node.
                Dim itemClassInfo As ClassStructureItem = ItemType.ClassStructure.Item(validClassification)
                Dim itemClassInfoFromDB As ClassStructureItem = ItemType.LCMapIDs.classStructure.Item(itemClassification)

                ' changeClassStructure is false only when the stored classification resolves to a
                ' node with the same ClassFullName as the requested one, so a stored
                ' classification that does not resolve also counts as a change.
                Dim changeClassStructure As Boolean = Not (itemClassInfoFromDB IsNot Nothing AndAlso itemClassInfo.ClassFullName = itemClassInfoFromDB.ClassFullName)

                'ensure that user is accessible in new classification
                If changeDefaultLCS OrElse changeClassStructure Then
                    ' Moving to another map or class node requires add rights in the new
                    ' classification. The return value of HasCanAdd is not used here.
                    ItemType.HasCanAdd(Me.CCO, requestNode, validClassification, True)
                End If

                ' When the item moves to a new map that has a start state, that state's
                ' permission, if set, becomes the one to apply. setCanAccess then makes the
                ' request's own permission_id value ignored below.
                If changeDefaultLCS _
                   AndAlso Not defaultLCMap Is Nothing _
                   AndAlso Not String.IsNullOrEmpty(defaultLCMap.StartStateID) Then
                    Dim lcsInfo As LCSInfo = Me.CCO.Cache.GetLCSFromCache_New(defaultLCMap.StartStateID)
                    If Not lcsInfo Is Nothing Then
                        If Not String.IsNullOrEmpty(lcsInfo.State_permission_id) Then
                            canAccessID = lcsInfo.State_permission_id
                            setCanAccess = True
                        End If
                    End If

                End If
            End If
            'if item versioable - then no release state can be assigning
            If Not ItemType.Is_versionable Then
                ' Only non-versionable types get this. A released item whose map changes loses the
                ' released flag for the rest of this row. A released item whose map stays the
                ' same, but which is not in the old start state, is sent back to that start state.
                If isRelease Then
                    If changeDefaultLCS Then
                        isRelease = False
                    Else
                        'preconditions: itm is not versionable and changeDefaultLCS==false
                        'if we want change state and assign cur state is release at the same time
                        If Not oldDefaultLCMap Is Nothing AndAlso (Not oldDefaultLCMap.StartStateID = currentState) Then
                            ' Reusing the old map makes the later SetItemState move the row back
                            ' to the old map's start state, recorded as ResetLifeCycleState.
                            ' defaultLCMap is shared across rows, so later rows also compare
                            ' against this old map.
                            changeDefaultLCS = True
                            defaultLCMap = oldDefaultLCMap
                        End If
                    End If
                End If
            End If
            Dim relInfo As UpdatableRelationshipInfo = Nothing
            ' For relationship types each record is an UpdatableRelationshipInfo, so the cast
            ' gives access to the stored behavior and related_id.
            If ItemType.Is_relationship Then
                relInfo = DirectCast(itemInfo, UpdatableRelationshipInfo)
                Dim relBehaviorDB As String = relInfo.behavior
                ' Example: the request omits behavior and the DB holds hard_float, giving True.
                ' The request sends fixed while the DB holds float, giving False, because a sent
                ' behavior always wins over the stored one.
                Dim relBehaviorToSet As String = GetItemProperty(requestNode, "behavior")
                'related item is hard linked if behavior is "float" or "hard_float"
                '(the value stored in DB is used when behavior is not set)
                allowHardFloatDynRelLink = (String.IsNullOrEmpty(relBehaviorToSet) AndAlso _
                        (String.Equals(relBehaviorDB, "float", StringComparison.Ordinal) OrElse String.Equals(relBehaviorDB, "hard_float", StringComparison.Ordinal))) _
                    OrElse String.Equals(relBehaviorToSet, "float", StringComparison.Ordinal) _
                    OrElse String.Equals(relBehaviorToSet, "hard_float", StringComparison.Ordinal)
            End If

            ' isLocked is given the stored locked_by_id. A False result throws
            ' ItemIsNotLockedException before any versioning or write happens for this row.
            If Not Me.CCO.LockUnlock.isLocked(ItemType, itemId, itemLockedByID) Then
                Throw ItemIsNotLockedException.Create(Me.CCO.ErrorLookup, New FailedItemDetails(ItemType.Name, CriteriaType.Id, itemId))
            End If

            'check new version
            If instructions.AllowDoVersion AndAlso ItemType.DoVersionOnUpdate(itemInfo, requestNode, Me.CCO.XML) Then
                ' The copy keeps every property sent in the request. action becomes version and
                ' version_do_unlock is "0", and the original id is unlocked explicitly below.
                requestToVersionOnUpdateDom.LoadXml(requestNode.OuterXml)
                requestToVersionOnUpdateDom.DocumentElement.SetAttribute("action", "version")
                requestToVersionOnUpdateDom.DocumentElement.SetAttribute("version_do_unlock", "0")

                Me.CCO.VersionItem.VersionItem(requestToVersionOnUpdateDom, responseDom)
                Dim itemOfVersioningResult As XmlElement = Me.CCO.XML.GetNotNullResponseItem(responseDom)
                ' The id read from the versioning response belongs to the new version, and it, not
                ' itemId, is what the client gets back.
                Dim id As String = Me.CCO.XML.GetNotEmptyId(itemOfVersioningResult)

                ' Only a row that had a locker is unlocked, so an original with an empty
                ' locked_by_id gets no unlock call.
                If Not String.IsNullOrEmpty(itemInfo.locked_by_id) Then
                    ' Exec DoUnLock only for itm has lock:
                    Me.CCO.LockUnlock.UnlockItem(ItemType, itemId, Nothing)
                End If

                If doGetItemAttr Then
                    ' The get for the new version replaces responseDom, and the request's
                    ' serverEvents choice is carried into it as "1" or "0".
                    requestToVersionOnUpdateDom.LoadXml("<Item type='" & ItemType.Name & "' id='" & id & "'  serverEvents='" & CStr(IIf(serverEvents, "1", "0")) & "' />")
                    Me.CCO.GetItem.GetItem(requestToVersionOnUpdateDom, responseDom)
                    If XML.HasAnyFault(responseDom) Then
                        ' A fault with a zero code gets the general server fault code. Any fault
                        ' then ends the call, with responseDom left as the get filled it.
                        If XML.HasZeroFault(responseDom) Then
                            XML.SetFaultCode(responseDom, FaultCodes.Aras_GeneralServerFault)
                        End If
                        'response dom already filled in by onBeforeGet server event
                        Exit Sub
                    End If
                Else
                    ' Without doGetItem the reply is a bare Item element holding the type name and
                    ' the new version's id.
                    responseDom.LoadXml("<Item type='" & ItemType.Name & "' id='" & id & "' />")
                End If
                Exit Sub
            End If

            ' onBeforeUpdate runs once per row, after the lock check and before any property value
            ' is read from the request below. A False return leaves its error in responseDom and
            ' stops the whole call.
            If serverEvents Then
                'servermethods: onBeforeUpdate
                'in the case of error message in last param - "itemDom" or "responseDom"
                If Not Me.CCO.ApplyItem.ExecuteServerEvent(itemDom, responseDom, ItemType.Id, "onBeforeUpdate") Then
                    Exit Sub
                End If
            End If

            ' When no start-state permission applies: an is_null or empty permission_id keeps the
            ' stored one, and a different value sets setCanAccess. Example: stored P1 and
            ' requested P2 gives canAccessID P2 with setCanAccess True; requested P1 gives no
            ' change.
            If Not setCanAccess Then
                canAccessID = GetItemProperty(requestNode, "permission_id")
                If Me.IsItemPropertyNull(requestNode, "permission_id") OrElse String.IsNullOrEmpty(canAccessID) Then

                    canAccessID = itemLockId
                ElseIf canAccessID <> itemLockId Then
                    setCanAccess = True
                End If
            End If

            ' ml_string values are moved within the request to the node of the required
            ' translation. The column loop below skips ml_string properties altogether.
            Dim actualProperties As PropertiesList = ItemType.GetProperties(Me.CCO)
            For i2 As Integer = 0 To actualProperties.Count - 1
                Dim prop As PropertyInfo = actualProperties.Item(i2)
                If prop.Data_type = InnovatorDataType.ml_string_ Then
                    I18NHelper.MoveMLPropNdToRequiredTranslationPropNd(requestNode, prop.Name, actualProperties)
                End If
            Next

            ' collecting data for makes "other" (Property, ActionType, ItemType...) processing.

            'fillProp - specification properties for after updating precessing

            Dim retMD5Params() As Object = New Object(2) {}
            ' Type-specific pre-update helpers run before the row itself is written. The ItemType,
            ' RelationshipType, Property and Allowed Permission helpers load a fault into the
            ' scratch document, which is checked right after this chain.
            If String.Equals(ItemType.Name, "ItemType", StringComparison.Ordinal) Then
                BeforeItemTypeUpdate(requestNode, itemId, requestToVersionOnUpdateDom)
            ElseIf String.Equals(ItemType.Name, "RelationshipType", StringComparison.Ordinal) Then
                BeforeRelationshipTypeUpdate(requestNode, itemId, requestToVersionOnUpdateDom)
            ElseIf String.Equals(ItemType.Name, "Property", StringComparison.Ordinal) Then
                ' SetMD5Permissin fills retMD5Params with table name, property name and a flag
                ' that is set only when data_type switches to or from md5. A switch away (False)
                ' removes the column protection here, before the type change; a switch to md5 adds
                ' it only after the row update.
                Me.SetMD5Permissin(ItemType, requestNode, itemId, retMD5Params)
                If Not retMD5Params(2) Is Nothing And Not CBool(retMD5Params(2)) Then 'if md5 property is set to 'false'
                    Me.InnDatabase.RemoveMd5ColumnProtection(CStr(retMD5Params(0)), CStr(retMD5Params(1)))
                End If
                BeforePropertyUpdate(requestNode, itemId, instructions, fillProp, requestToVersionOnUpdateDom)
            ElseIf String.Equals(ItemType.Name, "Allowed Permission", StringComparison.Ordinal) Then
                BeforeAllowedPermissionUpdate(requestNode, requestToVersionOnUpdateDom)
            ElseIf String.Equals(ItemType.Name, "Access", StringComparison.Ordinal) Then
                ' Access and ItemType Life Cycle items only get request adjustments here and have
                ' no matching post-update step.
                Utilities.setCanDiscoverPeopertyForAccessIfNeed(requestNode)
            ElseIf String.Equals(ItemType.Name, "ItemType Life Cycle", StringComparison.Ordinal) Then
                Me.CCO.Utilities.beforeItemTypeLifeCycleSave(requestNode)
            End If
            ' Only faults from the helpers above stop the call at this point; responseDom receives
            ' a copy of that fault document.
            If XML.HasAnyFault(requestToVersionOnUpdateDom) Then
                'it is the place - for example - we have some error
                XML.CopyXmlDocument(responseDom, requestToVersionOnUpdateDom)
                Exit Sub
            End If

            ' The property list is read again after the helpers, so the loop below works from the
            ' list as it stands once they have run.
            actualProperties = ItemType.GetProperties(Me.CCO)
            Dim inputParams As New InnovatorDBCommandParameterCollection

            'collect properties, check class hierarchy corectness and corect class_path if system props

            dataSource = Me.CCO.XML.GetItemProperty(requestNode, "classification")
            ' Properties whose class path does not fit the requested classification are cleared
            ' from the request before values are read, so they never become UPDATE parameters.
            ClassStructure.ClearPropsWithWrongClassPath(Me.CCO.XML, requestNode, dataSource, actualProperties, ItemType.ClassStructure)
            ClassStructure.UpdatePropertyWithWrongClassPath(Me.CCO, requestNode)

            ' Collects column clauses for hard-linked item properties. Their value is computed by
            ' a sub-select inside the UPDATE instead of being bound as a parameter.
            lstSrsDataSources = New ArrayList      ' array is filled by dataspurce sqlquery for versionable item
            Dim sqlQueryParameters As New InnovatorDBCommandParameterCollection
            For i3 As Integer = 0 To actualProperties.Count - 1
                Dim prop As PropertyInfo = actualProperties.Item(i3)
                Dim propDataType As InnovatorDataType = prop.Data_type
                Dim propName As String = prop.Name
                Dim propXPath As String = prop.Xpath
                ' relationship_id is read even when it is marked not updatable, so that a
                ' RelationshipType request sending a different relationship_id can be rejected
                ' below.
                Dim takesPartinGetProcess As Boolean = (String.Equals(propName, "relationship_id", StringComparison.Ordinal))

                'no need checks "is_required + Default_value" - using update process
                Select Case propDataType
                    ' federated, foreign and ml_string properties never become UPDATE parameters
                    ' in this loop.
                    Case InnovatorDataType.federated_
                        'no need process this prop
                        Continue For
                    Case InnovatorDataType.foreign_
                        'no need process this prop
                        Continue For

                    Case InnovatorDataType.ml_string_
                        'no need process this prop
                        Continue For
                    Case Else
                        ' A not-updatable property produces no parameter, so its column keeps the
                        ' stored value whatever the request sent.
                        If prop.Not_Updatable AndAlso Not takesPartinGetProcess Then
                            'property can't be updated
                        Else
                            'skip property which is explicitly not null but has no value
                            Dim skipProperty As Boolean = requestNode.SelectSingleNode(propXPath + "[@is_null='0' and string(.)='']") IsNot Nothing
                            ' Example: <name is_null='0'></name> is skipped entirely, so the
                            ' column keeps its stored value instead of becoming NULL.
                            If skipProperty Then
                                Continue For
                            End If

                            'read value, calculate inner 
                            Dim propValue As String = Nothing
                            ' When valueIsNull is False and propValue stays Nothing, no parameter
                            ' is added (see the isNull logic further down), so the column is left
                            ' as stored.
                            Dim valueIsNull As Boolean = IsItemPropertyNull(requestNode, propXPath)
                            'next var is for displaying/comparing value locale-independ.
                            Dim dateTimePresentInLoc As Boolean = False
                            Dim dateInInnTime As DateTime = Nothing
                            Dim floatNumberStrPresent As Boolean = False
                            Dim numberStrPresent As Boolean = False
                            Dim decNumberStr As Decimal = Nothing
                            Dim floatNumberStr As Double = Nothing
                            If Not valueIsNull Then
                                If propDataType = InnovatorDataType.item_ Then
                                    propValue = Me.CCO.XML.GetRelId(requestNode, propName)
                                    ' For RelationshipType, relationship_id may be sent but not
                                    ' changed. The stored value is fetched, and any different
                                    ' non-Nothing value ends the call with an error in
                                    ' responseDom.
                                    If String.Equals(ItemType.Name, "RelationshipType", StringComparison.Ordinal) Then
                                        If takesPartinGetProcess Then
                                            Dim storedItemDom As XmlDocument = Me.CCO.GetItem.GetItemById(ItemType.Name, itemId, 0, "", propName)
                                            Dim storedItem As XmlElement = DirectCast(storedItemDom.SelectSingleNode("//Item"), XmlElement)
                                            If storedItem IsNot Nothing Then
                                                Dim storedValue As String = GetItemProperty(storedItem, propName)
                                                If propValue IsNot Nothing AndAlso storedValue <> propValue Then
                                                    Dim errMsg As String = "relationship_id property cannot be modified"
                                                    XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errMsg)
                                                    Exit Sub
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    propValue = GetItemProperty(requestNode, propXPath)
                                End If
                            End If

                            ' A sent major_rev is replaced by the result of ValidateRevision. Any
                            ' fault that call writes into responseDom stops the update.
                            If String.Equals(propName, "major_rev", StringComparison.Ordinal) AndAlso propValue IsNot Nothing Then
                                propValue = Me.CCO.Utilities.ValidateRevision(ItemType, propValue, responseDom)
                                If XML.HasAnyFault(responseDom) Then
                                    Exit Sub
                                End If
                            End If

                            ' A relationship update that omits related_id takes the stored
                            ' related_id, so the column is rewritten with that value, or with the
                            ' current-version sub-select when hard linked.
                            If propValue Is Nothing AndAlso ItemType.Is_relationship AndAlso String.Equals(propName, "related_id", StringComparison.Ordinal) Then
                                propValue = relInfo.related_id
                            End If

                            If propValue IsNot Nothing Then
                                Select Case propDataType
                                    ' Example: "1" stays "1", while "true", "0" or any other text
                                    ' becomes "0".
                                    Case InnovatorDataType.boolean_
                                        'convert value to "1"/"0"
                                        If propValue <> "1" Then
                                            propValue = "0"
                                        End If
                                    ' VB Select cases do not fall through. color_ has an empty
                                    ' branch and keeps "" as a value, unlike color_list_ below.
                                    Case InnovatorDataType.color_
                                    Case InnovatorDataType.color_list_
                                        'If value "" set null
                                        If propValue = "" Then propValue = Nothing : valueIsNull = True
                                    Case InnovatorDataType.date_
                                        'date in protocol, so value can be in any local 
                                        'next write it with convertsion to default (database) zone
                                        dateTimePresentInLoc = True
                                        ' An empty value stores NULL and "__now()" takes the
                                        ' current UTC time. Any other value is parsed in the
                                        ' session time zone, and a parse failure becomes
                                        ' PropertyValueFormatException naming the property and the
                                        ' value.
                                        If propValue = "" Then
                                            'If value "" set null
                                            propValue = Nothing : dateInInnTime = Nothing : valueIsNull = True
                                        ElseIf propValue = "__now()" Then
                                            dateInInnTime = DateTime.UtcNow
                                        ElseIf Not valueIsNull Then
                                            Try
                                                dateInInnTime = Aras.I18NUtils.DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(), propValue)
                                            Catch ex1 As System.FormatException

                                                Dim innEx1 As InnovatorServerException = _
                                                ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(PropertyValueFormatException), _
                                                 ItemType.Name, itemId, _
                                                 Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName), _
                                                 propValue, requestNode, ex1, Me.CCO.XML)

                                                Throw innEx1
                                            End Try
                                        End If
                                    ' Decimal text is parsed with the invariant culture, and the
                                    ' parsed Decimal, not the text, is bound later. Example:
                                    ' "12.5" gives 12.5, while "abc" raises FormatException,
                                    ' rethrown as PropertyValueFormatException.
                                    Case InnovatorDataType.decimal_
                                        'If value "" set null
                                        If propValue = "" Then
                                            propValue = Nothing : valueIsNull = True
                                        Else
                                            'checking conversion and compare values in numeric format
                                            Try
                                                decNumberStr = Convert.ToDecimal(propValue, System.Globalization.NumberFormatInfo.InvariantInfo)
                                                numberStrPresent = True
                                            Catch ex1 As System.FormatException
                                                Dim innEx1 As InnovatorServerException = _
                                                ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(PropertyValueFormatException), _
                                                 ItemType.Name, itemId, _
                                                 Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName), _
                                                 propValue, requestNode, ex1, Me.CCO.XML)

                                                Throw innEx1
                                            Catch ex1 As System.OverflowException
                                                Dim innEx1 As InnovatorServerException = _
                                                ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(PropertyValueOverflowException), _
                                                 ItemType.Name, itemId, _
                                                 Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName), _
                                                 propValue, requestNode, ex1, Me.CCO.XML)

                                                Throw innEx1
                                            End Try
                                        End If

                                    Case InnovatorDataType.filter_list_
                                        'If value "" set null
                                        If propValue = "" Then propValue = Nothing : valueIsNull = True
                                    ' As with decimal, "" means NULL and other text is parsed with
                                    ' the invariant culture. The parsed Double is what gets
                                    ' written, and format or overflow failures are rethrown as the
                                    ' property exceptions.
                                    Case InnovatorDataType.float_
                                        'If value "" set null
                                        If propValue = "" Then
                                            propValue = Nothing : valueIsNull = True
                                        Else
                                            Try
                                                floatNumberStr = Convert.ToDouble(propValue, System.Globalization.NumberFormatInfo.InvariantInfo)
                                                floatNumberStrPresent = True
                                            Catch ex1 As System.FormatException
                                                Dim innEx1 As InnovatorServerException = _
                                                ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(PropertyValueFormatException), _
                                                     ItemType.Name, itemId, _
                                                     Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName), _
                                                     propValue, requestNode, ex1, Me.CCO.XML)

                                                Throw innEx1
                                            Catch ex1 As System.OverflowException
                                                Dim innEx1 As InnovatorServerException = _
                                                ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(PropertyValueOverflowException), _
                                                     ItemType.Name, itemId, _
                                                     Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName), _
                                                     propValue, requestNode, ex1, Me.CCO.XML)

                                                Throw innEx1
                                            End Try
                                        End If

                                    Case InnovatorDataType.formatted_text_
                                    Case InnovatorDataType.image_
                                        'If value "" set null
                                        If propValue = "" Then propValue = Nothing : valueIsNull = True
                                    ' Integers are only validated: the Convert.ToInt32 result is
                                    ' discarded and the text itself is bound later. Example:
                                    ' "2147483648" exceeds Int32 and raises
                                    ' PropertyValueOverflowException.
                                    Case InnovatorDataType.integer_
                                        'If value "" set null
                                        If propValue = "" Then
                                            propValue = Nothing : valueIsNull = True
                                        Else
                                            Try
                                                Convert.ToInt32(propValue, System.Globalization.NumberFormatInfo.InvariantInfo)
                                            Catch ex1 As System.FormatException
                                                Dim innEx1 As InnovatorServerException = _
                                                    ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(PropertyValueFormatException), _
                                                     ItemType.Name, itemId, _
                                                     Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName), _
                                                     propValue, requestNode, ex1, Me.CCO.XML)

                                                Throw innEx1
                                            Catch ex1 As System.OverflowException
                                                Dim innEx1 As InnovatorServerException = _
                                                    ServerExceptionFactory.Create(Me.CCO.ErrorLookup, GetType(PropertyValueOverflowException), _
                                                     ItemType.Name, itemId, _
                                                     Me.CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName), _
                                                     propValue, requestNode, ex1, Me.CCO.XML)

                                                Throw innEx1
                                            End Try
                                        End If
                                    ' permission_id always takes canAccessID, which already
                                    ' combines the request value, the stored value and any
                                    ' start-state permission.
                                    Case InnovatorDataType.item_
                                        If propName = "permission_id" Then
                                            propValue = canAccessID
                                        End If
                                        ' A team_id differing from the stored one sets setTeamId.
                                        ' canAccessName receives the new team id, or Nothing when
                                        ' it is "".
                                        If propName = "team_id" Then
                                            If propValue <> itemTeamId Then
                                                canAccessName = CStr(IIf(propValue.Length = 0, Nothing, propValue))
                                                setTeamId = True
                                            End If
                                        End If
                                        'If value "" set null
                                        If propValue = "" Then propValue = Nothing : valueIsNull = True
                                        'is property hard link
                                        Dim isHardLink As Boolean = (prop.Item_behavior = "float")
                                        ' For a relationship's related_id, the link kind comes
                                        ' from behavior (allowHardFloatDynRelLink) instead of the
                                        ' property's own Item_behavior.
                                        If ItemType.Is_relationship AndAlso propName = "related_id" Then
                                            isHardLink = allowHardFloatDynRelLink
                                        End If
                                        'if property is hard link then value is the current version of the referenced item
                                        If isHardLink AndAlso Not String.IsNullOrEmpty(prop.Data_source) Then
                                            ' A hard link to a versionable type always points at
                                            ' the current version. The clause selects the row
                                            ' sharing the sent item's CONFIG_ID with IS_CURRENT
                                            ' set to 1, for example related_id=(SELECT [ID] FROM t
                                            ' WHERE [CONFIG_ID]=(SELECT [CONFIG_ID] FROM t WHERE
                                            ' [ID]=@related_id) AND
                                            ' [IS_CURRENT]=@is_current_related_id).
                                            Dim srcItemType As ItemTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, prop.Data_source)
                                            If srcItemType.Is_versionable AndAlso Not valueIsNull Then

                                                Query = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                                                         "SELECT [ID] FROM {0} WHERE [CONFIG_ID]=(SELECT [CONFIG_ID] FROM {0} WHERE [ID]=@{1}) AND [IS_CURRENT]=@is_current_{1}", srcItemType.TableName(Me.InnDatabase), propName)

                                                Dim srcTable As Integer = lstSrsDataSources.Add(New InnovatorDBColumnClause _
                                                           (propName, Query, New InnovatorDBCommandParameterCollection))
                                                DirectCast(lstSrsDataSources(srcTable), InnovatorDBColumnClause).SQLClauseParameters.Add("@" & propName, InnovatorDataType.item_, propValue)
                                                DirectCast(lstSrsDataSources(srcTable), InnovatorDBColumnClause).SQLClauseParameters.Add("@is_current_" & propName, InnovatorDataType.boolean_, "1")

                                                ' the column value is set by the clause in updating query
                                                propValue = Nothing
                                            End If
                                        End If
                                    Case InnovatorDataType.list_
                                        ' A non-empty behavior must match
                                        ' Constants.PossibleRelationshipBehaviors, and a mismatch
                                        ' stops with an error in responseDom. An empty behavior
                                        ' stays "", whereas any other list property turns "" into
                                        ' NULL.
                                        If propName = "behavior" AndAlso propValue <> "" Then
                                            If Not Constants.PossibleRelationshipBehaviors.IsMatch(propValue) Then

                                                Dim _error As String = Me.CCO.ErrorLookup.Lookup("UpdateItemEx_BehaviorPropInvalid", _
                                                                                ItemType.Name)
                                                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, _
                                                                    _error, "UpdateItem: UpdateItemEx: Wrong behavior is specified for " + ItemType.Name + ".behavior : """ + propValue + """")
                                                Exit Sub
                                            End If

                                        ElseIf propName <> "behavior" AndAlso propValue = String.Empty Then
                                            propValue = Nothing
                                            valueIsNull = True
                                        End If

                                    Case InnovatorDataType.md5_
                                        If propValue = "" Then propValue = Nothing : valueIsNull = True
                                    Case InnovatorDataType.sequence_
                                        ' A sent sequence value is dropped. With propValue Nothing
                                        ' and valueIsNull False, no parameter is added, so the
                                        ' stored sequence value remains.
                                        propValue = Nothing
                                    Case InnovatorDataType.string_
                                        ' Only string properties get the pattern check, and it
                                        ' runs on the value as sent.
                                        Me.CCO.Utilities.TestForPatternMistmatch(ItemType, prop, propValue)
                                    Case InnovatorDataType.text_
                                    Case InnovatorDataType.mv_list_
                                        ' An empty mv_list value without nested Item children
                                        ' means NULL. Otherwise the list named by Data_source
                                        ' converts the property's nested items into the single
                                        ' value stored in the column.
                                        Dim values As XmlNodeList = requestNode.SelectNodes(propXPath + "/Item")
                                        If propValue = String.Empty AndAlso values.Count = 0 Then
                                            propValue = Nothing
                                            valueIsNull = True
                                        Else
                                            Dim mvList As ListInfo = Me.CCO.Cache.GetListFromCache(prop.Data_source, CriteriaType.Id)
                                            propValue = mvList.MVList.ConvertToSaveInDB(prop.XmlElement(requestNode, False), Me.CCO)
                                        End If
                                    Case Else
                                End Select
                            End If

                            ' isNull here means "add a parameter", not "the value is NULL". The
                            ' order is: explicit null gives DBNull, then a parsed date, Double or
                            ' Decimal, then the text; when none applies, nothing is added.
                            ' Example: a decimal "12.50" is bound as a Decimal, while a
                            ' hard-linked item adds none because its value moved into a
                            ' sub-select.
                            Dim isNull As Boolean = True
                            Dim writeValue As Object = DBNull.Value
                            If valueIsNull Then
                                writeValue = DBNull.Value
                            ElseIf dateTimePresentInLoc Then
                                writeValue = dateInInnTime
                            ElseIf floatNumberStrPresent Then
                                writeValue = floatNumberStr
                            ElseIf numberStrPresent Then
                                writeValue = decNumberStr
                            ElseIf Not propValue Is Nothing Then
                                writeValue = propValue
                            Else
                                isNull = False
                            End If
                            If isNull Then
                                ' The parameter name is "@" plus the property name. The UPDATE
                                ' builder below strips the "@" to get the column name, so
                                ' parameter names must match column names.
                                Dim paramName As String = "@" & propName
                                inputParams.Add(paramName, propDataType).Value = writeValue
                            End If
                        End If
                End Select
            Next

            'instance_data is not updated by this request
            Dim inputModifiedParamIndex As InnovatorDBCommandParameter = inputParams("@instance_data")
            If inputModifiedParamIndex IsNot Nothing Then
                inputParams.Remove(inputModifiedParamIndex)
            End If
            ' Every row update sets modified_on to the current UTC time and modified_by_id to the
            ' calling user.
            inputParams.Add("@modified_on", InnovatorDataType.date_, DateTime.UtcNow)
            inputParams.Add("@modified_by_id", InnovatorDataType.item_, Me.CCO.Variables.GetUserID())
            ' Applies only to Property items whose collected data_type parameter is ml_string;
            ' HandleUnchangebleProps then adjusts the collected parameters.
            If (ItemType.Name = "Property" AndAlso
                inputParams("@data_type") IsNot Nothing AndAlso
                CStr(inputParams("@data_type").Value) = "ml_string"
                ) Then
                I18NHelper.HandleUnchangebleProps(inputParams)
            End If


            ' THIS IS PARTS FOR CONVERT RELEASED ITEM FROM REVISION PREVERSION MODE TO MAJER_VER MODE (SET EFF_DATE AFTER REV)
            Dim copyID As String = requestNode.GetAttribute("oldId")
            ' A non-empty oldId marks the request as a copy of another row, and for such copies a
            ' sent release_date is never written.
            inputModifiedParamIndex = inputParams("@release_date")
            If copyID.Length > 0 AndAlso inputModifiedParamIndex IsNot Nothing Then
                inputParams.Remove(inputModifiedParamIndex)
                inputModifiedParamIndex = Nothing
            End If
            ' efDatePresent and efDate capture a non-null effective_date sent in this update.
            ' Without an @effective_date parameter, none of the effective-date rules below run.
            inputModifiedParamIndex = inputParams("@effective_date")
            Dim efDatePresent As Boolean
            Dim efDate As DateTime
            If Not inputModifiedParamIndex Is Nothing Then
                If Not IsDBNull(inputModifiedParamIndex.Value) Then
                    efDate = CDate(inputModifiedParamIndex.Value)
                    efDatePresent = True
                Else
                    efDatePresent = False
                End If

                ' For copies, the stored major_rev and effective_date come from the source row
                ' named by oldId, and a missing source row ends the call with an error.
                ' Milliseconds are stripped from the stored date so that the comparison ignores
                ' them.
                If copyID.Length > 0 Then
                    Dim verMajorRev As String
                    Dim verEffDate As DateTime
                    Dim verPresentEffDate As Boolean
                    Dim inputEqualDB As Boolean

                    Query = "SELECT [major_rev], " & vbCrLf & "       [effective_date] " & vbCrLf & "FROM   " & Me.InnDatabase.GetTableName(ItemType.Instance_data) & vbCrLf & "WHERE  [id] = @id "
                    sqlQueryParameters.Clear()
                    sqlQueryParameters.Add("@id", InnovatorDataType.item_, copyID)
                    Dim origData As InnovatorDataSet = Me.InnDatabase.ExecuteSelectCommand(Query, sqlQueryParameters)
                    If origData.Eof Then
                        Dim _error As String = Me.CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", _
                                                                        ItemType.Name)
                        XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, _
                                            _error, "UpdateItem: UpdateItemEx: " & ItemType.Name & " not found")
                        Exit Sub
                    End If
                    verMajorRev = CStr(origData("major_rev", ""))
                    verPresentEffDate = Not origData.IsNull("effective_date")
                    If verPresentEffDate Then
                        verEffDate = CDate(origData("effective_date"))
                        verEffDate = verEffDate.AddMilliseconds(-verEffDate.Millisecond)

                    End If

                    Dim inputMajorRev As String = Nothing
                    Dim inputInModifiedParamIndex As InnovatorDBCommandParameter = inputParams("@major_rev")
                    If inputInModifiedParamIndex IsNot Nothing AndAlso Not IsDBNull(inputInModifiedParamIndex.Value) Then
                        'major_rev value can be non existent into DBvalues(const property), but must present in inputDB values
                        inputMajorRev = CStr(inputInModifiedParamIndex.Value)
                    End If

                    ' inputEqualDB becomes True only when major_rev differs from the source row
                    ' and the effective dates agree, either both absent or equal; @effective_date
                    ' is then dropped. Example: source rev A with no date and input rev B with no
                    ' date gives True; the same rev A gives False.
                    If inputMajorRev <> verMajorRev Then
                        If (verPresentEffDate OrElse efDatePresent) AndAlso
                            (Not verPresentEffDate OrElse Not efDatePresent OrElse (verEffDate <> efDate)) _
                            Then
                            inputEqualDB = False
                        Else
                            inputEqualDB = True
                            inputParams.Remove(inputModifiedParamIndex)
                        End If
                    Else
                        inputEqualDB = False
                    End If
                    ' The release flag is read from this row (itemId, not oldId), with the
                    ' null-replacement function from sqlNull mapping a NULL flag to "0".
                    If Not inputEqualDB Then
                        ' if record is released - then effective date must be modified to current_time,
                        ' else effective date = infinity (after db_nul initialization )
                        Query = ("SELECT {0}([is_released], '0') AS [is_released] FROM {1} WHERE id=@id")
                        Dim sql As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, Query, Me.InnDatabase.sqlNull(), Me.InnDatabase.GetTableName(ItemType.Instance_data))
                        sqlQueryParameters.Clear()
                        sqlQueryParameters.Add("@id", InnovatorDataType.item_, itemId)

                        origData = Me.InnDatabase.ExecuteSelectCommand(sql, sqlQueryParameters)
                        If origData.Eof Then
                            Dim _error As String = Me.CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", ItemType.Name)
                            XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, _error)
                            Exit Sub
                        End If

                        ' On a released row, a missing effective date becomes the current UTC
                        ' time, and a sent date before today's UTC date throws LessThanToday.
                        ' Unreleased rows accept any value.
                        If CStr(origData("is_released")) = "1" Then
                            'item is release, so effective_date must be current time if need
                            If Not efDatePresent Then
                                inputModifiedParamIndex.Value = DateTime.UtcNow
                            Else
                                'value of effective date must not predate today
                                If efDate < DateTime.UtcNow.Date Then
                                    'return error
                                    Throw InvalidEffectiveDateValueException.Create(Me.CCO.ErrorLookup, _
                                            InvalidEffectiveDateValueException.FailureReason.LessThanToday, _
                                                efDate, New FailedItemDetails(requestNode))
                                End If
                            End If
                        Else
                            'item is UNreleased, so there are no constraints to value of effective_date 
                        End If
                    End If
                Else
                    'item not copied - allow user modification of effective_date field
                    If isRelease Then
                        'if new value (given from client) is less than current value - can only if <= current Date
                        Query = "SELECT [release_date], [effective_date] FROM " + InnDatabase.GetTableName(ItemType.Instance_data) + " WHERE [id]=@id"
                        ' Released rows that are not copies: a NULL effective date is refused.
                        ' With no stored release_date the date must not precede today; otherwise a
                        ' changed date must not precede the release date.
                        sqlQueryParameters.Clear()
                        sqlQueryParameters.Add("@id", InnovatorDataType.item_, itemId)
                        Dim origData As InnovatorDataSet = Me.InnDatabase.ExecuteSelectCommand(Query, sqlQueryParameters)

                        If origData.Eof Then
                            Dim _error As String = Me.CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", _
                                                                        ItemType.Name)
                            XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, _
                                                _error, "UpdateItem: UpdateItemEx: " & ItemType.Name & " not found")
                            Exit Sub
                        End If

                        ' verEffDateNotPresent is True when the stored release_date is NULL; it
                        ' selects which of the two date rules applies.
                        Dim verEffDateNotPresent As Boolean = origData.IsNull("release_date")
                        Dim verEffDate As DateTime
                        verEffDate = CDate(origData("effective_date", Nothing))
                        verEffDate = verEffDate.AddMilliseconds(-verEffDate.Millisecond)

                        ' A released row cannot get a NULL effective date; this case is thrown as
                        ' NotImplementedException carrying that message.
                        If Not efDatePresent Then
                            'item is released, so effective date must be not null
                            Throw New NotImplementedException("Item is in ""is_released"" state and new effective_date value is NULL")

                        Else
                            'item state validation.
                            Dim errRet As Boolean = False
                            Dim errReason As InvalidEffectiveDateValueException.FailureReason
                            If verEffDateNotPresent Then
                                If efDate < DateTime.UtcNow.Date Then
                                    errReason = InvalidEffectiveDateValueException.FailureReason.LessThanToday
                                    errRet = True
                                End If
                            Else
                                'effective date changed for released item must not predate release date
                                Dim verRelDtInt As DateTime = CDate(origData("release_date"))
                                verRelDtInt = verRelDtInt.AddMilliseconds(-verRelDtInt.Millisecond)

                                ' Example: stored release date R and stored effective date E.
                                ' Sending E again passes even when E is before R, while any other
                                ' date earlier than R fails with LessThanReleaseDate.
                                If (efDate <> verEffDate AndAlso efDate < verRelDtInt) Then
                                    errReason = InvalidEffectiveDateValueException.FailureReason.LessThanReleaseDate
                                    errRet = True
                                End If
                            End If
                            If errRet Then
                                Throw InvalidEffectiveDateValueException.Create(Me.CCO.ErrorLookup, errReason, efDate, _
                                    New FailedItemDetails(requestNode))

                            End If
                        End If
                    End If
                End If
            End If

            ' The statement is built from parameter names in order: each "@name" becomes
            ' "name=@name", for example "UPDATE t SET name=@name, modified_on=@modified_on ...
            ' WHERE [id]=@id". The SET list is never empty because modified_on is always present.
            Query = ("UPDATE " + Me.InnDatabase.GetTableName(ItemType.Instance_data) + " SET")
            Dim appended As Boolean = False

            For i3 As Integer = 0 To inputParams.Count - 1
                If appended Then Query &= ","
                appended = True
                Query &= String.Format(System.Globalization.CultureInfo.InvariantCulture, " {0}={1}", inputParams(i3).Name.Substring(1), inputParams.Item(i3).Name)
            Next

            ' Each hard-link clause adds "column=(sub-select)", and its own parameters are
            ' appended after the first loop has run, so they never produce a "name=@name" pair.
            For Each clause As InnovatorDBColumnClause In lstSrsDataSources
                If appended Then Query &= ","
                appended = True
                Query &= String.Format(System.Globalization.CultureInfo.InvariantCulture, " {0}=({1})", clause.ColumnName, clause.SQLClause)
                For j As Integer = 0 To clause.SQLClauseParameters.Count - 1
                    Dim prm As InnovatorDBCommandParameter = clause.SQLClauseParameters.Item(j)
                    inputParams.Add(prm.Name, prm.DataType, prm.Value)
                Next
            Next
            Query &= " WHERE [id]=@id"
            inputParams.Add("@id", InnovatorDataType.item_, itemId)
            ' ExceptionNormalizer is built with the item id, type, context and request and passed
            ' to ExecuteSQL together with the statement.
            Dim errMess As New ExceptionNormalizer(itemId, ItemType, Me.CCO, requestNode)
            Me.InnDatabase.ExecuteSQL(Query, inputParams, errMess)


            ' The cached copy of this row is cleared after the write. For Allowed Permission, the
            ' ItemType named by the request's source_id is cleared too.
            Me.CCO.Cache.ClearCachedItem(ItemType.Name, itemId)

            If ItemType.Name = "Allowed Permission" Then
                Me.CCO.Cache.ClearCachedItem("ItemType", GetItemProperty(requestNode, "source_id"))
            End If

            ' Relationships are applied from a deep clone, so marking children with doGetItem="0"
            ' leaves the caller's request untouched. Only children without their own doGetItem
            ' attribute are switched off.
            Dim duplicateOfRequestNode As XmlElement = DirectCast(requestNode.CloneNode(True), XmlElement)

            'STEP: - remove doGetItem for relationship
            If Not doGetItemAttr Then
                For Each relationship As XmlElement In duplicateOfRequestNode.SelectNodes("Relationships/Item[not(@doGetItem)]")
                    relationship.SetAttribute("doGetItem", "0")
                Next
            End If

            Me.CCO.ApplyItem.ApplyItemRelationships(duplicateOfRequestNode, responseDom)
            If XML.HasAnyFault(responseDom) Then
                Exit Sub
            End If

            ' Called after ApplyItemRelationships with the final permission id and team value, and
            ' only when one of them changed for this row.
            If setCanAccess OrElse setTeamId Then
                Me.CCO.Permissions.updateRelationshipsPerms(ItemType.Id, New String(0) {itemId}, canAccessID, canAccessName, True, setTeamId)
            End If

            ' special steps for meta
            If ItemType.Name = "ItemType" Then
                ' The post-update helpers mirror the pre-update ones, and each resets the scratch
                ' document to <empty /> before it can load a fault.
                AfterItemTypeUpdate(itemId, makeVersionable, requestToVersionOnUpdateDom)
            ElseIf ItemType.Name = "RelationshipType" Then
                AfterRelationshipTypeUpdate(requestToVersionOnUpdateDom)
            ElseIf ItemType.Name = "Property" Then
                AfterPropertyUpdate(itemId, fillProp, requestToVersionOnUpdateDom)
                ' md5 protection is added only now, after the column has its new type.
                ' CBool(Nothing) is False, so a flag left unset by SetMD5Permissin adds nothing.
                If CBool(retMD5Params(2)) Then 'property md5 is set true
                    Me.InnDatabase.AddMd5ColumnProtection(CStr(retMD5Params(0)), CStr(retMD5Params(1)))
                End If
            End If

            If XML.HasAnyFault(requestToVersionOnUpdateDom) Then
                'it is the place - for example - we have some error
                XML.CopyXmlDocument(responseDom, requestToVersionOnUpdateDom)
                Exit Sub
            End If

            'Change LCState
            If changeDefaultLCS Then
                ' Without a new map the target state is "", so SetItemState receives an empty
                ' state id and newLcMapId stays Nothing in the history parameters.
                Dim newStateId As String = ""
                Dim newLcMapId As String = Nothing

                If Not defaultLCMap Is Nothing Then
                    newStateId = defaultLCMap.StartStateID
                    newLcMapId = defaultLCMap.Id
                End If

                ' SetDefaultLifecycle is recorded unless isRelease is still True for this row, in
                ' which case the move is recorded as ResetLifeCycleState.
                Dim act As HistorableActions = HistorableActions.SetDefaultLifecycle
                If isRelease Then
                    act = HistorableActions.ResetLifeCycleState
                End If

                Me.CCO.history.BeforeAction(act, ItemType, itemId)

                ' A failing SetItemState leaves its fault in the scratch document, which is copied
                ' into responseDom before returning; the history AfterAction for the move is then
                ' not written.
                If Not Me.CCO.LifeCycle.SetItemState(ItemType, New String() {itemId}, _
                            Nothing, newStateId, New SetItemStateInstructions(), requestToVersionOnUpdateDom) Then
                    XML.CopyXmlDocument(responseDom, requestToVersionOnUpdateDom)
                    Exit Sub
                End If

                Me.CCO.history.AfterAction(act, ItemType, itemId, _
                    Me.CCO.LifeCycle.getActionParams4History(act, currentState, newStateId, oldLCMId, newLcMapId))
            End If
        Next

        ' Keyed names are refreshed once for all requested ids after the loop. This check uses
        ' HasNonZeroFault, unlike the per-row checks, which use HasAnyFault.
        Me.CCO.Utilities.UpdateKeyedNameIfNeed(ItemType, idsToUpdate, requestToVersionOnUpdateDom)

        If XML.HasNonZeroFault(requestToVersionOnUpdateDom) Then
            XML.CopyXmlDocument(responseDom, requestToVersionOnUpdateDom)
            Exit Sub
        End If

        ' Filled only on the get path. It is read only when serverEvents is True, and that case
        ' always takes the get path, so the empty dictionary is never indexed.
        Dim DOMOrderedResult As New Dictionary(Of String, XmlNode)(idsToUpdate.Length)

        ' serverEvents stays True only when the type has at least one onAfterUpdate method in the
        ' cache.
        serverEvents = (serverEvents AndAlso (Me.CCO.Cache.GetEventFromCache(ItemType.Id, "onAfterUpdate").Count > 0))

        ' Without doGetItem and without events, the reply lists only type and id per requested id.
        ' Otherwise a single idlist get fetches every row, and OrderResult maps each id to its
        ' node in the order given by the request criteria.
        If Not doGetItemAttr AndAlso Not serverEvents Then
            UpdateItem_GenerateResult(ItemType, idsToUpdate, responseDom)
        Else
            requestToVersionOnUpdateDom.LoadXml("<Item type='" & ItemType.Name & "' idlist='" & String.Join(",", idsToUpdate) & "'  serverEvents='" & CStr(IIf(serverEvents, "1", "0")) & "'/>")
            Me.CCO.GetItem.GetItem(requestToVersionOnUpdateDom, responseDom)
            If XML.HasAnyFault(responseDom) Then
                If XML.HasZeroFault(responseDom) Then
                    XML.SetFaultCode(responseDom, FaultCodes.Aras_GeneralServerFault)
                End If
                'response dom already filled in by onBeforeGet server event
                Exit Sub
            End If
            Dim orderCriteria As New ItemCriteria(Me.CCO, requestNode)
            DOMOrderedResult = Me.CCO.Utilities.OrderResult(ItemType, idsToUpdate, responseDom, orderCriteria)
        End If

        If serverEvents Then
            Dim onAfterEventsAsDomForServerEvents As XmlDocument = CreateXMLDocument()
            ' Each row's fetched XML goes to onAfterUpdate separately. A failure throws
            ' InnovatorServerException carrying the event output after all rows have already been
            ' written.
            For i As Integer = 0 To idsToUpdate.Length - 1
                Dim itemId As String = idsToUpdate(i)
                requestToVersionOnUpdateDom.LoadXml(DOMOrderedResult(itemId).OuterXml)
                If Not Me.CCO.ApplyItem.ExecuteServerEvent(requestToVersionOnUpdateDom, onAfterEventsAsDomForServerEvents, ItemType.Id, "onAfterUpdate") Then
                    Throw New InnovatorServerException(onAfterEventsAsDomForServerEvents)
                End If
            Next
            ' When the client did not ask for items back, the XML fetched for the events is
            ' replaced by the bare type and id reply.
            If Not doGetItemAttr Then
                UpdateItem_GenerateResult(ItemType, idsToUpdate, responseDom)
            End If
        End If

        ' Unlocking covers every requested id and happens only after all events succeeded.
        If bUnlock Then
            Me.CCO.LockUnlock.UnlockItems(ItemType, idsToUpdate)
        End If

        ' Closes the history opened before the loop. Every early return above skips this call.
        Me.CCO.history.AfterAction(HistorableActions.Update, ItemType, idsToUpdate, Nothing)
    End Sub

    ''' <summary>
    ''' Writes one Item element per id, with type and id attributes, under the element MakeBorders
    ''' returns, in the order of idlist. When responseDom is Nothing, the new document only replaces
    ''' the local parameter.
    ''' </summary>
    Private Sub UpdateItem_GenerateResult(ByVal ItemType As ItemTypeInfo, ByVal idlist As String(), ByVal responseDom As System.Xml.XmlDocument)
        If responseDom Is Nothing Then
            responseDom = Me.CreateXMLDocument()
        End If
        Dim result As System.Xml.XmlElement = Me.MakeBorders(responseDom)
        For i As Integer = 0 To idlist.Length - 1
            Dim item As System.Xml.XmlNode = Me.CCO.XML.CreateItemProperty(result, "Item")
            XML.SetAttribute(item, "type", ItemType.Name)
            XML.SetAttribute(item, "id", idlist(i))
        Next

    End Sub
    ''' <summary>
    ''' Compares the stored data_type of the Property row with the data_type in the request.
    ''' params(2) becomes False when md5 is dropped and True when md5 is added, and stays Nothing
    ''' otherwise; params(0) and params(1) give table and column for the protection calls.
    ''' </summary>
    Private Sub SetMD5Permissin(ByVal ItemType As ItemTypeInfo, ByVal item As XmlElement, ByVal propertyId As String, ByRef params() As Object)
        If String.Equals(ItemType.Name, "Property", StringComparison.Ordinal) = False Then
            Return
        End If
        Dim innDb As InnovatorDatabase = Me.InnDatabase
        Dim dataTypeRealStored As String
        Dim dataTypeRealStoredInnEnum As InnovatorDataType
        Dim dataTypeNewExtractInnEnum As InnovatorDataType
        Dim tableNameColumn As String

        ' The join links the Property row to the ItemType whose id is its source_id, which yields
        ' the table holding the property's column.
        Dim query As String = _
            ("" _
                    & vbCrLf & "SELECT pt.data_type     data_type, " _
                    & vbCrLf & "       pt.data_source   data_source, " _
                    & vbCrLf & "       it.instance_data tableName " _
                    & vbCrLf & _
                "FROM   " _
                    & innDb.GetTableName("PROPERTY") & " pt, " _
                    & vbCrLf & "       " _
                    & innDb.GetTableName("ITEMTYPE") _
                    & " it " _
                    & vbCrLf & "WHERE  pt.id = @id " _
                    & vbCrLf & "       AND it.id = pt.source_id ")

        Dim paramdb As New InnovatorDBCommandParameterCollection
        paramdb.Add("@id", InnovatorDataType.item_, propertyId)
        Dim data As InnovatorDataSet = innDb.ExecuteSelectCommand(query, paramdb)
        dataTypeRealStored = CStr(data("data_type", ""))
        tableNameColumn = CStr(data("tableName"))

        dataTypeRealStoredInnEnum = DataTypesConverter.StringToInnDataTypes(dataTypeRealStored)
        dataTypeNewExtractInnEnum = DataTypesConverter.StringToInnDataTypes(GetItemProperty(item, "data_type"))
        params(0) = tableNameColumn
        params(1) = GetItemProperty(item, "name")
        If (dataTypeRealStoredInnEnum = InnovatorDataType.md5_ AndAlso dataTypeNewExtractInnEnum <> InnovatorDataType.md5_) Then
            params(2) = False
        ElseIf (dataTypeNewExtractInnEnum = InnovatorDataType.md5_ AndAlso dataTypeRealStoredInnEnum <> InnovatorDataType.md5_) Then
            params(2) = True
        End If
    End Sub
    ''' <summary>
    ''' Compares the stored ItemType row with the request and applies the structural effects before
    ''' the main UPDATE: table rename, RelationshipType add or delete, the versioning properties and
    ''' the uniqueness helpers. errorDom starts as &lt;empty /&gt; and receives any fault for the
    ''' caller to check.
    ''' </summary>
    Private Sub BeforeItemTypeUpdate(ByRef ItemType As XmlElement, ByVal itemID As String, ByVal errorDom As XmlDocument)
        'this function get data and modyfy it, so it if for "before" functions
        'can return appended RelationshipType-list and error stack

        errorDom.LoadXml("<empty />")

        Dim updatingTableName As String
        Dim updatingName As String
        Dim updatingIsRelationship As String
        Dim updatingIsVersionable As String
        Dim updatingItemTypeTableName As String
        Dim RelationshipTypeXml As String
        Dim RelationshipType2UpdateDom As XmlDocument
        Dim RelationshipDom As XmlNodeList
        Dim toUpdateNameStr As String
        Dim toUpdateIsVersionableStr As String


        Dim toUpdateIsRelationshipStr As String
        Dim itemRels As XmlElement
        Dim dbQueryStr As String
        Dim Query As String
        Dim data As InnovatorDataSet
        Dim ItemTypeTableName As String
        Dim RelationshipTypeTableName As String
        Dim rp As InnovatorDBCommandParameterCollection
        Dim Result As InnovatorDatabase
        Dim newInstanceData As String

        RelationshipType2UpdateDom = Me.CreateXMLDocument()

        Result = Me.InnDatabase
        ItemTypeTableName = Me.InnDatabase.GetTableName("ITEMTYPE")
        RelationshipTypeTableName = Me.InnDatabase.GetTableName("RELATIONSHIPTYPE")

        ' The null-replacement function from sqlNull makes NULL is_relationship and is_versionable
        ' read as "0".
        Query = _
            ("" _
                 & " SELECT name, instance_data, " _
                 & Me.InnDatabase.sqlNull() _
                 & "(is_relationship,'0') is_relationship,    " _
                 & Me.InnDatabase.sqlNull() _
                 & "(is_versionable, '0') is_versionable  " _
                 & "FROM " _
                 & ItemTypeTableName _
                 & " WHERE id=@id")

        rp = New InnovatorDBCommandParameterCollection
        rp.Add("@id", InnovatorDataType.item_, itemID)
        data = Me.InnDatabase.ExecuteSelectCommand(Query, rp)
        updatingName = CStr(data("name"))
        updatingTableName = CStr(data("instance_data"))
        updatingIsRelationship = CStr(data("is_relationship"))
        updatingIsVersionable = CStr(data("is_versionable"))

        'operation with ItemType table & ItemType instance_data table
        newInstanceData = updatingTableName

        ' Values absent from the request take the stored ones, so only fields actually sent can
        ' trigger changes. Example: a request with only <name>NewName</name> leaves the
        ' relationship and versioning flags as they are.
        toUpdateNameStr = GetItemProperty(ItemType, "name")
        toUpdateIsRelationshipStr = GetItemProperty(ItemType, "is_relationship")
        toUpdateIsVersionableStr = GetItemProperty(ItemType, "is_versionable")

        'allow skip properties in xml if property value not changed
        If toUpdateNameStr Is Nothing Then toUpdateNameStr = updatingName
        If toUpdateIsRelationshipStr Is Nothing Then toUpdateIsRelationshipStr = updatingIsRelationship
        If toUpdateIsVersionableStr Is Nothing Then toUpdateIsVersionableStr = updatingIsVersionable
        If toUpdateNameStr <> updatingName Then
            ' A rename derives a new table name from the new item name and renames the physical
            ' table first. If that fails, a fault is set and nothing else in this method runs.
            updatingItemTypeTableName = Me.CCO.DB.GenerateTableName(toUpdateNameStr)
            newInstanceData = updatingItemTypeTableName

            Try
                Result.RenameTable(updatingTableName, updatingItemTypeTableName)
            Catch e As System.Exception
                Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorRenameFailed")
                XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                                    _error, _
                                    "UpdateItem: BeforeItemTypeUpdate: Renaming failed (" + e.Message + ")")

                Exit Sub
            End Try

            ' instance_data and name are written here directly, ahead of the main UPDATE, so the
            ' ItemType row points at the renamed table at once.
            Query = _
                (" UPDATE " _
                     & ItemTypeTableName _
                     & " SET instance_data=@newTableName, name=@newName" _
                     & " WHERE id=@id")

            rp.Clear()
            rp.Add("@id", InnovatorDataType.item_, itemID)
            rp.Add("@newTableName", InnovatorDataType.string_, updatingItemTypeTableName)
            rp.Add("@newName", InnovatorDataType.string_, toUpdateNameStr)
            Me.InnDatabase.ExecuteSQL(Query, rp)

            ' For a relationship ItemType, the RelationshipType row whose relationship_id is this
            ' ItemType takes the same name, and its cache entry is cleared after its id is read
            ' back.
            If updatingIsRelationship = "1" Then
                'name of item type is copied into relationshipType.Name
                Query = (" UPDATE " _
                    & RelationshipTypeTableName _
                    & " SET name=@newName " _
                    & " WHERE relationship_id=@id")

                'update this values into DB
                rp.Clear()
                rp.Add("@newName", InnovatorDataType.string_, toUpdateNameStr)
                rp.Add("@id", InnovatorDataType.item_, itemID)
                Me.InnDatabase.ExecuteSQL(Query, rp)

                Query = ("" _
                    & " SELECT id " _
                    & " FROM " _
                    & RelationshipTypeTableName _
                    & " WHERE relationship_id=@id")

                rp.Clear()
                rp.Add("@id", InnovatorDataType.item_, itemID)
                data = Me.InnDatabase.ExecuteSelectCommand(Query, rp)

                Dim relationshId As String = CStr(data("id"))


                'clear relationship type in cache
                Me.CCO.Cache.ClearCachedItem("RelationshipType", relationshId)

            End If
        End If

        ' Operations with versionable and Relationships data
        itemRels = DirectCast(ItemType.SelectSingleNode("Relationships"), XmlElement)

        ' A change of is_relationship prepares definitions for source_id, related_id, behavior and
        ' sort_order. Each carries a where clause selecting the existing property of that name on
        ' this ItemType.
        If toUpdateIsRelationshipStr <> updatingIsRelationship Then

            RelationshipTypeXml = _
                ("<augment>" _
                & "<Item type=""Property"" where=""source_id='" _
                & itemID & _
                "' AND name='source_id'"">" _
                & "<is_required>0</is_required>" _
                & "<is_indexed>1</is_indexed>" _
                & "<is_keyed>0</is_keyed>" _
                    & "<is_hidden>1</is_hidden>" _
                    & "<is_hidden2>1</is_hidden2>" _
                & "<name>source_id</name>" _
                & "<data_type>item</data_type>" _
                & "<readonly>1</readonly>" _
                & "</Item>" + _
                "<Item type=""Property"" where=""source_id='" _
                & itemID & _
                "' AND name='related_id'"">" _
                & "<is_required>0</is_required>" _
                & "<is_indexed>1</is_indexed>" _
                & "<is_keyed>0</is_keyed>" _
                & "<name>related_id</name>" _
                & "<data_type>item</data_type>" _
                & "<readonly>0</readonly>" _
                & "</Item>" + _
                "<Item type=""Property"" where=""source_id='" _
                & itemID & _
                "' AND name='behavior'"">" _
                & "<is_required>0</is_required>" _
                & "<is_indexed>0</is_indexed>" _
                & "<is_keyed>0</is_keyed>" _
                    & "<is_hidden>1</is_hidden>" _
                    & "<is_hidden2>1</is_hidden2>" _
                & "<name>behavior</name>" _
                & "<data_type>list</data_type>" _
                & "<data_source> " _
                & " <Item type='List' action='get' levels='0' select='id'><name>Item Behavior</name></Item>" _
                & "</data_source>" _
                & "<readonly>0</readonly>" _
                & "</Item>" + _
                "<Item type=""Property"" where=""source_id='" & itemID & "' AND name='sort_order'"">" _
                & "<is_required>0</is_required>" _
                & "<is_indexed>0</is_indexed>" _
                & "<is_keyed>0</is_keyed>" _
                    & "<is_hidden>1</is_hidden>" _
                    & "<is_hidden2>1</is_hidden2>" _
                & "<name>sort_order</name>" _
                & "<data_type>integer</data_type>" _
                & "<readonly>0</readonly>" _
                & "</Item>" _
                & "</augment>")


            RelationshipType2UpdateDom.LoadXml(RelationshipTypeXml)


            ' Turning a relationship ItemType into a plain one deletes its RelationshipType with
            ' preserveItemType="1". A delete fault ends the method; if no such row exists, nothing
            ' is deleted.
            If updatingIsRelationship = "1" AndAlso toUpdateIsRelationshipStr = "0" Then
                dbQueryStr = _
                    (" SELECT id " _
                     & " FROM " _
                         & RelationshipTypeTableName _
                        & " WHERE relationship_id=@id")

                rp.Clear()
                rp.Add("@id", InnovatorDataType.item_, itemID)
                data = Result.ExecuteSelectCommand(dbQueryStr, rp)

                If Not data.Eof Then
                    'Execute Delete RelationshipType
                    Dim relID As String

                    relID = CStr(data("id"))
                    RelationshipType2UpdateDom.LoadXml("<Item type='RelationshipType' action='delete' id='" + relID + "' preserveItemType='1' />")
                    Me.CCO.ItemMethods.DeleteItem(RelationshipType2UpdateDom, errorDom)

                    If XML.HasAnyFault(errorDom) Then
                        Exit Sub
                    End If

                End If
            ElseIf updatingIsRelationship = "0" AndAlso toUpdateIsRelationshipStr = "1" Then
                'Execute Create RelationshipType
                RelationshipDom = RelationshipType2UpdateDom.DocumentElement.SelectNodes("Item" _
                    ) 'this value used only for point to fact of no null editing data and push value into final change DOM

                ' RelationshipDom was captured from the four definitions before this reload. A
                ' RelationshipType named like the ItemType is merged through AddItem, and on
                ' success the definitions are appended to the request's Relationships as merge
                ' items, which ApplyItemRelationships later processes.
                RelationshipType2UpdateDom.LoadXml("<Item type='RelationshipType' action='merge'>  <name>" + toUpdateNameStr _
                    + "</name>  <relationship_id>" + itemID _
                    + "</relationship_id></Item>")
                Me.AddItem(RelationshipType2UpdateDom, errorDom)
                If XML.HasAnyFault(errorDom) Then
                    Exit Sub
                Else
                    If itemRels Is Nothing Then
                        itemRels = CType(ItemType.AppendChild(ItemType.OwnerDocument.ImportNode(CType(RelationshipType2UpdateDom.CreateElement("Relationships"), XmlElement), True)), XmlElement)
                    End If
                    For Each itm As XmlElement In RelationshipDom
                        itm.SetAttribute("action", "merge")
                        itemRels.AppendChild(itemRels.OwnerDocument.ImportNode(itm, True))
                    Next
                End If
            End If
        End If

        ' A versioning change uses the release_date, effective_date and superseded_date
        ' definitions. Removing versioning deletes those properties at once through DeleteItem;
        ' adding it queues them as merge relationships on the request.
        If toUpdateIsVersionableStr = updatingIsVersionable Then 'this structure is consequence from prew past of function 
        Else
            RelationshipTypeXml = _
                ItemTypeInfo.GetXmlForSpecificPropertiesOfVersionableItemType("where=""source_id='" & itemID & "' AND name='release_date'""", _
                                                                              "where=""source_id='" & itemID & "' AND name='effective_date'""", _
                                                                              "where=""source_id='" & itemID & "' AND name='superseded_date'""")
            RelationshipType2UpdateDom.LoadXml(RelationshipTypeXml)

            RelationshipDom = RelationshipType2UpdateDom.DocumentElement.SelectNodes("Item") 'value used for saving related property data into XML
            Dim addVerifyDom As XmlDocument
            Dim isVersionableAction As String = String.Empty
            Dim relPropertyElem As XmlElement
            ' Each definition is deleted on its own, and the first fault stops the method before
            ' the table's uniqueness helpers are touched.
            If updatingIsVersionable = "1" AndAlso toUpdateIsVersionableStr = "0" Then
                addVerifyDom = Me.CreateXMLDocument()
                'remove properties
                isVersionableAction = "delete"
                For Each relPropertyElem In RelationshipDom
                    addVerifyDom.LoadXml(relPropertyElem.OuterXml)
                    Me.CCO.ItemMethods.DeleteItem(addVerifyDom, errorDom)
                    If XML.HasAnyFault(errorDom) Then
                        'criticalError, break script
                        Exit Sub
                    End If
                Next
            ElseIf updatingIsVersionable = "0" AndAlso toUpdateIsVersionableStr = "1" Then
                'add new properties
                isVersionableAction = "add"
                ' A Relationships element is created on the request only when it has none, so
                ' definitions queued for is_relationship above and these end up in the same
                ' element.
                If itemRels Is Nothing Then
                    itemRels = CType(ItemType.AppendChild(ItemType.OwnerDocument.ImportNode(CType(RelationshipType2UpdateDom.CreateElement("Relationships"), XmlElement), True)), XmlElement)
                End If
                For Each relPropertyElem In RelationshipDom
                    relPropertyElem.SetAttribute("action", "merge")
                    itemRels.AppendChild(itemRels.OwnerDocument.ImportNode(relPropertyElem, True))
                Next
            End If

            'after operation of versionable/not versionable item the uniqueness constraints of the table must be processed


            If "polymorphic" = GetItemProperty(ItemType, "implementation_type") Then
                'polymorphic item type has no own table
                Return
            Else

                ' Polymorphic types return just before this point, so only types with their own
                ' table get these column changes. Adding adds a nullable ARAS:UNIQUENESS_HELPER
                ' column, the helper in the unique constraint, then the version constraint.
                ' Removing drops the helper from the constraint, the column, then the version
                ' constraint. newInstanceData is the renamed table when the name changed too.
                Dim ival As String = isVersionableAction
                If ival = "" Then
                ElseIf ival = "add" Then

                    ' special data
                    Dim uniqueHelperProp As New InnovatorDBColumn("ARAS:UNIQUENESS_HELPER", InnovatorDataType.item_)

                    uniqueHelperProp.Nullable = True
                    Me.CCO.DB.InnDatabase.AddColumn(newInstanceData, uniqueHelperProp)
                    Me.CCO.DB.InnDatabase.AddUniquenessHelperFromUniqueConstraint(newInstanceData)
                    Me.CCO.DB.InnDatabase.AddVersionUniqueConstraint(newInstanceData)

                ElseIf ival = "delete" Then
                    Me.CCO.DB.InnDatabase.DropUniquenessHelperFromUniqueConstraint(newInstanceData)
                    Me.CCO.DB.InnDatabase.DropColumn(newInstanceData, "ARAS:UNIQUENESS_HELPER")
                    'delete column and unique constraints 
                    Me.CCO.DB.InnDatabase.DropVersionUniqueConstraint(newInstanceData)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies changes of a RelationshipType's source_id, related_id and name to the relationship
    ''' ItemType's table. Foreign keys are moved to the new tables, the matching Property
    ''' data_source is updated, and a name change renames the table. It also runs for requests built
    ''' by BeforePropertyUpdate, and writes the resolved ids back into the request.
    ''' </summary>
    Private Sub BeforeRelationshipTypeUpdate(ByRef RelationshipType As XmlElement, ByVal itemID As String, ByRef errorDom As XmlDocument)
        errorDom.LoadXml("<empty />")


        Dim UpdateItemType_ID As String
        Dim updatingName As String
        Dim updatingInstanceData As String
        Dim toUpdateNameStr As String

        Dim updatingNewTable As String
        Dim updatingSourceID As String
        Dim updatingRelatedID As String
        Dim newSourceStr As String
        Dim newRelatedStr As String


        Dim updatingSourceTableName As String
        Dim Query, [option], FKName As String
        Dim data As InnovatorDataSet
        Dim RelationshipTypeTableName As String
        Dim ItemTypeTableName As String
        Dim PropertyTableName As String
        Dim Msgcheck2delete As Integer
        Dim Result As InnovatorDatabase
        Dim CacheUpdateNeed As Boolean
        Dim rp As InnovatorDBCommandParameterCollection

        ItemTypeTableName = Me.InnDatabase.GetTableName("ITEMTYPE")
        RelationshipTypeTableName = Me.InnDatabase.GetTableName("RELATIONSHIPTYPE")
        PropertyTableName = Me.InnDatabase.GetTableName("PROPERTY")
        Result = Me.InnDatabase


        'operation with RelationshipType table & ItemType instance_data table

        Query = _
                (" SELECT it.name name, it.instance_data instance_data," _
                    & " it.id itID, " _
                    & "        rt.source_id source_id," _
                    & " rt.related_id related_id " _
                    & " FROM " _
                    & ItemTypeTableName _
                    & " it, " _
                    & RelationshipTypeTableName _
                    & " rt " _
                    & " WHERE rt.id=@id AND it.id=rt.relationship_id")

        ' The join reaches the relationship ItemType through rt.relationship_id and reads its
        ' name, table and id along with the stored source and related ids.
        rp = New InnovatorDBCommandParameterCollection
        rp.Add("@id", InnovatorDataType.item_, itemID)
        data = Me.InnDatabase.ExecuteSelectCommand(Query, rp)

        updatingName = CStr(data("name"))
        updatingInstanceData = CStr(data("instance_data"))
        UpdateItemType_ID = CStr(data("itID"))
        updatingSourceID = CStr(data("source_id", ""))
        updatingRelatedID = CStr(data("related_id", ""))

        'Get data of updating from xml & modify data in DB & updating cache
        newSourceStr = ""
        ' Explicit null gives "", a source_id not sent gives the stored id, and anything else
        ' gives the sent id. Writing the result back into the request makes the main UPDATE store
        ' the same value.
        If Me.CCO.Utilities.IsItemPropertyNull(RelationshipType, "source_id") Then
            newSourceStr = ""
        Else
            newSourceStr = Me.CCO.XML.GetRelId(RelationshipType, "source_id")
            If newSourceStr Is Nothing Then
                newSourceStr = updatingSourceID
            End If
        End If
        SetItemProperty(RelationshipType, "source_id", newSourceStr)

        newRelatedStr = ""
        ' related_id follows the same resolution as source_id.
        If Me.CCO.Utilities.IsItemPropertyNull(RelationshipType, "related_id") Then
            newRelatedStr = ""
        Else
            newRelatedStr = Me.CCO.XML.GetRelId(RelationshipType, "related_id")
            If newRelatedStr Is Nothing Then
                newRelatedStr = updatingRelatedID
            End If
        End If
        SetItemProperty(RelationshipType, "related_id", newRelatedStr)

        updatingNewTable = ""
        toUpdateNameStr = ""
        updatingSourceTableName = ""
        [option] = ""
        FKName = ""
        CacheUpdateNeed = False
        'Begin operation with sourceID and create new Source_ID FK
        If newSourceStr <> updatingSourceID Then

            If updatingSourceID <> "" Then
                ' GetExistentFKName finds the current foreign key on source_id. When it returns
                ' "", no constraint is dropped and the old source table is not looked up.
                FKName = Me.InnDatabase.GetExistentFKName(updatingInstanceData, "source_id")
                If FKName <> "" Then
                    'NOTE! operations contains call three base function as pre-process 'DROP FK' -> 'UPDATE DATA' -> 'ALTER TABLE' 
                    Query = (" SELECT instance_data " _
                            & " FROM " _
                            & ItemTypeTableName _
                            & " WHERE id=@id")
                    rp.Clear()
                    rp.Add("@id", InnovatorDataType.item_, updatingSourceID)
                    data = Me.InnDatabase.ExecuteSelectCommand(Query, rp)
                    updatingSourceTableName = Me.InnDatabase.GetTableName(CStr(data("instance_data")))

                    'drop FK (with statement restoring it)
                    Query = "ALTER TABLE " + Me.InnDatabase.GetTableName(updatingInstanceData) _
                        + " DROP CONSTRAINT " + FKName

                    Dim FKBegInpuParam As String = _
                        (" ALTER TABLE " _
                        & Me.InnDatabase.GetTableName(updatingInstanceData) _
                        & " ADD CONSTRAINT " & FKName _
                        & " FOREIGN KEY (source_id) REFERENCES " _
                        & updatingSourceTableName _
                        & "(id)")

                    ' ExecuteDDL receives the DROP statement and, as second argument, the ADD
                    ' CONSTRAINT statement against the old source table.
                    Me.InnDatabase.ExecuteDDL(Query, FKBegInpuParam)
                End If
            End If

            'new data source checking, delete FK, and data_source_property updating and creating new FK
            If newSourceStr <> "" Then
                Query = (" SELECT instance_data " _
                    & " FROM " _
                    & ItemTypeTableName _
                    & " WHERE id=@id")
                rp.Clear()
                rp.Add("@id", InnovatorDataType.item_, newSourceStr)

                data = Me.InnDatabase.ExecuteSelectCommand(Query, rp)
                ' An unknown new source ItemType id ends with a WrongSourceID fault before the
                ' Property, the new constraint or the RelationshipType row is changed.
                If data.Eof Then
                    Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_WrongSourceID", _
                                                                    newSourceStr, updatingName)
                    XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                                        _error, _
                                        "UpdateItem: BeforeRelationshipTypeUpdate: source_id for " + updatingName + " is wrong (" + newSourceStr + ")")

                    Exit Sub
                End If
                updatingSourceTableName = Me.InnDatabase.GetTableName(CStr(data("instance_data")))

                ' Counts relationship rows whose source_id has no match in the new source table,
                ' since the LEFT JOIN leaves s.id NULL. Rows with a NULL source_id also count, and
                ' any count above zero blocks the change.
                Query = _
                    (" SELECT COUNT(*) FROM " _
                         & "(SELECT s.id FROM " _
                         & Me.InnDatabase.GetTableName(updatingInstanceData) _
                         & " f " _
                         & "   LEFT OUTER JOIN " _
                         & updatingSourceTableName _
                         & " s" _
                         & " ON f.source_id = s.id" _
                        & ") o" _
                        & " WHERE id IS NULL ")

                data = Me.InnDatabase.ExecuteSelectCommand(Query)
                Msgcheck2delete = CInt(data(0))

                If Msgcheck2delete > 0 Then

                    Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_OldDataSourceUsed", updatingName)
                    XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                        _error, "UpdateItem: BeforeRelationshipTypeUpdate: There are items of type " + updatingName + " which use old source_id data_source")

                    Exit Sub
                End If
            End If

            'update data_source property
            'this part of proccessing work also with "" in input value 
            Query = "UPDATE " + PropertyTableName + " SET data_source=@data_source WHERE source_id=@id AND name='source_id'"
            ' data_source of the relationship ItemType's source_id Property becomes the new source
            ' id, or NULL when the source is cleared.
            rp.Clear()
            rp.Add("@id", InnovatorDataType.item_, UpdateItemType_ID)
            If newSourceStr = "" Then
                rp.Add("@data_source", InnovatorDataType.item_, Nothing)
            Else
                rp.Add("@data_source", InnovatorDataType.item_, newSourceStr)
            End If
            Me.InnDatabase.ExecuteSQL(Query, rp)

            If newSourceStr <> "" Then
                ' The new constraint gets a fresh name from GetNewFKName, with the matching DROP
                ' passed as the second ExecuteDDL argument.
                FKName = Me.InnDatabase.GetNewFKName()
                Query = (" ALTER TABLE " _
                        & Me.InnDatabase.GetTableName(updatingInstanceData) _
                        & " ADD CONSTRAINT " & FKName _
                        & " FOREIGN KEY (source_id) REFERENCES " _
                        & updatingSourceTableName _
                        & "(id)")

                [option] = "ALTER TABLE " + Me.InnDatabase.GetTableName(updatingInstanceData) _
                        + " DROP CONSTRAINT " + FKName
                Me.InnDatabase.ExecuteDDL(Query, [option])
            End If

            'update source_id in table
            Query = "UPDATE " + RelationshipTypeTableName _
                & " SET source_id=@source_id WHERE id=@id"

            ' The RelationshipType row's source_id is written directly here, and CacheUpdateNeed
            ' schedules the ItemType cache clear at the end.
            rp.Clear()
            rp.Add("@id", InnovatorDataType.item_, itemID)
            If newSourceStr = "" Then
                rp.Add("@source_id", InnovatorDataType.item_, Nothing)
            Else
                rp.Add("@source_id", InnovatorDataType.item_, newSourceStr)
            End If

            Me.InnDatabase.ExecuteSQL(Query, rp)
            'cache must be updated

            CacheUpdateNeed = True

        End If

        'Get data of updating from xml & modify data in DB & updating cache
        If newRelatedStr <> updatingRelatedID Then

            ' related_id goes through the same steps as source_id: drop the old key, check the new
            ' table, update the Property data_source, add the new key, write the row.
            If updatingRelatedID <> "" Then
                FKName = Me.InnDatabase.GetExistentFKName(updatingInstanceData, "related_id")
                If FKName <> "" Then
                    Query = (" SELECT instance_data " _
                        & " FROM " _
                        & ItemTypeTableName _
                        & " WHERE id=@id")

                    rp.Clear()
                    rp.Add("@id", InnovatorDataType.item_, updatingRelatedID)
                    data = Me.InnDatabase.ExecuteSelectCommand(Query, rp)
                    updatingSourceTableName = Me.InnDatabase.GetTableName(CStr(data("instance_data")))

                    'drop FK (with statement restoring it)
                    Query = "ALTER TABLE " + Me.InnDatabase.GetTableName(updatingInstanceData) _
                        + " DROP CONSTRAINT " + FKName

                    Dim FKBegInpuParam As String = _
                        (" ALTER TABLE " _
                            & Me.InnDatabase.GetTableName(updatingInstanceData) _
                            & " ADD CONSTRAINT " & FKName _
                            & " FOREIGN KEY (related_id) REFERENCES " _
                            & updatingSourceTableName _
                            & "(id)")

                    Me.InnDatabase.ExecuteDDL(Query, FKBegInpuParam)
                End If
            End If

            'new data source checking, delete FK, and data_source_property updating and creating new FK
            If newRelatedStr <> "" Then
                Query = (" SELECT instance_data " _
                    & " FROM " _
                    & ItemTypeTableName _
                    & " WHERE id=@id")

                rp.Clear()
                rp.Add("@id", InnovatorDataType.item_, newRelatedStr)
                data = Me.InnDatabase.ExecuteSelectCommand(Query, rp)

                'if not return row - fault
                If data.Eof Then
                    Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_WrongRelatedID", newRelatedStr, updatingName)
                    XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                        _error, _
                        "UpdateItem: BeforeRelationshipTypeUpdate: related_id for " + updatingName + " is wrong (" + newRelatedStr + ")")

                    Exit Sub
                Else
                    ' Result is the same object as Me.InnDatabase (assigned above), so this
                    ' GetTableName call matches the one used for source_id.
                    updatingSourceTableName = Result.GetTableName(CStr(data("instance_data")))
                End If

                Query = _
                    (" SELECT COUNT(*) FROM " _
                        & "(SELECT s.id FROM " _
                        & Me.InnDatabase.GetTableName(updatingInstanceData) _
                        & " f " _
                        & "   LEFT OUTER JOIN " _
                        & updatingSourceTableName _
                        & " s" _
                        & " ON f.related_id = s.id" _
                        & ") o" _
                        & " WHERE id IS NULL ")

                data = Me.InnDatabase.ExecuteSelectCommand(Query)
                Msgcheck2delete = CInt(data(0))

                If Msgcheck2delete > 0 Then
                    Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_OldRelDataSourceUsed", updatingName)
                    XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                        _error, _
                        "UpdateItem: BeforeRelationshipTypeUpdate: There are items of type " + updatingName + " which use old related_id data_source")

                    Exit Sub
                End If
            End If

            'update data_source property
            'this part of proccessing work also with "" in input value  
            Query = "UPDATE " + PropertyTableName + " SET data_source=@data_source WHERE source_id=@id AND name='related_id'"
            rp.Clear()
            rp.Add("@id", InnovatorDataType.item_, UpdateItemType_ID)
            If newRelatedStr = "" Then
                rp.Add("@data_source", InnovatorDataType.item_, Nothing)
            Else
                rp.Add("@data_source", InnovatorDataType.item_, newRelatedStr)
            End If
            Me.InnDatabase.ExecuteSQL(Query, rp)

            If newRelatedStr <> "" Then
                FKName = Me.InnDatabase.GetNewFKName()
                Query = (" ALTER TABLE " _
                        & Me.InnDatabase.GetTableName(updatingInstanceData) _
                        & " ADD CONSTRAINT " & FKName _
                        & " FOREIGN KEY (related_id) REFERENCES " _
                        & updatingSourceTableName _
                        & "(id)")


                [option] = "ALTER TABLE " + Me.InnDatabase.GetTableName(updatingInstanceData) _
                        + " DROP CONSTRAINT " + FKName
                Me.InnDatabase.ExecuteDDL(Query, [option])
            End If

            'update related_id in table
            Query = "UPDATE " + RelationshipTypeTableName _
                & " SET related_id=@related_id WHERE id=@id"

            rp.Clear()
            rp.Add("@id", InnovatorDataType.item_, itemID)
            If newRelatedStr = "" Then
                rp.Add("@related_id", InnovatorDataType.item_, Nothing)
            Else
                rp.Add("@related_id", InnovatorDataType.item_, newRelatedStr)
            End If
            Me.InnDatabase.ExecuteSQL(Query, rp)
            'cache must be updated
            CacheUpdateNeed = True

        End If

        ' A missing name keeps the stored one. A change renames the relationship table and updates
        ' instance_data and name on the relationship ItemType.
        toUpdateNameStr = GetItemProperty(RelationshipType, "name")
        If toUpdateNameStr Is Nothing Then
            toUpdateNameStr = updatingName
        End If

        'begin process updating and reader data of RelationshipTable
        If toUpdateNameStr <> updatingName Then
            'rename table of relationship item type
            updatingNewTable = Me.CCO.DB.GenerateTableName(toUpdateNameStr)
            Me.InnDatabase.RenameTable(updatingInstanceData, updatingNewTable)

            Query = _
                ("UPDATE " _
                    & ItemTypeTableName _
                    & " SET [instance_data]=@instance_data, [name]=@name" _
                    & " WHERE [id]=@id")

            rp.Clear()
            rp.Add("@instance_data", InnovatorDataType.string_, updatingNewTable)
            rp.Add("@name", InnovatorDataType.string_, toUpdateNameStr)
            rp.Add("@id", InnovatorDataType.item_, UpdateItemType_ID)
            Me.InnDatabase.ExecuteSQL(Query, rp)

            CacheUpdateNeed = True

        End If

        ' Only the relationship ItemType entry is cleared, and only after a source, related or
        ' name change.
        If CacheUpdateNeed Then 'in condition this is the point of call of cache update
            Me.CCO.Cache.ClearCachedItem("ItemType", UpdateItemType_ID)
        End If

    End Sub

    ''' <summary>
    ''' With PostponeUniqueConstraintModification, only RebuildUniqueConstraint is set on the shared
    ''' instructions object and the constraint is left as is. Otherwise the column is added to or
    ''' removed from the type's unique constraint at once.
    ''' </summary>
    Private Sub HandleUniqueConstraintChange(ByVal instructions As UpdateItemInstructions, ByVal doAdd As Boolean, ByVal ItemTypeID As String, ByVal tableName As String, _
        ByVal propID As String, ByVal columnName As String)
        If instructions.PostponeUniqueConstraintModification Then
            instructions.RebuildUniqueConstraint = True
        Else
            If doAdd Then
                Me.DB.AddToUniqueConstraint(Me.InnDatabase, ItemTypeID, tableName, propID, columnName)
            Else
                Me.DB.RemoveFromUniqueConstraint(Me.InnDatabase, ItemTypeID, tableName, propID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Brings the owning ItemType's table in line with a Property change before the Property row is
    ''' updated. propOld comes from the DB and propNew from the request built with propOld. The
    ''' branches cover columnless types, ml_string translation columns, renames, definition changes,
    ''' and index and key flags.
    ''' </summary>
    Private Sub BeforePropertyUpdate(ByVal propItem As XmlElement, ByVal propID As String, ByVal instructions As UpdateItemInstructions, _
        ByVal AfterUpdateKeys As Hashtable, ByRef errorDom As XmlDocument)
        errorDom.LoadXml("<empty />")

        Dim propName As String

        ''here we need data from ItemType, that contains Property
        Dim Result As InnovatorDatabase
        Result = Me.InnDatabase

        'ItemType ID and name
        Dim ItemTypeID, ItemTypeName As String
        Dim propOld As PropertyInfo
        propOld = PropertyInfo.Create(Result, propID)

        Dim ownerItemType As ItemTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, propOld.Source_id)
        ItemTypeName = ownerItemType.Name
        ItemTypeID = ownerItemType.Id

        Dim result2 As XmlDocument


        Dim ItemTypeTableName As String
        Dim inputParams As InnovatorDBCommandParameterCollection
        Dim data As InnovatorDataSet
        Dim colName As String

        ItemTypeTableName = ownerItemType.Instance_data
        propName = propOld.Name
        result2 = Me.CreateXMLDocument()
        inputParams = New InnovatorDBCommandParameterCollection()


        'check special cases 'source_id'/'related_id' propery for relationship
        ' this properties is extracted with value into <Property> element
        Dim relationshipTypeTable, relTblID As String
        Dim rtSource, rtRelated As String
        ' For a relationship's source_id or related_id Property, the data_source is applied as a
        ' RelationshipType change. A synthetic request carries the new value and the other end's
        ' stored value, for example <source_id>D</source_id><related_id>R</related_id>. When
        ' data_source is not sent, only the other end appears and the stored source stays.
        If propOld.Name = "source_id" OrElse propOld.Name = "related_id" Then
            'read values of source_id & related_id from DB 
            relationshipTypeTable = "SELECT [id], [source_id], [related_id] " _
                                    & "FROM " _
                                    & Me.InnDatabase.GetTableName("RELATIONSHIPTYPE") _
                                    & " WHERE [relationship_id]=@id"

            inputParams.Clear()
            inputParams.Add("@id", InnovatorDataType.item_, ItemTypeID)
            data = Result.ExecuteSelectCommand(relationshipTypeTable, inputParams)
            relTblID = CStr(data("id"))
            rtSource = CStr(data("source_id", ""))
            rtRelated = CStr(data("related_id", ""))
            'generate fake request
            relationshipTypeTable = "<Item type='RelationshipType' id='" + relTblID + "'>"
            ' An explicit null or an empty data_source id is sent as is_null="1", which clears
            ' that end of the RelationshipType.
            If Me.IsItemPropertyNull(propItem, "data_source") Then
                relationshipTypeTable &= "<" & propOld.Name & " is_null='1' />"
            Else
                Dim dataSourceID As String = Me.CCO.XML.GetRelId(propItem, "data_source")
                If dataSourceID Is Nothing Then
                    'data_source is not changed
                ElseIf dataSourceID = "" Then
                    relationshipTypeTable &= "<" & propOld.Name & " is_null='1' />"
                Else
                    relationshipTypeTable &= ("<" & propOld.Name & ">" & dataSourceID & "</" & propOld.Name & ">")
                End If
            End If
            If propOld.Name = "source_id" Then
                If rtRelated = "" Then
                    relationshipTypeTable &= "<related_id is_null='1' />"
                Else
                    relationshipTypeTable &= "<related_id>" & rtRelated & "</related_id>"
                End If

            Else
                If rtSource = "" Then
                    relationshipTypeTable &= "<source_id is_null='1' />"
                Else
                    relationshipTypeTable &= "<source_id>" & rtSource & "</source_id>"
                End If

            End If
            relationshipTypeTable &= "</Item>"
            'update RelationshipType
            result2.LoadXml(relationshipTypeTable)
            Me.BeforeRelationshipTypeUpdate(result2.DocumentElement, relTblID, errorDom)

            If XML.HasAnyFault(errorDom) Then
                Exit Sub
            End If

        End If

        ' convert prop element and collect variables for process

        Dim propNew As PropertyInfo
        ' propNew is built from the request with propOld passed in, and a fault from that
        ' construction ends the method before any schema change.
        propNew = New PropertyInfo(propItem, Me.CCO.Cache, Me.CCO.XML, propOld, errorDom)

        If XML.HasAnyFault(errorDom) Then
            Exit Sub
        End If

        ' A new name must pass IsPropertyNameValid before anything is changed in the table.
        If propNew.Name <> propOld.Name Then
            If Not Me.CCO.Utilities.IsPropertyNameValid(propNew.Name) Then
                Dim realerror As String = Me.CCO.ErrorLookup.Lookup("BeforePropertyUpdate_PropNameInvalid", _
                                                                    propNew.Name)
                XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                                    realerror, _
                                    "Property Name """ _
                                    + propNew.Name _
                                    + """ is not valid")

                Exit Sub
            End If
        End If

        '' Meta processing - Property - Before
        Dim propsTransArr As PropertyTranslationsList = I18NHelper.GetTranslationsList4Property(propNew.Name, ItemTypeID, False)
        'populate default value of property by xml values
        beforePropertyUpdate_populateByDefaultValues(propsTransArr, propItem, Nothing)
        ' Three cases follow. The old type had no column (federated or foreign), so columns are
        ' added; or the new type has none, so columns are dropped; or both have columns and are
        ' altered.
        If propOld.Data_type = InnovatorDataType.federated_ OrElse propOld.Data_type = InnovatorDataType.foreign_ Then
            'old property has no columns, so the columns of new property must be added
            If propNew.Data_type = InnovatorDataType.federated_ OrElse propNew.Data_type = InnovatorDataType.foreign_ Then
            ElseIf propNew.Data_type = InnovatorDataType.ml_string_ Then
                ' A property becoming ml_string gets one nullable string column per translation,
                ' with that language's collation, the property's length and the translation
                ' default when set.
                For Each tinf As PropertyTranslationsList.TranslationInfo In propsTransArr
                    colName = tinf.Name
                    Dim col As New InnovatorDBColumn(colName, InnovatorDataType.string_)
                    If Not String.IsNullOrEmpty(tinf.Default_value) Then
                        col.DefaultValue = tinf.Default_value
                    End If
                    col.Collation = tinf.Lang_collation
                    col.StoredLength = propNew.Stored_length
                    col.Nullable = True

                    Me.InnDatabase.AddColumn(ItemTypeTableName, col)
                Next
            Else

                ' Other types get a single column that is NOT NULL when required, plus an index
                ' and unique-constraint membership as flagged.
                Dim con As New InnovatorDBColumn(propNew.Name, propNew.Data_type)
                con.Nullable = Not propNew.Is_required              'if prop is required - must be not null 
                con.DefaultValue = propNew.Default_value
                con.Precision = propNew.Prec
                con.Scale = propNew.Scale
                con.StoredLength = propNew.Stored_length
                Me.InnDatabase.AddColumn(ItemTypeTableName, con)
                If propNew.Is_indexed Then
                    Me.InnDatabase.AddIndex(ItemTypeTableName, propNew.Name)
                End If
                If propNew.Is_keyed Then
                    Me.DB.AddToUniqueConstraint(Me.InnDatabase, ItemTypeID, ItemTypeTableName, propID, propNew.Name)
                End If
            End If
        ElseIf propNew.Data_type = InnovatorDataType.federated_ OrElse propNew.Data_type = InnovatorDataType.foreign_ Then
            'new property has no columns, so the columns of old property must be dropped
            If propOld.Data_type = InnovatorDataType.ml_string_ Then
                ' Dropping removes every translation column for ml_string. Otherwise it drops
                ' constraints, index, unique membership and then the column itself, in that order.
                For Each tinf As PropertyTranslationsList.TranslationInfo In propsTransArr
                    colName = tinf.Name

                    Me.InnDatabase.DropColumnConstraints(ItemTypeTableName, colName)

                    Me.InnDatabase.DropColumn(ItemTypeTableName, colName)
                Next
            Else
                Me.InnDatabase.DropColumnConstraints(ItemTypeTableName, propOld.Name)

                If propOld.Is_indexed Then
                    Me.InnDatabase.RemoveIndex(ItemTypeTableName, propOld.Name)
                End If

                If propOld.Is_keyed Then
                    Me.DB.RemoveFromUniqueConstraint(Me.InnDatabase, ItemTypeID, ItemTypeTableName, propID)
                End If

                Me.InnDatabase.DropColumn(ItemTypeTableName, propOld.Name)

            End If

        Else

            'special case for both multy lang fields
            If propNew.Data_type = InnovatorDataType.ml_string_ Then
                ' nPropsTransArr lists translations for the new name, with defaults merged from
                ' the old ml_string property and the request. oPropsTransArr lists those of the
                ' old name, and its third argument is True only when the old property already was
                ' ml_string.
                Dim nPropsTransArr As PropertyTranslationsList = I18NHelper.GetTranslationsList4Property(propNew.Name, ItemTypeID, False)
                beforePropertyUpdate_populateByDefaultValues(nPropsTransArr, propItem, CStr(IIf(propOld.Data_type = InnovatorDataType.ml_string_, propOld.Name, "")))
                Dim oPropsTransArr As PropertyTranslationsList = I18NHelper.GetTranslationsList4Property(propOld.Name, ItemTypeID, CBool(IIf(propOld.Data_type = InnovatorDataType.ml_string_, True, False)))

                ' 1. drop index with any old definited column 
                ' 2. drop all constrains of any old column
                If propOld.Data_type <> propNew.Data_type Then
                    ' Turning a single column into ml_string removes its index, key membership and
                    ' constraints. Staying ml_string only drops the constraints of each old
                    ' translation column.
                    If propOld.Is_indexed Then
                        Me.InnDatabase.RemoveIndex(ItemTypeTableName, propOld.Name)
                    End If

                    If propOld.Is_keyed Then
                        Me.DB.RemoveFromUniqueConstraint(Me.InnDatabase, ItemTypeID, ItemTypeTableName, propID)
                    End If

                    Me.InnDatabase.DropColumnConstraints(ItemTypeTableName, propOld.Name)
                Else
                    For j As Integer = 0 To oPropsTransArr.Count - 1
                        Me.InnDatabase.DropColumnConstraints(ItemTypeTableName, oPropsTransArr(j).Name)
                    Next
                End If


                'add translation columns which don't exist yet
                For Each tinf As PropertyTranslationsList.TranslationInfo In oPropsTransArr
                    ' Missing translation columns are created under the old names, so the rename
                    ' step below finds every column it pairs.
                    colName = tinf.Name
                    If Not Me.InnDatabase.TableColumnExists(ItemTypeTableName, colName) Then
                        Dim col As New InnovatorDBColumn(colName, tinf.Data_type)
                        col.Nullable = True
                        col.StoredLength = propNew.Stored_length
                        col.Collation = tinf.Lang_collation
                        Me.InnDatabase.AddColumn(ItemTypeTableName, col)
                    End If
                Next

                ' Names matched by Constants.systemProperties cannot be renamed, and the error
                ' stops the method before any column rename.
                If propOld.Name <> propNew.Name Then
                    'process renaming ML-properties
                    If Constants.systemProperties.IsMatch(propOld.Name) Then
                        Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", propOld.Name)
                        XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                            _error, _
                            "This property is used as system by Innovator Platform and may not be renamed.")
                        Exit Sub
                    End If
                    ' Old and new translation columns are paired by Lang_id. A language present on
                    ' only one side is not renamed.
                    For Each oPRecord As PropertyTranslationsList.TranslationInfo In oPropsTransArr

                        For Each nPRecord As PropertyTranslationsList.TranslationInfo In nPropsTransArr

                            If oPRecord.Lang_id = nPRecord.Lang_id Then

                                Me.InnDatabase.RenameColumn(ItemTypeTableName, oPRecord.Name, nPRecord.Name)

                            End If
                        Next

                    Next
                End If

                'check if default value of any translation is set
                Dim needRedefineColumnDefinition As Boolean = False
                ' needRedefineColumnDefinition becomes True as soon as a language present on both
                ' sides has a non-empty new default.
                For Each nPRecord As PropertyTranslationsList.TranslationInfo In nPropsTransArr
                    For Each oPRecord As PropertyTranslationsList.TranslationInfo In oPropsTransArr
                        If oPRecord.Lang_id = nPRecord.Lang_id AndAlso nPRecord.Default_value <> "" Then
                            needRedefineColumnDefinition = True
                            Exit For
                        End If
                    Next
                    If needRedefineColumnDefinition Then Exit For
                Next

                ' Each paired translation column is altered when the type, stored length or its
                ' default differ. It then gets a default constraint with the default cast to
                ' string; an empty default adds no constraint.
                If propNew.Data_type <> propOld.Data_type OrElse Not propNew.Stored_length.Equals(propOld.Stored_length) OrElse needRedefineColumnDefinition Then
                    For Each nPRecord As PropertyTranslationsList.TranslationInfo In nPropsTransArr
                        For Each oPRecord As PropertyTranslationsList.TranslationInfo In oPropsTransArr
                            If oPRecord.Lang_id = nPRecord.Lang_id AndAlso
                                (propNew.Data_type <> propOld.Data_type OrElse Not propNew.Stored_length.Equals(propOld.Stored_length) OrElse nPRecord.Default_value <> oPRecord.Default_value) Then
                                Dim colX As New InnovatorDBColumn(nPRecord.Name, InnovatorDataType.string_)
                                colX.Nullable = True
                                colX.StoredLength = propNew.Stored_length
                                colX.Collation = nPRecord.Lang_collation
                                Me.InnDatabase.AlterColumn(ItemTypeTableName, colX)
                                Dim defVal As String = nPRecord.Default_value
                                If Not String.IsNullOrEmpty(defVal) Then
                                    defVal = Me.InnDatabase.sqlCast(defVal, InnovatorDataType.string_)
                                    Me.InnDatabase.AddColumnConstraints(ItemTypeTableName, colX.Name, defVal)
                                End If
                            End If
                        Next
                    Next
                End If

            Else
                ' A property leaving ml_string keeps only the default-language translation column;
                ' all other translation columns lose their constraints and are dropped.
                If propOld.Data_type = InnovatorDataType.ml_string_ Then
                    Dim tPropsTransArr As PropertyTranslationsList = I18NHelper.GetTranslationsList4Property(propOld.Name, ItemTypeID, True)

                    For Each tinf As PropertyTranslationsList.TranslationInfo In tPropsTransArr
                        colName = tinf.Name
                        If Not tinf.Lang_is_default Then
                            ' 1. drop index with any old definited column 
                            ' 2. drop all constrains of any old column
                            Me.InnDatabase.DropColumnConstraints(ItemTypeTableName, colName)
                            Me.InnDatabase.DropColumn(ItemTypeTableName, colName)
                        End If
                    Next
                End If

                ' Renaming a non-system property renames its column, and propName then holds the
                ' new name for every statement after this point.
                If propNew.Name = propOld.Name Then
                Else
                    If Constants.systemProperties.IsMatch(propOld.Name) Then
                        Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", propOld.Name)
                        XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                                            _error, _
                                            "This property is used as system by Innovator Platform and may not be renamed.")
                        Exit Sub
                    Else
                        Me.InnDatabase.RenameColumn(ItemTypeTableName, propOld.Name, propNew.Name)

                        propName = propNew.Name

                    End If
                End If

                ' A data-source change counts when the property becomes item, or stays item with a
                ' new non-empty data_source. source_id and related_id are excluded because their
                ' change went through the RelationshipType path above.
                Dim dataSourcePropRequired As Boolean = (propNew.Data_type = InnovatorDataType.item_ AndAlso propOld.Data_type <> InnovatorDataType.item_)
                If Not dataSourcePropRequired AndAlso propNew.Data_type = InnovatorDataType.item_ Then
                    dataSourcePropRequired = ((propNew.Data_source <> "") AndAlso (propOld.Data_source <> propNew.Data_source))
                End If

                ' Any non-NULL value in the column blocks the change. Example: three filled rows
                ' give a count of 3 and the OldDataSourceUsed fault.
                If dataSourcePropRequired AndAlso
                    Not propOld.Name = "related_id" AndAlso
                    Not propOld.Name = "source_id" Then
                    'data source can be changed only if no item uses the property

                    relationshipTypeTable = ("SELECT COUNT(" + propName + ") " _
                        + " FROM " _
                        + Me.InnDatabase.GetTableName(ItemTypeTableName) _
                        + " WHERE " + propName + " IS NOT NULL")
                    data = Me.InnDatabase.ExecuteSelectCommand(relationshipTypeTable)

                    Dim count As Integer = CInt(data(0))
                    If count > 0 Then
                        Dim _error As String = _
                            Me.CCO.ErrorLookup.Lookup("BeforePropertyUpdate_OldDataSourceUsed", ownerItemType.Name, propNew.Name)
                        XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _error)
                        Exit Sub
                    End If
                End If

                ' newProperty is the definition text built from propOld, and oldProperty the one
                ' built from propNew. Differing text, for example length 32 against 64 or a
                ' toggled required flag, means the column itself must change.
                Dim newDtClmn As New InnovatorDBColumn(propName, propOld.Data_type)
                newDtClmn.DefaultValue = propOld.Default_value
                newDtClmn.Nullable = Not propOld.Is_required
                newDtClmn.Precision = propOld.Prec
                newDtClmn.Scale = propOld.Scale
                newDtClmn.StoredLength = propOld.Stored_length
                Dim newProperty As String = _
                    Me.InnDatabase.GetColumnDefinition(newDtClmn, ActionOnDbTableColumn.Add)
                Dim colX As New InnovatorDBColumn(propName, propNew.Data_type)
                colX.DefaultValue = propNew.Default_value
                colX.Nullable = Not propNew.Is_required
                colX.Precision = propNew.Prec
                colX.Scale = propNew.Scale
                colX.StoredLength = propNew.Stored_length
                Dim oldProperty As String = _
                    Me.InnDatabase.GetColumnDefinition(colX, ActionOnDbTableColumn.Add)
                If oldProperty <> newProperty Then
                    'column definition is changed
                    If Not propOld.CanBeCustomizedSuchWay(propNew) Then

                        ' When CanBeCustomizedSuchWay rejects the new definition, the error stops
                        ' the method before any index, constraint or column change.
                        Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", propOld.Name)
                        XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                            _error, _
                            "This property is used as system by Innovator Platform and may not be customized.")
                        Exit Sub
                    Else
                        ' Decimal columns use a per-property user-defined type named DATA_TYPE_
                        ' plus the property id, for example DATA_TYPE_ABC for id ABC. It is
                        ' created when the column becomes decimal, altered when precision, scale
                        ' or nullability change, and dropped when the column stops being decimal.
                        If colX.DataType = InnovatorDataType.decimal_ Then
                            Dim newDefinition As String = _
                                   Me.InnDatabase.GetSQLType(colX.DataType, New Nullable(Of Integer), colX.Precision, colX.Scale)
                            Dim nullDefinition As String
                            If colX.Nullable Then
                                nullDefinition = "NULL"
                            Else
                                nullDefinition = "NOT NULL"
                            End If
                            ''create or alter
                            Dim udtName As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "DATA_TYPE_{0}", propID)
                            If newDtClmn.DataType <> InnovatorDataType.decimal_ Then
                                'This case occurs when prop becomes decimal. Therefore we create new domain with this name
                                Me.InnDatabase.CreateUserDifinedDataType(udtName, newDefinition, nullDefinition)
                            ElseIf (newDtClmn.Precision <> colX.Precision OrElse newDtClmn.Scale <> colX.Scale OrElse newDtClmn.Nullable <> colX.Nullable) Then
                                'This case occurs when prop was decimal AND was changed. Therefore we alter domain with this name
                                Me.InnDatabase.AlterUserDifinedDataType(udtName, newDefinition, nullDefinition)
                            End If
                        ElseIf colX.DataType <> InnovatorDataType.decimal_ AndAlso propOld.Data_type = InnovatorDataType.decimal_ Then
                            'This case occurs when prop was decimal and now change to something else. Therefore we drop domain with this name
                            Dim udtName As String = _
                                String.Format(System.Globalization.CultureInfo.InvariantCulture, "DATA_TYPE_{0}", propID)
                            Me.InnDatabase.DropUserDifinedDataType(udtName)

                        End If

                        ' The column is rebuilt in order: leave the unique constraint, drop the
                        ' index and constraints, alter, add the default, re-add the index, then
                        ' rejoin the unique constraint. Removal uses the old flags and re-adding
                        ' uses the new ones, so a flag switched off is not restored.
                        If propOld.Is_keyed Then
                            Me.DB.RemoveFromUniqueConstraint(Me.InnDatabase, ItemTypeID, ItemTypeTableName, propID)
                        End If
                        If propOld.Is_indexed Then
                            Me.InnDatabase.RemoveIndex(ItemTypeTableName, propName)
                        End If
                        'drop constraints and change column
                        Me.InnDatabase.DropColumnConstraints(ItemTypeTableName, propName)
                        Me.InnDatabase.AlterColumn(ItemTypeTableName, colX)
                        If Not String.IsNullOrEmpty(colX.DefaultValue) Then
                            'add the SQL format of value, new value for constraint
                            Dim newConConstraintValue As String = _
                                Me.InnDatabase.sqlCast(propNew.Default_value, propNew.Data_type, propNew.Stored_length, propNew.Prec, propNew.Scale)

                            Me.InnDatabase.AddColumnConstraints(ItemTypeTableName, propName, newConConstraintValue)

                        End If
                        If propNew.Is_indexed Then
                            Me.InnDatabase.AddIndex(ItemTypeTableName, propName)
                        End If

                        If propNew.Is_keyed Then
                            Me.HandleUniqueConstraintChange(instructions, True, ItemTypeID, ItemTypeTableName, propID, propName)
                        End If
                    End If

                Else
                    ' With an unchanged definition, only the index flag (applied at once) and the
                    ' keyed flag (via HandleUniqueConstraintChange, so it may be postponed) are
                    ' reconciled.
                    If propNew.Is_indexed <> propOld.Is_indexed Then
                        If propNew.Is_indexed AndAlso (Not propOld.Is_indexed) Then
                            'add index to DB column
                            Me.InnDatabase.AddIndex(ItemTypeTableName, propName)

                        ElseIf (Not propNew.Is_indexed) AndAlso propOld.Is_indexed Then
                            Me.InnDatabase.RemoveIndex(ItemTypeTableName, propName)
                        End If

                    End If
                    ' isKeyedFlow is True when the property becomes keyed (add to the constraint)
                    ' and False when it stops being keyed (remove).
                    If (propNew.Is_keyed AndAlso Not propOld.Is_keyed) OrElse (Not propNew.Is_keyed AndAlso propOld.Is_keyed) Then
                        Dim isKeyedFlow As Boolean = (propNew.Is_keyed AndAlso Not propOld.Is_keyed)
                        HandleUniqueConstraintChange(instructions, isKeyedFlow, ItemTypeID, ItemTypeTableName, propID, propName)
                    End If
                End If


                ' Only the single-column branch checks Keyed_name_order. Any change there sets
                ' rebuild_keyed_name, which AfterPropertyUpdate reads once the row is written.
                If Not propOld.Keyed_name_order.Equals(propNew.Keyed_name_order) Then
                    AfterUpdateKeys.Add("rebuild_keyed_name", True)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets Default_value on the entries in transArr in place. Values come first from the old
    ''' ml_string property's translations, matched by Lang_id, then from the request's default_value
    ''' translation nodes, so values from the request win.
    ''' </summary>
    Private Sub beforePropertyUpdate_populateByDefaultValues(ByVal transArr As PropertyTranslationsList, ByVal propItm As XmlElement, ByVal oldMLPropNm As String)


        ' Nothing and "" both skip the lookup of the old property's defaults.
        If oldMLPropNm IsNot Nothing AndAlso oldMLPropNm <> "" Then
            ' find old prop & get it default vals
            Dim inputParams As New InnovatorDBCommandParameterCollection
            inputParams.Add("@id", InnovatorDataType.item_, Me.CCO.XML.GetNotEmptyId(propItm))
            Dim data As InnovatorDataSet = Me.CCO.Variables.InnDatabase.ExecuteSelectCommand( _
                                "SELECT [source_id] FROM " & Me.InnDatabase.GetTableName("PROPERTY") & " WHERE [id]=@id", inputParams)
            ' The id of the request's Property item must exist in the PROPERTY table; otherwise an
            ' ArgumentException naming that id is thrown.
            If (data.Eof) Then
                Throw New ArgumentException("Input Property Item has incorrect id=" & propItm.GetAttribute("id"))
            End If
            Dim parentItID As String = CStr(data("source_id", ""))
            Dim tlist As PropertyTranslationsList = I18NHelper.GetTranslationsList4Property(oldMLPropNm, parentItID, True)

            For Each elemFnd As PropertyTranslationsList.TranslationInfo In tlist
                For Each elemRep As PropertyTranslationsList.TranslationInfo In transArr
                    If elemRep.Lang_id = elemFnd.Lang_id Then
                        Dim vl As String = elemFnd.Default_value
                        If vl IsNot Nothing Then
                            elemRep.Default_value = vl
                        End If
                    End If
                Next
            Next
        End If

        'compile translations array for defaul value get
        Dim itt As ItemTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "ItemType")
        ' ItemType's own default_value translations give each language's XPath into the request. A
        ' language whose node is absent keeps the default gathered so far.
        Dim transRules As PropertyTranslationsList = I18NHelper.GetTranslationsList4Property("default_value", itt.Id, False)
        'collect default values for current property
        For Each transRecord As PropertyTranslationsList.TranslationInfo In transArr
            For Each rLng As PropertyTranslationsList.TranslationInfo In transRules
                If transRecord.Lang_id = rLng.Lang_id Then
                    'get & change default value
                    Dim newDefVal As String = CCO.XML.GetItemProperty(propItm, rLng.Xpath)
                    If newDefVal IsNot Nothing Then
                        transRecord.Default_value = newDefVal
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Detects an is_default toggle on an Allowed Permission and registers the source permission
    ''' for a transaction check: "1" when it becomes the default, "0" when it stops. A Nothing
    ''' string equals "" in VB, so an is_default missing from the request also counts as "0".
    ''' </summary>
    Private Sub BeforeAllowedPermissionUpdate(ByRef AllowedPermission As XmlElement, ByRef errorDom As XmlDocument)
        Dim is_default As String
        Dim is_prop_id As String
        Dim qItLP As String
        Dim Result As InnovatorDatabase
        Dim inputParams As InnovatorDBCommandParameterCollection
        Dim data As InnovatorDataSet
        Dim oldDefValue As String
        Dim source_permission As String

        errorDom.LoadXml("<empty />")

        ' A missing or empty is_default is read as "0", which is what the comparison with the
        ' stored value below uses.
        is_default = GetItemProperty(AllowedPermission, "is_default")
        If is_default = "" Then
            'If value "" set null
            is_default = "0"
        End If

        source_permission = GetItemProperty(AllowedPermission, "source_id")
        is_prop_id = Me.CCO.XML.GetNotEmptyId(AllowedPermission)
        oldDefValue = ""

        Result = Me.InnDatabase

        qItLP = "" _
                     & " SELECT is_default FROM " _
                     & Me.InnDatabase.GetTableName("ALLOWED_PERMISSION") _
                     & " WHERE id=@id"

        inputParams = New InnovatorDBCommandParameterCollection()
        inputParams.Add("@id", InnovatorDataType.item_, is_prop_id)

        data = Result.ExecuteSelectCommand(qItLP, inputParams)
        If data.Eof Then
            Dim _error As String = Me.CCO.ErrorLookup.Lookup("BeforeAllowedPermissionUpdate_PermWithIDNotFound", is_prop_id)
            XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, _
                                _error)
            Exit Sub
        Else
            oldDefValue = CStr(data(0))
        End If

        Result = Nothing

        'if is_default value is changed the permission must be checked in transaction
        If (is_default = "1" AndAlso oldDefValue = "0") Then
            ' No check is registered when the value does not change, for example stored "1" and
            ' requested "1".
            Me.CCO.Transaction.TransactionAddPermissionToCheck(source_permission, "1")
        End If
        If (is_default = "0" AndAlso oldDefValue = "1") Then
            Me.CCO.Transaction.TransactionAddPermissionToCheck(source_permission, "0")
        End If
    End Sub

    ''' <summary>
    ''' Follows an ItemType row update. With makeVersionable True, the table's rows get config_id
    ''' taken from id. Stored grid layout settings for this type and for relationship types related
    ''' to it are reset, and the cached RelationshipTypes from both cache lists are cleared.
    ''' </summary>
    Private Sub AfterItemTypeUpdate(ByVal ItemTypeID As String, ByVal makeVersionable As Boolean, ByRef errorDom As XmlDocument)
        errorDom.LoadXml("<empty />")
        Dim innDb As InnovatorDatabase = Me.InnDatabase
        Dim inputParams As New InnovatorDBCommandParameterCollection()
        Dim relTypes As RelTypesList
        Dim data As InnovatorDataSet
        Dim relTypeIds As Stack(Of String)
        Dim query As String
        Dim tableName As String

        ' The table name is read back from the ItemType row, so a rename made by
        ' BeforeItemTypeUpdate is already reflected.
        If makeVersionable Then
            query = " SELECT [instance_data] FROM " & Me.InnDatabase.GetTableName("ITEMTYPE") & " WHERE [id]=@id"
            inputParams.Add("@id", InnovatorDataType.item_, ItemTypeID)
            data = innDb.ExecuteSelectCommand(query, inputParams)
            tableName = Me.InnDatabase.GetTableName(data("instance_data").ToString())
            query = "UPDATE " & tableName & " SET [config_id]=[id], [generation]=@generation"
            inputParams.Clear()
            inputParams.Add("@generation", InnovatorDataType.string_, "1")
            innDb.ExecuteSQL(query)
        End If

        'reset grid layouts of the item type
        query = ""
        ' Each layout reset runs only when its layout ItemType is in the cache. When both are, the
        ' two UPDATEs go as one batch joined by ";" with a shared @id parameter.
        If Me.CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Name, "Core_ItemGridLayout") IsNot Nothing Then
            query = "UPDATE " & Me.InnDatabase.GetTableName("core_itemgridlayout") & " SET [col_order]=NULL, [col_widths]=NULL WHERE [item_type_id]=@id"
        End If
        If Me.CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Name, "Core_RelGridLayout") IsNot Nothing Then
            If query.Length > 0 Then
                query &= ";"
            End If
            query = query & " UPDATE " & Me.InnDatabase.GetTableName("core_relgridlayout") _
                & " SET [col_order]=NULL, [col_widths]=NULL, [search_vis]=NULL  WHERE [rel_type_id] IN (SELECT [id] FROM " _
                & Me.InnDatabase.GetTableName("RELATIONSHIPTYPE") & " WHERE [related_id]=@id)"
        End If
        If query.Length > 0 Then
            inputParams.Clear()
            inputParams.Add("@id", InnovatorDataType.item_, ItemTypeID)
            innDb.ExecuteSQL(query, inputParams)
        End If

        'clear relationship types of the item type in cache
        relTypeIds = New Stack(Of String)()
        ' Ids are collected from both cache lists first, then each RelationshipType entry is
        ' cleared; an id appearing in both lists is simply cleared twice.
        relTypes = Me.CCO.Cache.GetRelTypesListFromCache(ItemTypeID, True)
        If relTypes IsNot Nothing Then
            For i As Integer = 0 To relTypes.Count - 1
                relTypeIds.Push(relTypes(i).Id)
            Next
        End If
        relTypes = Me.CCO.Cache.GetUsedasRelTypesListFromCache(ItemTypeID)
        If relTypes IsNot Nothing Then
            For i As Integer = 0 To relTypes.Count - 1
                relTypeIds.Push(relTypes(i).Id)
            Next
        End If
        While relTypeIds.Count > 0
            Me.CCO.Cache.ClearCachedItem("RelationshipType", relTypeIds.Pop())
        End While
    End Sub

    ''' <summary>
    ''' Only resets errorDom to &lt;empty /&gt;, so the caller's fault check after the post-update
    ''' helpers finds nothing for RelationshipType.
    ''' </summary>
    Private Shared Sub AfterRelationshipTypeUpdate(ByVal errorDom As XmlDocument)
        errorDom.LoadXml("<empty />")
    End Sub

    ''' <summary>
    ''' Finds the owning ItemType through the Property row's source_id and clears its cached
    ''' properties. When BeforePropertyUpdate set rebuild_keyed_name, it asks RebuildKeyedName to
    ''' rebuild keyed names for that type, passing the type name inside an ItemTypes element; any
    ''' fault stays in errorDom for the caller.
    ''' </summary>
    Private Sub AfterPropertyUpdate(ByRef propertyID As String, ByVal AfterUpdateKeys As Hashtable, ByRef errorDom As XmlDocument)
        errorDom.LoadXml("<empty />")
        Dim ItypeId As String

        'reading ItemType ID
        Dim query As String = _
            (" SELECT source_id " _
            & " FROM " _
            & Me.InnDatabase.GetTableName("PROPERTY") _
            & " WHERE id=@id")

        Dim inputParams As New InnovatorDBCommandParameterCollection()
        inputParams.Add("@id", InnovatorDataType.item_, propertyID)

        Dim data As InnovatorDataSet = Me.InnDatabase.ExecuteSelectCommand(query, inputParams)
        ItypeId = CStr(data("source_id"))
        'clear cache
        Me.CCO.Cache.ClearPropertiesInCache(ItypeId)
        'Internal action with keyed name rebuild 
        If Not AfterUpdateKeys Is Nothing AndAlso AfterUpdateKeys.Contains("rebuild_keyed_name") Then
            ' The rebuild runs only after the property cache is cleared, so it works with the
            ' updated property definitions.
            Dim alDoGet As XmlDocument
            Dim itType As ItemTypeInfo = Me.CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, ItypeId)
            alDoGet = Me.CCO.XML.CreateXMLDocument()
            alDoGet.LoadXml("<ItemTypes>" + itType.Name + "</ItemTypes>")
            Me.CCO.DB.RebuildKeyedName(alDoGet, errorDom)
            If XML.HasAnyFault(errorDom) Then
                Exit Sub
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
