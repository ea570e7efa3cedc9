' Exposes the identity of the thread's current principal plus a role list used by the
' authorization checks. Identity values are read afresh from Thread.CurrentPrincipal on every call
' and are never cached.
Imports System.Threading

Namespace BusinessObjectLayer.Security
    Public NotInheritable Class AuthorizationUser
        Private Sub New()
            MyBase.New()

        End Sub

        Public Shared ReadOnly Property AuthenticationType() As String
            Get
                Return Thread.CurrentPrincipal.Identity.AuthenticationType
            End Get
        End Property

        Public Shared ReadOnly Property IsAuthenticated() As Boolean
            Get
                Return Thread.CurrentPrincipal.Identity.IsAuthenticated
            End Get
        End Property

        Public Shared ReadOnly Property Name() As String
            Get
                Return Thread.CurrentPrincipal.Identity.Name
            End Get
        End Property


        ''' <summary>
        ''' Shared, so one list serves every thread in the application domain; it starts empty and
        ''' stays so until callers fill or replace it.
        ''' </summary>
        Private Shared _Roles As New List(Of Role)
        Public Shared Property Roles() As List(Of Role)
            Get
                Return _Roles
            End Get
            Set(ByVal value As List(Of Role))
                _Roles = value
            End Set
        End Property


    End Class

End Namespace
