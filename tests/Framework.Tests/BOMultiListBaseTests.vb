Imports System.ComponentModel
Imports System.IO
Imports Framework.BusinessObjectLayer.BusinessObjects
Imports Framework.Interfaces

Public Class BOMultiListBaseTests

    ''' <summary>
    ''' A list loaded as a program loads one: AddNew, then the item fills itself.
    ''' </summary>
    Private Shared Function Load(ParamArray people() As Object) As PersonList
        Dim table As New DataTable()
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Age", GetType(Integer))
        table.Columns.Add("Birthday", GetType(Date))
        Dim list As New PersonList()
        ' The values come in name, age, birthday triples, and a count that is not a multiple of
        ' three runs past the array's end.
        For i As Integer = 0 To people.Length - 1 Step 3
            ' Nothing becomes DBNull for name and birthday; age is passed as given.
            Dim row = table.Rows.Add(If(people(i), DBNull.Value), people(i + 1), If(people(i + 2), DBNull.Value))
            Dim p = DirectCast(CType(list, IBindingList).AddNew(), Person)
            ' AddNew puts the item in as Added and Fill then leaves it Unchanged, so a loaded list
            ' starts Unchanged.
            p.Fill(row)
        Next
        Return list
    End Function

    Private Shared Function Names(list As PersonList) As String
        Return String.Join(",", list.Select(Function(p) If(p.Name, "-")))
    End Function

    <Fact>
    Public Sub AddNewAddsAnAddedItemAndTheListFollowsItsItems()
        Dim list As New PersonList()
        Dim states As New List(Of String)
        Dim changed As New List(Of String)
        AddHandler list.StateChanged, Sub(state, valid) states.Add(state.ToString() & "/" & valid.ToString())
        AddHandler list.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)

        Dim p = DirectCast(CType(list, IBindingList).AddNew(), Person)
        Assert.Same(p, list.Single())
        Assert.Equal(EntityStateEnum.Added, p.EntityState)
        ' One Added item is enough to make the list Modified; the missing required Name makes the
        ' list invalid, and exactly one StateChanged is expected.
        Assert.Equal(EntityStateEnum.Modified, list.EntityState)
        Assert.False(list.IsValid)
        Assert.Equal({"Modified/False"}, states)
        Assert.Contains("EntityState", changed)

        changed.Clear()
        p.Name = "Ann"
        ' Setting the Name makes the item valid, and with it the list, and the list raises
        ' PropertyChanged for IsValid.
        Assert.True(list.IsValid)
        Assert.Equal("Modified/True", states.Last())
        Assert.Contains("IsValid", changed)

        p.EntityState = EntityStateEnum.Unchanged
        Assert.Equal(EntityStateEnum.Unchanged, list.EntityState)
        Assert.Equal("Unchanged/True", states.Last())
    End Sub

    <Fact>
    Public Sub RemovingKeepsLockedItemsDropsAddedOnesAndDeletesTheRest()
        Dim list = Load("Ann", 30, Nothing, "Bob", 40, Nothing)
        Assert.Equal(EntityStateEnum.Unchanged, list.EntityState)
        ' A locked item stays in the list when it is removed.
        list(0).Lock()
        list.RemoveAt(0)
        Assert.Equal("Ann,Bob", Names(list))

        Dim added = DirectCast(CType(list, IBindingList).AddNew(), Person)
        ' Removing an item that is still Added drops it without a trace: the names and the list's
        ' Unchanged state are as before.
        list.Remove(added)
        Assert.Equal("Ann,Bob", Names(list))
        Assert.Equal(EntityStateEnum.Unchanged, list.EntityState)

        Dim bob = list(1)
        Dim states As New List(Of EntityStateEnum)
        AddHandler list.StateChanged, Sub(state, valid) states.Add(state)
        ' Removing an Unchanged item takes it out of view but marks it Deleted, which makes the
        ' list Modified and raises StateChanged.
        list.Remove(bob)
        Assert.Equal("Ann", Names(list))
        Assert.Equal(EntityStateEnum.Deleted, bob.EntityState)
        Assert.Equal(EntityStateEnum.Modified, list.EntityState)
        Assert.Equal(EntityStateEnum.Modified, states.Last())

        ' The deleted item keeps the list Modified though every item left is Unchanged.
        list(0).Name = "Anna"
        list(0).EntityState = EntityStateEnum.Unchanged
        Assert.Equal(EntityStateEnum.Modified, list.EntityState)
    End Sub

    <Fact>
    Public Sub SortsByOneOrSeveralPropertiesWithNullsFirst()
        ' The ages are 30, 40, 30 and 20; the second person has neither name nor birthday, so it
        ' shows where nulls sort.
        Dim list = Load("Cid", 30, #1/2/2000#, Nothing, 40, Nothing, "Ann", 30, #1/1/1990#, "Bob", 20, #3/3/1980#)
        list.Sort("Age", ListSortDirection.Descending)
        ' Sorting descending by age puts the unnamed 40 first and Bob with 20 last.
        Assert.Equal("-", Names(list).Split(","c)(0))
        Assert.Equal("Bob", list(3).Name)

        Dim props = TypeDescriptor.GetProperties(GetType(Person))
        CType(list, IBindingList).ApplySort(props("Name"), ListSortDirection.Ascending)
        Assert.Equal("-,Ann,Bob,Cid", Names(list))
        Assert.True(CType(list, IBindingList).IsSorted)

        CType(list, IBindingList).ApplySort(props("Birthday"), ListSortDirection.Ascending)
        ' The unnamed person has no birthday and comes first, then the others from oldest to
        ' youngest: Bob, Ann, Cid.
        Assert.Equal("-,Bob,Ann,Cid", Names(list))

        list.ApplySort(New ListSortDescriptionCollection({
            New ListSortDescription(props("Age"), ListSortDirection.Ascending),
            New ListSortDescription(props("Name"), ListSortDirection.Descending)}))
        ' Age ascending, with ties broken by Name descending: Bob at 20, then Cid and Ann at 30,
        ' then the unnamed 40.
        Assert.Equal("Bob,Cid,Ann,-", Names(list))

        Dim ex = Assert.Throws(Of Exception)(Sub() list.Sort("Height", ListSortDirection.Ascending))
        Assert.Contains("Can not sort by property Height because the object Person does not have such property.", ex.Message)
    End Sub

    <Fact>
    Public Sub FindThroughABindingSourceStepsThroughMatches()
        Dim list = Load("Ann", 30, Nothing, "Bob", 40, Nothing, "Joanna", 30, Nothing)
        Dim source As New BindingSource(list, Nothing)
        ' The match is partial and ignores case: "AN" hits Ann at 0, repeating it steps on to
        ' Joanna at 2, and it then wraps back to 0.
        Assert.Equal(0, source.Find("Name", "AN"))
        Assert.Equal(2, source.Find("Name", "AN"))
        Assert.Equal(0, source.Find("Name", "AN"))
        ' A new property or value starts from the top again: "40" finds Bob, then "30" finds Ann
        ' before Joanna.
        Assert.Equal(1, source.Find("Age", "40"))
        Assert.Equal(0, source.Find("Age", "30"))
        Assert.Equal(2, source.Find("Age", "30"))
        ' Numbers must match the whole value, so "3" finds nothing, and text that is no number
        ' gives -1 instead of an exception.
        Assert.Equal(-1, source.Find("Age", "3"))
        Assert.Equal(-1, source.Find("Age", "thirty"))
    End Sub

    <Fact>
    Public Sub FindPassesOverItemsThatHoldNothingInTheProperty()
        Dim list = Load(Nothing, 30, Nothing, "Joanna", 40, #1/1/1990#)
        Dim source As New BindingSource(list, Nothing)
        ' The first item has no name and no birthday, so both searches skip to index 1.
        Assert.Equal(1, source.Find("Name", "AN"))
        Assert.Equal(1, source.Find("Birthday", "1/1/1990"))
    End Sub

    <Fact>
    Public Sub FindCoreAndSearchTakeCriteriaAndTheEmptyValueForms()
        Dim list = Load("Ann", 30, Nothing, Nothing, 40, #1/1/1990#, "Joanna", 50, Nothing)
        ' Criteria use @0 for the first argument; ages 30, 40 and 50 give 1, then 2, then a wrap
        ' back to 1, and nobody is older than 60.
        Assert.Equal(1, list.FindCore("Age > @0", 35))
        Assert.Equal(2, list.FindCore("Age > @0", 35))
        Assert.Equal(1, list.FindCore("Age > @0", 35))
        Assert.Equal(-1, list.FindCore("Age > @0", 60))

        ' This is expected at Joanna (2), not at Ann (0).
        Assert.Equal(2, list.Search("Name", CompareOperation.Contains, "ann"))
        Assert.Equal(0, list.Search("Name", CompareOperation.DoesNotContain, "Jo"))
        Assert.Equal(0, list.Search("Age", CompareOperation.LessThan, 40))
        Assert.Equal(1, list.Search("Age", CompareOperation.DoesNotEqual, 30))
        ' An empty string and Nothing both stand for a missing value: Equals "" finds the unnamed
        ' item at 1, and DoesNotEqual Nothing finds the first named one.
        Assert.Equal(1, list.Search("Name", CompareOperation.Equals, ""))
        Assert.Equal(0, list.Search("Name", CompareOperation.DoesNotEqual, Nothing))
        Assert.Equal(0, list.Search("Birthday", CompareOperation.Equals, Nothing))
        ' This is expected to find index 1, the one item that has a birthday.
        Assert.Equal(1, list.Search("Birthday", CompareOperation.GreaterThan, ""))
    End Sub

    <Fact>
    Public Sub FilterNarrowsAndFilterOffRestoresWithTheChangesMadeMeanwhile()
        Dim list = Load("Ann", 30, Nothing, "Bob", 40, Nothing, "Joanna", 50, Nothing, Nothing, 60, Nothing)
        Dim turnedOn As New List(Of FilterEventArgs)
        Dim turnedOff As Integer = 0
        AddHandler list.FilterTurnedOn, Sub(sender, e) turnedOn.Add(e)
        AddHandler list.FilterTurnedOff, Sub(sender) turnedOff += 1

        list.FilterOn("Age", CompareOperation.GreaterOrEqual, 40)
        ' With ages 30, 40, 50 and 60 the filter keeps the last three, and the event reports 4
        ' rows before and 3 after.
        Assert.Equal("Bob,Joanna,-", Names(list))
        Assert.True(list.IsFiltered)
        Assert.Equal(4, turnedOn(0).CountRecordsUnfiltered)
        Assert.Equal(3, turnedOn(0).CountRecordsFiltered)
        Assert.Equal("Age >=  40", turnedOn(0).FilterString)

        ' Each FilterOn narrows what the previous one left: the empty name goes first, then only a
        ' name containing "ann" stays.
        list.FilterOn("Name", CompareOperation.DoesNotEqual, "")
        Assert.Equal("Bob,Joanna", Names(list))
        list.FilterOn("Name", CompareOperation.Contains, "ann")
        Assert.Equal("Joanna", Names(list))

        Dim added = DirectCast(CType(list, IBindingList).AddNew(), Person)
        added.Name = "Zoe"
        ' These changes are made while filtered: Zoe is added, and Joanna, now at index 0, is
        ' removed.
        list.RemoveAt(0)
        list.FilterOff()
        Assert.False(list.IsFiltered)
        Assert.Equal(1, turnedOff)
        ' FilterOff brings back the hidden items but keeps both changes: Joanna stays gone and Zoe
        ' comes last.
        Assert.Equal("Ann,Bob,-,Zoe", Names(list))
    End Sub

    <Fact>
    Public Sub XmlRoundTripOfAListGivesBackUnchangedItemsThatTheListFollows()
        Dim list = Load("Ann", 30, Nothing, "Bob", 40, #5/6/1970#)
        ' Bob is Modified before saving, yet every item reads back Unchanged.
        list(1).Name = "Bobby"
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            list.SerializeToXml(path)
            Dim back = DirectCast(PersonList.DeserializeFromXml(path, GetType(PersonList)), PersonList)
            Assert.Equal("Ann,Bobby", Names(back))
            Assert.Equal(New Date?(#5/6/1970#), back(1).Birthday)
            Assert.All(back, Sub(p) Assert.Equal(EntityStateEnum.Unchanged, p.EntityState))
            Assert.Equal(EntityStateEnum.Unchanged, back.EntityState)
            Assert.True(back.IsValid)

            ' The read-back list still follows its items: clearing a required Name makes it
            ' Modified and invalid.
            back(0).Name = Nothing
            Assert.Equal(EntityStateEnum.Modified, back.EntityState)
            Assert.False(back.IsValid)
        Finally
            ' GetTempFileName creates the file, so it is removed whether or not the asserts pass.
            File.Delete(path)
        End Try
    End Sub

End Class
