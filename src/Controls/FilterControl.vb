' Provides a popup filter menu for one property of a bound data source. Show stores the target
' property and type and hides the compare operations that do not fit that type. A menu click
' converts the typed text to that type and passes property, operation and value to the data
' source's FilterOn, while the remove item calls FilterOff. The BindingSource setter accepts only
' data sources implementing ISearchAndFilterable and subscribes to their filter events, which the
' control raises again as its own. Show must run before any filter click, because conversion
' depends on the type it stores, and bad input is reported through InvalidUserEntry rather than
' thrown.
Imports System.ComponentModel
Imports System.Windows.Forms

Imports Framework.Interfaces

Namespace Controls
    <ToolboxBitmap(GetType(RessourceFinder), "FilterControl.bmp")> _
  Partial Public Class FilterControl
        Implements ISupportInitialize

        Public Sub New()
            MyBase.New()
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            'This InitializeComponent is missing from the overridden ContextMenuStrip but needed for the designer view. 

        End Sub

        ''' <summary>
        ''' Nothing needs to happen before initialization; all work is done in EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ' When the designer leaves the menu with no items, they are built again so the design
            ' view shows them; at run time, or when items already exist, nothing happens.
            If Me.DesignMode And Me.Items.Count = 0 Then InitializeComponent()
        End Sub

        ''' <summary>
        ''' Declared WithEvents so the Handles clause on RegisterFilterEvents follows whichever
        ''' binding source is currently assigned.
        ''' </summary>
        Private WithEvents _BindingSource As BindingSource
#Region "BindingSource"
        <Category("Data"), _
            Description("The BindingSource to search within.")> _
        Property BindingSource() As BindingSource
            Get
                Return Me._BindingSource
            End Get
            Set(ByVal value As BindingSource)
                ' Assigning Nothing only drops the reference and skips every check below.
                If value Is Nothing Then
                    _BindingSource = Nothing
                Else
                    ' A missing DataSource fails at once, because the interface check below needs
                    ' a type to test.
                    If value.DataSource Is Nothing Then
                        Throw New Exception("Error in Object: " & Me.GetType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name & ControlChars.NewLine & ControlChars.NewLine & "DataSource may not be empty to enable check that ISearchAndFilterable is implemented.")
                    End If

                    ' The designer stores a Type in DataSource while run time stores an instance,
                    ' so both are reduced to a Type: GetType(X) gives X, and an instance of X also
                    ' gives X.
                    Dim dataSourceType As Type
                    If TypeOf (value.DataSource) Is Type Then
                        dataSourceType = CType(value.DataSource, Type)
                    Else
                        dataSourceType = value.DataSource.GetType
                    End If
                    ' Passes for the interface itself and for any type implementing it; otherwise
                    ' the exception below leaves the previous binding source in place.
                    If GetType(Interfaces.ISearchAndFilterable).IsAssignableFrom(dataSourceType) Then
                        Me._BindingSource = value
                        'The designer assignes a Type and not a instance object to the DataSource property. 
                        'In that case events can not be assined (designer crashes)
                        If Not TypeOf (Me._BindingSource.DataSource) Is Type Then Me.RegisterFilterEvents(Nothing, Nothing)
                    Else
                        Throw New Exception("Error in Object: " & Me.GetType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name & ControlChars.NewLine & ControlChars.NewLine & "DataSource does not implement ISearchAndFilterable.")
                    End If

                End If

            End Set
        End Property
        ''' <summary>
        ''' Removing both handlers before adding them keeps exactly one subscription each. This runs
        ''' from the setter and again on every DataSourceChanged, and removing a handler that was
        ''' never added does nothing. A DataSource cleared to Nothing gets no handlers.
        ''' </summary>
        Private Sub RegisterFilterEvents(ByVal sender As Object, ByVal e As System.EventArgs) Handles _BindingSource.DataSourceChanged
            ' Skipped for an empty DataSource and for a design-time Type. DirectCast throws
            ' InvalidCastException if the instance does not implement the interface.
            If Me._BindingSource.DataSource IsNot Nothing AndAlso Not TypeOf Me._BindingSource.DataSource Is Type Then
                Dim dataSource As Interfaces.ISearchAndFilterable = DirectCast(Me._BindingSource.DataSource, Interfaces.ISearchAndFilterable)
                RemoveHandler dataSource.FilterTurnedOn, AddressOf Me.OnFilterTurnedOn
                RemoveHandler dataSource.FilterTurnedOff, AddressOf Me.OnFilterTurnedOff
                AddHandler dataSource.FilterTurnedOn, AddressOf Me.OnFilterTurnedOn
                AddHandler dataSource.FilterTurnedOff, AddressOf Me.OnFilterTurnedOff
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing without a binding source, with an empty DataSource, or when DataSource
        ''' is a Type, because the type of a Type object does not implement the interface. FilterOn,
        ''' FilterOff and ConvertCriteriaValue use the result directly, so they need a bound
        ''' run-time instance.
        ''' </summary>
        Public ReadOnly Property SearchAndFilterableDataSource() As Interfaces.ISearchAndFilterable
            Get
                If Me.BindingSource Is Nothing Then
                    Return Nothing
                ElseIf Me.BindingSource.DataSource Is Nothing Then
                    Return Nothing
                ElseIf GetType(Interfaces.ISearchAndFilterable).IsAssignableFrom(Me.BindingSource.DataSource.GetType) Then
                    Return DirectCast(Me.BindingSource.DataSource, Interfaces.ISearchAndFilterable)
                Else
                    Return Nothing
                End If
            End Get
        End Property
#End Region 'BindingSource

        'Current property for shows column
        Private _CriteriaProperty As String
        ReadOnly Property CriteriaProperty() As String
            Get
                Return Me._CriteriaProperty
            End Get
        End Property

        'Current properties for shows column
        Private _CriteriaType As Type
        ''' <summary>
        ''' Set by Show before the Nullable wrapper is removed, so it can still be Nullable(Of T);
        ''' ConvertCriteriaValue relies on that to accept empty input.
        ''' </summary>
        ReadOnly Property CriteriaType() As Type
            Get
                Return Me._CriteriaType
            End Get
        End Property

        'Current property the user entered
        Private _CriteriaValue As Object
        ''' <summary>
        ''' Holds the raw text while FilterOn runs and is then replaced by the converted value or
        ''' DBNull.Value.
        ''' </summary>
        ReadOnly Property CriteriaValue() As Object
            Get
                Return Me._CriteriaValue
            End Get
        End Property

        Private _ExpressionRoot As String
        ReadOnly Property ExpressionRoot() As String
            Get
                Return _ExpressionRoot
            End Get
        End Property

#Region "InvalidUserEntry"
        <Category("Filtering"), _
            Description("Occurs when find method fails because the user entry can not be converted into the expected datatype.")> _
        Event InvalidUserEntry(ByVal invalidEntryMessage As String)

        ''' <summary>
        ''' Overridable so a derived control can handle a failed conversion without subscribing to
        ''' the event.
        ''' </summary>
        Protected Overridable Sub OnInvalidUserEntry(ByVal invalidEntryMessage As String)
            RaiseEvent InvalidUserEntry(invalidEntryMessage)
        End Sub
#End Region 'InvalidUserEntry

#Region "FilterTurnedOn"
        <Category("Filtering"), _
            Description("Occurs after the filter was turned on.")> _
        Event FilterTurnedOn(ByVal sender As Interfaces.ISearchAndFilterable, ByVal e As FilterEventArgs)

        ''' <summary>
        ''' Also attached directly to the data source's FilterTurnedOn in RegisterFilterEvents, so
        ''' the data source's own sender and arguments are passed through unchanged.
        ''' </summary>
        Protected Overridable Sub OnFilterTurnedOn(ByVal sender As Interfaces.ISearchAndFilterable, ByVal e As FilterEventArgs)
            RaiseEvent FilterTurnedOn(sender, e)
        End Sub
#End Region 'FilterTurnedOn

#Region "FilterTurnedOff"
        <Category("Filtering"), _
            Description("Occurs after the filter was turned off.")> _
        Event FilterTurnedOff(ByVal sender As Interfaces.ISearchAndFilterable)

        ''' <summary>
        ''' Attached the same way to the data source's FilterTurnedOff.
        ''' </summary>
        Protected Overridable Sub OnFilterTurnedOff(ByVal sender As Interfaces.ISearchAndFilterable)
            RaiseEvent FilterTurnedOff(sender)
        End Sub
#End Region 'FilterTurnedOff


#Region "Public Interface"
        Overloads Sub Show(ByVal CriteriaProperty As String, ByVal criteriaType As Type, ByVal criteriaValue As Object, ByVal parentControl As System.Windows.Forms.Control, ByVal popUpLocation As System.Drawing.Point)

            ' Only value types and String are handled; for any other type nothing is stored and
            ' the menu does not open.
            If criteriaType.IsValueType OrElse criteriaType.Name = "String" Then
                Me._CriteriaProperty = CriteriaProperty
                Me._CriteriaType = criteriaType
                Me.ToolStripMenuItemDescription.Text = "Working on... " & CriteriaProperty
                ' With no criteria value the text box keeps the text from the previous Show.
                If Not criteriaType Is Nothing AndAlso Not criteriaValue Is Nothing Then Me.ToolStripTextBoxSearchCriteria.Text = criteriaValue.ToString
                ' Every optional item is made visible first and then hidden per type, so choices
                ' hidden by an earlier Show do not stay hidden.
                Me.ToolStripMenuItemFilterGreater.Visible = True
                Me.ToolStripMenuItemFilterGreaterOrEqual.Visible = True
                Me.ToolStripMenuItemFilterLess.Visible = True
                Me.ToolStripMenuItemFilterLessOrEqual.Visible = True
                Me.ToolStripMenuItemFilterContains.Visible = True
                Me.ToolStripMenuItemFilterDoesNotContain.Visible = True

                ' Changes only the local variable, so Nullable(Of Int32) matches "Int32" below
                ' while the stored CriteriaType keeps the wrapper.
                If criteriaType.IsGenericType _
                AndAlso criteriaType.GetGenericTypeDefinition().Equals(GetType(Nullable(Of ))) _
                Then criteriaType = Nullable.GetUnderlyingType(criteriaType)

                ' Matching is by simple type name. Equals, DoesNotEqual and the remove item are
                ' never hidden, so every accepted type can at least be filtered for equality.
                Select Case criteriaType.Name
                    Case "String"
                        Me.ToolStripMenuItemFilterGreater.Visible = False
                        Me.ToolStripMenuItemFilterGreaterOrEqual.Visible = False
                        Me.ToolStripMenuItemFilterLess.Visible = False
                        Me.ToolStripMenuItemFilterLessOrEqual.Visible = False
                    Case "Boolean"
                        Me.ToolStripMenuItemFilterContains.Visible = False
                        Me.ToolStripMenuItemFilterDoesNotContain.Visible = False
                        Me.ToolStripMenuItemFilterGreater.Visible = False
                        Me.ToolStripMenuItemFilterGreaterOrEqual.Visible = False
                        Me.ToolStripMenuItemFilterLess.Visible = False
                        Me.ToolStripMenuItemFilterLessOrEqual.Visible = False
                    ' Numbers keep the ordering comparisons but lose Contains and DoesNotContain.
                    Case "Int16", "Int32", "Int64", "Decimal", "Double", "Single"
                        Me.ToolStripMenuItemFilterContains.Visible = False
                        Me.ToolStripMenuItemFilterDoesNotContain.Visible = False
                    Case "DateTime"
                        Me.ToolStripMenuItemFilterContains.Visible = False
                        Me.ToolStripMenuItemFilterDoesNotContain.Visible = False
                    ' Any other value type, such as Byte or an enum, keeps only Equals and
                    ' DoesNotEqual.
                    Case Else
                        Me.ToolStripMenuItemFilterContains.Visible = False
                        Me.ToolStripMenuItemFilterDoesNotContain.Visible = False
                        Me.ToolStripMenuItemFilterGreater.Visible = False
                        Me.ToolStripMenuItemFilterGreaterOrEqual.Visible = False
                        Me.ToolStripMenuItemFilterLess.Visible = False
                        Me.ToolStripMenuItemFilterLessOrEqual.Visible = False

                End Select
                MyBase.Show(parentControl, popUpLocation)
            End If

        End Sub

#End Region 'Public Interface

#Region "FilterOn"
        ''' <summary>
        ''' Each click handler maps its menu item to one CompareOperation and shares FilterOn.
        ''' </summary>
        Private Sub FilterEquals(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterEquals.Click
            Me.FilterOn(CompareOperation.Equals)
        End Sub

        Private Sub FilterDoesNotEqual(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterDoesNotEqual.Click
            Me.FilterOn(CompareOperation.DoesNotEqual)
        End Sub

        Private Sub FilterContains(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterContains.Click
            Me.FilterOn(CompareOperation.Contains)
        End Sub

        Private Sub FilterDoesNotContain(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterDoesNotContain.Click
            Me.FilterOn(CompareOperation.DoesNotContain)
        End Sub

        Private Sub FilterGreater(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterGreater.Click
            Me.FilterOn(CompareOperation.GreaterThan)
        End Sub

        Private Sub FilterGreaterOrEqual(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterGreaterOrEqual.Click
            Me.FilterOn(CompareOperation.GreaterOrEqual)
        End Sub

        Private Sub FilterLess(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterLess.Click
            Me.FilterOn(CompareOperation.LessThan)
        End Sub

        Private Sub FilterLessOrEqual(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemFilterLessOrEqual.Click
            Me.FilterOn(CompareOperation.LessOrEqual)
        End Sub

        Private Sub FilterOn(ByVal compareOperation As CompareOperation)
            ' The raw text is stored first because ConvertCriteriaValue reads it from this field
            ' and replaces it in place.
            Me._CriteriaValue = Me.ToolStripTextBoxSearchCriteria.Text
            ' The filter is applied only when conversion succeeds; on failure InvalidUserEntry has
            ' already been raised and the data source is left untouched.
            If Me.ConvertCriteriaValue Then _
                Me.SearchAndFilterableDataSource.FilterOn(CriteriaProperty, compareOperation, Me.CriteriaValue)
        End Sub

        ''' <summary>
        ''' Public so callers can clear the filter in code as well as through the remove item.
        ''' </summary>
        Public Sub FilterOff() Handles ToolStripMenuItemRemoveFilter.Click
            Me.SearchAndFilterableDataSource.FilterOff()
        End Sub

        Private Function ConvertCriteriaValue() As Boolean

            ' Empty input is handled before conversion, because most converters reject an empty
            ' string.
            If Me.CriteriaValue Is Nothing OrElse Me.CriteriaValue.ToString = String.Empty Then

                If Me.CriteriaType.IsGenericType Then
                    ' For Nullable(Of T) the empty text itself is accepted and passed to FilterOn
                    ' as the value. A generic type that is not Nullable falls through to the
                    ' converter.
                    If Me.CriteriaType.GetGenericTypeDefinition().Equals(GetType(Nullable(Of ))) Then Return True
                Else
                    ' A non-generic type accepts empty input only when the data source supports
                    ' DBNull; the value then becomes DBNull.Value.
                    If Me.SearchAndFilterableDataSource.SupportsDBNull Then
                        Me._CriteriaValue = DBNull.Value
                        Return True
                    End If

                    ' The message then shows an empty value, for example " is not a valid
                    ' System.Int32".
                    Me.OnInvalidUserEntry("The data you entered is not valid. " & Me._CriteriaValue.ToString & " is not a valid " & Me.CriteriaType.ToString)
                    Return False
                End If
            End If

            Dim converter As TypeConverter = TypeDescriptor.GetConverter(Me.CriteriaType)
            ' A type without a string converter rejects every entry.
            If converter Is Nothing OrElse Not converter.CanConvertFrom(GetType(String)) Then
                Me.OnInvalidUserEntry("The data you entered is not valid. " & Me._CriteriaValue.ToString & " is not a valid " & Me.CriteriaType.ToString)
                Return False
            Else
                Try
                    ' Parsing uses the current thread culture, so the same text can convert
                    ' differently or fail depending on that culture's number and date formats.
                    Me._CriteriaValue = converter.ConvertFromString(Nothing, System.Threading.Thread.CurrentThread.CurrentCulture, Me.CriteriaValue.ToString)
                Catch ex As Exception
                    ' Any conversion exception becomes an InvalidUserEntry and False. The field
                    ' still holds the raw text, so entering "abc" for Int32 produces "abc is not a
                    ' valid System.Int32".
                    Me.OnInvalidUserEntry("The data you entered is not valid. " & Me._CriteriaValue.ToString & " is not a valid " & Me.CriteriaType.ToString)
                    Return False
                End Try
                'Success
                Return True
            End If
        End Function

#End Region 'FilterOn


    End Class 'FilterControl
End Namespace 'Framework.Controls
