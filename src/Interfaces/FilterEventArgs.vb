' Carries the result of applying a filter: the row count before filtering, the row count still
' visible, and the filter expression. All three are fixed at construction and are read-only
' afterwards.
Namespace Interfaces
Public Class FilterEventArgs
     Inherits EventArgs


#Region " Variables "
    Private _CountRecordsUnfiltered As Integer
    Private _CountRecordsFiltered As Integer
    Private _FilterString As String
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Private, so the three values must always be supplied.
    ''' </summary>
    Private Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal countRecordsUnfiltered As Integer, ByVal countRecordsFiltered As Integer, ByVal filterString As String)
        MyBase.New()

        Me._CountRecordsUnfiltered = countRecordsUnfiltered
        Me._CountRecordsFiltered = countRecordsFiltered
        Me._FilterString = filterString
    End Sub
#End Region


#Region " Properties "
    Public ReadOnly Property CountRecordsUnfiltered() As Integer
        Get
            Return _CountRecordsUnfiltered
        End Get
    End Property

    ''' <summary>
    ''' In FilterOn this is the view's Count after RowFilter was set.
    ''' </summary>
    Public ReadOnly Property CountRecordsFiltered() As Integer
        Get
            Return _CountRecordsFiltered
        End Get
    End Property

    Public ReadOnly Property FilterString() As String
        Get
            Return _FilterString
        End Get
    End Property
#End Region

End Class
End Namespace
