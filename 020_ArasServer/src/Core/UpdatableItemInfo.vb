' Holds a snapshot of an item's row fields, read once from a data set row in the constructor.
Imports Aras.Server.Security
Imports Aras.Server.Core.ItemMirrorHandlers

Namespace Aras.Server.Core
	Friend Class UpdatableItemInfo
		Friend id As String
		Friend permission_id As String
		Friend team_id As String
		Friend doVersionAspect As DoVersionAspectInfo
		Friend classification As String
		Friend old_default_lcm_id As String
		Friend locked_by_id As String
		Friend current_state As String
		Friend set_is_released As Boolean

		Friend Sub New(ByVal itemTypeInfo As ItemTypeInfo, ByVal rs As InnovatorDataSet)
			' The id is read with no default, unlike the other columns.
			Me.id = CStr(rs("id"))
			Me.permission_id = CStr(rs("permission_id", ""))
			Me.team_id = CStr(rs("team_id", ""))
			Me.current_state = CStr(rs("current_state", ""))
			Me.set_is_released = CBool(rs("set_is_released", False))
			' locked_by_id and the old lifecycle map id default to Nothing rather than an empty
			' string, so an absent value stays distinguishable; the latter comes from the lcm_id
			' column.
			Me.locked_by_id = CStr(rs("locked_by_id", Nothing))
			Me.old_default_lcm_id = CStr(rs("lcm_id", Nothing))
			Me.classification = CStr(rs("classification", ""))
		End Sub

		Friend MustInherit Class DoVersionAspectInfo

		End Class
	End Class
End Namespace
