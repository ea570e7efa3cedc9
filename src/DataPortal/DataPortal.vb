Imports Framework.Helper
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data.Common
Imports System.ComponentModel

Namespace DataPortal

    ''' <summary>
    ''' Each instance stays bound to one provider and connection string for its lifetime; because
    ''' every ExecuteQuery overwrites the result fields, read ExecutedQuery, ParamReturnValue or
    ''' ParamOutputValues before issuing the next query on the same instance.
    ''' </summary>
    Public Class DataPortal

#Region " Private Members "
        ''' <summary>
        ''' Holds the provider name and connection string, which are read again for every
        ''' connection, command and parameter this class creates.
        ''' </summary>
        Private _ConnectionSettings As ConnectionStringSettings
        ''' <summary>
        ''' Set only by TransBegin, and ExecuteQuery uses it only while _InTransaction is True,
        ''' leaving it open for the commit or rollback.
        ''' </summary>
        Private _Connection As DbConnection
        ''' <summary>
        ''' Attached to every command that ExecuteQuery builds while _InTransaction is True.
        ''' </summary>
        Private _Trans As DbTransaction
        ''' <summary>
        ''' Becomes True only after the connection has opened and the transaction has begun;
        ''' TransCommit and TransRollback clear it in Finally, even when they throw.
        ''' </summary>
        Private _InTransaction As Boolean = False
        Private _ExecutedQuery As String
        ''' <summary>
        ''' Nothing unless the latest query was a stored procedure whose parameter list contains
        ''' RETURN_VALUE.
        ''' </summary>
        Private _ReturnValue As Integer?
        ''' <summary>
        ''' Output and InputOutput values keyed by name without '@'; it is Nothing until the first
        ''' ExecuteQuery gets past Fill, and Text queries leave a new empty dictionary.
        ''' </summary>
        Private _ParamOutputValues As Dictionary(Of String, Object)
        ''' <summary>
        ''' Command timeout in seconds, passed to CommandTimeout; the field is ReadOnly, so only the
        ''' constructors can change it from 30.
        ''' </summary>
        Private ReadOnly _TimeOut As Integer = 30
        ''' <summary>
        ''' True from the start of an ExecuteAsyncQuery call until its callback has raised
        ''' ExecutedAsyncQuery.
        ''' </summary>
        Private _ExecutingAsyncQuery As Boolean = False
#End Region

        ''' <summary>
        ''' Standard-Constructor
        ''' </summary>
        Private Sub New()
            'nothing to do here
        End Sub

        ''' <summary>
        ''' Constructor with ConnectionString
        ''' </summary>
        Public Sub New(ByVal connectionStringName As String)
            ' A new settings object is filled from the named configuration entry; the name must
            ' exist in the connectionStrings section, because a missing entry yields Nothing and
            ' reading its properties then fails.
            Me._ConnectionSettings = New ConnectionStringSettings
            'Start fill propertys
            With Me._ConnectionSettings
                .ProviderName = ConfigurationManager.ConnectionStrings(connectionStringName).ProviderName
                .ConnectionString = ConfigurationManager.ConnectionStrings(connectionStringName).ConnectionString
            End With
        End Sub

        ''' <summary>
        ''' Constructor with ConnectionString and TimeOut
        ''' </summary>
        Public Sub New(ByVal connectionStringName As String, ByVal timeOut As Integer)
            ' Chains to the name constructor first, so the settings are loaded before the timeout
            ' is replaced.
            Me.New(connectionStringName)
            Me._TimeOut = timeOut
        End Sub

        ''' <summary>
        ''' Constructor with ConnectionStringSettings
        ''' </summary>
        Public Sub New(ByVal connectionSettings As ConnectionStringSettings)
            ' The caller's settings object is kept as given rather than copied, so changes the
            ' caller makes to it later affect connections created afterwards.
            Me._ConnectionSettings = connectionSettings
        End Sub

        ''' <summary>
        ''' Constructor with ConnectionStringSettings and TimeOut
        ''' </summary>
        Public Sub New(ByVal connectionSettings As ConnectionStringSettings, ByVal timeOut As Integer)
            Me.New(connectionSettings)
            Me._TimeOut = timeOut
        End Sub

        Private Function ConnectionString() As String
            Return Me._ConnectionSettings.ConnectionString
        End Function

        ''' <summary>
        ''' This is the provider invariant name; ReplaceParamSymbol and
        ''' CreateStoredProcedureParameters compare it as an exact string to choose OleDb, Odbc or
        ''' SqlClient behaviour.
        ''' </summary>
        Private Function ProviderName() As String
            Return Me._ConnectionSettings.ProviderName
        End Function

        ''' <summary>
        ''' returns the designated database factory
        ''' </summary>
        Private Function DBFactory() As DbProviderFactory
            ' The factory is looked up again on every call; the provider must be registered with
            ' DbProviderFactories, otherwise GetFactory throws.
            Return DbProviderFactories.GetFactory(ProviderName())
        End Function

        ''' <summary>
        ''' Opens the connection that all following ExecuteQuery calls share until TransCommit or
        ''' TransRollback disposes it.
        ''' </summary>
        Public Sub TransBegin()
            Try
                Me._Connection = DBFactory().CreateConnection
                Me._Connection.ConnectionString = ConnectionString()

                Me._Connection.Open()
                'Start the transaction
                Me._Trans = Me._Connection.BeginTransaction
            Catch ex As Exception
                ' Only the method name and the original message are kept; _InTransaction stays
                ' False because the assignment after the Try is never reached.
                Throw New Exception("Error in Object: DataPortal." & _
                                               System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                               ControlChars.CrLf & ControlChars.CrLf & ex.Message)
            End Try
            Me._InTransaction = True
        End Sub

        ''' <summary>
        ''' Requires an earlier TransBegin; otherwise _Trans is Nothing. The connection is disposed
        ''' here, even when Commit throws, so a new TransBegin is needed for the next transaction.
        ''' </summary>
        Public Sub TransCommit()
            Try
                Me._Trans.Commit()
            Finally
                Me._InTransaction = False
                Me._Connection.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Same contract as TransCommit, and because the flag is cleared even when Rollback throws,
        ''' later ExecuteQuery calls go back to opening their own connections.
        ''' </summary>
        Public Sub TransRollback()
            Try
                Me._Trans.Rollback()
            Finally
                Me._InTransaction = False
                Me._Connection.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' True only between a successful TransBegin and the next TransCommit or TransRollback.
        ''' </summary>
        Public ReadOnly Property TransIsRunning As Boolean
            Get
                Return Me._InTransaction
            End Get
        End Property

        ''' <summary>
        ''' Create a parameter and add value of parameter.
        ''' Default direction : Input
        ''' </summary>
        ''' <param name="parameterName">Name of the parameter</param>
        ''' <param name="parameterValue">Value of the parameter</param>
        ''' <returns>DBParameter</returns>
        Public Function BuildParameter(ByVal parameterName As String, ByVal parameterValue As Object) As DbParameter
            Return BuildParameter(parameterName, parameterValue, ParameterDirection.Input)
        End Function


        ''' <summary>
        ''' Create a parameter and add value of parameter
        ''' </summary>
        ''' <param name="parameterName">Name of the parameter</param>
        ''' <param name="parameterValue">Value of the parameter</param>
        ''' <param name="parameterDirection">Direction of the parameter</param>
        ''' <returns>DBParameter</returns>
        Public Function BuildParameter(ByVal parameterName As String, ByVal parameterValue As Object, ByVal parameterDirection As ParameterDirection) As DbParameter
            Dim para As DbParameter = Me.DBFactory.CreateParameter
            With para
                .Direction = parameterDirection
                .ParameterName = parameterName
                ' Nothing is turned into DBNull.Value because a parameter whose Value is Nothing
                ' counts as not supplied; for example, BuildParameter("name", Nothing) binds SQL
                ' NULL.
                If parameterValue Is Nothing Then
                    parameterValue = DBNull.Value
                End If
                .Value = parameterValue
            End With
            Return para
        End Function

        ''' <summary>
        ''' Return the executed query.
        ''' </summary>
        Public ReadOnly Property ExecutedQuery() As String
            Get
                Return Me._ExecutedQuery
            End Get
        End Property

        ''' <summary>
        ''' Return Return Value after calling a procedure in MSSQL
        ''' </summary>
        Public ReadOnly Property ParamReturnValue() As Integer?
            Get
                Return Me._ReturnValue
            End Get
        End Property

        ''' <summary>
        ''' Returns list of all output parameters if query is executed in stored procedure mode.
        ''' </summary>
        Public ReadOnly Property ParamOutputValues() As Dictionary(Of String, Object)
            Get
                Return Me._ParamOutputValues
            End Get
        End Property

        ''' <summary>
        ''' returns the timeout defined at instance
        ''' </summary>
        Public ReadOnly Property TimeOut As Integer
            Get
                Return Me._TimeOut
            End Get
        End Property

        ''' <summary>
        ''' Reads parameter values from a business object on a temporary command, then passes the
        ''' bound parameters to the DbParameter overload, which builds its own command and
        ''' connection and runs the query.
        ''' </summary>
        Public Function ExecuteQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                           ByVal queryType As CommandType, _
                                                           ByVal bo As Object) As TResult

            ' The connection is opened only because SqlCommandBuilder.DeriveParameters needs an
            ' open connection to read the procedure's parameters. It is disposed once the
            ' parameters are collected, or binding them failed.
            Dim con As DbConnection = Me.DBFactory.CreateConnection
            Dim cmd As DbCommand = Me.DBFactory.CreateCommand
            With con
                .ConnectionString = Me.ConnectionString
                .Open()
            End With
            With cmd
                .Connection = con
                .CommandType = queryType
                .CommandText = query
            End With
            Try
                ' For Text, every @name in the query must match a public property; for SqlClient
                ' stored procedures, the server's parameter list decides which properties are
                ' read.
                Me.AddParameters(cmd, bo)
            Finally
                con.Dispose()
            End Try

            ' After the connection is disposed, cmd still holds its parameters, and only their
            ' names and values are used from here on; for SqlClient stored procedures the core
            ' overload derives the list again on its own connection.
            Return ExecuteQuery(Of TResult)(cmd.CommandText, queryType, cmd.Parameters.Cast(Of DbParameter).ToArray)

        End Function

        ''' <summary>
        ''' Follows the same two-step flow as the business-object overload, taking values from
        ''' dictionary keys written without '@'.
        ''' </summary>
        Public Function ExecuteQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                           ByVal queryType As CommandType, _
                                                           ByVal dictionary As Dictionary(Of String, Object)) As TResult

            Dim con As DbConnection = Me.DBFactory.CreateConnection
            Dim cmd As DbCommand = Me.DBFactory.CreateCommand
            With con
                .ConnectionString = Me.ConnectionString
                .Open()
            End With
            With cmd
                .Connection = con
                .CommandType = queryType
                .CommandText = query
            End With
            Try
                ' For Text, a key missing for any placeholder throws and keys with no placeholder
                ' are ignored; for SqlClient stored procedures, only Input parameters need a key.
                Me.AddParameters(cmd, dictionary)
            Finally
                con.Dispose()
            End Try

            Return ExecuteQuery(Of TResult)(cmd.CommandText, queryType, cmd.Parameters.Cast(Of DbParameter).ToArray)
        End Function

        ''' <summary>
        ''' Follows the same two-step flow with values from the row's columns; a Deleted row
        ''' supplies its Original values, because the Current version of a deleted row cannot be
        ''' read.
        ''' </summary>
        Public Function ExecuteQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                           ByVal queryType As CommandType, _
                                                           ByVal row As DataRow) As TResult

            Dim con As DbConnection = Me.DBFactory.CreateConnection
            Dim cmd As DbCommand = Me.DBFactory.CreateCommand
            With con
                .ConnectionString = Me.ConnectionString
                .Open()
            End With
            With cmd
                .Connection = con
                .CommandType = queryType
                .CommandText = query
            End With
            Try
                Me.AddParameters(cmd, row)
            Finally
                con.Dispose()
            End Try
            Return ExecuteQuery(Of TResult)(cmd.CommandText, queryType, cmd.Parameters.Cast(Of DbParameter).ToArray)
        End Function

        ''' <summary>
        ''' Passes Nothing rather than an empty array, so the core overload skips parameter binding
        ''' entirely: for a SqlClient stored procedure nothing is derived, and ParamReturnValue ends
        ''' up Nothing.
        ''' </summary>
        Public Function ExecuteQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                           ByVal queryType As CommandType) As TResult
            Dim para As DbParameter() = Nothing
            Return ExecuteQuery(Of TResult)(query, queryType, para)
        End Function

        ''' <summary>
        ''' Every other ExecuteQuery and ExecuteAsyncQuery ends here: it binds the parameters by
        ''' name, fills a DataSet, records the return and output values and converts the first
        ''' result to TResult.
        ''' </summary>
        Public Function ExecuteQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                           ByVal queryType As CommandType, _
                                                           ByVal ParamArray parameters() As DbParameter) As TResult

            Dim da As DbDataAdapter = Me.DBFactory.CreateDataAdapter
            Dim cmd As DbCommand
            Dim con As DbConnection = Me._Connection

            ' Inside a transaction the shared connection is reused and the command is enlisted,
            ' since a connection with a pending local transaction rejects commands without it.
            ' Outside a transaction each call opens its own connection, kept in a local so that
            ' queries running at the same time never share it, and closes it in Finally.
            If Not Me._InTransaction Then
                'Start connection
                con = Me.DBFactory.CreateConnection
                con.ConnectionString = Me.ConnectionString()
                con.Open()
            End If

            cmd = Me.DBFactory.CreateCommand
            With cmd
                .Connection = con
                If Me._InTransaction Then
                    .Transaction = Me._Trans
                End If
                .CommandType = queryType
                .CommandText = query
                ' Timeout in seconds from the constructor, 30 by default.
                .CommandTimeout = Me._TimeOut
            End With

            ' A Nothing array skips binding, but an empty array still runs AddParameters, so a
            ' Text query containing @names then fails with a missing-parameter error.
            If parameters IsNot Nothing Then
                Try
                    Me.AddParameters(cmd, parameters.ToList)
                Catch When con IsNot Me._Connection
                    con.Dispose()
                    Throw
                End Try
            End If

            da.SelectCommand = cmd
            Dim ds As New DataSet
            ' The invariant culture makes sorting, string comparison and filter expressions in the
            ' result independent of the thread's culture.
            ds.Locale = Globalization.CultureInfo.InvariantCulture
            'safe the executed query
            Me._ExecutedQuery = da.SelectCommand.CommandText

            ' Add lets Fill create the tables and columns from the result, since the DataSet
            ' starts out empty.
            da.MissingSchemaAction = MissingSchemaAction.Add
            For Each para As DbParameter In cmd.Parameters
                ' Up to this point names are stored without '@'. Adding the prefix restores
                ' '@name', which SqlClient needs to match its placeholders, and turns RETURN_VALUE
                ' into '@RETURN_VALUE', the name checked below. For OleDb and Odbc the text
                ' already uses '?', so only the order of the parameters matters.
                para.ParameterName = "@" & para.ParameterName
                ' A parameter left without a value, such as a derived Output parameter that no
                ' source supplied, gets DBNull so the provider still sends it.
                If para.Value Is Nothing Then
                    para.Value = DBNull.Value
                End If
            Next
            Try
                ' Because con is already open, Fill leaves it open afterwards, and closing a
                ' connection this call opened is left to the Finally.
                da.Fill(ds)
            Catch ex As Exception
                ' When Fill fails, _ReturnValue and _ParamOutputValues keep the previous call's
                ' values, while _ExecutedQuery already holds this query.
                Throw New Exception("Error in Object: DataPortal." & _
                                               System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                               ControlChars.CrLf & ControlChars.CrLf & ex.Message)
            Finally
                If con IsNot Me._Connection Then
                    con.Dispose()
                End If
            End Try


            ' Return and output values can be read only once Fill has consumed the results; the
            ' cast throws if the value is still DBNull, because DBNull cannot be converted to
            ' Integer.
            If queryType = CommandType.StoredProcedure AndAlso da.SelectCommand.Parameters.Contains("@RETURN_VALUE") Then
                Me._ReturnValue = CType(da.SelectCommand.Parameters("@RETURN_VALUE").Value, Integer)
            Else
                Me._ReturnValue = Nothing
            End If

            ' A new dictionary is created on each call, so a caller still holding the previous one
            ' keeps the previous values.
            Me._ParamOutputValues = New Dictionary(Of String, Object)
            If queryType = CommandType.StoredProcedure Then
                For Each para As DbParameter In da.SelectCommand.Parameters
                    If para.Direction = ParameterDirection.Output OrElse para.Direction = ParameterDirection.InputOutput Then
                        ' Replace strips every '@' from the name, so '@Total' is stored as
                        ' 'Total'.
                        Me._ParamOutputValues.Add(para.ParameterName.Replace("@", ""), para.Value)
                    End If
                Next
            End If

            Dim result As TResult
            'Proof which type is requested as result
            Select Case GetType(TResult).FullName
                Case GetType(SearchAndFilterableDataTable).FullName
                    ' No tables means the statement returned no result set, as with a plain
                    ' UPDATE, and then Nothing is returned instead of an empty table.
                    If ds.Tables.Count = 0 Then
                        Return Nothing
                    End If

                    ' The filled table is a plain DataTable and cannot be cast to the subclass, so
                    ' its columns and rows are copied into a new instance.
                    Dim dt As New SearchAndFilterableDataTable
                    'Copy structure from query to collection
                    For Each dc As DataColumn In ds.Tables(0).Columns
                        ' Passing the Expression keeps computed columns computed instead of
                        ' holding copied fixed values.
                        Dim dcNew As New DataColumn(dc.ColumnName, dc.DataType, dc.Expression)
                        With dcNew
                            .AllowDBNull = dc.AllowDBNull
                            .AutoIncrement = dc.AutoIncrement
                            .AutoIncrementSeed = dc.AutoIncrementSeed
                            .AutoIncrementStep = dc.AutoIncrementStep
                            .DefaultValue = dc.DefaultValue
                            .MaxLength = dc.MaxLength
                            .Unique = dc.Unique
                        End With
                        dt.Columns.Add(dcNew)
                    Next
                    For Each row As DataRow In ds.Tables(0).Rows
                        ' ImportRow copies both values and RowState, so the rows stay Unchanged,
                        ' as Fill left them.
                        dt.ImportRow(row)
                    Next
                    ' The conversion goes through Object because there is no direct conversion
                    ' from a concrete type to the type parameter TResult.
                    result = CType(CType(dt, Object), TResult)
                Case GetType(DataTable).FullName
                    If ds.Tables.Count = 0 Then
                        Return Nothing
                    End If
                    result = CType(CType(ds.Tables(0), Object), TResult)
                Case GetType(DataSet).FullName
                    ' A DataSet is returned even when it has no tables.
                    result = CType(CType(ds, Object), TResult)
                Case Else
                    Return Nothing
            End Select

            Return result

        End Function

        Public ReadOnly Property ExecutingAsyncQuery As Boolean
            Get
                Return Me._ExecutingAsyncQuery
            End Get
        End Property

        ''' <summary>
        ''' Raised on the thread-pool thread that ran the callback, not on the caller's thread. When
        ''' the query threw, data is Nothing and executionError is set. executedQuery is filled only
        ''' by the overload that takes just query and queryType.
        ''' </summary>
        Public Event ExecutedAsyncQuery(ByVal data As MarshalByValueComponent, ByVal executedQuery As String, ByVal executionError As Exception)

        Private Sub OnExecutedAsyncQuery(ByVal asyncResult As IAsyncResult)
            ' The delegate type depends on TResult and on the overload, so EndInvoke is found by
            ' reflection instead of casting to one delegate type.
            Dim asyncDelegate As Object = CType(asyncResult, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate
            Dim methodInfo As System.Reflection.MethodInfo = asyncDelegate.GetType().GetMethod("EndInvoke")
            Dim data As MarshalByValueComponent = Nothing
            Dim executedQuery As String = CType(asyncResult.AsyncState, String)
            Dim exError As Exception = Nothing
            Try
                ' EndInvoke rethrows the query's exception, and through MethodInfo.Invoke it
                ' arrives wrapped in a TargetInvocationException whose InnerException holds the
                ' original error.
                data = CType(methodInfo.Invoke(asyncDelegate, New Object() {asyncResult}), MarshalByValueComponent)
            Catch ex As Exception
                exError = ex
            End Try
            RaiseEvent ExecutedAsyncQuery(data, executedQuery, exError)
            ' The flag is cleared only after the handlers return, so a handler still sees
            ' ExecutingAsyncQuery as True.
            Me._ExecutingAsyncQuery = False
        End Sub

        Private Delegate Function AsyncQueryDelegate(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                          ByVal queryType As CommandType) As TResult

        ''' <summary>
        ''' Delegate BeginInvoke runs ExecuteQuery on a thread-pool thread; like the Remoting
        ''' AsyncResult cast in the callback, it relies on asynchronous delegate support in .NET
        ''' Framework.
        ''' </summary>
        Public Sub ExecuteAsyncQuery(Of TResult As MarshalByValueComponent)(ByRef query As String, _
                                                                 ByVal queryType As CommandType)
            Dim executeQueryDelegate As AsyncQueryDelegate(Of TResult) = AddressOf Me.ExecuteQuery(Of TResult)
            ' The flag is set before the call starts, so it is already True when this method
            ' returns.
            Me._ExecutingAsyncQuery = True
            ' The query text is passed as state, and OnExecutedAsyncQuery forwards it as the
            ' event's executedQuery.
            executeQueryDelegate.BeginInvoke(query, queryType, AddressOf OnExecutedAsyncQuery, query)
        End Sub

        Private Delegate Function AsyncQueryDelegateParameter(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                                   ByVal queryType As CommandType, _
                                                                   ByVal parameters() As DbParameter) As TResult

        ''' <summary>
        ''' The query shares the instance's result fields with any other query on the instance, so
        ''' ExecutedQuery, ParamReturnValue and ParamOutputValues show whichever call wrote them
        ''' last.
        ''' </summary>
        Public Sub ExecuteAsyncQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                          ByVal queryType As CommandType, _
                                          ByVal ParamArray parameters() As DbParameter)
            Dim executeQueryDelegate As AsyncQueryDelegateParameter(Of TResult) = AddressOf Me.ExecuteQuery(Of TResult)
            Me._ExecutingAsyncQuery = True
            ' No state is passed, so the ExecutedAsyncQuery event carries Nothing for
            ' executedQuery.
            executeQueryDelegate.BeginInvoke(query, queryType, parameters, AddressOf OnExecutedAsyncQuery, Nothing)
        End Sub

        Private Delegate Function AsyncQueryDelegateDictionary(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                                   ByVal queryType As CommandType, _
                                                                   ByVal dictionary As Dictionary(Of String, Object)) As TResult

        Public Sub ExecuteAsyncQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                      ByVal queryType As CommandType, _
                                                      ByVal dictionary As Dictionary(Of String, Object))
            Dim executeQueryDelegate As AsyncQueryDelegateDictionary(Of TResult) = AddressOf Me.ExecuteQuery(Of TResult)
            Me._ExecutingAsyncQuery = True
            executeQueryDelegate.BeginInvoke(query, queryType, dictionary, AddressOf OnExecutedAsyncQuery, Nothing)
        End Sub


        Private Delegate Function AsyncQueryDelegateRow(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                                   ByVal queryType As CommandType, _
                                                                   ByVal row As DataRow) As TResult

        Public Sub ExecuteAsyncQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                      ByVal queryType As CommandType, _
                                                      ByVal row As DataRow)
            Dim executeQueryDelegate As AsyncQueryDelegateRow(Of TResult) = AddressOf Me.ExecuteQuery(Of TResult)
            Me._ExecutingAsyncQuery = True
            executeQueryDelegate.BeginInvoke(query, queryType, row, AddressOf OnExecutedAsyncQuery, Nothing)
        End Sub

        Private Delegate Function AsyncQueryDelegateBO(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                                                          ByVal queryType As CommandType, _
                                                          ByVal bo As Object) As TResult


        ''' <summary>
        ''' The business object is read on the worker thread, so property changes the caller makes
        ''' after this call returns may or may not be seen.
        ''' </summary>
        Public Sub ExecuteAsyncQuery(Of TResult As MarshalByValueComponent)(ByVal query As String, _
                              ByVal queryType As CommandType, _
                              ByVal bo As Object)
            Dim executeQueryDelegate As AsyncQueryDelegateBO(Of TResult) = AddressOf Me.ExecuteQuery(Of TResult)
            Me._ExecutingAsyncQuery = True
            executeQueryDelegate.BeginInvoke(query, queryType, bo, AddressOf OnExecutedAsyncQuery, Nothing)
        End Sub


        ''' <summary>
        ''' Add parameters to a DbCommand
        ''' </summary>
        Private Sub AddParameters(ByVal cmd As DbCommand, ByVal bo As Object)
            ' Stored procedures go to CreateStoredProcedureParameters, and for Text each
            ' placeholder is looked up as a property; other command types add no parameters.
            Select Case cmd.CommandType
                Case CommandType.StoredProcedure
                    Me.CreateStoredProcedureParameters(cmd, bo)
                Case CommandType.Text
                    Dim para As System.Reflection.PropertyInfo
                    ' Parameter names are found by splitting on space, comma, parentheses, semicolon
                    ' and line breaks, so a name must be delimited by one of these. For example, "SELECT
                    ' * FROM t WHERE id = @id AND x IN (@a,@b)" yields "@id", "@a" and "@b".
                    ' Tokens containing "@@" are server variables and are skipped.
                    Dim paramsSplittedFromSql() As String = cmd.CommandText.Split(New Char() {" "c, ","c, "("c, ")"c, ";"c, ControlChars.Cr, ControlChars.Lf})
                    For Each item As String In paramsSplittedFromSql
                        ' The Contains check binds a placeholder that appears twice only once.
                        If item.StartsWith("@") AndAlso Not item.Contains("@@") AndAlso Not cmd.Parameters.Contains(item.Replace("@", "")) Then
                            ' GetProperty matches only public properties and compares the name
                            ' exactly, case included; a placeholder with no such property leaves
                            ' para as Nothing, and GetValue then throws.
                            para = bo.GetType().GetProperty(item.Replace("@", ""))
                            cmd.Parameters.Add(Me.BuildParameter(item.Replace("@", ""), para.GetValue(bo, Nothing)))
                        End If
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' Add parameters to a DbCommand
        ''' </summary>
        Private Sub AddParameters(ByVal cmd As DbCommand, ByVal params As Dictionary(Of String, Object))
            Select Case cmd.CommandType
                Case CommandType.StoredProcedure
                    Me.CreateStoredProcedureParameters(cmd, params)
                Case CommandType.Text
                    Dim paramsSplittedFromSql() As String = cmd.CommandText.Split(New Char() {" "c, ","c, "("c, ")"c, ";"c, ControlChars.Cr, ControlChars.Lf})
                    For Each item As String In paramsSplittedFromSql
                        If item.StartsWith("@") AndAlso Not item.Contains("@@") AndAlso Not cmd.Parameters.Contains(item.Replace("@", "")) Then
                            'parameter was declared in sql string
                            'proof existent in dictionary
                            If Not params.ContainsKey(item.Replace("@", "")) Then
                                ' Keys are compared with the dictionary's own comparer, which is
                                ' ordinal and case-sensitive unless the caller built the
                                ' dictionary otherwise.
                                Throw New Exception("Error in Object: DataPortal." & _
                                               System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                               ControlChars.CrLf & ControlChars.CrLf & _
                                               "The parameter '" & item & "' as defined in the SQL-string is missing in the dictionary list. Attention: The parameter in the parameter list must be named without '@'")
                            End If
                            cmd.Parameters.Add(Me.BuildParameter(item.Replace("@", ""), params(item.Replace("@", ""))))
                        End If
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' Add parameters to a DbCommand
        ''' </summary>
        Private Sub AddParameters(ByVal cmd As DbCommand, ByVal row As DataRow)
            Select Case cmd.CommandType
                Case CommandType.StoredProcedure
                    Me.CreateStoredProcedureParameters(cmd, row)
                Case CommandType.Text
                    Dim paraVersion As DataRowVersion
                    Dim paramsSplittedFromSql() As String = cmd.CommandText.Split(New Char() {" "c, ","c, "("c, ")"c, ";"c, ControlChars.Cr, ControlChars.Lf})
                    For Each item As String In paramsSplittedFromSql
                        ' A Deleted row has no Current version, so its Original values are bound,
                        ' for example the key of a row being deleted.
                        If row.RowState = DataRowState.Deleted Then
                            paraVersion = DataRowVersion.Original
                        Else
                            paraVersion = DataRowVersion.Current
                        End If
                        If item.StartsWith("@") AndAlso Not item.Contains("@@") AndAlso Not cmd.Parameters.Contains(item.Replace("@", "")) Then
                            'parameter was declared in sql string
                            'proof existent in datarow
                            If Not row.Table.Columns.Contains(item.Replace("@", "")) Then
                                Throw New Exception("Error in Object: DataPortal." & _
                                               System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                               ControlChars.CrLf & ControlChars.CrLf & _
                                               "The parameter '" & item & "' as defined in the SQL-string is missing in the datarow. Attention: The parameter in the parameter list must be named without '@'")
                            End If
                            ' Values come from the chosen version; a null column yields
                            ' DBNull.Value, which BuildParameter passes on unchanged.
                            cmd.Parameters.Add(Me.BuildParameter(item.Replace("@", ""), row(item.Replace("@", ""), paraVersion)))
                        End If
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' This is the binding step that every query reaches through the core ExecuteQuery; for
        ''' OleDb and Odbc it also rewrites cmd.CommandText.
        ''' </summary>
        Private Sub AddParameters(ByRef cmd As DbCommand, ByVal paras As List(Of DbParameter))
            Select Case cmd.CommandType
                Case CommandType.StoredProcedure
                    CreateStoredProcedureParameters(cmd, paras)
                Case CommandType.Text
                    Dim para As DbParameter
                    Dim paramsSplittedFromSql() As String = cmd.CommandText.Split(New Char() {" "c, ","c, "("c, ")"c, ";"c, ControlChars.Cr, ControlChars.Lf})
                    ' Tokens are visited left to right and parameters are added in that order,
                    ' which positional '?' binding needs; for example, with OleDb, 'WHERE a = @x
                    ' AND b = @y' becomes 'WHERE a = ? AND b = ?', bound x then y.
                    For Each item As String In paramsSplittedFromSql
                        If item.StartsWith("@") AndAlso Not item.Contains("@@") Then
                            'parameter was declared in sql string
                            'Search the parameter
                            para = paras.Find(Function(p) p.ParameterName = item.Replace("@", ""))
                            If para Is Nothing Then
                                Throw New Exception("Error in Object: DataPortal." & _
                                                           System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                           ControlChars.CrLf & ControlChars.CrLf & _
                                                           "The parameter '" & item & "' as defined in the SQL-string is missing in the parameter list." & _
                                                           "Attention: The parameter in the parameter list must be named without '@'")
                            End If
                            ' A new parameter is built rather than reusing the caller's, because a
                            ' parameter object can belong to only one command's collection. The
                            ' caller's Direction is not carried over; the new parameter is Input. A
                            ' placeholder used twice is bound once by name, but where it becomes '?'
                            ' (OleDb and Odbc bind by position) it is bound again for every use.
                            If Not cmd.Parameters.Contains(para.ParameterName) OrElse ReplaceParamSymbol(item, item) <> item Then
                                cmd.Parameters.Add(Me.BuildParameter(para.ParameterName, para.Value))
                            End If
                            'cut @ in query, otherwise the providers in OleDB and ODBC do not recognize the parameters
                            cmd.CommandText = ReplaceParamSymbol(cmd.CommandText, item)
                        End If
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' replaces the possible prefix for parameters on provider level with '?'
        ''' </summary>
        ''' <param name="sqlQuery">the sql-command</param>
        ''' <param name="sqlParamSymbol">the parameter-symbol as defined in the ado-client</param>
        Private Function ReplaceParamSymbol(ByVal sqlQuery As String, ByVal sqlParamSymbol As String) As String
            ' Only the whole name is replaced, so '@id' leaves '@id2' as it is.
            Select Case ProviderName()
                ' Called with a bare name as both arguments, this returns '?' for OleDb and Odbc
                ' and the name unchanged otherwise, which AddParameters uses as a provider test;
                ' SqlClient and any other provider keep their '@name' placeholders.
                Case "System.Data.OleDb"
                    'OleDb use '?' as parameter symbol
                    'Query in OLEDb wants '?' for parameter not '@'
                    Return Text.RegularExpressions.Regex.Replace(sqlQuery, Text.RegularExpressions.Regex.Escape(sqlParamSymbol) & "(?!\w)", "?")
                Case "System.Data.Odbc"
                    Return Text.RegularExpressions.Regex.Replace(sqlQuery, Text.RegularExpressions.Regex.Escape(sqlParamSymbol) & "(?!\w)", "?")
                Case Else
                    Return sqlQuery
            End Select
        End Function


        ''' <summary>
        ''' creates the parameters for stored procedure
        ''' </summary>
        Private Sub CreateStoredProcedureParameters(ByRef cmd As DbCommand, ByVal paramCollection As Object)
            ' Only SqlClient reads the procedure's parameter list from the server; other providers
            ' get one Input parameter for each entry of the source.
            If ProviderName() = "System.Data.SqlClient" Then
                ' DeriveParameters needs an open connection on cmd, replaces whatever
                ' cmd.Parameters held with the procedure's own parameters including
                ' '@RETURN_VALUE', and requires cmd to be the SqlCommand that SqlClient's factory
                ' creates.
                SqlCommandBuilder.DeriveParameters(CType(cmd, SqlCommand))
                'Replace the @ from command and add, because the paramter name handles as '@param'
                'otherwise the value is always DbNull !!!
                For Each para As DbParameter In cmd.Parameters
                    para.ParameterName = para.ParameterName.Replace("@", "")
                Next

                If TypeOf paramCollection Is Dictionary(Of String, Object) Then
                    For Each para As DbParameter In cmd.Parameters
                        ' The server fills the return value, so no source value is looked up for
                        ' it.
                        If para.Direction <> ParameterDirection.ReturnValue Then
                            Try
                                para.Value = CType(paramCollection, Dictionary(Of String, Object)).Item(para.ParameterName)
                            Catch ex As Exception
                                If para.Direction = ParameterDirection.Input Then
                                    Throw New Exception("Error in Object: " & Me.GetType().Name & "." & _
                                                          System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                          ControlChars.CrLf & ControlChars.CrLf & _
                                                          "The parameter '" & para.ParameterName & "' is missing in the client's parameter collection.")
                                End If
                            End Try
                        End If
                    Next
                Else
                    If TypeOf paramCollection Is List(Of DbParameter) Then
                        Dim paraName As String = vbNullString
                        For Each para As DbParameter In cmd.Parameters
                            If para.Direction <> ParameterDirection.ReturnValue Then
                                paraName = para.ParameterName
                                Try
                                    ' paraName is a local copy for the lambda; a missing name
                                    ' makes Find return Nothing, and reading .Value then throws
                                    ' into the same Input-only error handling.
                                    para.Value = CType(paramCollection, List(Of DbParameter)).Find(Function(p) p.ParameterName = paraName).Value
                                Catch ex As Exception
                                    If para.Direction = ParameterDirection.Input Then
                                        Throw New Exception("Error in Object: " & Me.GetType().Name & "." & _
                                                              System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                              ControlChars.CrLf & ControlChars.CrLf & _
                                                              "The parameter '" & paraName & "' is missing in the client's parameter collection.")
                                    End If
                                End Try
                            End If
                        Next
                    Else
                        If TypeOf paramCollection Is DataRow Then
                            'datarow contains version next to value 
                            'get version from datarow
                            Dim row As DataRow = CType(paramCollection, DataRow)
                            Dim paraVersion As DataRowVersion
                            ' Deleted rows are read from their Original version, as in
                            ' AddParameters.
                            If row.RowState = DataRowState.Deleted Then
                                paraVersion = DataRowVersion.Original
                            Else
                                paraVersion = DataRowVersion.Current
                            End If
                            For Each para As DbParameter In cmd.Parameters
                                Select Case para.ParameterName
                                    ' RETURN_VALUE is left for the server to fill.
                                    Case "RETURN_VALUE"
                                    ' EntityState is computed from the row-state flags rather than
                                    ' read from a column; an Unchanged or Detached row matches
                                    ' none of the tests and leaves the value as derived.
                                    Case "EntityState"
                                        'Value is not in target-datatable (only entityvalue for this procedure), return a custom value
                                        If DataRowState.Added = (DataRowState.Added And row.RowState) Then
                                            para.Value = CInt(BusinessObjectLayer.BusinessObjects.EntityStateEnum.Added)
                                        ElseIf DataRowState.Modified = (DataRowState.Modified And row.RowState) Then
                                            para.Value = CInt(BusinessObjectLayer.BusinessObjects.EntityStateEnum.Modified)
                                        ElseIf DataRowState.Deleted = (DataRowState.Deleted And row.RowState) Then
                                            para.Value = CInt(BusinessObjectLayer.BusinessObjects.EntityStateEnum.Deleted)
                                        End If
                                    Case Else
                                        Try
                                            'datarow contains version next to value 
                                            para.Value = row.Item(para.ParameterName.Replace("@", ""), paraVersion)
                                        Catch ex As Exception
                                            If para.Direction = ParameterDirection.Input Then
                                                Throw New Exception("Error in Object: " & Me.GetType().Name & "." & _
                                                                      System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                                      ControlChars.CrLf & ControlChars.CrLf & _
                                                                      "The parameter '" & para.ParameterName & "' is missing in the client's parameter collection.")
                                            End If
                                        End Try
                                End Select
                            Next
                        Else
                            'paramCollection is business object
                            Dim paraName As String = vbNullString
                            Dim listOfProps() As System.Reflection.PropertyInfo = paramCollection.GetType.GetProperties
                            For Each para As DbParameter In cmd.Parameters
                                ' Skipped by name rather than by Direction; every other derived
                                ' parameter is looked up as a public property with exactly the
                                ' same name.
                                If para.ParameterName <> "RETURN_VALUE" Then
                                    paraName = para.ParameterName
                                    Try
                                        ' First throws when no property matches, and the Catch
                                        ' reports that only for Input parameters.
                                        para.Value = listOfProps.Where(Function(prop) prop.Name = paraName).First.GetValue(paramCollection, Nothing)
                                    Catch ex As Exception
                                        If para.Direction = ParameterDirection.Input Then
                                            Throw New Exception("Error in Object: " & Me.GetType().Name & "." & _
                                                                  System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                                  ControlChars.CrLf & ControlChars.CrLf & _
                                                                  "The parameter '" & paraName & "' is missing in the client's parameter collection.")
                                        End If
                                    End Try
                                End If
                            Next
                        End If
                    End If
                End If

            Else
                ' Without server metadata, every dictionary entry becomes an Input parameter in
                ' the dictionary's enumeration order, whether or not the procedure declares it.
                If TypeOf paramCollection Is Dictionary(Of String, Object) Then
                    For Each para As KeyValuePair(Of String, Object) In CType(paramCollection, Dictionary(Of String, Object))
                        cmd.Parameters.Add(Me.BuildParameter(para.Key, para.Value))
                    Next
                Else
                    ' Each list entry is rebuilt as an Input parameter with the same name and
                    ' value, and the order of the list is kept.
                    If TypeOf paramCollection Is List(Of DbParameter) Then
                        For Each para As DbParameter In CType(paramCollection, List(Of DbParameter))
                            cmd.Parameters.Add(Me.BuildParameter(para.ParameterName, para.Value))
                        Next
                    Else
                        If TypeOf paramCollection Is DataRow Then
                            'datarow contains version next to value 
                            'get version from datarow
                            Dim row As DataRow = CType(paramCollection, DataRow)
                            Dim paraVersion As DataRowVersion
                            If row.RowState = DataRowState.Deleted Then
                                paraVersion = DataRowVersion.Original
                            Else
                                paraVersion = DataRowVersion.Current
                            End If
                            ' Every column of the row's table becomes a parameter named after the
                            ' column, including columns the procedure does not declare.
                            For Each col As DataColumn In row.Table.Columns
                                cmd.Parameters.Add(Me.BuildParameter(col.ColumnName, row.Item(col.ColumnName, paraVersion)))
                            Next
                        Else
                            ' Every public instance property becomes a parameter, in the order
                            ' GetProperties returns, which is not guaranteed to be declaration
                            ' order.
                            For Each prop As System.Reflection.PropertyInfo In paramCollection.GetType.GetProperties
                                cmd.Parameters.Add(Me.BuildParameter(prop.Name, prop.GetValue(paramCollection, Nothing)))
                            Next
                        End If
                    End If
                End If
            End If

        End Sub

    End Class

End Namespace
