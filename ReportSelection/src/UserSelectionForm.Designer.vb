<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserSelectionForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserSelectionForm))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.ButtonsPanel = New System.Windows.Forms.Panel
        Me.SelectAllCheckBox = New System.Windows.Forms.CheckBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.RemoveButton = New System.Windows.Forms.Button
        Me.DescriptionPanel = New System.Windows.Forms.Panel
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.PageIconPicture = New System.Windows.Forms.PictureBox
        Me.HeaderDescLabel = New System.Windows.Forms.Label
        Me.HeaderPicture = New System.Windows.Forms.PictureBox
        Me.GridPanel = New System.Windows.Forms.Panel
        Me.UserGrid = New System.Windows.Forms.DataGridView
        Me.SelectColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.GridPictureBox = New System.Windows.Forms.PictureBox
        Me.AllUsersRadio = New System.Windows.Forms.RadioButton
        Me.SelectedUsersRadio = New System.Windows.Forms.RadioButton
        Me.LoadUsersButton = New System.Windows.Forms.Button
        Me.UserSelectionTextBox = New System.Windows.Forms.TextBox
        Me.AddUserButton = New System.Windows.Forms.Button
        Me.SelectedUserPanel = New System.Windows.Forms.Panel
        Me.Label1 = New System.Windows.Forms.Label
        Me.ButtonsPanel.SuspendLayout()
        Me.DescriptionPanel.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PageIconPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GridPanel.SuspendLayout()
        CType(Me.UserGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SelectedUserPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonsPanel
        '
        Me.ButtonsPanel.Controls.Add(Me.SelectAllCheckBox)
        Me.ButtonsPanel.Controls.Add(Me.OkButton)
        Me.ButtonsPanel.Controls.Add(Me.CancelButton)
        Me.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonsPanel.Location = New System.Drawing.Point(0, 290)
        Me.ButtonsPanel.Name = "pnlButtons"
        Me.ButtonsPanel.Size = New System.Drawing.Size(581, 33)
        Me.ButtonsPanel.TabIndex = 7
        '
        'SelectAllCheckBox
        '
        Me.SelectAllCheckBox.AutoSize = True
        Me.SelectAllCheckBox.Location = New System.Drawing.Point(56, 0)
        Me.SelectAllCheckBox.Name = "SelectAllCheckBox"
        Me.SelectAllCheckBox.Size = New System.Drawing.Size(69, 17)
        Me.SelectAllCheckBox.TabIndex = 2
        Me.SelectAllCheckBox.Text = "Selec&t all"
        Me.SelectAllCheckBox.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.Location = New System.Drawing.Point(418, 4)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 2
        Me.OkButton.Text = "&OK"
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(499, 4)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 3
        Me.CancelButton.Text = "&Cancel"
        '
        'RemoveButton
        '
        Me.RemoveButton.Enabled = False
        Me.RemoveButton.Location = New System.Drawing.Point(487, 116)
        Me.RemoveButton.Name = "cmdRemove"
        Me.RemoveButton.Size = New System.Drawing.Size(72, 23)
        Me.RemoveButton.TabIndex = 13
        Me.RemoveButton.Text = "&Remove"
        '
        'DescriptionPanel
        '
        Me.DescriptionPanel.Controls.Add(Me.PictureBox2)
        Me.DescriptionPanel.Controls.Add(Me.PictureBox1)
        Me.DescriptionPanel.Controls.Add(Me.PageIconPicture)
        Me.DescriptionPanel.Controls.Add(Me.HeaderDescLabel)
        Me.DescriptionPanel.Controls.Add(Me.HeaderPicture)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionPanel.Name = "pnlDescription"
        Me.DescriptionPanel.Size = New System.Drawing.Size(581, 44)
        Me.DescriptionPanel.TabIndex = 6
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.SystemColors.Window
        Me.PictureBox2.Image = My.Resources.Resources.checkPermission
        Me.PictureBox2.Location = New System.Drawing.Point(6, 8)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(31, 32)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox2.TabIndex = 20
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.checkPermission
        Me.PictureBox1.Location = New System.Drawing.Point(7, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(31, 32)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'PageIconPicture
        '
        Me.PageIconPicture.Image = My.Resources.Resources.Un
        Me.PageIconPicture.Location = New System.Drawing.Point(6, 8)
        Me.PageIconPicture.Name = "PicPageIcon"
        Me.PageIconPicture.Size = New System.Drawing.Size(31, 28)
        Me.PageIconPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PageIconPicture.TabIndex = 7
        Me.PageIconPicture.TabStop = False
        '
        'HeaderDescLabel
        '
        Me.HeaderDescLabel.AutoSize = True
        Me.HeaderDescLabel.BackColor = System.Drawing.Color.White
        Me.HeaderDescLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.HeaderDescLabel.Location = New System.Drawing.Point(48, 8)
        Me.HeaderDescLabel.Name = "lblHeaderDesc"
        Me.HeaderDescLabel.Size = New System.Drawing.Size(531, 30)
        Me.HeaderDescLabel.TabIndex = 6
        Me.HeaderDescLabel.Text = resources.GetString("lblHeaderDesc.Text")
        Me.HeaderDescLabel.UseCompatibleTextRendering = True
        '
        'HeaderPicture
        '
        Me.HeaderPicture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderPicture.Image = CType(resources.GetObject("PicHeader.Image"), System.Drawing.Image)
        Me.HeaderPicture.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPicture.Name = "PicHeader"
        Me.HeaderPicture.Size = New System.Drawing.Size(581, 44)
        Me.HeaderPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.HeaderPicture.TabIndex = 3
        Me.HeaderPicture.TabStop = False
        '
        'GridPanel
        '
        Me.GridPanel.Controls.Add(Me.UserGrid)
        Me.GridPanel.Controls.Add(Me.GridPictureBox)
        Me.GridPanel.Location = New System.Drawing.Point(52, 116)
        Me.GridPanel.Name = "GridPanel"
        Me.GridPanel.Size = New System.Drawing.Size(425, 169)
        Me.GridPanel.TabIndex = 2
        '
        'UserGrid
        '
        Me.UserGrid.AllowUserToAddRows = False
        Me.UserGrid.AllowUserToDeleteRows = False
        Me.UserGrid.AllowUserToResizeRows = False
        Me.UserGrid.BackgroundColor = System.Drawing.SystemColors.ButtonHighlight
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UserGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.UserGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.UserGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.SelectColumn})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.UserGrid.DefaultCellStyle = DataGridViewCellStyle2
        Me.UserGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserGrid.Location = New System.Drawing.Point(0, 0)
        Me.UserGrid.Name = "UserSelectionDataGridView"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UserGrid.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.UserGrid.RowHeadersVisible = False
        Me.UserGrid.Size = New System.Drawing.Size(425, 169)
        Me.UserGrid.TabIndex = 0
        '
        'SelectColumn
        '
        Me.SelectColumn.HeaderText = ""
        Me.SelectColumn.Name = "Column1"
        Me.SelectColumn.Width = 25
        '
        'GridPictureBox
        '
        Me.GridPictureBox.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.GridPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.GridPictureBox.Name = "GridPictureBox"
        Me.GridPictureBox.Size = New System.Drawing.Size(425, 168)
        Me.GridPictureBox.TabIndex = 1
        Me.GridPictureBox.TabStop = False
        '
        'AllUsersRadio
        '
        Me.AllUsersRadio.AutoSize = True
        Me.AllUsersRadio.Checked = True
        Me.AllUsersRadio.Location = New System.Drawing.Point(23, 50)
        Me.AllUsersRadio.Name = "AllUsersRadioButton"
        Me.AllUsersRadio.Size = New System.Drawing.Size(101, 17)
        Me.AllUsersRadio.TabIndex = 16
        Me.AllUsersRadio.TabStop = True
        Me.AllUsersRadio.Text = "&All users/groups"
        Me.AllUsersRadio.UseVisualStyleBackColor = True
        '
        'SelectedUsersRadio
        '
        Me.SelectedUsersRadio.AutoSize = True
        Me.SelectedUsersRadio.Location = New System.Drawing.Point(23, 74)
        Me.SelectedUsersRadio.Name = "SelecteduserRadioButton"
        Me.SelectedUsersRadio.Size = New System.Drawing.Size(132, 17)
        Me.SelectedUsersRadio.TabIndex = 17
        Me.SelectedUsersRadio.TabStop = True
        Me.SelectedUsersRadio.Text = "&Selected users/groups"
        Me.SelectedUsersRadio.UseVisualStyleBackColor = True
        '
        'LoadUsersButton
        '
        Me.LoadUsersButton.Location = New System.Drawing.Point(311, 20)
        Me.LoadUsersButton.Name = "LoadusersButton"
        Me.LoadUsersButton.Size = New System.Drawing.Size(110, 23)
        Me.LoadUsersButton.TabIndex = 15
        Me.LoadUsersButton.Text = "&Load users/groups"
        Me.LoadUsersButton.UseVisualStyleBackColor = True
        '
        'UserSelectionTextBox
        '
        Me.UserSelectionTextBox.Location = New System.Drawing.Point(3, 23)
        Me.UserSelectionTextBox.Name = "UserSelectionTextBox"
        Me.UserSelectionTextBox.Size = New System.Drawing.Size(236, 20)
        Me.UserSelectionTextBox.TabIndex = 11
        '
        'AddUserButton
        '
        Me.AddUserButton.Location = New System.Drawing.Point(246, 20)
        Me.AddUserButton.Name = "AddUserButton"
        Me.AddUserButton.Size = New System.Drawing.Size(57, 23)
        Me.AddUserButton.TabIndex = 15
        Me.AddUserButton.Text = "A&dd"
        Me.AddUserButton.UseVisualStyleBackColor = True
        '
        'SelectedUserPanel
        '
        Me.SelectedUserPanel.Controls.Add(Me.UserSelectionTextBox)
        Me.SelectedUserPanel.Controls.Add(Me.AddUserButton)
        Me.SelectedUserPanel.Controls.Add(Me.LoadUsersButton)
        Me.SelectedUserPanel.Location = New System.Drawing.Point(155, 50)
        Me.SelectedUserPanel.Name = "SelectedUserPanel"
        Me.SelectedUserPanel.Size = New System.Drawing.Size(430, 45)
        Me.SelectedUserPanel.TabIndex = 18
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(160, 96)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(171, 13)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "e.g. <DomainName>\<UserName>"
        '
        'UserSelectionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(581, 323)
        Me.Controls.Add(Me.RemoveButton)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SelectedUserPanel)
        Me.Controls.Add(Me.GridPanel)
        Me.Controls.Add(Me.ButtonsPanel)
        Me.Controls.Add(Me.SelectedUsersRadio)
        Me.Controls.Add(Me.DescriptionPanel)
        Me.Controls.Add(Me.AllUsersRadio)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PRUserSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Users or Groups"
        Me.ButtonsPanel.ResumeLayout(False)
        Me.ButtonsPanel.PerformLayout()
        Me.DescriptionPanel.ResumeLayout(False)
        Me.DescriptionPanel.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PageIconPicture, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GridPanel.ResumeLayout(False)
        CType(Me.UserGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SelectedUserPanel.ResumeLayout(False)
        Me.SelectedUserPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonsPanel As System.Windows.Forms.Panel
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents HeaderPicture As System.Windows.Forms.PictureBox
    Friend WithEvents PageIconPicture As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderDescLabel As System.Windows.Forms.Label
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents GridPanel As System.Windows.Forms.Panel
    Friend WithEvents UserGrid As System.Windows.Forms.DataGridView
    Friend WithEvents GridPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents AllUsersRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SelectedUsersRadio As System.Windows.Forms.RadioButton
    Friend WithEvents AddUserButton As System.Windows.Forms.Button
    Friend WithEvents UserSelectionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LoadUsersButton As System.Windows.Forms.Button
    Friend WithEvents SelectedUserPanel As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SelectAllCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SelectColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
End Class
