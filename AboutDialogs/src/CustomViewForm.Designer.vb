<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomViewForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CustomViewForm))
        Me.TopPanel = New System.Windows.Forms.Panel
        Me.HeaderLabel = New System.Windows.Forms.Label
        Me.HeaderDescLabel = New System.Windows.Forms.Label
        Me.PageIconBox = New System.Windows.Forms.PictureBox
        Me.HeaderPictureBox = New System.Windows.Forms.PictureBox
        Me.CloseButton = New System.Windows.Forms.Button
        Me.OkButton = New System.Windows.Forms.Button
        Me.BottomSeparator = New System.Windows.Forms.GroupBox
        Me.FieldsTreeView = New System.Windows.Forms.TreeView
        Me.SelectAllCheckBox = New System.Windows.Forms.CheckBox
        Me.TopSeparator = New System.Windows.Forms.GroupBox
        Me.TopPanel.SuspendLayout()
        CType(Me.PageIconBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HeaderPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TopPanel
        '
        Me.TopPanel.Controls.Add(Me.HeaderLabel)
        Me.TopPanel.Controls.Add(Me.HeaderDescLabel)
        Me.TopPanel.Controls.Add(Me.PageIconBox)
        Me.TopPanel.Controls.Add(Me.HeaderPictureBox)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "TopPanel"
        Me.TopPanel.Size = New System.Drawing.Size(320, 49)
        Me.TopPanel.TabIndex = 31
        '
        'HeaderLabel
        '
        Me.HeaderLabel.AutoSize = True
        Me.HeaderLabel.BackColor = System.Drawing.Color.Lavender
        Me.HeaderLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLabel.Location = New System.Drawing.Point(39, 4)
        Me.HeaderLabel.Name = "lblHeader"
        Me.HeaderLabel.Size = New System.Drawing.Size(127, 13)
        Me.HeaderLabel.TabIndex = 6
        Me.HeaderLabel.Text = "Customize the report"
        '
        'HeaderDescLabel
        '
        Me.HeaderDescLabel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.HeaderDescLabel.Location = New System.Drawing.Point(44, 17)
        Me.HeaderDescLabel.Name = "lblHeaderDesc"
        Me.HeaderDescLabel.Size = New System.Drawing.Size(270, 27)
        Me.HeaderDescLabel.TabIndex = 7
        Me.HeaderDescLabel.Text = "Select the fields to view in the report. Mandatory fields appear in blue."
        '
        'PageIconBox
        '
        Me.PageIconBox.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PageIconBox.Image = CType(resources.GetObject("PicPageIcon.Image"), System.Drawing.Image)
        Me.PageIconBox.Location = New System.Drawing.Point(8, 8)
        Me.PageIconBox.Name = "PicPageIcon"
        Me.PageIconBox.Size = New System.Drawing.Size(29, 32)
        Me.PageIconBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PageIconBox.TabIndex = 3
        Me.PageIconBox.TabStop = False
        '
        'HeaderPictureBox
        '
        Me.HeaderPictureBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderPictureBox.Image = CType(resources.GetObject("PicHeader.Image"), System.Drawing.Image)
        Me.HeaderPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPictureBox.Name = "PicHeader"
        Me.HeaderPictureBox.Size = New System.Drawing.Size(320, 49)
        Me.HeaderPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.HeaderPictureBox.TabIndex = 1
        Me.HeaderPictureBox.TabStop = False
        '
        'CloseButton
        '
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(239, 309)
        Me.CloseButton.Name = "cmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(75, 24)
        Me.CloseButton.TabIndex = 35
        Me.CloseButton.Text = "&Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(158, 309)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(75, 24)
        Me.OkButton.TabIndex = 34
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'BottomSeparator
        '
        Me.BottomSeparator.Location = New System.Drawing.Point(-2, 295)
        Me.BottomSeparator.Name = "grpSeperatorBottom"
        Me.BottomSeparator.Size = New System.Drawing.Size(405, 8)
        Me.BottomSeparator.TabIndex = 36
        Me.BottomSeparator.TabStop = False
        '
        'FieldsTreeView
        '
        Me.FieldsTreeView.CheckBoxes = True
        Me.FieldsTreeView.Indent = 20
        Me.FieldsTreeView.ItemHeight = 19
        Me.FieldsTreeView.Location = New System.Drawing.Point(3, 57)
        Me.FieldsTreeView.Name = "FieldsTreeView"
        Me.FieldsTreeView.ShowPlusMinus = False
        Me.FieldsTreeView.ShowRootLines = False
        Me.FieldsTreeView.Size = New System.Drawing.Size(314, 239)
        Me.FieldsTreeView.TabIndex = 39
        '
        'SelectAllCheckBox
        '
        Me.SelectAllCheckBox.AutoSize = True
        Me.SelectAllCheckBox.Location = New System.Drawing.Point(5, 314)
        Me.SelectAllCheckBox.Name = "chkSelect"
        Me.SelectAllCheckBox.Size = New System.Drawing.Size(70, 17)
        Me.SelectAllCheckBox.TabIndex = 40
        Me.SelectAllCheckBox.Text = "Select &All"
        Me.SelectAllCheckBox.UseVisualStyleBackColor = True
        '
        'TopSeparator
        '
        Me.TopSeparator.Location = New System.Drawing.Point(-39, 46)
        Me.TopSeparator.Name = "grpSeperatorTop"
        Me.TopSeparator.Size = New System.Drawing.Size(399, 8)
        Me.TopSeparator.TabIndex = 41
        Me.TopSeparator.TabStop = False
        '
        'CustomViewForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(320, 336)
        Me.Controls.Add(Me.SelectAllCheckBox)
        Me.Controls.Add(Me.FieldsTreeView)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.TopPanel)
        Me.Controls.Add(Me.BottomSeparator)
        Me.Controls.Add(Me.TopSeparator)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Customize"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Custom View"
        Me.TopPanel.ResumeLayout(False)
        Me.TopPanel.PerformLayout()
        CType(Me.PageIconBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HeaderPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderDescLabel As System.Windows.Forms.Label
    Friend WithEvents PageIconBox As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents BottomSeparator As System.Windows.Forms.GroupBox
    Friend WithEvents FieldsTreeView As System.Windows.Forms.TreeView
    Friend WithEvents SelectAllCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents TopSeparator As System.Windows.Forms.GroupBox
End Class
