' A single-member contract taking a license string and returning a string result.
Imports System

namespace Aras.Server.LicenseManager
	Interface ILicenseManager
		Function Validate(ByVal license As String) As String
	End Interface
End namespace
