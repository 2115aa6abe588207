Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Aras.I18NUtils
Imports Aras.Server.Security

Namespace Aras.Server.Core
  ''' <summary>
  ''' Answers get requests by turning an XML criteria Item into parameterized SQL, running it and
  ''' writing SOAP-shaped result XML. The public entry points build or adjust a criteria element and
  ''' funnel into GetItem_Implementation. That method calls GetCondition for the property criteria,
  ''' GetSelectSql for the statement and GetItem_Implementation_CreateXmlDom for the rows, then
  ''' recurses for item-valued properties and relationships. Nested calls share the
  ''' curLevel/maxLevel pair, which bounds how deep the recursion goes.
  ''' </summary>
  Public Class GetItem
    Inherits CCProxy

    ''' <summary>
    ''' Matches "id" as a whole token in an ORDER BY list: at the start, at the end, alone, or
    ''' between non-word characters. "[part].id" matches through "\W+id$", but "config_id" does not,
    ''' because "_" is a word character. GetOrderByClause uses it to decide whether to append the
    ''' table's id column as a final tie-breaker.
    ''' </summary>
    Private idPropInOrderBy As Regex = New Regex("\W+id\W+|^id\W+|\W+id$|^id$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Only hands the call context to the base proxy; all state used later is reached through CCO
    ''' and InnDatabase from the base.
    ''' </summary>
    Public Sub New(ByRef callContext As CallContext)
      MyBase.New(callContext)
    End Sub

    ' Builds the SELECT statement for the given item type and criteria.
    Private Function GetSelectSql(
      ItemType As ItemTypeInfo _
      , IDList As String _
      , itemID As String _
      , itemCond As String _
      , whereAttr As String _
      , maxGeneration As Boolean _
      , queryType As String _
      , queryDate As String _
      , IgnorePermissions As Boolean _
      , source_id As String _
      , relationship_type As String _
      , ByRef allColumnsInfo As List(Of SelectedColumnInfo) _
      , dbParams As InnovatorDBCommandParameterCollection _
      , ByRef sqlCount As String _
      , ByRef sqlCount2ShowPermsWarning As String _
      , ByRef orderBy As String) As String

      ' Captured once because the same session supplies the time zone for queryDate and the
      ' default and current language codes for multilingual columns.
      Dim sessionContext = I18nSessionContext.Current

      ' A missing item type yields an empty statement instead of an exception, so the caller ends
      ' up with an empty SQL string.
      If ItemType Is Nothing Then
        Return ""
      End If

      ' queryData accumulates the select list, the FROM text, the WHERE conditions and the two
      ' extra clause lists used for the count queries; each property's PopulateQueryDataInfo call
      ' below appends to it.
      Dim queryData As New QueryDataInfo(CCO, ItemType)
      queryData.FkCount = 1

      ' FromTables starts as the FROM part, but the select list is later inserted in front of it,
      ' so in the end this builder holds the whole statement.
      queryData.FromTables.Append(" FROM ")

      ' Normalizing to an empty string lets the later Replace and IsNullOrEmpty checks run without
      ' null guards.
      If itemCond Is Nothing Then
        itemCond = ""
      End If

      'build the select statement and select data
      Dim selectQuery As String
      Dim whereCondition As String

      ' paramsInfo carries the names of the permission parameters created below, so
      ' PopulateQueryDataInfo and both permission clause builders refer to the same placeholders.
      Dim paramsInfo = New DbParamsInfo()
      queryData.SelectCols.Append("SELECT ")

      Dim tmpTName = InnDatabase.GetTableName(ItemType)
      queryData.FromTables.Append(tmpTName)

      '==================== Permissions ============================
      Dim allcur_user_groups As List(Of String) = Permissions.Current.CurrentUserIdentitiesList

      ' Every name comes from GetUniqueParamName, which is given the collection itself. Names
      ' therefore cannot clash with parameters GetCondition has already put into dbParams for the
      ' criteria.
      paramsInfo.DbParamNmCanGet = InnovatorDatabase.GetUniqueParamName("$t", "perm_tp", dbParams)
      dbParams.Add(paramsInfo.DbParamNmCanGet, InnovatorDataType.string_, "can_get")

      paramsInfo.DbParamNmCanDiscover = InnovatorDatabase.GetUniqueParamName("$t", "perm_tp", dbParams)
      dbParams.Add(paramsInfo.DbParamNmCanDiscover, InnovatorDataType.string_, "can_discover")

      ' All identities of the current user are joined with commas into one text parameter, so the
      ' permission SQL receives the whole list as a single value.
      paramsInfo.DbParamNmCurIdentityList = InnovatorDatabase.GetUniqueParamName("$t", "iden_list", dbParams)
      dbParams.Add(paramsInfo.DbParamNmCurIdentityList, InnovatorDataType.text_, String.Join(",", allcur_user_groups.ToArray()))

      paramsInfo.DbParamNmIPAddr = InnovatorDatabase.GetUniqueParamName("$t", "ip_addr", dbParams)
      dbParams.Add(paramsInfo.DbParamNmIPAddr, InnovatorDataType.string_, CCO.Variables.GetUserIPAddr())

      paramsInfo.DbParamNmCurUserId = InnovatorDatabase.GetUniqueParamName("$t", "cur_user_id", dbParams)
      dbParams.Add(paramsInfo.DbParamNmCurUserId, InnovatorDataType.item_, GetUserID())

      ' Lets the permission component add its own parameters to the same collection before any
      ' permission clause that may refer to them is generated.
      CCO.Permissions.AddCreatorManagerOwnerIdsIfNeed(dbParams)

      ' -------------------------------------------------------
      Dim whereClause As String = ""
      ' Date-based version queries apply only to versionable types when current-generation mode
      ' was requested: "Released" and "Effective" always, "Latest" only with a queryDate. Instead
      ' of is_current, each config then gets the highest generation that satisfies a date
      ' condition, so history rows become candidates.
      If (maxGeneration AndAlso ItemType.Is_versionable AndAlso Not String.IsNullOrEmpty(queryType)) AndAlso
        (String.Equals(queryType, "Released", StringComparison.Ordinal) OrElse
         String.Equals(queryType, "Effective", StringComparison.Ordinal) OrElse
         (String.Equals(queryType, "Latest", StringComparison.Ordinal) AndAlso Not String.IsNullOrEmpty(queryDate))) Then
        ' In this case we will get all items including historical ones
        maxGeneration = False

        'get the field name that should be used to get the items
        Dim ItemFieldName As String = ""
        ' Maps the query type to the date column tested: Latest uses modified_on, Released uses
        ' release_date and Effective uses effective_date.
        Select Case queryType
          Case "Latest"
            ItemFieldName = "modified_on"
          Case "Released"
            ItemFieldName = "release_date"
          Case "Effective"
            ItemFieldName = "effective_date"
        End Select

        'convert query date to Date type
        Dim queryDateValue As Date
        ' A supplied queryDate is read in the session time zone; an unparsable value rolls back
        ' and throws. Effective without a date uses the current UTC time. Released without a date
        ' leaves queryDateValue at Date.MinValue, which selects the flag-only branch further down.
        If Not String.IsNullOrEmpty(queryDate) Then
          Try
            queryDateValue = DateTimeConverter.ParseFromLocal(sessionContext.GetTimeZone(), queryDate)
          Catch ex As Exception
            CCO.Utilities.RollbackTransactionsAndThrowException("GetSelectSql: Invalid date format for queryDate (" &
                                                                ex.Message & ")")
          End Try
        ElseIf String.Equals(queryType, "Effective", StringComparison.Ordinal) Then
          queryDateValue = Date.UtcNow
        End If

        ' The parameter name is derived from the raw column name before ItemFieldName is rewritten
        ' into a qualified expression below.
        Dim dbParamName As String =
          InnovatorDatabase.GetUniqueParamName(tmpTName, ItemFieldName, dbParams)

        ' Latest compares the database's null-coalescing function over modified_on and created_on,
        ' so generations that were never modified are still compared by creation time.
        If String.Equals(ItemFieldName, "modified_on", StringComparison.Ordinal) Then
          ItemFieldName = InnDatabase.sqlNull() & "(__table__.[modified_on], __table__.[created_on])"
        Else
          ItemFieldName = "__table__." & ItemFieldName
        End If

        ' Released without a date tests only is_released. Effective needs the date not after the
        ' parameter, the released flag, and no superseded_date at or before the date. Latest, and
        ' Released with a date, use the plain "date <= parameter" test.
        If queryDateValue = Date.MinValue AndAlso String.Equals(queryType, "Released", StringComparison.Ordinal) Then
          whereCondition = "__table__.[is_released]=@is_released"
          dbParams.Add("@is_released", InnovatorDataType.boolean_, "1")
        ElseIf String.Equals(queryType, "Effective", StringComparison.Ordinal) Then
          ' The date parameter appears twice, for the effective date and for the superseded test;
          ' both placeholders refer to one parameter value.
          whereCondition =
            ItemFieldName & " <= " & dbParamName & " AND __table__.[is_released]=@is_released" &
            " AND (__table__.[superseded_date] IS NULL OR __table__.[superseded_date]>" & dbParamName & ")"
          dbParams.Add(dbParamName, InnovatorDataType.date_, queryDateValue)
          dbParams.Add("@is_released", InnovatorDataType.boolean_, "1")
        Else
          whereCondition = ItemFieldName & " <= " & dbParamName
          dbParams.Add(dbParamName, InnovatorDataType.date_, queryDateValue)
        End If

        ' Builds "table.generation = (SELECT MAX(eff.generation) FROM table AS eff WHERE same
        ' config_id AND condition on eff [AND criteria on eff]) AND condition on table". The
        ' __table__ placeholder lets one condition text serve both the inner alias and the outer
        ' table. For Effective, the result is the newest released generation in force at the date.
        whereClause = tmpTName & ".[generation]=(SELECT MAX([eff].[generation]) FROM " &
                      tmpTName & " AS [eff] WHERE " & tmpTName &
                      ".[config_id]=[eff].[config_id] AND " & whereCondition.Replace("__table__", "eff")
        If Not String.IsNullOrEmpty(itemCond) Then
          ' The criteria are rewritten by plain text replacement of the table name with "eff", so
          ' the generation chosen must also match them. Every occurrence of the table name in
          ' itemCond is replaced.
          whereClause &= " AND " & itemCond.Replace(tmpTName, "eff")
        End If
        ' Repeating the condition on the outer table keeps a row whose generation equals the
        ' maximum from being returned unless that row itself meets the date test.
        whereClause &= ") AND " & whereCondition.Replace("__table__", tmpTName)

        queryData.whereConditions.Add(whereClause)
      End If

      ' Reached with maxGeneration still True only when the date branch above did not apply; then
      ' only current generations are returned.
      If maxGeneration AndAlso ItemType.Is_versionable Then
        ' Actually "Is_current=1" would do it without the "generation" check
        ' but this way the database can help us a bit as the "generation" column is keyed/indexed.
        queryData.whereConditions.Add(tmpTName & ".[is_current]=@is_current")
        ' The name is fixed rather than generated, so this collection must not already hold an
        ' "@is_current" parameter.
        dbParams.Add("@is_current", InnovatorDataType.boolean_, "1")
      End If

      ' First pass: a selected foreign property whose source property is missing from the
      ' selection gets that source added. Its permission column then tells CreateXmlDom whether
      ' the foreign value may be shown. The added columns are marked IsNotForReturn and are
      ' collected in a separate list because allColumnsInfo is being enumerated.
      Dim fevColumnList As New List(Of SelectedColumnInfo)(allColumnsInfo.Count)
      For Each columnInfo As SelectedColumnInfo In allColumnsInfo
        Dim propInfo As PropertyInfo = columnInfo.Prop
        If propInfo.Data_type = InnovatorDataType.foreign_ Then
          Dim stOk As Boolean
          ' The foreign property counts as covered when some selected column's property id equals
          ' its Foreign_property value.
          For Each column As SelectedColumnInfo In allColumnsInfo
            'check source_id for foreign property
            If String.Equals(propInfo.Foreign_property, column.Prop.Id, StringComparison.Ordinal) Then
              stOk = True
              Exit For
            End If
          Next
          If Not stOk Then
            ' add this property to select statement in order to get its 'perms' value
            Dim fevSourceProp As PropertyInfo =
                  CCO.Cache.GetPropertyInfoByIdFromCache(propInfo.Source_id, propInfo.Data_source)
            ' A foreign property whose source cannot be resolved rolls back and throws; the Return
            ' only matters if that call comes back.
            If fevSourceProp Is Nothing Then
              CCO.Utilities.RollbackTransactionsAndThrowException(
                "GetSelectSql: Data_source for foreign property '" & propInfo.Name & "' is not set or incorrect")
              Return ""
            End If
            Dim sourceCol = New SelectedColumnInfo(fevSourceProp, SelectedColumnInfo.Flags.Value)
            sourceCol.IsNotForReturn = True
            fevColumnList.Add(sourceCol)
          End If
        End If
      Next
      ' The new source columns join the list only after the loop; clearing the helper list lets
      ' the second pass reuse it.
      allColumnsInfo.AddRange(fevColumnList)
      fevColumnList.Clear()
      '==================== Fields to select ========================
      If allColumnsInfo.Count > 0 Then
        ' Second pass: each non-federated column appends its SQL, and its result ordinal is
        ' queryData.Counter. Item and foreign columns then get extra keyed-name, type-name and
        ' permission columns at the following ordinals. Example: an item property at counter 4
        ' gets value 4, keyed name 5, type 6 and permission 7, and the next column starts at 8.
        ' CreateXmlDom relies on this order.
        For i As Integer = 0 To allColumnsInfo.Count - 1
          Dim columnInfo As SelectedColumnInfo = allColumnsInfo(i)
          Dim propInfo As PropertyInfo = columnInfo.Prop
          If Not propInfo.Data_type = InnovatorDataType.federated_ Then
            'populates all query data fields
            propInfo.PopulateQueryDataInfo(tmpTName, queryData, Me, paramsInfo)

            ' Federated columns are skipped here and get no Index, so they never reach the SQL
            ' select list.
            columnInfo.Index = queryData.Counter
            ' GenerateColumnsInfo advances the counter through its ByRef parameter. Its columns
            ' are added after the loop, so PopulateQueryDataInfo is never called for them.
            fevColumnList.AddRange(SelectedColumnInfo.GenerateColumnsInfo(propInfo, queryData.Counter, Me))
            queryData.Counter += 1
          End If
        Next
        allColumnsInfo.AddRange(fevColumnList)
        fevColumnList.Clear()

        ' Each multilingual column gets an extra "<name>$lang_code" column naming the language of
        ' the returned text; CreateXmlDom reads it for the xml:lang attribute.
        Dim hasMlStringPropertyOnGet As Boolean = False
        ' These parameter names are fixed, not generated, and are added at most once even when
        ' several multilingual columns refer to them.
        Dim onDefaultLanguageParamName = "@$dflt_lс"
        Dim onCurrentLanguageParamName = "@$crnt_lс"
        Dim currentUserLanguageCode As String = sessionContext.GetLanguageCode()

        Dim IsUserLangDefault = String.Equals(sessionContext.GetDefaultLanguageCode(), currentUserLanguageCode,
                                              StringComparison.Ordinal)
        ' Iterates the full list, including the columns appended just above.
        For j As Integer = 0 To allColumnsInfo.Count - 1
          Dim columnInfo = allColumnsInfo(j)
          If columnInfo.Prop.Data_type = InnovatorDataType.ml_string_ Then
            hasMlStringPropertyOnGet = True
            Dim propName = columnInfo.Prop.Name
            'property here is always localizable
            Dim realPropName = I18NHelper.GetRealColumnNm(propName)
            ' When the user's language is the default one, the code is emitted as a literal.
            ' Otherwise a CASE reports the default language if the translated column is NULL and
            ' the user's language if it is not.
            If IsUserLangDefault Then
              queryData.SelectCols.Append("'")
              queryData.SelectCols.Append(currentUserLanguageCode)
              queryData.SelectCols.Append("'")
            Else
              queryData.SelectCols.Append("(CASE WHEN ")
              queryData.SelectCols.Append(tmpTName)
              queryData.SelectCols.Append(".")
              queryData.SelectCols.Append(realPropName)
              queryData.SelectCols.Append(" IS NULL THEN ")
              queryData.SelectCols.Append(onDefaultLanguageParamName)
              queryData.SelectCols.Append(" ELSE ")
              queryData.SelectCols.Append(onCurrentLanguageParamName)
              queryData.SelectCols.Append(" END)")
            End If
            queryData.SelectCols.Append(" ")
            queryData.SelectCols.Append(propName)
            queryData.SelectCols.Append("$lang_code")
            ' Every select entry ends with a comma and CRLF; the assembly step strips exactly
            ' these three trailing characters.
            queryData.SelectCols.Append(",")
            queryData.SelectCols.Append(vbCrLf)
          End If
        Next
        ' The language parameters are added only when absent, so the collection never holds the
        ' same name twice.
        If hasMlStringPropertyOnGet Then
          If dbParams(onDefaultLanguageParamName) Is Nothing Then
            dbParams.Add(onDefaultLanguageParamName, InnovatorDataType.string_,
                         sessionContext.GetDefaultLanguageCode())
          End If
          If dbParams(onCurrentLanguageParamName) Is Nothing Then
            dbParams.Add(onCurrentLanguageParamName, InnovatorDataType.string_,
                         sessionContext.GetLanguageCode())
          End If
        End If
      End If

      ' Id filters apply unless current-generation mode is still in force for a versionable type.
      ' GetItem only enables that mode when no id of any kind was given.
      If (Not maxGeneration OrElse
          Not ItemType.Is_versionable) Then
        Dim idParamName As String =
          InnovatorDatabase.GetUniqueParamName(tmpTName, "id", dbParams)
        ' An idlist must pass the standard-format check, which may replace inClause with an
        ' expression over one text parameter holding the whole list. A list that fails the check
        ' throws instead of being placed into the SQL.
        If Not String.IsNullOrEmpty(IDList) Then
          Dim inClause As String = IDList
          If InnDatabase.isIDsListStandard(IDList, idParamName, inClause) Then
            dbParams.Add(idParamName, InnovatorDataType.text_).Value = IDList
          Else
            Throw New ArgumentException("Corrupted db. Non standard IDList=" & IDList)
          End If
          queryData.whereConditions.Add(tmpTName & ".id IN (" & inClause & ") ")
        ElseIf Not String.IsNullOrEmpty(itemID) Then
          dbParams.Add(idParamName, InnovatorDataType.item_).Value = itemID
          queryData.whereConditions.Add(tmpTName & ".id = " & idParamName)
        End If
      End If
      ' itemCond, from GetCondition, is trusted as built SQL; the raw where attribute from the
      ' request is first passed through ValidateAndEscapeWhereClause.
      If Not String.IsNullOrEmpty(itemCond) Then
        queryData.whereConditions.Add(itemCond)
      End If
      If Not String.IsNullOrEmpty(whereAttr) Then
        queryData.whereConditions.Add(CCO.Utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(whereAttr))
      End If

      ' Permission filtering is skipped when the caller forces it off, and for users whose
      ' identity list contains the root identity.
      If (Not IgnorePermissions) Then
        If (Not Permissions.IdentityListHasId(allcur_user_groups,
                                              CCO.Permissions.GetIdentityIDbyName(Constants.root_identity_name))) Then
          ' A separate parameter holding "show_permissions_warning" stands in for both access
          ' kinds in the second clause, which is used to count items for the no-access warning.
          Dim sw_param_name = InnovatorDatabase.GetUniqueParamName("$t", "pwarn", dbParams)
          dbParams.Add(sw_param_name, InnovatorDataType.string_).Value = "show_permissions_warning"

          Dim itemIdPropInfo = CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, "id")

          ' These clause lists feed the count queries built during assembly. The main statement
          ' gets its own permission predicate from GetDiscoverPermissionsClause2 further down.
          queryData.canGetCheckClause.Add(
            String.Format(
              CultureInfo.InvariantCulture, "{0}>0",
              CCO.Permissions.GetDiscoverPermissionsClause(itemIdPropInfo, tmpTName,
                                                           paramsInfo.DbParamNmCanGet,
                                                           paramsInfo.DbParamNmCanDiscover,
                                                           paramsInfo.DbParamNmCurIdentityList,
                                                           paramsInfo.DbParamNmIPAddr,
                                                           paramsInfo.DbParamNmCurUserId, True)))
          ' Same discover clause as above but built with the warning parameter, so the count query
          ' built from it differs from the can-get count.
          queryData.showPermissionsCheckClause.Add(
            String.Format(
              CultureInfo.InvariantCulture, "{0}>0",
              CCO.Permissions.GetDiscoverPermissionsClause(itemIdPropInfo, tmpTName,
                                                           sw_param_name, sw_param_name,
                                                           paramsInfo.DbParamNmCurIdentityList,
                                                           paramsInfo.DbParamNmIPAddr,
                                                           paramsInfo.DbParamNmCurUserId, True)))
        End If
      End If

      ' With a source_id, results are limited to ids found as RELATED_ID in the relationship table
      ' for that source. The same restriction goes into both count clauses, so the counts cover
      ' the same rows.
      If (Not String.IsNullOrEmpty(source_id)) Then
        maxGeneration = False
        Dim dbParamName As String =
          InnovatorDatabase.GetUniqueParamName(relationship_type, source_id, dbParams)
        dbParams.Add(dbParamName, InnovatorDataType.item_).Value = source_id

        ' A bracketed type name such as "[Part BOM]" is unwrapped before GetTableName formats it.
        If relationship_type.StartsWith("[", StringComparison.Ordinal) AndAlso
          relationship_type.EndsWith("]", StringComparison.Ordinal) Then
          relationship_type = relationship_type.Substring(1, relationship_type.Length - 2)
        End If
        whereClause = tmpTName & ".[ID] IN (SELECT [RELATED_ID] FROM " &
                      InnDatabase.GetTableName(relationship_type) & " WHERE [SOURCE_ID]=" &
                      dbParamName & ")"
        queryData.whereConditions.Add(whereClause)
        queryData.canGetCheckClause.Add(whereClause)
        queryData.showPermissionsCheckClause.Add(whereClause)
      End If

      '====================== Assemble the query ======================
      selectQuery = queryData.SelectCols.ToString()
      ' Removes the final ",", CR and LF left by the last select entry.
      selectQuery = selectQuery.Substring(0, selectQuery.Length - 3)
      ' Both count statements are produced by queryData before the select list is inserted and the
      ' WHERE text is appended to FromTables.
      sqlCount = queryData.GetSqlForCountOfCanGetItems()
      sqlCount2ShowPermsWarning = queryData.GetSqlForCountOfShowPermissionsItems()
      ' Inserting at position 0 twice puts the select list first, then a line break, then the FROM
      ' text.
      queryData.FromTables.Insert(0, vbCrLf)
      queryData.FromTables.Insert(0, selectQuery)
      queryData.FromTables.Append(vbCrLf) 'New-line

      ' Conditions are joined with AND in the order they were added: generation or date filters,
      ' id filters, criteria, where attribute, source_id.
      If (queryData.whereConditions.Count > 0) Then
        queryData.FromTables.Append(" WHERE ")
        queryData.FromTables.Append(String.Join(" AND ", queryData.whereConditions.ToArray()))
      End If
      ' A non-empty canGetCheckClause only signals that permissions are checked; the predicate
      ' appended to the main statement comes from GetDiscoverPermissionsClause2.
      If (queryData.canGetCheckClause.Count > 0) Then
        If (queryData.whereConditions.Count > 0) Then
          queryData.FromTables.Append(" AND ")
        Else
          queryData.FromTables.Append(" WHERE ")
        End If
        ' The predicate counts matching permission rows for the current user and requires more
        ' than zero.
        Dim permissionsClause As String =
          String.Format(
            CultureInfo.InvariantCulture, "{0}>0",
            CCO.Permissions.GetDiscoverPermissionsClause2(
              CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, "id"),
              tmpTName, paramsInfo.DbParamNmCanGet,
              paramsInfo.DbParamNmCanDiscover, paramsInfo.DbParamNmCurIdentityList,
              paramsInfo.DbParamNmIPAddr, paramsInfo.DbParamNmCurUserId, True))
        queryData.FromTables.Append(permissionsClause)
      End If
      ' The ORDER BY comes last. orderBy is passed ByRef and may be rewritten, and the caller
      ' later hands it to the paging query.
      queryData.FromTables.Append(GetOrderByClause(ItemType, orderBy, allColumnsInfo))

      Return queryData.FromTables.ToString
    End Function

    ''' <summary>
    ''' Builds " ORDER BY ..." and rewrites the ByRef orderBy. An empty request falls back to the
    ''' item type's order, then to keyed columns, then to sort_order. A supplied list is reduced to
    ''' known, sortable properties of this type. The id column is appended as a tie-breaker when
    ''' absent, and ordering by id alone is the final fallback.
    ''' </summary>
    Private Function GetOrderByClause(ItemType As ItemTypeInfo, ByRef orderBy As String, allColumnsInfo As List(Of SelectedColumnInfo)) As String

      Dim tmpTName = InnDatabase.GetTableName(ItemType)
      ' orderBy_4order is the text actually written into the SQL; orderBy is what the caller gets
      ' back.
      Dim orderBy_4order = orderBy

      ' With no requested order, the item type's default is used. The SQL text keeps only the part
      ' after the last dot, for example "name" from "[part].name".
      If String.IsNullOrEmpty(orderBy) Then
        orderBy = ItemType.GetOrderBy(CCO)
        If orderBy.LastIndexOf(".", StringComparison.Ordinal) > -1 Then
          orderBy_4order = orderBy.Substring(orderBy.LastIndexOf(".", StringComparison.Ordinal) + 1)
        Else
          orderBy_4order = orderBy
        End If
      End If

      ' Still nothing: every keyed property selected as a value column is used. orderBy gets
      ' table-qualified names and orderBy_4order bare names. Keyed "name" and "item_number" on
      ' table [part] give "[part].name,[part].item_number" and "name,item_number".
      If String.IsNullOrEmpty(orderBy) Then
        '====================== Obtain potential ORDER BY columns if none supplied ========================
        For i As Integer = 0 To allColumnsInfo.Count - 1
          Dim columnInfo = allColumnsInfo(i)
          Dim propName As String = ""
          Dim propInfo = columnInfo.Prop
          ' Only Value columns count, so the generated keyed-name, type and permission columns of
          ' item properties never add sort keys.
          If propInfo.Is_keyed AndAlso columnInfo.Flag = SelectedColumnInfo.Flags.Value Then
            If (orderBy.Length > 0) Then
              orderBy &= ","
              orderBy_4order &= ","
            End If
            'qualify the keyed property with the table name
            orderBy &= tmpTName & "." & propInfo.Name

            propName = propInfo.Name
            If propName.LastIndexOf(".", StringComparison.Ordinal) > -1 Then
              propName = propName.Substring(propName.LastIndexOf(".", StringComparison.Ordinal) + 1)
            End If

            orderBy_4order &= propName
          End If
        Next
        'If nothing or only the 'generation' column is arrived at, then use the "sort_order" one (if any).
        If String.IsNullOrEmpty(orderBy) OrElse
           String.Equals(orderBy, "generation", StringComparison.Ordinal) OrElse
           String.Equals(orderBy, tmpTName & ".generation", StringComparison.Ordinal) Then
          ' When nothing, or only generation, was found, the type's sort_order property is used if
          ' it exists; otherwise orderBy stays as it was.
          If (CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, "sort_order") IsNot Nothing) Then
            orderBy = tmpTName & ".sort_order"
            orderBy_4order = tmpTName & ".sort_order"
          End If
        End If
      Else
        '====================== Prepare the ORDER BY columns if conditions supplied ========================
        Dim orderByCols As New List(Of String)
        ' Each entry is "column [direction]". A qualifier is dropped by taking the second
        ' dot-separated segment. Unknown properties, and foreign or federated ones, are skipped
        ' silently. Example: "t.name desc, foo" with no foo property becomes " [part].name DESC".
        Dim orderByDirs As New List(Of String)
        Dim cols() As String = orderBy.Split(","c)
        orderBy = ""
        orderBy_4order = ""
        Dim i As Integer
        Dim arrTmp() As String
        For i = 0 To cols.Length - 1
          ' The entry is split on single spaces, so "name  desc" with two spaces yields an empty
          ' second part and loses its direction.
          arrTmp = cols(i).Trim().Split(" "c)
          Dim propName As String = String.Empty
          Dim orderByDirectionStr As String = String.Empty
          If arrTmp.Length > 0 Then
            ' Only the segment right after the first dot is kept, so "a.b.c" sorts by "b".
            If arrTmp(0).LastIndexOf(".", StringComparison.Ordinal) > -1 Then
              propName = arrTmp(0).Split("."c)(1)
            Else
              propName = arrTmp(0)
            End If

            If arrTmp.Length > 1 Then
              orderByDirectionStr = arrTmp(1).ToUpper(CultureInfo.InvariantCulture)
            End If
          End If
          Dim propInfo = CCO.Cache.GetPropertyInfoFromCache(ItemType.Id, propName)
          If propInfo IsNot Nothing AndAlso Not (propInfo.Data_type = InnovatorDataType.federated_ OrElse
              propInfo.Data_type = InnovatorDataType.foreign_) Then
            orderByCols.Add(tmpTName & "." & propName)
            ' Only exact ASC or DESC (after upper-casing) are kept, so other words cannot reach
            ' the SQL; any other direction becomes blank.
            If (orderByDirectionStr.Equals("DESC") OrElse orderByDirectionStr.Equals("ASC")) Then
              orderByDirs.Add(orderByDirectionStr)
            Else
              orderByDirs.Add("")
            End If
          End If
        Next
        ' Items are joined as ", table.col DIR", which leaves extra spaces that SQL ignores.
        For i = 0 To orderByCols.Count - 1
          If orderBy_4order.Length > 0 Then
            orderBy_4order &= ","
          End If
          orderBy_4order = orderBy_4order & " " & orderByCols(i) & " " & orderByDirs(i)
        Next

        ' Here the caller's orderBy receives the table-qualified list without the id tie-breaker
        ' added below.
        orderBy = orderBy_4order
      End If

      Dim orderBySqlClause = " ORDER BY "
      ' Multilingual names are mapped to real columns first. The id check is made on that text:
      ' "[part].name" becomes " ORDER BY [part].name, [part].id".
      If Not String.IsNullOrEmpty(orderBy) Then
        orderBy_4order = I18NHelper.TransformWhereOrOrderByClause(ItemType.Id, orderBy_4order, True)
        orderBySqlClause &= orderBy_4order
        ' Appending the id gives rows with equal sort keys a fixed order, which keeps paged
        ' results stable between pages.
        If Not idPropInOrderBy.IsMatch(orderBy_4order) Then
          Dim tmpStrId As String = String.Format(CultureInfo.InvariantCulture, ", {0}.id", tmpTName)
          orderBySqlClause &= tmpStrId
          orderBy_4order &= tmpStrId
        End If
      Else
        ' With no order at all the rows are ordered by table id, while the ByRef orderBy stays
        ' empty for the caller.
        orderBySqlClause &= tmpTName
        orderBySqlClause &= ".id"
        orderBy_4order = "id"
      End If

      Return orderBySqlClause
    End Function

    ''' <summary>
    ''' Writes the standard not-found fault into dom. The detail text repeats the criteria XML
    ''' between line breaks, so the caller can see what was searched.
    ''' </summary>
    Private Sub SetNoItemsFoundFaultCode(dom As XmlDocument, itemTypeName As String, criteriaNode As XmlElement)
      Dim faultString As String
      ' UserMessage gets a fixed fault string instead of the looked-up localized one.
      If itemTypeName = "UserMessage" Then
        faultString = "Failed to get the items of type User Message"
      Else
        faultString = CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", itemTypeName)
      End If
      ' Example detail: "No items of type 'Part' found using the criteria:", then a line break,
      ' the criteria Item XML, and a final line break.
      Dim faultDetail As String = String.Format(CultureInfo.InvariantCulture, "No items of type '{0}' found using the criteria: {1}{2}{1}", itemTypeName, vbCrLf, criteriaNode.OuterXml)
      XML.SetErrorMessage(dom, FaultCodes.GetItem_NoItemsFound, faultString, faultDetail)
    End Sub

    ' Gets a single item or several items from the database.
    ' itemDom contains the original request; responseDom receives the response.
    Public Sub GetItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
      Dim exportAttr As String
      Dim itemId As String
      Dim idList As String
      Dim criteria_item As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
      Dim levelsAttr As String
      Dim levels As Integer
      Dim maxGeneration As Boolean = False
      ' id, idlist and levels are read as attributes, and GetAttribute returns an empty string
      ' when one is missing.
      itemId = criteria_item.GetAttribute("id")
      idList = criteria_item.GetAttribute("idlist")
      levelsAttr = criteria_item.GetAttribute("levels")
      ' Empty levels means 0. A number too large for Integer is capped at Int32.MaxValue; any
      ' other non-numeric text raises CInt's conversion exception, which is not caught here.
      If String.IsNullOrEmpty(levelsAttr) Then
        levels = 0
      Else
        Try
          levels = CInt(levelsAttr)
        Catch ex As OverflowException
          levels = Int32.MaxValue
        End Try
      End If
      ' Only a request with no id attribute, no idlist and no <id> child is limited to current
      ' generations. Lookups by id therefore return the exact generation asked for, even a
      ' historical one.
      If String.IsNullOrEmpty(itemId) AndAlso String.IsNullOrEmpty(idList) AndAlso criteria_item.SelectSingleNode("./id") Is Nothing Then
        maxGeneration = True
      End If

      ' relas_only runs the normal query, then replaces the Result content with the
      ' Relationships/Item children of every found item. Two parts with three relationship rows
      ' each leave six items directly under Result.
      If criteria_item.GetAttribute("relas_only") = "1" Then
        CallGetItemAndDoNotIgnorePermissions(criteria_item, responseDom, -1, levels, maxGeneration)
        Dim resultNode As XmlElement = CType(responseDom.SelectSingleNode(
          "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result"), XmlElement)
        If resultNode IsNot Nothing Then
          ' The result is cloned before RemoveAll because RemoveAll detaches the children and also
          ' drops Result's attributes; the relationship items are then read from the copy.
          Dim resultCopy As XmlElement = CType(resultNode.CloneNode(True), XmlElement)
          resultNode.RemoveAll()
          ' Each relationship item is cloned from the detached copy and appended, keeping the
          ' order in which they were returned.
          For Each relItem As XmlElement In resultCopy.SelectNodes("Item/Relationships/Item")
            resultNode.AppendChild(relItem.CloneNode(True))
          Next
          Return
        End If
      Else
        ' With export set, the query runs the same way and the response is additionally saved as
        ' XML when a file name is given.
        exportAttr = criteria_item.GetAttribute("export")
        If String.IsNullOrEmpty(exportAttr) Then
          CallGetItemAndDoNotIgnorePermissions(criteria_item, responseDom, -1, levels, maxGeneration)
        Else
          ' The file attribute is the base name; ".xml" is appended below.
          Dim fileName As String = criteria_item.GetAttribute("file")
          CallGetItemAndDoNotIgnorePermissions(criteria_item, responseDom, -1, levels, maxGeneration)
          ' Without a file name the export attribute has no effect beyond the normal query.
          If fileName.Length > 0 Then
            Dim exportDir As String = Utilities.ServerMapPath("../export")
            If Not IO.Directory.Exists(exportDir) Then
              IO.Directory.CreateDirectory(exportDir)
            End If
            ' exportRoot ends with exactly one separator, so a sibling folder whose name merely
            ' starts with "export" does not pass the prefix test.
            Dim exportRoot As String = IO.Path.GetFullPath(exportDir).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim exportPath As String = IO.Path.GetFullPath(exportDir & "\\" & fileName & ".xml")
            ' The resolved full path must lie inside the export folder. A name such as "..\x"
            ' resolves outside it and is rejected before anything is written.
            If Not exportPath.StartsWith(exportRoot, StringComparison.OrdinalIgnoreCase) Then
              Throw New ArgumentException("Invalid export file name: " & fileName)
            End If
            responseDom.Save(exportPath)
          End If
        End If
      End If
    End Sub

    ' Searches and locates an item by its ID.
    Public Function GetItemById(ctName As String, id As String, levels As Integer, configPath As String, selectAttr As String) As XmlDocument
      Dim result As XmlDocument
      Dim item As XmlElement

      ' Missing arguments produce a fault document instead of an exception, so callers always
      ' receive an XmlDocument.
      result = CreateXMLDocument()

      ' The id is checked before the type name, so a call missing both reports the missing id.
      If String.IsNullOrEmpty(id) Then
        Dim faultString = CCO.ErrorLookup.Lookup("GetItemById_IDNotSpecified")
        XML.SetErrorMessage(result, FaultCodes.Aras_GeneralServerFault, faultString, "GetItemById: ID was not specified")
        Return result
      End If

      If String.IsNullOrEmpty(ctName) Then
        Dim faultString = CCO.ErrorLookup.Lookup("GetItemById_ItemTypeNameNotSpecified")
        XML.SetErrorMessage(result, FaultCodes.Aras_GeneralServerFault, faultString, "GetItemById: ItemType name was not specified")
        Return result
      End If

      ' A placeholder root is loaded. The criteria Item is created in this document but never
      ' appended, and GetItem_Implementation imports it into its own document.
      result.LoadXml("<Empty />")
      item = result.CreateElement("Item")
      item.SetAttribute("type", ctName)
      item.SetAttribute("id", id)
      ' config_path and select are set only when given, so their absence lets
      ' GetItem_Implementation use all relationship types and all properties.
      If Not String.IsNullOrEmpty(configPath) Then
        item.SetAttribute("config_path", configPath)
      End If
      If Not String.IsNullOrEmpty(selectAttr) Then
        item.SetAttribute("select", selectAttr)
      End If
      ' maxGeneration False returns exactly the requested generation. curLevel -1 marks a
      ' top-level call, so an empty result produces the not-found fault.
      CallGetItemAndDoNotIgnorePermissions(item, result, -1, levels, False)

      Return result
    End Function

    ''' <summary>
    ''' Builds an idlist request and runs it through the public GetItem, so events, paging
    ''' attributes and level handling apply as for a client request. Because idlist is set,
    ''' generations are not limited to current ones.
    ''' </summary>
    Friend Function GetItemByIds(ItemType As ItemTypeInfo, idlist() As String, selectAttr As String, serverEvent As String, language As String, levels As String) As XmlDocument
      Dim result As XmlDocument = CreateXMLDocument()
      Dim inputDom As XmlDocument = CreateXMLDocument()
      result.LoadXml("<Empty />")
      ' Unlike GetItemById, the criteria Item is appended as the root of its own document, because
      ' GetItem reads the request item from a document.
      Dim item As XmlElement = CType(inputDom.AppendChild(inputDom.CreateElement("Item")), XmlElement)
      item.SetAttribute("type", ItemType.Name)
      ' The ids are joined with commas; GetSelectSql later requires this list to pass the
      ' standard-format check.
      item.SetAttribute("idlist", String.Join(",", idlist))
      If Not String.IsNullOrEmpty(selectAttr) Then
        item.SetAttribute("select", selectAttr)
      End If
      If Not String.IsNullOrEmpty(serverEvent) Then
        item.SetAttribute("serverEvents", serverEvent)
      End If
      If Not String.IsNullOrEmpty(language) Then
        item.SetAttribute("language", language)
      End If
      If Not String.IsNullOrEmpty(levels) Then
        item.SetAttribute("levels", levels)
      End If
      ' levels stays a string here and is parsed by GetItem with the same empty and overflow
      ' rules.
      GetItem(inputDom, result)
      Return result
    End Function

    ' Searches and locates an item by its name.
    Public Function GetItemByName(ctName As String, name As String, levels As Integer, configPath As String, selectAttr As String) As XmlDocument
      Dim result As XmlDocument
      Dim item As XmlElement
      Dim name_node As XmlNode

      ' Both missing-argument faults are returned in the document; the second one reuses the ById
      ' lookup key.
      result = CreateXMLDocument()
      If String.IsNullOrEmpty(name) Then
        Dim faultString = CCO.ErrorLookup.Lookup("GetItemByName_NameNotSpecified")
        XML.SetErrorMessage(result, FaultCodes.Aras_GeneralServerFault, faultString, "GetItemByName: name was not specified")
        Return result
      End If

      If String.IsNullOrEmpty(ctName) Then
        Dim faultString = CCO.ErrorLookup.Lookup("GetItemById_ItemTypeNameNotSpecified")
        XML.SetErrorMessage(result, FaultCodes.Aras_GeneralServerFault, faultString, "GetItemByName: ItemType name was not specified")
        Return result
      End If

      ' The name is a child element, so it is a search criterion handled by GetCondition and not
      ' an id lookup.
      result.LoadXml("<Empty />")
      item = result.CreateElement("Item")
      item.SetAttribute("type", ctName)
      ' Setting InnerText lets the XML layer escape any special characters in the name.
      name_node = item.AppendChild(result.CreateElement("name"))
      name_node.InnerText = name
      ' configPath and selectAttr are read with .Length, so callers must pass empty strings rather
      ' than Nothing.
      If configPath.Length > 0 Then item.SetAttribute("config_path", configPath)
      If selectAttr.Length > 0 Then item.SetAttribute("select", selectAttr)
      ' maxGeneration True returns only current generations of items with this name.
      CallGetItemAndDoNotIgnorePermissions(item, result, -1, levels, True)

      Return result
    End Function

    ''' <summary>
    ''' Fixes ForceIgnorePermissions to False and reorders the arguments for GetItem_Implementation;
    ''' every public path that uses it keeps permission filtering on.
    ''' </summary>
    Private Sub CallGetItemAndDoNotIgnorePermissions(ByRef criteria_item As XmlElement, ByRef outDom As XmlDocument, curLevel As Integer, maxLevel As Integer, maxGeneration As Boolean)
      GetItem_Implementation(criteria_item, maxGeneration, curLevel, maxLevel, False, outDom)
    End Sub

    ' Gets the item referenced by the related_id of the request.
    Public Sub GetRelatedItem(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
      ' The related id is taken from the first related_id element anywhere in the request.
      Dim inputDom As XmlDocument = CreateXMLDocument()
      ' A request without any related_id element makes relatedNode Nothing, and the next line then
      ' fails.
      Dim relatedNode As XmlElement = CType(itemDom.SelectSingleNode("//related_id"), XmlElement)
      Dim itemtype As String = relatedNode.GetAttribute("type")
      Dim id As String = relatedNode.InnerText

      ' When related_id names its type, a plain get by id on that type is issued through CCO's
      ' GetItem.
      If itemtype.Length > 0 Then
        inputDom.LoadXml("<Item type='" & itemtype & "' action='get' id='" & id & "'></Item>")
        CCO.GetItem.GetItem(inputDom, responseDom)
      Else
        ' Otherwise the relationship type is found from the request item's type name, or from
        ' typeId when the name is missing.
        Dim itemNode As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
        Dim reltype_name As String = itemNode.GetAttribute("type")
        Dim searchMethod = CriteriaForRelationshipType.Name
        If String.IsNullOrEmpty(reltype_name) Then
          reltype_name = itemNode.GetAttribute("typeId")
          searchMethod = CriteriaForRelationshipType.Id
        End If

        ' The relationship type supplies the related item type used for the lookup.
        Dim relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(searchMethod, reltype_name, True)

        ' A relationship type without a related item type yields the not-found fault text under
        ' the general fault code.
        If relTypeInfo.Related_itemtype_name = "" Then
          Dim faultString = CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", reltype_name)
          XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, faultString)
          Return
        End If

        itemtype = relTypeInfo.Related_itemtype_name

        If itemtype.Length > 0 Then
          inputDom.LoadXml("<Item type='" & itemtype & "' action='get' id='" & id & "'></Item>")
          CCO.GetItem.GetItem(inputDom, responseDom)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Used by export: no current-generation filter and no forced permission bypass, with the level
    ''' pair supplied by the caller.
    ''' </summary>
    Friend Sub GetItemForExport(criteria_item As XmlElement, curLevel As Integer, maxLevel As Integer, outDom As XmlDocument)
      GetItem_Implementation(criteria_item, False, curLevel, maxLevel, False, outDom)
    End Sub

    ''' <summary>
    ''' Returns the distinct concrete item type ids stored in the polymorphic table's itemtype
    ''' column for the given ids. When no row matches, the result is an empty array, because the
    ''' array is sized RowsNumber - 1 = -1.
    ''' </summary>
    Private Function GetDifItemTypeIdList(itemType As ItemTypeInfo, idlist() As String) As String()
      Dim criteria = New ItemCriteria(CCO, "[ID]", idlist)
      ' ItemCriteria produces both the clause over [ID] and its parameters, and the parameters are
      ' handed to the collection constructor.
      Dim sql = "SELECT DISTINCT [ITEMTYPE] " & vbCrLf &
                "FROM   " & InnDatabase.GetTableName(itemType) & vbCrLf &
                "WHERE  " & criteria.SqlClause
      Dim parameters = New InnovatorDBCommandParameterCollection(criteria)
      Dim rs = InnDatabase.ExecuteSelectCommand(sql, parameters)
      ' Every row holds a distinct type id, so the array length equals the number of different
      ' concrete types.
      Dim resArray(rs.RowsNumber - 1) As String
      For i As Integer = 0 To rs.RowsNumber - 1
        resArray(i) = CStr(rs("itemtype", Nothing))
        rs.MoveNext()
      Next
      Return resArray
    End Function

    ''' <summary>
    ''' Post-processing for list and filter list properties: a value not found in its list gets grey
    ''' italic display styles in fed_css, and a value that is found has those styles removed. Only
    ''' top-level Result/Item elements are handled, and nothing is done when the output carries a
    ''' fault.
    ''' </summary>
    Private Sub GetItem_Implementation_HandlePropertiesOfTypeList(ItemType As ItemTypeInfo, outdom As XmlDocument)
      ' List format styles
      If Not XML.HasAnyFault(outdom) Then
        Dim relationships As XmlNodeList
        Dim propList As PropertiesList
        Dim propIndex As Integer
        Dim listProp As PropertyInfo
        Dim propName As String
        Dim propDataType As InnovatorDataType
        Dim valuesList As ListInfo

        ' The XPath accepts Envelope and Body with either the SOAP namespace or none, so wrapped
        ' and unwrapped responses are both handled.
        relationships = outdom.SelectNodes(
          "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")
        ' All properties of the type are scanned. The list lookups are per property, so each list
        ' is fetched once for all result items.
        propList = ItemType.GetProperties(CCO)
        For propIndex = 0 To propList.Count - 1
          listProp = propList(propIndex)
          Dim SelectedKeyedName As String

          propName = listProp.Name
          ' System properties and fed_css itself are never styled.
          If Not listProp.Is_System AndAlso Not String.Equals(propName, "fed_css", StringComparison.Ordinal) Then

            propDataType = listProp.Data_type

            If (propDataType = InnovatorDataType.list_ OrElse propDataType = InnovatorDataType.filter_list_) Then
              ' A list that is not in the cache leaves the property unstyled instead of failing.
              valuesList = CCO.Cache.GetListFromCache(listProp.Data_source, CriteriaType.Id)
              If valuesList Is Nothing Then
                Continue For
              End If

              ' Items where the property is empty are skipped, so empty values never get the "not
              ' in list" styling.
              For Each relationship As XmlElement In relationships
                Dim PropValue As String

                PropValue = GetItemProperty(relationship, propName)
                If String.IsNullOrEmpty(PropValue) Then
                  Continue For
                End If

                ' fed_css holds the item's style text; it is handed to the style helpers and then,
                ' when non-blank, written back.
                SelectedKeyedName = GetItemProperty(relationship, "fed_css")

                ' Double quotes are turned into &quot; before comparing, so a value matches only
                ' list entries stored with that escaped form.
                Dim SelectedLabel As String = Replace(PropValue, """", "&quot;")
                Dim vElem As ListInfo.value = Nothing

                ' The scan does not stop at a match, so with duplicate list values the last match
                ' is the one kept.
                For i As Integer = 0 To valuesList.ValueArr.Length - 1
                  If valuesList.ValueArr(i).Value = SelectedLabel Then
                    vElem = valuesList.ValueArr(i)
                  End If
                Next

                ' Not found in the list: the value gets grey, Arial, size 12, italic.
                If vElem Is Nothing Then
                  CCO.Utilities.SetPropertyStyle(SelectedKeyedName, propName, "color", "#b0b0b0")
                  CCO.Utilities.SetPropertyStyle(SelectedKeyedName, propName, "font-family", "Arial")
                  CCO.Utilities.SetPropertyStyle(SelectedKeyedName, propName, "font-size", "12")
                  CCO.Utilities.SetPropertyStyle(SelectedKeyedName, propName, "font-style", "italic")
                Else
                  Utilities.RemovePropertyStyle(SelectedKeyedName, propName, "color")
                  Utilities.RemovePropertyStyle(SelectedKeyedName, propName, "font-family")
                  Utilities.RemovePropertyStyle(SelectedKeyedName, propName, "font-size")
                  Utilities.RemovePropertyStyle(SelectedKeyedName, propName, "font-style")
                End If

                ' A blank style text is not written, so items without any styling get no fed_css
                ' element.
                If (SelectedKeyedName IsNot Nothing AndAlso SelectedKeyedName.Trim().Length > 0) Then
                  SetItemProperty(relationship, "fed_css", SelectedKeyedName)
                End If
              Next
            End If
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Fetches relationships for all items of one result level: one query per relationship type,
    ''' with every parent id in a single source_id criterion. The rows are then distributed back to
    ''' their parents by source_id. Each query goes through the public GetItem, so nesting is
    ''' bounded by the levels attribute lowered at each step.
    ''' </summary>
    Private Sub GetItem_Implementation_ProcessRelationships(
      item As XmlElement _
      , doc As XmlElement _
      , do_expand As Boolean _
      , do_expandRelated As Boolean _
      , curLevel As Integer _
      , maxLevel As Integer _
      , relshipTypes2SelectArr As List(Of ConfigPathElement) _
      , outDom As XmlDocument)

      ' relationships_domNew serves first as the owner of the synthetic request and then,
      ' reloaded, as the response of each relationship query.
      Dim relationships_domNew As New XmlDocument()
      Dim i As Integer
      Dim id_12 As String
      Dim node_7 As XmlNode
      Dim cdoRel_doc As New XmlDocument()

      'needToGetRelationships if and only if:
      'there is no child getItem action requirement (the necessary data has already been processed and saved to the relship nodes)
      'AND the current level has not been reached
      Dim relshipNode_4expand As XmlNode = item.SelectSingleNode(
        "Relationships/Item[(not(@action) or (@action and @action != 'exclude')) and (not(@search_only) or (@search_only and @search_only != 'yes'))]")
      Dim relationships_dom As XmlNode = item.SelectSingleNode("Relationships")
      ' Relationships are fetched automatically only when the level budget allows and the criteria
      ' hold no active inline relationship request. An inline request is used whatever the level.
      ' Example: with levels 1 at top level, -1 < 0 fetches; with levels 0, -1 < -1 fetches
      ' nothing.
      Dim needToGetRelationships As Boolean = ((curLevel < (maxLevel - 1))) AndAlso (relshipNode_4expand Is Nothing)
      'list containing all of the IDs for which we need relationship information
      Dim id_list As New List(Of String)

      ' Notice that we may already have everything inside if the query included a perfect inline Relationships request
      If (needToGetRelationships OrElse (Not relshipNode_4expand Is Nothing)) Then
        ' The ids of every item at this level are collected once and reused as the source_id list
        ' for each relationship type.
        For Each node_12 As XmlElement In doc.SelectNodes("Item")
          id_12 = node_12.GetAttribute("id")
          id_list.Add(id_12)
        Next
      End If
      ' Builds one request Item per relationship type from the config path, or for every
      ' relationship type of the item type when no config_path was given.
      If (needToGetRelationships AndAlso id_list.Count > 0) Then
        relationships_dom = relationships_domNew.CreateElement("Relationships")
        relshipNode_4expand = relationships_dom

        ' Each ConfigPathElement holds its own select and sub-config-path parts, parsed by
        ' GetItem_Implementation from parallel "|"-separated attributes.
        For Each ctp As ConfigPathElement In relshipTypes2SelectArr
          Dim sourceNode As XmlElement = CType(relationships_dom.AppendChild(relationships_domNew.CreateElement("Item")), XmlElement)
          sourceNode.SetAttribute("type", ctp.Name)
          Dim specifiedSubSelect As Boolean = False
          ' When both selects exist they are joined as "own|sub" and the config path is prefixed
          ' with ".|". The "." element then hands the first select part to the relationship item
          ' itself in the nested parse.
          If Not String.IsNullOrEmpty(ctp.Subselect) AndAlso Not String.IsNullOrEmpty(ctp.SubSelectStr4SubConfigPath) Then
            specifiedSubSelect = True
            sourceNode.SetAttribute("select", ctp.Subselect & "|" & ctp.SubSelectStr4SubConfigPath)
          ElseIf Not String.IsNullOrEmpty(ctp.Subselect) Then
            sourceNode.SetAttribute("select", ctp.Subselect)
          ElseIf Not String.IsNullOrEmpty(ctp.SubSelectStr4SubConfigPath) Then
            sourceNode.SetAttribute("select", ctp.SubSelectStr4SubConfigPath)
          End If
          ' Without its own select, the sub config path is passed unchanged.
          If Not String.IsNullOrEmpty(ctp.SubConfigPath) Then
            If specifiedSubSelect Then
              sourceNode.SetAttribute("config_path", ".|" & ctp.SubConfigPath)
            Else
              sourceNode.SetAttribute("config_path", ctp.SubConfigPath)
            End If
          End If
          ' expand and related_expand are passed down so nested levels expand item properties the
          ' same way.
          sourceNode.SetAttribute("expand", CStr(IIf(do_expand, "1", "0")))
          sourceNode.SetAttribute("related_expand", CStr(IIf(do_expandRelated, "1", "0")))
          ' levels is lowered by one per relationship depth. The nested GetItem starts again at
          ' curLevel -1, so this attribute alone limits the depth.
          sourceNode.SetAttribute("levels", (maxLevel - 1).ToString(CultureInfo.InvariantCulture))
        Next
      End If

      ' Excluded relationship requests are skipped. Each remaining one gets a source_id criterion
      ' over all parent ids and is run on its own.
      If (Not relshipNode_4expand Is Nothing AndAlso id_list.Count > 0) Then
        For Each relationshipNode As XmlElement In relationships_dom.SelectNodes(
          "Item[not(@action) or (@action and @action != 'exclude')]")
          ' Reloading resets the response document so results of the previous relationship type do
          ' not remain.
          relationships_domNew.LoadXml("<Empty />")
          ' The source_id element is added to the criteria Item itself. In the inline case this
          ' changes the copy of the criteria that GetItem_Implementation owns.
          Dim sourceIdNode As XmlElement = CType(relationshipNode.AppendChild(relationshipNode.OwnerDocument.CreateElement("source_id")), XmlElement)
          sourceIdNode.InnerText = String.Join(",", id_list.ToArray())
          ' More than one parent id needs condition="in"; a single id uses the default "eq".
          If id_list.Count > 1 Then
            sourceIdNode.SetAttribute("condition", "in")
          End If
          ' An explicit select must include source_id, or the rows could not be matched to their
          ' parents; "*" and an empty select already return it.
          If Not String.IsNullOrEmpty(relationshipNode.GetAttribute("select")) AndAlso (Not relationshipNode.GetAttribute("select") = "*") Then
            relationshipNode.SetAttribute("select", relationshipNode.GetAttribute("select") & ",source_id")
          End If
          ' The request is copied into its own document because GetItem reads the request item
          ' from a document.
          XML.CopyXmlDocument(cdoRel_doc, relationshipNode)
          ' The public GetItem runs events, current-generation rules and paging for each
          ' relationship type just as for a client request.
          GetItem(cdoRel_doc, relationships_domNew)
          ' A non-zero fault from any relationship query replaces the whole output and stops the
          ' remaining types.
          If XML.HasNonZeroFault(relationships_domNew) Then
            XML.CopyXmlDocument(outDom, relationships_domNew)
            Return
          End If
          Dim sourceIDList = relationships_domNew.SelectNodes(
            "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")
          ' Groups result positions by source_id. Rows with sources A, B, A give A -> [0, 2] and B
          ' -> [1].
          Dim related2sourceID As New Dictionary(Of String, List(Of Integer))(sourceIDList.Count)
          Dim relIndexes = New List(Of Integer)

          ' relIndexes is reused as the TryGetValue output; a new list is created only for a
          ' source id seen for the first time.
          For i = 0 To sourceIDList.Count - 1
            Dim item2Add As String = CCO.XML.GetItemProperty(sourceIDList(i), "source_id")
            If (Not related2sourceID.TryGetValue(item2Add, relIndexes)) Then
              relIndexes = New List(Of Integer)(10)
              related2sourceID(item2Add) = relIndexes
            End If
            relIndexes.Add(i)
          Next

          ' Parents keep their result order, and each one receives its rows in query order.
          Dim sourceNodes As XmlNodeList = doc.SelectNodes("Item")
          For Each sourceNode As XmlElement In sourceNodes
            Dim sourceID As String = sourceNode.GetAttribute("id")
            If (related2sourceID.TryGetValue(sourceID, relIndexes)) Then
              Dim sourceNode_rels As XmlNode = sourceNode.SelectSingleNode("Relationships")
              ' The Relationships element is created only for parents that got rows, so items
              ' without relationships stay unchanged.
              If (sourceNode_rels Is Nothing) Then
                sourceNode_rels = sourceNode.AppendChild(sourceNode.OwnerDocument.CreateElement("Relationships"))
              End If
              ' Nodes are imported, that is copied, into the parent's document because they come
              ' from the separate response document.
              For i2Add As Integer = 0 To relIndexes.Count - 1
                node_7 = sourceIDList(relIndexes(i2Add))
                sourceNode_rels.AppendChild(sourceNode_rels.OwnerDocument.ImportNode(node_7, True))
              Next
            End If
          Next
        Next
      End If
    End Sub

    ''' <summary>
    ''' Turns each result row into an Item element under the Result element returned by MakeBorders.
    ''' Values are formatted by data type. Item references get keyed_name and type from the
    ''' generated neighbour columns, and permission columns mark hidden or discover-only values.
    ''' Returns the Result element so the caller can expand references and attach relationships.
    ''' </summary>
    Private Function GetItem_Implementation_CreateXmlDom(ItemType As ItemTypeInfo _
        , rs As InnovatorDataSet _
        , allColumnsInfo As List(Of SelectedColumnInfo) _
        , do_expand As Boolean _
        , selectIsEmpty As Boolean _
        , outDom As XmlDocument) As XmlElement

      ' Dates are written in the session time zone, and the session also supplies the language for
      ' foreign multilingual values.
      Dim sessionContext = I18nSessionContext.Current
      Dim timezoneName = sessionContext.GetTimeZone()
      Dim containsMlStringValues As Boolean = False
      ' The translation check decides what MakeBorders is asked to prepare: borders for
      ' multilingual values or plain ones.
      For Each column As SelectedColumnInfo In allColumnsInfo
        If column.Prop.Is_translation Then
          containsMlStringValues = True
          Exit For
        End If
      Next

      Dim item_borders As XmlElement = MakeBorders(outDom, containsMlStringValues)

      Dim i As Integer = 0
      ' Rows are read sequentially, with rs.MoveNext at the end of each iteration.
      While Not rs.Eof
        i = i + 1
        ' The id column is read by name, with an empty string as the fallback.
        Dim item_id As String = CStr(rs.Item("id", ""))

        Dim item As XmlElement = outDom.CreateElement("Item")
        item.SetAttribute("type", ItemType.Name)
        item.SetAttribute("typeId", ItemType.Id)
        item.SetAttribute("id", item_id)
        item_borders.AppendChild(item)

        ' Maps property name to the element already written for it. Permission columns are
        ' appended after all value columns, so they find their element here.
        Dim new_prop_tags As New Dictionary(Of String, XmlNode)(rs.FieldCount)
        For Each columnInfo As SelectedColumnInfo In allColumnsInfo

          Dim propInfo As PropertyInfo = columnInfo.Prop
          Dim propName As String = propInfo.Name
          Dim new_data_tag As XmlNode = Nothing

          'When selecting a foreign property, the server also selects the source property.
          'If the user has no access to the source, the foreign property is flagged with "no access".
          If columnInfo.Prop.Data_type = InnovatorDataType.foreign_ AndAlso columnInfo.Flag = SelectedColumnInfo.Flags.Value Then
            ' For a foreign value column, the path is resolved: the item property it goes through
            ' (fevSourceProp) and the property on the other type whose value it shows
            ' (innerSourceProp).
            Dim fevSourceProp As PropertyInfo = CCO.Cache.GetPropertyInfoByIdFromCache(columnInfo.Prop.Source_id, columnInfo.Prop.Data_source)
            Dim innerSourceProp As PropertyInfo = CCO.Cache.GetPropertyInfoByIdFromCache(fevSourceProp.Data_source, columnInfo.Prop.Foreign_property)
            If innerSourceProp Is Nothing Then
              Throw New ApplicationException("Source for foreign property is not found.")
            End If
            ' The column temporarily takes the target property so the value is formatted by the
            ' target's data type; it is restored at the end of this iteration.
            columnInfo.AssignAnotherProp(innerSourceProp)
            Dim fevSourceID As SelectedColumnInfo = Nothing
            Dim fevPerms As SelectedColumnInfo = Nothing
            ' Finds the first permission column and the first value column of the source property.
            ' Both were ensured by GetSelectSql and GenerateColumnsInfo.
            For Each column As SelectedColumnInfo In allColumnsInfo
              If (String.Equals(column.Prop.Id, fevSourceProp.Id, StringComparison.Ordinal)) Then
                If (column.Flag = SelectedColumnInfo.Flags.Permission AndAlso fevPerms Is Nothing) Then
                  fevPerms = column
                ElseIf (column.Flag = SelectedColumnInfo.Flags.Value AndAlso fevSourceID Is Nothing) Then
                  fevSourceID = column
                End If
              End If
            Next
            ' Without both columns the foreign value's visibility cannot be judged, so the row
            ' fails with an exception.
            If fevSourceID Is Nothing OrElse fevPerms Is Nothing Then
              Throw New ApplicationException(
                "Source property should be specified in SELECT clause for every selected foreign property.")
            End If
            ' When the source reference is set and its permission value is "0", the foreign
            ' property becomes an empty element with is_null="0" instead of its value.
            If Not IsDBNull(rs(fevSourceID.Index)) AndAlso Not IsDBNull(rs(fevPerms.Index)) _
               AndAlso String.Equals(CStr(rs(fevPerms.Index)), "0", StringComparison.Ordinal) Then
              ' Setting new_data_tag here makes the normal value path below skip this column.
              new_data_tag = item.AppendChild(item.OwnerDocument.CreateElement(propName))

              XML.SetAttribute(new_data_tag, "is_null", "0")
            End If

          End If

          ' IsNotForReturn columns, which are added source properties, never produce output.
          If Not columnInfo.IsNotForReturn AndAlso new_data_tag Is Nothing Then
            If columnInfo.Flag = SelectedColumnInfo.Flags.Permission Then
              ' The permission value is read with 0 as the fallback, and the element written
              ' earlier for the same property is looked up.
              Dim tmpNOACCESS = CInt(rs(columnInfo.Index, 0))
              new_prop_tags.TryGetValue(propName, new_data_tag)

              ' 0 empties the element and marks it is_null="0", 1 marks it discover-only, and 9
              ' leaves it unchanged.
              Select Case tmpNOACCESS
                ' A value already marked is_null="1" keeps that mark, so a real NULL is never
                ' shown as hidden.
                Case 0
                  If new_data_tag IsNot Nothing AndAlso
                     Not String.Equals(XML.GetAttribute(new_data_tag, "is_null"), "1", StringComparison.Ordinal) Then
                    new_data_tag.RemoveAll()
                    XML.SetAttribute(new_data_tag, "is_null", "0")
                  End If
                Case 9
                ' Discover-only on the id column marks the whole Item, while on other properties
                ' only the property element is marked.
                Case 1
                  If String.Equals("id", propName, StringComparison.Ordinal) Then
                    item.SetAttribute("discover_only", "1")
                  End If
                  If Not new_data_tag Is Nothing Then
                    XML.SetAttribute(new_data_tag, "discover_only", "1")
                  End If
              End Select
            ElseIf Not String.IsNullOrEmpty(propName) AndAlso Not columnInfo.Prop.Data_type = InnovatorDataType.federated_ AndAlso columnInfo.Flag = SelectedColumnInfo.Flags.Value Then
              ' Only Value columns with a name reach this point; federated properties were never
              ' selected.
              Dim propIdx As Integer = columnInfo.Index
              Dim data_tag_value As Object = rs(propIdx)
              ' NULL values are skipped when the request had no select attribute. With any select,
              ' "*" included, they appear as empty elements with is_null="1".
              Dim valueIsNull As Boolean = IsDBNull(data_tag_value)
              'Do not add DB NULL values to the XML if the client doesn't pass a select attribute;
              'such a client asks for all non-null values only
              If Not valueIsNull OrElse Not selectIsEmpty Then
                ' Translation properties get their element from the property itself, and
                ' everything else gets a plain element named after the property.
                Dim data_tag As XmlElement
                If columnInfo.Prop.Is_translation Then
                  data_tag = columnInfo.Prop.XmlElement(item, False)
                Else
                  data_tag = outDom.CreateElement(propName)
                End If
                Dim data_tag_type As InnovatorDataType = columnInfo.Prop.Data_type

                ' For rows of the Property item type, data_source also gets a keyed_name
                ' attribute, chosen by the row's data_type. This is why data_type is added to the
                ' select when data_source is requested.
                If String.Equals("Property", ItemType.Name, StringComparison.Ordinal) AndAlso
                   String.Equals("data_source", propName, StringComparison.Ordinal) AndAlso Not valueIsNull AndAlso
                   Not String.IsNullOrEmpty(CStr(data_tag_value)) Then
                  ' data_type is read by column name, so it must be in the result set, which
                  ' GetItem_Implementation ensures.
                  Dim data_type As String = CStr(rs("data_type"))
                  Dim keyed_name As String = Nothing

                  ' List-like data types look the data source up as a list, sequences as a
                  ' sequence, and foreign as a single item of this same item type.
                  If String.Equals("list", data_type, StringComparison.Ordinal) OrElse
                     String.Equals("color list", data_type, StringComparison.Ordinal) OrElse
                     String.Equals("filter list", data_type, StringComparison.Ordinal) OrElse
                     String.Equals("mv_list", data_type, StringComparison.Ordinal) Then
                    Dim listDef As ListInfo = CCO.Cache.GetListFromCache(data_tag_value.ToString(), CriteriaType.Id)
                    If listDef IsNot Nothing Then
                      keyed_name = listDef.KeyedName
                    End If
                  ElseIf String.Equals("sequence", data_type, StringComparison.Ordinal) Then
                    Dim seqInfo As SequenceInfo = CCO.Cache.GetSequenceInfoFromCache(data_tag_value.ToString())
                    keyed_name = seqInfo.KeyedName
                  ElseIf String.Equals("foreign", data_type, StringComparison.Ordinal) Then
                    ' The single item is read through the cache layer into a temporary document,
                    ' and its keyed_name is copied when found.
                    Dim itemTypeDom As XmlDocument = New XmlDocument()
                    CCO.Cache.GetSingleItem(ItemType.Name, data_tag_value.ToString(), itemTypeDom)
                    Dim itemTypeXml As XmlElement = CCO.XML.GetNotNullResponseItem(itemTypeDom)
                    If Not itemTypeXml Is Nothing Then
                      keyed_name = CCO.XML.GetItemProperty(itemTypeXml, "keyed_name")
                    End If
                  End If
                  If (Not String.IsNullOrEmpty(keyed_name)) Then
                    data_tag.SetAttribute("keyed_name", keyed_name)
                  End If
                End If

                ' Formatting by data type: dates become local strings in the session time zone,
                ' decimals and floats use invariant culture, and multilingual text gets xml:lang.
                If valueIsNull Then
                  data_tag.SetAttribute("is_null", "1")
                ElseIf data_tag_type = InnovatorDataType.date_ Then
                  ' Append the date string to the tag
                  data_tag.InnerText = DateTimeConverter.ToLocalString(timezoneName, CDate(data_tag_value))
                ElseIf data_tag_type = InnovatorDataType.text_ _
                       OrElse data_tag_type = InnovatorDataType.string_ _
                       OrElse data_tag_type = InnovatorDataType.list_ _
                       OrElse data_tag_type = InnovatorDataType.color_list_ _
                       OrElse data_tag_type = InnovatorDataType.filter_list_ _
                       OrElse data_tag_type = InnovatorDataType.formatted_text_ Then
                  data_tag.InnerText = CStr(data_tag_value)
                ElseIf data_tag_type = InnovatorDataType.decimal_ Then
                  ' Invariant culture keeps "." as the separator whatever the server culture, so
                  ' 3.50 is written as "3.50".
                  data_tag.InnerText = CDec(data_tag_value).ToString(CultureInfo.InvariantCulture.NumberFormat)
                ElseIf data_tag_type = InnovatorDataType.float_ Then
                  ' The "R" format writes a double that parses back to the same value.
                  data_tag.InnerText = CDbl(data_tag_value).ToString("R", CultureInfo.InvariantCulture.NumberFormat)
                ElseIf data_tag_type = InnovatorDataType.ml_string_ Then
                  ' The language comes from the session for foreign values, since they have no
                  ' lang_code column, and otherwise from the "<name>$lang_code" column added in
                  ' GetSelectSql.
                  data_tag.InnerText = CStr(data_tag_value)
                  Dim lang_attr As XmlAttribute = data_tag.OwnerDocument.CreateAttribute("xml:lang",
                                                                                     "http://www.w3.org/XML/1998/namespace")
                  ' propInfo still holds the original foreign property, although columnInfo.Prop
                  ' now points at the target.
                  If propInfo.Data_type = InnovatorDataType.foreign_ Then
                    lang_attr.InnerText = sessionContext.GetLanguageCode()
                  Else
                    lang_attr.InnerText = CStr(rs(String.Format(CultureInfo.InvariantCulture, "{0}$lang_code", propName)))
                  End If
                  data_tag.SetAttributeNode(lang_attr)
                ElseIf data_tag_type = InnovatorDataType.mv_list_ Then
                  ' Multi-value lists stay raw text unless a sub-select or expand asks for them.
                  ' Then the list's MVList turns the stored text into child nodes, with "*" as the
                  ' select when none was given.
                  If String.IsNullOrEmpty(columnInfo.SubSelectList) AndAlso Not do_expand Then
                    data_tag.InnerText = CStr(data_tag_value)
                  Else
                    Dim selListParam As String = "*"
                    If Not String.IsNullOrEmpty(columnInfo.SubSelectList) Then
                      selListParam = columnInfo.SubSelectList
                    End If
                    ' The nodes are imported into the output document one by one, in the order
                    ' returned.
                    Dim splValues As XmlNode() = CCO.Cache.GetListFromCache(columnInfo.Prop.Data_source, CriteriaType.Id).MVList.ConvertToXmlNodes(CStr(data_tag_value), selListParam, CCO)
                    For i4 As Integer = 0 To splValues.Length - 1
                      data_tag.AppendChild(data_tag.OwnerDocument.ImportNode(splValues(i4), True))
                    Next
                  End If
                Else
                  data_tag.InnerText = CStr(data_tag_value)
                End If

                ' Fill the current_state's name attribute
                If String.Equals(propName, "current_state", StringComparison.Ordinal) AndAlso
                   Not String.IsNullOrEmpty(data_tag.InnerText) Then
                  ' current_state gets the life cycle state's name as an attribute when the state
                  ' is found in the cache.
                  Dim lcs = CCO.Cache.GetLCSFromCache_New(data_tag.InnerText)
                  If lcs IsNot Nothing Then
                    data_tag.SetAttribute("name", lcs.Name)
                  End If
                End If

                ' adds keyed_name and type attributes for item properties
                If Not data_tag_type = InnovatorDataType.md5_ Then
                  ' Item references take keyed_name and type from the next two result columns,
                  ' whose positions were fixed by GenerateColumnsInfo. Both are set only when the
                  ' keyed name is not empty.
                  If (data_tag_type = InnovatorDataType.item_ AndAlso Not String.IsNullOrEmpty(data_tag.InnerText)) Then
                    ' propIdx + 1 is the keyed-name column and propIdx + 2 the type-name column,
                    ' both read with an empty-string fallback.
                    Dim search As String = CStr(rs(propIdx + 1, ""))
                    Dim linkTypeName As String = CStr(rs(propIdx + 2, ""))
                    If (Not String.IsNullOrEmpty(search)) Then
                      data_tag.SetAttribute("keyed_name", search)
                      data_tag.SetAttribute("type", linkTypeName)
                      ' A reference to an ItemType, other than the id itself, also gets the
                      ' referenced type's name from the cache.
                      If String.Equals(linkTypeName, "ItemType", StringComparison.Ordinal) AndAlso
                         Not String.Equals(propName, "id", StringComparison.Ordinal) Then
                        Dim itemType2 = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, data_tag.InnerText)
                        If itemType2 IsNot Nothing Then
                          data_tag.SetAttribute("name", itemType2.Name)
                        End If
                      End If
                    End If
                  End If
                  ' md5 values never reach here. Every other value element is appended and
                  ' recorded so a later permission column can adjust it.
                  item.AppendChild(data_tag)
                  new_prop_tags(propName) = data_tag
                End If
              End If
            End If
          End If
          ' Puts the foreign property back on the column, since the same column objects are reused
          ' for every row and by the caller afterwards.
          If propInfo.Data_type = InnovatorDataType.foreign_ AndAlso columnInfo.Flag = SelectedColumnInfo.Flags.Value Then
            columnInfo.AssignAnotherProp(propInfo)
          End If
        Next
        ' Types used in a polymorphic type get an itemtype property holding their own type id, so
        ' callers can tell concrete types apart.
        If ItemType.Is_used_in_polymorphic Then
          CCO.XML.SetItemProperty(item, "itemtype", ItemType.Id)
        End If

        ' Advances to the next row; the loop stops at the end of the result set.
        rs.MoveNext()
      End While

      Return item_borders
    End Function

    ' Parameters :
    ' -> maxGeneration. Whether only the current generation of versionable items is returned.
    ' -> ForceIgnorePermissions. Skips the permission check of the query.
    Private Sub GetItem_Implementation(ByRef criteria_item As XmlElement, maxGeneration As Boolean, curLevel As Integer, maxLevel As Integer, ForceIgnorePermissions As Boolean, ByRef outDom As XmlDocument)

      ' The level guard: once curLevel reaches maxLevel nothing is fetched and the output is
      ' emptied. GetSingleItem passes -1 and 0, so it always gets past this check.
      If curLevel >= maxLevel Then
        outDom.RemoveAll()
        Return
      End If

      Dim column As SelectedColumnInfo
      Dim do_expand As Boolean
      Dim childOfCriteriaNode As XmlElement
      ' The criteria are imported into a private document, so the changes made below (condition
      ' attributes, source_id, sub-selects) never touch the caller's element.
      Dim criteriaDom As XmlDocument = CreateXMLDocument()
      childOfCriteriaNode = CType(criteriaDom.AppendChild(criteriaDom.ImportNode(criteria_item, True)), XmlElement)
      Dim workDom As XmlDocument = CreateXMLDocument()
      ' A second copy is kept untouched for the polymorphic path, which re-issues the request with
      ' a different type name.
      Dim origCriteria As XmlDocument = CreateXMLDocument()

      ' The item type is resolved from the criteria element's type information through the cache.
      Dim currentItemType = CCO.Cache.GetItemTypeFromCache(childOfCriteriaNode)

      origCriteria.AppendChild(origCriteria.ImportNode(CCO.XML.GetNotNullRequestItem(criteriaDom), True))
      Dim origItem As XmlElement = CCO.XML.GetNotNullRequestItem(origCriteria)

      Dim db = Me.InnDatabase
      Dim params = New InnovatorDBCommandParameterCollection()
      Dim itemId As String = origItem.GetAttribute("id")
      ' For a polymorphic type with one known id, the concrete type is looked up and the whole
      ' request is re-run under that type. Without such an id, the polymorphic table itself is
      ' queried below.
      If currentItemType.Implementation_type = ImplementationType.Polymorphic Then
        'Find the concrete item type of the item and get the item with its own type
        Dim candidateID As String = itemId

        ' The id may come from the attribute or from a non-empty <id> child with no condition or
        ' condition="eq"; "in" lists do not qualify.
        If (String.IsNullOrEmpty(candidateID)) Then
          Dim idNode = origItem.SelectSingleNode("id[string(.)!='' and (not(@condition) or @condition='eq')]")
          If idNode IsNot Nothing Then
            candidateID = idNode.InnerText
          End If
        End If

        ' A one-row lookup in the polymorphic table supplies the concrete type id.
        If (Not String.IsNullOrEmpty(candidateID)) Then
          Dim itemTypeSql = "SELECT itemtype FROM " & db.GetTableName(currentItemType) & " WHERE id = @id"
          params.Clear()
          params.Add("@id", InnovatorDataType.item_, candidateID)
          Dim rs = db.ExecuteSelectCommand(itemTypeSql, params)
          'Item doesn't exist
          If rs.Eof Then
            ' A missing row is a fault only at top level; nested calls just return without adding
            ' anything.
            If (curLevel = -1) Then
              SetNoItemsFoundFaultCode(outDom, currentItemType.Name, childOfCriteriaNode)
            End If
            Exit Sub
          End If
          ' The concrete type is found by the id stored in the itemtype column.
          Dim newItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, CStr(rs("itemtype", Nothing)))
          origItem.SetAttribute("type", newItemType.Name)
          ' The re-run goes through the public GetItem, so levels and current-generation mode are
          ' taken again from the request attributes, not from this call's arguments.
          CCO.GetItem.GetItem(origCriteria, outDom)
          If XML.HasAnyFault(outDom) Then
            'If it's a real error we stop processing
            Exit Sub
          End If
          ' Only the first Result/Item receives the itemtype property, with its typeId as the
          ' value.
          Dim newResultDom As XmlNode = outDom.SelectSingleNode(
            "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")
          If newResultDom IsNot Nothing Then
            newResultDom.AppendChild(outDom.CreateElement("itemtype")).InnerText =
              XML.GetAttribute(newResultDom, "typeId")
          End If
          Exit Sub
        End If
      End If
      Dim mainTableName As String = InnDatabase.GetTableName(currentItemType)
      'the onGet server event may replace the standard logic
      If CCO.ApplyItem.ExecuteOnXxxServerEvent(criteriaDom, currentItemType.Id, "onGet", outDom) Then
        ' onGet returning True means it has already put the complete answer into outDom, so the
        ' standard query is skipped.
        Exit Sub
      End If
      Dim IDList As String = childOfCriteriaNode.GetAttribute("idlist")
      ' serverEvents="0" disables onBeforeGet and onAfterGet; onGet has already run regardless.
      Dim processServerEvents As Boolean =
        Not (childOfCriteriaNode.GetAttribute("serverEvents") = "0")
      ' A failed onBeforeGet puts its own output in place of the response and stops the query.
      If processServerEvents AndAlso
         Not CCO.ApplyItem.ExecuteServerEvent(criteriaDom, workDom, currentItemType.Id,
                                              "onBeforeGet") Then
        XML.CopyXmlDocument(outDom, workDom)
        Exit Sub
      End If

      Dim do_expandRelated As Boolean

      ' expand is on only for "1", while related_expand is on unless it is exactly "0".
      do_expand = String.Equals(childOfCriteriaNode.GetAttribute("expand"), "1", StringComparison.Ordinal)
      ' Together these decide whether item-valued properties are replaced by the items they refer
      ' to, as done after the rows are read.
      do_expandRelated = Not String.Equals(childOfCriteriaNode.GetAttribute("related_expand"), "0", StringComparison.Ordinal)

      'if stdProps="0", only real properties are returned
      Dim onlyRealProperties = String.Equals(childOfCriteriaNode.GetAttribute("stdProps"), "0", StringComparison.Ordinal)

      ' Both attribute spellings are accepted, and orderBy wins when both are present.
      Dim orderBy As String = childOfCriteriaNode.GetAttribute("orderBy")
      If (String.IsNullOrEmpty(orderBy)) Then
        orderBy = childOfCriteriaNode.GetAttribute("order_by")
      End If
      ' Multilingual property names in the order and where texts are mapped to real columns before
      ' the SQL is built.
      orderBy = I18NHelper.TransformWhereOrOrderByClause(currentItemType.Id, orderBy, True)
      Dim strWhereAttr = I18NHelper.TransformWhereOrOrderByClause(currentItemType.Id,
                                                                  childOfCriteriaNode.GetAttribute("where"), False)

      'a constraint on an explicit generation disables the max generation filter
      If (Not String.IsNullOrEmpty(CCO.XML.GetItemProperty(childOfCriteriaNode, "generation"))) Then
        ' Asking for a specific generation makes historical rows reachable, which the is_current
        ' filter would otherwise hide.
        maxGeneration = False
      End If

      ' maxRecords follows the same parsing rules as levels; an empty value means -1, which is
      ' unlimited.
      Dim strMaxRecords As String = childOfCriteriaNode.GetAttribute("maxRecords")
      Dim maxRecordsToGet As Integer
      If (String.IsNullOrEmpty(strMaxRecords)) Then
        ' -1 is the sentinel checked later before any row limit is applied.
        maxRecordsToGet = -1
      Else
        Try
          maxRecordsToGet = CInt(strMaxRecords)
        Catch ex As OverflowException
          maxRecordsToGet = Int32.MaxValue
        End Try
      End If

      Dim config_path As String = childOfCriteriaNode.GetAttribute("config_path")
      Dim select_att_value As String = childOfCriteriaNode.GetAttribute("select")
      ' The empty test runs before "*" is cleared, so select="*" still counts as an explicit
      ' select and NULL values are written with is_null="1".
      Dim isSelectAttributeEmpty As Boolean = String.IsNullOrEmpty(select_att_value)
      ' "*" then behaves like no select when choosing columns, so every property is selected.
      If select_att_value = "*" Then
        select_att_value = ""
      End If
      Dim source_id As String = childOfCriteriaNode.GetAttribute("source_id")
      Dim relationship_type As String = childOfCriteriaNode.GetAttribute("relationship_type")

      ' language selects translation columns: "*" takes every language, otherwise a comma list of
      ' codes is matched against the cached language list, and the matching language ids are
      ' collected.
      Dim userLanguageCode As String = childOfCriteriaNode.GetAttribute("language")
      Dim i18nLanguageIds As New ArrayList()
      If Not String.IsNullOrEmpty(userLanguageCode) Then
        Dim getAllLanguages = False
        If userLanguageCode = "*" Then
          getAllLanguages = True
        End If
        ' Codes are compared exactly, so " de" with a leading space matches nothing.
        Dim ltp() As String = Split(userLanguageCode, ",")
        Dim languages = CCO.Cache.GetLanguagesListFromCache()

        ' Each cached language is tested once and added once, so repeated codes in the request do
        ' not duplicate ids.
        For Each langInf As LanguagesList.LanguageInfo In languages
          Dim getCurrentLanguage = getAllLanguages
          If Not getCurrentLanguage Then
            For idx As Integer = 0 To ltp.Length - 1
              If langInf.Code = ltp(idx) Then
                getCurrentLanguage = True
                Exit For
              End If
            Next
          End If
          If getCurrentLanguage Then
            i18nLanguageIds.Add(langInf.Id)
          End If
        Next
      End If

      'data_type is needed to calculate the keyed name of data_source
      If _
        (String.Equals(currentItemType.Name, "Property", StringComparison.Ordinal) AndAlso Not isSelectAttributeEmpty AndAlso
         select_att_value.IndexOf("data_source", StringComparison.Ordinal) > -1 AndAlso
         select_att_value.IndexOf("data_type", StringComparison.Ordinal) = -1) Then
        ' data_type is appended whenever "data_source" occurs anywhere in the select text and
        ' "data_type" does not.
        select_att_value = select_att_value & ",data_type"
      End If

      ' Decides which relationship types are fetched for each found item.
      Dim relshipTypes2SelectArr As New List(Of ConfigPathElement)
      ' Without config_path, every relationship type whose source is this item type is fetched,
      ' with no sub-select.
      If (String.IsNullOrEmpty(config_path)) Then
        Dim relTypes = CCO.Cache.GetRelTypesListFromCache(currentItemType.Id, False)
        For i As Integer = 0 To relTypes.Count - 1
          Dim relShipItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relTypes(i).Relationship_id)
          relshipTypes2SelectArr.Add(New ConfigPathElement(relShipItemTypeInfo.Name, "", "", ""))
        Next
      Else
        ' config_path and select split on "|" in parallel. Each path element is
        ' "Type/sub-config-path", and the matching select element is "select/sub-select".
        Dim configPathElements As String() = Split(config_path, "|")
        Dim selAttrList As String() = Split(select_att_value, "|")
        For i As Integer = 0 To configPathElements.Length - 1
          ' Splitting at most twice keeps any later "/" inside the sub config path.
          Dim configPathElemParts = Split(configPathElements(i), "/", 2)
          Dim typeName As String = configPathElemParts(0).Trim()
          Dim selAtrStr As String = ""
          Dim configPathElement_4SubConfigPath As String = ""
          Dim selectAtr_4SubConfigPath As String = ""
          If (configPathElemParts.Length > 1) Then
            selAtrStr = configPathElemParts(1).Trim()
          End If
          Dim typeITI As ItemTypeInfo = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Name, typeName)

          ' Example: config_path ".|Part BOM" with select "name|quantity". The "." element makes
          ' this item's select "name", and Part BOM gets Subselect "quantity". The parallel split
          ' applies only when both have the same number of elements, more than one.
          If configPathElements.Length = selAttrList.Length AndAlso configPathElements.Length > 1 Then
            configPathElemParts = Split(selAttrList(i), "/", 2)
            configPathElement_4SubConfigPath = configPathElemParts(0)
            If configPathElemParts.Length > 1 Then
              selectAtr_4SubConfigPath = configPathElemParts(1).Trim()
            End If

            ' "." stands for the current item: its select element replaces the whole select
            ' attribute, and it is never treated as a relationship type.
            If (typeName = ".") Then
              select_att_value = configPathElement_4SubConfigPath
              typeITI = Nothing
            End If
          End If

          ' Names that are not item types are ignored without a fault.
          If (Not typeITI Is Nothing) Then
            Dim relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, typeITI.Id, True)
            ' A relationship type is kept only when its source is this item type or is
            ' unspecified, so config paths cannot pull in relationships of other types.
            If (relTypeInfo.Source_id = currentItemType.Id OrElse String.IsNullOrEmpty(relTypeInfo.Source_id)) Then
              relshipTypes2SelectArr.Add(
                New ConfigPathElement(typeName, configPathElement_4SubConfigPath, selAtrStr, selectAtr_4SubConfigPath))
            End If
          End If
        Next
      End If

      'Parse the "select" attribute to allow for sub-selects...
      '=========================================================================================
      Dim subSelectList As SubSelect() = {}

      ' Parses "a, b(x, y)" into names with sub-select texts. "#" is reserved internally, so it is
      ' rejected in the input.
      If (Not String.IsNullOrEmpty(select_att_value)) Then
        ' Allowing "#" would let user text pass for an encoded comma and change how the list is
        ' split.
        If select_att_value.IndexOf("#", StringComparison.Ordinal) > -1 Then
          Throw New ArgumentException("# symbol is not allowed in select attribute.")
        End If
        Dim tmpSubSelectList = New List(Of SubSelect)
        Dim parenthesesCount As Integer = 0

        'suppress all whitespace to make parsing a little bit easier
        Dim noSpaceSelectAttr As New StringBuilder()
        ' Spaces are dropped, and commas inside parentheses become "#". "name,
        ' related_id(keyed_name, name)" becomes "name,related_id(keyed_name#name)".
        For i As Integer = 0 To select_att_value.Length - 1
          Dim ch As String = CStr(select_att_value.Chars(i))
          If String.Equals(ch, "(", StringComparison.Ordinal) Then
            parenthesesCount += 1
          ElseIf String.Equals(ch, ")", StringComparison.Ordinal) Then
            parenthesesCount -= 1
          End If
          ' parenthesesCount tracks nesting depth, so commas at any depth inside parentheses are
          ' protected.
          If String.Equals(ch, ",", StringComparison.Ordinal) AndAlso parenthesesCount > 0 Then
            ch = "#"
          End If
          If Not String.Equals(ch, " ", StringComparison.Ordinal) Then
            noSpaceSelectAttr.Append(ch)
          End If
        Next
        select_att_value = noSpaceSelectAttr.ToString()

        ' Only top-level commas remain, so this split yields one entry per selected property.
        Dim columnNameParts() As String = Split(select_att_value, ",")
        For i As Integer = 0 To columnNameParts.Length - 1
          ' The entry splits at the first "(": "related_id(keyed_name#name)" gives "related_id"
          ' and "keyed_name#name)".
          Dim parts() As String = Split(columnNameParts(i), "(", 2)
          Dim name As String = parts(0)
          Dim subSelect As String = ""
          If parts.Length > 1 Then
            subSelect = parts(1)
            ' The trailing ")" is removed and "#" turned back into commas, giving the sub-select
            ' "keyed_name,name".
            subSelect = subSelect.Substring(0, subSelect.Length - 1)
            subSelect = subSelect.Replace("#", ",")
          End If
          tmpSubSelectList.Add(New SubSelect(name, subSelect))
        Next
        ' An empty parse leaves subSelectList empty, which below means every property is selected.
        If tmpSubSelectList.Count > 0 Then subSelectList = tmpSubSelectList.ToArray
      End If
      '=========================================================================================

      'Get the Item type info
      Dim propeperties As PropertiesList = currentItemType.GetProperties(CCO)

      Dim xmlcond As String
      ' Property criteria are built only when there is no id attribute and no idlist, so child
      ' elements are ignored for lookups by id. IDList is an empty string when missing, so .Length
      ' works.
      Dim itemId_4iidd As String = childOfCriteriaNode.GetAttribute("id")

      xmlcond = ""
      Dim dbCmdParams As New InnovatorDBCommandParameterCollection()
      If String.IsNullOrEmpty(itemId_4iidd) AndAlso IDList.Length = 0 Then
        xmlcond = GetCondition(childOfCriteriaNode, propeperties, "and", mainTableName, dbCmdParams)
      End If

      ' Chooses the columns to select, each paired with its sub-select text.
      Dim a_columns_info As New List(Of SelectedColumnInfo)
      For Each pInfo As PropertyInfo In propeperties
        Dim prSubSelect As String = ""
        Dim add As Boolean
        ' With a select list, a property is taken only when named, or when it is a translation of
        ' a named multilingual property in a requested language.
        If subSelectList.Length > 0 Then
          add = False
          For i As Integer = 0 To subSelectList.Length - 1
            Dim item0 As SubSelect = subSelectList(i)
            If String.Equals(item0.Name, pInfo.Name, StringComparison.Ordinal) OrElse
               (pInfo.Is_translation AndAlso String.Equals(item0.Name, pInfo.Ml_prop_name, StringComparison.Ordinal) AndAlso
                i18nLanguageIds.IndexOf(pInfo.Lang_id) > -1) Then
              ' With no languages requested, a translation whose name equals its multilingual name
              ' is not taken by that entry; Continue For moves on to the next select entry.
              If (i18nLanguageIds.Count = 0 AndAlso pInfo.Is_translation AndAlso
                  String.Equals(pInfo.Name, pInfo.Ml_prop_name, StringComparison.Ordinal)) Then
                Continue For
              End If
              add = True
              prSubSelect = item0.Subselect
              Exit For
            End If
          Next
        Else
          ' Without a select list, every property is taken except the cases below.
          add = True
          ' stdProps="0" drops system properties of item data type.
          If (onlyRealProperties) Then
            add = (Not pInfo.Is_System OrElse Not pInfo.Data_type = InnovatorDataType.item_)
          End If

          ' Translation columns appear only for requested languages. language="de" adds the German
          ' translations.
          If pInfo.Is_translation AndAlso Not i18nLanguageIds.Contains(pInfo.Lang_id) Then
            add = False
          End If

          ' When languages were requested, the multilingual columns themselves are dropped, and
          ' their translations take their place.
          If i18nLanguageIds.Count > 0 AndAlso pInfo.Data_type = InnovatorDataType.ml_string_ Then
            add = False
          End If
        End If

        ' id is always selected, since every result Item needs it.
        If String.Equals(pInfo.Name, "id", StringComparison.Ordinal) Then
          'always select Id column
          add = True
        End If
        ' md5 columns are never selected, whatever the select says.
        If (pInfo.Data_type = InnovatorDataType.md5_) Then
          'skip this property as we can use only value that came from CLOB field
          add = False
        End If
        If (add) Then
          column = New SelectedColumnInfo(pInfo, SelectedColumnInfo.Flags.Value)
          column.SubSelectList = prSubSelect
          a_columns_info.Add(column)
        End If
      Next
      ' pagesize and page follow the same parse rules as levels: empty becomes 0 and an overflow
      ' becomes Int32.MaxValue.
      Dim pageSizeAttr = childOfCriteriaNode.GetAttribute("pagesize")
      Dim outputCounter As Integer = 0
      Dim totalNumberOfRecords As Integer = -1
      Dim pageCount As Integer = 1
      Dim pageSize As Integer
      Dim page As Integer
      ' A page size of 0 means no paging.
      If String.IsNullOrEmpty(pageSizeAttr) Then
        pageSize = 0
      Else
        Try
          pageSize = CInt(pageSizeAttr)
        Catch ex As OverflowException
          pageSize = Int32.MaxValue
        End Try
      End If

      If String.IsNullOrEmpty(childOfCriteriaNode.GetAttribute("page")) Then
        page = 0
      Else
        Try
          page = CInt(childOfCriteriaNode.GetAttribute("page"))
        Catch ex As OverflowException
          page = Int32.MaxValue
        End Try
      End If
      ' Paging applies only when both values are positive. A page without a page size still
      ' triggers the count query below.
      Dim IsPagedItems As Boolean = (pageSize > 0) AndAlso (page > 0)

      'Add permissions clause... filter out records we don't have permissions for
      Dim isForceIgnorePermissions As Boolean = ForceIgnorePermissions OrElse
                                                (currentItemType.Is_dependent AndAlso
                                                 currentItemType.IsRelationshipAndUseSrcAccess)
      ' Both count statements are filled in by GetSelectSql through ByRef parameters.
      Dim sqlCount As String = ""
      Dim sqlCount2ShowPermsWarning As String = ""

      ' Passes the parsed request. orderBy may come back rewritten and is then used by the paging
      ' call.
      Dim sql As String = GetSelectSql(
        currentItemType _
        , IDList _
        , itemId_4iidd _
        , xmlcond _
        , strWhereAttr _
        , maxGeneration _
        , childOfCriteriaNode.GetAttribute("queryType") _
        , childOfCriteriaNode.GetAttribute("queryDate") _
        , isForceIgnorePermissions _
        , source_id _
        , relationship_type _
        , a_columns_info _
        , dbCmdParams _
        , sqlCount _
        , sqlCount2ShowPermsWarning _
        , orderBy)

      Dim resultSet As InnovatorDataSet

      ' With a page requested, the count from the warning clause runs first. The returned items
      ' are later subtracted from it to give items_with_no_access_count.
      If page > 0 Then
        resultSet = db.ExecuteSelectCommand(sqlCount2ShowPermsWarning, dbCmdParams)
        totalNumberOfRecords = CInt(resultSet(0, 0))
      End If

      If (IsPagedItems) Then
        'get resultset, total record count and total page count
        resultSet = db.ExecutePageSelectByParams(sql, page, pageSize, orderBy, outputCounter, maxRecordsToGet, dbCmdParams, sqlCount)
        ' outputCounter receives the count from the paging call. Subtracting it leaves the number
        ' of matching items the user is not shown.
        totalNumberOfRecords -= outputCounter
        If pageSize > 0 Then
          ' With maxRecords the item count is capped. Reaching the cap sets the no-access count to
          ' 0, because the count can no longer be compared meaningfully. Example: 120 items with
          ' maxRecords 100 gives itemmax 100.
          If maxRecordsToGet <> -1 Then
            If outputCounter > maxRecordsToGet Then
              outputCounter = maxRecordsToGet
            End If
            If outputCounter >= maxRecordsToGet Then
              totalNumberOfRecords = 0
            End If
          End If
          ' The page count rounds up: 23 items with page size 10 give 2 full pages plus one, which
          ' is 3.
          pageCount = outputCounter \ pageSize
          'Page count is incremented if total item count is on a page break
          If (outputCounter Mod pageSize) > 0 Then
            pageCount = pageCount + 1
          End If
        End If

        ' The page is clamped into 1..pageCount, so an empty result still reports page 1.
        If page > pageCount Then
          page = pageCount
        End If
        If page < 1 Then
          page = 1
        End If
      Else
        'get resultset, restricting the amount of records
        If (maxRecordsToGet > -1) Then
          ' Without paging, a maxRecords limit is added to the SQL by the database helper.
          sql = db.LimitSelectRows(sql, maxRecordsToGet, dbCmdParams)
        End If
        ' The non-paged query runs once with all parameters gathered so far.
        resultSet = db.ExecuteSelectCommand(sql, dbCmdParams)
        ' When the row limit was hit and a total is known, the accessible count from sqlCount
        ' decides. An accessible count at or above the limit gives 0; otherwise that count is
        ' subtracted from the total.
        If totalNumberOfRecords > -1 AndAlso resultSet.RowsNumber = maxRecordsToGet Then
          Dim count As InnovatorDataSet = db.ExecuteSelectCommand(sqlCount, dbCmdParams)
          ' The variable is named noAccessCount, but it holds the value read from sqlCount.
          Dim noAccessCount As Integer = CInt(count(0))
          If noAccessCount >= maxRecordsToGet Then
            totalNumberOfRecords = 0
          Else
            totalNumberOfRecords -= noAccessCount
          End If
        Else
          ' When the limit was not hit, the returned rows are subtracted from the total directly.
          totalNumberOfRecords -= resultSet.RowsNumber
        End If
      End If

      ' An empty result is a fault only at top level, and the no-access count is attached to it.
      ' Nested levels simply return without adding anything.
      If resultSet.Eof AndAlso curLevel = -1 Then
        SetNoItemsFoundFaultCode(outDom, currentItemType.Name, childOfCriteriaNode)
        If totalNumberOfRecords > -1 Then
          XML.SetMessage(outDom, "items_with_no_access_count", totalNumberOfRecords.ToString(CultureInfo.InvariantCulture))
        End If
        Exit Sub
      End If

      Dim data_tag_item As XmlElement

      ' Builds the result Items; from here on data_tag_item is the Result element.
      data_tag_item = GetItem_Implementation_CreateXmlDom(currentItemType, resultSet, a_columns_info, do_expand _
       , isSelectAttributeEmpty, outDom)

      'handle properties of type 'Item'
      For Each columnInfo As SelectedColumnInfo In a_columns_info
        ' Only returned Value columns of item data type with a data source can be expanded.
        If (columnInfo.IsNotForReturn) OrElse Not columnInfo.Flag = SelectedColumnInfo.Flags.Value OrElse
           Not columnInfo.Prop.Data_type = InnovatorDataType.item_ OrElse String.IsNullOrEmpty(columnInfo.Prop.Data_source) Then
          Continue For
        End If

        ' A reference is expanded only with expand="1", a sub-select on it, or an explicit
        ' <prop><Item action='get'> in the criteria. related_id is always a candidate.
        If Not do_expand AndAlso String.IsNullOrEmpty(columnInfo.SubSelectList) AndAlso
         childOfCriteriaNode.SelectSingleNode(columnInfo.Prop.Name & "/Item[@action = 'get']") Is Nothing AndAlso Not _
         String.Equals(columnInfo.Prop.Name, "related_id", StringComparison.Ordinal) Then
          ' We do not want the items of type "Item" to be loaded unless we look at "expand" items or unless
          ' we have a specific action="get" request in the mother item.
          Continue For
        End If
        ' related_expand="0" turns off every item expansion at this level, related_id included.
        If do_expandRelated AndAlso curLevel <= maxLevel Then
          'collect the ids of the referenced items
          Dim related_id_list As New List(Of String)
          ' Each distinct non-empty referenced id is fetched once for all items at this level.
          For Each relatedRelationship As XmlElement In data_tag_item.SelectNodes("Item")
            Dim related_id As String = columnInfo.Prop.GetValue(relatedRelationship)
            ' IndexOf on a list is linear, which is acceptable for the number of ids on one level.
            If String.IsNullOrEmpty(related_id) OrElse related_id_list.IndexOf(related_id) >= 0 Then _
              Continue For 'just skip empty ids or redundant
            ' With expand, an item that refers to itself is not fetched again.
            If do_expand AndAlso
               String.Equals(relatedRelationship.GetAttribute("id"), related_id, StringComparison.Ordinal) Then _
              Continue For
            related_id_list.Add(related_id)
          Next
          If (related_id_list.Count = 0) Then
            Continue For
          End If

          ' The shared work document is reset before each property's expansion request.
          workDom.LoadXml("<Empty />")
          ' A nested request in the criteria is cloned so its select and inner criteria apply;
          ' otherwise a bare Item is used.
          Dim expandNode As XmlElement = CType(childOfCriteriaNode.SelectSingleNode(columnInfo.Prop.Name & "/Item"), XmlElement)
          If expandNode Is Nothing Then
            expandNode = workDom.CreateElement("Item")
          Else
            expandNode = CType(expandNode.CloneNode(True), XmlElement)
          End If
          ' The referenced type comes from the property's data source.
          Dim embeddedType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, columnInfo.Prop.Data_source)
          expandNode.SetAttribute("type", embeddedType.Name)

          ' The ids go into an <id> child, so the nested call uses GetCondition. An id attribute
          ' would make it skip the property criteria.
          Dim new_Id_node As XmlElement = CType(expandNode.AppendChild(expandNode.OwnerDocument.CreateElement("id")),
                                                XmlElement)
          new_Id_node.InnerText = String.Join(",", related_id_list.ToArray())

          ' More than one id requires condition="in"; one id uses "eq".
          If related_id_list.Count > 1 Then
            new_Id_node.SetAttribute("condition", "in")
          End If

          ' A sub-select from the select attribute becomes the nested select unless the nested
          ' request already has one.
          If String.IsNullOrEmpty(expandNode.GetAttribute("select")) AndAlso Not String.IsNullOrEmpty(columnInfo.SubSelectList) Then
            expandNode.SetAttribute("select", columnInfo.SubSelectList)
          End If

          'obtain specific relationships data with a given config..
          Dim do_common_query As Boolean = True
          Dim sqlResult_newData = workDom.CreateElement("Item")

          ' For a polymorphic target, the ids are first grouped by concrete type, so the nested
          ' calls query concrete tables directly.
          If embeddedType.Implementation_type = ImplementationType.Polymorphic Then
            ' The recursive GetItem would kick in for concrete item Types and therefore we want
            ' concrete Ids so the recursive GetItem does not launch another ID-to-ItemType query.
            Dim ids As String() = GetDifItemTypeIdList(embeddedType, related_id_list.ToArray())

            ' With several concrete types, each type is queried with the full id list, and the
            ' result Items are gathered under a detached Item element.
            If (ids.Count() > 1) Then
              For idx As Integer = 0 To ids.Length - 1
                Dim tmp_type As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, ids(idx))
                expandNode.SetAttribute("type", tmp_type.Name)
                ' The level pair is passed unchanged; the nested call therefore uses the same
                ' budget as this level.
                CallGetItemAndDoNotIgnorePermissions(expandNode, workDom, curLevel, maxLevel, False)
                do_common_query = False
                Dim newData As XmlNodeList =
                  workDom.SelectNodes(
                    "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")
                For Each resultNode As XmlNode In newData
                  ' AppendChild within the same document moves the nodes, so each type's results
                  ' are kept before the next query reloads workDom.
                  sqlResult_newData.AppendChild(resultNode)
                Next
              Next
            Else
              ' With exactly one concrete type the request is just retyped, and the common query
              ' below runs once.
              Dim tmp_type As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, ids(0))
              expandNode.SetAttribute("type", tmp_type.Name)
            End If
          End If

          ' The common query covers non-polymorphic targets and polymorphic targets with a single
          ' concrete type.
          If do_common_query Then
            CallGetItemAndDoNotIgnorePermissions(expandNode, workDom, curLevel, maxLevel, False)
          End If

          ' A non-zero fault from an expansion replaces the whole output and stops processing.
          If (XML.HasNonZeroFault(workDom)) Then
            ' return the error object that came from the server
            outDom = workDom
            Return
          End If

          Dim nodes As XmlNodeList
          ' The results come either from the Result of workDom or from the gathered per-type
          ' Items.
          If do_common_query Then
            nodes =
              workDom.SelectNodes(
                "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")
          Else
            nodes = sqlResult_newData.SelectNodes("/Item")
          End If

          ' References whose id has no returned item, because of permissions or absence, keep
          ' their plain id text.
          If (nodes.Count > 0) Then
            ' Maps item id to its position among the results; a duplicate id keeps the last
            ' position.
            Dim related_ids As New Dictionary(Of String, Integer)(nodes.Count)
            For i As Integer = 0 To nodes.Count - 1
              related_ids(XML.GetAttribute(nodes.Item(i), "id")) = i
            Next
            ' Each reference element is replaced by a copy of its item, so items pointing at the
            ' same target each get their own copy.
            Dim references = data_tag_item.SelectNodes("Item/" & columnInfo.Prop.Name)
            For i As Integer = 0 To references.Count - 1
              Dim reference As XmlNode = references(i)
              Dim value As String = reference.InnerText
              If String.IsNullOrEmpty(value) Then
                Continue For
              End If
              Dim index As Integer
              ' The reference's text is cleared before the item is appended, so the element holds
              ' the nested Item instead of the id.
              If related_ids.TryGetValue(value, index) Then
                reference.InnerText = ""
                reference.AppendChild(reference.OwnerDocument.ImportNode(nodes.Item(index), True))
              End If
            Next
          End If
        End If
      Next
      ' ******************** "GET RELATIONSHIPS" SECTION ************************

      GetItem_Implementation_ProcessRelationships(
        childOfCriteriaNode _
        , data_tag_item _
        , do_expand _
        , do_expandRelated _
        , curLevel _
        , maxLevel _
        , relshipTypes2SelectArr _
        , outDom)

      ' Paging attributes go only on top-level items, and only when paging was requested.
      If curLevel = -1 Then
        ' Add the paging info when we're at the Top-level call.
        Dim items_node As XmlNode = outDom.SelectSingleNode(
          "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result")
        If items_node IsNot Nothing Then

          ' Every item receives the same page, pagemax and itemmax values.
          If IsPagedItems Then
            Dim page_as_str As String = page.ToString(CultureInfo.InvariantCulture)
            Dim pageNum_as_str As String = pageCount.ToString(CultureInfo.InvariantCulture)
            Dim itemCount_as_str As String = outputCounter.ToString(CultureInfo.InvariantCulture)
            Dim items_in_list As XmlNodeList = items_node.SelectNodes("./Item")

            For Each item_in_list As XmlElement In items_in_list
              item_in_list.SetAttribute("page", page_as_str)
              item_in_list.SetAttribute("pagemax", pageNum_as_str)
              item_in_list.SetAttribute("itemmax", itemCount_as_str)
            Next
          End If
        End If
      End If

      ' The no-access count message is written on success as well, but only when a count query
      ' ran.
      If totalNumberOfRecords > -1 Then
        XML.SetMessage(outDom, "items_with_no_access_count", totalNumberOfRecords.ToString(CultureInfo.InvariantCulture))
      End If

      ' onAfterGet may replace the response. A failure, or a non-zero fault in its output, makes
      ' its output the response.
      If processServerEvents Then
        If Not CCO.ApplyItem.ExecuteServerEvent(outDom, workDom, currentItemType.Id, "onAfterGet") Then
          outDom = workDom
          Exit Sub
        End If
        If XML.HasNonZeroFault(workDom) Then
          outDom = workDom
          Exit Sub
        End If
      End If

      ' Place all stuff to a .../Result/Item area
      Dim message As XmlNode = outDom.SelectSingleNode("/Item")

      ' A bare Item at the root of the output is wrapped into the Envelope/Body/Result structure.
      If (message IsNot Nothing) Then
        data_tag_item = MakeBorders(outDom)
        data_tag_item.AppendChild(message)
      End If

      ' Missing Result/Item without a fault becomes the not-found fault. This check runs at every
      ' level, not only the top one.
      If Not XML.HasAnyFault(outDom) AndAlso
         outDom.SelectSingleNode(
           "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item") _
        Is Nothing Then
        SetNoItemsFoundFaultCode(outDom, currentItemType.Name, childOfCriteriaNode)
      End If

      ' List styling runs last, so it also sees items added by events and expansions.
      GetItem_Implementation_HandlePropertiesOfTypeList(currentItemType, outDom)
    End Sub

    ' Converts the property criteria of the item into a SQL condition joined by sep.
    Private Function GetCondition(item As XmlElement _
        , props As PropertiesList _
        , sep As String _
        , tableName As String _
        , dbCmdParams As InnovatorDBCommandParameterCollection) As String

      ' Returns "(c1 sep c2 ...)", or an empty string when no child produced a condition.
      ' Parameters are added to dbCmdParams as conditions are built.
      Dim cond As String = ""

      Dim prop As PropertyInfo
      Dim prop_Data_type As InnovatorDataType
      Dim itemType_4condition As String
      Dim related_item_node As XmlElement
      Dim related_node_set As XmlNodeList

      ' Property names are resolved against the type of the first property in props, so the list
      ' must be non-empty and come from one item type.
      prop = props(0)
      itemType_4condition = prop.Source_id

      ' Active relationship criteria become "id in (SELECT source_id FROM relationship table WHERE
      ' ...)".
      related_node_set = item.SelectNodes("Relationships/Item[@action='get' and (not(@isCriteria) or @isCriteria!='0')]")

      ' The item is cloned before <id> children are added, so the caller's criteria are not
      ' changed.
      If related_node_set.Count > 0 Then
        item = CType(item.CloneNode(True), XmlElement)
      End If

      ' Each relationship criterion is translated with its own type's properties and table.
      For Each related_item_node In related_node_set
        Dim relItemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, related_item_node.GetAttribute("type"))
        ' Only relationship types are accepted here, because their source_id is what links them
        ' back.
        If relItemType.Is_relationship = False Then Throw New ArgumentException(relItemType.Name & " ItemType does not have is_relationship=1")
        Dim thisPropertyList As PropertiesList = relItemType.GetProperties(CCO)
        ' Parameters for the nested condition go into the same collection, so their generated
        ' names stay unique.
        Dim cond_conv As String = GetCondition(related_item_node, thisPropertyList, "and", relItemType.TableName(InnDatabase), dbCmdParams)

        ' An empty nested condition adds nothing; it does not match every source.
        If Not String.IsNullOrEmpty(cond_conv) Then
          cond_conv = " WHERE " & cond_conv
          Dim sub_select_node As XmlElement = CType(item.AppendChild(item.OwnerDocument.CreateElement("id")),
                                                    XmlElement)
          sub_select_node.SetAttribute("condition", "in")
          ' The sub-select text is stored as an id criterion with condition="in" and is then
          ' handled like any other "in" criterion below.
          sub_select_node.InnerText = String.Format(CultureInfo.InvariantCulture,
                                                    "SELECT source_id FROM {0}{1}",
                                                    relItemType.TableName(InnDatabase), cond_conv)
        End If
      Next

      ' Every child element except Relationships is a criterion, including the <id> elements just
      ' added.
      Dim property_nodes As XmlNodeList = item.SelectNodes("./*[local-name()!='Relationships']")
      For Each property_criteria_element As XmlElement In property_nodes
        'Filter property and convert to condition
        Dim prop_name As String = property_criteria_element.LocalName 'name of property without namespace prefix
        Dim inputValueIsSourcePropOfForeignProperty As Boolean = False

        ' Elements in the I18N namespace name a language-specific column, taken from the local
        ' name and its xml:lang.
        If property_criteria_element.NamespaceURI = "http://www.aras.com/I18N" Then
          prop_name = I18NHelper.GetRealColumnNmByLangCode(prop_name, property_criteria_element.GetAttribute("xml:lang"))
          inputValueIsSourcePropOfForeignProperty = True
        End If

        ' The lowercase form is used only to recognise the and, or and not group elements.
        Dim lprop_name As String = LCase(prop_name)
        Dim lresult As String = ""
        ' A parameter name is reserved for every criterion, even those that end up inlined or need
        ' no parameter.
        Dim ldbParamName As String =
          InnovatorDatabase.GetUniqueParamName(tableName, prop_name, dbCmdParams)

        Dim ldbParamValue As Object = Nothing
        Dim ldbParamAddToCmdParams As Boolean = True
        Dim ldbParamDataType As InnovatorDataType = InnovatorDataType.undefined

        ' Group elements recurse over the same props and table and add no parameter.
        ' <or><name>A</name><name>B</name></or> gives "(t.name = @p1 or t.name = @p2)".
        If String.Equals(lprop_name, "and", StringComparison.Ordinal) Then
          ldbParamAddToCmdParams = False
          lresult = GetCondition(property_criteria_element, props, "and", tableName, dbCmdParams)

        ElseIf String.Equals(lprop_name, "or", StringComparison.Ordinal) Then
          ldbParamAddToCmdParams = False
          lresult = GetCondition(property_criteria_element, props, "or", tableName, dbCmdParams)

        ElseIf lprop_name = "not" Then
          ' The children of not are joined with "and" and then negated as "not((...))".
          ldbParamAddToCmdParams = False
          lresult = GetCondition(property_criteria_element, props, "and", tableName, dbCmdParams)
          If lresult.Length > 0 Then _
            lresult = "not(" & lresult & ")"

        Else
          'Prop examination
          prop = CCO.Cache.GetPropertyInfoFromCache(itemType_4condition, prop_name)
          ' An unknown property name leaves prop as Nothing, and the criterion is dropped without
          ' a fault.
          Dim propSelectColumn As PropertyInfo = Nothing
          ' Multilingual criteria compare a translation column. The second translation column
          ' found here is the IsNull fallback added further down.
          If prop IsNot Nothing AndAlso prop.Data_type = InnovatorDataType.ml_string_ Then
            prop = CCO.Cache.GetIsTranslationPropertyInfoFromCache(itemType_4condition, prop_name, inputValueIsSourcePropOfForeignProperty)
            propSelectColumn = CCO.Cache.GetIsTranslationPropertyInfoFromCache(itemType_4condition, prop_name, True)
            prop_name = prop.Name
          End If
          ' A foreign property whose target is an item property is redirected to the source item
          ' property, so the comparison is made on the reference.
          If prop IsNot Nothing AndAlso prop.Data_type = InnovatorDataType.foreign_ Then
            'change 'prop' and 'prop_name' values to source prop in case the foreign value is an item
            Dim property2 = CCO.Cache.GetPropertyInfoByIdFromCache(prop.Source_id, prop.Data_source)
            ' property3 is the target property on the other type; only its data type is used here.
            Dim property3 = CCO.Cache.GetPropertyInfoByIdFromCache(property2.Data_source, prop.Foreign_property)
            If property3.Data_type = InnovatorDataType.item_ Then
              prop = property2
              prop_name = prop.Name
            End If
          End If

          ' Federated and md5 properties cannot be compared by value.
          If prop IsNot Nothing Then
            prop_Data_type = prop.Data_type
            Dim prop_xpath As String = prop.Xpath

            'get the value to be used in the sql 'where' statement
            If (Not prop_Data_type = InnovatorDataType.federated_) AndAlso (Not prop_Data_type = InnovatorDataType.md5_) Then

              ' The initial value from GetItemProperty is replaced below, because every child
              ' returned by the XPath is an element.
              Dim propValue As String = GetItemProperty(item, prop_xpath)
              ' A plain value is the element's text. A nested Item instead becomes a comparison
              ' with another item.
              If property_criteria_element.NodeType = XmlNodeType.Element Then
                ' A nested Item with isCriteria="0" is only a request for expansion and adds no
                ' condition.
                Dim searchNode = CType(property_criteria_element.SelectSingleNode("./Item"), XmlElement)
                If searchNode Is Nothing Then
                  propValue = property_criteria_element.InnerText
                Else
                  'searchNode is for using another item as the condition.
                  Dim condOfProps As String = searchNode.GetAttribute("isCriteria")
                  ' An id on the nested Item is compared directly. Otherwise its own criteria
                  ' become "SELECT id FROM table WHERE ...".
                  If Not condOfProps = "0" Then
                    propValue = searchNode.GetAttribute("id")
                    If String.IsNullOrEmpty(propValue) Then
                      Dim provider_type As String = prop.Data_source
                      If String.IsNullOrEmpty(provider_type) Then
                        CCO.Utilities.RollbackTransactionsAndThrowException(
                          "inner ItemType name for " & prop_name & " is not set")
                        Return cond
                      End If
                      Dim innerType As ItemTypeInfo
                      ' Multi-value lists search the Value item type; other properties search
                      ' their data source type.
                      If prop.Data_type = InnovatorDataType.mv_list_ Then
                        innerType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Value")
                      Else
                        innerType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, provider_type)
                      End If
                      ' The inner condition uses the instance table and properties of the
                      ' referenced type.
                      Dim tablNm = InnDatabase.GetTableName(innerType.Instance_data)
                      Dim innerPropsList As PropertiesList = innerType.GetProperties(CCO)
                      Dim cond_innerProp As String = GetCondition(searchNode, innerPropsList, "and", tablNm, dbCmdParams)
                      ' A nested Item without usable criteria is skipped instead of matching every
                      ' id.
                      If String.IsNullOrEmpty(cond_innerProp) Then
                        condOfProps = "0"
                      Else
                        propValue = String.Format(CultureInfo.InvariantCulture, "SELECT id FROM {0} WHERE {1}", tablNm,
                                                  cond_innerProp)
                        ' The subquery is marked "in" on the criteria element, which the "in"
                        ' branch below reads.
                        property_criteria_element.SetAttribute("condition", "in")
                      End If
                    End If
                  End If
                  ' "skip" matches no branch, so the criterion produces no SQL and adds no
                  ' parameter.
                  If condOfProps = "0" Then
                    property_criteria_element.SetAttribute("condition", "skip")
                    ldbParamAddToCmdParams = False
                  End If
                End If
              Else
                propValue = property_criteria_element.InnerText
              End If

              ' Conditions are lowercased, and a missing one means "eq".
              Dim propCond As String = LCase(property_criteria_element.GetAttribute("condition"))
              If String.IsNullOrEmpty(propCond) Then
                propCond = "eq"
              End If

              ' A foreign criterion is rewritten as a subquery on the type that holds the target
              ' property. Example: a supplier name "Ac*" gives "t.supplier in (SELECT id FROM
              ' supplier table WHERE (name like @p ESCAPE '\'))".
              If (prop_Data_type = InnovatorDataType.foreign_) Then
                'first find where the foreign property will be filtered
                Dim fProperty As PropertyInfo = prop
                ' sProperty is the item property on this type through which the foreign value is
                ' reached.
                Dim sProperty As PropertyInfo = CCO.Cache.GetPropertyInfoByIdFromCache(fProperty.Source_id,
                                                                                       fProperty.Data_source)
                Dim fEentSource_property As PropertyInfo = CCO.Cache.GetPropertyInfoByIdFromCache(sProperty.Data_source,
                                                                                                  fProperty.
                                                                                                    Foreign_property)

                ' fEentSourceType owns the target property, and its table is searched.
                Dim fEentSourceType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id,
                                                                                     fEentSource_property.Source_id)
                Dim tblNm = InnDatabase.GetTableName(fEentSourceType.Instance_data)
                'rebuild the node into a subselect on the inner properties of this foreign property
                Dim innerPropsList2 As PropertiesList = fEentSourceType.GetProperties(CCO)

                'simulate the condition embedded in the current node
                Dim innerSearchNode As XmlElement
                Dim tmpXmlDoc As XmlDocument = CreateXMLDocument()
                Dim tmpSB As New StringBuilder()
                ' The nested criteria are written as XML text so the normal GetCondition path
                ' handles every condition, including like and between.
                tmpSB.Append("<Item type='").Append(fEentSourceType.Instance_data).Append("'><")
                tmpSB.Append(fEentSource_property.Name)
                tmpSB.Append(" condition='")
                tmpSB.Append(propCond)
                tmpSB.Append("'>")
                ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into entities, so
                ' the value cannot break the temporary XML.
                tmpSB.Append(Global.System.Security.SecurityElement.Escape(propValue))
                tmpSB.Append("</")
                tmpSB.Append(fEentSource_property.Name)
                tmpSB.Append(">")
                tmpSB.Append("</Item>")

                ' The temporary document is parsed only to be handed to the recursive
                ' GetCondition.
                tmpXmlDoc.LoadXml(tmpSB.ToString())
                innerSearchNode = tmpXmlDoc.DocumentElement

                Dim cond_innerPropssubselect As String = GetCondition(innerSearchNode, innerPropsList2, "and", tblNm,
                                                                      dbCmdParams)
                ' Without inner conditions, the subquery selects every id of the target table.
                propValue = "SELECT id FROM " & tblNm
                If cond_innerPropssubselect.Length > 0 Then propValue &= " WHERE " & cond_innerPropssubselect

                ' The comparison switches to the source property with "in", and its parameter type
                ' becomes item.
                property_criteria_element.SetAttribute("condition", "in")
                propCond = "in"
                prop_name = sProperty.Name
                ldbParamDataType = InnovatorDataType.item_
              End If

              ' For date "in" and "not in" lists, each value is parsed in the session time zone
              ' and inlined as an SQL date literal. Values already containing CONVERT( or CAST(
              ' are kept as written.
              If propValue.Length > 0 AndAlso prop_Data_type = InnovatorDataType.date_ AndAlso
                 (Not propCond = "like") AndAlso
                 (Not propCond = "not like") AndAlso
                 (Not propCond = "is") AndAlso
                 (Not propCond = "is not") AndAlso
                 (Not propCond = "between") AndAlso
                 (Not propCond = "not between") AndAlso
                 (propCond = "in" OrElse propCond = "not in") Then
                ' Dates are split on commas, so the individual date values cannot contain commas.
                Dim dateValues = propValue.Split(","c)
                For i As Integer = 0 To dateValues.Length - 1
                  Dim date_value As String = dateValues(i)
                  Dim upperValue As String =
                    date_value.ToUpper(CultureInfo.InvariantCulture).Trim()
                  ' Comparing the upper-cased value makes the CONVERT( and CAST( checks
                  ' case-insensitive.
                  If (upperValue.IndexOf("CONVERT(", StringComparison.Ordinal) = -1 AndAlso
                      upperValue.IndexOf("CAST(", StringComparison.Ordinal) = -1) Then
                    Try
                      dateValues(i) =
                        InnDatabase.ConvertDotNetDateToSQLDate(
                          DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(), date_value))
                    Catch ex As Exception
                      CCO.Utilities.RollbackTransactionsAndThrowException("Value " & date_value & " for " & prop_name &
                                                                          " is invalid (" & ex.Message & ")")
                    End Try
                  End If
                Next
                ' 42 characters per value is only an initial capacity, and the builder grows as
                ' needed.
                Dim tmpSB As New StringBuilder(dateValues.Length * 42)
                tmpSB.Append(dateValues(0))
                For i As Integer = 1 To dateValues.Length - 1
                  tmpSB.Append(",")
                  tmpSB.Append(dateValues(i))
                Next
                propValue = tmpSB.ToString()
                ' The date literals are inlined, so no parameter is added for this criterion.
                ldbParamAddToCmdParams = False
              End If

              ' The column is qualified with the table name and formatted by GetTableName, for
              ' example "[part].[name]".
              prop_name = tableName & "." & InnDatabase.GetTableName(prop_name)

              ' Multilingual criteria fall back to the second translation column when the first is
              ' NULL.
              If propSelectColumn IsNot Nothing Then
                prop_name = String.Format(CultureInfo.InvariantCulture, "IsNull({0}, {1}.{2})", prop_name, tableName,
                                          InnDatabase.GetTableName(propSelectColumn.Name))
              End If

              'now put all this together into the criteria expression
              If String.Equals(propCond, "eq", StringComparison.Ordinal) OrElse
                 String.Equals(propCond, "ne", StringComparison.Ordinal) OrElse
                 String.Equals(propCond, "lt", StringComparison.Ordinal) OrElse
                 String.Equals(propCond, "le", StringComparison.Ordinal) OrElse
                 String.Equals(propCond, "gt", StringComparison.Ordinal) OrElse
                 String.Equals(propCond, "ge", StringComparison.Ordinal) Then
                ' Comparison operators bind the value to a parameter, and data types below convert
                ' the text first.
                ldbParamValue = propValue
                ' The sign comes from the shared map; only the six comparison conditions reach
                ' this branch.
                Dim sign As String = getSignByCondition(propCond)

                ' The default form is "column sign @param".
                lresult = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", prop_name, sign, ldbParamName)
                ' Dates are read in the session time zone before they are bound.
                If prop_Data_type = InnovatorDataType.date_ Then
                  ldbParamValue = DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(), propValue)
                ElseIf prop_Data_type = InnovatorDataType.float_ OrElse
                       prop_Data_type = InnovatorDataType.decimal_ OrElse
                       prop_Data_type = InnovatorDataType.integer_ Then
                  ' Numbers are parsed with invariant culture, so "1.5" is needed for 1.5. An
                  ' invalid value rolls back and throws.
                  Try
                    If prop_Data_type = InnovatorDataType.integer_ Then
                      ldbParamValue = Convert.ToInt64(propValue, CultureInfo.InvariantCulture)
                    ElseIf prop_Data_type = InnovatorDataType.float_ Then
                      ldbParamValue = Convert.ToDouble(propValue, CultureInfo.InvariantCulture)
                    ElseIf prop_Data_type = InnovatorDataType.decimal_ Then
                      ldbParamValue = Convert.ToDecimal(propValue, CultureInfo.InvariantCulture)
                    End If
                  Catch ex As Exception
                    CCO.Utilities.RollbackTransactionsAndThrowException("Value " & propValue & " for " & prop_name &
                                                                        " is invalid (" & ex.Message & ")")
                  End Try
                ElseIf prop_Data_type = InnovatorDataType.formatted_text_ OrElse prop_Data_type = InnovatorDataType.text_ Then
                  'text and formatted text are compared with like; other comparisons use a prefix of the value length
                  If "eq".Equals(propCond, StringComparison.Ordinal) OrElse "ne".Equals(propCond, StringComparison.Ordinal) Then
                    ' Text columns replace eq and ne with like and not like. The value is bound
                    ' unchanged, so any % or _ in it act as LIKE wildcards.
                    lresult = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", prop_name,
                                            IIf(propCond = "ne", "not like", "like"), ldbParamName)
                  Else
                    ' Other comparisons on text compare a prefix of the length of the value: "ABC"
                    ' with gt gives "SUBSTRING(col,1,3) > @p".
                    lresult = String.Format(CultureInfo.InvariantCulture, "{0}({1},1,{2}) {3} {4}",
                                            InnDatabase.sqlSubstring(), prop_name, propValue.Length.ToString(CultureInfo.InvariantCulture), sign, ldbParamName)
                  End If
                End If

              ElseIf String.Equals(propCond, "between", StringComparison.Ordinal) OrElse String.Equals(propCond, "not between", StringComparison.Ordinal) Then
                ' between is inlined, so the value never becomes a parameter.
                ldbParamAddToCmdParams = False

                ' For dates, the bounds before and after "and" are parsed in the session time zone
                ' and written as SQL date literals.
                If (prop_Data_type = InnovatorDataType.date_) Then
                  ' The pattern is greedy, so the lower bound is everything before the last "and".
                  Dim minValue = Regex.Match(propValue, "(.*) *and").Groups(1).ToString().Trim()
                  Dim maxValue = Regex.Match(propValue, "and *(.*)").Groups(1).ToString().Trim()

                  lresult = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} AND {3}", prop_name, propCond,
                                          InnDatabase.ConvertDotNetDateToSQLDate(
                                            DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(),
                                                                             minValue)),
                                          InnDatabase.ConvertDotNetDateToSQLDate(
                                            DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(),
                                                                             maxValue)))
                Else
                  ' Non-date ranges are passed through ValidateAndEscapeWhereClause and inlined,
                  ' for example "col between 1 and 5".
                  lresult = prop_name & " " & propCond & " " & CCO.Utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(propValue)
                End If

              ElseIf String.Equals(propCond, "like", StringComparison.Ordinal) OrElse String.Equals(propCond, "not like", StringComparison.Ordinal) Then
                'values of type DATE are compared in their ISO string form
                ldbParamDataType = InnovatorDataType.string_
                ' Dates are matched as their ISO style 126 text limited to 19 characters, so
                ' patterns work on that format.
                If (prop_Data_type = InnovatorDataType.date_) Then
                  prop_name = "convert(varchar(19)," & prop_name & ",126)"
                ElseIf prop_Data_type = InnovatorDataType.float_ OrElse
                       prop_Data_type = InnovatorDataType.decimal_ OrElse
                       prop_Data_type = InnovatorDataType.integer_ Then 'corrects for decimal separator
                  ' Numbers accept the current culture's decimal separator, which is changed to
                  ' the invariant one before matching.
                  propValue =
                    propValue.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator,
                                      CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator)
                End If
                ' The order matters. Backslashes are doubled first, then * becomes %, then _ is
                ' escaped, so "AB_1*" becomes "AB\_1%" and only * acts as a wildcard.
                propValue = Replace(propValue, "\", "\\")
                propValue = Replace(propValue, "*", "%")
                propValue = Replace(propValue, "_", "\_")

                ' The pattern is bound as a string parameter, with '\' declared as the escape
                ' character.
                ldbParamValue = propValue
                lresult = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} ESCAPE '\'", prop_name, propCond,
                                        ldbParamName)

              ElseIf String.Equals(propCond, "is", StringComparison.Ordinal) Then
                ' "is" accepts only the values null and not null, in any case.
                propValue = LCase(propValue)
                ldbParamAddToCmdParams = False
                If "null".Equals(propValue, StringComparison.Ordinal) OrElse "not null".Equals(propValue, StringComparison.Ordinal) Then
                  lresult = prop_name & " is " & propValue
                Else
                  ' Any other value gives "1=0", which matches nothing, instead of an error.
                  lresult = "1=0" ' "is" can only be "null" or "not null" - other values are invalid
                End If

              ElseIf String.Equals(propCond, "is null", StringComparison.Ordinal) Then
                ' These two forms carry the test in the condition itself and ignore the element's
                ' text.
                lresult = prop_name & " is null"
                ldbParamAddToCmdParams = False

              ElseIf String.Equals(propCond, "is not null", StringComparison.Ordinal) Then
                lresult = prop_name & " is not null"
                ldbParamAddToCmdParams = False

              ElseIf String.Equals(propCond, "in", StringComparison.Ordinal) OrElse String.Equals(propCond, "not in", StringComparison.Ordinal) Then
                ' For item properties, a standard id list is bound as one text parameter, and tmp
                ' receives the expression that refers to it.
                Dim tmpIDList As String = propValue
                Dim tmp As String = propValue
                If prop_Data_type = InnovatorDataType.item_ Then
                  ' The list parameter is added here with text type. Setting
                  ' ldbParamAddToCmdParams False stops a second add under the same name.
                  If InnDatabase.isIDsListStandard(propValue, ldbParamName, tmp) Then
                    ldbParamAddToCmdParams = False
                    dbCmdParams.Add(ldbParamName, InnovatorDataType.text_).Value = propValue
                    tmpIDList = tmp
                  Else
                    tmpIDList = propValue
                  End If
                End If

                ' Other lists, and subquery texts from relationship or nested Item criteria, are
                ' validated and inlined.
                Dim escapedList As String = CCO.Utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(tmpIDList)
                lresult = String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", prop_name, propCond, escapedList)
              End If

              'multi-value lists are compared by the counts of their distinct values
              If prop_Data_type = InnovatorDataType.mv_list_ Then
                ' Multi-value lists compare sets of distinct comma-separated values. The null
                ' tests keep the plain clause built above.
                Dim nullConditions As String() = {"is", "is not", "is null", "is not null"}
                If Array.IndexOf(nullConditions, propCond) < 0 Then
                  ldbParamValue = propValue
                  ' C = distinct column values, P = distinct parameter values, MC = column values
                  ' matched by some parameter value, MP = parameter values matched by some column
                  ' value. Matching uses LIKE, so patterns work.
                  Dim columnValuesCount As String = String.Format(CultureInfo.InvariantCulture,
                    "(SELECT COUNT(*) FROM (SELECT DISTINCT value FROM [innovator].generateTableOfValues({0}, ',', '\')) t$)",
                    prop_name)
                  Dim paramValuesCount As String = String.Format(CultureInfo.InvariantCulture,
                    "(SELECT COUNT(*) FROM (SELECT DISTINCT value FROM [innovator].generateTableOfValues({0}, ',', '\')) t$)",
                    ldbParamName)
                  ' Each count uses a DISTINCT subquery, so repeated values in either list do not
                  ' change the result.
                  Dim matchedColumnValuesCount As String = String.Format(CultureInfo.InvariantCulture,
                    "(SELECT COUNT(*) FROM (SELECT DISTINCT v$1.value FROM [innovator].generateTableOfValues({0}, ',', '\') v$1 INNER JOIN [innovator].generateTableOfValues({1}, ',', '\') v$2 ON v$1.value like v$2.value) t$)",
                    prop_name, ldbParamName)
                  Dim matchedParamValuesCount As String = String.Format(CultureInfo.InvariantCulture,
                    "(SELECT COUNT(*) FROM (SELECT DISTINCT v$2.value FROM [innovator].generateTableOfValues({0}, ',', '\') v$1 INNER JOIN [innovator].generateTableOfValues({1}, ',', '\') v$2 ON v$1.value like v$2.value) t$)",
                    prop_name, ldbParamName)
                  ' The clause built by the earlier branches is discarded and replaced by the set
                  ' comparison.
                  lresult = ""
                  Dim mvSign As String = ""
                  ' eq means same set, like means the column contains every parameter value, in
                  ' means the column is a subset, and gt and lt mean a strict superset and a
                  ' strict subset.
                  Select Case propCond
                    Case "eq"
                      mvSign = "="
                    Case "ne"
                      mvSign = "!="
                    Case "like"
                      mvSign = ">="
                    Case "not like"
                      mvSign = "not like"
                    Case "in"
                      mvSign = "<="
                    Case "not in"
                      mvSign = "not in"
                    Case "lt"
                      mvSign = "<"
                    Case "le"
                      mvSign = "<="
                    Case "gt"
                      mvSign = ">"
                    Case "ge"
                      mvSign = ">="
                  End Select
                  ' Example: column "a,b,c" and parameter "a,b" give C=3, MC=2, P=2, MP=2. like
                  ' and gt hold, while eq and in do not.
                  Select Case mvSign
                    ' Equal sets: every column value and every parameter value found a match.
                    Case "="
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}={1} AND {2}={3}",
                                              columnValuesCount, matchedColumnValuesCount, paramValuesCount, matchedParamValuesCount)
                    Case "!="
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}!={1} OR {2}!={3}",
                                              columnValuesCount, matchedColumnValuesCount, paramValuesCount, matchedParamValuesCount)
                    Case ">"
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}!={1} AND {2}={3}",
                                              columnValuesCount, matchedColumnValuesCount, paramValuesCount, matchedParamValuesCount)
                    ' Superset or equal: every parameter value is present in the column.
                    Case ">="
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}={1}",
                                              paramValuesCount, matchedParamValuesCount)
                    Case "<"
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}={1} AND {2}!={3}",
                                              columnValuesCount, matchedColumnValuesCount, paramValuesCount, matchedParamValuesCount)
                    ' Subset or equal: every column value is among the parameter values.
                    Case "<="
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}={1}",
                                              columnValuesCount, matchedColumnValuesCount)
                    Case "not like"
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}!={1}",
                                              paramValuesCount, matchedParamValuesCount)
                    Case "not in"
                      lresult = String.Format(CultureInfo.InvariantCulture, "{0}!={1}",
                                              columnValuesCount, matchedColumnValuesCount)
                  End Select
                End If
              End If
            ElseIf prop_Data_type = InnovatorDataType.md5_ Then
              'skip this property as we can use only value that came from CLOB field
              ldbParamAddToCmdParams = False
              ' md5 criteria match nothing, since only a hash is stored.
              lresult = "1=0"
            End If
          End If

        End If

        ' Criteria that produced no SQL are dropped together with their parameter.
        If lresult.Length > 0 Then
          If (ldbParamAddToCmdParams = True) Then
            ' The parameter type defaults to the property's data type unless a branch chose one,
            ' such as string for like.
            If (ldbParamDataType = InnovatorDataType.undefined) Then
              ldbParamDataType = prop_Data_type
            End If

            ' Parameters are added only for criteria that produced SQL, so an unused parameter is
            ' never added.
            dbCmdParams.Add(ldbParamName, ldbParamDataType).Value = ldbParamValue
          End If

          ' Conditions are joined with the separator given by the caller: "and", or "or" for an or
          ' group.
          If cond.Length > 0 Then
            cond = cond & " " & sep
            cond = cond & " " & lresult
          Else
            cond = lresult
          End If
        End If
      Next

      'wrap condition
      If cond.Length > 0 Then
        ' The parentheses keep the group intact when it is combined with other conditions.
        cond = "(" & cond & ")"
      End If

      Return cond
    End Function

    ''' <summary>
    ''' Maps eq, ne, lt, le, gt and ge to SQL operators; any other condition gives an empty string.
    ''' </summary>
    Private Shared Function getSignByCondition(propCond As String) As String
      Dim sigh As String = String.Empty
      Select Case propCond
        Case "eq"
          sigh = "="
        Case "ne"
          sigh = "!="
        Case "lt"
          sigh = "<"
        Case "le"
          sigh = "<="
        Case "gt"
          sigh = ">"
        Case "ge"
          sigh = ">="
      End Select
      Return sigh
    End Function

    ' Gets the items matching the criteria.
    ' Returns the comma separated list of the ids of the found root items.
    Public Function GetItemByCriteria(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument) As String
      Dim id_list_instance_used As List(Of String)
      Dim relationships_collectionNodes As XmlNodeList
      Dim relationships_node As XmlElement
      Dim id As String

      ' The full GetItem runs, including events and the not-found fault, before the ids are
      ' collected.
      GetItem(itemDom, responseDom)

      id_list_instance_used = New List(Of String)

      ' iterates the result items and collects the Id attributes
      relationships_collectionNodes = responseDom.SelectNodes(
        "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item")

      ' Only top-level Result items are read; a fault or empty result gives an empty string.
      For Each relationships_node In relationships_collectionNodes
        id = relationships_node.GetAttribute("id")
        id_list_instance_used.Add(id)
      Next

      ' returns the comma separated list of root IDs
      Return String.Join(",", id_list_instance_used.ToArray)
    End Function

    ''' <summary>
    ''' Runs GetItemByCriteria and returns whether it found at least one item; result receives the
    ''' comma-separated root ids.
    ''' </summary>
    Public Function GetItemByCriteriaEx(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument, ByRef sql As StringBuilder,
     ByRef [where] As String, ByRef counter As Int16, parent_num As Int16, ByRef result As String,
     node_name1 As String, node_name2 As String) As Boolean

      ' The remaining ByRef parameters are neither read nor written here.
      result = GetItemByCriteria(inDom, outDom)

      Return Not String.IsNullOrEmpty(result)
    End Function

    ''' <summary>
    ''' Returns the current generation of the requested item: it finds the row with the same
    ''' config_id and is_current set, then re-runs the request with that row's id.
    ''' </summary>
    Public Sub GetItemLastVersion(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
      Dim inputNode As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
      ' The request must carry a non-empty id, which may be any generation of the item.
      Dim id As String = CCO.XML.GetNotEmptyId(inputNode)

      Dim currentItemTypeInfo = CCO.Cache.GetItemTypeFromCache(inputNode)
      Dim itemTypeValue As String = currentItemTypeInfo.Name

      Dim tmpStr As String =
        InnDatabase.GetTableName(currentItemTypeInfo)
      Dim params As New InnovatorDBCommandParameterCollection()
      params.Add("@id", InnovatorDataType.item_, id)
      params.Add("@is_current", InnovatorDataType.boolean_, "1")

      ' The subquery finds the config_id of the given row, and the outer query finds the current
      ' generation of that config.
      Dim sqlCmd = "SELECT [ID] " & vbCrLf &
                 "FROM   " & tmpStr & vbCrLf &
                 "WHERE  [CONFIG_ID] = (SELECT [CONFIG_ID] " & vbCrLf &
                 "                      FROM   " & tmpStr & vbCrLf &
                 "                      WHERE  [ID] = @id) " & vbCrLf &
                 "       AND [IS_CURRENT] = @is_current "
      Dim rs = InnDatabase.ExecuteSelectCommand(sqlCmd, params)
      ' A missing row, or a config with no current generation, raises the item-not-found
      ' exception.
      If rs.Eof Then
        Throw ItemNotFoundException.Create(CCO.ErrorLookup,
          New FailedItemDetails(itemTypeValue, CriteriaType.Id, id))
      End If
      ' now that we know the id of the current generation, run the original query with it
      Dim lastVersionDom As XmlDocument = CType(itemDom.Clone(), XmlDocument)
      ' Only the id changes; select, levels and other attributes of the cloned request are kept.
      CCO.XML.GetNotNullRequestItem(lastVersionDom).SetAttribute("id", CStr(rs("id")))
      ' With an id present, GetItem does not limit the query to current generations, so exactly
      ' this row is read.
      GetItem(lastVersionDom, responseDom)
    End Sub

    ''' <summary>
    ''' Reads one item by type and id with permissions ignored and without relationships: curLevel
    ''' -1 against maxLevel 0 passes the level guard, but -1 &lt; -1 is false, so no relationships
    ''' are fetched.
    ''' </summary>
    Public Sub GetSingleItem(itemTypeName As String, itemID As String, ByRef outDom As XmlDocument)
      Dim item As XmlElement

      ' The Item is created in outDom but not appended; GetItem_Implementation imports it into its
      ' own document.
      item = outDom.CreateElement("Item")
      item.SetAttribute("type", itemTypeName)
      item.SetAttribute("id", itemID)

      ' maxGeneration False returns exactly this generation.
      GetItem_Implementation(item, False, -1, 0, True, outDom)
    End Sub

    ''' <summary>
    ''' Returns the relationships of one type for an item. The request's id is the source item and
    ''' relName the relationship type; the other attributes and children carry over as criteria.
    ''' </summary>
    Public Sub GetItemRelationships(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)

      Dim item As XmlElement
      Dim rel_type As String
      Dim related_id As String
      Dim relshipsDom As XmlDocument

      item = CCO.XML.GetNotNullRequestItem(inDom)
      ' The id must be present; related_id here holds the source item's id.
      related_id = CCO.XML.GetNotEmptyId(item)
      rel_type = item.GetAttribute("relName")
      ' Without relName there is no type to query, so a fault is returned instead.
      If (String.IsNullOrEmpty(rel_type)) Then
        Dim faultString = CCO.ErrorLookup.Lookup("GetItemRelationships_TypeNotSpecified")
        XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, faultString, "item.GetAttribute of relName returned an empty string")
        Return
      End If

      ' The request is copied, so the caller's document keeps its id and relName.
      relshipsDom = CreateXMLDocument()
      relshipsDom.AppendChild(relshipsDom.ImportNode(item, True))
      item = relshipsDom.DocumentElement
      ' id and relName are removed, so the copy becomes a search over relationship rows.
      item.RemoveAttribute("id")
      item.RemoveAttribute("relName")
      item.SetAttribute("type", rel_type)

      ' source_id becomes a child criterion, so GetCondition matches rows whose source is the
      ' given item.
      SetItemProperty(item, "source_id", related_id)
      GetItem(relshipsDom, outDom)
    End Sub

    ''' <summary>
    ''' Splits a config path at top-level "|" into entries keyed 0, 1, 2 as Short. Pipes inside
    ''' parentheses stay inside an entry; the outermost parentheses are removed and inner ones kept.
    ''' "A(x|y)|B" gives 0 -&gt; "Ax|y" and 1 -&gt; "B".
    ''' </summary>
    <Obsolete("Do not use in server code", False)>
    Public Sub buildConfigPathDict(ByRef configPathDict As Hashtable, configPathList As String)
      Dim pLevel = 0
      Dim pCount As Short = 0
      Dim pName = ""
      ' An empty path adds nothing.
      If configPathList.Length > 0 Then
        For i As Integer = 0 To configPathList.Length - 1
          Dim c = configPathList.Chars(i)
          ' Only parentheses nested inside others are kept in the text.
          If CStr(c) = "(" Then
            If pLevel <> 0 Then
              pName = pName & CStr(c)
            End If
            pLevel = pLevel + 1
          ElseIf CStr(c) = ")" Then
            pLevel = pLevel - 1
            If pLevel <> 0 Then
              pName = pName & CStr(c)
            End If
          ElseIf CStr(c) = "|" Then
            ' A pipe splits only at depth 0; deeper pipes belong to the current entry.
            If pLevel = 0 Then
              configPathDict.Add(pCount, pName)
              pName = ""
              pCount = CShort(pCount + 1)
            Else
              pName = pName & CStr(c)
            End If
          Else
            pName = pName & CStr(c)
          End If
        Next
        ' The last entry is added only when the parentheses balance.
        If pLevel = 0 Then configPathDict.Add(pCount, pName)
      End If
    End Sub

    ''' <summary>
    ''' Splits a select list at top-level commas, removing spaces and keeping parenthesised
    ''' sub-lists whole. "a, b(c,d)" gives entries "a" and "b(c,d)". When a closing parenthesis
    ''' comes first, or parentheses do not balance, it returns the default array that starts with
    ''' "*".
    ''' </summary>
    <Obsolete("Do not use in server code", False)>
    Public Function MakeFieldListArray(selectList As String) As String()
      ' The default array has two elements: "*" and an unset second element.
      Dim SPL(1) As String
      SPL(0) = "*"
      Dim result() As String = CType(SPL.Clone, String())
      Dim outArr() As String = {""}
      Dim parLevel As Integer
      Dim last_col As Integer
      Dim tmpStr As String
      Dim chr As Char
      Dim i As Integer

      tmpStr = ""
      parLevel = 0
      last_col = 0
      ' Characters are handled one at a time while the parenthesis depth is tracked.
      For i = 0 To selectList.Length - 1
        chr = selectList.Chars(i)
        ' A comma at depth 0 ends the current entry and grows the array by one.
        If CStr(chr) = "," AndAlso parLevel = 0 Then
          last_col = last_col + 1
          ReDim Preserve outArr(last_col)
          outArr(last_col - 1) = tmpStr
          tmpStr = ""
        ElseIf CStr(chr) = "," AndAlso parLevel < 0 Then
          ' A comma after more closing than opening parentheses ends the parse with the default.
          Return result
        ElseIf CStr(chr) = "(" Then
          parLevel = parLevel + 1
          tmpStr = tmpStr & CStr(chr)
        ElseIf CStr(chr) = ")" Then
          parLevel = parLevel - 1
          tmpStr = tmpStr & CStr(chr)
        Else
          If CStr(chr) <> " " Then
            tmpStr = tmpStr & CStr(chr)
          End If
        End If
      Next i
      If tmpStr.Length > 0 Then
        ReDim Preserve outArr(last_col + 1)
        outArr(last_col) = tmpStr
      End If
      ' The parsed entries are returned only when the parentheses balance.
      If parLevel = 0 Then result = CType(outArr.Clone, String())

      Return result
    End Function

    ''' <summary>
    ''' Builds a where-used tree for one item. It loads the item, then finds every item referring to
    ''' it through relationship rows or item-valued properties. Each referring item's summary is
    ''' loaded, and the tree is spliced into the response XML.
    ''' </summary>
    Public Sub GetItemWhereUsed(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
      Dim item As XmlElement
      Dim id As String
      Dim ItemType As ItemTypeInfo
      Dim relTypeSet As List(Of RelationshipTypeInfo)
      Dim rel_ItemType As RelationshipTypeInfo
      Dim sql As New StringBuilder()
      Dim i As Integer
      ' These five columns are read for the item and for every referring item, so every query
      ' below selects them.
      Dim selectList() As String = {"id", "config_id", "generation", "keyed_name", "major_rev"}
      Dim criteria As ItemCriteria
      Dim sourceIdsByTypeName As New Dictionary(Of String, List(Of String))
      Dim sqlCmdParams As InnovatorDBCommandParameterCollection
      Dim fedPropParams As InnovatorDBCommandParameterCollection
      Dim rs As InnovatorDataSet
      Dim sqlStr As String
      Dim selectWhereUsedItem As WhereUsedItem
      Dim sourceTypeName As String
      Dim use_asterics As Dictionary(Of String, String)
      Dim possibleIDs As String()

      item = CCO.XML.GetNotNullRequestItem(itemDom)

      id = CCO.XML.GetNotEmptyId(item)
      ItemType = CCO.Cache.GetItemTypeFromCache(item)

      Dim relTypeInfo As RelationshipTypeInfo

      'list of selects of the items that use the id
      Dim selectWhereUsedItemList As New List(Of String)

      sqlCmdParams = New InnovatorDBCommandParameterCollection()
      ' The same @id parameter is used by the first lookup and, after Clear, is added again for
      ' the union query.
      sqlCmdParams.Add("@id", InnovatorDataType.item_, id)

      'Get the current item, so that its generation and major_rev are shown
      sqlStr = "SELECT " & String.Join(",", selectList) &
               " FROM " &
               InnDatabase.GetTableName(ItemType.Instance_data) & " WHERE [id]=@id"
      ' The item itself must exist, or the item-not-found exception is raised.
      rs = InnDatabase.ExecuteSelectCommand(sqlStr, sqlCmdParams)
      If rs.Eof Then
        Throw ItemNotFoundException.Create(CCO.ErrorLookup,
          New FailedItemDetails(ItemType.Name, CriteriaType.Id, id))
      End If

      ' The item becomes the root node, and the referring items are added under it.
      selectWhereUsedItem = New WhereUsedItem(rs)
      selectWhereUsedItem.Loaded = True
      selectWhereUsedItem.ItemTypeName = ItemType.Name
      selectWhereUsedItem.Icon = ItemType.Open_icon
      selectWhereUsedItem.ItemTypeLabel = ItemType.Label

      ' Holds "type id + item id" keys of referring items that are themselves relationship rows;
      ' they are shown with an asterisk.
      use_asterics = New Dictionary(Of String, String)

      sqlCmdParams.Clear()
      ' Every id from the type's PossibleIDsInPropertyDataSource is searched, since references may
      ' name any of them.
      possibleIDs = ItemType.PossibleIDsInPropertyDataSource
      selectWhereUsedItemList = New List(Of String)

      'For all possible id
      For idIndex As Integer = 0 To possibleIDs.Length - 1
        ' Relationship types that use this id as related item are queried by related_id.
        Dim possibleID As String = possibleIDs(idIndex)
        'Get the relationships types that use possibleID
        relTypeSet = CCO.Cache.GetUsedasRelTypesListFromCache(possibleID).ToListOfRelTypeInfo()
        relTypeInfo = Nothing
        ' When this type is itself a relationship with a source, its own relationship type is
        ' added and queried by [id], so the row's source is reported.
        Dim itType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, possibleID)
        If (itType.Is_relationship) Then
          ' Source item is relationships item
          relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name,
                                                          itType.Name, True)
          ' A relationship type without a source has no parent item to report.
          If Not String.IsNullOrEmpty(relTypeInfo.Source_id) Then
            relTypeSet.Add(relTypeInfo)
          End If
        End If

        If relTypeSet.Count > 0 Then
          For typeIndex As Integer = 0 To relTypeSet.Count - 1

            rel_ItemType = relTypeSet(typeIndex)

            Dim tableName As String = InnDatabase.GetTableName(rel_ItemType.Instance_data)

            Dim isIDCurrentTypeId As Boolean
            ' isIDCurrentTypeId selects the [id] test and the '1' asterisk flag for the item's own
            ' relationship type.
            If Not (relTypeInfo Is Nothing) AndAlso relTypeInfo.Relationship_id = rel_ItemType.Relationship_id Then
              isIDCurrentTypeId = True
            Else
              isIDCurrentTypeId = False
            End If

            ' Each part of the union yields source_id, the source type id as a parameter, and the
            ' asterisk flag.
            sql = New StringBuilder("SELECT [source_id], ")
            ' The source type id is bound as a parameter with a unique name, so different parts of
            ' the union do not collide.
            If Not String.IsNullOrEmpty(rel_ItemType.Source_id) Then
              Dim Source_id_4labelParam As String =
                InnovatorDatabase.GetUniqueParamName("A", "source_type", sqlCmdParams)
              sql.Append(Source_id_4labelParam)
              sql.Append(" AS ")
              sqlCmdParams.Add(Source_id_4labelParam, InnovatorDataType.item_,
                               CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, rel_ItemType.Parent_itemtype_name).Id)
            End If

            sql.Append("[source_type], ")
            ' The asterisk flag is a literal '1' or '0' and is read back with CBool.
            If (isIDCurrentTypeId) Then
              sql.Append("'1'")
            Else
              sql.Append("'0'")
            End If
            sql.Append(" AS use_asterics ")

            sql.Append(" FROM ")
            sql.Append(tableName)
            sql.Append(" WHERE ")
            ' The own relationship type matches its row by id; other types match by related_id.
            If (isIDCurrentTypeId) Then
              sql.Append("[id]")
            Else
              sql.Append("[related_id]")
            End If
            sql.Append("=@id")
            ' The query text is collected here and run later as one UNION ALL.
            selectWhereUsedItemList.Add(sql.ToString)
          Next
        End If
      Next

      'Select the properties which reference the item type of the id we search usages for
      fedPropParams = New InnovatorDBCommandParameterCollection()
      ' Finds every item-valued property whose data source is one of the possible ids. Link
      ' properties such as source_id and related_id, and federated or polymorphic types, are
      ' excluded.
      sql = New StringBuilder()
      sql.Append(" SELECT")
      sql.Append(" [p].[name], ")
      sql.Append(" [i].[id], ")
      sql.Append(" [i].[instance_data], ")
      sql.Append(" [i].[implementation_type] ")

      sql.Append(" FROM ")
      sql.Append(InnDatabase.GetTableName("Property"))
      sql.Append(" AS [p] INNER JOIN ")
      sql.Append(InnDatabase.GetTableName("ItemType"))
      sql.Append(" AS [i] ON [p].[source_id] = [i].[id] ")
      sql.Append(" WHERE ")

      ' ItemCriteria supplies the IN clause over data sources and its parameters, which are added
      ' to fedPropParams below.
      criteria = New ItemCriteria(CCO, "[p].[DATA_SOURCE]", possibleIDs)
      sql.Append(criteria.SqlClause)

      ' These five names are links handled elsewhere, or properties that should not count as a use
      ' of the item.
      sql.Append(" AND [p].[name] NOT IN (@name1, @name2, @name3, @name4, @name5) ")
      ' Federated and polymorphic types are excluded from the property search.
      sql.Append(" AND [i].[implementation_type]!=@imp_type")
      sql.Append(" AND [i].[implementation_type]!=@imp_type2")
      sql.Append(" ORDER BY [i].name")
      fedPropParams.Add(criteria)
      fedPropParams.Add("@name1", InnovatorDataType.string_, "source_id")
      fedPropParams.Add("@name2", InnovatorDataType.string_, "related_id")
      fedPropParams.Add("@name3", InnovatorDataType.string_, "propertytype_id")
      fedPropParams.Add("@name4", InnovatorDataType.string_, "id")
      fedPropParams.Add("@name5", InnovatorDataType.string_, "config_id")

      fedPropParams.Add("@imp_type", InnovatorDataType.string_, "federated")
      fedPropParams.Add("@imp_type2", InnovatorDataType.string_, "polymorphic")
      rs = InnDatabase.ExecuteSelectCommand(sql.ToString(), fedPropParams)
      If Not rs.Eof Then
        Dim lcuriItemId = String.Empty
        Dim lprevItemId = String.Empty
        Dim lprevItemTypeName = String.Empty
        Dim fedPropNames = New List(Of String)
        ' Rows arrive grouped by item type. The loop runs one step past the last row so the final
        ' group is also written. Example: rows (T1,p1), (T1,p2), (T2,p3) give "p1=@id OR p2=@id"
        ' for T1 and "p3=@id" for T2.
        For count As Integer = 0 To rs.RowsNumber
          ' On the extra step, lprevItemId keeps the last row's id, so the final group is written
          ' under its own type.
          If count < rs.RowsNumber Then
            lprevItemId = CStr(rs.Item("id"))
          End If
          ' A group is written when the type id changes or when the rows are exhausted, never
          ' before the first group has started.
          If (count = rs.RowsNumber OrElse (Not lcuriItemId.Equals(lprevItemId, StringComparison.Ordinal) AndAlso
                                            Not String.IsNullOrEmpty(lcuriItemId))) Then
            ' Each group gets its own uniquely named parameter holding the type id.
            Dim LpprevItemTypeAlias As String = InnovatorDatabase.GetUniqueParamName("B", "source_type",
                                                                                     sqlCmdParams)

            sql = New StringBuilder()
            sql.Append("SELECT [id] AS [source_id], ")
            sql.Append(LpprevItemTypeAlias)
            sql.Append(" AS [source_type], '0' AS use_asterics  FROM ")
            ' lprevItemTypeName still names the finished group's table, because it is updated only
            ' after this block.
            sql.Append(InnDatabase.GetTableName(lprevItemTypeName))
            sql.Append(" WHERE ")
            sql.Append(String.Join(" OR ", fedPropNames.ToArray()))
            'include the source item to the list
            selectWhereUsedItemList.Add(sql.ToString())
            fedPropNames.Clear()
            ' The parameter value is the type id of the group just written.
            sqlCmdParams.Add(LpprevItemTypeAlias, InnovatorDataType.item_, lcuriItemId)

            ' After the final group the loop ends without reading past the rows.
            If count = rs.RowsNumber Then
              Exit For
            End If
          End If

          ' The current row starts, or continues, the group, and its property is added as
          ' "name=@id".
          lcuriItemId = lprevItemId
          lprevItemTypeName = CStr(rs.Item("instance_data"))

          ' Property names come from the Property table and are joined with OR, so any one of them
          ' referring to the item selects the row.
          fedPropNames.Add(CStr(rs.Item("name")) & "=@id")
          rs.MoveNext()
        Next
      End If

      ' All parts, relationship-based and property-based, run as one UNION ALL with a shared
      ' parameter collection.
      If selectWhereUsedItemList.Count > 0 Then
        ' @id is added again because the collection was cleared after the first lookup.
        sqlCmdParams.Add("@id", InnovatorDataType.item_, id)

        ' Each result row names one referring item by its id and its type id.
        Dim usageRs As InnovatorDataSet = InnDatabase.ExecuteSelectCommand(
          String.Join(" UNION ALL ", selectWhereUsedItemList.ToArray), sqlCmdParams)
        While Not usageRs.Eof
          Dim sourceID As String = CStr(usageRs("source_id", Nothing))
          sourceTypeName = CStr(usageRs("source_type", Nothing))

          'collect the ids of each item type to query the specified tables later
          AddToDictionary(sourceIdsByTypeName, sourceTypeName, sourceID)

          ' The asterisk is recorded under type id plus item id, the same key checked when the
          ' summary rows are built.
          If CBool(usageRs("use_asterics", False)) Then
            use_asterics.Add(sourceTypeName & sourceID, Nothing)
          End If
          usageRs.MoveNext()
        End While
      End If

      'Now create a list of queries to get the summary record of each relationship
      selectWhereUsedItemList = New List(Of String)
      ' Second phase: one summary query per referring type, combined in one union and ordered by
      ' type name, keyed name and generation.
      sqlCmdParams.Clear()
      ' Referring ids were grouped per type and de-duplicated by AddToDictionary.
      For Each pair As KeyValuePair(Of String, List(Of String)) In sourceIdsByTypeName
        Dim sourceItemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, pair.Key)

        ' Each type's criteria parameter name gets the counter as suffix, so parameters of
        ' different types cannot collide in the union.
        criteria = New ItemCriteria(CCO, "[id]", pair.Value.ToArray())
        ' parameter names may collide with ItemCriteria but only in between different ItemCriteria nodes
        criteria.ParamName &= CStr(i)
        ' The counter i starts at 0 and is also used as the suffix of the type name parameter.
        sql = New StringBuilder(128)
        sql.Append("SELECT ")
        sql.Append("@itemTypeName_")
        sql.Append(i)
        sql.Append(" AS [itemTypeName], ")
        sql.Append(String.Join(",", selectList))
        sql.Append(" FROM ")
        sql.Append(InnDatabase.GetTableName(sourceItemType.Instance_data))
        sql.Append(" WHERE ")
        sql.Append(criteria.SqlClause)

        sqlCmdParams.Add(criteria)
        ' The type name travels as a parameter, so each row of the union says which type it
        ' belongs to.
        sqlCmdParams.Add("@itemTypeName_" & CStr(i), InnovatorDataType.string_, sourceItemType.Name)

        'the suffix forms different names of the itemTypeName parameter in the union select
        i = i + 1
        ' The counter is advanced only after both parameter names for this type have been used.
        selectWhereUsedItemList.Add(sql.ToString())
      Next
      If selectWhereUsedItemList.Count > 0 Then
        ' The ordering groups the rows by type name, then by keyed name and generation.
        rs = InnDatabase.ExecuteSelectCommand(
          String.Join(" UNION ALL ", selectWhereUsedItemList.ToArray) & " ORDER BY itemTypeName, keyed_name, generation", sqlCmdParams)
        If Not rs.Eof Then
          ' Every row becomes a node carrying its type's icon and label.
          Dim whereUsedNodes(rs.RowsNumber - 1) As WhereUsedItem
          For rowIndex As Integer = 0 To rs.RowsNumber - 1
            Dim usedItemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, CStr(rs.Item("itemTypeName")))
            Dim usedItem As New WhereUsedItem(rs)
            usedItem.ItemTypeName = usedItemType.Name
            usedItem.Icon = usedItemType.Open_icon
            usedItem.ItemTypeLabel = usedItemType.Label
            ' Items recorded as relationship rows get the asterisk before their keyed name.
            If use_asterics.ContainsKey(usedItemType.Id & CStr(rs.Item("id"))) Then
              usedItem.ShowAsterics = True
            End If

            ' Non-versionable types show revision "A" and generation "1" whatever is stored.
            If usedItemType.Is_versionable = False Then
              usedItem.Major_rev = "A"
              usedItem.Generation = "1"
            End If
            whereUsedNodes(rowIndex) = usedItem
            rs.MoveNext()
          Next
          ' The referring items are added under the root node in query order.
          selectWhereUsedItem.Nodes.AddRange(whereUsedNodes)
        End If
      End If

      ' The response envelope is built with a marker inside Result, then split around the marker,
      ' so the where-used XML text can be inserted in its place.
      Dim trailerMarker As XmlElement
      trailerMarker = CCO.XML.MakeBorders(responseDom)
      ' The marker is set as inner text and is later found by plain text search.
      trailerMarker.InnerXml = "{ResultDivider}"
      'leading xml, the structure of the found items, trailing xml
      Dim leadingConcatXml As String = responseDom.OuterXml
      ' The variable named traillingXml_afterResDivider receives the text before the marker.
      Dim traillingXml_afterResDivider As String = responseDom.OuterXml
      traillingXml_afterResDivider = traillingXml_afterResDivider.Substring(0,
                                                                            traillingXml_afterResDivider.IndexOf(
                                                                              "{ResultDivider}",
                                                                              StringComparison.Ordinal))
      ' leadingConcatXml receives the text after the marker.
      leadingConcatXml = leadingConcatXml.Substring(traillingXml_afterResDivider.Length + "{ResultDivider}".Length)
      ' The where-used XML string goes between the two parts, and the reload checks that the
      ' joined text is well-formed XML.
      responseDom.LoadXml(
        String.Join("", New String() {traillingXml_afterResDivider, selectWhereUsedItem.ToString(True), leadingConcatXml}))
    End Sub

    ''' <summary>
    ''' Returns the item type's PossibleIDsInPropertyDataSource as an ArrayList for callers that
    ''' need that type.
    ''' </summary>
    Public Function get_all_type_ids(itemTypeID As String) As ArrayList
      Dim propTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeID)

      Return New ArrayList(propTypeInfo.PossibleIDsInPropertyDataSource)
    End Function

    ''' <summary>
    ''' Adds an id to the list of a type and creates the list on first use.
    ''' </summary>
    Private Shared Sub AddToDictionary(dict As Dictionary(Of String, List(Of String)), sourceTypeName As String, sourceID As String)
      ' Empty ids and a missing dictionary are ignored.
      If Not String.IsNullOrEmpty(sourceID) AndAlso Not (dict Is Nothing) Then
        Dim _IDs As New List(Of String)
        ' An id is added only once per type, so the later IN list holds no duplicates.
        If dict.TryGetValue(sourceTypeName, _IDs) Then
          ' Protect from id duplications in SQL
          If Not _IDs.Contains(sourceID) Then _
            _IDs.Add(sourceID)
        Else
          _IDs = New List(Of String)(2)
          _IDs.Add(sourceID)
          dict.Add(sourceTypeName, _IDs)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Returns every generation of a versionable item, using one idlist request over all rows with
    ''' the same config_id.
    ''' </summary>
    Public Sub GetItemAllVersions(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)

      Dim idlist() As String
      Dim rs As InnovatorDataSet

      Dim item As XmlElement
      Dim id As String
      Dim itemType As ItemTypeInfo
      Dim qryDom As XmlDocument

      ' perform a select of all versions of the requested item...
      ' (config_id=config_id) is needed to get a list of all id's in that config, including the top item.  Then get the item for those id's only

      item = CCO.XML.GetNotNullRequestItem(itemDom)
      ' Any generation's id works, since all rows sharing its config_id are found.
      id = CCO.XML.GetNotEmptyId(item)
      itemType = CCO.Cache.GetItemTypeFromCache(item)
      ' Non-versionable types are rejected before any query runs.
      If Not itemType.Is_versionable Then
        Throw ServerExceptionFactory.Create(CCO.ErrorLookup, GetType(ItemTypeNotVersionableException))
      End If

      ' Create a list of guids under the top item Id using an SQL select
      Dim params = New InnovatorDBCommandParameterCollection()
      params.Add("@id", InnovatorDataType.item_, id)

      ' The self-join on config_id returns the ids of every generation, the requested one
      ' included.
      rs = InnDatabase.ExecuteSelectCommand(
        " SELECT ft.id " &
        " FROM " & InnDatabase.GetTableName(itemType.Instance_data) & " ft " &
        " INNER JOIN " & InnDatabase.GetTableName(itemType.Instance_data) & " st " &
        " ON ft.config_id = st.config_id WHERE st.id = @id", params)
      If rs.Eof Then
        Throw ItemNotFoundException.Create(CCO.ErrorLookup, New FailedItemDetails(itemType.Name, CriteriaType.Id, id))
      End If
      ' The array gets one slot per row and is filled by reading the rows in order.
      ReDim idlist(rs.RowsNumber - 1)
      For i As Integer = 0 To rs.RowsNumber - 1
        idlist(i) = CStr(rs.Item("id"))
        rs.MoveNext()
      Next

      qryDom = CreateXMLDocument()
      ' The ids are joined into an idlist, so GetItem_Implementation queries exactly these rows.
      qryDom.LoadXml(
        "<Item type='" & itemType.Name & "' idlist='" & String.Join(",", idlist) & "'/>")
      item = CType(qryDom.SelectSingleNode("/Item"), XmlElement)

      ' Generation is added after the type's default order, so generations appear in sequence
      ' within each group of the default order.
      Dim order_by As String = itemType.GetOrderBy(CCO)
      If String.IsNullOrEmpty(order_by) Then
        order_by = "generation"
      Else
        order_by = order_by & "," & itemType.Instance_data & ".generation"
      End If

      ' order_by is the fallback attribute read when orderBy is missing.
      item.SetAttribute("order_by", order_by)
      ' levels 0 with curLevel -1 fetches the items without relationships, and permissions are
      ' enforced.
      CallGetItemAndDoNotIgnorePermissions(item, responseDom, -1, 0, False)
    End Sub

    ''' <summary>
    ''' Kept for compatibility; every call raises NotImplementedException through
    ''' GetHistoryItems_Implementation.
    ''' </summary>
    <Obsolete("Do not use in server code", False)>
    Public Sub GetHistoryItems(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
      GetHistoryItems_Implementation()
    End Sub

    ''' <summary>
    ''' Always throws, whatever the input.
    ''' </summary>
    Friend Shared Sub GetHistoryItems_Implementation()
      Throw New NotImplementedException("This method does not contain any logic due to new implementation of History Tracking.")
    End Sub

    ''' <summary>
    ''' Runs the standard GetItem with the same documents.
    ''' </summary>
    Public Sub GetItemConfig(inDom As XmlDocument, outDom As XmlDocument)
      GetItem(inDom, outDom)
    End Sub

    ''' <summary>
    ''' Runs GetItemRepeatConfig on the request, puts its result into the response and applies the
    ''' onAfterMethod event.
    ''' </summary>
    Public Sub GetItemRepeatConfig(itemDom As XmlDocument, responseDom As XmlDocument)
      Dim getItemStepByStep As GetItemRepeatConfig
      ' A request the constructor rejects with ArgumentException leaves the response unchanged.
      Try
        getItemStepByStep = New GetItemRepeatConfig(CCO, itemDom)
      Catch e As ArgumentException
        Return
      End Try
      Dim resultDom As XmlDocument = getItemStepByStep.m()
      Dim root As XmlElement = CCO.XML.GetNotNullRequestItem(itemDom)
      Dim itemType As ItemTypeInfo = CCO.Cache.GetItemTypeFromCache(root)
      Dim onAfterExecutedResultDom As XmlDocument = CreateXMLDocument()
      ' The response is replaced by an imported copy of the result.
      responseDom.RemoveAll()
      responseDom.AppendChild(responseDom.ImportNode(resultDom.DocumentElement, True))
      ' On success, a result that is not already a SOAP envelope is wrapped in one; on failure the
      ' event's own output becomes the response.
      If CCO.ApplyItem.ExecuteServerEvent(responseDom, onAfterExecutedResultDom, itemType.Id, "onAfterMethod") Then
        ' A result whose root is already Envelope is left as it is.
        If Not responseDom.DocumentElement.LocalName = "Envelope" Then
          ' appends Soap wrappers
          MakeBorders(onAfterExecutedResultDom)
          ' The borders are built in the event's document, then imported, so the existing root can
          ' be moved into their Result.
          Dim bordersXMLNode As XmlNode = responseDom.ImportNode(onAfterExecutedResultDom.DocumentElement, True)
          ' Moving the root into Result leaves the response without a root, so the borders element
          ' can then be appended as the new root.
          bordersXMLNode.SelectSingleNode(
              "*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result").
              AppendChild(responseDom.DocumentElement)
          responseDom.AppendChild(bordersXMLNode)
        End If
      Else
        ' The event's output is copied by serializing and reloading it.
        responseDom.LoadXml(onAfterExecutedResultDom.OuterXml)
      End If
    End Sub

    ''' <summary>
    ''' Returns an ItemType with its client-side definition. The definition is built once per id
    ''' through the cache helper. Action and Report items the user may not get are reduced to their
    ''' ids in the imported copy, on every call.
    ''' </summary>
    Friend Sub GetItemTypeForClient(inDom As XmlDocument, outDom As XmlDocument)
      Dim root As XmlElement
      Dim item As XmlElement
      Dim id As String
      Dim configItemType As ItemTypeInfo
      Dim id_attr As String
      Dim relatedItemType As ItemTypeInfo
      Dim security As Boolean
      Dim itemDom As XmlElement
      Dim securityDom As XmlDocument
      Dim borders As XmlElement
      Dim documentElement As XmlNode
      Dim name As String

      ' The first ItemType Item anywhere in the request is used.
      root = CType(inDom.SelectSingleNode("//Item[@type='ItemType']"), XmlElement)
      If root Is Nothing Then
        XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified")
        Return
      End If
      ' The id property is checked first and the name second; with neither, a fault is returned.
      id_attr = CCO.XML.GetItemProperty(root, "id")
      If (id_attr Is Nothing) Then
        name = CCO.XML.GetItemProperty(root, "name")
        If (name Is Nothing) Then
          XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified")
          Return
        End If
        ' A name is turned into the type's id through the cache, so the cache helper is always
        ' keyed by id.
        configItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, name)
        id_attr = configItemType.Id
      Else
        configItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, id_attr)
        name = configItemType.Name
      End If
      ' The cache helper is given the builder and the id. A Nothing result means the build failed
      ' and leads to a fault.
      itemDom = CCO.Cache.CacheDriverStringToXmlElement("GetItemTypeForClient",
                                             AddressOf GetItemTypeForClient_Implementation, id_attr)

      If itemDom Is Nothing Then
        XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault,
                        "There was an error while getting ItemType " & name)
        Return
      End If
      ' The definition is imported into the response, so the per-user changes below do not touch
      ' the cached element.
      borders = MakeBorders(outDom)
      documentElement = outDom.ImportNode(itemDom, True)
      securityDom = CCO.XML.CreateXMLDocument()
      ' Each Action and Report referenced from the relationships is checked for can_get by the
      ' current user.
      For Each item In documentElement.SelectNodes("Relationships/Item/related_id/Item[@type='Action' or @type='Report']")
        id = item.GetAttribute("id")
        relatedItemType = CCO.Cache.GetItemTypeFromCache(item)
        security = CCO.Permissions.GetPermissions(id, relatedItemType.Id, "can_get", securityDom)
        If Not security Then
          ' Without permission the related_id keeps only the id text, and the action or report
          ' definition is removed.
          item.ParentNode.InnerText = id
        End If
      Next
      ' class_structure is generated for each call from the cached type info and the definition's
      ' label.
      CCO.XML.SetItemProperty(documentElement, "class_structure",
                          configItemType.ClassStructure.ToXml(New XmlDocument(), configItemType,
                                                              CCO.XML.GetItemProperty(documentElement, "label"), CCO).OuterXml)
      borders.AppendChild(documentElement)
    End Sub

    ''' <summary>
    ''' Builds the client definition of an item type: one nested get for properties, views, actions,
    ''' reports, events, morphae and relationship types, then a follow-up for unexpanded actions and
    ''' reports, then the relationships tab bar XML.
    ''' </summary>
    Private Function GetItemTypeForClient_Implementation(id As String) As XmlElement
      Dim relationshipsNamesDT As String
      Dim ItemTypeExportDetails As XmlDocument
      Dim qryDom As XmlDocument
      Dim id_attr_value As String
      Dim propName As String
      Dim relationshipNode As XmlElement
      Dim dom As XmlElement
      Dim sqlResult_newData As XmlElement

      'select the ItemType with its properties, views, actions, reports, events and relationship types
      relationshipsNamesDT =
        "name, label, is_versionable,use_src_access,manual_versioning,is_dependent,is_relationship,allow_private_permission,large_icon,"
      ' The select list is built in parts, and it names the ItemType's own properties returned to
      ' the client.
      relationshipsNamesDT &= "auto_search,default_page_size,implementation_type,structure_view,maxrecords,class_structure,show_parameters_tab,open_icon,"
      relationshipsNamesDT &= "history_template,instance_data"
      ' Every inline relationship has isCriteria='0', so it only asks for data and does not filter
      ' the item type.
      qryDom = CCO.XML.CreateXMLDocument("<Item type='ItemType' action='get' select='" &
                              relationshipsNamesDT &
                              "'><id>" & id & "</id><Relationships><Item type='Property' action='get' select='name,label,data_type,data_source,class_path,category_by,column_alignment,column_width,default_search,default_value,foreign_property,help_text,help_tooltip,is_hidden,is_hidden2,is_indexed,is_keyed,is_multi_valued,is_required,item_behavior,keyed_name_order,max_range,min_range,order_by,pattern,prec,range_inclusive,readonly,scale,sort_order,stored_length' isCriteria='0'><Relationships><Item type='Grid Event' action='get' select='grid_event,related_id(name,method_type,method_code),source_id(name,source_id)' isCriteria='0'/></Relationships></Item><Item type='View' action='get' select='role,form_classification,type,sort_order,display_priority,related_id(name)' isCriteria='0'/><Item type='TOC View' action='get' select='form,start_page,parameters,related_id(name)' isCriteria='0'/><Item type='Item Action' action='get' select='sort_order,related_id' isCriteria='0'><related_id><Item type='Action' action='get' select='name,label,location,body,target,type,method,on_complete' isCriteria='0'><method><Item type='Method' action='get' select='name,method_type,method_code,comments' isCriteria='0'/></method></Item></related_id></Item><Item type='Item Report' action='get' select='sort_order,related_id' isCriteria='0'><related_id><Item type='Report' action='get' select='name,label,description,location,report_query,target,type,xsl_stylesheet,method' isCriteria='0'><method><Item type='Method' action='get' select='name,method_type,method_code,comments' isCriteria='0'/></method></Item></related_id></Item><Item type='Client Event' action='get' select='client_event,related_id(name)' isCriteria='0'/><Item type='Morphae' action='get' select='related_id(name,label)' isCriteria='0'/><Item type='RelationshipType' action='get' select='name,label,auto_search,copy_permissions,core,default_page_size,description,grid_view,hide_in_all,inc_rel_key_name,inc_related_key_name,is_list_type,max_occurs,min_occurs,new_show_related,related_notnull,related_option,create_related,use_src_access,source_id,relationship_id,related_id' related_expand='0' isCriteria='0'><Relationships><Item type='Relationship View' action='get' select='form,grid,start_page,parameters,related_id' related_expand='0' isCriteria='0'/><Item type='Relationship Grid Event' action='get' select='grid_event,related_id(name,method_type,method_code)' isCriteria='0'/></Relationships></Item></Relationships></Item>")
      ItemTypeExportDetails = CCO.XML.CreateXMLDocument()
      ' This runs with permissions ignored and current generations only, at level 0 of 3, so three
      ' levels of nesting are read.
      GetItem_Implementation(qryDom.DocumentElement, True, 0, 3, True, ItemTypeExportDetails)
      ' Any fault makes the builder return Nothing, which the caller reports as a fault.
      If XML.HasAnyFault(ItemTypeExportDetails) Then
        Return Nothing
      End If
      Dim GetItemTypeForClient_workingDom As XmlElement
      Dim TempDom As XmlDocument
      GetItemTypeForClient_workingDom = CCO.XML.GetNotNullResponseItem(ItemTypeExportDetails)
      TempDom = Nothing
      ' Action and Report references that came back as an id text only are fetched again below.
      For Each relationshipNode In GetItemTypeForClient_workingDom.SelectNodes(
        "Relationships/Item[@type='Item Action' or @type='Item Report']/related_id") 'start Post-processing
        ' Only related_id elements holding an id without a nested Item are refetched.
        If relationshipNode.SelectSingleNode("Item") Is Nothing AndAlso Not relationshipNode.InnerText = "" Then
          id_attr_value = relationshipNode.GetAttribute("type")
          ' The nested Action or Report request from the query document is reused with the id set,
          ' so the same select and method expansion apply.
          dom = CType(qryDom.SelectSingleNode("Item/Relationships/Item/related_id/Item[@type='" & id_attr_value & "']"), XmlElement)
          If Not dom Is Nothing Then
            dom.SetAttribute("id", relationshipNode.InnerText)
            If TempDom Is Nothing Then
              TempDom = CCO.XML.CreateXMLDocument()
            End If
            ' The refetch runs at level 0 of 1 with permissions ignored, so it skips relationships
            ' while still expanding the method reference.
            GetItem_Implementation(dom, True, 0, 1, True, TempDom)
            If Not XML.HasAnyFault(TempDom) Then ' if no fault occurred, then get the result
              sqlResult_newData = CCO.XML.GetNotNullResponseItem(TempDom)
              ' On success the related_id content becomes the fetched item.
              If Not sqlResult_newData Is Nothing Then relationshipNode.InnerXml = sqlResult_newData.OuterXml
            End If
          End If
        End If
      Next
      ' A new request names the item type for the tab bar generator; buff receives its response.
      ItemTypeExportDetails = CCO.XML.CreateXMLDocument()
      Dim buff As XmlDocument = CCO.XML.CreateXMLDocument()
      ItemTypeExportDetails.LoadXml("<Item type='" & CCO.XML.GetItemProperty(GetItemTypeForClient_workingDom, "name") & "'/>")
      CCO.GetItemGrid.GenerateRelationshipsTabbar(ItemTypeExportDetails, buff)
      Dim grid_xml As XmlNode
      ' The first element nested two levels under Body is taken as the tab bar XML.
      grid_xml = buff.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*/*")
      If Not grid_xml Is Nothing Then
        propName = "relationships_tabbar_xml"
        ' The tab bar is stored as serialized text in a property of the definition.
        CCO.XML.SetItemProperty(GetItemTypeForClient_workingDom, propName, grid_xml.OuterXml)
      End If
      Return GetItemTypeForClient_workingDom
    End Function

    ''' <summary>
    ''' Returns a form with its events, body and fields. A name is first resolved to an id, and the
    ''' definition is built through the cache helper keyed by that id.
    ''' </summary>
    Friend Sub GetFormForDisplay(inDom As XmlDocument, outDom As XmlDocument)
      Dim root As XmlElement
      Dim id_attr As String
      Dim params As InnovatorDBCommandParameterCollection
      Dim form_dom As XmlElement

      ' The first Form Item anywhere in the request is used, identified by an id or a name
      ' property.
      root = CType(inDom.SelectSingleNode("//Item[@type='Form']"), XmlElement)
      If root Is Nothing Then
        XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified")
        Return
      End If
      ' A missing id property leads to the name lookup; a request with neither is rejected with a
      ' fault.
      id_attr = CCO.XML.GetItemProperty(root, "id")
      params = New InnovatorDBCommandParameterCollection()

      If id_attr Is Nothing Then
        Dim name_value As String = CCO.XML.GetItemProperty(root, "name")

        If (name_value Is Nothing) Then
          XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified")
          Return
        End If
        Dim rs As InnovatorDataSet
        ' Looks the form up by name with a parameter, and the first matching row gives the id.
        Dim sql As New StringBuilder("SELECT id FROM ")
        sql.Append(InnDatabase.GetTableName("FORM"))
        sql.Append(" WHERE name=@name")

        params.Add("@name", InnovatorDataType.string_, name_value)
        rs = InnDatabase.ExecuteSelectCommand(sql.ToString(), params)
        ' An unknown name raises the item-not-found exception.
        If rs.Eof Then
          Throw ItemNotFoundException.Create(CCO.ErrorLookup, New FailedItemDetails("Form", CriteriaType.Name, name_value))
        End If
        id_attr = CStr(rs.Item("id"))
      End If
      ' A Nothing result from the builder becomes a fault naming the id.
      form_dom = CCO.Cache.CacheDriverStringToXmlElement("GetFormForDisplay",
                                              AddressOf GetFormForDisplay_Implementation, id_attr)
      If form_dom Is Nothing Then
        XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault,
                        "There was an error while getting Form " & id_attr)
        Return
      End If
      ' The cached element is imported into the response, so the cached copy is never attached to
      ' the output.
      Dim borders = MakeBorders(outDom)
      borders.AppendChild(outDom.ImportNode(form_dom, True))
    End Sub

    ''' <summary>
    ''' Builds the form definition through the public GetItem, so permissions and events apply. Any
    ''' fault makes it return Nothing.
    ''' </summary>
    Private Function GetFormForDisplay_Implementation(id As String) As XmlElement
      Dim form_to_get As XmlDocument

      form_to_get =
          CCO.XML.CreateXMLDocument(
              "<Item type='Form' action='get' select='locked_by_id,keyed_name,name,description,core,stylesheet,height,width,label'>" &
              "<id>" & id & "</id>" &
              "<Relationships>" &
              "<Item type='Form Event' action='get' select='keyed_name,form_event,related_id(keyed_name,name,method_type,method_code)' isCriteria='0'/>" &
              "<Item type='Body' action='get' select='keyed_name,bg_color,bg_image,bg_repeat,bg_attach,css' isCriteria='0'>" &
              "<Relationships>" &
              "<Item type='Field' action='get' select='keyed_name,name,css,orientation,list_no_blank,field_type,propertytype_id,tab_index,tab_stop,is_visible,text_align,font_color,positioning,z_index,x,y,width,height,clip_rectangle,clip_overflow,border_width,legend,label_position,label,default_value,font_family,font_size,font_weight,bg_color,display_length,textarea_rows,textarea_cols,listbox_size,html_code,is_disabled,container,sort_order' isCriteria='0'>" &
              "<Relationships>" &
              "<Item type='Field Event' action='get' select='keyed_name,field_event,related_id(keyed_name,name,method_type,method_code)' isCriteria='0'/>" &
              "</Relationships>" &
              "</Item>" &
              "</Relationships>" &
              "</Item>" &
              "</Relationships>" &
              "</Item>")

      ' The nested request reads the form, its events, its body, the body's fields and the fields'
      ' events in one call.
      Dim form_to_get_security_dom As XmlDocument = CCO.XML.CreateXMLDocument()
      ' Goes through CCO's GetItem, which reads the request item from the document.
      CCO.GetItem.GetItem(form_to_get, form_to_get_security_dom)

      ' A fault, including the not-found fault, gives Nothing, and the caller reports an error.
      If XML.HasAnyFault(form_to_get_security_dom) Then
        Return Nothing
      End If

      Return CCO.XML.GetNotNullResponseItem(form_to_get_security_dom)

    End Function

    ''' <summary>
    ''' One parsed entry of the select attribute: the property name and the text inside its
    ''' parentheses, with commas restored.
    ''' </summary>
    Private Class SubSelect
      Private _name As String
      Private _subselect As String

      Public Sub New(Name As String, subSelectText As String)
        _name = Name
        _subselect = subSelectText
      End Sub

      Friend ReadOnly Property Name() As String
        Get
          Return _name
        End Get
      End Property

      Friend ReadOnly Property Subselect() As String
        Get
          Return _subselect
        End Get
      End Property
    End Class

    ''' <summary>
    ''' One relationship type to fetch. It holds its own select, the sub config path after "/" in
    ''' config_path, and the sub-select after "/" in the matching select element.
    ''' ProcessRelationships turns these into the nested request's select and config_path.
    ''' </summary>
    Private Class ConfigPathElement
      Private _name As String
      Private _subselect As String
      Private _subConfigPath As String
      Private _subSelectStr4SubConfigPath As String

      ''' <summary>
      ''' The constructor order differs from the order GetItem_Implementation passes its values in:
      ''' the second argument is the select, the third the sub config path, the fourth the
      ''' sub-select.
      ''' </summary>
      Public Sub New(Name As String, subSelectText As String, subConfigPathText As String, subSelectStrForSubConfigPath As String)
        _name = Name
        _subselect = subSelectText
        _subConfigPath = subConfigPathText
        _subSelectStr4SubConfigPath = subSelectStrForSubConfigPath
      End Sub

      Friend ReadOnly Property Name() As String
        Get
          Return _name
        End Get
      End Property

      Friend ReadOnly Property Subselect() As String
        Get
          Return _subselect
        End Get
      End Property

      Friend ReadOnly Property SubConfigPath() As String
        Get
          Return _subConfigPath
        End Get
      End Property

      Friend ReadOnly Property SubSelectStr4SubConfigPath() As String
        Get
          Return _subSelectStr4SubConfigPath
        End Get
      End Property
    End Class

    ''' <summary>
    ''' One result column: the property, what the column holds (Flags), its ordinal in the result
    ''' set, whether it is returned, and the sub-select for item expansion.
    ''' </summary>
    Private Class SelectedColumnInfo
      Private _prop As PropertyInfo
      Private _flag As SelectedColumnInfo.Flags
      ''' <summary>
      ''' Marks source properties added only so foreign values can be checked; CreateXmlDom never
      ''' writes them.
      ''' </summary>
      Friend IsNotForReturn As Boolean
      ''' <summary>
      ''' The ordinal in the result row. Generated columns of an item property follow its value
      ''' column directly.
      ''' </summary>
      Friend Index As Integer
      ''' <summary>
      ''' The sub-select text from the select attribute, used when the referenced items or
      ''' multi-value lists are expanded.
      ''' </summary>
      Friend SubSelectList As String

      Public Sub New(propInfo As PropertyInfo, flagValue As SelectedColumnInfo.Flags)
        _prop = propInfo
        _flag = flagValue
      End Sub

      ''' <summary>
      ''' Used for generated columns, whose ordinal is known when they are created.
      ''' </summary>
      Public Sub New(propInfo As PropertyInfo, flagValue As SelectedColumnInfo.Flags, columnIndex As Integer)
        _prop = propInfo
        _flag = flagValue
        Index = columnIndex
      End Sub

      Friend ReadOnly Property Prop() As PropertyInfo
        Get
          Return _prop
        End Get
      End Property

      Friend ReadOnly Property Flag() As SelectedColumnInfo.Flags
        Get
          Return _flag
        End Get
      End Property

      ''' <summary>
      ''' CreateXmlDom uses this to swap a foreign column to its target property and back again.
      ''' </summary>
      Friend Sub AssignAnotherProp(newProp As PropertyInfo)
        _prop = newProp
      End Sub

      ' Creates the additional columns (keyed name, type name, permission) selected for an item property.
      Friend Shared Function GenerateColumnsInfo(propInfo As PropertyInfo, ByRef counter As Integer, proxy As CCProxy) As List(Of SelectedColumnInfo)
        Dim result As New List(Of SelectedColumnInfo)
        ' A foreign property gets extra columns only when its target property is an item
        ' reference; otherwise it has a value column only.
        If propInfo.Data_type = InnovatorDataType.foreign_ Then
          Dim innerSourceProp As PropertyInfo
          Dim fevSourceProp As PropertyInfo = proxy.CCO.Cache.GetPropertyInfoByIdFromCache(propInfo.Source_id, propInfo.Data_source)
          If fevSourceProp Is Nothing Then
            proxy.CCO.Utilities.RollbackTransactionsAndThrowException("GetSelectSql: Data_source for foreign property '" & propInfo.Name & "' is not set or incorrect")
            Return result
          End If
          ' The target is looked up on the data source of the source property.
          innerSourceProp = proxy.CCO.Cache.GetPropertyInfoByIdFromCache(fevSourceProp.Data_source, propInfo.Foreign_property)
          ' Non-item targets return no extra columns, so no keyed name or permission is read for
          ' them.
          If Not innerSourceProp.Data_type = InnovatorDataType.item_ Then
            Return result
          End If
        End If
        ' Each extra column pre-increments the counter. From counter 4 the columns are keyed name
        ' 5, type 6 and permission 7, and the counter ends at 7.
        If propInfo.Data_type = InnovatorDataType.item_ Or propInfo.Data_type = InnovatorDataType.foreign_ Then
          counter += 1
          result.Add(New SelectedColumnInfo(propInfo, SelectedColumnInfo.Flags.KeyedName, counter))
          counter += 1
          result.Add(New SelectedColumnInfo(propInfo, SelectedColumnInfo.Flags.TypeName, counter))
          ' The permission column exists only when the property has a data source to check.
          If Not String.IsNullOrEmpty(propInfo.Data_source) Then
            counter += 1
            result.Add(New SelectedColumnInfo(propInfo, SelectedColumnInfo.Flags.Permission, counter))
          End If
        End If
        Return result
      End Function

      ''' <summary>
      ''' Value is the property's own data; the other three are the columns generated for item
      ''' references.
      ''' </summary>
      Friend Enum Flags As Integer
        Value = 0
        KeyedName = 1
        TypeName = 2
        Permission = 3
      End Enum
    End Class

    ''' <summary>
    ''' Where-used tree node that can show a leading "* " before its keyed name.
    ''' </summary>
    Private Class WhereUsedItem
      Inherits StructureItem
      Private _showAsterics As Boolean

      Public WriteOnly Property ShowAsterics() As Boolean
        Set(value As Boolean)
          _showAsterics = value
        End Set
      End Property

      Public Sub New(rs As InnovatorDataSet)
        MyBase.New(rs)
      End Sub

      ''' <summary>
      ''' The asterisk is added on read, so the stored keyed name stays unchanged.
      ''' </summary>
      Public Overrides Property Keyed_name() As String
        Get
          Dim val = MyBase.Keyed_name
          If _showAsterics Then
            val = "* " & val
          End If
          Return val
        End Get
        Set(value As String)
          MyBase.Keyed_name = value
        End Set
      End Property
    End Class
  End Class

End Namespace
