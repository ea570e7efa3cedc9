Imports System.IO
Imports Framework.BusinessObjectLayer.BusinessObjects

Public Class BusinessObjectTests

    <Fact>
    Public Sub NewObjectIsAddedAndSetPropertiesLeavesItUnchanged()
        Dim p As New Person()
        Assert.Equal(EntityStateEnum.Added, p.EntityState)
        ' A new Person is Added and, having no Name, not valid.
        Assert.False(p.IsValid)

        Dim table As New DataTable()
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Age", GetType(Integer))
        table.Rows.Add("Ann", DBNull.Value)
        ' This is set before Fill; the row's Age is DBNull, and the asserts below expect Fill to
        ' leave the 7 in place.
        p.Age = 7
        p.Fill(table.Rows(0))
        Assert.Equal("Ann", p.Name)
        Assert.Equal(7, p.Age)
        Assert.Equal(EntityStateEnum.Unchanged, p.EntityState)
        Assert.True(p.IsValid)
    End Sub

    <Fact>
    Public Sub ReportedChangeMakesUnchangedModifiedAndRaisesStateChanged()
        Dim p As New Person()
        p.Name = "Ann"
        Assert.Equal(EntityStateEnum.Added, p.EntityState)
        ' The state is set directly, and the handler is added only after this, so the events
        ' recorded below start from Unchanged.
        p.EntityState = EntityStateEnum.Unchanged

        Dim raised As New List(Of Tuple(Of EntityStateEnum, Boolean))
        AddHandler p.StateChanged, Sub(state, valid) raised.Add(Tuple.Create(state, valid))
        p.Name = Nothing
        Assert.Equal(EntityStateEnum.Modified, p.EntityState)
        ' Clearing the Name turns Unchanged into Modified and raises exactly one event, which
        ' already reports the object as invalid.
        Assert.Equal(Tuple.Create(EntityStateEnum.Modified, False), raised.Single())

        p.EntityState = EntityStateEnum.Deleted
        p.Name = "Bob"
        ' A Deleted object stays Deleted on a change but still raises StateChanged.
        Assert.Equal(EntityStateEnum.Deleted, p.EntityState)
        Assert.Equal(Tuple.Create(EntityStateEnum.Deleted, True), raised.Last())
    End Sub

    <Fact>
    Public Sub XmlRoundTripGivesBackValuesUnchanged()
        Dim p As New Person() With {.Name = "Ann", .Age = 41}
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            p.SerializeToXml(path)
            Dim back = DirectCast(BOBase.DeserializeFromXml(path, GetType(Person)), Person)
            Assert.Equal("Ann", back.Name)
            Assert.Equal(41, back.Age)
            ' The object was saved as Added, yet it reads back Unchanged.
            Assert.Equal(EntityStateEnum.Unchanged, back.EntityState)
        Finally
            File.Delete(path)
        End Try
    End Sub

End Class
