' Creates a new generation of each versionable item that a request names. ApplyVersionItem_New
' runs the steps in a fixed order. It loads the matched rows and every generation of their
' configs, checks can_update and locks, and clears IS_CURRENT on all generations. It then inserts
' copies built from the GetInsertSql template and marks the highest generation of each config
' current. After that it resets released lifecycle states, repoints floating references, clones
' relationships and fires server events. Dictionaries mapping old ids to new ids carry results
' from one step to the next. Generation numbers, the uniqueness helper column and the IS_CURRENT
' flag must stay consistent across ResetIsCurrentFlag, InsertNewInstances and the final update.
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports System.Collections.Specialized
Imports Aras.Server.Core.CallContext

Namespace Aras.Server.Core

  ''' <summary>
  ''' Keeps no fields of its own. Data passes between the methods only as arguments and return
  ''' values, beside what the base class provides.
  ''' </summary>
  Friend Class VersionItem
    Inherits CCProxy

    Friend Sub New(ByRef context As CallContext)
      MyBase.New(context)
    End Sub

    ''' <summary>
    ''' Returns one ListDictionary per row matched by the criteria. Each holds id, config_id,
    ''' current_state, major_rev, locked_by_id, every non-system File property, and max_generation,
    ''' the highest generation among all rows sharing that row's config_id.
    ''' </summary>
    Private Function GetItemsToVersion(ByVal ItemType As ItemTypeInfo, ByVal itemCriteria As ItemCriteria, ByVal item As XmlElement) As ListDictionary()

      ' The versionability check comes before any SQL, so a non-versionable type fails without
      ' touching the database.
      If Not ItemType.Is_versionable Then
        Throw ServerExceptionFactory.Create(CCO.ErrorLookup, GetType(ItemTypeNotVersionableException))
      End If

      Dim itemTypeName = InnDatabase.GetTableName(ItemType)

      ' These key names are read back by CheckPermissions, UnlockItems, GroupNewIdsByState,
      ' InsertNewInstances and UpdateParamsForFileProperties, so renaming one here breaks those
      ' readers.
      Dim item_properties As New List(Of String)
      Dim file_properties = GetPropertiesOfTypeFile(ItemType)

      item_properties.Add("id")
      item_properties.Add("config_id")
      item_properties.Add("current_state")
      item_properties.Add("major_rev")
      item_properties.Add("locked_by_id")

      ' File columns are read so that UpdateParamsForFileProperties can copy the old row's files
      ' when the request does not name new ones.
      item_properties.AddRange(file_properties)

      Dim sql As New StringBuilder(1024)

      ' Every column gets a trailing comma, so PP.max_generation must remain the last select item.
      sql.AppendLine("SELECT ")
      For i = 0 To item_properties.Count - 1
        sql.Append(itemTypeName)
        sql.Append(".")
        sql.Append(item_properties(i))
        sql.AppendLine(",")
      Next
      sql.AppendLine("       PP.max_generation ")
      sql.Append("FROM   ")
      sql.AppendLine(itemTypeName)
      ' The derived table PP takes the maximum generation over all rows of each config touched by
      ' the criteria, not just over the matched rows. For example, matching generation 2 of a
      ' config that has generations 1 to 3 gives max_generation 3, so the copy becomes generation
      ' 4.
      sql.AppendLine("       INNER JOIN (SELECT MAX([GENERATION]) AS max_generation, ")
      sql.AppendLine("                          CONFIG_ID ")
      sql.Append("                   FROM   ")
      sql.AppendLine(itemTypeName)
      sql.AppendLine("                   WHERE  config_id IN (SELECT CONFIG_ID ")
      sql.Append("                                        FROM   ")
      sql.AppendLine(itemTypeName)
      sql.Append("                   WHERE  ")
      ' The criteria clause appears twice, once in the subquery and once in the outer WHERE. Both
      ' uses share the same parameter names, which are bound once through pars.
      sql.Append(itemCriteria.SqlClause)
      sql.AppendLine(")")
      sql.AppendLine("                   GROUP  BY CONFIG_ID) PP ")
      sql.Append("         ON PP.CONFIG_ID = ")
      sql.Append(itemTypeName)
      sql.AppendLine(".CONFIG_ID ")
      sql.AppendLine("WHERE ")
      ' The outer WHERE keeps only the matched rows themselves; the other generations join in only
      ' through PP.
      sql.Append(itemCriteria.SqlClause)

      Dim pars As New InnovatorDBCommandParameterCollection(itemCriteria)
      Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelectCommand(sql.ToString(), pars)

      ' No first row means nothing matched, and the exception reports the request item.
      If rs.Eof Then
        Throw ItemNotFoundException.Create(CCO.ErrorLookup, New FailedItemDetails(item))
      End If

      ' The array can be sized from RowsNumber here because the Eof check above guarantees at
      ' least one row.
      Dim rowsArray(rs.RowsNumber - 1) As ListDictionary

      For i As Integer = 0 To rs.RowsNumber - 1
        Dim lstdic As New ListDictionary

        For j As Integer = 0 To item_properties.Count - 1
          Dim property_name As String = item_properties(j)
          lstdic.Add(property_name, rs(property_name))
        Next

        'Doesn't exist in item_properties but must be added...
        lstdic.Add("max_generation", rs("max_generation"))
        ' max_generation is added last, outside the item_properties loop, because it comes from
        ' the derived table rather than from the item table.
        rowsArray(i) = lstdic

        rs.MoveNext()
      Next

      ' For idlist criteria this replaces rowsArray with a copy ordered like the request's id
      ' list.
      OrderVersionItemsProperties(rowsArray, itemCriteria)

      Return rowsArray
    End Function

    ''' <summary>
    ''' Returns the ID of every row whose config_id matches a row picked by the criteria, which
    ''' means all generations, including the matched ones. It is read before the inserts, so new
    ''' rows are never in it.
    ''' </summary>
    Private Function GetAllGenerationsOfVersinedItems(ByVal ItemType As ItemTypeInfo, ByVal itemCriteria As ItemCriteria) As String()
      Dim typeName As String = InnDatabase.GetTableName(ItemType)
      Dim sql = "SELECT ID " & vbNewLine & "FROM   " & typeName &
             vbNewLine & "WHERE  CONFIG_ID IN (SELECT CONFIG_ID " & vbNewLine & "                     FROM   " & typeName & vbNewLine & "                     WHERE  " & itemCriteria.SqlClause & ")"
      Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelectCommand(sql, New InnovatorDBCommandParameterCollection(itemCriteria))
      ' This runs only after GetItemsToVersion has found rows, so the result holds at least the
      ' matched ids.
      Dim results(rs.RowsNumber - 1) As String
      For i As Integer = 0 To rs.RowsNumber - 1
        results(i) = CStr(rs("id"))
        rs.MoveNext()
      Next
      Return results
    End Function

    ''' <summary>
    ''' Asks for can_update on all ids in one call. A single false fails the whole request, and the
    ''' error lists every id comma-joined, not only the denied ones.
    ''' </summary>
    Private Sub CheckPermissions(ByVal ItemType As ItemTypeInfo, ByVal versionItemsProperties As ListDictionary())
      Dim ids(versionItemsProperties.Length - 1) As String
      Dim item As ListDictionary
      For i As Integer = 0 To versionItemsProperties.Length - 1
        item = versionItemsProperties(i)
        ids(i) = CType(item("id"), String)
      Next

      If Not CCO.Permissions.GetPermissions(ItemType, ids, "can_update", New XmlDocument) Then
        Throw InsufficientPermissionsException.Create(CCO.ErrorLookup, New FailedPermissionDetails(PermissionType.CanUpdate, ItemType.Name, String.Join(",", ids)))
      End If
    End Sub

    ''' <summary>
    ''' Maps each original row's current_state to the new ids copied from rows in that state,
    ''' keeping input order. Rows A(S1), B(S2), C(S1) give {S1: [newA, newC], S2: [newB]}. Every row
    ''' id must be a key of oldIdsNewIds, or Item throws.
    ''' </summary>
    Private Shared Function GroupNewIdsByState(ByVal versionItemsProperties As ListDictionary(), ByVal oldIdsNewIds As Dictionary(Of String, String)) As Dictionary(Of String, List(Of String))
      Dim result As New Dictionary(Of String, List(Of String))

      Dim cnt = versionItemsProperties.Length, item As ListDictionary, newIdsList As List(Of String) = Nothing, state As String

      For i = 0 To cnt - 1
        item = versionItemsProperties(i)
        state = CType(item("current_state"), String)
        ' A null state becomes the empty-string key, which HandleLifeCycleChanges skips.
        If state Is Nothing Then
          state = String.Empty
        End If

        If Not result.TryGetValue(state, newIdsList) Then
          ' cnt - i is an upper bound on how many of the remaining rows can still join this state.
          newIdsList = New List(Of String)(cnt - i)
          result.Add(state, newIdsList)
        End If

        newIdsList.Add(oldIdsNewIds.Item(CStr(item("id"))))
      Next

      Return result
    End Function

    ''' <summary>
    ''' For each state group whose lifecycle state is released, moves the group's new ids to the
    ''' start state of that state's lifecycle map. It returns True if any group was moved, which
    ''' tells the caller to drop major_rev from the request.
    ''' </summary>
    Private Function HandleLifeCycleChanges(ByVal ItemType As ItemTypeInfo, ByVal versionItemsProperties As ListDictionary(), ByVal oldIdsNewIds As Dictionary(Of String, String), ByVal newIdsGroupedByState As Dictionary(Of String, List(Of String))) As Boolean
      Dim result = False
      ' One error document is shared by all groups; the first failing SetItemState throws with
      ' whatever it contains.
      Dim xmlWithErrors = New XmlDocument

      For Each entry In newIdsGroupedByState
        Dim stateId = entry.Key
        If String.IsNullOrEmpty(stateId) Then
          Continue For
        End If

        Dim lcs = CCO.Cache.GetLCSFromCache_New(stateId)

        ' Groups in unreleased states keep the state copied from the old row.
        If lcs.Set_is_released Then
          result = True
          Dim lcAction = HistorableActions.ResetLifeCycleState
          Dim lcMap = CCO.Cache.GetLCMapFromCache(lcs.SourceID)
          Dim idList = entry.Value.ToArray
          ' History is recorded around the state change, before and after, with the old state and
          ' the map's start state as the action parameters.
          CCO.history.BeforeAction(lcAction, ItemType, idList)
          If Not CCO.LifeCycle.SetItemState(ItemType, idList, Nothing, lcMap.StartStateID, New SetItemStateInstructions(), xmlWithErrors) Then
            Throw New InnovatorServerException(xmlWithErrors)
          End If
          CCO.history.AfterAction(lcAction, ItemType, idList, CCO.LifeCycle.getActionParams4History(lcAction, stateId, lcMap.StartStateID, lcMap.Id, lcMap.Id))
        End If
      Next

      Return result
    End Function

    ''' <summary>
    ''' Builds an INSERT ... SELECT template that copies one existing row into a new one, with
    ''' composite-format placeholders. {0} is the new id, {1} the generation, {2} major_rev and {3}
    ''' the source row id; {4} onward hold one value per non-system File property. Columns not
    ''' overridden are copied from the source row.
    ''' </summary>
    Private Function GetInsertSql(ByVal itemTypeInfo As ItemTypeInfo) As String
      Dim tn = InnDatabase.GetTableName(itemTypeInfo)
      Dim fileTypeId = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "File").Id
      Dim properties = itemTypeInfo.GetProperties(CCO)
      ' propsCnt is the last index, not the count, and the loop includes it.
      Dim propsCnt = properties.Count - 1

      Dim cols As New Generic.List(Of String)(propsCnt)
      Dim names As New Generic.List(Of String)(propsCnt)
      ' Starts at 3 because {0} to {3} are taken, so the first File property becomes {4}, the next
      ' {5}, in property order. InsertNewInstances must supply values in that same order.
      Dim paramId = 3

      For i = 0 To propsCnt
        Dim prop = properties(i)
        Select Case prop.Data_type
          ' Foreign, federated and multilingual string properties have no column here, so they are
          ' left out of the INSERT.
          Case InnovatorDataType.foreign_, InnovatorDataType.federated_, InnovatorDataType.ml_string_
            Continue For
          Case Else
            Dim col = prop.Name
            Dim name = col

            ' Comparisons are ordinal, so only these exact lowercase column names get special
            ' values.
            If String.Equals(col, "id", StringComparison.Ordinal) Then
              name = "{0}"
            ElseIf String.Equals(col, "release_date", StringComparison.Ordinal) OrElse String.Equals(col, "effective_date", StringComparison.Ordinal) Then
              ' Dates are cleared on the copy, and locked_by_id takes the @userID parameter that
              ' ExecuteInsertSql adds to each batch.
              name = "NULL"
            ElseIf String.Equals(col, "generation", StringComparison.Ordinal) Then
              name = "{1}"
            ElseIf String.Equals(col, "locked_by_id", StringComparison.Ordinal) Then
              name = "@userID"
            ElseIf String.Equals(col, "major_rev", StringComparison.Ordinal) Then
              name = "{2}"

            ElseIf Not prop.Is_System AndAlso String.Equals(prop.Data_source, fileTypeId, StringComparison.Ordinal) Then
              paramId += 1
              name = "{" & paramId.ToString(CultureInfo.InvariantCulture) & "}"
            End If

            cols.Add(col)
            names.Add(name)
        End Select
      Next

      ' The uniqueness helper column also takes the new id {0}. ResetIsCurrentFlag set the old
      ' rows' helper to their own ids, and InsertNewInstances sets it back to NULL on current rows
      ' after inserting.
      cols.Add("[ARAS:UNIQUENESS_HELPER]")
      names.Add("{0}")


      ' Each formatted statement ends with blank lines, so many filled-in copies can be
      ' concatenated into one batch. Because the template goes through String.Format, it must hold
      ' no braces other than its placeholders.
      Return "INSERT INTO " & tn & vbNewLine &
             vbTab & "(" & String.Join(",", cols.ToArray()) & ")" & vbNewLine &
             vbTab & "(" & vbNewLine &
             vbTab & vbTab & "SELECT " & String.Join(",", names.ToArray()) & vbNewLine &
             vbTab & vbTab & "FROM " & tn & " WHERE [ID] = {3}" & vbNewLine &
             vbTab & ")" & vbNewLine & vbNewLine
    End Function

    ''' <summary>
    ''' Skips rows with no locked_by_id. A row for which isLocked returns True for its stored locker
    ''' is queued for unlock, but only when doVersionUnlock is set. Otherwise any lock throws.
    ''' Unlocking happens in one call after every row is checked, so a throw leaves all locks in
    ''' place.
    ''' </summary>
    Private Sub UnlockItems(ByVal ItemType As ItemTypeInfo, ByVal itemsToVersion As ListDictionary(), ByVal doVersionUnlock As Boolean)

      ' Keys are row ids, one per row returned by GetItemsToVersion.
      Dim items_to_release As New Dictionary(Of String, String)(itemsToVersion.Length)

      For i As Integer = 0 To itemsToVersion.Length - 1
        Dim item = itemsToVersion(i)
        Dim id As String = CType(item("id"), String)
        Dim thisUser As String = CType(item("locked_by_id"), String)

        If String.IsNullOrEmpty(thisUser) Then
          Continue For
        End If

        If CCO.LockUnlock.isLocked(ItemType, id, thisUser) Then
          'item is locked by current user

          If Not doVersionUnlock Then
            Continue For
          End If

          'remember item for further unlock
          items_to_release.Add(id, thisUser)

        Else
          'some other user has the lock on the item
          If CCO.LockUnlock.isLockedByAny(ItemType.Id, id) Then
            Throw ItemIsLockedBySomeoneElseException.Create(CCO.ErrorLookup, New FailedItemDetails(ItemType.Name, CriteriaType.Id, id))
          End If
        End If
      Next

      If doVersionUnlock AndAlso items_to_release.Count > 0 Then
        CCO.LockUnlock.UnlockItems(ItemType, items_to_release, Nothing)
      End If

    End Sub

    ''' <summary>
    ''' Finds every item type holding float or hard_float references to this type. For each one, it
    ''' selects the referencing rows, repoints their references at the current generation through
    ''' SQL, then re-versions qualifying rows through AML.
    ''' </summary>
    Private Sub FloatPropertiesAndRelationships(ByVal VersionedItemType As ItemTypeInfo, ByVal versionItemsProperties As ListDictionary(), ByVal allGenerationsIds As String())
      Dim ItemTypesWithPropsToUpdate As Dictionary(Of String, List(Of String)) = GetItemTypesWithPropsToUpdate(VersionedItemType)

      If ItemTypesWithPropsToUpdate.Count = 0 Then
        Return
      End If

      For Each entry As KeyValuePair(Of String, List(Of String)) In ItemTypesWithPropsToUpdate
        Dim itemTypeToFloat As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, entry.Key)
        Dim propertiesToUpdate As String() = entry.Value.ToArray()
        ' ClearCacheByPropertyValues takes its id array ByRef. When rows are found it replaces
        ' allGenerationsIds with the ids it collected, and both the passes below and later loop
        ' iterations then use that replaced array.
        Dim idsToUpdate As String() = ClearCacheByPropertyValues(itemTypeToFloat, propertiesToUpdate, allGenerationsIds)
        ' The integer count is converted to Boolean, so any non-zero count runs both passes.
        If idsToUpdate.Count() Then ' if no items updated than no reason for floating
          FloatItems(VersionedItemType, itemTypeToFloat, propertiesToUpdate, allGenerationsIds, idsToUpdate)
          FloatViaAml(VersionedItemType, itemTypeToFloat, propertiesToUpdate, allGenerationsIds, idsToUpdate)
        End If
      Next
    End Sub

    ''' <summary>
    ''' A CTE maps every id in allGenerationsIds (old_id) to the current row with the same config_id
    ''' (new_id), through a LEFT JOIN. It runs after InsertNewInstances, so new_id is the freshly
    ''' inserted generation. For example, generations G1 and G2 of one config both map to the new
    ''' G3.
    ''' </summary>
    Private Sub FloatItems(ByRef versionedItemType As ItemTypeInfo, ByVal ItemTypeToFloat As ItemTypeInfo, ByVal propertiesToUpdate As String(), ByVal allGenerationsIds As String(), ByVal idsToUpdate As String())

      Dim versionableTypeName As String = InnDatabase.GetTableName(versionedItemType)
      Dim typeNameToUpdate As String = InnDatabase.GetTableName(ItemTypeToFloat)

      Dim itemTypeCriteria = New ItemCriteria(CCO, "t1.[ID]", allGenerationsIds)

      Dim pars As New InnovatorDBCommandParameterCollection(itemTypeCriteria)
      pars.Add("@IS_CURRENT", InnovatorDataType.boolean_, 1)

      Dim floatTypeCriteria = New ItemCriteria(CCO, typeNameToUpdate & ".[ID]", idsToUpdate)
      ' The suffix keeps this criteria's parameter name from colliding with itemTypeCriteria in
      ' the shared collection.
      floatTypeCriteria.ParamName &= "_idsToUpdate"
      pars.Add(floatTypeCriteria)

      Dim sql As New StringBuilder(1024)
      sql.AppendLine("WITH cte(old_id, new_id) ")
      sql.AppendLine("     AS (SELECT t1.[ID], ")
      sql.AppendLine("                t2.id ")
      sql.Append("         FROM   ")
      sql.Append(versionableTypeName)
      sql.AppendLine(" AS t1 ")
      sql.Append("                LEFT JOIN ")
      sql.Append(versionableTypeName)
      sql.AppendLine(" AS t2 ")
      sql.AppendLine("                  ON t1.[CONFIG_ID] = t2.[CONFIG_ID] ")
      sql.AppendLine("                     AND t2.[IS_CURRENT] = @IS_CURRENT ")
      sql.Append("         WHERE  ")
      sql.Append(itemTypeCriteria.SqlClause)
      sql.AppendLine(")")
      sql.Append(" UPDATE ")
      sql.AppendLine(typeNameToUpdate)
      sql.Append(" SET ")

      Dim fromClauseSb = New StringBuilder(1024)
      fromClauseSb.Append(" FROM   ")
      fromClauseSb.Append(typeNameToUpdate)

      Dim propsCount = propertiesToUpdate.Count()
      ' Each property gets its own CTE alias cte_i, joined on that property's value. On a chosen
      ' row, a listed property whose value is not an old_id in the CTE is set to NULL by its LEFT
      ' JOIN.
      For i = 0 To propsCount - 1
        Dim prop = propertiesToUpdate(i)
        Dim tableAliase = "cte_" & i
        sql.Append(prop)
        sql.Append(" = ")
        sql.Append(tableAliase)
        sql.Append(".new_id ")
        If i + 1 < propsCount Then
          sql.Append(", ")
        End If
        fromClauseSb.Append(" LEFT JOIN cte AS ")
        fromClauseSb.Append(tableAliase)
        fromClauseSb.Append(" ON ")
        fromClauseSb.Append(typeNameToUpdate)
        fromClauseSb.Append(".")
        fromClauseSb.Append(prop)
        fromClauseSb.Append(" = ")
        fromClauseSb.Append(tableAliase)
        fromClauseSb.Append(".old_id")
      Next

      Dim extraCols As String = Nothing
      Dim queryWCol As String

      ' The FloatMode.SQL filter comes from the item type. Nothing ends this pass with no
      ' statement run; an empty string means no extra condition.
      queryWCol = ItemTypeToFloat.GetSqlClauseToFloatViaSQL(CCO, extraCols, pars, FloatMode.SQL)
      If queryWCol Is Nothing Then
        Return
      End If

      ' The FROM part is appended only now, so that extraCols from the item type follow the CTE
      ' joins.
      sql.Append(fromClauseSb.ToString())

      If Not String.IsNullOrEmpty(extraCols) Then
        sql.Append(" ")
        sql.Append(extraCols)
      End If

      sql.Append(" WHERE ")
      sql.Append(floatTypeCriteria.SqlClause)
      If 0 < queryWCol.Length Then
        sql.Append(" AND ")
        sql.Append(queryWCol)
      End If

      'to fix bug#9372 replace even those relationships that has 'hard_float' state
      If ItemTypeToFloat.Is_relationship AndAlso propertiesToUpdate.Length = 1 AndAlso String.Equals(propertiesToUpdate(0), "related_id", StringComparison.Ordinal) Then
        ' This narrows relationship rows when related_id is the only floating property. The
        ' parameters are added after the text but before execution, which is all the command
        ' needs.
        sql.Append(" AND ([BEHAVIOR] = @behavior1 OR [BEHAVIOR]=@behavior2)")
        pars.Add("@behavior1", InnovatorDataType.string_, "float")
        pars.Add("@behavior2", InnovatorDataType.string_, "hard_float")
      End If

      InnDatabase.ExecuteSQL(sql.ToString(), pars)

    End Sub

    ''' <summary>
    ''' Runs the same CTE and joins as FloatItems but only selects: the row ID, plus each property's
    ''' new id aliased to the property name, filtered by FloatMode.AML. The rows are then handed to
    ''' GenerateAndExecuteAmlToFloatItems.
    ''' </summary>
    Private Sub FloatViaAml(ByRef versionedItemType As ItemTypeInfo, ByVal ItemTypeToFloat As ItemTypeInfo, ByVal propertiesToUpdate As String(), ByVal allGenerationsIds As String(), ByVal idsToUpdate As String())

      Dim versionableTypeName As String = InnDatabase.GetTableName(versionedItemType)
      Dim typeNameToUpdate As String = InnDatabase.GetTableName(ItemTypeToFloat)

      Dim itemTypeCriteria = New ItemCriteria(CCO, "t1.[ID]", allGenerationsIds)

      Dim pars As New InnovatorDBCommandParameterCollection(itemTypeCriteria)
      pars.Add("@IS_CURRENT", InnovatorDataType.boolean_, 1)

      Dim floatTypeCriteria = New ItemCriteria(CCO, typeNameToUpdate & ".[ID]", idsToUpdate)
      floatTypeCriteria.ParamName &= "_idsToUpdate"
      pars.Add(floatTypeCriteria)

      Dim sql As New StringBuilder(1024)
      sql.AppendLine("WITH cte(old_id, new_id) ")
      sql.AppendLine("     AS (SELECT t1.[ID], ")
      sql.AppendLine("                t2.id ")
      sql.Append("         FROM   ")
      sql.Append(versionableTypeName)
      sql.AppendLine(" AS t1 ")
      sql.Append("                LEFT JOIN ")
      sql.Append(versionableTypeName)
      sql.AppendLine(" AS t2 ")
      sql.AppendLine("                  ON t1.[CONFIG_ID] = t2.[CONFIG_ID] ")
      sql.AppendLine("                     AND t2.[IS_CURRENT] = @IS_CURRENT ")
      sql.Append("         WHERE  ")
      sql.Append(itemTypeCriteria.SqlClause)
      sql.AppendLine(")")
      sql.Append(" SELECT ")

      Dim fromClauseSb = New StringBuilder(1024)
      fromClauseSb.Append(" FROM   ")
      fromClauseSb.Append(typeNameToUpdate)

      ' The upper bound is propertiesToUpdate.Length, giving one extra slot, because slot 0 holds
      ' the row ID.
      Dim sqlColumns(propertiesToUpdate.Length) As String
      sqlColumns(0) = typeNameToUpdate & ".[ID]"

      Dim propsCount = propertiesToUpdate.Count()
      For i = 0 To propsCount - 1
        Dim prop = propertiesToUpdate(i)
        Dim tableAliase = "cte_" & i
        ' Aliasing to the property name lets GenerateAndExecuteAmlToFloatItems read each value
        ' back with rs(propName).
        sqlColumns(i + 1) = tableAliase & ".new_id AS " & prop
        fromClauseSb.Append(" LEFT JOIN cte AS ")
        fromClauseSb.Append(tableAliase)
        fromClauseSb.Append(" ON ")
        fromClauseSb.Append(typeNameToUpdate)
        fromClauseSb.Append(".")
        fromClauseSb.Append(prop)
        fromClauseSb.Append(" = ")
        fromClauseSb.Append(tableAliase)
        fromClauseSb.Append(".old_id")
      Next

      Dim extraCols As String = Nothing
      Dim queryWCol As String

      queryWCol = ItemTypeToFloat.GetSqlClauseToFloatViaSQL(CCO, extraCols, pars, FloatMode.AML)
      If queryWCol Is Nothing Then
        Return
      End If

      sql.Append(String.Join(",", sqlColumns))
      sql.Append(fromClauseSb.ToString())

      If Not String.IsNullOrEmpty(extraCols) Then
        sql.Append(" ")
        sql.Append(extraCols)
      End If

      sql.Append(" WHERE ")
      sql.Append(floatTypeCriteria.SqlClause)
      If 0 < queryWCol.Length Then
        sql.Append(" AND ")
        sql.Append(queryWCol)
      End If

      'to fix bug#9372 replace even those relationships that has 'hard_float' state
      If ItemTypeToFloat.Is_relationship AndAlso propertiesToUpdate.Length = 1 AndAlso String.Equals(propertiesToUpdate(0), "related_id", StringComparison.Ordinal) Then
        sql.Append(" AND ([BEHAVIOR] = @behavior1 OR [BEHAVIOR]=@behavior2)")
        pars.Add("@behavior1", InnovatorDataType.string_, "float")
        pars.Add("@behavior2", InnovatorDataType.string_, "hard_float")
      End If

      Dim rs = InnDatabase.ExecuteSelectCommand(sql.ToString(), pars)
      GenerateAndExecuteAmlToFloatItems(ItemTypeToFloat, rs, propertiesToUpdate)
    End Sub

    ''' <summary>
    ''' Versions each selected referencing row through ApplyVersionItem_New, with permissions
    ''' ignored. The request carries the row id and the non-empty new reference values, so floating
    ''' can recurse into types that reference this one. The first faulting response throws, and rows
    ''' already processed stay versioned.
    ''' </summary>
    Private Sub GenerateAndExecuteAmlToFloatItems(ByVal ItemTypeToFloat As ItemTypeInfo, ByVal rs As InnovatorDataSet, ByVal propertiesToUpdate As String())
      If rs Is Nothing OrElse rs.Eof Then
        Return
      End If

      Dim options As New VersionItemOptions
      options.IgnorePermissions = True

      While Not rs.Eof
        Dim requestItem As XmlDocument = CCO.XML.CreateXMLDocument("<Item />")
        Dim responseDom As New XmlDocument

        Dim item As XmlElement = requestItem.DocumentElement
        item.SetAttribute("type", ItemTypeToFloat.Name)
        item.SetAttribute("id", CStr(rs("id")))

        For i = 0 To propertiesToUpdate.Length - 1
          Dim propName As String = propertiesToUpdate(i)
          Dim value As String = CStr(rs(propName))
          ' Empty values are left off the request instead of being sent as empty properties.
          If Not String.IsNullOrEmpty(value) Then
            CCO.XML.SetItemProperty(item, propName, CStr(rs(propName)))
          End If
        Next

        ApplyVersionItem_New(requestItem, options, responseDom)

        If XML.HasAnyFault(responseDom) Then
          Throw New InnovatorServerException(responseDom)
        End If

        rs.MoveNext()
      End While
    End Sub

    ''' <summary>
    ''' Selects rows of ItemType where any listed property equals an id from idlist, with related_id
    ''' tested as well on relationship types, and returns their ids. When rows are found, it
    ''' replaces idlist with the distinct row ids, source_id and related_id values, and non-empty
    ''' property values. It then clears the cache for all of those ids.
    ''' </summary>
    Private Function ClearCacheByPropertyValues(ByVal ItemType As ItemTypeInfo, ByVal properties As String(), ByRef idlist As String()) As String()
      Dim itemTypeName As String = InnDatabase.GetTableName(ItemType)
      Dim itemTypeCriteria As New ItemCriteria(CCO, idlist)

      Dim sql As New StringBuilder(1024)
      sql.AppendLine(" SELECT ")
      sql.Append(itemTypeName)
      sql.Append(".[ID]")
      If ItemType.Is_relationship Then
        sql.Append(", source_id, related_id")
      End If
      ' Callers pass lists from GetItemTypesWithPropsToUpdate, which hold at least one name each.
      Dim cntRef = properties.Count()
      If cntRef > 0 Then
        sql.Append(", ")
        sql.Append(String.Join(",", properties))
      End If
      sql.AppendLine(" FROM ")
      sql.Append(itemTypeName)

      Dim paramName As String = ""
      ' A single id is compared with its parameter directly. For an idlist, the criteria's clause
      ' is used as a row source aliased tvr, and each condition compares with tvr.id.
      Select Case itemTypeCriteria.CriteriaType
        Case ItemCriteriaType.id
          sql.AppendLine(" WHERE ")
          paramName = itemTypeCriteria.ParamName

        Case ItemCriteriaType.idlist
          sql.AppendLine(" INNER JOIN ")
          sql.AppendLine(itemTypeCriteria.SqlClause)
          sql.AppendLine(" AS tvr ")
          sql.Append(" ON ")
          paramName = "tvr.id"
      End Select

      ' The conditions are OR'ed, so a row qualifies if any one property holds a listed id. With
      ' properties a and b and a single id, the result is a = @p OR b = @p.
      For i = 0 To cntRef - 1
        sql.Append(properties(i))
        sql.Append(" = ")
        sql.AppendLine(paramName)
        If i + 1 < cntRef Then
          sql.Append(" OR ")
        End If
      Next
      ' On relationship types related_id is always tested, even when it is not in properties.
      If ItemType.Is_relationship Then
        If cntRef > 0 Then
          sql.Append(" OR ")
        End If
        sql.Append(" related_id = ")
        sql.AppendLine(paramName)
      End If

      Dim pars = New InnovatorDBCommandParameterCollection(itemTypeCriteria)

      Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelectCommand(sql.ToString(), pars)

      ' With no rows, idlist is left unchanged and nothing is cleared from the cache.
      If rs.Eof Then
        Return New String() {}
      End If

      ' The HashSet drops repeats, so an id found as both a row id and a property value is cleared
      ' once.
      Dim idsHash As New HashSet(Of String)
      Dim result(rs.RowsNumber - 1) As String
      For i = 0 To rs.RowsNumber - 1
        Dim id As String = CStr(rs("id"))
        result(i) = id
        idsHash.Add(id)
        If ItemType.Is_relationship Then
          Dim related_id As String = CType(rs("related_id"), String)
          Dim source_id As String = CType(rs("source_id"), String)
          If Not String.IsNullOrEmpty(related_id) Then
            idsHash.Add(related_id)
          End If
          If Not String.IsNullOrEmpty(source_id) Then
            idsHash.Add(source_id)
          End If
        End If
        For pi = 0 To cntRef - 1
          Dim cachedPropValue As String = CType(rs(properties(pi)), String)
          If Not String.IsNullOrEmpty(cachedPropValue) Then
            idsHash.Add(cachedPropValue)
          End If
        Next
        rs.MoveNext()
      Next
      ' ReDim without Preserve makes a new array, which the caller's variable now refers to
      ' because idlist is ByRef.
      ReDim idlist(idsHash.Count - 1)      'cut array to exact size
      idsHash.CopyTo(idlist)
      'Clear cache
      CCO.Cache.ClearCacheByID("", idlist)

      Return result
    End Function

    ''' <summary>
    ''' Groups the where-used rows by the id of the item type owning each property. Rows (T1,
    ''' ref_a), (T1, ref_b), (T2, related_id) give {T1: [ref_a, ref_b], T2: [related_id]}.
    ''' </summary>
    Private Function GetItemTypesWithPropsToUpdate(ByVal ItemType As ItemTypeInfo) As Dictionary(Of String, List(Of String))
      Dim result As New Dictionary(Of String, List(Of String))
      Dim entry As List(Of String) = Nothing
      Dim rs = GetWhereUsed(ItemType)
      Dim typeId As String
      While Not rs.Eof
        typeId = CStr(rs("id"))
        If Not result.TryGetValue(typeId, entry) Then
          entry = New List(Of String)(10)
          result(typeId) = entry
        End If
        entry.Add(CType(rs("name"), String))
        rs.MoveNext()
      End While
      Return result
    End Function

    ''' <summary>
    ''' Lists item-typed properties whose data_source is one of this type's possible ids, on
    ''' table-backed item types only. A property qualifies if its own item_behavior is float or
    ''' hard_float, or if its owner is a relationship whose relationship type has one of those
    ''' behaviors. source_id, config_id and id are excluded.
    ''' </summary>
    Private Function GetWhereUsed(ByVal ItemType As ItemTypeInfo) As InnovatorDataSet
      Dim typeCriteria As New ItemCriteria(CCO, "prp.[DATA_SOURCE]", ItemType.PossibleIDsInPropertyDataSource)

      ' sqlNull treats a missing implementation_type as 'table'. Ordering by IS_RELATIONSHIP
      ' returns ordinary item types before relationship types.
      Dim sql As String = vbNewLine & _
             "SELECT prp.[NAME], " & vbNewLine & _
             "       it.[ID], " & vbNewLine & _
             "       rt.NAME " & vbNewLine & _
             "FROM   " & InnDatabase.GetTableName("Property") & " AS prp " & vbNewLine & _
             "       INNER JOIN " & InnDatabase.GetTableName("ItemType") & " AS it " & vbNewLine & _
             "         ON prp.[source_id] = it.[id] " & vbNewLine & _
             "       LEFT JOIN " & InnDatabase.GetTableName("RelationshipType") & " rt " & vbNewLine & _
             "         ON rt.RELATIONSHIP_ID = it.ID " & vbNewLine & _
             "WHERE  prp.[DATA_TYPE] = @data_type " & vbNewLine & _
             "       AND 1 = CASE " & vbNewLine & _
             "                 WHEN it.IS_RELATIONSHIP = 1 " & vbNewLine & _
             "                      AND ( rt.BEHAVIOR = @item_behavior1 " & vbNewLine & _
             "                             OR rt.BEHAVIOR = @item_behavior2 ) THEN 1 " & vbNewLine & _
             "                 WHEN ( prp.[ITEM_BEHAVIOR] = @item_behavior1 " & vbNewLine & _
             "                         OR prp.[ITEM_BEHAVIOR] = @item_behavior2 ) THEN 1 " & vbNewLine & _
             "                 ELSE 0 " & vbNewLine & _
          "               END " & vbNewLine & _
          "       AND prp.[NAME] <> @name1 " & vbNewLine & _
          "       AND prp.[NAME] <> @name2 " & vbNewLine & _
          "       AND prp.[NAME] <> @name3 " & vbNewLine & _
          "       AND " & InnDatabase.sqlNull & "(it.implementation_type, 'table') = 'table' " & vbNewLine & _
          "       AND " & typeCriteria.SqlClause & vbNewLine & _
             "ORDER  BY it.[IS_RELATIONSHIP] "

      Dim pars As New InnovatorDBCommandParameterCollection(typeCriteria)
      pars.Add("@data_type", InnovatorDataType.string_, "item")
      pars.Add("@item_behavior1", InnovatorDataType.string_, "float")
      pars.Add("@item_behavior2", InnovatorDataType.string_, "hard_float")
      pars.Add("@name1", InnovatorDataType.string_, "source_id")
      pars.Add("@name2", InnovatorDataType.string_, "config_id")
      pars.Add("@name3", InnovatorDataType.string_, "id")

      Return InnDatabase.ExecuteSelectCommand(sql, pars)
    End Function

    ''' <summary>
    ''' Copies every relationship whose SOURCE_ID is one of the old items onto the matching new
    ''' item, without copying the config id or the related item. It returns a map from old
    ''' relationship ids to copy ids, or Nothing when there are no relationship types or no rows.
    ''' </summary>
    Private Function CloneRelatedRelationships(ByVal ItemType As ItemTypeInfo, ByVal versionItems As ListDictionary(), ByVal oldIdsNewIds As Dictionary(Of String, String)) As Dictionary(Of String, String)
      'get relationships to clone
      Dim cache = CCO.Cache
      Dim relshipsToCopy = cache.GetRelTypesListFromCache(ItemType.Id, True)
      If relshipsToCopy.Count = 0 Then
        Return Nothing
      End If

      Dim versionItemsIds(versionItems.Length - 1) As String
      For i = 0 To versionItems.Length - 1
        Dim item = versionItems(i)
        versionItemsIds(i) = CStr(item("id"))
      Next
      Dim typeCriteria = New ItemCriteria(CCO, "[SOURCE_ID]", versionItemsIds)

      'Get the relationships of a specified items
      Dim queries(relshipsToCopy.Count - 1) As String
      For i As Integer = 0 To relshipsToCopy.Count - 1
        Dim relshipType = relshipsToCopy(i)
        ' The literal i column lets one UNION ALL result carry rows from several tables. It is
        ' read back by position as rs(2) to find the relationship type.
        queries(i) = vbNewLine & "SELECT [ID], " & vbNewLine &
                     "       [SOURCE_ID], " & vbNewLine &
                     "       " & i & vbNewLine &
                     "FROM   " & InnDatabase.GetTableName(relshipType) & vbNewLine &
                     "WHERE  " & typeCriteria.SqlClause
      Next
      Dim pars As New InnovatorDBCommandParameterCollection(typeCriteria)
      Dim rs As InnovatorDataSet = InnDatabase.ExecuteSelectCommand(String.Join(" UNION ALL ", queries), pars)
      If rs.Eof Then
        Return Nothing
      End If

      Dim newIdsToUpdateDict As New Dictionary(Of RelationshipTypeInfo, Dictionary(Of String, String))(rs.RowsNumber)
      'Create copy of relationships
      Dim newRelationshipsIds As New Dictionary(Of String, String)(rs.RowsNumber)
      Do While Not rs.Eof
        'Copy the relationship: I use CopyItem2 'cos it return the id of the newly created relationship without extra request to the server
        Dim oldId = CStr(rs("id"))
        Dim type_index = CInt(rs(2))
        Dim oldSourceId = CStr(rs("source_id"))
        ' Every source_id found here belongs to versionItemsIds, which are the keys of
        ' oldIdsNewIds, so the lookup finds a new source.
        Dim newSourceId As String = oldIdsNewIds.Item(oldSourceId)
        Dim copyResultDom As New XmlDocument, options As New CopyItemOptions

        options.CopyConfigId = False
        options.PredefinedSourceId = newSourceId
        options.CopyRelatedItem = False
        options.RootItemOriginalId = oldSourceId
        options.RootItemCopiedAs = New CopiedItemInfo(newSourceId, ItemType)

        Dim relType = relshipsToCopy(type_index)
        Dim xmlWithRelship = New System.Text.StringBuilder()
        xmlWithRelship.AppendFormat(CultureInfo.InvariantCulture,
                                                "<Item type='{0}' id='{1}' do_lock='0' parent_type_name='{2}'><source_id>{3}</source_id>",
                                                relType.Name, oldId, ItemType.Name, oldSourceId)
        ' source_type is sent only when the relationship type has no fixed Source_id of its own.
        If String.IsNullOrEmpty(relType.Source_id) Then
          xmlWithRelship.AppendFormat(CultureInfo.InvariantCulture,
                                  "<source_type>{0}</source_type>", ItemType.Id)
        End If
        xmlWithRelship.Append("</Item>")
        Dim relationshipDom = copyResultDom
        relationshipDom.LoadXml(xmlWithRelship.ToString())

        Dim copyRelshipResponseDom As New XmlDocument
        CCO.ExportImport.CopyItem2(relationshipDom, options, copyRelshipResponseDom, False)
        If XML.HasAnyFault(copyRelshipResponseDom) Then
          Throw New InnovatorServerException(copyRelshipResponseDom)
        End If

        ' The copy's id is read from the first Item in the response.
        Dim newId = CType(copyRelshipResponseDom.SelectSingleNode("//Item"), XmlElement).GetAttribute("id")
        Dim typeNewIdsOldIds As Dictionary(Of String, String) = Nothing
        If Not newIdsToUpdateDict.TryGetValue(relType, typeNewIdsOldIds) Then
          typeNewIdsOldIds = New Dictionary(Of String, String)
          newIdsToUpdateDict.Add(relType, typeNewIdsOldIds)
        End If
        typeNewIdsOldIds.Add(oldId, newId)
        newRelationshipsIds.Add(oldId, newId)

        rs.MoveNext()
      Loop

      ' Behavior updates run once per relationship type, after all copies exist.
      For Each entry In newIdsToUpdateDict
        UpdateRelshipsBehaviorAfterCopy(entry.Key, entry.Value)
      Next

      Return newRelationshipsIds
    End Function

    ''' <summary>
    ''' First pins the original relationships by setting their BEHAVIOR to hard_fixed and clears
    ''' their cache. Then it gives the copies the relationship type's Behavior. When the related
    ''' type is versionable, it also moves each copy's related_id to the current generation of the
    ''' related config.
    ''' </summary>
    Private Sub UpdateRelshipsBehaviorAfterCopy(ByVal relTypeInfo As RelationshipTypeInfo, ByVal oldRelshipIdNewRelshipId As Dictionary(Of String, String))
      Dim behavior As String
      Dim relTypeTable As String = InnDatabase.GetTableName(relTypeInfo)
      ' The keys are the original relationship ids; the copy ids are the values.
      Dim idsOfCopiedRelships(oldRelshipIdNewRelshipId.Keys.Count - 1) As String

      oldRelshipIdNewRelshipId.Keys.CopyTo(idsOfCopiedRelships, 0)

      'Set behavior
      Dim criteria1 = New ItemCriteria(CCO, "[ID]", idsOfCopiedRelships)
      Dim pars As New InnovatorDBCommandParameterCollection(criteria1)
      pars.Add("@behavior", InnovatorDataType.string_, "hard_fixed")
      behavior = "" & vbNewLine &
                 "UPDATE " & relTypeTable & vbNewLine &
                 "SET    [BEHAVIOR] = @behavior " & vbNewLine &
                 "WHERE  " & criteria1.SqlClause

      InnDatabase.ExecuteSQL(behavior, pars)
      CCO.Cache.ClearCacheByID("", idsOfCopiedRelships)

      'Update the related_id
      criteria1 = New ItemCriteria(CCO, relTypeTable & ".[ID]", oldRelshipIdNewRelshipId.Values.ToArray)
      ' The collection is reused: the old criteria and the first @behavior are dropped, and the
      ' same name is added again with the type's behavior.
      pars.Clear()
      pars.Add(criteria1)
      pars.Add("@behavior", InnovatorDataType.list_, relTypeInfo.Behavior)
      pars.Add("@is_current", InnovatorDataType.boolean_, "1")
      Dim sql As New StringBuilder(512)
      ' {0} and {1} are filled by String.Format below with the relationship table and the related
      ' instance table. The criteria clause is appended before formatting, so it must contain no
      ' braces.
      sql.AppendLine("UPDATE {0}  ")
      sql.AppendLine("SET    [BEHAVIOR] = @behavior  ")

      ' LEFT OUTER JOINs leave related_id NULL on a copy whose related config has no current row.
      If Not String.IsNullOrEmpty(relTypeInfo.Related_id) AndAlso CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relTypeInfo.Related_id).Is_versionable Then
        sql.AppendLine("       ,related_id = r2$.id  ")
        sql.AppendLine("FROM   {0}  ")
        sql.AppendLine("       LEFT OUTER JOIN {1} r$  ")
        sql.AppendLine("         ON {0}.related_id = r$.id  ")
        sql.AppendLine("       LEFT OUTER JOIN {1} r2$  ")
        sql.AppendLine("         ON r$.config_id = r2$.config_id  ")
        sql.AppendLine("            AND r2$.is_current = @is_current  ")
      End If

      sql.Append(" WHERE ")
      sql.Append(criteria1.SqlClause)
      behavior = String.Format(CultureInfo.InvariantCulture, sql.ToString(), relTypeTable, InnDatabase.GetTableName(relTypeInfo.Related_instance_data))

      InnDatabase.ExecuteSQL(behavior, pars)
    End Sub

    ''' <summary>
    ''' Appends one SQL value expression per File property, filling placeholders {4} onward of the
    ''' insert template. If the request does not give the property and the old row has a file, the
    ''' file is copied with copyAsIs and the copy's id goes in as a quoted literal; without an old
    ''' file, the column name copies the old value. If the request gives the property, an explicit
    ''' null or an empty id becomes NULL; any other id is bound as a new parameter and written back
    ''' onto the request item.
    ''' </summary>
    Private Sub UpdateParamsForFileProperties(ByVal versionItem As ListDictionary,
                                              ByVal itemType As ItemTypeInfo,
                                              ByVal params As List(Of String),
                                              ByVal item As XmlElement,
                                              ByVal pars As InnovatorDBCommandParameterCollection)
      Dim requestDom = New XmlDocument
      Dim responseDom = New XmlDocument
      Dim fileProps = GetPropertiesOfTypeFile(itemType)
      Dim filePropName As String
      Dim relId As String

      For Each filePropName In fileProps
        relId = CCO.XML.GetRelId(item, filePropName)
        If relId Is Nothing Then
          Dim oldFileId = CType(versionItem(filePropName), String)
          If Not String.IsNullOrEmpty(oldFileId) Then
            ' requestDom is reused for every property, and LoadXml replaces its content each time.
            requestDom.LoadXml("<Item type='File' action='copyAsIs' id='" & oldFileId & "' />")
            ApplyItem(requestDom, responseDom)
            If XML.HasAnyFault(responseDom) Then
              Throw New InnovatorServerException(responseDom)
            End If
            ' Reads the id attribute of Result/Item inside the SOAP Envelope and Body. The
            ' envelope elements are accepted with the SOAP namespace or with none.
            relId = responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/@id").InnerText
            params.Add("'" & relId & "'")
          Else
            ' The bare column name makes the SELECT copy the source row's own value.
            params.Add(filePropName)
          End If
        Else
          If CCO.XML.IsItemPropertyNull(item, filePropName) OrElse relId.Length = 0 Then
            params.Add("NULL")
          Else
            Dim relIdPName As String = InnovatorDatabase.GetUniqueParamName(InnDatabase.GetTableName(itemType), filePropName, pars)
            pars.Add(relIdPName, InnovatorDataType.item_, relId)
            params.Add(relIdPName)
            CCO.XML.SetItemProperty(item, filePropName, relId)
          End If
        End If
      Next
    End Sub

    ''' <summary>
    ''' Returns non-system item-typed properties whose data_source is the File item type's id, in
    ''' GetProperties order. That order sets both the extra columns read in GetItemsToVersion and
    ''' the value order for the template's {4}+ placeholders.
    ''' </summary>
    Private Function GetPropertiesOfTypeFile(ByVal ItemType As ItemTypeInfo) As List(Of String)
      Dim fileType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "File")
      Dim properties = ItemType.GetProperties(CCO)
      Dim propsCount = properties.Count
      Dim fileRelatedProps = New Generic.List(Of String)(propsCount)

      For i = 0 To propsCount - 1
        Dim prop = properties(i)
        If Not prop.Is_System AndAlso
           prop.Data_type = InnovatorDataType.item_ AndAlso
           prop.Data_source = fileType.Id Then
          fileRelatedProps.Add(prop.Name)
        End If
      Next

      Return fileRelatedProps
    End Function

    ''' <summary>
    ''' Inserts one new row per old row and returns a map from old ids to new ids, then marks the
    ''' top generation of each config current. Statements are batched and flushed whenever the
    ''' parameter count passes 1500.
    ''' </summary>
    Private Function InsertNewInstances(ByVal ItemType As ItemTypeInfo, ByVal versionItemsProperties As ListDictionary(), ByVal item As XmlElement) As Dictionary(Of String, String)
      Dim itemTypeName As String = InnDatabase.GetTableName(ItemType)
      Dim insertSql = GetInsertSql(ItemType)
      Dim insertSqls As StringBuilder = New StringBuilder
      Dim oldIdNewId As Dictionary(Of String, String) = New Dictionary(Of String, String)(versionItemsProperties.Length)
      Dim insertParams As InnovatorDBCommandParameterCollection = New InnovatorDBCommandParameterCollection
      Dim generationFinder As New Dictionary(Of String, Integer)(versionItemsProperties.Length)

      For i As Integer = 0 To versionItemsProperties.Length - 1

        Dim item_ps As ListDictionary = versionItemsProperties(i)
        Dim oldId As String = CStr(item_ps("id"))

        Dim newId As String = CCO.Utilities.NewID()
        ' The indexer overwrites rather than throws if an old id repeats.
        oldIdNewId(oldId) = newId

        'Get ORIGINAL values for config_id, major_rev, state
        Dim config_id As String = CStr(item_ps("config_id"))
        Dim major_rev As String = CStr(item_ps("major_rev"))
        Dim state As String = CStr(item_ps("current_state"))

        Dim idPName As String = InnovatorDatabase.GetUniqueParamName(itemTypeName, "id", insertParams)
        Dim newIdPName As String = InnovatorDatabase.GetUniqueParamName(itemTypeName, "new_id", insertParams)
        Dim p_major_rev As String = InnovatorDatabase.GetUniqueParamName(itemTypeName, "major_rev", insertParams)
        Dim p_generation As String = InnovatorDatabase.GetUniqueParamName(itemTypeName, "generation", insertParams)

        Dim cp_generation As Integer = 0
        ' Generations count up per config inside the request. If rows X (generation 2) and Y
        ' (generation 3) share a config whose max is 3, X gets 4 and Y gets 5.
        If Not generationFinder.TryGetValue(config_id, cp_generation) Then
          cp_generation = CInt(item_ps("max_generation"))
        End If
        cp_generation = cp_generation + 1
        generationFinder(config_id) = cp_generation

        'default the new major_rev to the original major_rev
        If Not String.IsNullOrEmpty(state) AndAlso Not String.IsNullOrEmpty(ItemType.Revisions) Then
          Dim lif = CCO.Cache.GetLCSFromCache_New(state)
          ' Only rows in a released state get the next revision; others keep their major_rev.
          If lif IsNot Nothing AndAlso lif.Set_is_released Then
            Dim new_major_rev As String
            Dim requestDom As New XmlDocument
            ' GetNextRevision reports faults through requestDom, which is checked right after.
            new_major_rev = CCO.Utilities.GetNextRevision(ItemType, major_rev, requestDom)
            If XML.HasAnyFault(requestDom) Then
              Throw New InnovatorServerException(requestDom)
            End If
            'set the current item's rev to the next available rev.
            major_rev = new_major_rev
          End If
        End If

        insertParams.Add(idPName, InnovatorDataType.item_, oldId)
        insertParams.Add(newIdPName, InnovatorDataType.item_, newId)
        insertParams.Add(p_generation, InnovatorDataType.integer_, cp_generation)
        insertParams.Add(p_major_rev, InnovatorDataType.string_, major_rev)

        ' The order new id, generation, major_rev, old id fills {0} to {3} of the template; File
        ' values follow from UpdateParamsForFileProperties.
        Dim params As New List(Of String)
        params.Add(newIdPName)
        params.Add(p_generation)
        params.Add(p_major_rev)
        params.Add(idPName)

        UpdateParamsForFileProperties(item_ps, ItemType, params, item, insertParams)
        ' Placeholders become parameter names, literals or column names, so each statement refers
        ' to its own row's parameters.
        insertSqls.AppendFormat(CultureInfo.InvariantCulture, insertSql, params.ToArray())

        ' The count covers the whole batch. ExecuteInsertSql adds two more parameters to each
        ' flushed batch.
        If insertParams.Count > 1500 Then
          ExecuteInsertSql(insertSqls, insertParams)
          insertSqls = New StringBuilder
          insertParams.Clear()
        End If

      Next
      ' Flushes the rest; an empty builder returns without executing.
      ExecuteInsertSql(insertSqls, insertParams)

      ' The CTE takes the max generation of every config in the table. Each row at its config's
      ' top generation gets IS_CURRENT = 1 and a NULL uniqueness helper, which is what makes the
      ' new rows current.
      Dim sql As String = vbNewLine & "WITH cte(config_id, max_generation) " & vbNewLine & "     AS (SELECT config_id, " & vbNewLine & "                MAX(generation) " & vbNewLine & "         FROM   " & itemTypeName & vbNewLine & "         GROUP  BY CONFIG_ID) " & vbNewLine & "UPDATE " & itemTypeName & vbNewLine & "SET    IS_CURRENT = 1, [ARAS:UNIQUENESS_HELPER] = NULL " & vbNewLine & "FROM   " & itemTypeName & " AS t1 " & vbNewLine & "       JOIN cte " & vbNewLine & "         ON t1.CONFIG_ID = cte.config_id " & vbNewLine & "            AND t1.GENERATION = cte.max_generation "
      InnDatabase.ExecuteSQL(sql)

      Return oldIdNewId
    End Function

    Private Sub ExecuteInsertSql(ByVal insertSqlsSb As StringBuilder, ByVal pars As InnovatorDBCommandParameterCollection)
      If insertSqlsSb.Length = 0 Then
        Return
      End If

      pars.Add("@db_null", InnovatorDataType.date_, DBNull.Value)
      pars.Add("@userID", InnovatorDataType.item_, CCO.Variables.GetUserID())

      Try
        InnDatabase.BeginExecuteAsSecuredUser()
        InnDatabase.ExecuteSQL(insertSqlsSb.ToString(), pars)
      Finally
        InnDatabase.StopExecuteAsSecuredUser()
      End Try
    End Sub

    ''' <summary>
    ''' Applies only to idlist criteria: puts the rows into the order of the ids in the
    ''' comma-separated parameter value. A listed id that matched no row is left out of the
    ''' result.
    ''' </summary>
    Private Shared Sub OrderVersionItemsProperties(ByRef container As ListDictionary(), ByVal itemCriteria As ItemCriteria)
      ' Other criteria types keep the database order.
      If ItemCriteriaType.idlist <> itemCriteria.CriteriaType Then
        Return
      End If
      Dim targetItemIds = itemCriteria.ParamValue()
      Dim orderedContainer As New List(Of ListDictionary)(container.Length)

      ' Ids are compared exactly, with no trimming. Each listed id takes the first row with that
      ' id.
      Dim items = targetItemIds.Split(","c)
      For i = 0 To items.Length - 1
        Dim searchId As String = items(i)
        For j = 0 To container.Length - 1
          Dim item As ListDictionary = container(j)
          Dim currentId As String = CStr(item("id"))
          If String.Equals(searchId, currentId, StringComparison.Ordinal) Then
            orderedContainer.Add(item)
            Exit For
          End If
        Next
      Next

      ' container is ByRef, so the caller's array is replaced by the ordered one.
      container = orderedContainer.ToArray()
    End Sub

    ''' <summary>
    ''' Versions with default options, so can_update permission is checked.
    ''' </summary>
    Friend Sub ApplyVersionItem_New(ByVal itemDom As XmlDocument,
                                    ByVal responseDom As XmlDocument)
      ApplyVersionItem_New(itemDom, New VersionItemOptions, responseDom)
    End Sub

    ''' <summary>
    ''' Runs the full versioning sequence for the request's root item. If an onBeforeVersion handler
    ''' returns false, the method returns at once. By then IS_CURRENT has been cleared and locks
    ''' released, but no rows have been inserted.
    ''' </summary>
    Private Sub ApplyVersionItem_New(ByVal itemDom As XmlDocument,
                                    ByVal options As VersionItemOptions,
                                    ByVal responseDom As XmlDocument)

      Dim root As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
      Dim ItemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(root)

      ' The criteria comes from the root element and can be a single id or an idlist; later steps
      ' branch on CriteriaType.
      Dim itemCriteria As New ItemCriteria(CCO, "[ID]", root)
      Dim versionItemsProperties As ListDictionary() = GetItemsToVersion(ItemType, itemCriteria, root)
      Dim allGenerationsIds As String() = GetAllGenerationsOfVersinedItems(ItemType, itemCriteria)

      If Not options.IgnorePermissions Then
        CheckPermissions(ItemType, versionItemsProperties)
      End If
      ' This runs before InsertNewInstances, so the final current-flag update sees old and new
      ' rows together.
      ResetIsCurrentFlag(ItemType, allGenerationsIds)

      ' Unlock is on when version_do_unlock is missing, empty or "1"; any other value, such as
      ' "0", turns it off.
      Dim doVersionUnlock = Not ((Not String.IsNullOrEmpty(root.GetAttribute("version_do_unlock")) AndAlso Not String.Equals(root.GetAttribute("version_do_unlock"), "1", StringComparison.Ordinal)))

      'now unlock any of those items next and remove the item attribute lockedstatus
      UnlockItems(ItemType, versionItemsProperties, doVersionUnlock)

      'Handle onBeforeVersion event
      If CCO.Cache.GetEventFromCache(ItemType.Id, "onBeforeVersion").Count > 0 Then
        For i = 0 To versionItemsProperties.Length - 1
          ' For non-id criteria, each handler call sees the root's id set to one row; the
          ' attribute is removed again after the inserts.
          If itemCriteria.CriteriaType <> ItemCriteriaType.id Then
            root.SetAttribute("id", CType(versionItemsProperties(i).Item("id"), String))
          End If
          If Not CCO.ApplyItem.ExecuteServerEvent(itemDom, responseDom, ItemType.Id, "onBeforeVersion") Then
            Return
          End If
        Next
      End If

      Dim oldIdNewId = InsertNewInstances(ItemType, versionItemsProperties, root)
      If itemCriteria.CriteriaType <> ItemCriteriaType.id Then
        root.RemoveAttribute("id")
      End If

      Dim newIdsByState = GroupNewIdsByState(versionItemsProperties, oldIdNewId)

      'clear the major rev so that a new rev wil be created if updated
      If HandleLifeCycleChanges(ItemType, versionItemsProperties, oldIdNewId, newIdsByState) Then
        CCO.XML.RemoveItemProperty(root, "major_rev")
      End If

      ' Floating runs after the inserts, so the CTE's IS_CURRENT join finds the new generations.
      FloatPropertiesAndRelationships(ItemType, versionItemsProperties, allGenerationsIds)

      'Copy Relationships
      Dim relshipsOldIdNewId = CloneRelatedRelationships(ItemType, versionItemsProperties, oldIdNewId)

      'Handle onAfterVersion event
      If CCO.Cache.GetEventFromCache(ItemType.Id, "onAfterVersion").Count > 0 Then
        ' Items are loaded by the old ids, so the onAfterVersion document is the old generation,
        ' while the event args carry the new id.
        Dim createdVersionsDom = CCO.GetItem.GetItemsByPropertyValues(ItemType,
                                                                     oldIdNewId.Keys.ToArray(), Nothing, Nothing, Nothing, Nothing)
        If XML.HasAnyFault(createdVersionsDom) Then
          Throw New InnovatorServerException(createdVersionsDom)
        End If

        Dim xpath = "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='" & ItemType.Name & "']"
        Dim createdVersionsSet = createdVersionsDom.SelectNodes(xpath)
        Dim idToCreatedXmlNode = New Dictionary(Of String, XmlNode)(createdVersionsSet.Count)
        For i As Integer = 0 To createdVersionsSet.Count - 1
          Dim versionNode = createdVersionsSet(i)
          idToCreatedXmlNode(XML.GetAttribute(versionNode, "id")) = versionNode
        Next

        Dim versionItemXmlDoc As XmlDocument, afterVersionEventArgs As AfterVersionEventArgs
        For Each oldIdNewIdEntry In oldIdNewId
          versionItemXmlDoc = CreateXMLDocument()
          ' The indexer throws if an old id was not returned by the query above.
          versionItemXmlDoc.LoadXml(idToCreatedXmlNode(oldIdNewIdEntry.Key).OuterXml)
          afterVersionEventArgs = New AfterVersionEventArgs(oldIdNewIdEntry.Value)
          If Not CCO.ApplyItem.ExecuteServerEvent(versionItemXmlDoc, responseDom, ItemType.Id, "onAfterVersion", EventSpecificData.AfterVersion, afterVersionEventArgs) Then
            Throw New InnovatorServerException(responseDom)
          End If
        Next
      End If ' completed Handle onAfterVersion event

      'Store any instance information we might need for passing to the Voodoo
      root.SetAttribute("oldId", itemCriteria.ParamValue())

      If relshipsOldIdNewId IsNot Nothing Then
        For Each oldId As String In relshipsOldIdNewId.Keys
          ' Relationship items in the request that were copied are renamed to their copy ids.
          Dim relationship = CType(root.SelectSingleNode("Relationships/Item[@id='" & oldId & "']"), XmlElement)
          If relationship IsNot Nothing Then
            relationship.SetAttribute("id", relshipsOldIdNewId(oldId))
          End If
        Next
      End If

      'Update aml container
      ItemType.UpdateItemAfterVersion(root, options, responseDom, itemCriteria, oldIdNewId, newIdsByState, CCO)

      ' A fault from UpdateItemAfterVersion ends the method before the File step.
      If XML.HasAnyFault(responseDom) Then
        Return
      End If

      'find whether it's File type
      If String.Equals(ItemType.Name, "File", StringComparison.Ordinal) Then
        Dim fileFloatingDom = New XmlDocument
        CCO.ExportImport.FixFileLocated(root, fileFloatingDom)
        If XML.HasAnyFault(fileFloatingDom) Then
          responseDom.LoadXml(fileFloatingDom.OuterXml)
          Return
        End If
      End If
    End Sub

    ''' <summary>
    ''' Sets IS_CURRENT = 0 and the uniqueness helper to each row's own id for every listed
    ''' generation, then clears their cache entries. InsertNewInstances later restores the flag on
    ''' top generations.
    ''' </summary>
    Private Sub ResetIsCurrentFlag(ByVal ItemType As ItemTypeInfo, ByVal idlist As String())
      Dim criteria As New ItemCriteria(CCO, "[ID]", idlist)
      Dim sql As String = "UPDATE " & InnDatabase.GetTableName(ItemType) & vbNewLine &
                          "SET    [IS_CURRENT] = @is_current, [ARAS:UNIQUENESS_HELPER] = [ID] " & vbNewLine &
                          "WHERE  " & criteria.SqlClause
      Dim pars As New InnovatorDBCommandParameterCollection(criteria)
      pars.Add("@is_current", InnovatorDataType.boolean_, 0)
      InnDatabase.ExecuteSQL(sql, pars)
      CCO.Cache.ClearCachedItem(ItemType.Name, idlist)
    End Sub
  End Class
End Namespace
