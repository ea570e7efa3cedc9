' Provides a search strip for a bound data source: the user picks a column, types a value, and the
' control looks for a matching row. Assigning BindingSource checks that its DataSource implements
' ISearchAndFilterable, then fills the column list from the item properties. The find button reads
' the chosen column and the typed text, converts the text to the column's type, and asks the data
' source for an equality search. Results are reported only through the ItemFound, ItemNotFound and
' InvalidUserEntry events, while the Criteria properties keep the values of the last attempt.
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Reflection
Imports Framework.Interfaces

Namespace Controls
	<ToolboxBitmap(GetType(RessourceFinder), "SearchStripControl.bmp"), DefaultEvent("ItemFound")> _
	Public Class FindStrip
		Implements System.ComponentModel.ISupportInitialize

#Region "Constructor"

		Public Sub New()
			MyBase.New()
			Me.InitializeComponent()
		End Sub

		Public Sub BeginInit() Implements ISupportInitialize.BeginInit
			'--do nothing
		End Sub

		Public Sub EndInit() Implements ISupportInitialize.EndInit
			' In design mode with an empty strip, the designed items are built again after
			' initialization. Otherwise the items created by the constructor are kept.
			If Me.DesignMode = True And Items.Count = 0 Then
				'--Insert any runtime initialization code for your component.
				InitializeComponent()
			End If
		End Sub

#End Region

#Region " properties "


		''' <summary>
		''' the BindingSource to search within
		''' </summary>
		''' <value>BindingSource</value>
		''' <remarks>of the DataSource is not ISearchAndFilterable</remarks>
		<Category("Data"), Description("The BindingSource to search within.")> _
		Public Property BindingSource() As BindingSource
			Get
				Return _BindingSource
			End Get
			Set(ByVal value As BindingSource)
				' Clearing the binding does not call BindingSourceChanged, so the previous column
				' names stay in the list.
				If value Is Nothing Then
					_BindingSource = Nothing
				Else
					If value.DataSource Is Nothing Then
						_BindingSource = Nothing
						' The field is cleared before throwing, so a rejected value leaves no
						' binding. Inside a setter, GetCurrentMethod names the accessor, for
						' example set_BindingSource.
						Throw New Exception("Error in Object: " & Me.GetType.Name & "." & MethodInfo.GetCurrentMethod.Name & vbCrLf & vbCrLf & "DataSource may not be empty to enable check that ISearchAndFilterable is implemented.")
					End If

					Dim dataSourceType As Type
					' The designer can store a Type as the DataSource, so that type itself is
					' tested instead of the Type object's own runtime type.
					If TypeOf value.DataSource Is Type Then
						dataSourceType = CType(value.DataSource, Type)
					Else
						dataSourceType = value.DataSource.GetType
					End If
					If GetType(ISearchAndFilterable).IsAssignableFrom(dataSourceType) = True Then
						_BindingSource = value
						' The column list is refreshed only once a value has been accepted.
						BindingSourceChanged()
					Else
						_BindingSource = Nothing
						Throw New Exception("Error in Object: " & Me.GetType.Name & "." & MethodInfo.GetCurrentMethod.Name & vbCrLf & vbCrLf & "DataSource does not implement ISearchAndFilterable.")
					End If
				End If
			End Set
		End Property
		Dim _BindingSource As BindingSource

		Public ReadOnly Property SearchAndFilterableDataSource() As ISearchAndFilterable
			Get
				If BindingSource Is Nothing Then Return Nothing
				If BindingSource.DataSource Is Nothing Then Return Nothing
				' This tests the runtime object, so a DataSource holding a Type gives Nothing here
				' even though the setter accepted it.
				If GetType(ISearchAndFilterable).IsAssignableFrom(BindingSource.DataSource.GetType) = True Then
					Return DirectCast(BindingSource.DataSource, ISearchAndFilterable)
				Else
					Return Nothing
				End If
			End Get
		End Property

		''' <summary>
		''' to load the ToolStripComboBoxFindIn with the binding sources property names to can be chosen as the criteria property.
		''' </summary>
		''' <remarks>this gets only property descriptors of packages what can be assigend to this controls databound form control.</remarks>
		Private Sub BindingSourceChanged()
			If Me.BindingSource Is Nothing OrElse Me.BindingSource.DataSource Is Nothing Then Exit Sub
			ToolStripComboBoxFindIn.Items.Clear()
			Dim properties As PropertyDescriptorCollection = _BindingSource.GetItemProperties(Nothing)
			Dim propertyList As List(Of PropertyDescriptor) = New List(Of PropertyDescriptor)
			For Each ObjProperty As PropertyDescriptor In properties
				propertyList.Add(ObjProperty)
			Next

			' Sorting in descending order and then inserting each name at index 0 gives an
			' ascending list. For example, Name, Id, Age is inserted as Age, Id, Name.
			propertyList.Sort(New DescendingNameComparer)

			For Each property_ As PropertyDescriptor In propertyList
				' Only value-type and String columns are offered, because typed text can be
				' converted to these. Non-browsable properties are skipped.
				If property_.PropertyType.IsValueType OrElse property_.PropertyType.Name = "String" Then
					If property_.IsBrowsable Then
						ToolStripComboBoxFindIn.Items.Insert(0, property_.Name)
					End If
				End If
			Next

			If ToolStripComboBoxFindIn.Items.Count > 0 Then
				' Selecting the first entry gives Find a column even if the user never opens the
				' list.
				ToolStripComboBoxFindIn.SelectedIndex = 0
			End If
		End Sub

		Private Class DescendingNameComparer
			Implements IComparer(Of PropertyDescriptor)
			Public Function Compare(ByVal x As System.ComponentModel.PropertyDescriptor, ByVal y As System.ComponentModel.PropertyDescriptor) As Integer Implements System.Collections.Generic.IComparer(Of System.ComponentModel.PropertyDescriptor).Compare
				' Swapping the arguments reverses the culture-sensitive string order, which makes
				' the sort descending.
				Return String.Compare(y.Name, x.Name)
			End Function
		End Class

		Public ReadOnly Property CriteriaProperty() As String
			Get
				Return _CriteriaProperty
			End Get
		End Property
		Private _CriteriaProperty As String

		Public ReadOnly Property CriteriaType() As System.Type
			Get
				Return _CriteriaType
			End Get
		End Property
		Private _CriteriaType As System.Type

		Public ReadOnly Property CriteriaValue() As Object
			Get
				Return _CriteriaValue
			End Get
		End Property
		Private _CriteriaValue As Object

#End Region

		<Category("Searching"), Description("Occurs when find method fails because the user entry can not be converted into the expected datatype.")> _
		Public Event InvalidUserEntry(ByVal invalidEntryMessage As String)

		Protected Overridable Sub OnInvalidUserEntry(ByVal invalidEntryMessage As String)
			RaiseEvent InvalidUserEntry(invalidEntryMessage)
		End Sub

		<Category("Searching"), Description("Occurs when data is found after a search.")> _
		Public Event ItemFound(ByVal sender As Object, ByVal e As ItemFoundEventArgs)

		Protected Overridable Sub OnItemFound(ByVal e As ItemFoundEventArgs)
			RaiseEvent ItemFound(Me, e)
		End Sub

		<Category("Searching"), Description("Occurs when data is not found after a search.")> _
		Public Event ItemNotFound(ByVal notFoundMessage As String)

		Protected Overridable Sub OnItemNotFound()
			' The message uses the current contents of the text box and combo box, not the stored
			' criteria.
			RaiseEvent ItemNotFound("The search for '" & ToolStripTextBoxFindText.Text & "' in column '" & ToolStripComboBoxFindIn.Text & "' did not return any result.")
		End Sub

		Private Sub toolStripButtonFind_Click(ByVal sender As Object, ByVal e As EventArgs)
			Find()
		End Sub

		Private Sub Find()
			' A DataSource that is a Type, as the designer stores it, holds nothing to search.
			If SearchAndFilterableDataSource Is Nothing Then Exit Sub
			Dim pdc As PropertyDescriptorCollection = ListBindingHelper.GetListItemProperties(_BindingSource.DataSource)
			Dim pd As PropertyDescriptor = pdc(ToolStripComboBoxFindIn.Text)
			' With no column offered to search in, there is no property to look up.
			If pd Is Nothing Then Exit Sub
			' The criteria are stored before conversion, so a rejected entry still replaces the
			' previous values.
			_CriteriaType = pd.PropertyType
			_CriteriaValue = ToolStripTextBoxFindText.Text
			_CriteriaProperty = ToolStripComboBoxFindIn.Text
			If ConvertCriteriaValue() = True Then
				' Only an Equals search is made. A negative index counts as no match.
				Dim index As Integer = SearchAndFilterableDataSource.Search(CriteriaProperty, CompareOperation.Equals, CriteriaValue)
				If index >= 0 Then
					OnItemFound(New ItemFoundEventArgs(index))
				Else
					OnItemNotFound()
				End If
			End If
		End Sub

		Private Function ConvertCriteriaValue() As Boolean
			' For empty input, a Nullable(Of T) column keeps the empty string as its value. A
			' non-generic column gets DBNull when the source supports it and is rejected
			' otherwise. Other generic types go on to the converter.
			If CriteriaValue Is Nothing OrElse CriteriaValue.ToString = String.Empty Then
				If CriteriaType.IsGenericType = True Then
					If CriteriaType.GetGenericTypeDefinition.Equals(GetType(Nullable(Of ))) Then
						Return True
					End If
				Else
					If Me.SearchAndFilterableDataSource.SupportsDBNull = True Then
						_CriteriaValue = DBNull.Value
						Return True
					Else
						OnInvalidUserEntry("The data you entered is not valid. " & _CriteriaValue.ToString & " is not a valid " & CriteriaType.ToString)
						Return False
					End If
				End If
			End If

			' The converter must be able to read from a String, otherwise the entry is reported as
			' invalid.
			Dim tc As TypeConverter = TypeDescriptor.GetConverter(CriteriaType)
			If tc Is Nothing OrElse tc.CanConvertFrom(GetType(String)) = False Then
				OnInvalidUserEntry("The data you entered is not valid. " & _CriteriaValue.ToString & " is not a valid " & CriteriaType.ToString)
				Return False
			Else
				Try
					' Parsing uses the current thread culture. For example, a Double column reads
					' "3,5" as 3.5 under a culture that uses a comma as the decimal separator.
					_CriteriaValue = tc.ConvertFromString(Nothing, System.Threading.Thread.CurrentThread.CurrentCulture, CriteriaValue.ToString)
				Catch ex As Exception
					' The assignment failed, so _CriteriaValue still holds the raw typed text
					' shown in the message.
					OnInvalidUserEntry("The data you entered is not valid. " & _CriteriaValue.ToString & " is not a valid " & CriteriaType.ToString)
					Return False
				End Try
				Return True
			End If
		End Function

	End Class
End Namespace
