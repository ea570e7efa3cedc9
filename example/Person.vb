Imports System.ComponentModel.DataAnnotations
Imports Framework.BusinessObjectLayer.BusinessObjects

''' <summary>
''' A row of the person table as a business object; it reports each change of a value.
''' </summary>
Public Class Person
    Inherits BOBase

    ''' <summary>
    ''' Each setter stores its value first and only then calls PropertyHasChanged, so the
    ''' StateChanged it raises already reports validity for the new value.
    ''' </summary>
    Private _Id As Integer
    Private _Name As String
    Private _Age As Integer?
    Private _Born As Date?

    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
            PropertyHasChanged()
        End Set
    End Property

    ''' <summary>
    ''' This drives IsValid: a Person whose Name is Nothing is not valid, as the tests expect for a
    ''' new Person.
    ''' </summary>
    <Required()>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            PropertyHasChanged()
        End Set
    End Property

    Public Property Age As Integer?
        Get
            Return _Age
        End Get
        Set(value As Integer?)
            _Age = value
            PropertyHasChanged()
        End Set
    End Property

    Public Property Born As Date?
        Get
            Return _Born
        End Get
        Set(value As Date?)
            _Born = value
            PropertyHasChanged()
        End Set
    End Property

    ''' <summary>
    ''' The tests expect this to copy matching columns, to leave a property whose column is DBNull
    ''' as it was, and to end with the object Unchanged.
    ''' </summary>
    Public Sub Fill(row As DataRow)
        SetProperties(row)
    End Sub
End Class

Public Class PersonList
    Inherits BOMultiListBase(Of Person)
End Class
