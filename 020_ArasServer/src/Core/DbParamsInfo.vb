' Bundles five database parameter names with a command parameter collection; copies of the
' structure share the same collection object.
Namespace Aras.Server.Core
	Friend Structure DbParamsInfo
		Public DbParamNmCanGet As String
		Public DbParamNmCanDiscover As String
		Public DbParamNmCurIdentityList As String
		Public DbParamNmIPAddr As String
		Public DbParamNmCurUserId As String
		Friend dbParams As InnovatorDBCommandParameterCollection
	End Structure
End Namespace
