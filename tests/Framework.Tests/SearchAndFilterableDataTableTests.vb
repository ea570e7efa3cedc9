Imports Framework.Helper
Imports Framework.Interfaces

Public Class SearchAndFilterableDataTableTests

    ''' <summary>
    ''' Five rows, numbered 0 to 4 in the assertions: row 1 holds an apostrophe, row 2 a percent
    ''' sign and DBNull Age and Born, row 3 an empty Name and row 4 a DBNull Name.
    ''' </summary>
    Private Shared Function People() As SearchAndFilterableDataTable
        Dim table As New SearchAndFilterableDataTable()
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Age", GetType(Integer))
        table.Columns.Add("Born", GetType(Date))
        table.Rows.Add("Ann", 30, #1/1/1990#)
        table.Rows.Add("O'Neil", 40, #5/6/1980#)
        table.Rows.Add("50% off", DBNull.Value, DBNull.Value)
        table.Rows.Add("", 20, #2/2/2000#)
        table.Rows.Add(DBNull.Value, 50, #1/1/1970#)
        Return table
    End Function

    Private Shared Function Visible(view As SearchAndFilterableDataView, operation As CompareOperation, column As String, value As Object) As String
        ' Clears the filter first because repeated FilterOn calls are ANDed together; without it
        ' each check would narrow the one before.
        view.FilterOff()
        view.FilterOn(column, operation, value)
        ' Reports the table row indices of the rows the view shows, joined by commas, so an empty
        ' string means that no row passed.
        Return String.Join(",", view.Cast(Of DataRowView).Select(Function(r) view.Table.Rows.IndexOf(r.Row)))
    End Function

    <Fact>
    Public Sub FilterOnTakesEachComparisonOnStringNumberAndDateColumns()
        Dim view = People().SearchAndFilterableDataView
        Assert.Equal("1", Visible(view, CompareOperation.Equals, "Name", "O'Neil"))
        ' The DBNull Name in row 4 counts as not equal to O'Neil, yet DoesNotContain below leaves
        ' it out.
        Assert.Equal("0,2,3,4", Visible(view, CompareOperation.DoesNotEqual, "Name", "O'Neil"))
        Assert.Equal("2", Visible(view, CompareOperation.Contains, "Name", "50%"))
        ' Ann and O'Neil both hold an n, O'Neil only as a capital N, so the match ignores case and
        ' leaves rows 2 and 3.
        Assert.Equal("2,3", Visible(view, CompareOperation.DoesNotContain, "Name", "n"))
        ' Ages 40 (row 1) and 50 (row 4) exceed 30; the DBNull Age in row 2 passes no numeric
        ' comparison.
        Assert.Equal("1,4", Visible(view, CompareOperation.GreaterThan, "Age", 30))
        Assert.Equal("0,1,4", Visible(view, CompareOperation.GreaterOrEqual, "Age", 30))
        Assert.Equal("3", Visible(view, CompareOperation.LessThan, "Age", 30))
        Assert.Equal("0,3", Visible(view, CompareOperation.LessOrEqual, "Age", 30))
        ' Births in 1990 (row 0) and 2000 (row 3) fall after 1985; the DBNull date in row 2 is
        ' left out.
        Assert.Equal("0,3", Visible(view, CompareOperation.GreaterThan, "Born", #1/1/1985#))
        Assert.Equal("1", Visible(view, CompareOperation.Equals, "Born", #5/6/1980#))
        ' Bracket and asterisk are taken literally, so no name matches them.
        Assert.Equal("", Visible(view, CompareOperation.Contains, "Name", "["))
        Assert.Equal("", Visible(view, CompareOperation.Contains, "Name", "*"))

        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The default calendar of th-TH is not Gregorian; the same date filter must still find row
        ' 1, and the Finally restores the old culture for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
        Try
            Assert.Equal("1", Visible(view, CompareOperation.Equals, "Born", #5/6/1980#))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub EmptyStringAndDBNullFilterForMissingValues()
        Dim view = People().SearchAndFilterableDataView
        ' An empty string matches both the empty Name in row 3 and the DBNull Name in row 4.
        Assert.Equal("3,4", Visible(view, CompareOperation.Equals, "Name", ""))
        ' Neither missing Name passes GreaterThan an empty string.
        Assert.Equal("0,1,2", Visible(view, CompareOperation.GreaterThan, "Name", ""))
        Assert.Equal("2", Visible(view, CompareOperation.Equals, "Age", DBNull.Value))
        Assert.Equal("0,1,3,4", Visible(view, CompareOperation.GreaterThan, "Age", DBNull.Value))
        ' The default Date value stands for a missing date and matches only the DBNull Born in row
        ' 2.
        Assert.Equal("2", Visible(view, CompareOperation.Equals, "Born", New Date()))
        Assert.Equal("0,1,2", Visible(view, CompareOperation.DoesNotEqual, "Name", ""))
        Assert.Equal("0,1,3,4", Visible(view, CompareOperation.DoesNotEqual, "Born", New Date()))

        Dim zone = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "America/New_York")
        ' TimeZoneInfo caches the local zone, so the cache is cleared after changing TZ and again
        ' after restoring it; the default-date match must not shift with the zone.
        TimeZoneInfo.ClearCachedData()
        Try
            Assert.Equal("2", Visible(view, CompareOperation.Equals, "Born", New Date()))
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub RepeatedFilterOnIsAndedUntilFilterOffWithTheirEvents()
        Dim view = People().SearchAndFilterableDataView
        Dim turnedOn As New List(Of FilterEventArgs)
        Dim offSender As ISearchAndFilterable = Nothing
        AddHandler view.FilterTurnedOn, Sub(sender, e) turnedOn.Add(e)
        AddHandler view.FilterTurnedOff, Sub(sender) offSender = sender

        ' Ages above 30 leave rows 1 and 4; excluding O'Neil then leaves row 4 alone.
        view.FilterOn("Age", CompareOperation.GreaterThan, 30)
        view.FilterOn("Name", CompareOperation.DoesNotEqual, "O'Neil")
        Assert.Equal(4, view.Table.Rows.IndexOf(view(0).Row))
        Assert.Equal(1, view.Count)
        ' The second FilterTurnedOn event reports all 5 rows before filtering and 1 after.
        Assert.Equal(5, turnedOn(1).CountRecordsUnfiltered)
        Assert.Equal(1, turnedOn(1).CountRecordsFiltered)
        ' The filter is checked as exact text: each clause in parentheses joined by AND, the
        ' apostrophe doubled, and DoesNotEqual widened with IS Null so missing names still pass.
        Assert.Equal("(Age >  30) AND (Name <> 'O''Neil' OR Name IS Null)", turnedOn(1).FilterString)

        view.FilterOff()
        ' FilterTurnedOff passes the view itself as sender, and the view then shows all 5 rows
        ' with an empty RowFilter.
        Assert.Same(view, offSender)
        Assert.Equal(5, view.Count)
        Assert.Equal("", view.RowFilter)
    End Sub

    <Fact>
    Public Sub SearchStepsThroughVisibleMatchesByTableIndex()
        Dim view = People().SearchAndFilterableDataView
        ' Ages above 25 are in rows 0, 1 and 4; each Search returns the table index of the next
        ' visible match and wraps to the first after the last.
        Assert.Equal(0, view.Search("Age", CompareOperation.GreaterThan, 25))
        Assert.Equal(1, view.Search("Age", CompareOperation.GreaterThan, 25))
        Assert.Equal(4, view.Search("Age", CompareOperation.GreaterThan, 25))
        Assert.Equal(0, view.Search("Age", CompareOperation.GreaterThan, 25))

        ' With Ann hidden, only rows 1 and 4 stay visible, so the cycle runs between them.
        view.FilterOn("Name", CompareOperation.DoesNotEqual, "Ann")
        Assert.Equal(1, view.Search("Age", CompareOperation.GreaterThan, 25))
        Assert.Equal(4, view.Search("Age", CompareOperation.GreaterThan, 25))
        Assert.Equal(1, view.Search("Age", CompareOperation.GreaterThan, 25))

        ' A match hidden by the filter and a value no row holds both give -1.
        Assert.Equal(-1, view.Search("Name", CompareOperation.Equals, "Ann"))
        Assert.Equal(-1, view.Search("Age", CompareOperation.Equals, 99))
    End Sub

End Class
