Namespace Interfaces
    ''' <summary>
    ''' The comparison that FilterOn and Search apply between a property and a value.
    ''' </summary>
    Public Enum CompareOperation
        Equals
        DoesNotEqual
        Contains
        DoesNotContain
        GreaterThan
        GreaterOrEqual
        LessThan
        LessOrEqual
    End Enum
End Namespace
