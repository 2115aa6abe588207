' Holds one UpdateItemInstructions object, either created here or passed in by the caller, and
' requires it to be non-null at construction.
Namespace Aras.Server.Core

    Friend Class EditItemInstaructions

        Friend updateInstructions As UpdateItemInstructions

        Friend Sub New()
            ' Chains to the checked constructor so a new default instance goes through the same
            ' null guard.
            Me.new(new UpdateItemInstructions())
        End Sub

        Friend Sub New(ByVal updateInstructions As UpdateItemInstructions)
            If (updateInstructions Is Nothing) Then Throw New ArgumentNullException("updateInstructions")
            Me.updateInstructions = updateInstructions
        End Sub

    End Class

End Namespace
