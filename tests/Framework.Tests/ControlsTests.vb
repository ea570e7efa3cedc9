Imports Framework.Controls
Imports Framework.Helper
Imports Framework.Interfaces

''' <summary>
''' Drives FindStrip and FilterControl as a user does, on a form shown under Xvfb, over both
''' data sources: a business object list and a SearchAndFilterableDataView.
''' </summary>
Public Class ControlsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own shown form, which is
    ''' disposed afterwards.
    ''' </summary>
    Private ReadOnly _Form As New Form()

    Public Sub New()
        _Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Form.Dispose()
    End Sub

    Private Shared Function PeopleList() As PersonList
        ' Items are added and then set, never filled, so they stay Added; two of them share the
        ' name Ann, so repeated finds have a second match.
        Dim people As New PersonList()
        For Each entry In {Tuple.Create("Ann", 30), Tuple.Create("Bob", 40), Tuple.Create("Ann", 50)}
            Dim p = DirectCast(CType(people, System.ComponentModel.IBindingList).AddNew(), Person)
            p.Name = entry.Item1
            p.Age = entry.Item2
        Next
        Return people
    End Function

    Private Shared Function PeopleView() As SearchAndFilterableDataView
        Dim table As New SearchAndFilterableDataTable()
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Age", GetType(Integer))
        table.Columns.Add("Born", GetType(Date))
        table.Rows.Add("Ann", 30, #1/1/1990#)
        table.Rows.Add("Bob", 40, #5/6/1980#)
        table.Rows.Add("Ann", 50, DBNull.Value)
        ' Cid has no age and no birthday, which gives the view a null value to find and filter on.
        table.Rows.Add("Cid", DBNull.Value, DBNull.Value)
        Return table.SearchAndFilterableDataView
    End Function

    Private Function Strip(source As Object) As FindStrip
        Dim findStrip As New FindStrip()
        _Form.Controls.Add(findStrip)
        ' Setting the BindingSource is where the strip checks its data source and fills its column
        ' list.
        findStrip.BindingSource = New BindingSource(source, "")
        Return findStrip
    End Function

    Private Shared Sub Find(findStrip As FindStrip, column As String, text As String)
        ' This works the strip through its own items, as a user would: pick the column, type the
        ' text, click Find.
        CType(findStrip.Items("ToolStripComboBoxFindIn"), ToolStripComboBox).SelectedItem = column
        findStrip.Items("ToolStripTextBoxFindText").Text = text
        findStrip.Items("ToolStripButtonFind").PerformClick()
    End Sub

    <Fact>
    Public Sub FindStripListsTheSearchableColumnsAndRejectsOtherSources()
        Dim findIn = CType(Strip(PeopleList()).Items("ToolStripComboBoxFindIn"), ToolStripComboBox)
        ' Columns come sorted by name and include the list's own state properties; the first one
        ' is selected.
        Assert.Equal({"Age", "Birthday", "EntityState", "IsDeleteable", "IsValid", "Name"}, findIn.Items.Cast(Of String)())
        Assert.Equal("Age", findIn.SelectedItem)
        findIn = CType(Strip(PeopleView()).Items("ToolStripComboBoxFindIn"), ToolStripComboBox)
        Assert.Equal({"Age", "Born", "Name"}, findIn.Items.Cast(Of String)())

        Dim findStrip As New FindStrip()
        Dim ex = Assert.Throws(Of Exception)(Sub() findStrip.BindingSource = New BindingSource())
        Assert.Contains("DataSource may not be empty to enable check that ISearchAndFilterable is implemented.", ex.Message)
        ' A plain DataTable has rows but no ISearchAndFilterable, so it is refused just like an
        ' empty source, and the strip keeps no source.
        ex = Assert.Throws(Of Exception)(Sub() findStrip.BindingSource = New BindingSource(New DataTable(), ""))
        Assert.Contains("DataSource does not implement ISearchAndFilterable.", ex.Message)
        Assert.Null(findStrip.BindingSource)
        ' A BindingSource over the PersonList type itself, with no items, must take a search
        ' without an exception.
        Find(Strip(GetType(PersonList)), "Name", "Ann")
    End Sub

    <Fact>
    Public Sub FindButtonStepsThroughMatchesOnBothSources()
        For Each source As Object In {PeopleList(), PeopleView()}
            Dim findStrip = Strip(source)
            Dim found As New List(Of Integer)
            Dim notFound As String = Nothing
            Dim invalid As String = Nothing
            AddHandler findStrip.ItemFound, Sub(sender, e) found.Add(e.Index)
            AddHandler findStrip.ItemNotFound, Sub(message) notFound = message
            AddHandler findStrip.InvalidUserEntry, Sub(message) invalid = message

            Find(findStrip, "Name", "Ann")
            Find(findStrip, "Name", "Ann")
            Find(findStrip, "Name", "Ann")
            Find(findStrip, "Age", "50")
            ' Both sources hold Ann 30, Bob 40 and Ann 50: "Ann" finds 0, then 2, and wraps to 0,
            ' then the new column starts over and finds 50 at 2.
            Assert.Equal({0, 2, 0, 2}, found)

            Find(findStrip, "Name", "Dan")
            Assert.Equal("The search for 'Dan' in column 'Name' did not return any result.", notFound)
            Find(findStrip, "Age", "old")
            ' Text that does not parse as the column's Int32 raises InvalidUserEntry and no
            ' further ItemFound, so the count stays at 4.
            Assert.StartsWith("The data you entered is not valid. old is not a valid System.Int32", invalid)
            Assert.Equal(4, found.Count)
        Next
    End Sub

    <Fact>
    Public Sub FindStripLaysOutTheLookForBoxWithItsDesignedWidth()
        Assert.Equal(150, Strip(PeopleList()).Items("ToolStripTextBoxFindText").Bounds.Width)
    End Sub

    Private Function Menu(source As Object) As FilterControl
        Dim filter As New FilterControl()
        filter.BindingSource = New BindingSource(source, "")
        Return filter
    End Function

    Private Shared Function FilterItem(filter As FilterControl, name As String) As ToolStripItem
        ' Each comparison is a drop-down item under the Filter menu item, named with that item's
        ' name plus the comparison.
        Return CType(filter.Items("ToolStripMenuItemFilter"), ToolStripMenuItem).DropDownItems("ToolStripMenuItemFilter" & name)
    End Function

    Private Shared Sub Apply(filter As FilterControl, operation As String, text As String)
        ' The criteria box is filled first because the clicked item takes its value from there.
        filter.Items("ToolStripTextBoxSearchCriteria").Text = text
        FilterItem(filter, operation).PerformClick()
    End Sub

    Private Function Offered(filter As FilterControl, type As Type) As String
        filter.Show("Age", type, Nothing, _Form, New Point(5, 5))
        ' These are item names, not CompareOperation names: Greater and Less stand where the enum
        ' has GreaterThan and LessThan.
        Dim names = {"Equals", "DoesNotEqual", "Contains", "DoesNotContain", "Greater", "GreaterOrEqual", "Less", "LessOrEqual"}
        ' Only the items left Available for the type are counted.
        Return String.Join(",", names.Where(Function(n) FilterItem(filter, n).Available))
    End Function

    <Fact>
    Public Sub FilterMenuOffersTheComparisonsThatFitTheType()
        Dim filter = Menu(PeopleList())
        Assert.Equal("Equals,DoesNotEqual,Contains,DoesNotContain", Offered(filter, GetType(String)))
        Assert.Equal("Equals,DoesNotEqual", Offered(filter, GetType(Boolean)))
        ' A nullable Integer gets the same ordering comparisons as a plain one, and so does Date;
        ' strings get Contains instead, while Boolean and Guid get only equality.
        Assert.Equal("Equals,DoesNotEqual,Greater,GreaterOrEqual,Less,LessOrEqual", Offered(filter, GetType(Integer?)))
        Assert.Equal("Equals,DoesNotEqual,Greater,GreaterOrEqual,Less,LessOrEqual", Offered(filter, GetType(Date)))
        Assert.Equal("Equals,DoesNotEqual", Offered(filter, GetType(Guid)))
        ' The description item names the property that was passed to Show.
        Assert.Equal("Working on... Age", filter.Items("ToolStripMenuItemDescription").Text)
        filter.Close()
    End Sub

    <Fact>
    Public Sub FilterMenuItemsFilterAndRemoveFilterOnBothSources()
        For Each source As Object In {PeopleList(), PeopleView()}
            Dim filter = Menu(source)
            Dim list = CType(source, System.Collections.IList)
            ' The count is 3 for the list and 4 for the view, which also holds Cid.
            Dim total As Integer = list.Count
            Dim turnedOn As New List(Of String)
            Dim turnedOff As Integer = 0
            AddHandler filter.FilterTurnedOn, Sub(sender, e) turnedOn.Add(e.CountRecordsFiltered.ToString())
            AddHandler filter.FilterTurnedOff, Sub(sender) turnedOff += 1

            filter.Show("Age", GetType(Integer), Nothing, _Form, New Point(5, 5))
            Apply(filter, "Greater", "35")
            ' Bob at 40 and Ann at 50 are over 35.
            Assert.Equal(2, list.Count)
            filter.Items("ToolStripMenuItemRemoveFilter").PerformClick()
            Assert.Equal(total, list.Count)
            Apply(filter, "LessOrEqual", "30")
            Assert.Equal(1, list.Count)
            ' Applied on top of LessOrEqual 30, DoesNotEqual 30 leaves nothing, because filters
            ' stack until they are removed.
            Apply(filter, "DoesNotEqual", "30")
            Assert.Equal(0, list.Count)
            filter.FilterOff()

            ' The value passed to Show prefills the criteria, so clicking Contains without typing
            ' filters on "n" and keeps the two Anns in either source.
            filter.Show("Name", GetType(String), "n", _Form, New Point(5, 5))
            FilterItem(filter, "Contains").PerformClick()
            Assert.Equal(2, list.Count)
            Apply(filter, "DoesNotContain", "A")
            Assert.Equal(0, list.Count)
            ' There is one FilterTurnedOn per applied comparison, carrying its row count; the
            ' Remove Filter item and both FilterOff calls make the three turned-off events.
            Assert.Equal({"2", "1", "0", "2", "0"}, turnedOn)
            filter.FilterOff()
            Assert.Equal(3, turnedOff)
            filter.Close()
        Next
    End Sub

    <Fact>
    Public Sub FilterControlFollowsANewDataSourceAndRejectsBadEntries()
        Dim source As New BindingSource(PeopleList(), "")
        Dim filter As New FilterControl With {.BindingSource = source}
        Dim events As New List(Of String)
        Dim invalid As New List(Of String)
        AddHandler filter.FilterTurnedOn, Sub(sender, e) events.Add("on " & e.FilterString)
        AddHandler filter.FilterTurnedOff, Sub(sender) events.Add("off")
        AddHandler filter.InvalidUserEntry, Sub(message) invalid.Add(message)

        Dim view = PeopleView()
        ' The filter follows the BindingSource to its new DataSource without being bound again.
        source.DataSource = view
        filter.Show("Age", GetType(Integer), Nothing, _Form, New Point(5, 5))
        Apply(filter, "Equals", "")
        ' On the view an empty value becomes an IS NULL test, which leaves only Cid.
        Assert.Equal({"on (Age IS NULL)"}, events)
        Apply(filter, "Equals", "ten")
        Assert.Single(invalid)
        ' The rejected "ten" turns no filter on, so the IS NULL filter and its single row remain.
        Assert.Equal(1, view.Count)
        filter.FilterOff()
        Assert.Equal("off", events.Last())

        Dim list = PeopleList()
        source.DataSource = list
        ' On the list the same empty value is rejected instead, and the list keeps all three
        ' items.
        Apply(filter, "Equals", "")
        Assert.Equal(2, invalid.Count)
        Assert.Equal(3, list.Count)
        Apply(filter, "Equals", "40")
        ' The event carries the filter string, which has two spaces before the value.
        Assert.Equal("on Age =  40", events.Last())
        source.DataSource = Nothing
        filter.Close()
    End Sub

End Class
