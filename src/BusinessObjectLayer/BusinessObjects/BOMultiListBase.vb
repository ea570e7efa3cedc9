' Provides a base collection for business objects that keeps an overall validity flag and entity
' state in step with its items, and holds removed items in a delete list until they are saved.
' Each item's StateChanged event is wired to ChangeState, which recomputes the collection's
' IsValid and EntityState and raises the collection's own StateChanged; RemoveItem applies the
' same rules when an item leaves. Sorting, filtering and the sort inside FindCore all rewrite the
' inner Items list directly and then raise one Reset notification. Filtering keeps a snapshot of
' the unfiltered items, which the ListChanged handler and RemoveItem keep current while a filter
' is on. Search and FindCore remember the last search, so repeating the same search steps through
' the matches in turn.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO
Imports System.Reflection
Imports System.Linq
Imports Framework.Helper
Imports Framework.Interfaces

Namespace BusinessObjectLayer.BusinessObjects

    ''' <summary>
    ''' Bindable list of BOBase-derived items. It adds state tracking, single-property and
    ''' multi-property sorting, searching by property or by dynamic query string, query-based
    ''' filtering and XML serialization. It is MustInherit, so every instance is of a derived
    ''' collection type.
    ''' </summary>
    Public MustInherit Class BOMultiListBase(Of T As BOBase)
        Inherits BindingList(Of T)
        Implements ISearchAndFilterable, IBindingListView, INotifyPropertyChanged




#Region " Declarations "

        ''' <summary>
        ''' Raised by ChangeState and RemoveItem on every recomputation, carrying the
        ''' collection-wide state and validity even when neither has changed.
        ''' </summary>
        Public Event StateChanged(ByVal state As EntityStateEnum, ByVal isValid As Boolean)

        ''' <summary>
        ''' Collection-wide validity. It is false when any tracked item reports itself invalid.
        ''' </summary>
        Private _IsValid As Boolean

        Private _entityState As EntityStateEnum

        ''' <summary>
        ''' Created on the first removal of a deletable item. It holds removed items that were not
        ''' in Added state; those items have already been set to Deleted.
        ''' </summary>
        Private _DeleteList As List(Of T)

        ''' <summary>
        ''' Sort settings from the last single-property sort. ApplySort with several descriptions
        ''' does not update them.
        ''' </summary>
        Private _SortPropertyDescriptor As PropertyDescriptor

        Private _SortDirection As ListSortDirection = ListSortDirection.Ascending

        Private _IsSortedCore As Boolean = False

        ''' <summary>
        ''' Shared by both FindCore overloads. It records the last criteria, or the last property
        ''' and key, and the position among the matches last returned, so a repeated search moves on
        ''' to the next match.
        ''' </summary>
        Private _LastSearch As New LastSearch()

        ''' <summary>
        ''' Snapshot of every item while a filter is on. The ListChanged handler appends newly added
        ''' items and RemoveItem drops removed ones, so turning the filter off restores the full
        ''' set.
        ''' </summary>
        Private _OriginalList As List(Of T) = New List(Of T)

        Private _IsFiltered As Boolean = False

        Event FilterTurnedOn(ByVal sender As ISearchAndFilterable, ByVal filterEventArgs As FilterEventArgs) Implements ISearchAndFilterable.FilterTurnedOn

        Event FilterTurnedOff(ByVal sender As ISearchAndFilterable) Implements ISearchAndFilterable.FilterTurnedOff

        ''' <summary>
        ''' Set only by ApplySort; stays Nothing until a multi-property sort has run.
        ''' </summary>
        Private _SortDescriptions As ListSortDescriptionCollection

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Public Methods "

        Public ReadOnly Property ItemList() As List(Of T)
            Get
                ' Builds a new list on each call. Adding to or removing from the returned list
                ' leaves the collection unchanged, but the item objects themselves are shared.
                Dim colAll As New List(Of T)
                For Each colMember As T In Me.Items
                    colAll.Add(colMember)
                Next
                Return colAll
            End Get
        End Property

#Region " State Methods "

        ''' <summary>
        ''' Methods that adds a new <see cref="T"/> to the collection and makes event handlers on its StateChanged-event.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            ' Passing True lets Activator use a non-public parameterless constructor of T.
            Dim bo As T = DirectCast(Activator.CreateInstance(GetType(T), True), T)
            ' The aggregate is recomputed with the new object's state before it joins Items, so an
            ' invalid new object makes the collection invalid at once.
            ChangeState(bo.EntityState, bo.IsValid)
            ' From now on, each state change of this item runs ChangeState and updates the
            ' collection-wide values.
            AddHandler bo.StateChanged, AddressOf ChangeState
            ' Add raises ListChanged with ItemAdded, which the ListChanged handler uses to append
            ' the item to the filter snapshot while a filter is on.
            Add(bo)
            Return bo
        End Function

        ''' <summary>
        ''' Method thats handles the event of when the State-property changes in one of the <see cref="T"/>-objects in the collection and determines what happens to the collection as a whole accordingly.
        ''' </summary>
        ''' <param name="stateBOSingle"> The new state </param>
        ''' <param name="isValidBOSingle"> Is true if the new state of the object is valid </param>
        Protected Sub ChangeState(ByVal stateBOSingle As EntityStateEnum, ByVal isValidBOSingle As Boolean)
            ' Validity is assumed first and then disproved. An invalid reporting item decides the
            ' result at once. Otherwise every item is checked, so for example the last invalid
            ' item becoming valid makes IsValid true again.
            IsValid = True
            If Not isValidBOSingle Then
                IsValid = False
            Else
                For Each bo As T In Me.Items
                    If Not bo.IsValid Then
                        IsValid = False
                        Exit For
                    End If
                Next
            End If

            ' The collection has only two states here: Unchanged, or Modified as soon as the
            ' reporting item, any item in Items, or any item in DeleteList is not Unchanged.
            EntityState = EntityStateEnum.Unchanged
            If Not stateBOSingle = EntityStateEnum.Unchanged Then
                EntityState = EntityStateEnum.Modified
            Else
                For Each bo As T In Me.Items
                    If Not bo.EntityState = EntityStateEnum.Unchanged Then
                        EntityState = EntityStateEnum.Modified
                        Exit For
                    End If
                Next
                ' Items in DeleteList were set to Deleted on removal, so pending deletions keep
                ' the collection Modified even when every remaining item is Unchanged.
                If Not EntityState = EntityStateEnum.Modified Then
                    If Not DeleteList Is Nothing Then
                        For Each bo As T In DeleteList
                            If Not bo.EntityState = EntityStateEnum.Unchanged Then
                                EntityState = EntityStateEnum.Modified
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            ' Unlike the property setters, which notify only on a real change, this event fires on
            ' every call.
            RaiseEvent StateChanged(EntityState, IsValid)
        End Sub

        ''' <summary>
        ''' Determens if the <see cref="T"/>-objects in the collection are valid or not.
        ''' </summary>
        Public Property IsValid() As Boolean
            Get
                Return _IsValid
            End Get
            Protected Set(ByVal Value As Boolean)
                ' PropertyChanged is raised only when the value actually changes, so repeated
                ' recomputations with the same result stay silent.
                If _IsValid = Value Then Exit Property
                _IsValid = Value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsValid"))
            End Set
        End Property

        ''' <summary>
        ''' indicates the state of the business object.
        ''' </summary>
        Public Property EntityState() As EntityStateEnum
            Get
                Return _entityState
            End Get
            Set(ByVal value As EntityStateEnum)
                ' Public setter: callers may set the collection state directly, and the next
                ' ChangeState or RemoveItem recomputes it from the items.
                If _entityState = value Then Exit Property
                _entityState = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EntityState"))
            End Set
        End Property

#End Region

#Region " Serialize / Deserialize Methods "

        ''' <summary>
        ''' Serializes the collection to xml-file.
        ''' </summary>
        ''' <param name="fullSerializationPath">The full path is the physical route including the name and extension of
        ''' the xml file, ie. "c:\userData.xml".</param>
        Public Sub SerializeToXml(ByVal fullSerializationPath As String)
            ' The serializer is built for the runtime type, so the derived collection class is
            ' serialized. FileMode.Create overwrites an existing file.
            Dim xd As New XmlSerializer(Me.GetType)
            Using filest As New FileStream(fullSerializationPath, FileMode.Create)
                xd.Serialize(filest, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Deserializes xml into a new collection and returns it.
        ''' </summary>
        ''' <param name="fullDeserializationPath">The full path is the physical route including the name and extension of
        ''' the xml file, ie. "c:\userData.xml".</param>
        ''' <param name="targetType">The type of the collection to be deserialized, ie. DirectCast(myCol, Type).</param>
        ''' <returns>The new collection</returns>
        Public Shared Function DeserializeFromXml(ByVal fullDeserializationPath As String, ByVal targetType As Type) As BOMultiListBase(Of T)
            ' targetType must be the concrete derived collection type. If the deserialized object
            ' is not a BOMultiListBase(Of T), the DirectCast below throws.
            Dim xd As New XmlSerializer(targetType)
            Dim newCol As BOMultiListBase(Of T)
            Using filest As New FileStream(fullDeserializationPath, FileMode.Open)
                newCol = DirectCast(xd.Deserialize(filest), BOMultiListBase(Of T))
            End Using

            ' Deserialized items are reset to Unchanged and wired to the new collection's
            ' ChangeState, the same wiring AddNewCore gives new items.
            For Each bo As T In newCol
                bo.EntityState = EntityStateEnum.Unchanged
                AddHandler bo.StateChanged, AddressOf newCol.ChangeState
            Next
            ' Recomputes the aggregate from the loaded items. DeleteList is still Nothing here, so
            ' only Items decide the state, and that is Unchanged after the reset above.
            newCol.ChangeState(EntityStateEnum.Unchanged, True)
            Return newCol
        End Function

#End Region

#End Region

#Region " Protected Methods "

#Region " State methods "

        ''' <summary>
        ''' Only items whose IsDeleteable is true are removed. For any other item the call returns
        ''' without changing the list or raising events.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Dim bo As T = Me.Item(index)
            If bo.IsDeleteable Then
                If DeleteList Is Nothing Then _DeleteList = New List(Of T)
                If _IsFiltered Then
                    ' While filtered, the first snapshot entry equal to the item is removed as
                    ' well, so turning the filter off does not bring the item back.
                    Dim matchingItems = _OriginalList.Where(Function(i) i.Equals(bo))
                    _OriginalList.Remove(matchingItems.ElementAtOrDefault(0))
                End If
                ' An item still in Added state never existed in storage, so it is simply dropped.
                ' Any other item is marked Deleted and kept in DeleteList for later saving. This
                ' happens before MyBase.RemoveItem, while the item is still in the list.
                If Not bo.EntityState = EntityStateEnum.Added Then
                    bo.EntityState = EntityStateEnum.Deleted
                    _DeleteList.Add(bo)
                End If
                ' The base removal raises ListChanged with ItemDeleted after the item has been
                ' recorded for deletion.
                MyBase.RemoveItem(index)
                ' Any pending deletion keeps the collection Modified. With none, for example when
                ' only Added items were removed, the remaining items decide the state.
                If DeleteList.Count > 0 Then
                    EntityState = EntityStateEnum.Modified
                Else
                    EntityState = EntityStateEnum.Unchanged
                    For Each bosingle As T In Me.Items
                        If Not bosingle.EntityState = EntityStateEnum.Unchanged Then
                            EntityState = EntityStateEnum.Modified
                            Exit For
                        End If
                    Next
                End If
                ' Removing an item cannot make a valid collection invalid, so validity is
                ' rechecked only when it is currently false.
                If Not IsValid Then
                    IsValid = True
                    For Each bosingle As T In Me.Items
                        If Not bosingle.IsValid Then
                            IsValid = False
                            Exit For
                        End If
                    Next
                End If
                RaiseEvent StateChanged(EntityState, IsValid)
            End If
        End Sub

        ''' <summary>
        ''' Nothing until the first deletable item is removed; ChangeState checks for that before
        ''' scanning it.
        ''' </summary>
        Protected ReadOnly Property DeleteList() As List(Of T)
            Get
                Return _DeleteList
            End Get
        End Property

#End Region

#Region " Sorting related "

        ''' <summary>
        ''' Sorting is supported.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportsSortingCore() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Removing the sort does nothing: the items keep their sorted order and IsSortedCore stays
        ''' true.
        ''' </summary>
        Protected Overrides Sub RemoveSortCore()
        End Sub

        ''' <summary>
        ''' Get the sort property descriptor.
        ''' </summary>
        Protected Overrides ReadOnly Property SortPropertyCore() As PropertyDescriptor
            Get
                Return _SortPropertyDescriptor
            End Get
        End Property

        ''' <summary>
        ''' Get the sort operation.
        ''' </summary>
        Protected Overrides ReadOnly Property SortDirectionCore() As ListSortDirection
            Get
                Return _SortDirection
            End Get
        End Property

        ''' <summary>
        ''' Get the current sort status.
        ''' </summary>
        Protected Overrides ReadOnly Property IsSortedCore() As Boolean
            Get
                Return _IsSortedCore
            End Get
        End Property

        ''' <summary>
        ''' Passes the set 
        ''' </summary>
        Public Sub Sort(ByVal propertyName As String, ByVal direction As ListSortDirection)
            If Me.Items.Count = 0 Then Exit Sub
            ' Descriptors come from the first item's runtime type, so properties declared on
            ' classes derived from T can be sorted by. An empty list returns before this, without
            ' sorting or raising errors.
            Dim pdc As PropertyDescriptorCollection = ComponentModel.TypeDescriptor.GetProperties(Me.Items(0))
            Dim pd As PropertyDescriptor = pdc(propertyName)
            If pd Is Nothing Then
                Throw New Exception("Error in Object: " & Me.GetType().Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & vbNewLine & vbNewLine & "Can not sort by property " & propertyName & " because the object " & GetType(T).Name & " does not have such property.")
            End If
            ApplySortCore(pd, direction)
        End Sub

        Protected Overrides Sub ApplySortCore(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection)
            If Not Me.Items Is Nothing Then
                ' The items are copied and sorted with List.Sort, which is not stable, so items
                ' that compare equal may swap places. Rewriting Items directly bypasses InsertItem
                ' and RemoveItem, so no deletion tracking or per-item events happen, and the
                ' single Reset below tells bound controls to reload.
                Dim myList As List(Of T) = Me.Items.ToList()
                myList.Sort(New GenericComparer(prop, direction))
                Me.Items.Clear()
                For Each bo As T In myList
                    Me.Items.Add(bo)
                Next
                _IsSortedCore = True
                _SortPropertyDescriptor = prop
                _SortDirection = direction
                OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
            Else
                _IsSortedCore = False
            End If
        End Sub

#End Region

#Region " Search related "

        ''' <summary>
        ''' Used to see if Findcore is supported or not.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportsSearchingCore() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Uses a LINQ Dynamic Query string and criteria and returns the objects found.
        ''' </summary>
        ''' <returns>The object found (index not position!)</returns>
        ''' <remarks>With this method, more than two search criterias
        ''' can be used. ie "Name=" & Chr(34) & "A" & Chr(34) & _
        ''' "And City ="  & Chr(34) & "S" & Chr(34) & "And age = 40" or
        ''' dates can! be searched with Format="01/01/1980"</remarks>
        Public Overloads Function FindCore(ByVal criteriaString As String, ByVal criteria As Object) As Integer
            ' Runs criteriaString as a dynamic LINQ query over the current, possibly filtered,
            ' items, with criteria bound to @0. For example "Age >  @0" with 40 returns every item
            ' older than 40, in list order.
            Dim foundItems As List(Of T) = Me.Items.AsQueryable().Where(criteriaString, criteria).ToList()

            If foundItems.Count = 0 Then
                _LastSearch = New LastSearch
                Return (-1)
            Else
                ' Repeat detection compares only the criteria string, not the value. With three
                ' matches, repeated calls return the first, second, third and then the first match
                ' again.
                If String.Equals(_LastSearch.LastCriteriaString, criteriaString) Then
                    If foundItems.Count > (_LastSearch.LastFindIndex + 1) Then
                        _LastSearch.LastFindIndex += 1
                    Else
                        _LastSearch.LastFindIndex = 0
                    End If
                Else
                    _LastSearch.LastFindIndex = 0
                End If
                ' Clearing the property-search fields ensures the next property-based FindCore is
                ' not taken as a repeat of this search.
                _LastSearch.LastSearchKey = Nothing
                _LastSearch.LastSearchProp = Nothing
                _LastSearch.LastCriteriaString = criteriaString
                ' Returns the match's index in the current Items, which is its position in the
                ' filtered view while a filter is on.
                Return Me.IndexOf(foundItems(_LastSearch.LastFindIndex))
            End If

        End Function

        ''' <summary>
        ''' Property-based search used through IBindingList.Find. It returns -1 and clears the
        ''' remembered search when the property is missing, the key cannot be converted, or nothing
        ''' matches.
        ''' </summary>
        Protected Overrides Function FindCore(ByVal prop As PropertyDescriptor, ByVal key As Object) As Integer

            If prop Is Nothing Then
                _LastSearch = New LastSearch
                Return (-1)
            End If

            ' True only when the property type is neither a value type nor String.
            Dim unsupportedFindFieldType As Boolean = Not (prop.PropertyType.IsValueType _
                OrElse (prop.PropertyType.Name = "String"))

            ' For value types and String, the key's text is converted to the property type with
            ' the current culture; for example "42" becomes the Integer 42. Text that cannot be
            ' converted yields Nothing and so -1.
            If unsupportedFindFieldType Then
                key = prop.ToString()
            Else
                key = StringToTypedValue(key.ToString(), prop.PropertyType)
            End If

            If key Is Nothing Then
                _LastSearch = New LastSearch
                Return (-1)
            End If

            Dim foundItems As List(Of T)

            ' String properties match case-insensitively on a substring, skipping null values, so
            ' the key "ann" matches "Joanna". Other types need an exact Object.Equals match with
            ' the converted key.
            If (prop.PropertyType.Name = "String") Then
                foundItems = Me.Items.Where(Function(Item) prop.GetValue(Item) IsNot Nothing AndAlso prop.GetValue(Item).ToString.ToUpper.Contains(key.ToString.ToUpper)).ToList
            Else
                foundItems = Me.Items.Where(Function(Item) Object.Equals(prop.GetValue(Item), key)).ToList
            End If

            If foundItems.Count = 0 Then
                _LastSearch = New LastSearch
                Return (-1)
            End If

            ' The same converted key on the same property counts as a repeat and advances to the
            ' next match, wrapping back to the first after the last one.
            Dim bIsSameFindItems As Boolean = key.Equals(_LastSearch.LastSearchKey) _
                AndAlso prop.Equals(_LastSearch.LastSearchProp)

            If bIsSameFindItems Then
                If foundItems.Count > (_LastSearch.LastFindIndex + 1) Then
                    _LastSearch.LastFindIndex += 1
                Else
                    _LastSearch.LastFindIndex = 0
                End If
            Else
                _LastSearch.LastFindIndex = 0
            End If

            _LastSearch.LastSearchKey = key
            _LastSearch.LastSearchProp = prop
            ' Clearing the criteria string keeps the query-based FindCore overload from taking its
            ' next call as a repeat.
            _LastSearch.LastCriteriaString = String.Empty
            Return Me.IndexOf(foundItems(_LastSearch.LastFindIndex))
        End Function

        ''' <summary>
        ''' Returns Nothing when the type has no converter, the converter cannot read strings, or
        ''' the conversion throws. Callers treat Nothing as "no match possible".
        ''' </summary>
        Private Function StringToTypedValue(ByVal SourceString As String, ByVal TargetType As Type) As Object
            Dim td As TypeConverter = TypeDescriptor.GetConverter(TargetType)
            Dim newValue As Object

            If td Is Nothing OrElse _
              Not td.CanConvertFrom(GetType(String)) Then
                Return Nothing
            End If
            Try
                newValue = td.ConvertFromString(Nothing, _
                  Threading.Thread.CurrentThread.CurrentCulture, _
                  SourceString)
            Catch x As Exception
                Return Nothing
            End Try
            Return newValue
        End Function

#End Region

#End Region

#Region " Filter related "

        Public ReadOnly Property IsFiltered() As Boolean
            Get
                Return _IsFiltered
            End Get
        End Property

        ''' <summary>
        ''' Event handler for when items are added to ensure filter and serach results are kept up to date.
        ''' </summary>
        Private Sub BOMultiListBase_ListChanged(ByVal sender As Object, _
                                                ByVal e As System.ComponentModel.ListChangedEventArgs) _
                                                Handles Me.ListChanged
            ' Add and AddNew raise ItemAdded, so items added while filtered also reach the
            ' snapshot. The direct Items rewrites in sorting and filtering raise no ItemAdded, so
            ' they do not duplicate snapshot entries.
            If _IsFiltered AndAlso e.ListChangedType = ListChangedType.ItemAdded Then
                _OriginalList.Add(Me.Items(e.NewIndex))
            End If
        End Sub

        ''' <summary>
        ''' Turn filter on or of. 
        ''' </summary>
        Private Sub FilterCore(ByVal criteriaString As String, ByVal criteriaValue As Object)
            ' An empty criteria string means turning the filter off. When no filter is active this
            ' does nothing and raises no events; a filter whose items were all removed is turned
            ' off all the same.
            If String.IsNullOrEmpty(criteriaString) Then
                If _IsFiltered Then
                    ' Restores every item in snapshot order: the order the items had when
                    ' filtering began, with later additions at the end. A sort applied while
                    ' filtered is therefore not kept.
                    Me.Items.Clear()
                    For Each listItem As T In _OriginalList
                        Me.Items.Add(listItem)
                    Next
                    _IsFiltered = False
                    OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
                    RaiseEvent FilterTurnedOff(Me)
                Else
                    Exit Sub
                End If
            Else
                ' The snapshot is taken only when no filter is on yet. A second filter runs
                ' against the already filtered Items, so filters narrow each other; for example
                ' "City" and then "Age" keeps only items matching both.
                If Not _IsFiltered Then
                    _OriginalList.Clear()
                    _OriginalList.AddRange(Me.Items)
                End If
                Dim foundItems As List(Of T) = Me.Items.AsQueryable().Where(criteriaString, criteriaValue).ToList()
                Me.Items.Clear()
                For Each listItem As T In foundItems
                    Me.Items.Add(listItem)
                Next
                _IsFiltered = True
                OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
                ' Reports the unfiltered count, the visible count and a readable criteria text
                ' with @0 replaced by the value; for example "Age >  @0" with 32 becomes "Age >
                ' 32". A Nothing value is shown as an empty string.
                RaiseEvent FilterTurnedOn(Me, New FilterEventArgs(_OriginalList.Count, Me.Count, criteriaString.Replace(CriteriaValueSymbol, IIf(criteriaValue Is Nothing, "", criteriaValue).ToString())))
            End If
        End Sub

        ''' <summary>
        ''' A symbol which indicates the object property for which a filter is put on.
        ''' </summary>
        Public ReadOnly Property CriteriaPropertySymbol As System.String _
               Implements Interfaces.ISearchAndFilterable.CriteriaPropertySymbol
            Get
                ' Placeholder in the GetCompareOperationString templates that FilterOn and Search
                ' replace with the property name.
                Return "@CriteriaName"
            End Get
        End Property

        ''' <summary>
        ''' A symbol that represents the value to be filtered.
        ''' </summary>
        Public ReadOnly Property CriteriaValueSymbol As System.String
            Get
                ' Matches the first positional parameter of the dynamic query, which is bound to
                ' the criteria value passed to Where.
                Return "@0"
            End Get
        End Property

        Public ReadOnly Property SupportsDBNull As System.Boolean _
               Implements Interfaces.ISearchAndFilterable.SupportsDBNull
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Possibility to Filter on Is Null or Is Blank ("") in the otherwise offical 
        ''' LINQ-methods. (Not included in basic Interface)
        ''' </summary>
        ''' <param name="criteriaProperty">The object property for which 
        ''' a filter should be turned on or off.</param>
        ''' <param name="criteriaValue">The value on which the filter is based. If the 
        ''' String.Empty or Nothing/Null is sent via this property; a filter off is performed.</param>
        Public Sub FilterOn(ByVal criteriaProperty As String, _
                                ByVal compareOperation As CompareOperation, _
                                ByVal criteriaValue As System.Object) _
                                Implements Interfaces.ISearchAndFilterable.FilterOn
            ' A null or empty value with Contains, Equals, GreaterOrEqual or LessOrEqual filters
            ' for missing values; any other operation filters for present values. Nullable(Of )
            ' properties are compared only with null, and other properties are also compared with
            ' "". criteriaProperty must name a public property of T, since GetProperty otherwise
            ' returns Nothing and reading PropertyType throws.
            Dim criteriaString As String = String.Empty
            If criteriaValue Is Nothing OrElse criteriaValue.ToString = String.Empty Then
                If compareOperation = CompareOperation.Contains OrElse _
                   compareOperation = CompareOperation.Equals OrElse _
                   compareOperation = CompareOperation.GreaterOrEqual OrElse _
                   compareOperation = CompareOperation.LessOrEqual Then
                    ' Finds All that are null
                    If _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.IsGenericType AndAlso _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.GetGenericTypeDefinition.Equals(GetType(Nullable(Of ))) _
                    Then
                        FilterCore(criteriaProperty & " = null", Nothing)
                    Else
                        FilterCore(criteriaProperty & " = null or " & criteriaProperty & " = """"", Nothing)
                    End If
                Else
                    ' Finds All that are not null or empty value
                    If _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.IsGenericType AndAlso _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.GetGenericTypeDefinition.Equals(GetType(Nullable(Of ))) _
                    Then
                        FilterCore(criteriaProperty & " <> null", Nothing)
                    Else
                        FilterCore(criteriaProperty & " <> null and " & criteriaProperty & " <> """"", Nothing)
                    End If
                End If
            Else
                ' Builds the query from the template and binds the value as @0; for example Equals
                ' on "City" with "Oslo" gives "City =  @0" with @0 = "Oslo". If the template comes
                ' back empty, FilterCore treats it as turning the filter off.
                criteriaString = GetCompareOperationString(compareOperation)
                FilterCore(criteriaString.Replace(CriteriaPropertySymbol, criteriaProperty), criteriaValue)
            End If
        End Sub

        Public Sub FilterOff() Implements Interfaces.ISearchAndFilterable.FilterOff
            ' An empty criteria string removes the filter, or does nothing when no filter is on.
            FilterCore(Nothing, Nothing)
        End Sub

        ''' <param name="criteriaProperty">The object property which is searched for.</param>
        ''' <param name="criteriaValue">The value of criteriaProperty to search all objects for.</param>
        Public Overloads Function Search(ByVal criteriaProperty As System.String, _
                                         ByVal compareOperation As CompareOperation, _
                                         ByVal criteriaValue As Object) As Integer _
               Implements Interfaces.ISearchAndFilterable.Search
            ' Builds the same query strings as FilterOn but passes them to the query-based
            ' FindCore. It returns the index of the next match, or -1, and repeated calls with the
            ' same operation and property step through the matches.
            Dim criteriaString As String = String.Empty
            If criteriaValue Is Nothing OrElse criteriaValue.ToString = String.Empty Then
                If compareOperation = CompareOperation.Contains OrElse _
                   compareOperation = CompareOperation.Equals OrElse _
                   compareOperation = CompareOperation.GreaterOrEqual OrElse _
                   compareOperation = CompareOperation.LessOrEqual Then
                    If _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.IsGenericType AndAlso _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.GetGenericTypeDefinition.Equals(GetType(Nullable(Of ))) _
                    Then
                        Return FindCore(criteriaProperty & " = null", Nothing)
                    Else
                        Return FindCore(criteriaProperty & " = null or " & criteriaProperty & " = """"", Nothing)
                    End If
                Else
                    If _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.IsGenericType AndAlso _
                    GetType(T).GetProperty(criteriaProperty).PropertyType.GetGenericTypeDefinition.Equals(GetType(Nullable(Of ))) _
                    Then
                        Return FindCore(criteriaProperty & " <> null", Nothing)
                    Else
                        Return FindCore(criteriaProperty & " <> null and " & criteriaProperty & " <> """"", Nothing)
                    End If
                End If
            Else
                criteriaString = GetCompareOperationString(compareOperation)
                Return FindCore(criteriaString.Replace(CriteriaPropertySymbol, _
                                                       criteriaProperty), criteriaValue)
            End If
        End Function

        ''' <summary>
        ''' Returns the operation between criteriaProperty and criteriaValue.
        ''' </summary>
        Private Function GetCompareOperationString(ByVal compareOperation As CompareOperation) As String
            ' Maps each operation to a dynamic query template using the two placeholder symbols;
            ' any operation not listed yields an empty string. Both Contains templates first
            ' exclude null values so that Contains is never called on a null property.
            Select Case compareOperation
                Case CompareOperation.Contains
                    Return CriteriaPropertySymbol & " <> NULL AND " & _
                           CriteriaPropertySymbol & ".Contains(@0)"
                Case CompareOperation.DoesNotContain
                    Return CriteriaPropertySymbol & " <> NULL AND NOT " & _
                           CriteriaPropertySymbol & ".Contains(@0)"
                Case CompareOperation.DoesNotEqual
                    Return CriteriaPropertySymbol & " <>  " & _
                            Me.CriteriaValueSymbol
                Case CompareOperation.Equals
                    Return CriteriaPropertySymbol & " =  " & _
                           CriteriaValueSymbol
                Case CompareOperation.GreaterThan
                    Return CriteriaPropertySymbol & " >  " & _
                           CriteriaValueSymbol
                Case CompareOperation.GreaterOrEqual
                    Return CriteriaPropertySymbol & " >=  " & _
                           CriteriaValueSymbol
                Case CompareOperation.LessThan
                    Return CriteriaPropertySymbol & " <  " & _
                           CriteriaValueSymbol
                Case CompareOperation.LessOrEqual
                    Return CriteriaPropertySymbol & " <=  " & _
                           CriteriaValueSymbol
                Case Else
                    Return String.Empty
            End Select
        End Function

#End Region

#Region " Sort related - IBindingListView "

        ''' <summary>
        ''' Specifie the sort order.
        ''' </summary>
        Public ReadOnly Property SortDescriptions() As System.ComponentModel.ListSortDescriptionCollection _
               Implements System.ComponentModel.IBindingListView.SortDescriptions
            Get
                Return _SortDescriptions
            End Get
        End Property

        ''' <summary>
        ''' Sort based on SortDescriptionCollection.
        ''' </summary>
        ''' <param name="sorts">Sorters to sort by.</param>
        Public Sub ApplySort(ByVal sorts As System.ComponentModel.ListSortDescriptionCollection) _
               Implements System.ComponentModel.IBindingListView.ApplySort
            If Not Me.Items Is Nothing Then
                ' The descriptions are stored before sorting and also define the sort order. The
                ' single-sort fields SortPropertyCore and SortDirectionCore are left unchanged,
                ' and the Reset event carries the first description's property.
                _SortDescriptions = sorts
                Dim myList As List(Of T) = Me.Items.ToList()
                ' As with the single-property sort, Items is rewritten directly, so RemoveItem and
                ' its deletion tracking do not run.
                myList.Sort(New GenericMultiComparer(sorts))
                Me.Items.Clear()
                For Each bo As T In myList
                    Me.Items.Add(bo)
                Next
                _IsSortedCore = True
                OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1, sorts.Item(0).PropertyDescriptor))
            Else
                _IsSortedCore = False
            End If
        End Sub

        ''' <summary>
        ''' IBindingListView
        ''' </summary>
        Public ReadOnly Property SupportsAdvancedSorting() As Boolean _
               Implements System.ComponentModel.IBindingListView.SupportsAdvancedSorting
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Filter related - IBindingListView "

        Public ReadOnly Property SupportsFiltering As System.Boolean _
               Implements System.ComponentModel.IBindingListView.SupportsFiltering
            Get
                ' Filtering is not suported with IBindingListView because binding filter does not support dynamic queries
                ' The dynamic query string must be built on the properties name of the object, example of such a filter is 
                ' 'Age=32 and with the IBindingListView Filter-method, if you set your filter to 'Age=32' with a search box, 
                ' it will only compare the filter to the value that is displayed (which may be the first name). So unless 
                ' your column is set to the property your dynamic query is based on, your filter will not function as desired.

                Return False
            End Get
        End Property

        ''' <summary>
        ''' IBindingListView
        ''' </summary>
        Public Sub RemoveFilter() Implements System.ComponentModel.IBindingListView.RemoveFilter
            ' Filtering goes through FilterOn and FilterOff, which accept dynamic query strings;
            ' this interface member always throws.
            Throw New NotSupportedException("IBindingListView-implementation of filtering is not supported. Use custom method 'FilterOff' to remove filter.")
        End Sub

        ''' <summary>
        ''' IBindingListView
        ''' </summary>
        Public Property Filter As String Implements System.ComponentModel.IBindingListView.Filter
            Get
                ' The getter always throws, so a caller that reads Filter must be prepared for
                ' NotSupportedException.
                Throw New NotSupportedException("IBindingListView-implementation of filtering is not supported. Use custom method 'FilterOff' to remove filter.")
            End Get
            Set(value As String)
                ' A BindingSource under Mono sets its own empty filter on every list it takes.
                If String.IsNullOrEmpty(value) Then Exit Property
                Throw New NotSupportedException("IBindingListView-implementation of filtering is not supported. Use custom method 'FilterOff' to remove filter.")
            End Set
        End Property

#End Region

#Region " Comparers "

        ''' <summary>
        ''' Compares two objects by one property.
        ''' </summary>
        Public Class GenericComparer
            Implements IComparer(Of T)

            ''' <summary>
            ''' _DefaultValue stands in for null property values during Compare. The "&lt;Null&gt;"
            ''' text means no typed default applies, which Compare checks before choosing how to
            ''' compare.
            ''' </summary>
            Private _Direction As ListSortDirection = ListSortDirection.Ascending
            Private _HasGenericIComparable As Boolean = False
            Private _DefaultValue As Object = "<Null>"
            Private _ComparisonProperty As PropertyDescriptor

            Private Sub New()
            End Sub

            ''' <summary>
            ''' With a String property, nulls sort as the empty string. With Nullable(Of X), where X
            ''' has a MinValue field, nulls sort as that minimum; for example a null date sorts as
            ''' DateTime.MinValue, first in ascending order.
            ''' </summary>
            Public Sub New(ByVal propDesc As PropertyDescriptor, ByVal direction As ListSortDirection)
                _ComparisonProperty = propDesc
                _Direction = direction
                Dim minValueField As FieldInfo
                ' GetInterface looks up the generic IComparable by its metadata name, so any
                ' IComparable(Of U) the type implements counts.
                If Not propDesc.PropertyType.GetInterface("IComparable`1") Is Nothing Then
                    _HasGenericIComparable = True
                End If
                If propDesc.PropertyType.Equals(GetType(String)) Then
                    _DefaultValue = String.Empty
                Else
                    If propDesc.PropertyType.IsGenericType AndAlso _
                       propDesc.PropertyType.GetGenericTypeDefinition().Equals(GetType(Nullable(Of ))) Then
                        minValueField = Nullable.GetUnderlyingType(propDesc.PropertyType).GetField("MinValue")
                        If Not minValueField Is Nothing Then
                            _DefaultValue = minValueField.GetValue(Nothing)
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Returns a negative number, zero or a positive number as x sorts before, equal to or
            ''' after y on the one property, flipped for descending order.
            ''' </summary>
            Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
                Dim typesDiffer As Boolean = False
                Dim result As Integer = 0
                Dim xValue As Object = Nothing
                Dim yValue As Object = Nothing

                If _ComparisonProperty.GetValue(x) Is Nothing Then
                    xValue = _DefaultValue
                Else
                    xValue = _ComparisonProperty.GetValue(x)
                End If
                If _ComparisonProperty.GetValue(y) Is Nothing Then
                    yValue = _DefaultValue
                Else
                    yValue = _ComparisonProperty.GetValue(y)
                End If

                ' Only without a typed default, two values of different runtime types fall back to
                ' comparing their text. For example a null replaced by "<Null>" compared with the
                ' Integer 5 compares "<Null>" with "5" as strings.
                If _DefaultValue.ToString() = "<Null>" AndAlso Not Object.Equals(xValue.GetType(), yValue.GetType()) Then
                    typesDiffer = True
                End If

                If TypeOf xValue Is IComparable AndAlso Not typesDiffer Then
                    result = DirectCast(xValue, IComparable).CompareTo(yValue)
                ElseIf _HasGenericIComparable AndAlso Not typesDiffer Then
                    ' Used when the value lacks the non-generic IComparable but its type
                    ' implements the generic one; CompareTo is found and called through
                    ' reflection.
                    result = CInt(xValue.GetType().GetMethod("CompareTo").Invoke(xValue, New Object() {yValue}))
                Else
                    result = String.Compare(xValue.ToString(), yValue.ToString())
                End If

                If _Direction = ListSortDirection.Ascending Then
                    Return result
                Else
                    ' Descending order negates the ascending result; for example -1 becomes 1.
                    Return result * -1
                End If
            End Function
        End Class

        ''' <summary>
        ''' Compares two objects by several properties in turn.
        ''' </summary>
        Public Class GenericMultiComparer
            Implements IComparer(Of T)

            ''' <summary>
            ''' The four dictionaries are keyed by property name. A property listed twice in the
            ''' sort descriptions keeps only its first entry and direction.
            ''' </summary>
            Private _Directions As New Dictionary(Of String, ListSortDirection)
            Private _HasGenericIComparables As New Dictionary(Of String, Boolean)
            Private _DefaultValues As New Dictionary(Of String, Object)
            Private _ComparisonProperties As New Dictionary(Of String, PropertyDescriptor)

            Public Sub New(ByVal sortDescriptions As ListSortDescriptionCollection)
                Dim propDesc As PropertyDescriptor
                Dim minValueField As FieldInfo
                For Each sortDescription As ListSortDescription In sortDescriptions
                    propDesc = sortDescription.PropertyDescriptor
                    If Not _ComparisonProperties.ContainsKey(propDesc.Name) Then
                        ' Precomputes for each property the same settings GenericComparer keeps
                        ' for one: whether it is generically comparable, and its null substitute.
                        If Not propDesc.PropertyType.GetInterface("IComparable`1") Is Nothing Then
                            _HasGenericIComparables.Add(propDesc.Name, True)
                        Else
                            _HasGenericIComparables.Add(propDesc.Name, False)
                        End If
                        If propDesc.PropertyType.Equals(GetType(String)) Then
                            _DefaultValues.Add(propDesc.Name, String.Empty)
                        Else
                            If propDesc.PropertyType.IsGenericType AndAlso _
                               propDesc.PropertyType.GetGenericTypeDefinition().Equals(GetType(Nullable(Of ))) Then
                                minValueField = Nullable.GetUnderlyingType(propDesc.PropertyType).GetField("MinValue")
                                If Not minValueField Is Nothing Then
                                    _DefaultValues.Add(propDesc.Name, minValueField.GetValue(Nothing))
                                Else
                                    ' Nullable types without a MinValue field, and every other
                                    ' non-string type, get the "<Null>" text, which enables the
                                    ' mixed-type text fallback in Compare.
                                    _DefaultValues.Add(propDesc.Name, "<Null>")
                                End If
                            Else
                                _DefaultValues.Add(propDesc.Name, "<Null>")
                            End If
                        End If
                        _Directions.Add(propDesc.Name, sortDescription.SortDirection)
                        _ComparisonProperties.Add(propDesc.Name, propDesc)
                    End If
                Next
            End Sub

            Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
                Dim typesDiffer As Boolean = False
                Dim result As Integer = 0

                ' Properties are compared one after another, and the first nonzero result decides.
                ' Equal values on a property pass the decision to the next one, and if all are
                ' equal the result is zero.
                For Each comparisonProperty As KeyValuePair(Of String, PropertyDescriptor) In _ComparisonProperties
                    typesDiffer = False
                    result = 0
                    Dim xValue As Object = Nothing
                    Dim yValue As Object = Nothing

                    If _ComparisonProperties(comparisonProperty.Key).GetValue(x) Is Nothing Then
                        xValue = _DefaultValues(comparisonProperty.Key)
                    Else
                        xValue = _ComparisonProperties(comparisonProperty.Key).GetValue(x)
                    End If
                    If _ComparisonProperties(comparisonProperty.Key).GetValue(y) Is Nothing Then
                        yValue = _DefaultValues(comparisonProperty.Key)
                    Else
                        yValue = _ComparisonProperties(comparisonProperty.Key).GetValue(y)
                    End If

                    ' Same rules as GenericComparer for each property: nulls take the stored
                    ' substitute, and mixed runtime types without a typed default are compared as
                    ' text.
                    If _DefaultValues(comparisonProperty.Key).ToString() = "<Null>" AndAlso Not Object.Equals(xValue.GetType(), yValue.GetType()) Then
                        typesDiffer = True
                    End If

                    If TypeOf xValue Is IComparable AndAlso Not typesDiffer Then
                        result = DirectCast(xValue, IComparable).CompareTo(yValue)
                    ElseIf _HasGenericIComparables(comparisonProperty.Key) AndAlso Not typesDiffer Then
                        result = CInt(xValue.GetType().GetMethod("CompareTo").Invoke(xValue, New Object() {yValue}))
                    Else
                        result = String.Compare(xValue.ToString(), yValue.ToString())
                    End If

                    ' The direction is applied per property before the result is tested, so each
                    ' description keeps its own order.
                    If _Directions(comparisonProperty.Key) = ListSortDirection.Descending Then result = result * -1
                    If Not result = 0 Then Exit For
                Next

                Return result
            End Function
        End Class

#End Region

        ''' <summary>
        ''' Being a structure, assigning New LastSearch resets every field at once (Nothing
        ''' references and a zero index), and the += on LastFindIndex updates the stored field in
        ''' place.
        ''' </summary>
        Private Structure LastSearch
            Public LastSearchKey As Object
            Public LastSearchProp As PropertyDescriptor
            Public LastFindIndex As Integer
            Public LastCriteriaString As String
        End Structure

    End Class

End Namespace
