' Defines a two-member enumeration whose members are Details and Icons.
Namespace Client.Core.ImageBrowser
    Public Enum ViewMode
        ''' <summary>
        ''' Details is the first member, so it is 0 and the default.
        ''' </summary>
        Details
        Icons
    End Enum
End Namespace
