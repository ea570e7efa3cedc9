' Adds filtering and stepping search to a DataTable view, each driven by a property name, a
' compare operation and a value. FilterOn and Search both pass their arguments to
' BuildCompareOperationString. It starts from an operator template with two placeholders, turns
' the value into an expression literal or a null test, and returns text whose property placeholder
' the caller then replaces with the column name. FilterOn joins each new condition onto RowFilter
' with AND until FilterOff clears it. Search remembers its last expression and match index, so
' repeating an identical search walks through the matches.
Imports System.Data
Imports Framework.Interfaces

Namespace Helper

Public Class SearchAndFilterableDataView
     Inherits DataView
	Implements Framework.Interfaces.ISearchAndFilterable

#Region " Structures & Variables "
    'LAST SEARCH WAS AS FOLLOWS:
    Private Structure LastSearch
        ''' <summary>
        ''' Position in the last Select result that Search settled on; -1 after a search whose
        ''' matches were all hidden by the view.
        ''' </summary>
        Public LastFindIndex As Integer
        ''' <summary>
        ''' Full expression of the last search; a repeated search advances only when its expression
        ''' text matches this exactly.
        ''' </summary>
        Public LastCriteriaString As String
    End Structure

    'DIRTY
    Private _IsFiltered As Boolean

    ''' <summary>
    ''' Replaced by a fresh value, with Nothing as the expression and 0 as the index, whenever a
    ''' search is cleared or finds nothing, so the next search starts at the first match.
    ''' </summary>
    Private _LastSearch As LastSearch
#End Region


#Region " Events "
    ''' <summary>
    ''' Raised with the unfiltered row count, the visible row count and the new RowFilter after each
    ''' condition is added.
    ''' </summary>
    Public Event FilterTurnedOn As ISearchAndFilterable.FilterTurnedOnEventHandler Implements ISearchAndFilterable.FilterTurnedOn
    Public Event FilterTurnedOff As ISearchAndFilterable.FilterTurnedOffEventHandler Implements ISearchAndFilterable.FilterTurnedOff
#End Region


#Region " Constructor "
    Public Sub New(ByVal searchAndFilterableDataTable As SearchAndFilterableDataTable)
        MyBase.New(searchAndFilterableDataTable)

        _IsFiltered = False
        _LastSearch = New LastSearch
    End Sub
#End Region


#Region " Public Properties "
    ''' <summary>
    ''' Placeholder for the column name left in the built expression; FilterOn and Search replace
    ''' every occurrence, including the one in an added IS Null clause.
    ''' </summary>
    Public ReadOnly Property CriteriaPropertySymbol() As String Implements Framework.Interfaces.ISearchAndFilterable.CriteriaPropertySymbol
        Get
            Return "@CriteriaName"
        End Get
    End Property

    ''' <summary>
    ''' Placeholder for the value, replaced in BuildCompareOperationString by a quoted, date or
    ''' numeric literal.
    ''' </summary>
    Public ReadOnly Property CriteriaValueSymbol() As String
        Get
            Return "@0"
        End Get
    End Property

    Public ReadOnly Property SupportsDBNull() As Boolean Implements Framework.Interfaces.ISearchAndFilterable.SupportsDBNull
        Get
            Return True
        End Get
    End Property
#End Region

#Region " FilterOn "
    ''' <summary>
    ''' Example: FilterOn("Name", Equals, "Bob") on an unfiltered view sets RowFilter to (Name =
    ''' 'Bob'); a following FilterOn("Age", GreaterThan, 30) gives (Name =  'Bob') AND (Age &gt;
    ''' 30). Each condition is parenthesized so an OR added inside it binds only there.
    ''' </summary>
    Public Sub FilterOn(ByVal criteriaProperty As String, ByVal compareOperation As Interfaces.CompareOperation, ByVal criteriaValue As Object) Implements Framework.Interfaces.ISearchAndFilterable.FilterOn
        'AUTO NULLING
        If String.IsNullOrEmpty(criteriaProperty) Then
            ' An empty or Nothing property name clears the whole filter; returning here also keeps
            ' a Nothing value away from BuildCompareOperationString, which calls GetType on it.
            RowFilter = String.Empty
            _IsFiltered = False
            RaiseEvent FilterTurnedOff(Me)
            Exit Sub
        End If

        'COMPARE BUILDING
        Dim compareOperationText As String = BuildCompareOperationString(criteriaProperty, compareOperation, criteriaValue)

        ' Once filtered, the existing RowFilter is kept and the new condition narrows it further.
        If _IsFiltered Then
            RowFilter = RowFilter & " AND (" & compareOperationText.Replace(CriteriaPropertySymbol, criteriaProperty) & ")"
        Else
            RowFilter = "(" & compareOperationText.Replace(CriteriaPropertySymbol, criteriaProperty) & ")"
        End If

        _IsFiltered = True

        ' Count is read after RowFilter is set, so it is the number of rows left visible.
        RaiseEvent FilterTurnedOn(Me, New FilterEventArgs(Table.Rows.Count, Count, RowFilter))
    End Sub

    Public Sub FilterOff() Implements Framework.Interfaces.ISearchAndFilterable.FilterOff
        ' Reuses the clearing branch of FilterOn; the operation and value passed are never looked
        ' at.
        FilterOn(Nothing, Framework.Interfaces.CompareOperation.Equals, Nothing)
    End Sub
#End Region

#Region " Search "
    ''' <summary>
    ''' Returns the index in Table.Rows, not in this view, of a matching row that the view also
    ''' shows, or -1. Example with three matches: the same call made four times returns the first,
    ''' second, third and again the first match, while any other expression restarts at the first.
    ''' </summary>
    Public Function Search(ByVal criteriaProperty As String, ByVal compareOperation As Interfaces.CompareOperation, ByVal criteriaValue As Object) As Integer Implements Framework.Interfaces.ISearchAndFilterable.Search
        If String.IsNullOrEmpty(criteriaProperty) Then
            _LastSearch = New LastSearch
            Return -1
        End If

        'COMPARE BUILDING
        Dim compareOperationText As String = BuildCompareOperationString(criteriaProperty, compareOperation, criteriaValue)

        'CORRECTION OF THE COMPARE OPERATION TEXT
        'AFTER PARAMETER FIX
        compareOperationText = compareOperationText.Replace(CriteriaPropertySymbol, criteriaProperty)

        'FIND ALL ROWS
        Dim foundRows() As DataRow = Table.Select(compareOperationText)

        Dim rowWasFound As Boolean = False

        ' Finding no match also forgets the previous search, so a later repeat starts at the first
        ' match.
        If foundRows.Count = 0 Then
            _LastSearch = New LastSearch
            Return -1
        ElseIf String.Equals(_LastSearch.LastCriteriaString, compareOperationText) Then
            'RECORD FOUND
            If foundRows.Count > _LastSearch.LastFindIndex + 1 Then
                _LastSearch.LastFindIndex = _LastSearch.LastFindIndex + 1
            Else
                _LastSearch.LastFindIndex = 0
            End If
        Else
            _LastSearch.LastFindIndex = 0
        End If

        ' Stored before the visibility check so the next identical call steps on from here.
        _LastSearch.LastCriteriaString = compareOperationText

        Dim lastFindIndex As Integer = _LastSearch.LastFindIndex

        'TRY TO FIND
        For Each foundRow As DataRow In foundRows
            ' A match only counts if its row is among those the current RowFilter leaves visible.
            For i As Integer = 0 To Me.Count - 1
                If foundRows(_LastSearch.LastFindIndex).Equals(Me(i).Row) Then
                    rowWasFound = True
                    Exit For
                End If
            Next

            If Not rowWasFound Then
                If foundRows.Count > _LastSearch.LastFindIndex + 1 Then
                    _LastSearch.LastFindIndex = _LastSearch.LastFindIndex + 1
                Else
                    _LastSearch.LastFindIndex = 0
                End If

                ' Back at the starting index after stepping round, wrapping to 0 after the last
                ' match: every match is hidden by the filter.
                If lastFindIndex = _LastSearch.LastFindIndex Then
                    Exit For
                End If
            Else
                Exit For
            End If
        Next

        If Not rowWasFound Then
            ' No visible match; a repeated identical search then moves on to index 0.
            _LastSearch.LastFindIndex = -1
            Return -1
        Else
            ' Table.Rows is scanned so the result is the row's position in the table rather than
            ' in the view or in the Select result.
            For Each row As DataRow In Table.Rows
                If row.Equals(foundRows(_LastSearch.LastFindIndex)) Then
                    Return Table.Rows.IndexOf(row)
                End If
            Next
        End If
    End Function
#End Region


#Region " Handle Compare Operation Text "
    Private Function BuildCompareOperationString(ByVal criteriaProperty As String, ByVal compareOperation As Interfaces.CompareOperation, ByVal criteriaValue As Object) As String
        Dim compareOperationText As String = GetCompareOperationString(compareOperation)

        ' Requires a non-Nothing value, since its runtime type name picks the branch.
        Select Case criteriaValue.GetType.Name
            Case "DBNull"
                compareOperationText = HandleDBNull(compareOperation, compareOperationText)
            Case "String"
                ' An empty string is handled like a null value: Equals becomes @CriteriaName IS
                ' NULL OR Name = '', and DoesNotEqual becomes @CriteriaName IS NOT NULL AND Name
                ' <> ''.
                If criteriaValue.ToString() = String.Empty Then
                    compareOperationText = HandleDBNull(compareOperation, compareOperationText)
                    ' Taken as DBNull from here on, so DoesNotEqual adds no null rows below.
                    criteriaValue = DBNull.Value

                    If compareOperation = Framework.Interfaces.CompareOperation.Contains _
                    OrElse compareOperation = Framework.Interfaces.CompareOperation.Equals _
                    OrElse compareOperation = Framework.Interfaces.CompareOperation.GreaterOrEqual _
                    OrElse compareOperation = Framework.Interfaces.CompareOperation.LessOrEqual Then
                        compareOperationText = compareOperationText & " OR " & criteriaProperty & " = ''"
                    Else
                        compareOperationText = compareOperationText & " AND " & criteriaProperty & " <> ''"
                    End If
                Else
                    ' Doubling single quotes keeps the whole value inside one string literal: it's
                    ' becomes 'it''s'.
                    criteriaValue = criteriaValue.ToString().Replace("'", "''")
                    If compareOperationText.Contains("Like") Then
                        ' A bracketed %, *, [ or ] is a literal character in a Like pattern, not a
                        ' wildcard or the start of a set.
                        criteriaValue = Text.RegularExpressions.Regex.Replace(criteriaValue.ToString(), "[%*\[\]]", "[$0]")
                    End If

                    ' The Like pattern and its surrounding % signs must be quoted as one literal,
                    ' so this runs before the plain @0 replacement below, which would otherwise
                    ' leave the % signs outside the quotes.
                    compareOperationText = compareOperationText.Replace("%" & CriteriaValueSymbol & "%", "'" & "%" & criteriaValue.ToString() & "%" & "'")
                    compareOperationText = compareOperationText.Replace(CriteriaValueSymbol, "'" & criteriaValue.ToString & "'")
                End If
            Case "DateTime"
                ' A date equal to the default Date is treated as empty.
                If CDate(criteriaValue) = New Date() Then

                    ' Setting DBNull here keeps DoesNotEqual from adding an IS Null clause below.
                    compareOperationText = HandleDBNull(compareOperation, compareOperationText)
                    criteriaValue = DBNull.Value
                Else
                    ' Dates are written as # literals in month/day/year order, with "/" whatever
                    ' the current culture's date separator.
                    compareOperationText = compareOperationText.Replace(CriteriaValueSymbol, "#" & CDate(criteriaValue).ToString("MM/d/yyyy", Globalization.CultureInfo.InvariantCulture) & "#")
                End If
            Case Else
                ' Numbers printed with a comma decimal separator, as some cultures print them, are
                ' rewritten with a point for the expression text.
                If IsNumeric(criteriaValue) Then
                    compareOperationText = compareOperationText.Replace(CriteriaValueSymbol, criteriaValue.ToString().Replace(",", "."))
                Else
                    compareOperationText = compareOperationText.Replace(CriteriaValueSymbol, criteriaValue.ToString)
                End If
        End Select

        ' With DoesNotEqual and a value given, rows with no value in the field are included as well.
        If compareOperation = Framework.Interfaces.CompareOperation.DoesNotEqual _
                AndAlso criteriaValue.GetType.Name <> "DBNull" Then
            'FINDING Null VALUE IF DESIRED
            compareOperationText = compareOperationText & " OR " & CriteriaPropertySymbol & " IS Null"
        End If

        Return compareOperationText
    End Function

    ''' <summary>
    ''' Maps each operation to a template over the two placeholders; an operation not listed yields
    ''' an empty string.
    ''' </summary>
    Private Function GetCompareOperationString(ByVal compareOperation As Framework.Interfaces.CompareOperation) As String
        Select Case compareOperation
            Case Framework.Interfaces.CompareOperation.Contains
                Return CriteriaPropertySymbol & " Like %@0%"
            Case Framework.Interfaces.CompareOperation.DoesNotContain
                Return CriteriaPropertySymbol & " NOT Like %@0%"
            Case Framework.Interfaces.CompareOperation.DoesNotEqual
                Return CriteriaPropertySymbol & " <> " & CriteriaValueSymbol
            Case Framework.Interfaces.CompareOperation.Equals
                Return CriteriaPropertySymbol & " =  " & CriteriaValueSymbol
            Case Framework.Interfaces.CompareOperation.GreaterThan
                Return CriteriaPropertySymbol & " >  " & CriteriaValueSymbol
            Case Framework.Interfaces.CompareOperation.GreaterOrEqual
                Return CriteriaPropertySymbol & " >=  " & CriteriaValueSymbol
            Case Framework.Interfaces.CompareOperation.LessThan
                Return CriteriaPropertySymbol & " <  " & CriteriaValueSymbol
            Case Framework.Interfaces.CompareOperation.LessOrEqual
                Return CriteriaPropertySymbol & " <=  " & CriteriaValueSymbol
            Case Else
                Return String.Empty
        End Select
    End Function


    ''' <summary>
    ''' The result depends only on the operation: Contains, Equals, GreaterOrEqual and LessOrEqual
    ''' test IS NULL, and every other operation tests IS NOT NULL. The incoming text is replaced,
    ''' not extended.
    ''' </summary>
    Private Function HandleDBNull(ByVal compareOperation As Framework.Interfaces.CompareOperation, ByVal compareOperationString As String) As String
        If compareOperation = Framework.Interfaces.CompareOperation.Contains _
                           OrElse compareOperation = Framework.Interfaces.CompareOperation.Equals _
                           OrElse compareOperation = Framework.Interfaces.CompareOperation.GreaterOrEqual _
                           OrElse compareOperation = Framework.Interfaces.CompareOperation.LessOrEqual Then
            Return CriteriaPropertySymbol & " IS NULL"
        Else
            Return CriteriaPropertySymbol & " IS NOT NULL"
        End If
    End Function
#End Region

End Class

End Namespace
