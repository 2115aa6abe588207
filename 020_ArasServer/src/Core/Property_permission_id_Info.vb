' Supplies the SQL value expression for the permission_id column when an item is copied, appending
' it to the insert values being built. Relationships that use source access take the permission of
' the copied source item through a subselect; other items get null or the command parameter.
Imports System.Globalization

Namespace Aras.Server.Core
	<Serializable()> _
	Friend Class Property_permission_id_Info
		Inherits ItemPropertyInfo

		Friend Sub New(ByVal rs As InnovatorDataSet)
			MyBase.New(rs)
		End Sub

		Protected Friend Overrides Function OnCopy(ByVal copyEventData As OnPropertyCopyEventData, ByVal instertedFields As Text.StringBuilder, ByVal instertedValues As Text.StringBuilder) As Boolean
			' The base result is ignored; this method always returns True.
			MyBase.OnCopy(copyEventData, instertedFields, instertedValues)
			Dim itemType As ItemTypeInfo = copyEventData.ItemType
			Dim sqlValue As String
			If itemType.IsRelationshipAndUseSrcAccess Then
				Dim srcOriginId As String = CStr(copyEventData.RS("source_id", Nothing))
				Dim srcCopyInfo As CopiedItemInfo = Nothing
				Dim copiedItemsList As CopiedItemsList = copyEventData.CopiedItems
				' The source is looked up among copied items, then checked against the copy root;
				' any other source throws.
				If Not copiedItemsList.TryGetValue(srcOriginId, srcCopyInfo) Then
					If copiedItemsList.RootItemOriginalId = srcOriginId Then
						srcCopyInfo = copiedItemsList.RootItemCopiedAs
					Else
						Throw New NotImplementedException("Property_permission_id_Info.OnCopy")
					End If
				End If
				sqlValue = String.Format(CultureInfo.InvariantCulture, _
					"(SELECT permission_id FROM {0} WHERE id={1})" _
					, copyEventData.DbConnection.GetTableName(srcCopyInfo.ItemType.Instance_data) _
					, copyEventData.CommandParameter.Name)
				' The parameter is bound to the copy's new id, not the original source id.
				copyEventData.CommandParameter.Value = srcCopyInfo.NewId
			ElseIf String.IsNullOrEmpty(copyEventData.NewPermissionId) Then
				' With no new permission id the column gets a literal SQL null.
				sqlValue = "null"
			Else
				sqlValue = copyEventData.CommandParameter.Name
			End If
			instertedValues.Append(sqlValue)
			Return True
		End Function

	End Class

End Namespace
