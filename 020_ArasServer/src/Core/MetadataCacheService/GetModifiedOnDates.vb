' Exposes three requests that differ only in which controller they build: item type, form or list.
' Each builds its controller from the inherited call context with False and passes it to the
' inherited GetResultXml, returning that response unchanged.
Imports Aras.Server.Core

Namespace Aras.Server.Core.MetadataCacheService
	Friend Class GetModifiedOnDates
		Inherits GetItemForCache

		Friend Sub New(ByVal Context As CallContext)
			MyBase.New(Context)
		End Sub
		Friend Function GetItemDates() As IResponse
			Dim controller As New ItemTypeRequestController(CCO, False)
			Return GetResultXml(controller)
		End Function
		Friend Function GetFormDates() As IResponse
			Dim controller As New FormRequestController(CCO, False)
			Return GetResultXml(controller)
		End Function
		Friend Function GetListDates() As IResponse
			Dim controller As New ListRequestController(CCO, False)
			Return GetResultXml(controller)
		End Function
	End Class
End Namespace
