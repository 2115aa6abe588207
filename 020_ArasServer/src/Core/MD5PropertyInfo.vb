' Describes a property kind that can be neither searched nor read back. Any search condition
' becomes a clause that is false for every row. Reading a value from a record set or building its
' XML element yields Nothing.
Imports System.Xml
Imports Aras.Server.Core.CryptoArasProxy

Imports System.Security.Cryptography
Imports System.Reflection


Namespace Aras.Server.Core
	<Serializable()> _
	Friend Class MD5PropertyInfo
		Inherits PropertyInfo

		Friend Sub New(ByVal rs As InnovatorDataSet)
			MyBase.New(rs)
		End Sub

		Protected Friend Overrides Function ConvertCriteriaToSqlClause(ByVal cco As CallContext, ByVal tableName As String, ByVal condition As String, ByVal value As String, ByVal languageCode As String, ByVal dbCmdParams As InnovatorDBCommandParameterCollection) As String
			' The value, condition and parameter collection are ignored, so no parameter is added
			' and any filter on this property matches no rows.
			Return "1 = 0"
		End Function

		Friend Overrides Function GetValueFromRecordSet(ByVal cco As CallContext, ByVal rs As InnovatorDataSet, ByVal columnAlias As String) As String
			' No value is read, whatever the record set holds.
			Return Nothing
		End Function

		Friend Overrides Function CreateXmlElement(ByVal cco As CallContext, ByVal rs As InnovatorDataSet, ByVal selectIsEmpty As Boolean, ByVal parentElement As XmlElement, ByVal columnAlias As String) As XmlElement
			Return Nothing
		End Function

	End Class
End Namespace
