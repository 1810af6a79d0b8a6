Option Infer Off
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserCollectionForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserCollectionForm))
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.HeaderSplitter = New System.Windows.Forms.SplitContainer()
        Me.PageIconPicture = New System.Windows.Forms.PictureBox()
        Me.HeaderDescriptionLabel = New System.Windows.Forms.Label()
        Me.HeaderPicture = New System.Windows.Forms.PictureBox()
        Me.BodySplitter = New System.Windows.Forms.SplitContainer()
        Me.UsersDataGridView = New System.Windows.Forms.DataGridView()
        Me.SelectColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.UserCollectionCheckedList = New System.Windows.Forms.CheckedListBox()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.HeaderSplitter.Panel1.SuspendLayout()
        Me.HeaderSplitter.Panel2.SuspendLayout()
        Me.HeaderSplitter.SuspendLayout()
        CType(Me.PageIconPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BodySplitter.Panel1.SuspendLayout()
        Me.BodySplitter.Panel2.SuspendLayout()
        Me.BodySplitter.SuspendLayout()
        CType(Me.UsersDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'HeaderSplitter
        '
        Me.HeaderSplitter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderSplitter.IsSplitterFixed = True
        Me.HeaderSplitter.Location = New System.Drawing.Point(0, 0)
        Me.HeaderSplitter.Name = "SplitContainer1"
        Me.HeaderSplitter.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'HeaderSplitter.Panel1
        '
        Me.HeaderSplitter.Panel1.Controls.Add(Me.PageIconPicture)
        Me.HeaderSplitter.Panel1.Controls.Add(Me.HeaderDescriptionLabel)
        Me.HeaderSplitter.Panel1.Controls.Add(Me.HeaderPicture)
        '
        'HeaderSplitter.Panel2
        '
        Me.HeaderSplitter.Panel2.Controls.Add(Me.BodySplitter)
        Me.HeaderSplitter.Size = New System.Drawing.Size(538, 328)
        Me.HeaderSplitter.SplitterDistance = 55
        Me.HeaderSplitter.TabIndex = 0
        '
        'PageIconPicture
        '
        Me.PageIconPicture.BackColor = System.Drawing.SystemColors.Window
        Me.PageIconPicture.Image = My.Resources.Resources.checkPermission
        Me.PageIconPicture.Location = New System.Drawing.Point(6, 8)
        Me.PageIconPicture.Name = "PicPageIcon"
        Me.PageIconPicture.Size = New System.Drawing.Size(31, 32)
        Me.PageIconPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PageIconPicture.TabIndex = 5
        Me.PageIconPicture.TabStop = False
        '
        'HeaderDescriptionLabel
        '
        Me.HeaderDescriptionLabel.AutoSize = True
        Me.HeaderDescriptionLabel.BackColor = System.Drawing.Color.White
        Me.HeaderDescriptionLabel.Location = New System.Drawing.Point(54, 16)
        Me.HeaderDescriptionLabel.Name = "lblHeaderDesc"
        Me.HeaderDescriptionLabel.Size = New System.Drawing.Size(412, 13)
        Me.HeaderDescriptionLabel.TabIndex = 4
        Me.HeaderDescriptionLabel.Text = "To view effective permissions for users or groups, select the users/groups from t" & _
            "he list."
        '
        'HeaderPicture
        '
        Me.HeaderPicture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderPicture.Image = CType(resources.GetObject("PicHeader.Image"), System.Drawing.Image)
        Me.HeaderPicture.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPicture.Name = "PicHeader"
        Me.HeaderPicture.Size = New System.Drawing.Size(538, 55)
        Me.HeaderPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.HeaderPicture.TabIndex = 2
        Me.HeaderPicture.TabStop = False
        '
        'BodySplitter
        '
        Me.BodySplitter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BodySplitter.IsSplitterFixed = True
        Me.BodySplitter.Location = New System.Drawing.Point(0, 0)
        Me.BodySplitter.Name = "SplitContainer2"
        Me.BodySplitter.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'BodySplitter.Panel1
        '
        Me.BodySplitter.Panel1.Controls.Add(Me.UsersDataGridView)
        Me.BodySplitter.Panel1.Controls.Add(Me.UserCollectionCheckedList)
        '
        'BodySplitter.Panel2
        '
        Me.BodySplitter.Panel2.Controls.Add(Me.CancelButton)
        Me.BodySplitter.Panel2.Controls.Add(Me.OkButton)
        Me.BodySplitter.Size = New System.Drawing.Size(538, 269)
        Me.BodySplitter.SplitterDistance = 238
        Me.BodySplitter.TabIndex = 1
        '
        'UsersDataGridView
        '
        Me.UsersDataGridView.AllowUserToAddRows = False
        Me.UsersDataGridView.AllowUserToDeleteRows = False
        Me.UsersDataGridView.AllowUserToResizeRows = False
        Me.UsersDataGridView.BackgroundColor = System.Drawing.SystemColors.ButtonHighlight
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UsersDataGridView.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.UsersDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.UsersDataGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.SelectColumn})
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.UsersDataGridView.DefaultCellStyle = DataGridViewCellStyle5
        Me.UsersDataGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UsersDataGridView.Location = New System.Drawing.Point(0, 0)
        Me.UsersDataGridView.Name = "UsersDataGridView"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UsersDataGridView.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.UsersDataGridView.RowHeadersVisible = False
        Me.UsersDataGridView.Size = New System.Drawing.Size(538, 238)
        Me.UsersDataGridView.TabIndex = 1
        '
        'SelectColumn
        '
        Me.SelectColumn.HeaderText = ""
        Me.SelectColumn.Name = "Column1"
        Me.SelectColumn.Width = 25
        '
        'UserCollectionCheckedList
        '
        Me.UserCollectionCheckedList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserCollectionCheckedList.FormattingEnabled = True
        Me.UserCollectionCheckedList.Location = New System.Drawing.Point(0, 0)
        Me.UserCollectionCheckedList.Name = "UserCollectionCheckedListBox"
        Me.UserCollectionCheckedList.Size = New System.Drawing.Size(538, 238)
        Me.UserCollectionCheckedList.TabIndex = 0
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(441, 3)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(75, 23)
        Me.CancelButton.TabIndex = 1
        Me.CancelButton.Text = "&Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(363, 3)
        Me.OkButton.Name = "OKButton"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 0
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'UserCollectionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(538, 328)
        Me.Controls.Add(Me.HeaderSplitter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserCollection"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Users or Groups"
        Me.HeaderSplitter.Panel1.ResumeLayout(False)
        Me.HeaderSplitter.Panel1.PerformLayout()
        Me.HeaderSplitter.Panel2.ResumeLayout(False)
        Me.HeaderSplitter.ResumeLayout(False)
        CType(Me.PageIconPicture, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HeaderPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BodySplitter.Panel1.ResumeLayout(False)
        Me.BodySplitter.Panel2.ResumeLayout(False)
        Me.BodySplitter.ResumeLayout(False)
        CType(Me.UsersDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HeaderSplitter As System.Windows.Forms.SplitContainer
    Friend WithEvents BodySplitter As System.Windows.Forms.SplitContainer
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents UserCollectionCheckedList As System.Windows.Forms.CheckedListBox
    Friend WithEvents UsersDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents SelectColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents HeaderPicture As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents PageIconPicture As System.Windows.Forms.PictureBox
End Class
