' Wraps any type that has a public String Validate(String) method as an ILicenseManager and calls
' that method by reflection. The factory checks the signature once. The wrapper invokes the method
' on Nothing when it is static; otherwise it uses a single instance, built with the parameterless
' constructor on first use and reused afterwards.
Imports System.Reflection

Namespace Aras.Server.LicenseManager
    Friend NotInheritable Class LicenseManagerFactory
        Private Sub New()
        End Sub

        Friend Shared Function CreateInstance(ByVal type As Type) As ILicenseManager
            ' GetMethod matches by name and exactly one String parameter; the return type is
            ' checked separately.
            Dim validateMethod As MethodInfo = type.GetMethod("Validate", New Type() {GetType(String)})
            If validateMethod Is Nothing OrElse validateMethod.ReturnType IsNot GetType(String) Then
                Throw New NotSupportedException("Type " & type.FullName & " doesn't implement string Validate(string license) method.")
            End If
            Return New LicenseManagerWrapper(validateMethod)
        End Function
    End Class

    Friend Class LicenseManagerWrapper
        Implements ILicenseManager

        Friend Sub New(ByVal validateMethod As MethodInfo)
            Me.validateMethod = validateMethod
        End Sub

        Private Function GetInstanceToRunValidateMethodOn() As Object
            If validateMethod.IsStatic Then
                Return Nothing
            End If

            If _instance Is Nothing Then
                _instance = validateMethod.DeclaringType.GetConstructor(Type.EmptyTypes).Invoke(Nothing)
            End If

            Return _instance
        End Function

        Private _instance As Object
        Private validateMethod As MethodInfo

        Friend Function Validate(ByVal license As String) As String Implements ILicenseManager.Validate
            Return CStr(validateMethod.Invoke(GetInstanceToRunValidateMethodOn(), New Object() {license}))
        End Function
    End Class
End Namespace
