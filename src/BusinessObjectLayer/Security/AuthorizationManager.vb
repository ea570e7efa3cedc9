Imports Framework.BusinessObjectLayer.Security

Namespace BusinessObjectLayer.Security

    ''' <summary>
    ''' Shared only. Rules are global, and every check matches a rule's role against the active
    ''' entries of AuthorizationUser.Roles by name.
    ''' </summary>
    Public NotInheritable Class AuthorizationManager

        Private Sub New()
            MyBase.New()

        End Sub


        ''' <summary>
        ''' Holds a list of AuthorizationRules (implemented specifically for this application)
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared _AuthorizationRules As New List(Of Rule)
        ''' <summary>
        ''' The setter replaces the whole list. Checks read the current list on every call, so
        ''' changes apply at once. An empty list denies everything.
        ''' </summary>
        Public Shared Property AuthorizationRules() As List(Of Rule)
            Get
                Return _AuthorizationRules
            End Get
            Set(ByVal value As List(Of Rule))
                _AuthorizationRules = value
            End Set
        End Property


#Region " CanCreate "
        ''' <summary>
        ''' Gets whether an active role of the current user has a Create rule for the context
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property CanCreate(ByVal context As Type) As Boolean
            Get
                ' Only context.Name is used, without the namespace, so two types with the same
                ' name in different namespaces share rules.
                Return CanCreate(context.Name)
            End Get
        End Property

        Public Shared ReadOnly Property CanCreate(ByVal context As String) As Boolean
            Get
                ' Roles are matched by Name only. IsActive is checked on the user's role, never on
                ' the rule's role.
                Dim authorization As Boolean = _
                    _AuthorizationRules.Exists(Function(authorizationRule As Rule) _
                         authorizationRule.Context = context AndAlso _
                         AuthorizationUser.Roles.Exists(Function(userRole As Role) _
                            userRole.IsActive AndAlso userRole.Name = authorizationRule.Role.Name) AndAlso _
                        authorizationRule.Permission = PermissionType.Create)

                Return authorization
            End Get
        End Property
#End Region
#Region " CanRead "
        ''' <summary>
        ''' Gets whether an active role of the current user has any rule for the context
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property CanRead(ByVal context As Type) As Boolean
            Get
                Return CanRead(context.Name)
            End Get
        End Property

        Public Shared ReadOnly Property CanRead(ByVal context As String) As Boolean
            Get
                ' No permission test here. Any rule for the context whose role the user holds
                ' actively, whether Create, Update or Delete, also grants read.
                Dim authorization As Boolean = _
                    _AuthorizationRules.Exists(Function(authorizationRule As Rule) _
                         authorizationRule.Context = context AndAlso _
                         AuthorizationUser.Roles.Exists(Function(userRole As Role) _
                            userRole.IsActive AndAlso userRole.Name = authorizationRule.Role.Name))

                Return authorization

            End Get
        End Property
#End Region
#Region " CanUpdate "
        ''' <summary>
        ''' Gets whether an active role of the current user has an Update rule for the context
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property CanUpdate(ByVal context As Type) As Boolean
            Get
                Return CanUpdate(context.Name)
            End Get
        End Property

        Public Shared ReadOnly Property CanUpdate(ByVal context As String) As Boolean
            Get
                Dim authorization As Boolean = _
                _AuthorizationRules.Exists(Function(authorizationRule As Rule) _
                     authorizationRule.Context = context AndAlso _
                     AuthorizationUser.Roles.Exists(Function(userRole As Role) _
                        userRole.IsActive AndAlso userRole.Name = authorizationRule.Role.Name) AndAlso _
                    authorizationRule.Permission = PermissionType.Update)

                Return authorization
            End Get
        End Property
#End Region
#Region " CanDelete "
        ''' <summary>
        ''' Gets whether an active role of the current user has a Delete rule for the context
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property CanDelete(ByVal context As Type) As Boolean
            Get
                Return CanDelete(context.Name)
            End Get
        End Property

        Public Shared ReadOnly Property CanDelete(ByVal context As String) As Boolean
            Get
                Dim authorization As Boolean = _
                _AuthorizationRules.Exists(Function(authorizationRule As Rule) _
                     authorizationRule.Context = context AndAlso _
                     AuthorizationUser.Roles.Exists(Function(userRole As Role) _
                        userRole.IsActive AndAlso userRole.Name = authorizationRule.Role.Name) AndAlso _
                     authorizationRule.Permission = PermissionType.Delete)

                Return authorization
            End Get
        End Property
#End Region

    End Class

End Namespace
