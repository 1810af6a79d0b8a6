Namespace UninstallWizard.Views
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CleanupOptionsView
    Inherits Pelvera.Office.Application.UI.FormView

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
        Me.CleanupWorkerFilesOption = New System.Windows.Forms.CheckBox()
        Me.CleanupTasksLabel = New System.Windows.Forms.Label()
        Me.CleanupExportedReportsOption = New System.Windows.Forms.CheckBox()
        Me.CleanupExportedReportsLabel = New System.Windows.Forms.Label()
        Me.UninstallProductOption = New System.Windows.Forms.CheckBox()
        Me.UninstallProductLabel = New System.Windows.Forms.Label()
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CleanupWorkerFilesOption
        '
        Me.CleanupWorkerFilesOption.AutoSize = True
        Me.CleanupWorkerFilesOption.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CleanupWorkerFilesOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CleanupWorkerFilesOption.Location = New System.Drawing.Point(15, 3)
        Me.CleanupWorkerFilesOption.Name = "CleanupWorkerFilesOption"
        Me.CleanupWorkerFilesOption.Size = New System.Drawing.Size(351, 18)
        Me.CleanupWorkerFilesOption.TabIndex = 0
        Me.CleanupWorkerFilesOption.Text = "Cleanup Power Reports &tasks and their history instances"
        Me.CleanupWorkerFilesOption.UseVisualStyleBackColor = True
        '
        'CleanupTasksLabel
        '
        Me.CleanupTasksLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CleanupTasksLabel.Location = New System.Drawing.Point(31, 23)
        Me.CleanupTasksLabel.Name = "Label1"
        Me.CleanupTasksLabel.Size = New System.Drawing.Size(497, 31)
        Me.CleanupTasksLabel.TabIndex = 1
        Me.CleanupTasksLabel.Text = "Cleanup all Power Report tasks and task history information maintained by SharePo" & _
            "int Farm Reporter, including folders such as Power Reports and Log." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'CleanupExportedReportsOption
        '
        Me.CleanupExportedReportsOption.AutoSize = True
        Me.CleanupExportedReportsOption.Enabled = False
        Me.CleanupExportedReportsOption.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CleanupExportedReportsOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CleanupExportedReportsOption.Location = New System.Drawing.Point(15, 146)
        Me.CleanupExportedReportsOption.Name = "CleanupExportedPowerReportsOption"
        Me.CleanupExportedReportsOption.Size = New System.Drawing.Size(218, 18)
        Me.CleanupExportedReportsOption.TabIndex = 2
        Me.CleanupExportedReportsOption.Text = "Cleanup &exported Power Reports"
        Me.CleanupExportedReportsOption.UseVisualStyleBackColor = True
        '
        'CleanupExportedReportsLabel
        '
        Me.CleanupExportedReportsLabel.Enabled = False
        Me.CleanupExportedReportsLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CleanupExportedReportsLabel.Location = New System.Drawing.Point(31, 166)
        Me.CleanupExportedReportsLabel.Name = "CleanupExportedPowerReportsLabel"
        Me.CleanupExportedReportsLabel.Size = New System.Drawing.Size(312, 27)
        Me.CleanupExportedReportsLabel.TabIndex = 3
        Me.CleanupExportedReportsLabel.Text = "Cleanup exported Power Reports in the application data folder."
        '
        'UninstallProductOption
        '
        Me.UninstallProductOption.AutoSize = True
        Me.UninstallProductOption.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UninstallProductOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UninstallProductOption.Location = New System.Drawing.Point(15, 74)
        Me.UninstallProductOption.Name = "UninstallProductOption"
        Me.UninstallProductOption.Size = New System.Drawing.Size(297, 18)
        Me.UninstallProductOption.TabIndex = 6
        Me.UninstallProductOption.Text = "Uninstall &SharePoint Farm Reporter application"
        Me.UninstallProductOption.UseVisualStyleBackColor = True
        '
        'UninstallProductLabel
        '
        Me.UninstallProductLabel.AutoSize = True
        Me.UninstallProductLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UninstallProductLabel.Location = New System.Drawing.Point(31, 94)
        Me.UninstallProductLabel.Name = "Label2"
        Me.UninstallProductLabel.Size = New System.Drawing.Size(463, 13)
        Me.UninstallProductLabel.TabIndex = 7
        Me.UninstallProductLabel.Text = "Remove all application files and uninstall SharePoint Farm Reporter application f" & _
            "rom the machine."
        '
        'CleanupOptionsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.UninstallProductOption)
        Me.Controls.Add(Me.UninstallProductLabel)
        Me.Controls.Add(Me.CleanupWorkerFilesOption)
        Me.Controls.Add(Me.CleanupTasksLabel)
        Me.Controls.Add(Me.CleanupExportedReportsLabel)
        Me.Controls.Add(Me.CleanupExportedReportsOption)
        Me.Description = "Cleaning up the information based on your selection"
        Me.Name = "CleanupOptionsView"
        Me.Size = New System.Drawing.Size(582, 247)
        Me.Title = "Cleanup Options"
        CType(Me.FormViewError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CleanupExportedReportsLabel As System.Windows.Forms.Label
    Friend WithEvents CleanupWorkerFilesOption As System.Windows.Forms.CheckBox
    Friend WithEvents CleanupTasksLabel As System.Windows.Forms.Label
    Friend WithEvents CleanupExportedReportsOption As System.Windows.Forms.CheckBox
    Friend WithEvents UninstallProductOption As System.Windows.Forms.CheckBox
    Friend WithEvents UninstallProductLabel As System.Windows.Forms.Label
End Class
End Namespace
