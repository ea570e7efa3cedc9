Imports System.ComponentModel.DataAnnotations
Imports Framework.BusinessObjectLayer.BusinessObjects

''' <summary>
''' The caller's part: a business object as a program writes one over BOBase.
''' </summary>
Public Class Person
    Inherits BOBase

    Private _Name As String
    Private _Age As Integer
    ''' <summary>
    ''' Nullable, so a person with no known birthday holds Nothing rather than a default date.
    ''' </summary>
    Private _Birthday As Date?

    ''' <summary>
    ''' Only Name carries the DataAnnotations Required attribute; Age and Birthday have none.
    ''' </summary>
    <Required()>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            ' Each setter stores the field first and then calls PropertyHasChanged, even when the
            ' new value equals the old one.
            PropertyHasChanged()
        End Set
    End Property

    Public Property Age As Integer
        Get
            Return _Age
        End Get
        Set(value As Integer)
            _Age = value
            PropertyHasChanged()
        End Set
    End Property

    Public Property Birthday As Date?
        Get
            Return _Birthday
        End Get
        Set(value As Date?)
            _Birthday = value
            PropertyHasChanged()
        End Set
    End Property

    Public Sub Lock()
        ' Clears the inherited IsDeleteable flag; nothing in this class sets it back.
        IsDeleteable = False
    End Sub

    Public Sub Fill(row As DataRow)
        ' Hands the whole row to the inherited SetProperties.
        SetProperties(row)
    End Sub
End Class

''' <summary>
''' Adds no members of its own; all list behaviour comes from BOMultiListBase over Person.
''' </summary>
Public Class PersonList
    Inherits BOMultiListBase(Of Person)
End Class
