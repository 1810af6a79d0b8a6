<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskRunnerForm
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TaskRunnerForm))
        Me.StatusGroup = New System.Windows.Forms.GroupBox()
        Me.ReportProgressBar = New System.Windows.Forms.ProgressBar()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.ActionLabel = New System.Windows.Forms.Label()
        Me.ReportLabel = New System.Windows.Forms.Label()
        Me.ReportNameLabel = New System.Windows.Forms.Label()
        Me.StartTimeLabel = New System.Windows.Forms.Label()
        Me.OverallProgressLabel = New System.Windows.Forms.Label()
        Me.OverallProgressBar = New System.Windows.Forms.ProgressBar()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.ElapsedTimeLabel = New System.Windows.Forms.Label()
        Me.TimeLabel = New System.Windows.Forms.Label()
        Me.ElapsedTimer = New System.Windows.Forms.Timer(Me.components)
        Me.StatusGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusGroup
        '
        Me.StatusGroup.Controls.Add(Me.ReportProgressBar)
        Me.StatusGroup.Controls.Add(Me.StatusLabel)
        Me.StatusGroup.Controls.Add(Me.ActionLabel)
        Me.StatusGroup.Controls.Add(Me.ReportLabel)
        Me.StatusGroup.Controls.Add(Me.ReportNameLabel)
        Me.StatusGroup.Location = New System.Drawing.Point(3, 15)
        Me.StatusGroup.Name = "grpStatus"
        Me.StatusGroup.Size = New System.Drawing.Size(563, 92)
        Me.StatusGroup.TabIndex = 0
        Me.StatusGroup.TabStop = False
        '
        'ReportProgressBar
        '
        Me.ReportProgressBar.Location = New System.Drawing.Point(8, 69)
        Me.ReportProgressBar.Name = "pbrReportProgress"
        Me.ReportProgressBar.Size = New System.Drawing.Size(548, 15)
        Me.ReportProgressBar.TabIndex = 2
        '
        'StatusLabel
        '
        Me.StatusLabel.Location = New System.Drawing.Point(88, 34)
        Me.StatusLabel.Name = "lblStatus"
        Me.StatusLabel.Size = New System.Drawing.Size(465, 26)
        Me.StatusLabel.TabIndex = 0
        Me.StatusLabel.Text = "Test"
        '
        'ActionLabel
        '
        Me.ActionLabel.AutoSize = True
        Me.ActionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ActionLabel.Location = New System.Drawing.Point(3, 34)
        Me.ActionLabel.Name = "lblAction"
        Me.ActionLabel.Size = New System.Drawing.Size(46, 13)
        Me.ActionLabel.TabIndex = 0
        Me.ActionLabel.Text = "Action:"
        '
        'ReportLabel
        '
        Me.ReportLabel.AutoSize = True
        Me.ReportLabel.Location = New System.Drawing.Point(90, 12)
        Me.ReportLabel.Name = "lblReport"
        Me.ReportLabel.Size = New System.Drawing.Size(0, 13)
        Me.ReportLabel.TabIndex = 6
        '
        'ReportNameLabel
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameLabel.Location = New System.Drawing.Point(3, 12)
        Me.ReportNameLabel.Name = "lblReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(84, 13)
        Me.ReportNameLabel.TabIndex = 0
        Me.ReportNameLabel.Text = "Report Name:"
        '
        'StartTimeLabel
        '
        Me.StartTimeLabel.AutoSize = True
        Me.StartTimeLabel.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartTimeLabel.Location = New System.Drawing.Point(1, 3)
        Me.StartTimeLabel.Name = "lblStartTime"
        Me.StartTimeLabel.Size = New System.Drawing.Size(76, 13)
        Me.StartTimeLabel.TabIndex = 0
        Me.StartTimeLabel.Text = "Date and Time"
        '
        'OverallProgressLabel
        '
        Me.OverallProgressLabel.AutoSize = True
        Me.OverallProgressLabel.Location = New System.Drawing.Point(1, 110)
        Me.OverallProgressLabel.Name = "lblOverAllProgress"
        Me.OverallProgressLabel.Size = New System.Drawing.Size(90, 13)
        Me.OverallProgressLabel.TabIndex = 0
        Me.OverallProgressLabel.Text = "Overall Progress:"
        '
        'OverallProgressBar
        '
        Me.OverallProgressBar.Location = New System.Drawing.Point(6, 130)
        Me.OverallProgressBar.Name = "pbrOverallStatus"
        Me.OverallProgressBar.Size = New System.Drawing.Size(481, 15)
        Me.OverallProgressBar.TabIndex = 0
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(493, 128)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 21)
        Me.CancelButton.TabIndex = 1
        Me.CancelButton.Text = "&Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'ElapsedTimeLabel
        '
        Me.ElapsedTimeLabel.AutoSize = True
        Me.ElapsedTimeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ElapsedTimeLabel.Location = New System.Drawing.Point(5, 150)
        Me.ElapsedTimeLabel.Name = "ElapsedTimeLabel"
        Me.ElapsedTimeLabel.Size = New System.Drawing.Size(84, 13)
        Me.ElapsedTimeLabel.TabIndex = 20
        Me.ElapsedTimeLabel.Text = "Elapsed Time:"
        '
        'TimeLabel
        '
        Me.TimeLabel.AutoSize = True
        Me.TimeLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TimeLabel.Location = New System.Drawing.Point(93, 150)
        Me.TimeLabel.Name = "TimeLabel"
        Me.TimeLabel.Size = New System.Drawing.Size(67, 13)
        Me.TimeLabel.TabIndex = 19
        Me.TimeLabel.Text = "00.00:00:00"
        '
        'ElapsedTimer
        '
        Me.ElapsedTimer.Enabled = True
        Me.ElapsedTimer.Interval = 1000
        '
        'TaskRunnerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(571, 172)
        Me.ControlBox = False
        Me.Controls.Add(Me.ElapsedTimeLabel)
        Me.Controls.Add(Me.TimeLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OverallProgressBar)
        Me.Controls.Add(Me.OverallProgressLabel)
        Me.Controls.Add(Me.StartTimeLabel)
        Me.Controls.Add(Me.StatusGroup)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TaskRunner"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " SharePoint Farm Reporter - Task Runner"
        Me.StatusGroup.ResumeLayout(False)
        Me.StatusGroup.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusGroup As System.Windows.Forms.GroupBox
    Friend WithEvents StartTimeLabel As System.Windows.Forms.Label
    Friend WithEvents OverallProgressLabel As System.Windows.Forms.Label
    Friend WithEvents OverallProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents ReportLabel As System.Windows.Forms.Label
    Friend WithEvents ActionLabel As System.Windows.Forms.Label
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ReportProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents ElapsedTimeLabel As System.Windows.Forms.Label
    Friend WithEvents TimeLabel As System.Windows.Forms.Label
    Friend WithEvents ElapsedTimer As System.Windows.Forms.Timer

End Class
