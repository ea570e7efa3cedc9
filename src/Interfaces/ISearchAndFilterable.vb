' Declares a contract for objects that can filter or search by a named property, comparison and
' value, and that raise events when a filter is turned on or off.
Namespace Interfaces
Public Interface ISearchAndFilterable

    Event FilterTurnedOn(ByVal sender As ISearchAndFilterable, e As FilterEventArgs)
    Event FilterTurnedOff(ByVal sender As ISearchAndFilterable)

    ReadOnly Property CriteriaPropertySymbol As String
    ReadOnly Property SupportsDBNull As Boolean
    Sub FilterOn(ByVal criteriaProperty As String, ByVal compareOperation As Framework.Interfaces.CompareOperation, ByVal criteriaValue As Object)
    Sub FilterOff()


	Function Search(criteriaProperty As String, compareOperation As Framework.Interfaces.CompareOperation, criteriaValue As Object) As Integer


End Interface
End Namespace
