Imports System.ComponentModel
Imports Framework.BusinessObjectLayer.Security
Imports Framework.Controls
Imports Framework.Helper

Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The grid, the find strip and the filter menu all bind to this list through _Source, so
    ''' finding, filtering and the grid's current row stay in step.
    ''' </summary>
    Private ReadOnly _People As New PersonList()
    Private ReadOnly _Source As New BindingSource()
    Private ReadOnly _Grid As New DataGridView With {.Dock = DockStyle.Fill}
    Private ReadOnly _FindStrip As New FindStrip With {.Dock = DockStyle.Top}
    Private ReadOnly _FilterControl As New FilterControl()
    Private ReadOnly _State As New Label With {.Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "People"
        Size = New System.Drawing.Size(640, 400)

        ' The user's roles and the rules that the checks below read.
        AuthorizationManager.AuthorizationRules = New List(Of Rule) From {
            New Rule("Person", "Clerk", PermissionType.Update),
            New Rule("Person", "Manager", PermissionType.Delete)}
        AuthorizationUser.Roles = New List(Of Role) From {New Role("Clerk"), New Role("Manager")}

        Dim portal As New Framework.DataPortal.DataPortal("Framework")
        ' This is a plain text query without parameters, and ORDER BY id fixes the order in which
        ' the rows are added.
        Dim table = portal.ExecuteQuery(Of SearchAndFilterableDataTable)("SELECT id, name, age, born FROM person ORDER BY id", CommandType.Text)
        For Each row As DataRow In table.Rows
            ' Each row goes in through AddNew and then Fill, as the tests load lists, so each
            ' Person ends up Unchanged rather than Added.
            DirectCast(CType(_People, IBindingList).AddNew(), Person).Fill(row)
        Next
        ' The handler is attached only after loading, so the load raises no label updates; the
        ' call at the end of the constructor sets the first text instead.
        AddHandler _People.StateChanged, AddressOf ShowState

        _Source.DataSource = _People
        _Grid.DataSource = _Source
        ' This is read once, here: the grid lets users delete rows only if the current roles may
        ' delete a Person.
        _Grid.AllowUserToDeleteRows = AuthorizationManager.CanDelete(GetType(Person))
        _FindStrip.BindingSource = _Source
        _FilterControl.BindingSource = _Source
        AddHandler _FindStrip.ItemFound, Sub(sender, e) _Source.Position = e.Index
        AddHandler _FindStrip.ItemNotFound, Sub(message) _State.Text = message
        AddHandler _Grid.ColumnHeaderMouseClick, AddressOf OpenFilter

        ' The grid comes first in the collection, so it docks last and fills the space left by the
        ' strip on top and the label at the bottom.
        Controls.AddRange(New Control() {_Grid, _FindStrip, _State})
        ShowState(_People.EntityState, _People.IsValid)
    End Sub

    Private Sub ShowState(state As Framework.BusinessObjectLayer.BusinessObjects.EntityStateEnum, isValid As Boolean)
        _State.Text = "People: " & state.ToString() & If(isValid, ", valid", ", not valid")
    End Sub

    Private Sub OpenFilter(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        Dim column = _Grid.Columns(e.ColumnIndex)
        _FilterControl.Show(column.DataPropertyName, column.ValueType, Nothing, _Grid, _Grid.PointToClient(Cursor.Position))
    End Sub
End Class
