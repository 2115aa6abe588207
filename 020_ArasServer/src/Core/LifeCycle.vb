' Changes the lifecycle state of items and lists the transitions the current user may take from an
' item's state. Promotion reads each item's state and owner columns, groups the items by current
' state and loads the transitions out of each state to the requested state name. Each item is then
' bound to the first transition whose role the user satisfies. For each transition that received
' items, the pre method runs, then SetItemState writes the new state, then the post method and
' promote email are queued. Resetting or defaulting the lifecycle goes through the same
' SetItemState path one item at a time, with no transition.
Imports System.Xml
Imports System.Text
Imports System.Globalization

Namespace Aras.Server.Core

    Public Class LifeCycle : Inherits CCProxy

        ''' <summary>
        ''' Per-instance counter that makes each synthetic transition id built in SetItemState
        ''' different when no real transition is given.
        ''' </summary>
        Private Aras_UnexistingTransition_Counter As Integer

        Public Sub New(ByRef callContext As CallContext)
            MyBase.New(callContext)
        End Sub

        ''' <summary>
        ''' Fills outDom with the Life Cycle Transition items the current user may take from the
        ''' requested item's current state, or with an empty response when there are none or the
        ''' item cannot be read.
        ''' </summary>
        Public Sub GetItemNextStates(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
            Dim ItemNode As XmlElement = CCO.XML.GetNotNullRequestItem(inDom)
            Dim Id As String = CCO.XML.GetNotEmptyId(ItemNode)
            Dim ItemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(ItemNode)

            Dim PromoteItemData As PromoteItemInfo
            Try
                ' Throws an InnovatorServerException, for example when the item's current_state is
                ' empty; such failures are turned into an empty response rather than a fault.
                PromoteItemData = GetItemsToPromoteInfo(ItemType, Id, outDom)
            Catch ex As InnovatorServerException
                MakeBorders(outDom)
                Return
            End Try
            Dim LCS As LCSInfo = CCO.Cache.GetLCSFromCache_New(PromoteItemData.current_state_id)
            ' Passing Nothing as the target name skips the to-state filter, so every transition
            ' out of the current state in its map is returned.
            Dim transitions As TransitionInfo() = GetTransitionsFromTo(LCS, Nothing)
            Dim idlist As New List(Of String)(transitions.Length)
            For i As Integer = 0 To transitions.Length - 1
                Dim transition = transitions(i)
                ' Only transitions whose role the current user satisfies for this item, by
                ' identity, Creator, Manager, Owner or team role, are offered.
                If transition.AllowPromote(PromoteItemData) Then
                    idlist.Add(transition.id)
                End If
            Next
            If idlist.Count = 0 Then
                MakeBorders(outDom)
            Else
                ' outDom is passed ByRef and replaced with a new document holding the allowed
                ' transitions and the id, name, label and keyed_name of their to_state.
                outDom = CCO.GetItem.GetItemByIdList(CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Life Cycle Transition"), idlist.ToArray(), "id,get_comment,to_state(id,name,label,keyed_name)", Nothing, Nothing, Nothing)
            End If
        End Sub
        ''' <summary>
        ''' Single-id wrapper over the map version. The map is never empty here because the map
        ''' version throws when no row is found, so the first entry is this item.
        ''' </summary>
        Private Function GetItemsToPromoteInfo(itemType As ItemTypeInfo, id As String, responseDom As XmlDocument) As PromoteItemInfo
            Dim promoteInfoMap As Dictionary(Of String, PromoteItemInfo) = GetItemsToPromoteInfo(itemType, New ItemCriteria(CCO, "[ID]", New String() {id}), responseDom)
            Dim enumerator As Dictionary(Of String, PromoteItemInfo).Enumerator = promoteInfoMap.GetEnumerator()
            ' Dictionary enumerators start before the first element, so MoveNext must be called
            ' before Current holds a value.
            enumerator.MoveNext()
            Return enumerator.Current.Value
        End Function
        ''' <summary>
        ''' Reads the promotion-relevant columns of every item matching the criteria and returns
        ''' them keyed by item id. The first locked item or item with no current state aborts the
        ''' whole call.
        ''' </summary>
        Private Function GetItemsToPromoteInfo(itemType As ItemTypeInfo, criteria As ItemCriteria, ByVal responseDom As XmlDocument) As Dictionary(Of String, PromoteItemInfo)
            With InnDatabase
                Dim itemTypeName As String = itemType.Name
                Dim sqlQuery As String = _
                    "SELECT [id], " + vbCrLf + _
                    "       [current_state], " + vbCrLf + _
                    "       [locked_by_id], " + vbCrLf + _
                    "       [managed_by_id], " + vbCrLf + _
                    "       [created_by_id], " + vbCrLf + _
                    "       [owned_by_id], " + vbCrLf + _
                    "       [team_id] " + vbCrLf + _
                    "FROM   " + .GetTableName(itemType) + vbCrLf + _
                    "WHERE  " + criteria.SqlClause

                ' The parameter collection is built from the criteria so the placeholders in
                ' criteria.SqlClause receive their values.
                Dim parameters As New InnovatorDBCommandParameterCollection(criteria)

                Dim ItemSet As InnovatorDataSet = .ExecuteSelectCommand(sqlQuery, parameters)

                ' No matching row at all is reported as item-not-found; the details carry no type
                ' or id.
                If ItemSet.Eof Then Throw ItemNotFoundException.Create(CCO.ErrorLookup, New FailedItemDetails(Nothing))

                Dim promoteInfoMap As New Dictionary(Of String, PromoteItemInfo)(ItemSet.RowsNumber)
                While Not ItemSet.Eof
                    Dim id = CStr(ItemSet("id"))
                    ' One locked item aborts the whole batch, so a promote of several ids either
                    ' reads all of them or none.
                    If Not ItemSet.IsNull("locked_by_id") Then
                        Throw ItemIsLockedException.Create(CCO.ErrorLookup, New FailedItemDetails(itemTypeName, CriteriaType.Id, id))
                    End If
                    Dim current_state_id = CStr(ItemSet("current_state"))
                    ' An item with no lifecycle state cannot be promoted, since transitions are
                    ' looked up by the current state id.
                    If String.IsNullOrEmpty(current_state_id) Then
                        Throw New InnovatorServerException(FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("PromoteItem_InternalErrorCurrentStateNull"))
                    End If

                    ' Keyed by id, so a repeated row for the same id overwrites the earlier entry
                    ' instead of failing.
                    promoteInfoMap(id) = New PromoteItemInfo( _
                        CStr(ItemSet("created_by_id")), _
                        CStr(ItemSet("managed_by_id")), _
                        CStr(ItemSet("owned_by_id")), _
                        CStr(ItemSet("team_id")), _
                        current_state_id _
                    )
                    ItemSet.MoveNext()
                End While
                Return promoteInfoMap
            End With
        End Function

        ''' <summary>
        ''' Promotes every item matched by the request to the state named in its "state" property,
        ''' returning "Ok." or a fault in outDom. An item with no permitted transition stops the
        ''' call with an error.
        ''' </summary>
        Public Sub PromoteItem(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
            ' Clears outDom so earlier content cannot mix with the error or Ok message written
            ' below.
            outDom.RemoveAll()
            Dim comments As String
            Dim node As XmlElement = CCO.XML.GetNotNullRequestItem(inDom)
            Dim itemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(node)
            Dim typeName As String = itemType.Name

            Dim criteria As New ItemCriteria(CCO, "[ID]", node)
            Dim idlist() As String

            Dim requestedState As String = CCO.XML.GetItemProperty(node, "state")
            ' The target is a state name, not an id; without it no transition can be chosen.
            If String.IsNullOrEmpty(requestedState) Then
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("PromoteItem_TargetStateNameNotFound"), "LifeCycle: PromoteItem: GetItemProperty of state returned an empty String.")
                Return
            End If
            Dim itemsToPromote As Dictionary(Of String, PromoteItemInfo) = GetItemsToPromoteInfo(itemType, criteria, outDom)
            'key is the current_state_id. Value is the list of item.ID that have current_state_id
            Dim itemToPromotesBySateId As New Dictionary(Of String, List(Of String))
            ' Items in different states need different transitions, so they are grouped by current
            ' state. For example, items A and B in state S1 and C in S2 give {S1: [A, B], S2:
            ' [C]}.
            For Each promoteInfoPair As KeyValuePair(Of String, PromoteItemInfo) In itemsToPromote
                Dim current_state_id = promoteInfoPair.Value.current_state_id
                Dim itemsToPromoteOfThisState As List(Of String) = Nothing
                If Not itemToPromotesBySateId.TryGetValue(current_state_id, itemsToPromoteOfThisState) Then
                    itemsToPromoteOfThisState = New List(Of String)
                    itemToPromotesBySateId.Add(current_state_id, itemsToPromoteOfThisState)
                End If
                itemsToPromoteOfThisState.Add(promoteInfoPair.Key)
            Next
            ' The id list for history covers every item read, across all state groups.
            idlist = itemsToPromote.Keys.ToArray()

            ' History is opened for all items before any state changes.
            CCO.history.BeforeAction(HistorableActions.Promote, itemType, idlist)
            comments = CCO.XML.GetItemProperty(node, "comments")
            ' Only a missing comments property falls back to the target state name; an empty
            ' string is kept as is.
            If comments Is Nothing Then
                comments = requestedState
            End If
            For Each promoteGroups As KeyValuePair(Of String, List(Of String)) In itemToPromotesBySateId
                Dim current_state_id = promoteGroups.Key
                Dim lcs = CCO.Cache.GetLCSFromCache_New(current_state_id)
                ' The transitions are loaded once per source state and then shared by every item
                ' of that group, which is why each transition collects its own item ids.
                Dim transitionsOfThisState = GetTransitionsFromTo(lcs, requestedState)
                'bind transitions with items. So we can decide how to promote which item. 
                For i As Integer = 0 To promoteGroups.Value.Count - 1
                    Dim idOfItemToPromote = promoteGroups.Value(i)
                    Dim promoteItemInfo As PromoteItemInfo = itemsToPromote(idOfItemToPromote)
                    Dim promoted As Boolean = False
                    ' Each item takes the first permitted transition in query order, so when
                    ' several transitions reach the same state only one of them promotes a given
                    ' item.
                    For t = 0 To transitionsOfThisState.Length - 1
                        Dim transition = transitionsOfThisState(t)
                        If transition.AllowPromote(promoteItemInfo) Then
                            promoted = True
                            transition.idlistToPromoteByThisTransition.Add(idOfItemToPromote)
                            Exit For
                        End If
                    Next
                    ' Checking happens group by group, so state groups handled in earlier
                    ' iterations of the outer loop have already had their states written when this
                    ' error is returned.
                    If Not promoted Then
                        XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("PromoteItem_InternalErrorTransitionNotFound", typeName, lcs.Keyed_Name, requestedState), _
                                            "LifeCycle: PromoteItem: Transition to promote " + typeName + " from " + lcs.Keyed_Name + " to " + requestedState + " not found")
                        Return
                    End If
                Next
                ' Runs the state change once per transition, for the whole batch of items bound to
                ' it, instead of once per item.
                For t = 0 To transitionsOfThisState.Length - 1
                    Dim transition = transitionsOfThisState(t)
                    Dim promotedIdList() As String = transition.idlistToPromoteByThisTransition.ToArray()
                    If promotedIdList.Length = 0 Then
                        'nothing to promote by this transition on this state
                        Continue For
                    End If
                    Dim transitionID As String = transition.id
                    Dim TostateId As String = transition.toState
                    Dim transitionTemplate As String = Nothing
                    ' The transition XML is built only when a pre or post method will receive it.
                    If transition.preMethod Is Nothing AndAlso transition.postMethod Is Nothing Then
                        ' transitionTemplate is needed for methods only.
                    Else
                        ' The placeholders fill the transition id, the from-state keyed name and
                        ' id, the requested state name as the to_state keyed name, the to-state
                        ' id, and the role's keyed name and id.
                        transitionTemplate = String.Format(CultureInfo.InvariantCulture, _
                            "<transition>" + vbTab + "<Item type='Life Cycle Transition' id='{0}'>" + vbTab + vbTab +
                                "<from_state keyed_name='{1}' type='Life Cycle State'>{2}</from_state>" + vbTab + vbTab +
                                "<to_state keyed_name='{3}' type='Life Cycle State'>{4}</to_state>" + vbTab + vbTab +
                                "<role keyed_name='{5}' type='Identity'>{6}</role>" + vbTab + "</Item></transition>", _
                            transitionID, _
                            lcs.Keyed_Name, _
                            current_state_id, _
                            requestedState, _
                            transition.toState, _
                            transition.roleInfo.KeyedName, _
                            transition.roleInfo.Id)
                    End If
                    ' The pre method runs before the update, so it sees the items still in their
                    ' current state; a fault in it throws before anything is written for this
                    ' transition.
                    PromoteItem_PreAndPostMethods(itemType, transition.preMethod, True, promotedIdList, transitionTemplate, transitionID, TostateId)
                    ' A False result stops the promote, leaving the response SetItemState wrote in
                    ' outDom.
                    If Not SetItemState(itemType, promotedIdList, transitionID, TostateId, New SetItemStateInstructions, outDom) Then
                        Return
                    End If
                    ' Post methods are not run here; they are registered with the transaction
                    ' along with the new state and transition id.
                    PromoteItem_PreAndPostMethods(itemType, transition.postMethod, False, promotedIdList, transitionTemplate, transitionID, TostateId)
                    ' A promote email entry is queued for this transition and its batch of items.
                    CCO.Transaction.TransactionAddPromoteEmail(TostateId, transitionID, "<Item type='" + typeName + "' idlist='" + String.Join(",", promotedIdList) + "' />")
                Next
            Next
            ' History is closed only after every group and transition has been processed, with the
            ' comment chosen above.
            CCO.history.AfterAction(HistorableActions.Promote, itemType, idlist, New History.PromoteParams(comments))
            CCO.XML.MakeResponseMessage(outDom, "Ok.")
        End Sub

        ''' <summary>
        ''' Hands each promoted item, with the transition XML appended, to the pre or post method.
        ''' Pre methods are applied at once, one item per request; post methods are queued in the
        ''' transaction. Does nothing when the transition has no such method.
        ''' </summary>
        Private Sub PromoteItem_PreAndPostMethods(ItemType As ItemTypeInfo, methodInfo As CacheMethodInfo, isPreMethod As Boolean, idlist() As String, transitionTemplate As String, transitionId As String, toStateId As String)
            If methodInfo Is Nothing Then
                Return
            End If

            ' Loads the full items so the method receives complete item XML rather than just ids.
            Dim idlistItemsResult As XmlDocument = CCO.GetItem.GetItemByIdList(ItemType, idlist, Nothing, Nothing, Nothing, Nothing)
            If XML.HasAnyFault(idlistItemsResult) Then
                Throw New InnovatorServerException(idlistItemsResult)
            End If
            Dim imlResponseDoc As XmlDocument
            Dim appItemDoc As XmlDocument
            ' The result is indexed by id so each item is processed in idlist order, independent
            ' of the order the query returned.
            Dim orderedIdlistItemNodes = CCO.Utilities.OrderResult(ItemType, idlist, idlistItemsResult, Nothing)
            appItemDoc = CreateXMLDocument()
            imlResponseDoc = CreateXMLDocument
            For i As Integer = 0 To idlist.Count - 1
                Dim idlistItemNode As XmlNode = orderedIdlistItemNodes(idlist(i))
                ' Appending the transition template to the item node lets the method read which
                ' transition, from and to state and role are involved.
                Dim idlistItemNav As XPath.XPathNavigator = idlistItemNode.CreateNavigator()
                'PromoteInstructions: <transition> 
                idlistItemNav.AppendChild(transitionTemplate)
                ' Setting the action attribute to the method name makes ApplyMethod run that
                ' method against this item.
                If isPreMethod Then
                    'PromoteInstructions: <transaction> for pre methods
                    XML.SetAttribute(idlistItemNode, "action", methodInfo.Name)

                    ' appItemDoc is reused across items, so it is emptied before the next item is
                    ' imported.
                    appItemDoc.RemoveAll()
                    appItemDoc.AppendChild(appItemDoc.ImportNode(idlistItemNode, True))
                    ' Any fault from one item's pre method throws and stops the whole promote.
                    CCO.ApplyItem.ApplyMethod(appItemDoc, imlResponseDoc)
                    If XML.HasAnyFault(imlResponseDoc) Then
                        Throw New InnovatorServerException(imlResponseDoc)
                    End If
                Else
                    ' The node is passed as an element together with the target state and
                    ' transition id so the queued post method has this context later.
                    CCO.Transaction.TransactionAddPostMethod(CType(idlistItemNode, XmlElement), methodInfo.Name, toStateId, transitionId)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the transitions leaving the given state within its own lifecycle map. When
        ''' toStateName is given, only those leading to a state of that name in the same map are
        ''' kept.
        ''' </summary>
        Private Function GetTransitionsFromTo(currentStateInfo As LCSInfo, toStateName As String) As TransitionInfo()
            Dim parameters As New InnovatorDBCommandParameterCollection()
            parameters.Add("@lc_map_id", InnovatorDataType.item_, currentStateInfo.SourceID)
            parameters.Add("@current_state_id", InnovatorDataType.item_, currentStateInfo.Id)
            Dim transitions As TransitionInfo()
            Dim transitionSet As InnovatorDataSet
            Dim sqlQuery As String = _
                "SELECT [ID], " + vbCrLf + _
                "       [PRE_ACTION], " + vbCrLf + _
                "       [POST_ACTION], " + vbCrLf + _
                "       [TO_STATE], " + vbCrLf + _
                "       [ROLE] " + vbCrLf + _
                "FROM   " + InnDatabase.GetTableName("Life_Cycle_Transition") + vbCrLf + _
                "WHERE  [SOURCE_ID] = @lc_map_id " + vbCrLf + _
                "       AND [FROM_STATE] = @current_state_id "
            ' The state name is resolved to an id inside the same map, so a same-named state of
            ' another lifecycle map cannot match.
            If Not String.IsNullOrEmpty(toStateName) Then
                sqlQuery = sqlQuery + vbCrLf + _
                    "       AND [TO_STATE] = (SELECT [ID] " + vbCrLf + _
                    "                         FROM   " + InnDatabase.GetTableName("Life_Cycle_State") + vbCrLf + _
                    "                         WHERE  [NAME] = @to_state_name " + vbCrLf + _
                    "                                AND [SOURCE_ID] = @lc_map_id) " + vbCrLf
                parameters.Add("@to_state_name", InnovatorDataType.string_, toStateName)
            End If
            transitionSet = InnDatabase.ExecuteSelectCommand(sqlQuery, parameters)
            ' A VB array bound of RowsNumber - 1 gives exactly RowsNumber slots; zero rows gives
            ' an empty array and callers' loops do not run.
            transitions = New TransitionInfo(transitionSet.RowsNumber - 1) {}
            For i As Integer = 0 To transitionSet.RowsNumber - 1
                ' Missing role, to-state or method columns become empty strings, which the
                ' TransitionInfo constructor treats as absent.
                transitions(i) = New TransitionInfo(CCO, CStr(transitionSet("id")), CStr(transitionSet("role", "")), CStr(transitionSet("to_state", "")), CStr(transitionSet("pre_action", "")), CStr(transitionSet("post_action", "")))
                transitionSet.MoveNext()
            Next
            Return transitions
        End Function

        ''' <summary>
        ''' Moves each item to the start state of the lifecycle map it is currently in, with the
        ''' admin check, history and a full item read-back.
        ''' </summary>
        Public Sub ResetLifecycle(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
            SetDefaultLifecycle(inDom, outDom, True, False, True)
        End Sub

        ''' <summary>
        ''' Moves each item to the start state of the default map for its item type and
        ''' classification, with the admin check, history and a full item read-back.
        ''' </summary>
        Public Sub SetDefaultLifecycle(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
            SetDefaultLifecycle(inDom, outDom, False, False, True)
        End Sub

        ''' <summary>
        ''' Internal variant for temporary use: no admin check, no history, and the response lists
        ''' ids only instead of reading the items back.
        ''' </summary>
        Friend Sub SetDefaultLifecycle(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, temporaryFlag As Boolean)
            SetDefaultLifecycle(inDom, outDom, False, temporaryFlag, False)
        End Sub

        ''' <summary>
        ''' Shared body of the three public entry points. It selects the target items by id or by
        ''' where clause, picks each one's new state and writes it through SetItemState one item at
        ''' a time. The response is an Item whose idlist lists every processed item.
        ''' </summary>
        Private Sub SetDefaultLifecycle(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, doReset As Boolean, temporaryFlag As Boolean, doGetItem As Boolean)
            ' The admin or root requirement is skipped only for the temporary call path.
            If Not temporaryFlag AndAlso Not CCO.Permissions.UserHasRootOrAdminIdentity() Then
                Throw InsufficientPermissionsException.Create(CCO.ErrorLookup, Nothing)
            End If
            Dim database As InnovatorDatabase
            Dim lcMap As LCMapInfo
            Dim idlist As ArrayList
            Dim node As XmlElement = CCO.XML.GetNotNullRequestItem(inDom)
            Dim id As String = node.GetAttribute("id")
            Dim itemType As ItemTypeInfo
            Dim newLCMapId, newStateId, oldLCMapId, oldStateId As String
            Dim parameters As InnovatorDBCommandParameterCollection
            Dim itemSet As InnovatorDataSet
            Dim stateId As String
            Dim sqlQuery As StringBuilder
            Dim lcState As LCSInfo
            Dim resultDom, setStateResponse As XmlDocument
            Dim whereClause As String = node.GetAttribute("where")
            ' Without an id or a where clause the query would have no target.
            If String.IsNullOrEmpty(id) AndAlso String.IsNullOrEmpty(whereClause) Then
                Throw ServerExceptionFactory.Create(CCO.ErrorLookup, GetType(NeitherIdNorWhereIsSpecifiedException))
            End If
            itemType = CCO.Cache.GetItemTypeFromCache(node)
            ' outDom starts as an empty AML response and is overwritten with the result or the
            ' SetItemState error before returning.
            outDom.LoadXml("<AML/>")
            database = InnDatabase
            setStateResponse = CreateXMLDocument()
            MakeBorders(outDom)
            idlist = New ArrayList()
            sqlQuery = New StringBuilder()
            ' The query reads each item's state and classification and also the start state and id
            ' of the map that state belongs to.
            sqlQuery.AppendFormat("SELECT i.id             id, {0}", vbCrLf)
            sqlQuery.AppendFormat("       i.current_state  current_state, {0}", vbCrLf)
            sqlQuery.AppendFormat("       i.classification classification, {0}", vbCrLf)
            sqlQuery.AppendFormat("       m.start_state    start_state, {0}", vbCrLf)
            sqlQuery.AppendFormat("       m.id             lcm_id {0}", vbCrLf)
            sqlQuery.AppendFormat("FROM   {0} i {1}", itemType.TableName(InnDatabase), vbCrLf)
            ' Outer joins keep items whose current_state is empty or points to no state; for them
            ' start_state and lcm_id come back empty.
            sqlQuery.AppendFormat("       LEFT OUTER JOIN {0} s {1}", InnDatabase.GetTableName("Life_Cycle_State"), vbCrLf)
            sqlQuery.AppendFormat("         ON i.current_state = s.id {0}", vbCrLf)
            sqlQuery.AppendFormat("       LEFT OUTER JOIN {0} m {1}", InnDatabase.GetTableName("Life_Cycle_Map"), vbCrLf)
            sqlQuery.AppendFormat("         ON s.source_id = m.id ", vbCrLf)
            sqlQuery.Append("WHERE ")
            parameters = New InnovatorDBCommandParameterCollection()
            ' An id takes precedence; otherwise the where clause is checked and appended by the
            ' helper.
            If Not String.IsNullOrEmpty(id) Then
                sqlQuery.Append("[i].[id] = @id")
                parameters.Add("@id", InnovatorDataType.item_, id)
            Else
                CCO.Utilities.WhereClauseHelper.ValidateAndAppendWhereClause(sqlQuery, whereClause)
            End If
            itemSet = database.ExecuteSelectCommand(sqlQuery.ToString(), parameters)
            ' Items are handled one by one, each with its own history entries and SetItemState
            ' call.
            While Not itemSet.Eof
                lcState = Nothing
                id = CStr(itemSet("id"))
                idlist.Add(id)
                oldStateId = CStr(itemSet("current_state", ""))
                oldLCMapId = CStr(itemSet("lcm_id", ""))
                newStateId = oldStateId
                newLCMapId = oldLCMapId
                ' Reset targets the start state of the item's current map. An item with no map
                ' gets no state, so its state is cleared.
                If doReset Then
                    stateId = CStr(itemSet("start_state", ""))
                    If stateId <> "" Then
                        lcState = CCO.Cache.GetLCSFromCache_New(stateId)
                    End If
                Else
                    ' The default map depends on the item's classification. With no default map
                    ' the state is cleared while newLCMapId keeps the old map id, which affects
                    ' the history comparison.
                    lcMap = itemType.GetDefaultLCMap(CCO, CStr(itemSet("classification", "")))
                    If lcMap IsNot Nothing Then
                        lcState = CCO.Cache.GetLCSFromCache_New(lcMap.StartStateID)
                        newLCMapId = lcMap.Id
                    End If
                End If
                ' A Nothing stateId makes SetItemState clear current_state and the state name.
                If lcState Is Nothing Then
                    stateId = Nothing
                    newStateId = ""
                Else
                    stateId = lcState.Id
                    newStateId = stateId
                End If
                ' The temporary path writes no history.
                If Not temporaryFlag Then
                    CCO.history.BeforeAction(CType(IIf(doReset, HistorableActions.ResetLifeCycleState, HistorableActions.SetDefaultLifecycle), HistorableActions), itemType, id)
                End If
                Dim historyParams As History.ActionCommentParams
                ' No transition id is passed, so SetItemState creates a synthetic one; on failure
                ' its response is copied out and the remaining items are not processed.
                If Not SetItemState(itemType, New String() {id}, Nothing, stateId, New SetItemStateInstructions(), setStateResponse) Then
                    XML.CopyXmlDocument(outDom, setStateResponse)
                    Return
                End If
                If Not temporaryFlag Then
                    historyParams = getActionParams4History(CType(IIf(doReset, HistorableActions.ResetLifeCycleState, HistorableActions.SetDefaultLifecycle), HistorableActions), oldStateId, newStateId, oldLCMapId, newLCMapId)
                    CCO.history.AfterAction(CType(IIf(doReset, HistorableActions.ResetLifeCycleState, HistorableActions.SetDefaultLifecycle), HistorableActions), itemType, id, historyParams)
                End If
                itemSet.MoveNext()
            End While
            resultDom = CreateXMLDocument()
            resultDom.LoadXml("<Item type='" + itemType.Name + "' id='' />")
            ' The ArrayList is converted to a String array so the ids can be joined into the
            ' idlist attribute.
            resultDom.DocumentElement.SetAttribute("idlist", String.Join(",", CType(idlist.ToArray(GetType(String)), String())))
            ' The public paths return the full items; the temporary path returns only the type and
            ' idlist.
            If doGetItem Then
                CCO.GetItem.GetItemByAml(resultDom, outDom)
            Else
                outDom.LoadXml(resultDom.OuterXml)
            End If
        End Sub

        ''' <summary>
        ''' Builds the history comment for a reset or default-lifecycle action from state or map ids
        ''' turned into names. Returns Nothing when nothing changed, for example resetting an item
        ''' already in its map's start state.
        ''' </summary>
        Friend Function getActionParams4History(act As HistorableActions, oldStateID As String, newStateID As String, oldLCMapID As String, newLCMapID As String) As History.ActionCommentParams
            Dim actionParams As History.ActionCommentParams = Nothing
            ' A reset is compared by state and a set-default by map; empty ids stay empty instead
            ' of being looked up.
            If act = HistorableActions.ResetLifeCycleState Then
                If Not String.Equals(oldStateID, newStateID, StringComparison.Ordinal) Then
                    If Not String.IsNullOrEmpty(oldStateID) Then
                        oldStateID = CCO.Cache.GetLCSFromCache_New(oldStateID).Name
                    End If
                    If Not String.IsNullOrEmpty(newStateID) Then
                        newStateID = CCO.Cache.GetLCSFromCache_New(newStateID).Name
                    End If
                    actionParams = New History.ResetLifeCycleStateParams(oldStateID, newStateID)
                End If
            ElseIf Not String.Equals(oldLCMapID, newLCMapID, StringComparison.Ordinal) Then
                If Not String.IsNullOrEmpty(oldLCMapID) Then
                    oldLCMapID = CCO.Cache.GetLCMapFromCache(oldLCMapID).Name
                End If
                If Not String.IsNullOrEmpty(newLCMapID) Then
                    newLCMapID = CCO.Cache.GetLCMapFromCache(newLCMapID).Name
                End If
                actionParams = New History.SetDefaultLifecycle(oldLCMapID, newLCMapID)
            End If
            Return actionParams
        End Function

        ''' <summary>
        ''' Writes the new state and its derived columns for all listed items, then applies the
        ''' state's permission, version, relationship behavior, email and workflow rules.
        ''' transitionID and newStateID are ByRef and may be rewritten for the caller. Returns True
        ''' once the update has run; the checks inside fail by throwing.
        ''' </summary>
        Friend Function SetItemState(itemTypeDef As ItemTypeInfo, ByRef idlist As String(), ByRef transitionID As String, ByRef newStateID As String, instructions As SetItemStateInstructions, ByRef outDom As XmlDocument) As Boolean
            Dim versionPropertiesSql As String
            Dim criteria As ItemCriteria
            Dim isUnexistingTransition As Boolean
            Dim itemTypeName As String = itemTypeDef.Name
            ' With no transition a synthetic id is made. With a counter of 0 it is "Aras_0"
            ' followed by 32 underscores, and the counter moves to 1.
            isUnexistingTransition = String.IsNullOrEmpty(transitionID)
            If isUnexistingTransition Then
                transitionID = "Aras_" + CStr(Aras_UnexistingTransition_Counter)
                Aras_UnexistingTransition_Counter += 1
                transitionID = transitionID + New String("_"c, 32)
            End If
            Dim lifeCycleState As LCSInfo
            ' An empty target is normalised to Nothing and paired with an empty state record, so
            ' the update clears current_state.
            If String.IsNullOrEmpty(newStateID) Then
                newStateID = Nothing
                lifeCycleState = LCSInfo.CreateEmpty()
            Else
                lifeCycleState = CCO.Cache.GetLCSFromCache_New(newStateID)
                If lifeCycleState Is Nothing Then
                    Throw ItemNotFoundException.Create(CCO.ErrorLookup, New FailedItemDetails("Life Cycle State", CriteriaType.Id, newStateID))
                End If
            End If
            ' Dates are checked before the update so an invalid effective date throws with nothing
            ' written.
            SetItemState_ValidateDates(itemTypeDef, idlist, lifeCycleState)
            criteria = New ItemCriteria(CCO, "[ID]", idlist)
            Dim parameters As InnovatorDBCommandParameterCollection
            ' The SET list is extended below with a permission and version columns, and the WHERE
            ' clause is appended last.
            Dim sqlQuery As String = _
                "UPDATE " + itemTypeDef.TableName(InnDatabase) + vbCrLf + _
                "SET    current_state = @current_state, " + vbCrLf + _
                "       state = @state, " + vbCrLf + _
                "       is_released = @is_released, " + vbCrLf + _
                "       not_lockable = @not_lockable, " + vbCrLf + _
                "       modified_by_id = @modified_by_id, " + vbCrLf + _
                "       modified_on = " + InnDatabase.sqlUtcNow()
            parameters = New InnovatorDBCommandParameterCollection(criteria)
            parameters.Add("@current_state", InnovatorDataType.item_, newStateID)
            parameters.Add("@state", InnovatorDataType.string_, lifeCycleState.Name)
            ' The boolean columns are sent as "1" or "0" taken from the state's flags.
            parameters.Add("@is_released", InnovatorDataType.boolean_, CStr(IIf(lifeCycleState.Set_is_released, "1", "0")))
            parameters.Add("@not_lockable", InnovatorDataType.boolean_, CStr(IIf(lifeCycleState.Set_not_lockable, "1", "0")))
            parameters.Add("@modified_by_id", InnovatorDataType.item_, CCO.Variables.GetUserID())
            ' Only a state with its own permission replaces the items' permission_id, and the
            ' relationship permissions are updated to match.
            If Not String.IsNullOrEmpty(lifeCycleState.State_permission_id) Then
                sqlQuery += ", permission_id=@permission_id"
                parameters.Add("@permission_id", InnovatorDataType.item_, lifeCycleState.State_permission_id)
                CCO.Permissions.updateRelationshipsPerms(itemTypeDef.Id, idlist, lifeCycleState.State_permission_id, Nothing, True, False)
            End If
            ' The item type may add version columns to the SET list, filling its own parameters
            ' into the same collection.
            versionPropertiesSql = itemTypeDef.GetSqlToSetVersionPropertiesOnPromote(lifeCycleState, instructions, InnDatabase, parameters)
            If Not String.IsNullOrEmpty(versionPropertiesSql) Then
                sqlQuery = sqlQuery + ", " + versionPropertiesSql
            End If
            sqlQuery = sqlQuery + " WHERE " + criteria.SqlClause
            InnDatabase.ExecuteSQL(sqlQuery, parameters)
            ' Cached copies of the items are dropped after the update so later reads see the new
            ' state.
            CCO.Cache.ClearCachedItem(itemTypeName, idlist)
            SetItemState_UpdateNewVersionOnRelationships(itemTypeDef, idlist, lifeCycleState)
            SetItemState_UpdateBehavior(itemTypeDef, idlist, lifeCycleState)
            Dim errorMessage As String
            ' A promote email is queued here only for synthetic transitions with a real target
            ' state; PromoteItem queues its own for real transitions.
            If newStateID IsNot Nothing Then
                If isUnexistingTransition Then
                    If Not CCO.Transaction.TransactionAddPromoteEmail(newStateID, "", "<Item type='" + itemTypeName + "' idlist='" + String.Join(",", idlist) + "'/>") Then
                        errorMessage = CCO.ErrorLookup.Lookup("SetItemState_FailedGetItemTypeDetail", itemTypeName)
                        XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorMessage)
                    End If
                End If
            End If
            ' Runs after the state and related rows are updated, so each workflow starts on an
            ' item already in the new state.
            SetItemState_StartWorkflow(itemTypeDef, idlist, lifeCycleState)
            MakeResponseMessage(outDom, "Ok.")
            Return True
        End Function

        ''' <summary>
        ''' For versionable types entering a releasing state, rejects any item still unreleased
        ''' whose effective date, stripped of milliseconds, is earlier than its release date or,
        ''' when it has none, today's UTC date.
        ''' </summary>
        Friend Sub SetItemState_ValidateDates(itemTypeDef As ItemTypeInfo, idlist As String(), LifeCycleState As LCSInfo)
            If itemTypeDef.Is_versionable Then
                ' Only a state that sets is_released triggers the check.
                If Not LifeCycleState.Set_is_released Then
                    Return
                End If
                Dim criteria As New ItemCriteria(CCO, "[ID]", idlist)
                Dim parameters As InnovatorDBCommandParameterCollection
                Dim itemSet As InnovatorDataSet
                Dim sqlQuery As String
                Dim hasReleaseDate As Boolean
                Dim effectiveDate As DateTime
                Dim id As String
                Dim releaseDate As DateTime
                Dim reason As InvalidEffectiveDateValueException.FailureReason
                Dim dateException As InvalidEffectiveDateValueException
                ' Items with no effective date, or already released (a null is_released counts as
                ' not released), are not checked.
                sqlQuery = "SELECT [ID], " + vbCrLf + _
                    "       [RELEASE_DATE], " + vbCrLf + _
                    "       [EFFECTIVE_DATE] " + vbCrLf + _
                    "FROM   " + itemTypeDef.TableName(InnDatabase) + vbCrLf + _
                    "WHERE  [EFFECTIVE_DATE] IS NOT NULL " + vbCrLf + _
                    "       AND " + InnDatabase.sqlNull() + "([IS_RELEASED], '0') = @is_released " + vbCrLf + _
                    "       AND " + criteria.SqlClause
                parameters = New InnovatorDBCommandParameterCollection(criteria)
                parameters.Add("@is_released", InnovatorDataType.boolean_, "0")
                itemSet = InnDatabase.ExecuteSelectCommand(sqlQuery, parameters)
                While Not itemSet.Eof
                    id = CStr(itemSet("id"))
                    effectiveDate = CDate(itemSet("effective_date"))
                    ' Milliseconds are removed so values differing only below one second compare
                    ' as equal.
                    effectiveDate = effectiveDate.AddMilliseconds(-effectiveDate.Millisecond)
                    hasReleaseDate = Not itemSet.IsNull("release_date")
                    If hasReleaseDate Then
                        releaseDate = CDate(itemSet("release_date"))
                        releaseDate = releaseDate.AddMilliseconds(-releaseDate.Millisecond)
                    Else
                        ' Without a release date the effective date must not be earlier than
                        ' today; for example an effective date of yesterday fails with
                        ' LessThanToday.
                        releaseDate = DateTime.UtcNow.Date
                    End If
                    If effectiveDate < releaseDate Then
                        If hasReleaseDate Then
                            reason = InvalidEffectiveDateValueException.FailureReason.LessThanReleaseDate
                        Else
                            reason = InvalidEffectiveDateValueException.FailureReason.LessThanToday
                        End If
                        dateException = InvalidEffectiveDateValueException.Create(CCO.ErrorLookup, reason, effectiveDate, New FailedItemDetails(itemTypeDef.Name, CriteriaType.Id, id))
                        Throw dateException
                    End If
                    itemSet.MoveNext()
                End While
            End If
        End Sub

        ''' <summary>
        ''' When the new state sets an item behavior, applies it to the relationships of the
        ''' promoted items whose related type is versionable. When the behavior floats, relationship
        ''' rows are first pointed at the current generation of their related item. Rows already
        ''' hard_fixed or hard_float are left untouched.
        ''' </summary>
        Private Sub SetItemState_UpdateBehavior(ItemType As ItemTypeInfo, idlist As String(), LifeCycleState As LCSInfo)
            If String.IsNullOrEmpty(LifeCycleState.Item_behavior) Then
                Return
            End If
            Dim relTypes As RelTypesList
            Dim isFloat As Boolean
            ' Criteria with no column name give a SqlClause that the query below uses as a
            ' joinable id set or as a comparison value, depending on the criteria type.
            Dim criteria As New ItemCriteria(CCO, Nothing, idlist)
            Dim relIdList As List(Of String)
            Dim parameters As InnovatorDBCommandParameterCollection
            Dim relIdsByType As Dictionary(Of RelationshipTypeInfo, List(Of String))
            Dim relSet As InnovatorDataSet
            Dim sqlQuery As String
            Dim selects As List(Of String)
            Dim relatedType As ItemTypeInfo
            Dim relType As RelationshipTypeInfo
            Dim relId As String
            Dim relshipIdx As Integer
            Dim relTypeOfRow As RelationshipTypeInfo
            Dim relTypeKey As RelationshipTypeInfo
            Dim parentItemTypeName As String
            Dim parentItemType As ItemTypeInfo
            Dim relTableName, parentTableName As String
            relTypes = CCO.Cache.GetRelTypesListFromCache(ItemType.Id, True)
            selects = New List(Of String)
            ' One SELECT per relationship type with a versionable related type. Each tags its rows
            ' with the index of that type in relTypes as a string literal.
            For index As Integer = 0 To relTypes.Count - 1
                relType = relTypes(index)
                If String.IsNullOrEmpty(relType.Related_id) Then
                    Continue For
                End If
                relatedType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relType.Related_id)
                If Not relatedType.Is_versionable Then
                    Continue For
                End If
                selects.Add(vbCrLf + "SELECT [ID], " + vbCrLf + _
                    "       [SOURCE_ID], " + vbCrLf + _
                    "       '" + CStr(index) + "' as relship_idx " + vbCrLf + _
                    "FROM   " + InnDatabase.GetTableName(relType) + vbCrLf + _
                    "WHERE  [BEHAVIOR] <> @behavior1 " + vbCrLf + _
                    "       AND [BEHAVIOR] <> @behavior2 " + vbCrLf)
            Next
            If selects.Count = 0 Then
                Return
            End If
            ' The SELECTs are combined with UNION ALL and then restricted to rows whose source is
            ' one of the promoted items.
            sqlQuery = "SELECT A.id, " + vbCrLf + _
                "       A.relship_idx " + vbCrLf + _
                "FROM   (" + String.Join(" UNION ALL ", selects.ToArray()) + ") AS A "
            ' An idlist criteria is joined as a table of ids; any other criteria is compared
            ' directly with SOURCE_ID.
            If criteria.CriteriaType = ItemCriteriaType.idlist Then
                sqlQuery = sqlQuery + "       INNER JOIN " + criteria.SqlClause + " AS B" + vbCrLf + "         ON A.[SOURCE_ID] = B.[ID] "
            Else
                sqlQuery = sqlQuery + " WHERE A.[SOURCE_ID] = " + criteria.SqlClause
            End If
            parameters = New InnovatorDBCommandParameterCollection(criteria)
            parameters.Add("@behavior1", InnovatorDataType.string_, "hard_fixed")
            parameters.Add("@behavior2", InnovatorDataType.string_, "hard_float")
            relSet = InnDatabase.ExecuteSelectCommand(sqlQuery, parameters)
            If relSet.Eof Then
                Return
            End If
            relIdsByType = New Dictionary(Of RelationshipTypeInfo, List(Of String))
            ' Both "float" and "hard_float" make relationships move to the current generation.
            isFloat = String.Equals(LifeCycleState.Item_behavior, "float", StringComparison.Ordinal) OrElse String.Equals(LifeCycleState.Item_behavior, "hard_float", StringComparison.Ordinal)
            relIdList = Nothing
            For row As Integer = 0 To relSet.RowsNumber - 1
                relId = CStr(relSet("id"))
                ' The tag added in the SELECT maps each row back to its relationship type, which
                ' decides the table updated below.
                relshipIdx = CInt(relSet("relship_idx"))
                relTypeOfRow = relTypes(relshipIdx)
                If Not relIdsByType.TryGetValue(relTypeOfRow, relIdList) Then
                    relIdList = New List(Of String)(relSet.RowsNumber - 1)
                    relIdsByType(relTypeOfRow) = relIdList
                End If
                relIdList.Add(relId)
                relSet.MoveNext()
            Next
            ' Each relationship type gets its own UPDATE on its own table.
            For Each relIdsPair As KeyValuePair(Of RelationshipTypeInfo, List(Of String)) In relIdsByType
                relTypeKey = relIdsPair.Key
                criteria = New ItemCriteria(CCO, "[ID]", relIdsPair.Value.ToArray())
                ' Floating applies only when the relationship type's parent is a versionable item
                ' type that is not itself a relationship.
                If isFloat Then
                    parentItemTypeName = relTypeKey.Parent_itemtype_name
                    If parentItemTypeName.Length > 0 Then
                        parentItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, parentItemTypeName)
                        If Not parentItemType.Is_relationship AndAlso parentItemType.Is_versionable Then
                            relTableName = InnDatabase.GetTableName(relTypeKey)
                            parentTableName = InnDatabase.GetTableName(parentItemType)
                            ' Each selected row's RELATED_ID is moved to the is_current item
                            ' sharing its CONFIG_ID. Rows already "float", empty, or pointing
                            ' outside the parent table are skipped.
                            sqlQuery = "UPDATE " + relTableName + vbCrLf + _
                                "SET    [RELATED_ID] = (SELECT [ID] " + vbCrLf + _
                                "                       FROM   " + parentTableName + vbCrLf + _
                                "                       WHERE  [CONFIG_ID] = (SELECT [CONFIG_ID] " + vbCrLf + _
                                "                                             FROM   " + parentTableName + vbCrLf + _
                                "                                             WHERE  [ID] = " + relTableName + ".[RELATED_ID]) " + vbCrLf + _
                                "                              AND [IS_CURRENT] = @is_current) " + vbCrLf + _
                                "WHERE  " + criteria.SqlClause + vbCrLf + _
                                "       AND [BEHAVIOR] <> @behavior1 " + vbCrLf + _
                                "       AND EXISTS(SELECT [ID] " + vbCrLf + _
                                "                  FROM   " + parentTableName + vbCrLf + _
                                "                  WHERE  [ID] = " + relTableName + ".[RELATED_ID]) " + vbCrLf + _
                                "       AND [RELATED_ID] IS NOT NULL"
                            ' The parameter collection is reused, so it is cleared and refilled
                            ' for each statement.
                            parameters.Clear()
                            parameters.Add(criteria)
                            parameters.Add("@is_current", InnovatorDataType.boolean_, "1")
                            parameters.Add("@behavior1", InnovatorDataType.string_, "float")
                            InnDatabase.ExecuteSQL(sqlQuery, parameters)
                        End If
                    End If
                End If
                criteria = New ItemCriteria(CCO, "[ID]", relIdsPair.Value.ToArray())
                sqlQuery = "UPDATE " + InnDatabase.GetTableName(relIdsPair.Key) + vbCrLf + _
                    "SET    [BEHAVIOR] = @behavior " + vbCrLf + _
                    "WHERE  " + criteria.SqlClause
                parameters.Clear()
                parameters.Add(criteria)
                ' The new behavior value is sent as a list-typed parameter, as stored on the
                ' state.
                parameters.Add("@behavior", InnovatorDataType.list_, LifeCycleState.Item_behavior)
                InnDatabase.ExecuteSQL(sqlQuery, parameters)
            Next
        End Sub

        ''' <summary>
        ''' Lets every relationship type of the item type apply its own new-version rules for the
        ''' promoted source items entering this state.
        ''' </summary>
        Private Sub SetItemState_UpdateNewVersionOnRelationships(ItemType As ItemTypeInfo, idlist As String(), lifeCycleState As LCSInfo)
            Dim relTypes As RelTypesList
            Dim relType As RelationshipTypeInfo
            Dim relationshipItemType As ItemTypeInfo
            relTypes = CCO.Cache.GetRelTypesListFromCache(ItemType.Id, True)
            For index As Integer = 0 To relTypes.Count - 1
                relType = relTypes(index)
                relationshipItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relType.Relationship_id)
                relationshipItemType.SetNewVersionOnSourceItemPromote(CCO, InnDatabase, lifeCycleState, idlist)
            Next
        End Sub

        ''' <summary>
        ''' When the state names a workflow map, creates a process for each item from that map and
        ''' then starts it, throwing on the first fault.
        ''' </summary>
        Friend Sub SetItemState_StartWorkflow(itemTypeDef As ItemTypeInfo, idlist As String(), LifeCycleState As LCSInfo)
            If String.IsNullOrEmpty(LifeCycleState.Workflow) Then
                Return
            End If
            For index As Integer = 0 To idlist.Count - 1
                Dim requestDom As XmlDocument
                Dim id As String
                Dim responseDom, startResponseDom As XmlDocument
                id = idlist(index)
                responseDom = New XmlDocument()
                requestDom = New XmlDocument()
                ' Creates the workflow process for this item from the state's workflow map.
                requestDom.LoadXml("<Item type=""" + itemTypeDef.Name + """ id=""" + id + """ WorkflowMapId=""" + LifeCycleState.Workflow + """ />")
                CCO.Workflow.StartNamedWorkflow(requestDom, responseDom)
                If XML.HasAnyFault(responseDom) Then
                    Throw New InnovatorServerException(responseDom)
                End If
                ' The related_id of the response item is taken as the new process id, which is
                ' then started.
                requestDom.LoadXml("<Item type=""Workflow Process"" id=""" + CCO.XML.GetItemProperty(CCO.XML.GetNotNullResponseItem(responseDom), "related_id") + """ />")
                startResponseDom = New XmlDocument()
                CCO.Workflow.startWorkflow(requestDom, startResponseDom)
                If XML.HasAnyFault(startResponseDom) Then
                    Throw New InnovatorServerException(startResponseDom)
                End If
            Next
        End Sub

        ''' <summary>
        ''' One transition out of a state, with its role, to-state, methods and the ids of the items
        ''' bound to it during a promote. It also holds the identity data needed to decide whether
        ''' the current user may take it.
        ''' </summary>
        Private Class TransitionInfo
            Dim CCO As CallContext
            Friend id As String
            Friend roleInfo As IdentityInfo
            Friend toState As String
            Friend preMethod As CacheMethodInfo
            Friend postMethod As CacheMethodInfo

            ''' <summary>
            ''' Filled in the constructor, so a TransitionInfo reflects the user's identities at the
            ''' time it was built.
            ''' </summary>
            Private identityList() As String 'all identities of the current user
            ''' <summary>
            ''' Filled by PromoteItem as items are bound to this transition, then used as the batch
            ''' given to SetItemState.
            ''' </summary>
            Friend idlistToPromoteByThisTransition As New List(Of String)
            Private creatorId As String
            Private managerId As String
            Private ownerId As String

            ''' <summary>
            ''' Resolves role and methods from the cache only when their ids are non-empty;
            ''' otherwise the fields stay Nothing.
            ''' </summary>
            Friend Sub New(CCO As CallContext, id As String, role As String, toState As String, preAction As String, postAction As String)
                Me.CCO = CCO
                Me.id = id
                Me.toState = toState
                If Not String.IsNullOrEmpty(role) Then
                    roleInfo = CCO.Cache.GetIdentityInfoFromCache(CriteriaType.Id, role)
                End If
                If Not String.IsNullOrEmpty(preAction) Then
                    preMethod = CCO.Cache.GetMethodInfoFromCache(preAction)
                End If
                If Not String.IsNullOrEmpty(postAction) Then
                    postMethod = CCO.Cache.GetMethodInfoFromCache(postAction)
                End If
                ' The Creator, Manager and Owner identity ids are looked up so AllowPromote can
                ' check these roles against the item's own columns.
                creatorId = CCO.Permissions.GetIdentityIDbyName("Creator")
                managerId = CCO.Permissions.GetIdentityIDbyName("Manager")
                ownerId = CCO.Permissions.GetIdentityIDbyName("Owner")
                identityList = Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList.ToArray()
            End Sub

            ''' <summary>
            ''' Decides whether the current user may promote this item through the transition. A
            ''' team role is checked against the item's team members; other roles by identity
            ''' membership or by the Creator, Manager and Owner rules.
            ''' </summary>
            Friend Function AllowPromote(itemInfoToPromote As PromoteItemInfo) As Boolean
                Dim roleId As String = roleInfo.Id
                ' For a team role the item's team membership decides.
                If roleInfo.IsTeam Then
                    ' A role named "Team" accepts any team member whatever their team role; other
                    ' team roles require a matching Team_role.
                    Dim anyMember As Boolean = String.Equals(roleInfo.Name, "Team", System.StringComparison.Ordinal)
                    'In a Team, role could be ""
                    If String.IsNullOrEmpty(itemInfoToPromote.team_id) Then
                        'This Item has no team identity, never allow promote.
                        Return False
                    End If
                    ' An item whose team has no members cannot be promoted through a team role.
                    Dim teamUserList As TeamIdentitiesList = CCO.Cache.GetTeamIdentitiesFromCache(itemInfoToPromote.team_id)
                    If teamUserList.Count = 0 Then
                        Return False
                    End If

                    For i As Integer = 0 To teamUserList.Count - 1
                        Dim teamUserInfo As TeamIdentityInfo = teamUserList(i)
                        ' The user must hold the member's identity, and the member's Team_role
                        ' must equal this role unless any member is accepted.
                        If Array.IndexOf(Me.identityList, teamUserInfo.Related_id) <> -1 Then
                            'user is a member of the team
                            If String.Equals(teamUserInfo.Team_role, roleId, StringComparison.Ordinal) _
                                OrElse anyMember Then
                                Return True
                            End If
                        End If
                    Next
                Else
                    ' Holding the role identity directly is enough.
                    If Array.IndexOf(identityList, roleId) <> -1 Then
                        Return True
                    End If
                    ' The Creator rule compares the item's created_by_id with the user id itself,
                    ' not with the user's identities.
                    If String.Equals(roleId, creatorId, System.StringComparison.Ordinal) AndAlso String.Equals(itemInfoToPromote.created_by_id, CCO.Variables.GetUserID(), System.StringComparison.Ordinal) Then
                        Return True
                    End If
                    ' Manager and Owner pass when any of the user's identities equals the item's
                    ' managed_by_id or owned_by_id.
                    If String.Equals(roleId, managerId, System.StringComparison.Ordinal) AndAlso Array.IndexOf(identityList, itemInfoToPromote.managed_by_id) <> -1 Then
                        Return True
                    End If
                    If String.Equals(roleId, ownerId, System.StringComparison.Ordinal) AndAlso Array.IndexOf(identityList, itemInfoToPromote.owned_by_id) <> -1 Then
                        Return True
                    End If
                End If
                Return False
            End Function
        End Class

        ''' <summary>
        ''' The columns read for one item in GetItemsToPromoteInfo: current state and the ids
        ''' AllowPromote checks the role against.
        ''' </summary>
        Private Class PromoteItemInfo
            Friend created_by_id As String
            Friend managed_by_id As String
            Friend owned_by_id As String
            Friend current_state_id As String
            Friend team_id As String

            Friend Sub New(created_by_id As String, managed_by_id As String, owned_by_id As String, team_id As String, current_state_id As String)
                Me.current_state_id = current_state_id
                Me.created_by_id = created_by_id
                Me.managed_by_id = managed_by_id
                Me.owned_by_id = owned_by_id
                Me.team_id = team_id
            End Sub
        End Class

    End Class

End Namespace
