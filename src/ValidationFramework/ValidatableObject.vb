Imports System.ComponentModel.DataAnnotations
Imports Framework.BusinessObjectLayer.BusinessObjects

Namespace ValidationFramework.Validation
    ''' <summary>
    ''' Keeps an object's EntityState and reports it with the object's validity. A new object is
    ''' Added; a reported change turns Unchanged into Modified. Validity comes from the
    ''' DataAnnotations attributes on the object's properties.
    ''' </summary>
    Public MustInherit Class ValidatableObject(Of T)

        Public Event StateChanged(ByVal state As EntityStateEnum, ByVal isValid As Boolean)

        Private _EntityState As EntityStateEnum = EntityStateEnum.Added

        Public Property EntityState() As EntityStateEnum
            Get
                Return _EntityState
            End Get
            Set(ByVal value As EntityStateEnum)
                If _EntityState = value Then Exit Property
                _EntityState = value
                RaiseEvent StateChanged(_EntityState, IsValid)
            End Set
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return Validator.TryValidateObject(Me, New ValidationContext(Me), Nothing, True)
            End Get
        End Property

        ''' <summary>
        ''' Called by a property setter after it changed a value. Added and Deleted stay as they are.
        ''' </summary>
        Protected Sub PropertyHasChanged()
            If _EntityState = EntityStateEnum.Unchanged Then _EntityState = EntityStateEnum.Modified
            RaiseEvent StateChanged(_EntityState, IsValid)
        End Sub

    End Class
End Namespace
