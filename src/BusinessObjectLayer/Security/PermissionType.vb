Namespace BusinessObjectLayer.Security
    ''' <summary>
    ''' Each Rule pairs a type name and a role with one of these.
    ''' </summary>
    Public Enum PermissionType
        Create
        Update
        Delete
    End Enum
End Namespace
