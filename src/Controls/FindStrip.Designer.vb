Namespace Controls
	Partial Class FindStrip
		Inherits System.Windows.Forms.ToolStrip

		Private ToolStripButtonFind As System.Windows.Forms.ToolStripButton
		Private ToolStripTextBoxFindText As System.Windows.Forms.ToolStripTextBox
		Private ToolStripLabelFindText As System.Windows.Forms.ToolStripLabel
		Private ToolStripComboBoxFindIn As System.Windows.Forms.ToolStripComboBox
		Private ToolStripLabelFindIn As System.Windows.Forms.ToolStripLabel

		'NOTE: The following procedure is required by the Component Designer
		'It can be modified using the Component Designer.  Do not modify it
		'using the code editor.
		Private Sub InitializeComponent()
			Me.ToolStripLabelFindText = New System.Windows.Forms.ToolStripLabel
			Me.ToolStripTextBoxFindText = New System.Windows.Forms.ToolStripTextBox
			Me.ToolStripTextBoxFindText.BackColor = Drawing.Color.Yellow
			Me.ToolStripTextBoxFindText.BorderStyle = BorderStyle.FixedSingle
			Me.ToolStripLabelFindIn = New System.Windows.Forms.ToolStripLabel
			Me.ToolStripComboBoxFindIn = New System.Windows.Forms.ToolStripComboBox
			Me.ToolStripButtonFind = New System.Windows.Forms.ToolStripButton
			Me.SuspendLayout()
			'
			'ToolStripLabelFindText
			'
			Me.ToolStripLabelFindText.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
			Me.ToolStripLabelFindText.Name = "ToolStripLabelFindText"
			Me.ToolStripLabelFindText.Text = "Look for:"
			'
			'ToolStripTextBoxFindText
			'
			Me.ToolStripTextBoxFindText.Name = "ToolStripTextBoxFindText"
			Me.ToolStripTextBoxFindText.Size = New System.Drawing.Size(150, 25)
			Me.ToolStripTextBoxFindText.TextBox.MinimumSize = New System.Drawing.Size(150, 0)
			'
			'ToolStripLabelFindIn
			'
			Me.ToolStripLabelFindIn.Name = "ToolStripLabelFindIn"
			Me.ToolStripLabelFindIn.Text = "Search in:"
			'
			'ToolStripComboBoxFindIn
			'
			Me.ToolStripComboBoxFindIn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
			Me.ToolStripComboBoxFindIn.Name = "ToolStripComboBoxFindIn"
			Me.ToolStripComboBoxFindIn.Size = New System.Drawing.Size(100, 25)
			'
			'toolStripButtonFind
			'
			Me.ToolStripButtonFind.Name = "ToolStripButtonFind"
			Me.ToolStripButtonFind.DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.Image
			Me.ToolStripButtonFind.Image = My.Resources.Search_icon
			Me.ToolStripButtonFind.BackColor = Drawing.Color.LightBlue
			AddHandler Me.ToolStripButtonFind.Click, AddressOf Me.toolStripButtonFind_Click
			'
			'FindStrip
			'
			Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabelFindText, Me.ToolStripTextBoxFindText, Me.ToolStripLabelFindIn, Me.ToolStripComboBoxFindIn, Me.ToolStripButtonFind})
			Me.ResumeLayout()
			Me.PerformLayout()
		End Sub

	End Class
End Namespace
