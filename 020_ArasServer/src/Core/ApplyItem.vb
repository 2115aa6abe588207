Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Globalization
Imports Aras.Server.Core.Constants
Imports Aras.Server.Core.History
Imports System.Text
Imports Aras.Server.Security

Namespace Aras.Server.Core
''' <summary>
''' Receives item requests as XML documents and routes each to a handler chosen by the request
''' item's action attribute. Actions that are not built in are run as server Methods of the same
''' name, wrapped by the item type's onBeforeMethod and onAfterMethod events. It also runs methods
''' and item-type events, and tracks how deeply they are nested with two stacks held by the
''' instance. Edit, merge, skip, relationship processing and raw SQL requests are handled in this
''' class too.
''' </summary>
Public Class ApplyItem
    Inherits Aras.Server.Core.CCProxy

    ''' <summary>
    ''' ExecuteServerEvent pushes 1 and ExecuteSystemEvent pushes 2 around their method runs, and
    ''' both pop in a Finally block. ExecuteMethod only checks whether the stack is empty, which
    ''' tells it whether the call came from an event. The pushed values themselves are never read
    ''' here.
    ''' </summary>
    Private serverEventsStack As Stack(Of Integer)
    ''' <summary>
    ''' Holds the names of evaluator methods currently running. A non-empty stack means the current
    ''' ExecuteMethod call is nested inside another method, which exempts "SQL Process" from the
    ''' permission check.
    ''' </summary>
    Private methodExecutionStack As Stack(Of String)

    ''' <summary>
    ''' Created lazily by CompileMethod or ExecuteMethod on first use. The same evaluator is then
    ''' reused for the lifetime of this ApplyItem instance.
    ''' </summary>
    Private iom_machine As Aras.IOME.Evaluator

    ''' <summary>
    ''' Both stacks start empty, so the first ExecuteMethod call on a new instance counts as
    ''' outermost and gets a permission check.
    ''' </summary>
    Public Sub New(ByVal callContext As CallContext)
        MyBase.New(callContext)
        serverEventsStack = New Stack(Of Integer)
        methodExecutionStack = New Stack(Of String)
    End Sub

    ''' <summary>
    ''' Public entry point, which passes no additional add-item information to the shared
    ''' implementation.
    ''' </summary>
    Public Sub ApplyItem(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ApplyItem(inDom, Nothing, outDom)
    End Sub

    'This method only merges several calls of ApplyItem with different action to one common method
    Friend Sub ApplyItem(ByRef inDom As XmlDocument, ByRef AdditionalItemInfo As AddItem.AddItemImplementationAdditionalInfo,
                         ByRef outDom As XmlDocument)
        ApplyItem_Implementaion(inDom, AdditionalItemInfo, outDom)
    End Sub

    ''' <summary>
    ''' Only the pair where relationshipType is "Property" and sourceTypeName is "ItemType" sets
    ''' PostponeUniqueConstraintModification to True. For example, ("Property", "ItemType") gives
    ''' True, while ("Property", "Part") or ("Value", "ItemType") leave the default value.
    ''' </summary>
    Private Shared Function GetUpdateItemInstructions(ByVal relationshipType As String, ByVal sourceTypeName As String) As UpdateItemInstructions
        Dim updateInstructions = New UpdateItemInstructions()
        updateInstructions.PostponeUniqueConstraintModification = relationshipType = "Property" AndAlso sourceTypeName = "ItemType"
        Return updateInstructions
    End Function

    ''' <summary>
    ''' Wraps the same update instructions in an edit instruction object. The caller can then read
    ''' RebuildUniqueConstraint back through editInstructions.updateInstructions after the edit.
    ''' </summary>
    Private Shared Function GetEditItemInstructions(ByVal relationshipType As String, ByVal sourceTypeName As String) As EditItemInstaructions
        Return New EditItemInstaructions(GetUpdateItemInstructions(relationshipType, sourceTypeName))
    End Function

    ''' <summary>
    ''' Each Relationships/Item child of itemNode is processed as its own request, scoped to the
    ''' parent's id and dispatched by its action. Processing stops at the first fault. If any update
    ''' or edit asked for a unique-constraint rebuild, one rebuild runs after the loop. outDom holds
    ''' only the last processed relationship's result.
    ''' </summary>
    Friend Sub ApplyItemRelationships(ByVal itemNode As XmlElement, ByVal outDom As XmlDocument)
        ' outDom is cleared first, so with no relationships the method returns an empty document
        ' and never touches the cache or database.
        outDom.RemoveAll()
        Dim relationships As XmlNodeList = itemNode.SelectNodes("Relationships/Item")
        If relationships.Count = 0 Then Return

        Dim itemTypeInfo = CCO.Cache.GetItemTypeFromCache(itemNode)
        Dim itemId As String = itemNode.GetAttribute("id")
        Dim oldId As String = itemNode.GetAttribute("oldId")

        Dim rebuildUniqueConstraint As Boolean = False

        ' One scratch document is reused for every relationship. RemoveAll at the top of each pass
        ' discards the previous row before the next one is imported.
        Dim relshipDom As XmlDocument = CCO.XML.CreateXMLDocument
        Dim relationship As XmlElement
        For Each relationship In relationships
            relshipDom.RemoveAll()
            ' The relationship is imported as a deep copy, so setting source_id and rewriting
            ' where below leave the caller's itemNode unchanged. Rebinding the loop variable does
            ' not affect the enumeration, which still walks the original node list.
            relshipDom.AppendChild(relshipDom.ImportNode(relationship, True))
            relationship = relshipDom.DocumentElement

            ' source_id is always forced to the parent's id, replacing any value the client sent.
            SetItemProperty(relationship, "source_id", itemId)
            If relationship.HasAttribute("where") Then
                Dim strWhere As String = relationship.GetAttribute("where")
                If Not String.IsNullOrEmpty(strWhere) Then
                    ' Single quotes in the parent id are doubled, so the id can be embedded in the
                    ' quoted SQL literals built below.
                    Dim escapedItemId As String = itemId.Replace("'", "''")
                    If Not String.IsNullOrEmpty(oldId) Then
                        ' References to the parent's previous id are switched to its current id.
                        ' For example, with oldId "OLD", itemId "NEW" and where
                        ' "related_id='OLD'", the text becomes "related_id='NEW'" before
                        ' validation.
                        strWhere = Replace(strWhere, "'" & oldId & "'", "'" & escapedItemId & "'")
                    End If
                    strWhere = CCO.Utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(strWhere)
                    ' The validated clause is wrapped so it can only match rows of this parent.
                    ' Continuing the example, it becomes "source_id='NEW' AND (related_id='NEW')".
                    strWhere = "source_id='" & escapedItemId & "' AND (" & strWhere & ")"
                    relationship.SetAttribute("where", strWhere)
                End If
            End If

            Dim relationshipAction As String = relationship.GetAttribute("action")
            ' A missing action is treated as "skip" and written back onto the copy, so the handler
            ' called below sees an explicit action.
            If String.IsNullOrEmpty(relationshipAction) Then
                relationshipAction = "skip"
                relationship.SetAttribute("action", relationshipAction)
            End If

            ' The relationship's own type name is needed only by the update and edit branches, to
            ' build their instructions.
            Dim relationshipTypeInfo = CCO.Cache.GetItemTypeFromCache(relationship)
            Select Case relationshipAction
                Case "add"
                    ' AddItemEx receives the parent type's name, not the relationship type's name.
                    CCO.AddItem.AddItemEx(relshipDom, outDom, itemTypeInfo.Name, Nothing)
                Case "delete"
                    CCO.ItemMethods.DeleteItem(relshipDom, outDom)
                Case "purge"
                    CCO.ItemMethods.PurgeItem(relshipDom, outDom, False)
                Case "update"
                    Dim updateInstructions As UpdateItemInstructions = GetUpdateItemInstructions(relationshipTypeInfo.Name, itemTypeInfo.Name)
                    CCO.UpdateItem.UpdateItem(relshipDom, updateInstructions, outDom)
                    ' OrElse accumulates the flag across rows, so several updates that each ask
                    ' for a rebuild still lead to a single rebuild after the loop.
                    rebuildUniqueConstraint = rebuildUniqueConstraint OrElse updateInstructions.RebuildUniqueConstraint
                Case "create"
                    CCO.ItemMethods.CreateItem(relshipDom, outDom)
                Case "edit"
                    Dim editInstructions As EditItemInstaructions = GetEditItemInstructions(relationshipTypeInfo.Name, itemTypeInfo.Name)
                    EditItem(relshipDom, editInstructions, outDom)
                    rebuildUniqueConstraint = rebuildUniqueConstraint OrElse editInstructions.updateInstructions.RebuildUniqueConstraint
                Case "merge"
                    MergeItem(relshipDom, outDom)
                Case "skip", "get"
                    SkipItem(relshipDom, outDom)
                ' "exclude" deliberately does nothing for this row, and no fault is written.
                Case "exclude"
                ' Any other action writes a fault, which makes the check after the Select end the
                ' loop.
                Case Else
                    Dim msg As String = CCO.ErrorLookup.Lookup("ApplyItemRelationships_ActionNotSupported", relationshipAction)
                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, msg)
            End Select

            ' The first faulting relationship stops processing. Later rows are never applied, the
            ' unique-constraint rebuild is skipped, and outDom keeps that row's fault.
            If XML.HasAnyFault(outDom) Then Return 'one relationship has failed - exit
        Next
        If (rebuildUniqueConstraint) Then
            ' The parent item's id is resolved here as an ItemType id, and the rebuild runs on
            ' that ItemType's table.
            InnDatabase.RebuildUniqueConstraintOnTable(CCO.Cache.GetItemTypeFromCache(CriteriaType.ID, itemId))
        End If
        relshipDom = Nothing
    End Sub

    ''' <summary>
    ''' Dispatches on the action attribute of the request item. Several spellings share a handler:
    ''' "AddItem" and "add", "PromoteItem" and "promoteItem", and "get" and "recache", which both
    ''' call GetItem. Any action not listed falls to Case Else, where it is treated as the name of a
    ''' server Method.
    ''' </summary>
    Private Sub ApplyItem_Implementaion(ByRef inDom As XmlDocument, ByRef AdditionalItemInfo As AddItem.AddItemImplementationAdditionalInfo,
                                        ByRef outDom As XmlDocument)

        Dim item As XmlElement = CCO.XML.GetNotNullRequestItem(inDom)

        Dim action As String = item.GetAttribute("action")
        If String.IsNullOrEmpty(action) Then
            ' An item without an action is treated like "skip": nothing changes on the item
            ' itself, but its nested relationships are still applied.
            action = "skip"
        End If

        Dim relatedSource As XmlNode

        Select Case action
            Case "ActivateActivity"
                CCO.Workflow.ActivateActivity(inDom, outDom)

            Case "AddItem", "add"
                CCO.AddItem.AddItem(inDom, AdditionalItemInfo, outDom)

            Case "CancelWorkflow"
                CCO.Workflow.cancelWorkflow(inDom, outDom)

            Case "edit"
                EditItem(inDom, outDom)

            Case "merge"
                MergeItem(inDom, AdditionalItemInfo, outDom)

            Case "PromoteItem"
                PromoteItem(inDom, outDom)

            Case "update"
                CCO.UpdateItem.UpdateItem(inDom, outDom)

            Case "replicate"
                Aras.Server.Replication.RequestProcessor.Process(inDom, outDom)

            Case "version"
                CCO.VersionItem.VersionItem(inDom, outDom)

            Case "purge"
                CCO.ItemMethods.PurgeItem(inDom, outDom, False)

            Case "delete"
                CCO.ItemMethods.DeleteItem(inDom, outDom)

            Case "get"
                GetItem(inDom, outDom)

            Case "GetItemConfig"
                CCO.GetItem.GetItemConfig(inDom, outDom)

            Case "GetItemRepeatConfig"
                CCO.GetItem.GetItemRepeatConfig(inDom, outDom)

            Case "getRelatedItem"
                CCO.GetItem.GetRelatedItem(inDom, outDom)

            Case "lock"
                CCO.LockUnlock.LockItem(inDom, outDom)

            Case "unlock"
                CCO.LockUnlock.UnlockItem(inDom, outDom)

            Case "recache"
                GetItem(inDom, outDom)

            Case "create"
                CCO.ItemMethods.CreateItem(inDom, AdditionalItemInfo, outDom)

            Case "skip"
                SkipItem(inDom, outDom)

            Case "copy"
                CCO.ExportImport.CopyItem(inDom, outDom)

            Case "copyAsIs", "copyAsNew"
                CCO.ExportImport.CopyItem2(inDom, outDom)

            Case "getAffectedItems"
                CCO.ItemMethods.GetAffectedItems(inDom, outDom)

            Case "getItemAllVersions"
                CCO.GetItem.GetItemAllVersions(inDom, outDom)

            Case "getItemLastVersion"
                CCO.GetItem.GetItemLastVersion(inDom, outDom)

            Case "getItemWhereUsed"
                CCO.GetItem.GetItemWhereUsed(inDom, outDom)

            Case "getHistoryItems"
                ' Unlike every other branch, this call receives neither inDom nor outDom.
                Aras.Server.Core.GetItem.GetHistoryItems_Implementation()

            Case "getItemNextStates"
                CCO.LifeCycle.GetItemNextStates(inDom, outDom)

            Case "getItemRelationships"
                CCO.GetItem.GetItemRelationships(inDom, outDom)

            Case "promoteItem"
                PromoteItem(inDom, outDom)

            Case "resetLifecycle"
                CCO.LifeCycle.ResetLifecycle(inDom, outDom)

            Case "setDefaultLifecycle"
                CCO.LifeCycle.SetDefaultLifecycle(inDom, outDom)

            Case "resetItemAccess"
                CCO.Permissions.ResetItemAccess(inDom, outDom)

            Case "resetAllItemsAccess"
                CCO.Permissions.ResetAllItemsAccess(inDom, outDom)

            Case "exportItemType"
                CCO.ExportImport.ExportItemType(inDom, outDom)

            Case "checkImportedItemType"
                CCO.ExportImport.CheckImportedItemType(inDom, outDom)

            Case "getPermissions"
                CCO.Permissions.GetPermissionsForClient(inDom, outDom)

            Case "New Workflow Map"
                ' The template is loaded directly into outDom. Every Item in it then gets a fresh
                ' id, and the path links are rewired to match.
                CCO.XML.LoadTemplate(outDom, "Workflow.xml") 'WARNING!

                'WARNING!! Hard code to process "New Workflow Map" renaming reproting attributes on intermediate dom
                For Each mapItem As XmlElement In outDom.SelectNodes("//Item")
                    ' Each Item, including the Workflow Map Path items themselves, gets a new id.
                    ' Paths whose related_id or source_id child text still holds the old id are
                    ' redirected to the new one, so the links inside the map stay consistent.
                    Dim NewID As String = CCO.Utilities.NewID
                    Dim oldID As String = mapItem.GetAttribute("id")
                    mapItem.SetAttribute("id", NewID)
                    For Each relatedSource In outDom.SelectNodes("//Item[@type='Workflow Map Path' and related_id='" & oldID & "']")
                        relatedSource.SelectSingleNode("related_id").InnerText = NewID
                    Next
                    For Each relatedSource In outDom.SelectNodes("//Item[@type='Workflow Map Path' and source_id='" & oldID & "']")
                        relatedSource.SelectSingleNode("source_id").InnerText = NewID
                    Next
                Next
                'End hard-code

                Dim resultNode As XmlNode = outDom.DocumentElement.CloneNode(True)
                Dim borders As XmlElement = MakeBorders(outDom)
                borders.AppendChild(borders.OwnerDocument.ImportNode(resultNode, True))

            Case "instantiateWorkflow"
                CCO.Workflow.InstantiateWorkflow(inDom, outDom)

            Case "startWorkflow"
                CCO.Workflow.startWorkflow(inDom, outDom)

            Case "closeWorkflow"
                CCO.Workflow.CloseWorkflow(inDom, outDom)

            Case "BuildProcessReport"
                CCO.Workflow.BuildProcessReport(inDom, outDom)

            Case "EvaluateActivity"
                CCO.Workflow.EvaluateActivity(inDom, outDom)

            Case "ValidateWorkflowMap"
                CCO.Workflow.ValidateWorkflowMap(inDom, outDom)

            Case "ApplyUpdate"
                CCO.Utilities.ApplyUpdate(inDom, outDom)

            Case "GetMappedPath"
                CCO.Utilities.GetMappedPath(inDom, outDom)

            Case "EmailItem"
                CCO.Email.SendEmailExternal(inDom, outDom)

            Case "AddHistory"
                ' Records a client-requested history entry. The action property is parsed
                ' case-insensitively into HistorableActions, and an unknown name makes Enum.Parse
                ' throw ArgumentException. Entries are then written either against the item itself
                ' or, for File items, against the items that reference the file.
                Dim db As InnovatorDatabase = InnDatabase
                Dim pc As New InnovatorDBCommandParameterCollection
                Dim effectiveItemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(item)
                Dim id As String = item.GetAttribute("id")
                Dim action_str As String = CCO.XML.GetItemProperty(item, "action")
                Dim historyAction As HistorableActions = CType([Enum].Parse(GetType(HistorableActions), action_str, True), HistorableActions)
                ' Relies on the declaration order of HistorableActions: every value ordered before
                ' Access counts as internal and is rejected.
                If historyAction < HistorableActions.Access Then
                    Throw New ArgumentException("Input action=" & action_str & " is an internal history action.")
                End If
                Dim itemsTypes As New List(Of ItemTypeInfo)
                Dim itemsIds As New List(Of String)

                ' For a File with an action from Replace through Delete in enum order, history
                ' goes to the items that point at the file instead of to the File itself. Any
                ' other type or action falls to the Else branch below.
                If String.Equals(effectiveItemType.Name, "File", StringComparison.Ordinal) AndAlso historyAction >= HistorableActions.Replace AndAlso historyAction <= HistorableActions.Delete Then
                    ' Lists each ItemType other than File together with each of its properties,
                    ' except source_id, whose data_source is the File ItemType. The CASE keeps
                    ' non-relationship types only when history_template is set, and sends
                    ' relationship types to the @val branch.
                    Dim sql As String = "SELECT [i].[id], " & vbNewLine &
                            "       [p].[name] " & vbNewLine &
                            "FROM   {0} AS [p] " & vbNewLine &
                            "       INNER JOIN {1} AS [i] " & vbNewLine &
                            "         ON [p].[source_id] = [i].[id] " & vbNewLine &
                            "            AND [p].[name] <> @name1 " & vbNewLine &
                            "            AND [i].[name] <> @name2 " & vbNewLine &
                            "            AND ( CASE " & vbNewLine &
                            "                    WHEN " & InnDatabase.sqlNull() & "([i].[is_relationship], @is_rel) = @is_rel THEN [history_template] " & vbNewLine &
                            "                    ELSE @val " & vbNewLine &
                            "                  END ) IS NOT NULL " & vbNewLine &
                            "       INNER JOIN {1} AS [i2] " & vbNewLine &
                            "         ON [p].[data_source] = [i2].[id] " & vbNewLine &
                            "            AND [i2].[name] = @name2 " & vbNewLine &
                            "ORDER  BY [i].[id], " & vbNewLine &
                            "          [p].[name]"
                    ' {0} and {1} are replaced with the physical table names of Property and
                    ' ItemType.
                    sql = String.Format(CultureInfo.InvariantCulture, sql, db.GetTableName("Property"), db.GetTableName("ItemType"))
                    pc.Clear()
                    pc.Add("@name1", InnovatorDataType.string_, "source_id")
                    pc.Add("@name2", InnovatorDataType.string_, "File")
                    pc.Add("@is_rel", InnovatorDataType.boolean_, "0")
                    pc.Add("@val", InnovatorDataType.string_, "")
                    Dim rs As InnovatorDataSet = db.ExecuteSelectCommand(sql, pc)
                    Dim sb As New StringBuilder
                    While Not rs.Eof
                        Dim it As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.ID, CStr(rs(0)))
                        Dim relType As RelationshipTypeInfo = Nothing
                        Dim db_it As ItemTypeInfo
                        ' A relationship that uses its source's access records history on its
                        ' source type. Its subquery selects source_id, so the history row goes to
                        ' the parent item rather than the relationship row.
                        If it.IsRelationshipAndUseSrcAccess Then
                            relType = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ID, it.Id, True)
                            db_it = CCO.Cache.GetItemTypeFromCache(CriteriaType.ID, relType.Source_id)
                        Else
                            db_it = it
                        End If

                        ' Only types that have a history template contribute a subquery. If none
                        ' qualify, both lists stay empty, and no history is written for this File
                        ' request at all.
                        If Not String.IsNullOrEmpty(db_it.HistoryTemplateID) Then
                            If sb.Length > 0 Then sb.Append(" UNION ALL ")
                            sb.Append("SELECT ")
                            If relType Is Nothing Then
                                sb.Append("id")
                            Else
                                sb.Append("source_id")
                            End If
                            ' Each part returns the owning id and the history owner's type id. For
                            ' example, a type with a file property native_file yields "SELECT
                            ' id,'<type id>' FROM <its table> WHERE native_file=@id", combined
                            ' with the others through UNION ALL.
                            sb.AppendFormat(",'{0}' FROM {1} WHERE {2}=@id", db_it.Id, it.TableName(db), CStr(rs(1)))
                        End If
                        rs.MoveNext()
                    End While
                    If sb.Length > 0 Then
                        pc.Clear()
                        pc.Add("@id", InnovatorDataType.item_, id)
                        rs = db.ExecuteSelectCommand(sb.ToString(), pc)
                        While Not rs.Eof
                            effectiveItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.ID, CStr(rs(1)))
                            ' An id that several queries return is recorded only once, with the
                            ' type of the first row that returned it. effectiveItemType is still
                            ' reassigned for every row, but it is only stored when the id is new.
                            If itemsIds.IndexOf(CStr(rs(0))) < 0 Then
                                itemsTypes.Add(effectiveItemType)
                                itemsIds.Add(CStr(rs(0)))
                            End If
                            rs.MoveNext()
                        End While
                    End If
                Else
                    itemsTypes.Add(effectiveItemType)
                    itemsIds.Add(id)
                End If

                Dim histData As History.ActionCommentParams = Nothing
                Select Case historyAction
                    Case HistorableActions.FormView, HistorableActions.FormPrint
                        ' FormView and FormPrint collect form-view parameters, and every other
                        ' action collects file parameters.
                        histData = New FormViewParams("tmp")
                    Case Else
                        histData = New FileParams("tmp")
                End Select

                Dim i As Integer
                Dim tmpValue As String
                ' Each parameter slot is filled from the request item's property of the same name,
                ' so which properties are read depends on the parameter class.
                For i = 0 To histData.Count - 1
                    tmpValue = CCO.XML.GetItemProperty(item, histData.GetName(i))
                    histData.SetValue(i, tmpValue)
                Next
                ' Each target gets BeforeAction followed by AfterAction, in the order the targets
                ' were collected.
                For i = 0 To itemsIds.Count - 1
                    CCO.history.BeforeAction(historyAction, itemsTypes(i), itemsIds(i))
                    CCO.history.AfterAction(historyAction, itemsTypes(i), itemsIds(i), histData)
                Next
                CCO.XML.MakeResponseMessage(outDom, "ok")

            Case "GetUpdateInfo"
                ' Uses an XPath that finds Result under a SOAP Envelope and Body matched by local
                ' name. It accepts either the standard SOAP envelope namespace or no namespace at
                ' all.
                VersionConfig.IncludeUpdateMessageToDom(CCO, outDom, String.Format(CultureInfo.InvariantCulture, "{0}/Result", "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]"))

            Case Else
                ' Every action not listed above is run as a server Method with that name.
                ' onBeforeMethod runs first; then either the item type's events registered under
                ' the action name or the Method itself; then onAfterMethod.
                Dim effectiveItemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(item)
                Dim typeId As String = effectiveItemType.Id

                ' ExecuteServerEvent throws when a handler faults, so a False return here only
                ' means the event's item could not be resolved.
                If Not ExecuteServerEvent(inDom, outDom, typeId, "onBeforeMethod") Then Return

                Dim eventDom As XmlDocument = CreateXMLDocument()
                ' Events that the item type registers under the action's own name replace the
                ' Method lookup entirely.
                If CCO.Cache.GetEventFromCache(typeId, action).Count > 0 Then
                    outDom.LoadXml("<empty />")
                    ExecuteServerEvent(inDom, outDom, typeId, action)
                    If XML.HasAnyFault(outDom) Then Return
                Else
                    outDom.LoadXml("<empty />")

                    'Check for A2-43524 (onBeforeMethod -> onBeforeGet & onAfterGet -> GetActionExecutor). See hot fix #1105013
                    Dim preMethodAction As String = item.GetAttribute("preMethodAction")
                    If String.Equals(preMethodAction, "doGet", StringComparison.Ordinal) Then
                        GetItem(inDom, eventDom)
                        If XML.HasAnyFault(eventDom) Then
                            XML.CopyXmlDocument(outDom, eventDom)
                            ' If the copied fault carries a zero code, it is raised to the general
                            ' server fault, so callers that test for a non-zero fault still see a
                            ' failure.
                            If XML.HasZeroFault(outDom) Then
                                'Is this situation (when errorDom has no faults but node returned is empty) is allowed?
                                XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault)
                            End If
                            Return
                        End If

                        If Not ExecuteMethodByName(eventDom, outDom, action) Then Return
                    Else
                        ' This overload throws when no Method with this name exists, so an unknown
                        ' action ends in an exception rather than a fault document.
                        If Not ExecuteMethodByName(inDom, outDom, action) Then Return
                    End If
                End If

                ' The Method's output is the input for onAfterMethod, and handler output goes to
                ' eventDom. The result already in outDom therefore stays in place unless a handler
                ' faults, which throws.
                If Not ExecuteServerEvent(outDom, eventDom, typeId, "onAfterMethod") Then Return

                eventDom = Nothing

        End Select
    End Sub

    ''' <summary>
    ''' Lets a client call a server Method by name. An empty action writes a fault, and names
    ''' matched by the reserved-actions pattern are refused before any cache lookup. A Method that
    ''' ends with a non-zero fault is turned into an InnovatorServerException built from outDom.
    ''' </summary>
    Public Sub ApplyMethod(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim queryItem As XmlElement = CCO.XML.GetNotNullRequestItem(inDom)
        Dim action As String = queryItem.GetAttribute("action")
        If String.IsNullOrEmpty(action) Then
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("ApplyMethod_actionNotFound"), "GetAttribute of action returned an empty string")
            Return
        End If

        If Constants.sysReservedActions.IsMatch(action) Then
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("ApplyMethod_actionNameReserved"))
            Return
        End If


        If Not ExecuteMethodByName(inDom, outDom, action) Then
            Throw New InnovatorServerException(outDom)
        End If
    End Sub

    ''' <summary>
    ''' When MustBeCalled is False, a missing Method counts as success and nothing runs. When it is
    ''' True, a missing Method writes a fault and returns False. Otherwise the result is True unless
    ''' outDom ends with a non-zero fault.
    ''' </summary>
    Public Function ExecuteMethodByName(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, _
                                        ByRef methodName As String, ByRef MustBeCalled As Boolean) As Boolean
        Dim methodId As String = CCO.Cache.GetMethodIDByNameFromCache(methodName)
        If String.IsNullOrEmpty(methodId) Then
            If (MustBeCalled) Then
                Dim msg As String = CCO.ErrorLookup.Lookup("ExecuteMethodByName_methodNotFound", methodName)
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, msg)
                Return False
            Else
                Return True
            End If
        End If

        ExecuteMethodByID(methodId, inDom, outDom)
        Return Not XML.HasNonZeroFault(outDom)
    End Function

    ''' <summary>
    ''' Unlike the overload above, a missing Method always throws ItemNotFoundException.
    ''' </summary>
    Public Function ExecuteMethodByName(ByRef inDom As XmlDocument, _
                                        ByRef outDom As XmlDocument, _
                                        ByRef methodName As String) As Boolean
        Dim methodId As String = CCO.Cache.GetMethodIDByNameFromCache(methodName)
        If String.IsNullOrEmpty(methodId) Then
            Throw ItemNotFoundException.Create(CCO.ErrorLookup, New FailedItemDetails("Method", CriteriaType.Name, methodName))
        End If

        ExecuteMethodByID(methodId, inDom, outDom)
        Return Not XML.HasNonZeroFault(outDom)
    End Function

    Friend Sub ExecuteMethodByID(ByVal methodID As String, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        ExecuteMethodByID(methodID, inDom, outDom, EventSpecificData.None, Nothing)
    End Sub

    ''' <summary>
    ''' outDom is reset to &lt;empty /&gt; before every run, so a fault left by an earlier call
    ''' cannot be mistaken for this Method's result.
    ''' </summary>
    Friend Sub ExecuteMethodByID(ByVal methodID As String, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, ByVal eventType As EventSpecificData, ByVal eventData As Object)
        outDom.LoadXml("<empty />")

        ExecuteMethod(CCO.Cache.GetMethodInfoFromCache(methodID), inDom, outDom, eventType, eventData)
    End Sub

    ''' <summary>
    ''' Maps an Internal method's code to an IInternalMethod object built with CCO. The listed names
    ''' are constructed directly. Any other name is looked up by reflection in this class's
    ''' namespace within the executing assembly.
    ''' </summary>
    Private Function GetIMainInDomOutDom(ByVal className As String) As IInternalMethod
        Select Case className
            Case "AddAliasIdentity"
                Return New AddAliasIdentity(CCO)
            Case "AddSelfAccessForUser"
                Return New AddSelfAccessForUser(CCO)
            Case "AddToDesktop"
                Return New AddToDesktop(CCO)
            Case "BeforeDeleteUser"
                Return New BeforeDeleteUser(CCO)
            Case "CheckUser"
                Return New CheckUser(CCO)
            Case "ConfirmUserPassword"
                Return New ConfirmUserPassword(CCO)
            Case "CreateFormForItemType"
                Return New CreateFormForItemType(CCO)
            Case "FilterPrivatePermission"
                Return New FilterPrivatePermission(CCO)
            Case "itemtype_onafter_polymorphic"
                Return New itemtype_onafter_polymorphic(CCO)
            Case "itemtype_onafterdelete_polymorphic"
                Return New itemtype_onafterdelete_polymorphic(CCO)
            Case "itemtype_onbeforeadd_polymorphic"
                Return New itemtype_onbeforeadd_polymorphic(CCO)
            Case "itemtype_onbeforedelete_polymorphic"
                Return New itemtype_onbeforedelete_polymorphic(CCO)
            Case "polymorphic_item_onBeforeAdd"
                Return New polymorphic_item_onBeforeAdd(CCO)
            Case "polymorphic_item_onBeforeCopy"
                Return New polymorphic_item_onBeforeCopy(CCO)
            Case "polymorphic_item_onBeforeDelete"
                Return New polymorphic_item_onBeforeDelete(CCO)
            Case "polymorphic_item_onBeforeLock"
                Return New polymorphic_item_onBeforeLock(CCO)
            Case "polymorphic_item_onBeforeUnlock"
                Return New polymorphic_item_onBeforeUnlock(CCO)
            Case "polymorphic_item_onBeforeVersion"
                Return New polymorphic_item_onBeforeVersion(CCO)
            Case "RunReport"
                Return New RunReport(CCO)
            Case Else
                Dim ns As String = Me.GetType().Namespace
                Dim thisAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
                ' For example, className "Foo" becomes "<namespace of ApplyItem>.Foo". If no such
                ' type exists, GetType returns Nothing and CreateInstance throws
                ' ArgumentNullException. A type that does not implement IInternalMethod makes
                ' CType throw InvalidCastException.
                Dim fullClassName As String = ns & "." & className
                Dim type As Type = thisAssembly.GetType(fullClassName)
                Dim args() As Object = New Object() {CCO}
                Dim obj As Object = Activator.CreateInstance(type, args)
                Return CType(obj, IInternalMethod)
        End Select
    End Function

    ''' <summary>
    ''' Adds one status element under Result for each Method item in inDom. Methods without an id,
    ''' or whose cache info cannot be built from the element, are reported as errors. Internal
    ''' methods are checked by instantiation, and the rest by compiling through the evaluator.
    ''' </summary>
    Friend Sub CompileMethod(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)

        ' Builds the Result element that the status nodes are appended to.
        MakeResponseMessage(outDom, "")

        If iom_machine Is Nothing Then
            iom_machine = New Aras.IOME.Evaluator(CCO)
        End If

        Dim Result As XmlNode = outDom.SelectSingleNode("//Result")
        Dim methodElem As XmlElement
        Dim methtype As String
        Dim methodId As String
        Dim CompErrors As List(Of String)
        Dim CompMess As System.Text.StringBuilder
        Dim CompWarnings As List(Of String)
        Dim statusNode As XmlNode
        Dim nodeCount As Integer = 0
        For Each methodElem In inDom.SelectNodes("//Item[@type='Method']")
            nodeCount += 1
            statusNode = Result.AppendChild(outDom.CreateElement("status"))
            methodId = methodElem.GetAttribute("id")
            Dim minfo As CacheMethodInfo = CCO.Cache.MethodInfoAsIfFromCache(methodElem)
            If String.IsNullOrEmpty(methodId) Then
                statusNode.InnerText = "ERROR: method id was not provided."

            ElseIf minfo Is Nothing Then
                statusNode.InnerText = "ERROR: method not fully specified."
            Else
                methtype = minfo.MethodType

                Select Case methtype
                    Case "Internal"
                        ' The returned object is discarded. Creating it only proves that the class
                        ' resolves, and a failure there throws out of the whole call.
                        GetIMainInDomOutDom(minfo.MethodCode)
                        statusNode.InnerText = "OK: " & methodId & "."


                    Case Else
                        If iom_machine.CompilerCanBeLoaded(methtype) Then
                            CompErrors = New List(Of String)
                            CompWarnings = New List(Of String)

                            ' When the compiler loads but the method type is unsupported,
                            ' compilation is skipped. Both lists then stay empty, and the status
                            ' reads OK.
                            If (iom_machine.MethodTypeSupported(methtype)) Then
                                iom_machine.GetBestCompilationResults(minfo, CompErrors, CompWarnings)

                            End If

                            CompMess = New System.Text.StringBuilder
                            ' Only errors mark the status ERROR, and warnings are listed either
                            ' way. For example, 0 errors and 2 warnings give "OK: <id>." followed
                            ' by the two warning lines.
                            If 0 = CompErrors.Count Then
                                CompMess.Append("OK: ")
                            Else
                                CompMess.Append("ERROR: ")
                            End If
                            CompMess.Append(methodId)
                            CompMess.AppendLine(".")
                            For Each message As String In CompErrors
                                CompMess.Append(message)
                                CompMess.AppendLine()
                            Next
                            For Each message As String In CompWarnings
                                CompMess.Append(message)
                                CompMess.AppendLine()
                            Next

                            statusNode.InnerText = CompMess.ToString()

                        Else
                            Dim compname As String = iom_machine.GetCompilerName(methtype)
                            Dim addInfo As String = ""
                            ' Extra guidance is added for one specific compiler name. For every
                            ' other unloadable compiler, the fault carries an empty message. This
                            ' method's status node stays empty, and the loop goes on to the next
                            ' method.
                            If compname = "Microsoft.VJSharp.VJSharpCodeProvider" Then
                                addInfo = "Please load Microsoft Visual J# Redistributable Package on the server before attempting to run this type of method."
                            End If
                            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, addInfo)

                        End If

                End Select
            End If
        Next
        ' With no Method items at all, the response is rebuilt to carry the error text.
        If (nodeCount = 0) Then MakeResponseMessage(outDom, "ERROR: no methods provided.")
    End Sub

#Region "Execute Related Member Functions"

    ''' <summary>
    ''' The short form returns only the inner exception's message, or the outer message if there is
    ''' no inner exception. The long form returns the outer message, source and stack trace, then
    ''' the same three for the inner exception when one exists.
    ''' </summary>
    Friend Shared Function format_iome_exception(ByVal e As Exception, ByVal MethodName As String, ByVal MethodType As String, ByVal shortflag As Boolean) As String
        If shortflag Then
            If Not e.InnerException Is Nothing Then
                Return e.InnerException.Message
            Else
                Return e.Message
            End If
        Else
            Dim eic As String = ""

            If Not e.InnerException Is Nothing Then
                eic = vbCrLf & vbCrLf & vbCrLf & "Inner Exception in server-side method " & MethodName & " (Type is " & MethodType & ") :" & vbCrLf & e.InnerException.Message & vbCrLf & vbCrLf & "Source :" & vbCrLf & vbCrLf & e.InnerException.Source & vbCrLf & vbCrLf & "Stack Trace :" & vbCrLf & vbCrLf & e.InnerException.StackTrace
            End If

            Return "Exception in server-side method " & MethodName & " (Type is " & MethodType & ") :" & vbCrLf & e.Message & vbCrLf & vbCrLf & "Source :" & vbCrLf & vbCrLf & e.Source & vbCrLf & vbCrLf & "Stack Trace :" & vbCrLf & vbCrLf & e.StackTrace & eic
        End If
    End Function

    Friend Sub ExecuteSystemEvent(ByVal meth As CacheMethodInfo, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, ByVal eventType As EventSpecificData, ByVal eventData As Object)
        ' Pushing makes the stack non-empty, so ExecuteMethod skips the permission check for
        ' system events. The Finally pop keeps the stack balanced even when the method throws.
        serverEventsStack.Push(2)
        Try
            ExecuteMethod(meth, inDom, outDom, eventType, eventData)
        Finally
            serverEventsStack.Pop()
        End Try
    End Sub

    ''' <summary>
    ''' Runs one cached Method. Permissions are checked only on calls that are not made from events.
    ''' outDom gets its borders, and then the Method runs through the evaluator, as an Internal
    ''' class, or is refused with a fault when its type is unsupported.
    ''' </summary>
    Friend Sub ExecuteMethod(ByVal meth As CacheMethodInfo, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, ByVal eventType As EventSpecificData, ByVal eventData As Object)
        'Check if method is server generated.
        If 0 = serverEventsStack.Count Then
            Dim isSqlProcess As Boolean = "SQL Process" = meth.Name
            ' Any other method is always checked, and "SQL Process" is checked only when it is
            ' called directly. It is exempt only when it is nested inside a running evaluator
            ' method, that is, when methodExecutionStack has entries.
            If (Not isSqlProcess OrElse Not 0 < methodExecutionStack.Count) Then
                CCO.Permissions.CheckPermissions4MethodExecution(meth)
            End If
        End If

        MakeBorders(outDom)

        If iom_machine Is Nothing Then
            iom_machine = New Aras.IOME.Evaluator(CCO)
        End If

        Dim meth_language As String = meth.MethodType
        If iom_machine.MethodTypeSupported(meth_language) Then
            ' The current identity list is saved before the run and restored in Finally. Identity
            ' changes made inside the Method therefore do not carry over to the caller, even when
            ' it throws.
            Dim userIdentities As String() = Nothing
            If Aras.Server.Security.Permissions.Current IsNot Nothing Then
                userIdentities = Aras.Server.Security.Permissions.Current.GetIdentitiesList
            End If

            ' Pushing the name before DoEval lets nested ExecuteMethod calls from inside the
            ' Method see a non-empty stack.
            methodExecutionStack.Push(meth.Name)
            Try
                iom_machine.DoEval(meth, inDom, outDom, eventType, eventData)
            Finally
                methodExecutionStack.Pop()
                If Aras.Server.Security.Permissions.Current IsNot Nothing Then
                    Aras.Server.Security.Permissions.Current.SetIdentitiesList(userIdentities)
                End If
            End Try
        ElseIf meth_language = "Internal" Then
            ' Internal methods are neither pushed on methodExecutionStack nor wrapped by the
            ' identity save and restore.
            Dim iMeth As IInternalMethod = GetIMainInDomOutDom(meth.MethodCode)
            iMeth.Main(inDom, outDom)
        Else
            Dim msg As String = CCO.ErrorLookup.Lookup("ExecuteMethodByCacheXML_methodTypeNotSupported", meth_language, meth.Name)
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, msg)
        End If

    End Sub

    ''' <summary>
    ''' Returns False only when the type has no handler for eventType, so the caller can fall back
    ''' to default processing. Exactly one handler is run. More than one writes a fault without
    ''' running any, and the method still returns True.
    ''' </summary>
    Friend Function ExecuteOnXxxServerEvent(ByVal inDom As XmlDocument, ByVal itemTypeId As String, ByVal eventType As String, ByVal outDom As XmlDocument) As Boolean
        Dim events As EventsList = CCO.Cache.GetEventFromCache(itemTypeId, eventType)
        If events.Count > 0 Then
            If events.Count = 1 Then
                CCO.ApplyItem.ExecuteServerEvent(inDom, outDom, itemTypeId, eventType)
            Else
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "More than one " & eventType & " event handlers are defined for ItemType with id " & itemTypeId)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True at once when the type has no handler for eventName, leaving both documents
    ''' untouched. Otherwise the event's item is resolved and becomes itemDom's root, and each
    ''' handler runs in list order, writing into errorDom. The first fault throws
    ''' InnovatorServerException.
    ''' </summary>
    Friend Function ExecuteServerEvent(ByRef itemDom As XmlDocument, ByRef errorDom As XmlDocument, ByVal ItemTypeID As String, ByVal eventName As String, ByVal eventType As Core.EventSpecificData, ByVal eventData As Object) As Boolean
        Dim events As EventsList = CCO.Cache.GetEventFromCache(ItemTypeID, eventName)
        If events.Count > 0 Then
            ' Takes the first Item anywhere in the document, whatever wrapper it sits in.
            Dim ItemNode As XmlNode = itemDom.SelectSingleNode("//Item")

            If Not String.Equals(eventName, "onAfterGet", StringComparison.Ordinal) Then
                'If XmlElement contains only type and id attributes, GetItem will be performed for current Item Node.
                If IsNodeContainsOnlyTypeAndId(ItemNode) Then
                    Dim getItemDom As New XmlDocument
                    Dim currentNode As XmlElement = CType(ItemNode, XmlElement)
                    getItemDom.LoadXml("<Item type='" & currentNode.GetAttribute("type") & "' id='" & currentNode.GetAttribute("id") & "' action='get' />")
                    CCO.GetItem.GetItem(getItemDom, itemDom)
                    ItemNode = CCO.XML.GetNotNullResponseItem(itemDom)
                End If

                ' Reached when itemDom contains no Item element, or when the fetch above returned
                ' none.
                If ItemNode Is Nothing Then
                    Dim errm As String = CCO.ErrorLookup.Lookup("ExecuteServerEvent_ItemNotFound")
                    XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, errm, "SelectSingleNode of item returned Nothing")
                    Return False
                End If

                ' ReplaceChild moves the Item out of its current position to become the document
                ' element, and the rest of the old root is dropped. Handlers therefore always
                ' receive a bare Item root.
                itemDom.ReplaceChild(ItemNode, itemDom.DocumentElement)
            End If

            Try
                serverEventsStack.Push(1)
                Dim i As Integer
                For i = 0 To events.Count - 1
                    Dim meth_id As String = events(i).Related_id
                    ' ExecuteMethodByID resets errorDom on each call, so errorDom ends up holding
                    ' only the last handler's output.
                    ExecuteMethodByID(meth_id, itemDom, errorDom, eventType, eventData)
                    If XML.HasAnyFault(errorDom) Then
                        Throw New InnovatorServerException(errorDom)
                    End If
                Next
            Finally
                serverEventsStack.Pop()
            End Try
        End If

        Return True
    End Function

    Friend Function ExecuteServerEvent(ByRef itemDom As XmlDocument, ByRef errorDom As XmlDocument, ByVal ItemTypeID As String, ByVal eventName As String) As Boolean
        Return ExecuteServerEvent(itemDom, errorDom, ItemTypeID, eventName, EventSpecificData.None, Nothing)
    End Function

    ''' <summary>
    ''' True only for a non-null node with exactly two attributes, type and id, and no child
    ''' elements. Text content is not checked, because "*" selects elements only.
    ''' </summary>
    Private Shared Function IsNodeContainsOnlyTypeAndId(ByVal node As XmlNode) As Boolean
        If Not node Is Nothing AndAlso (Not node.Attributes("type") Is Nothing) AndAlso _
           (Not node.Attributes("id") Is Nothing) AndAlso (node.Attributes.Count = 2) AndAlso _
           (node.SelectSingleNode("*") Is Nothing) Then Return True
        Return False
    End Function

    'This function is for ApplySQL
    Private Function tablenamesubstfcn(ByVal val As String) As String
        Dim isnull, substring, length, stringplus, cast As String
        isnull = "ISNULL"
        substring = "SUBSTRING"
        length = "LENGTH"
        stringplus = "STRINGPLUS"
        cast = "CAST "
        If String.Compare(val, isnull, StringComparison.Ordinal) = 0 Then
            Return InnDatabase.sqlNull
        ElseIf String.Compare(val, substring, StringComparison.Ordinal) = 0 Then
            Return InnDatabase.sqlSubstring
        ElseIf String.Compare(val, length, StringComparison.Ordinal) = 0 Then
            Return InnDatabase.sqlLength
        ElseIf String.Compare(val, stringplus, StringComparison.Ordinal) = 0 Then
            Return InnDatabase.sqlStringPlus
        ElseIf String.Compare(val, 0, cast, 0, cast.Length, StringComparison.Ordinal) = 0 Then
            ' "CAST string as varchar(number)"
            Dim s() As String = Split(val.Substring(cast.Length), "@")
            Return InnDatabase.sqlCast(s(0), DataTypesConverter.StringToInnDataTypes(s(1)))
        Else
            Return InnDatabase.GetTableName(val)
        End If
    End Function

    'apply sql xml message:
    '<SQL> valid sql statement </SQL>
    Public Sub ApplySQL(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        Dim db As InnovatorDatabase = InnDatabase

        Dim SQL_NODES As XmlNodeList = inDom.SelectNodes("//SQL | //sql")
        Dim i As Integer
        CCO.XML.MakeResponseMessage(outDom, "")

        Dim SQLnode As XmlElement
        Dim sql As String
        Dim rs As InnovatorDataSet
        Dim colnames() As String
        Dim colname As String
        Dim j As Integer
        Dim items As XmlNode
        Dim col As String

        Dim Result As XmlNode = outDom.SelectSingleNode("//Result")
        For Each SQLnode In SQL_NODES
            sql = SQLnode.InnerText
            Dim transform As Boolean = String.Equals(SQLnode.GetAttribute("transform"), "true", StringComparison.Ordinal)
            If transform Then
                sql = Transformation.SubstitutionStage(sql, AddressOf tablenamesubstfcn)
            End If

            ' The length test uses the untrimmed text, while the prefix test trims it. A statement
            ' starting with SELECT in any case is read as a query, and any other statement runs
            ' without output.
            If (sql.Length > "SELECT".Length) AndAlso String.Compare(sql.Trim(), 0, "SELECT", 0, "SELECT".Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                rs = db.ExecuteSelectCommand(sql)
                If Not rs.Eof Then
                    ReDim colnames(rs.FieldCount)

                    For i = 0 To rs.FieldCount - 1
                        colname = Replace(rs.GetName(i), " ", "_")
                        colnames(i) = colname.ToLower(CultureInfo.InvariantCulture)
                    Next i

                    While Not rs.Eof
                        items = Result.AppendChild(outDom.CreateElement("Item"))
                        For j = 0 To rs.FieldCount - 1
                            If Not rs.IsNull(j) Then
                                ' For example, a column named "Created On" becomes the property
                                ' created_on.
                                col = Replace(rs.GetName(j), " ", "_").ToLower(CultureInfo.InvariantCulture)
                                CCO.XML.SetItemProperty(items, col, CStr(rs(j)))
                            End If
                        Next j
                        rs.MoveNext()
                    End While
                End If
            Else
                db.ExecuteSQL(sql)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Builds a new item of the request's type, writing it into itemDom in place. A fault found
    ''' there is copied to responseDom; otherwise the created item is imported inside responseDom's
    ''' borders.
    ''' </summary>
    Friend Sub newItem(ByVal itemDom As XmlDocument, ByVal responseDom As XmlDocument)
        Dim ItemNode As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)

        Dim TypeInfo As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(ItemNode)

        CCO.XML.CreateNewItem(TypeInfo, itemDom)

        If XML.HasAnyFault(itemDom) Then
            XML.CopyXmlDocument(responseDom, itemDom)
            Return
        End If

        Dim Borders As XmlElement = CCO.XML.MakeBorders(responseDom)
        Borders.AppendChild(responseDom.ImportNode(CCO.XML.GetNotNullResponseItem(itemDom), True))
    End Sub

    Friend Sub NewRelationship(ByVal itemDom As XmlDocument, ByVal responseDom As XmlDocument)

        Dim reqItem As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
        Dim relatedId As String
        Dim relName As String = reqItem.GetAttribute("relName")

        ' relName is required, while relatedID may be empty and is passed through unchanged.
        If relName = "" Then

            Dim msg As String = CCO.ErrorLookup.Lookup("newRelationship_InternalError")
            XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, msg, "NewRelationship: GetAttribute of type returned an empty string")
            Return
        End If

        relatedId = reqItem.GetAttribute("relatedID")

        Dim tmpDom As XmlDocument
        tmpDom = CCO.XML.CreateXMLDocument
        tmpDom.LoadXml(reqItem.OuterXml)

        Dim tmpItem As XmlElement = tmpDom.DocumentElement
        ' The relationship is built from a copy of the request item. Faults are checked in
        ' itemDom, and the response item is read back from tmpDom.
        CreateNewRelationship(relName, tmpItem, relatedId, itemDom)

        If XML.HasAnyFault(itemDom) Then
            XML.CopyXmlDocument(responseDom, itemDom)
            Return
        End If
        Dim borders As XmlElement = MakeBorders(responseDom)
        borders.AppendChild(responseDom.ImportNode(CCO.XML.GetNotNullResponseItem(tmpDom), True))
    End Sub

    ''' <summary>
    ''' Applies a request's nested relationships to each targeted item without changing the item
    ''' itself. For each id it returns a bare Item with type, typeId and id.
    ''' </summary>
    Friend Sub SkipItem(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim queryItem As XmlElement = CCO.XML.GetNotNullRequestItem(inDom)

        Dim effTypeInfo As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(queryItem)
        Dim itName As String = effTypeInfo.Name
        Dim itId As String = effTypeInfo.Id
        outDom.RemoveAll()
        Dim idList As String() = CCO.Utilities.GetIdsToProcess(queryItem, effTypeInfo)

        ' Builds an XPath union of the item-typed property names. For example, owned_by_id and
        ' created_by_id give "owned_by_id | created_by_id" once the trailing " | " (three
        ' characters) is cut. GetRelId is called for each such property present in the request,
        ' and its result is not kept.
        Dim props As PropertiesList = effTypeInfo.GetProperties(CCO)
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To props.Count - 1
            Dim prop As PropertyInfo = props(i)
            If (prop.Data_type = InnovatorDataType.item_) Then
                sb.Append(prop.Name)
                sb.Append(" | ")
            End If
        Next i
        Dim relItems As XmlNodeList = queryItem.SelectNodes(sb.ToString(0, sb.Length - 3))
        Dim currentProp As XmlNode
        For Each currentProp In relItems
            CCO.XML.GetRelId(queryItem, currentProp.LocalName)
        Next
        Dim tmpDom As XmlDocument = CreateXMLDocument()
        Dim Borders As XmlElement = MakeBorders(outDom)
        Dim ItemNode As XmlElement = outDom.CreateElement("Item")
        ItemNode.SetAttribute("type", itName)
        ItemNode.SetAttribute("typeId", itId)
        Dim i2 As Integer
        Dim curID As String
        For i2 = 0 To idList.Count - 1
            curID = idList(i2)
            ' The request item's id is overwritten on every pass, so ApplyItemRelationships scopes
            ' the relationships to the current id. As a result, the caller's request item is left
            ' holding the last id.
            queryItem.SetAttribute("id", curID)
            ItemNode.SetAttribute("id", curID)
            ' tmpDom is reused for every id, which works because ApplyItemRelationships clears it
            ' before doing anything else.
            CCO.ApplyItem.ApplyItemRelationships(queryItem, tmpDom)
            If XML.HasAnyFault(tmpDom) Then
                XML.CopyXmlDocument(outDom, tmpDom)
                Return
            End If

            ' A shallow clone copies only the attributes, so each appended Item carries the id set
            ' in this pass.
            Borders.AppendChild(ItemNode.CloneNode(False))
        Next
    End Sub

    ''' <summary>
    ''' Edits with default instructions, so unique-constraint handling is never postponed.
    ''' </summary>
    Public Sub EditItem(ByVal itemDom As XmlDocument, ByVal responseDom As XmlDocument)
        EditItem(itemDom, New EditItemInstaructions(), responseDom)
    End Sub

    Private Sub EditItem(ByVal itemDom As XmlDocument, ByVal instaructions As EditItemInstaructions, ByVal responseDom As XmlDocument)
        EditItem_Implementation(itemDom, instaructions, responseDom)
    End Sub

    ''' <summary>
    ''' Edits every item the request resolves to. Versionable types are limited to current
    ''' generations. Each item is optionally unlocked, then locked, updated, unlocked, and
    ''' optionally re-read before it is appended to Result. The first fault is copied to responseDom
    ''' and ends the loop.
    ''' </summary>
    Private Sub EditItem_Implementation(ByVal itemDom As XmlDocument, ByVal instructions As EditItemInstaructions, ByVal responseDom As XmlDocument)

        If instructions Is Nothing Then Throw New ArgumentNullException(NameOf(instructions))

        Dim reqItem As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
        Dim typeInfo = CCO.Cache.GetItemTypeFromCache(reqItem)
        Dim itName As String = typeInfo.Name
        Dim doVersion As Boolean = typeInfo.Is_versionable

        ' Only the exact value "1" requests an unlock before editing.
        Dim doUnlock As Boolean = (reqItem.GetAttribute("do_unlock") = "1")


        Dim doGetItemAttr As Boolean
        ' An explicit "0" is kept and only a stub Item is returned per edit. Any other value makes
        ' each edited item be re-read with GetItem at the end of its pass.
        If (reqItem.GetAttribute("doGetItem") = "0") Then
            reqItem.SetAttribute("doGetItem", "0")
            doGetItemAttr = False
        Else
            CCO.Utilities.SetDoGetItemAttribute(reqItem)
            doGetItemAttr = True
        End If

        If doVersion Then
            'Fix # 84476
            'Always filter and update only current items when use where clause.            
            Dim id = reqItem.GetAttribute("id")
            Dim editWhereClause As String = Nothing
            If id.Length > 0 Then
                ' For example, id "ABC" becomes the where clause "id='ABC' AND is_current='1'",
                ' and the id attribute is removed. A where clause alone is validated and prefixed
                ' with "is_current='1' AND". If neither is given, the request is left unchanged.
                editWhereClause = String.Format(CultureInfo.InvariantCulture, "id='{0}' AND is_current='1'", id.Replace("'", "''"))
            Else
                Dim whereClause As String = reqItem.GetAttribute("where")
                If whereClause.Length > 0 Then
                    Dim newWhereClause As String = CCO.Utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(whereClause)
                    editWhereClause = String.Format(CultureInfo.InvariantCulture, "is_current='1' AND {0}", newWhereClause)
                End If
            End If

            If editWhereClause IsNot Nothing Then
                reqItem.SetAttribute("where", editWhereClause)
                reqItem.RemoveAttribute("id")
            End If
        End If
        ' Borders are created before the ids are resolved, so an empty match returns an empty
        ' Result rather than nothing.
        CCO.XML.MakeBorders(responseDom)

        Dim idList() As String
        Try
            idList = CCO.Utilities.GetIdsToProcess(reqItem, typeInfo)
        Catch ex As ItemNotFoundException
            'Edit was executed for empty results set
            'According to specifiction, in this case the result should be empty <Result> node
            'No errors should be raised
            Return
        End Try

        Dim result As XmlNode = responseDom.SelectSingleNode("//Result")
        Dim ItemDomToLock As XmlDocument = Me.CreateXMLDocument
        Dim ItemDomToLockResult As XmlDocument = Me.CreateXMLDocument
        Dim i As Integer
        For i = 0 To idList.Count - 1
            Dim curID As String = idList(i)
            If doUnlock Then
                'in case when item already locked by other user met issue "can not create other user object"
                'Reslove in checkin error.
                ItemDomToLock.LoadXml(reqItem.CloneNode(True).OuterXml)
                ItemDomToLock.DocumentElement.SetAttribute("id", curID)
                CCO.LockUnlock.UnlockItem(typeInfo, curID, ItemDomToLock)
            End If

            ' Each pass starts from a fresh copy of the request, with where removed and id set, so
            ' every lock, update and unlock targets exactly one item.
            ItemDomToLock.LoadXml(reqItem.CloneNode(True).OuterXml)

            Dim ItemToEdit As XmlElement = ItemDomToLock.DocumentElement
            ItemToEdit.RemoveAttribute("where")
            ItemToEdit.SetAttribute("id", curID)

            'Fix # 84476
            'In case if doVersion == false and where clause is specified in <Item> Lock and UnLock are skipped.
            'In other cases try to lock item and see in exception is thrown
            If (Not doVersion) Then
                ItemToEdit.SetAttribute("doGetItem", "0")
            End If
            ' Only ItemIsAlreadyLockedException is swallowed, and any other lock failure
            ' propagates out of the edit. The lock result document is reset right after, because
            ' only the update's result is read.
            Try
                'No item will be locked. LockItem will select the identity of "Item", just used to compare with Identity of edited item 
                CCO.LockUnlock.LockItem(ItemDomToLock, ItemDomToLockResult)
            Catch ex As ItemIsAlreadyLockedException
                'In case of where clause with version all locked items was locked by current user
            End Try

            ItemDomToLockResult.LoadXml("<empty />")
            ItemToEdit.SetAttribute("doGetItem", "0")

            ' The same instructions object is used for every id. ApplyItemRelationships reads its
            ' RebuildUniqueConstraint flag after the edit.
            CCO.UpdateItem.UpdateItem(ItemDomToLock, instructions.updateInstructions, ItemDomToLockResult, curID)

            If XML.HasAnyFault(ItemDomToLockResult) Then
                XML.CopyXmlDocument(responseDom, ItemDomToLockResult)
                Return
            End If

            ' The id is taken from the update's response rather than assumed equal to the
            ' requested id. The unlock and final lookup then target the item the update returned.
            curID = CCO.XML.GetNotNullResponseItem(ItemDomToLockResult).GetAttribute("id")
            ' The updated item replaces the request in ItemDomToLock and becomes the input to the
            ' unlock.
            ItemDomToLock.ReplaceChild(ItemDomToLock.ImportNode(ItemDomToLockResult.DocumentElement, True), ItemDomToLock.DocumentElement)
            ItemDomToLock.DocumentElement.SetAttribute("doGetItem", "0")

            ItemDomToLockResult.LoadXml("<empty />")
            CCO.LockUnlock.UnlockItem(ItemDomToLock, ItemDomToLockResult)
            If XML.HasAnyFault(ItemDomToLockResult) Then
                XML.CopyXmlDocument(responseDom, ItemDomToLockResult)
                Return
            End If

            If doGetItemAttr Then
                ItemDomToLock.DocumentElement.RemoveAttribute("doGetItem")
                ItemDomToLockResult.LoadXml("<empty />")
                GetItem(ItemDomToLock, ItemDomToLockResult)
            Else
                ItemDomToLockResult.LoadXml(String.Format(CultureInfo.InvariantCulture, "<Item type='{0}' id='{1}' />", itName, curID))
            End If

            ' The appended item is found by the id the update returned.
            Dim TmpItem As XmlNode = ItemDomToLockResult.SelectSingleNode("//Item[@id='" & curID & "']")

            result.AppendChild(result.OwnerDocument.ImportNode(TmpItem, True))
        Next
    End Sub


    'This is to handle backwards compatibility prior 8.x with merge action with missing where/id in Item configuration.
    Friend Sub MergeItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        MergeItem(itemDom, Nothing, responseDom)
    End Sub

    ''' <summary>
    ''' Merge entry point that passes add-item information through to the add branch. It is not
    ''' passed to the edit branch.
    ''' </summary>
    Friend Sub MergeItem(ByRef itemDom As XmlDocument, ByRef AdditionalItemInfo As AddItem.AddItemImplementationAdditionalInfo,
                         ByRef responseDom As XmlDocument)
        MergeItem_Implementation(itemDom, AdditionalItemInfo, responseDom)
    End Sub

    ''' <summary>
    ''' Merges one item. A request that gives an id matches on that id and ignores where; otherwise
    ''' its where clause decides the match. A merge lock on the key is taken first. If no row
    ''' matches, the whole request is added; otherwise it is edited with default instructions.
    ''' </summary>
    Private Sub MergeItem_Implementation(ByRef itemDom As XmlDocument, ByRef AdditionalItemInfo As AddItem.AddItemImplementationAdditionalInfo,
                                         ByRef responseDom As XmlDocument)

        Dim reqItem As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)

        Dim effTypeInfo As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(reqItem)
        Dim itName As String = effTypeInfo.Name

        CCO.Utilities.SetDoGetItemAttribute(reqItem)

        Dim dbcmd As InnovatorDBCommandParameterCollection = New InnovatorDBCommandParameterCollection
        Dim itId As String = reqItem.GetAttribute("id")
        Dim whereClause As String = reqItem.GetAttribute("where")

        If String.IsNullOrEmpty(itId) AndAlso String.IsNullOrEmpty(whereClause) Then
            Throw ServerExceptionFactory.Create(CCO.ErrorLookup, GetType(NeitherIdNorWhereIsSpecifiedException))
        End If

        Dim currentMergeKey As String = whereClause
        If Not String.IsNullOrEmpty(itId) Then
            whereClause = "id = @id"
            dbcmd.Add("@id", InnovatorDataType.item_, itId)
            ' The key is the type name followed by the match condition. For example, "Part" with
            ' id "ABC" gives "Partid = ABC". "Part" with only where "item_number='P1'" gives
            ' "Partitem_number='P1'".
            currentMergeKey = String.Format(CultureInfo.InvariantCulture, "id = {0}", itId)
        End If

        currentMergeKey = itName & currentMergeKey
        ' The lock on this key is requested before the existence query, so both the query and the
        ' add or edit that follows come after it.
        CCO.Transaction.LockMergeForKey(currentMergeKey)

        ' With an id, the clause is the parameterised "id = @id". Otherwise the client's clause is
        ' validated and run against the type's instance table.
        Dim qry_t As InnovatorDataSet = InnDatabase.ExecuteSelectCommand("SELECT id " & vbNewLine & _
                                                                         "FROM   " & InnDatabase.GetTableName(effTypeInfo.Instance_data) & vbNewLine & _
                                                                         "WHERE  " & CCO.Utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(whereClause), dbcmd)
        'verify if item exist
        If qry_t.Eof Then
            CCO.AddItem.AddItem(itemDom, AdditionalItemInfo, responseDom)
        Else
            EditItem(itemDom, responseDom)
        End If
    End Sub

#End Region ' Execute Related Member Functions

End Class
End Namespace
