' Defines InnovatorServerException subclasses whose constructors fix a SOAP fault code named
' "Server." plus the class name, under the "SOAP-ENV" prefix. The fault text, and where given
' failed item details and an inner exception, are passed to the base unchanged. The constructors
' are Friend, so only code in this assembly can create these exceptions.
Imports System.Xml

Namespace Aras.Server.Core
#Region "Invalid Credentials Exceptions (SuperUser, User and others)"
<Serializable()> _
Public Class InvalidSuperUserIDException
    Inherits InnovatorServerException

    Friend Sub New(ByVal faultString As String)
        ' This exception has no failed item details; only the fault code and text are passed.
        MyBase.New(New XmlQualifiedName("Server.InvalidSuperUserIDException", "SOAP-ENV"), faultString)
    End Sub
End Class
#End Region

#Region "Neither Id, nor Where specified exception"
<Serializable()> _
Public Class NeitherIdNorWhereIsSpecifiedException
		Inherits InnovatorServerException

		Friend Sub New(ByVal faultString As String, itemDetails As FailedItemDetails)
			' The details of the item lacking both an id and a where clause go to the base with
			' the fault text.
			MyBase.New(New XmlQualifiedName("Server.NeitherIdNorWhereIsSpecifiedException", "SOAP-ENV"), faultString, itemDetails)
		End Sub
	End Class

#End Region

	#Region "Pattern Mistmatch Exception"
		<Serializable()> _
		Public Class PatternMistmatchException
			Inherits InnovatorServerException

			Friend Sub New(ByVal faultString As String, failedItem As FailedItemDetails, innerException As Exception)
				' The failed item and the inner exception are both kept.
				MyBase.New(New XmlQualifiedName("Server.PatternMistmatchException", "SOAP-ENV"), faultString, failedItem, innerException)
			End Sub
		End Class

	#End Region
End Namespace
