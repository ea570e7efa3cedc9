Namespace BusinessObjectLayer.BusinessObjects
    ''' <summary>
    ''' The numbers are the ones DataPortal sends for added, modified and deleted rows.
    ''' </summary>
    Public Enum EntityStateEnum
        Unchanged = 0
        Added = 1
        Modified = 2
        Deleted = 3
    End Enum
End Namespace
