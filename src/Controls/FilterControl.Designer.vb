Imports System.Windows.Forms

Namespace Controls
    Partial Class FilterControl
        Inherits ContextMenuStrip

        'Designer specific code.
        Friend WithEvents ToolStripMenuItemDescription As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilter As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterEquals As ToolStripMenuItem
        Friend WithEvents ToolStripTextBoxSearchCriteria As ToolStripTextBox
        Friend WithEvents ToolStripMenuItemSearch As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemSearchEquals As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterDoesNotEqual As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterGreater As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterGreaterOrEqual As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterLess As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterLessOrEqual As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterContains As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemFilterDoesNotContain As ToolStripMenuItem
        Friend WithEvents ToolStripMenuItemRemoveFilter As ToolStripMenuItem
        Friend WithEvents ToolStripSeparator1 As ToolStripSeparator

        Private Sub InitializeComponent()
            Me.ToolStripMenuItemDescription = New ToolStripMenuItem
            Me.ToolStripMenuItemFilter = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterEquals = New ToolStripMenuItem
            Me.ToolStripTextBoxSearchCriteria = New ToolStripTextBox
            Me.ToolStripMenuItemSearch = New ToolStripMenuItem
            Me.ToolStripMenuItemSearchEquals = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterDoesNotEqual = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterGreater = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterGreaterOrEqual = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterLess = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterLessOrEqual = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterContains = New ToolStripMenuItem
            Me.ToolStripMenuItemFilterDoesNotContain = New ToolStripMenuItem
            Me.ToolStripMenuItemRemoveFilter = New ToolStripMenuItem
            Me.ToolStripSeparator1 = New ToolStripSeparator
            Me.Items.AddRange(New ToolStripItem() _
                {Me.ToolStripMenuItemDescription, _
                 Me.ToolStripTextBoxSearchCriteria, _
                 Me.ToolStripMenuItemRemoveFilter, _
                 Me.ToolStripSeparator1, _
                 Me.ToolStripMenuItemFilter, _
                 Me.ToolStripMenuItemSearch})
            Me.Name = "ContextMenuStrip1"
            Me.Size = New System.Drawing.Size(161, 73)
            '
            'Description ToolStripMenuItem
            '
            Me.ToolStripMenuItemDescription.Name = "ToolStripMenuItemDescription"
            Me.ToolStripMenuItemDescription.Size = New System.Drawing.Size(237, 22)
            Me.ToolStripMenuItemDescription.Text = "ToolStripMenuItemDescription"
            Me.ToolStripMenuItemDescription.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)
            Me.ToolStripMenuItemDescription.Enabled = False
            '
            'Remove Filter menu item
            '
            Me.ToolStripMenuItemRemoveFilter.Name = "ToolStripMenuItemRemoveFilter"
            Me.ToolStripMenuItemRemoveFilter.Size = New System.Drawing.Size(248, 22)
            Me.ToolStripMenuItemRemoveFilter.Text = "Remove filter"
            Me.ToolStripMenuItemRemoveFilter.Image = My.Resources.filter_delete_icon
            '
            'ToolStripSeparator1
            '
            Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
            Me.ToolStripSeparator1.Size = New System.Drawing.Size(245, 6)
            '
            'Filter items
            '
            Me.ToolStripMenuItemFilter.DropDownItems.AddRange(New ToolStripItem() _
                {Me.ToolStripMenuItemFilterEquals, _
                 Me.ToolStripMenuItemFilterDoesNotEqual, _
                 Me.ToolStripMenuItemFilterContains, _
                 Me.ToolStripMenuItemFilterDoesNotContain, _
                 Me.ToolStripMenuItemFilterGreater, _
                 Me.ToolStripMenuItemFilterGreaterOrEqual, _
                 Me.ToolStripMenuItemFilterLess, _
                 Me.ToolStripMenuItemFilterLessOrEqual})
            Me.ToolStripMenuItemFilter.Name = "ToolStripMenuItemFilter"
            Me.ToolStripMenuItemFilter.Size = New System.Drawing.Size(160, 22)
            Me.ToolStripMenuItemFilter.Text = "Filter"
            Me.ToolStripMenuItemFilter.Image = My.Resources.filter_add_icon
            '
            'Filter equals
            '
            Me.ToolStripMenuItemFilterEquals.Name = "ToolStripMenuItemFilterEquals"
            Me.ToolStripMenuItemFilterEquals.Size = New System.Drawing.Size(152, 22)
            Me.ToolStripMenuItemFilterEquals.Text = "Equals"
            '
            'UserTextBox
            '
            Me.ToolStripTextBoxSearchCriteria.BackColor = System.Drawing.Color.Yellow
            Me.ToolStripTextBoxSearchCriteria.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Me.ToolStripTextBoxSearchCriteria.Name = "ToolStripTextBoxSearchCriteria"
            Me.ToolStripTextBoxSearchCriteria.Size = New System.Drawing.Size(180, 23)
            Me.ToolStripTextBoxSearchCriteria.Text = String.Empty

            'Search
            Me.ToolStripMenuItemSearch.DropDownItems.AddRange(New ToolStripItem() {Me.ToolStripMenuItemSearchEquals})
            Me.ToolStripMenuItemSearch.Name = "ToolStripMenuItemSearch"
            Me.ToolStripMenuItemSearch.Size = New System.Drawing.Size(160, 22)
            Me.ToolStripMenuItemSearch.Tag = "SearchSearchSearch"
            Me.ToolStripMenuItemSearch.Text = "Search"
            Me.ToolStripMenuItemSearch.Image = My.Resources.Search_icon
            Me.ToolStripMenuItemSearch.Visible = False
            '
            'ToolStripMenuItemSearchEquals
            '
            Me.ToolStripMenuItemSearchEquals.Name = "ToolStripMenuItemSearchEquals"
            Me.ToolStripMenuItemSearchEquals.Size = New System.Drawing.Size(152, 22)
            Me.ToolStripMenuItemSearchEquals.Text = "Equals"
            Me.ToolStripMenuItemSearchEquals.Visible = False
            '
            'ToolStripMenuItemFilterDoesNotEqual
            '
            Me.ToolStripMenuItemFilterDoesNotEqual.Name = "ToolStripMenuItemFilterDoesNotEqual"
            Me.ToolStripMenuItemFilterDoesNotEqual.Size = New System.Drawing.Size(164, 22)
            Me.ToolStripMenuItemFilterDoesNotEqual.Text = "Does not equal"
            '
            'Greater ToolStripMenuItem
            '
            Me.ToolStripMenuItemFilterGreater.Name = "ToolStripMenuItemFilterGreater"
            Me.ToolStripMenuItemFilterGreater.Size = New System.Drawing.Size(158, 22)
            Me.ToolStripMenuItemFilterGreater.Text = "Greater"
            '
            'ToolStripMenuItemFilterGreaterOrEqual
            '
            Me.ToolStripMenuItemFilterGreaterOrEqual.Name = "ToolStripMenuItemFilterGreaterOrEqual"
            Me.ToolStripMenuItemFilterGreaterOrEqual.Size = New System.Drawing.Size(158, 22)
            Me.ToolStripMenuItemFilterGreaterOrEqual.Text = "Greater or equal"
            '
            'Less Than ToolStripMenuItem
            '
            Me.ToolStripMenuItemFilterLess.Name = "ToolStripMenuItemFilterLess"
            Me.ToolStripMenuItemFilterLess.Size = New System.Drawing.Size(158, 22)
            Me.ToolStripMenuItemFilterLess.Text = "Less"
            '
            'ToolStripMenuItemFilterLessOrEqual
            '
            Me.ToolStripMenuItemFilterLessOrEqual.Name = "ToolStripMenuItemFilterLessOrEqual"
            Me.ToolStripMenuItemFilterLessOrEqual.Size = New System.Drawing.Size(158, 22)
            Me.ToolStripMenuItemFilterLessOrEqual.Text = "Less or equal"
            '
            'ToolStripMenuItemFilterContains
            '
            Me.ToolStripMenuItemFilterContains.Name = "ToolStripMenuItemFilterContains"
            Me.ToolStripMenuItemFilterContains.Size = New System.Drawing.Size(152, 22)
            Me.ToolStripMenuItemFilterContains.Text = "Contains"
            '
            'ToolStripMenuItemFilterDoesNotContain
            '
            Me.ToolStripMenuItemFilterDoesNotContain.Name = "ToolStripMenuItemFilterDoesNotContain"
            Me.ToolStripMenuItemFilterDoesNotContain.Size = New System.Drawing.Size(152, 22)
            Me.ToolStripMenuItemFilterDoesNotContain.Text = "Does not contain"

        End Sub
        'End designer specific code.

    End Class 'FilterControl
End Namespace 'Framework.Controls
