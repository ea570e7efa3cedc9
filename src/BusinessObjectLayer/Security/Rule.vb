' Value type tying a context name and a role to one permission; the constructor always wraps the
' role name in an active Role, since the single-argument Role constructor sets IsActive to True.
Imports System

Namespace BusinessObjectLayer.Security


    Public Structure Rule

        Public Sub New(ByVal newContext As String, ByVal newRoleName As String, ByVal newPermission As PermissionType)

            Me.Context = newContext
            Me.Role = New Role(newRoleName)
            Me.Permission = newPermission
        End Sub

        'TYPE (BusinessObject...)
        Public Property Context() As String
        Public Property Role() As Role

        'PERMISSIONS
        Private _PermissionType As PermissionType
        Public Property Permission() As PermissionType
            Get
                Return _PermissionType
            End Get
            Set(ByVal value As PermissionType)
                _PermissionType = value
            End Set
        End Property
    End Structure

End Namespace
