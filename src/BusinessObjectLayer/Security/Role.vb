' Value type pairing a role name with an active flag; the one-argument constructor makes an active
' role, while a default-constructed Role has no name and is inactive.
Imports System

Namespace BusinessObjectLayer.Security
    Public Structure Role

        Public Sub New(ByVal roleName As String)
            Me.New(roleName, True)

        End Sub

        Public Sub New(ByVal roleName As String, ByVal newIsActive As Boolean)

            Me.Name = roleName
            Me.IsActive = newIsActive
        End Sub


        Public Property Name() As String
        Public Property IsActive() As Boolean


        Public Overrides Function ToString() As String
            Return Me.Name
        End Function
    End Structure
End Namespace
