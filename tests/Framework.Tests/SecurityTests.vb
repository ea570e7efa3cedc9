Imports Framework.BusinessObjectLayer.Security

Public Class SecurityTests

    <Fact>
    Public Sub RulesGrantOnlyActiveUserRoles()
        ' The rules are assigned on the AuthorizationManager type itself and hold for every later
        ' check until replaced; each names an object, a role and one permission.
        AuthorizationManager.AuthorizationRules = New List(Of Rule) From {
            New Rule("Person", "Clerk", PermissionType.Create),
            New Rule("Person", "Clerk", PermissionType.Update),
            New Rule("Person", "Admin", PermissionType.Delete),
            New Rule("Invoice", "Nobody", PermissionType.Delete)}

        ' The Admin role built with False is treated as inactive, so only the Clerk rules for
        ' Create and Update apply.
        AuthorizationUser.Roles = New List(Of Role) From {New Role("Clerk"), New Role("Admin", False)}
        ' The checks accept either a Type or its name string with the same result.
        Assert.True(AuthorizationManager.CanCreate(GetType(Person)))
        ' Read is granted though no rule names the Read permission.
        Assert.True(AuthorizationManager.CanRead(GetType(Person)))
        Assert.True(AuthorizationManager.CanUpdate("Person"))
        Assert.False(AuthorizationManager.CanDelete(GetType(Person)))

        ' With Admin active, only its Delete rule applies, and Read is granted again.
        AuthorizationUser.Roles = New List(Of Role) From {New Role("Admin", True)}
        Assert.True(AuthorizationManager.CanDelete("Person"))
        Assert.True(AuthorizationManager.CanRead("Person"))
        Assert.False(AuthorizationManager.CanCreate("Person"))
        Assert.False(AuthorizationManager.CanUpdate(GetType(Person)))

        ' A role that no rule names grants nothing.
        AuthorizationUser.Roles = New List(Of Role) From {New Role("Guest")}
        Assert.False(AuthorizationManager.CanRead("Person"))
        ' The Invoice Delete rule names a role that no user here ever holds.
        Assert.False(AuthorizationManager.CanDelete("Invoice"))
    End Sub

End Class
