' DataTable that builds one SearchAndFilterableDataView over itself in its constructor and exposes
' it read-only, so every caller filtering or searching the table shares that view and its filter
' state.
Imports System.Data

Namespace Helper

Public Class SearchAndFilterableDataTable
     Inherits DataTable

    'VIEW
    Private _SearchAndFilterableDataView As SearchAndFilterableDataView

#Region " Constructor "
    Public Sub New()
        MyBase.New()
        _SearchAndFilterableDataView = New SearchAndFilterableDataView(Me)
    End Sub
#End Region


#Region " Public Properties "
    Public ReadOnly Property SearchAndFilterableDataView() As SearchAndFilterableDataView
        Get
            Return Me._SearchAndFilterableDataView
        End Get
    End Property
#End Region

End Class

End Namespace
