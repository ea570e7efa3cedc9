Imports System.Threading
Imports System.ComponentModel
Imports Framework.Helper

Public Class DataPortalTests

    ''' <summary>
    ''' The test data, as the asserts show, holds Ann 30, Bob 40, Joanna 50 and one person without a
    ''' name, in id order.
    ''' </summary>
    Private Const ByAge As String = "SELECT name FROM person WHERE age > @minAge AND age < @maxAge ORDER BY id"

    Private Shared Function Names(table As DataTable) As String
        ' A DBNull name shows as "-".
        Return String.Join(",", table.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(0)), "-", r(0).ToString())))
    End Function

    <Fact>
    Public Sub TextQueryTakesParametersFromEachKindOfCollection()
        Dim portal As New DataPortal.DataPortal("Framework")
        Dim dict As New Dictionary(Of String, Object) From {{"minAge", 35}, {"maxAge", 55}}
        Dim fromDict = portal.ExecuteQuery(Of SearchAndFilterableDataTable)(ByAge, CommandType.Text, dict)
        Assert.Equal("Bob,Joanna", Names(fromDict))
        ' ExecutedQuery gives back the SQL text as it was run, which keeps the @ names on this
        ' connection.
        Assert.Equal(ByAge, portal.ExecutedQuery)
        ' The returned table's view can be filtered like a business object list.
        fromDict.SearchAndFilterableDataView.FilterOn("name", Interfaces.CompareOperation.Equals, "Joanna")
        Assert.Equal(1, fromDict.SearchAndFilterableDataView.Count)

        Dim args As New DataTable()
        args.Columns.Add("minAge", GetType(Integer))
        args.Columns.Add("maxAge", GetType(Integer))
        Dim row = args.Rows.Add(25, 45)
        ' A DataRow supplies parameters from its columns by name: ages 25 to 45 give Ann and Bob.
        Assert.Equal("Ann,Bob", Names(portal.ExecuteQuery(Of DataTable)(ByAge, CommandType.Text, row)))
        args.AcceptChanges()
        row.Delete()
        ' A row deleted after AcceptChanges can no longer be read in its current version, yet the
        ' same result is expected.
        Assert.Equal("Ann,Bob", Names(portal.ExecuteQuery(Of DataTable)(ByAge, CommandType.Text, row)))

        Dim bob As Object = New Person With {.Name = "Bob", .Age = 50}
        ' An object supplies its property values for @Name and @Age: Bob matches by name and
        ' Joanna by age 50.
        Assert.Equal("Bob,Joanna", Names(portal.ExecuteQuery(Of DataTable)("SELECT name FROM person WHERE name = @Name OR age = @Age ORDER BY id", CommandType.Text, bob)))

        ' Ready-built parameters may be passed one by one, and a DataSet result holds the rows in
        ' its first table.
        Dim ds = portal.ExecuteQuery(Of DataSet)(ByAge, CommandType.Text, portal.BuildParameter("minAge", 0), portal.BuildParameter("maxAge", 35))
        Assert.Equal("Ann", Names(ds.Tables(0)))

        ' No parameters are given, so the @@ of the server variable must not be taken for one; the
        ' count shows four people.
        Dim none = portal.ExecuteQuery(Of DataTable)("SELECT @@version_comment, COUNT(*) FROM person", CommandType.Text)
        Assert.Equal(4L, Convert.ToInt64(none.Rows(0)(1)))

        Dim twice = "SELECT name FROM person WHERE age = @age" & vbCrLf & "OR age = @age + 20 ORDER BY id"
        ' One entry fills @age both times, across a line break, matching ages 30 and 50.
        Assert.Equal("Ann,Joanna", Names(portal.ExecuteQuery(Of DataTable)(twice, CommandType.Text, New Dictionary(Of String, Object) From {{"age", 30}})))

        Dim ex = Assert.Throws(Of Exception)(Function() portal.ExecuteQuery(Of DataTable)(ByAge, CommandType.Text, New Dictionary(Of String, Object) From {{"minAge", 1}}))
        ' A parameter in the SQL without a matching entry raises an exception that names it.
        Assert.Contains("The parameter '@maxAge' as defined in the SQL-string is missing in the dictionary list.", ex.Message)
    End Sub

    <Fact>
    Public Sub OdbcSendsParametersAsQuestionMarks()
        Dim portal As New DataPortal.DataPortal("FrameworkOdbc")
        Dim dict As New Dictionary(Of String, Object) From {{"minAge", 35}, {"maxAge", 55}}
        Assert.Equal("Bob,Joanna", Names(portal.ExecuteQuery(Of DataTable)(ByAge, CommandType.Text, dict)))
        ' On ODBC every @ name becomes a ? in order, and ExecutedQuery shows the rewritten text.
        Assert.Equal("SELECT name FROM person WHERE age > ? AND age < ? ORDER BY id", portal.ExecutedQuery)

        dict = New Dictionary(Of String, Object) From {{"age", 30}, {"age2", 40}}
        Assert.Equal("Ann,Bob,Joanna", Names(portal.ExecuteQuery(Of DataTable)("SELECT name FROM person WHERE age = @age OR age = @age2 OR age = @age + 20 ORDER BY id", CommandType.Text, dict)))
        ' Each use gets its own ?, so @age counts twice: 30, 40 and 50 match Ann, Bob and Joanna.
        Assert.Equal("SELECT name FROM person WHERE age = ? OR age = ? OR age = ? + 20 ORDER BY id", portal.ExecutedQuery)
    End Sub

    <Fact>
    Public Sub StoredProcedureGetsTheCollectionsValues()
        Dim portal As New DataPortal.DataPortal("Framework")
        Dim dict As New Dictionary(Of String, Object) From {{"min_age", 45}}
        Dim table = portal.ExecuteQuery(Of DataTable)("person_older_than", CommandType.StoredProcedure, dict)
        ' Those over 45 are Joanna and the unnamed person, whose DBNull name prints as an empty
        ' string; with no output parameters there are no output values.
        Assert.Equal({"Joanna", ""}, table.Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString()).ToArray())
        Assert.Empty(portal.ParamOutputValues)
    End Sub

    <Fact>
    Public Sub TransactionCommitsOrRollsBack()
        ' The portal is built from the connection-string setting itself rather than from its name.
        Dim portal As New DataPortal.DataPortal(Configuration.ConfigurationManager.ConnectionStrings("Framework"))
        Const Count As String = "SELECT COUNT(*) FROM person WHERE name = @name"
        Dim eve As New Dictionary(Of String, Object) From {{"name", "Eve"}}

        portal.TransBegin()
        Assert.True(portal.TransIsRunning)
        portal.ExecuteQuery(Of DataTable)("INSERT INTO person (name, age) VALUES (@name, 20)", CommandType.Text, eve)
        ' Inside the transaction the insert is visible, and the server returns COUNT as a 64-bit
        ' value.
        Assert.Equal(1L, portal.ExecuteQuery(Of DataTable)(Count, CommandType.Text, eve).Rows(0)(0))
        portal.TransRollback()
        Assert.False(portal.TransIsRunning)
        ' After the rollback Eve is gone, and the portal no longer reports a running transaction.
        Assert.Equal(0L, portal.ExecuteQuery(Of DataTable)(Count, CommandType.Text, eve).Rows(0)(0))

        portal.TransBegin()
        portal.ExecuteQuery(Of DataTable)("INSERT INTO person (name, age) VALUES (@name, 20)", CommandType.Text, eve)
        portal.TransCommit()
        Assert.Equal(1L, portal.ExecuteQuery(Of DataTable)(Count, CommandType.Text, eve).Rows(0)(0))
        ' This removes the committed row, so the table again holds the four people the other tests
        ' count on.
        portal.ExecuteQuery(Of DataTable)("DELETE FROM person WHERE name = @name", CommandType.Text, eve)
    End Sub

    <Fact>
    Public Sub AsyncQueryReportsDataOrError()
        Dim portal As New DataPortal.DataPortal("Framework")
        ' An AutoResetEvent resets after each wait, so the same event serves all three async calls
        ' in turn.
        Dim done As New AutoResetEvent(False)
        Dim data As MarshalByValueComponent = Nothing
        Dim failure As Exception = Nothing
        AddHandler portal.ExecutedAsyncQuery, Sub(d, q, e)
                                                  data = d
                                                  failure = e
                                                  done.Set()
                                              End Sub
        portal.ExecuteAsyncQuery(Of DataTable)("SELECT name FROM person ORDER BY id", CommandType.Text)
        ' The test waits up to 30 seconds for the handler, since the result arrives only through
        ' ExecutedAsyncQuery.
        Assert.True(done.WaitOne(30000))
        Assert.Null(failure)
        Assert.Equal("Ann,Bob,Joanna,-", Names(DirectCast(data, DataTable)))

        ' A query run while an async one is still running on the same instance.
        portal.ExecuteAsyncQuery(Of DataTable)("SELECT SLEEP(0.5)", CommandType.Text)
        ' This gives the async sleep time to start, so the next query runs while that query is
        ' still busy on this portal.
        Thread.Sleep(100)
        Assert.Equal(1, portal.ExecuteQuery(Of DataTable)("SELECT SLEEP(1)", CommandType.Text).Rows.Count)
        Assert.True(done.WaitOne(30000))
        Assert.Null(failure)

        ' A failure comes through the same event: data is Nothing and the exception names the
        ' missing table.
        portal.ExecuteAsyncQuery(Of DataTable)("SELECT nothing FROM nowhere", CommandType.Text, New Dictionary(Of String, Object))
        Assert.True(done.WaitOne(30000))
        Assert.Null(data)
        Assert.Contains("nowhere", failure.GetBaseException().Message)
    End Sub

End Class
