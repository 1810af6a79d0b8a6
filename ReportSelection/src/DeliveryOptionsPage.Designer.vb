<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DeliveryOptionsPage
    Inherits WizardTypes.ReportPageBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DeliveryOptionsPage))
        Me.ReportNameLabel = New System.Windows.Forms.Label()
        Me.ReportNameCaptionLabel = New System.Windows.Forms.Label()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.HeaderDescriptionLabel = New System.Windows.Forms.Label()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.PageIconPictureBox = New System.Windows.Forms.PictureBox()
        Me.HeaderPictureBox = New System.Windows.Forms.PictureBox()
        Me.SeparatorGroupBox = New System.Windows.Forms.GroupBox()
        Me.ApplyToButton = New System.Windows.Forms.Button()
        Me.PublishCheckBox = New System.Windows.Forms.CheckBox()
        Me.ExportCheckBox = New System.Windows.Forms.CheckBox()
        Me.ExportPanel = New System.Windows.Forms.Panel()
        Me.ExportFormatComboBox = New System.Windows.Forms.ComboBox()
        Me.ExportFormatLabel = New System.Windows.Forms.Label()
        Me.ExportPathLabel = New System.Windows.Forms.Label()
        Me.ExportBrowseButton = New System.Windows.Forms.Button()
        Me.ExportPathTextBox = New System.Windows.Forms.TextBox()
        Me.PublishPanel = New System.Windows.Forms.Panel()
        Me.PublishFormatComboBox = New System.Windows.Forms.ComboBox()
        Me.PublishFormatLabel = New System.Windows.Forms.Label()
        Me.PublishOptionsPanel = New System.Windows.Forms.Panel()
        Me.OverwriteRadioButton = New System.Windows.Forms.RadioButton()
        Me.DoNotOverwriteRadioButton = New System.Windows.Forms.RadioButton()
        Me.IfFileExistsLabel = New System.Windows.Forms.Label()
        Me.CreateNewVersionRadioButton = New System.Windows.Forms.RadioButton()
        Me.PublishUrlBrowseButton = New System.Windows.Forms.Button()
        Me.PublishUrlTextBox = New System.Windows.Forms.TextBox()
        Me.PublishUrlLabel = New System.Windows.Forms.Label()
        Me.PrinterPanel = New System.Windows.Forms.Panel()
        Me.PageSetupButton = New System.Windows.Forms.Button()
        Me.PrinterComboBox = New System.Windows.Forms.ComboBox()
        Me.PrinterNameLabel = New System.Windows.Forms.Label()
        Me.ExportFolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.PrinterSetupDialog = New System.Windows.Forms.PageSetupDialog()
        Me.EmailCheckBox = New System.Windows.Forms.CheckBox()
        Me.EmailFormatComboBox = New System.Windows.Forms.ComboBox()
        Me.EmailFileFormatLabel = New System.Windows.Forms.Label()
        Me.ToAddressLabel = New System.Windows.Forms.Label()
        Me.EmailPanel = New System.Windows.Forms.Panel()
        Me.ToAddressTextBox = New System.Windows.Forms.RichTextBox()
        Me.CheckNamesButton = New System.Windows.Forms.Button()
        Me.SettingsButton = New System.Windows.Forms.Button()
        Me.DeliverWhenEmptyCheckBox = New System.Windows.Forms.CheckBox()
        Me.TopPanel.SuspendLayout()
        CType(Me.PageIconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.HeaderPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ExportPanel.SuspendLayout()
        Me.PublishPanel.SuspendLayout()
        Me.PublishOptionsPanel.SuspendLayout()
        Me.EmailPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblReportName
        '
        Me.ReportNameLabel.AutoSize = True
        Me.ReportNameLabel.Location = New System.Drawing.Point(86, 58)
        Me.ReportNameLabel.Name = "lblReportName"
        Me.ReportNameLabel.Size = New System.Drawing.Size(72, 13)
        Me.ReportNameLabel.TabIndex = 3
        Me.ReportNameLabel.Text = "Site Summary"
        '
        'lblReport
        '
        Me.ReportNameCaptionLabel.AutoSize = True
        Me.ReportNameCaptionLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReportNameCaptionLabel.Location = New System.Drawing.Point(6, 58)
        Me.ReportNameCaptionLabel.Name = "lblReport"
        Me.ReportNameCaptionLabel.Size = New System.Drawing.Size(84, 13)
        Me.ReportNameCaptionLabel.TabIndex = 2
        Me.ReportNameCaptionLabel.Text = "Report Name:"
        '
        'lblHeader
        '
        Me.HeaderLabel.AutoSize = True
        Me.HeaderLabel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.HeaderLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLabel.Location = New System.Drawing.Point(45, 11)
        Me.HeaderLabel.Name = "lblHeader"
        Me.HeaderLabel.Size = New System.Drawing.Size(144, 13)
        Me.HeaderLabel.TabIndex = 0
        Me.HeaderLabel.Text = "Specify Delivery Options"
        '
        'lblHeaderDec
        '
        Me.HeaderDescriptionLabel.AutoSize = True
        Me.HeaderDescriptionLabel.BackColor = System.Drawing.Color.White
        Me.HeaderDescriptionLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.HeaderDescriptionLabel.Location = New System.Drawing.Point(56, 28)
        Me.HeaderDescriptionLabel.Name = "lblHeaderDec"
        Me.HeaderDescriptionLabel.Size = New System.Drawing.Size(493, 13)
        Me.HeaderDescriptionLabel.TabIndex = 1
        Me.HeaderDescriptionLabel.Text = "Select any delivery option - Export report to a file, Publish to a SharePoint lib" & _
            "rary and E-mail to users."
        '
        'TopPanel
        '
        Me.TopPanel.Controls.Add(Me.HeaderDescriptionLabel)
        Me.TopPanel.Controls.Add(Me.HeaderLabel)
        Me.TopPanel.Controls.Add(Me.PageIconPictureBox)
        Me.TopPanel.Controls.Add(Me.HeaderPictureBox)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "TopPanel"
        Me.TopPanel.Size = New System.Drawing.Size(637, 47)
        Me.TopPanel.TabIndex = 0
        '
        'PicPageIcon
        '
        Me.PageIconPictureBox.Image = CType(resources.GetObject("PicPageIcon.Image"), System.Drawing.Image)
        Me.PageIconPictureBox.Location = New System.Drawing.Point(9, 9)
        Me.PageIconPictureBox.Name = "PicPageIcon"
        Me.PageIconPictureBox.Size = New System.Drawing.Size(27, 28)
        Me.PageIconPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PageIconPictureBox.TabIndex = 3
        Me.PageIconPictureBox.TabStop = False
        '
        'PicHeader
        '
        Me.HeaderPictureBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HeaderPictureBox.Image = CType(resources.GetObject("PicHeader.Image"), System.Drawing.Image)
        Me.HeaderPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPictureBox.Name = "PicHeader"
        Me.HeaderPictureBox.Size = New System.Drawing.Size(637, 47)
        Me.HeaderPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.HeaderPictureBox.TabIndex = 1
        Me.HeaderPictureBox.TabStop = False
        '
        'grpSep
        '
        Me.SeparatorGroupBox.Location = New System.Drawing.Point(-1, 42)
        Me.SeparatorGroupBox.Name = "grpSep"
        Me.SeparatorGroupBox.Size = New System.Drawing.Size(642, 8)
        Me.SeparatorGroupBox.TabIndex = 1
        Me.SeparatorGroupBox.TabStop = False
        '
        'cmdApplyTo
        '
        Me.ApplyToButton.Enabled = False
        Me.ApplyToButton.Location = New System.Drawing.Point(9, 343)
        Me.ApplyToButton.Name = "cmdApplyTo"
        Me.ApplyToButton.Size = New System.Drawing.Size(75, 23)
        Me.ApplyToButton.TabIndex = 36
        Me.ApplyToButton.Text = "Apply &to..."
        '
        'chkPublish
        '
        Me.PublishCheckBox.AutoSize = True
        Me.PublishCheckBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PublishCheckBox.Location = New System.Drawing.Point(27, 145)
        Me.PublishCheckBox.Name = "chkPublish"
        Me.PublishCheckBox.Size = New System.Drawing.Size(66, 17)
        Me.PublishCheckBox.TabIndex = 11
        Me.PublishCheckBox.Text = "&Publish"
        Me.PublishCheckBox.UseVisualStyleBackColor = True
        '
        'chkExport
        '
        Me.ExportCheckBox.AutoSize = True
        Me.ExportCheckBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExportCheckBox.Location = New System.Drawing.Point(27, 79)
        Me.ExportCheckBox.Name = "chkExport"
        Me.ExportCheckBox.Size = New System.Drawing.Size(63, 17)
        Me.ExportCheckBox.TabIndex = 4
        Me.ExportCheckBox.Text = "E&xport"
        Me.ExportCheckBox.UseVisualStyleBackColor = True
        '
        'ExportPanel
        '
        Me.ExportPanel.Controls.Add(Me.ExportFormatComboBox)
        Me.ExportPanel.Controls.Add(Me.ExportFormatLabel)
        Me.ExportPanel.Controls.Add(Me.ExportPathLabel)
        Me.ExportPanel.Controls.Add(Me.ExportBrowseButton)
        Me.ExportPanel.Controls.Add(Me.ExportPathTextBox)
        Me.ExportPanel.Enabled = False
        Me.ExportPanel.Location = New System.Drawing.Point(85, 84)
        Me.ExportPanel.Name = "ExportPanel"
        Me.ExportPanel.Size = New System.Drawing.Size(535, 57)
        Me.ExportPanel.TabIndex = 5
        '
        'cmbExportFileType
        '
        Me.ExportFormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ExportFormatComboBox.Items.AddRange(New Object() {"Web Page (*.htm, *.html)", "Microsoft Excel (*.xlsx)", "CSV (Comma Delimited) (*.csv)"})
        Me.ExportFormatComboBox.Location = New System.Drawing.Point(89, 35)
        Me.ExportFormatComboBox.Name = "cmbExportFileType"
        Me.ExportFormatComboBox.Size = New System.Drawing.Size(215, 21)
        Me.ExportFormatComboBox.TabIndex = 10
        '
        'lblExportFormat
        '
        Me.ExportFormatLabel.AutoSize = True
        Me.ExportFormatLabel.Location = New System.Drawing.Point(10, 35)
        Me.ExportFormatLabel.Name = "lblExportFormat"
        Me.ExportFormatLabel.Size = New System.Drawing.Size(62, 13)
        Me.ExportFormatLabel.TabIndex = 9
        Me.ExportFormatLabel.Text = "&File format:"
        '
        'lblExport
        '
        Me.ExportPathLabel.AutoSize = True
        Me.ExportPathLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExportPathLabel.Location = New System.Drawing.Point(10, 8)
        Me.ExportPathLabel.Name = "lblExport"
        Me.ExportPathLabel.Size = New System.Drawing.Size(68, 13)
        Me.ExportPathLabel.TabIndex = 6
        Me.ExportPathLabel.Text = "&Export Path:"
        '
        'cmdExportBrowse
        '
        Me.ExportBrowseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExportBrowseButton.Location = New System.Drawing.Point(501, 8)
        Me.ExportBrowseButton.Name = "cmdExportBrowse"
        Me.ExportBrowseButton.Size = New System.Drawing.Size(28, 21)
        Me.ExportBrowseButton.TabIndex = 8
        Me.ExportBrowseButton.Text = "..."
        Me.ExportBrowseButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtExportPath
        '
        Me.ExportPathTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ExportPathTextBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
        Me.ExportPathTextBox.BackColor = System.Drawing.Color.White
        Me.ExportPathTextBox.Location = New System.Drawing.Point(88, 8)
        Me.ExportPathTextBox.Name = "txtExportPath"
        Me.ExportPathTextBox.Size = New System.Drawing.Size(407, 21)
        Me.ExportPathTextBox.TabIndex = 7
        '
        'PublishPanel
        '
        Me.PublishPanel.Controls.Add(Me.PublishFormatComboBox)
        Me.PublishPanel.Controls.Add(Me.PublishFormatLabel)
        Me.PublishPanel.Controls.Add(Me.PublishOptionsPanel)
        Me.PublishPanel.Controls.Add(Me.PublishUrlBrowseButton)
        Me.PublishPanel.Controls.Add(Me.PublishUrlTextBox)
        Me.PublishPanel.Controls.Add(Me.PublishUrlLabel)
        Me.PublishPanel.Enabled = False
        Me.PublishPanel.Location = New System.Drawing.Point(87, 154)
        Me.PublishPanel.Name = "PublishPanel"
        Me.PublishPanel.Size = New System.Drawing.Size(530, 86)
        Me.PublishPanel.TabIndex = 12
        '
        'cmbPublishFileType
        '
        Me.PublishFormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PublishFormatComboBox.Items.AddRange(New Object() {"Web Page (*.htm, *.html)", "Microsoft Excel (*.xlsx)", "CSV (Comma Delimited) (*.csv)"})
        Me.PublishFormatComboBox.Location = New System.Drawing.Point(87, 29)
        Me.PublishFormatComboBox.Name = "cmbPublishFileType"
        Me.PublishFormatComboBox.Size = New System.Drawing.Size(214, 21)
        Me.PublishFormatComboBox.TabIndex = 17
        '
        'lblPublishAs
        '
        Me.PublishFormatLabel.AutoSize = True
        Me.PublishFormatLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PublishFormatLabel.Location = New System.Drawing.Point(12, 29)
        Me.PublishFormatLabel.Name = "lblPublishAs"
        Me.PublishFormatLabel.Size = New System.Drawing.Size(62, 13)
        Me.PublishFormatLabel.TabIndex = 16
        Me.PublishFormatLabel.Text = "File f&ormat:"
        '
        'pnlFile
        '
        Me.PublishOptionsPanel.Controls.Add(Me.OverwriteRadioButton)
        Me.PublishOptionsPanel.Controls.Add(Me.DoNotOverwriteRadioButton)
        Me.PublishOptionsPanel.Controls.Add(Me.IfFileExistsLabel)
        Me.PublishOptionsPanel.Controls.Add(Me.CreateNewVersionRadioButton)
        Me.PublishOptionsPanel.Location = New System.Drawing.Point(48, 51)
        Me.PublishOptionsPanel.Name = "pnlFile"
        Me.PublishOptionsPanel.Size = New System.Drawing.Size(470, 32)
        Me.PublishOptionsPanel.TabIndex = 18
        '
        'optOverwrite
        '
        Me.OverwriteRadioButton.Location = New System.Drawing.Point(251, 4)
        Me.OverwriteRadioButton.Name = "optOverwrite"
        Me.OverwriteRadioButton.Size = New System.Drawing.Size(80, 19)
        Me.OverwriteRadioButton.TabIndex = 21
        Me.OverwriteRadioButton.Text = "O&verwrite"
        '
        'optDontoverwrite
        '
        Me.DoNotOverwriteRadioButton.Checked = True
        Me.DoNotOverwriteRadioButton.Location = New System.Drawing.Point(137, 4)
        Me.DoNotOverwriteRadioButton.Name = "optDontoverwrite"
        Me.DoNotOverwriteRadioButton.Size = New System.Drawing.Size(108, 19)
        Me.DoNotOverwriteRadioButton.TabIndex = 20
        Me.DoNotOverwriteRadioButton.TabStop = True
        Me.DoNotOverwriteRadioButton.Text = "&Do not overwrite"
        '
        'lblQuestion
        '
        Me.IfFileExistsLabel.AutoSize = True
        Me.IfFileExistsLabel.Location = New System.Drawing.Point(22, 6)
        Me.IfFileExistsLabel.Name = "lblQuestion"
        Me.IfFileExistsLabel.Size = New System.Drawing.Size(106, 13)
        Me.IfFileExistsLabel.TabIndex = 19
        Me.IfFileExistsLabel.Text = "If file already exists:"
        '
        'optCreatenewversion
        '
        Me.CreateNewVersionRadioButton.Location = New System.Drawing.Point(337, 4)
        Me.CreateNewVersionRadioButton.Name = "optCreatenewversion"
        Me.CreateNewVersionRadioButton.Size = New System.Drawing.Size(130, 19)
        Me.CreateNewVersionRadioButton.TabIndex = 22
        Me.CreateNewVersionRadioButton.Text = "Crea&te a new version"
        '
        'cmdURLBrowse
        '
        Me.PublishUrlBrowseButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PublishUrlBrowseButton.Location = New System.Drawing.Point(499, 4)
        Me.PublishUrlBrowseButton.Name = "cmdURLBrowse"
        Me.PublishUrlBrowseButton.Size = New System.Drawing.Size(28, 21)
        Me.PublishUrlBrowseButton.TabIndex = 15
        Me.PublishUrlBrowseButton.Text = "..."
        Me.PublishUrlBrowseButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPublishURL
        '
        Me.PublishUrlTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.PublishUrlTextBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.PublishUrlTextBox.BackColor = System.Drawing.Color.White
        Me.PublishUrlTextBox.Location = New System.Drawing.Point(87, 4)
        Me.PublishUrlTextBox.Name = "txtPublishURL"
        Me.PublishUrlTextBox.Size = New System.Drawing.Size(406, 21)
        Me.PublishUrlTextBox.TabIndex = 14
        '
        'lblPublishURL
        '
        Me.PublishUrlLabel.AutoSize = True
        Me.PublishUrlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PublishUrlLabel.Location = New System.Drawing.Point(8, 7)
        Me.PublishUrlLabel.Name = "lblPublishURL"
        Me.PublishUrlLabel.Size = New System.Drawing.Size(66, 13)
        Me.PublishUrlLabel.TabIndex = 13
        Me.PublishUrlLabel.Text = "Publish &URL:"
        '
        'PrinterPanel
        '
        Me.PrinterPanel.Location = New System.Drawing.Point(0, 0)
        Me.PrinterPanel.Name = "PrinterPanel"
        Me.PrinterPanel.Size = New System.Drawing.Size(200, 100)
        Me.PrinterPanel.TabIndex = 40
        '
        'cmdPageSetup
        '
        Me.PageSetupButton.Location = New System.Drawing.Point(0, 0)
        Me.PageSetupButton.Name = "cmdPageSetup"
        Me.PageSetupButton.Size = New System.Drawing.Size(75, 23)
        Me.PageSetupButton.TabIndex = 0
        '
        'cmbPrinter
        '
        Me.PrinterComboBox.Location = New System.Drawing.Point(0, 0)
        Me.PrinterComboBox.Name = "cmbPrinter"
        Me.PrinterComboBox.Size = New System.Drawing.Size(121, 21)
        Me.PrinterComboBox.TabIndex = 0
        '
        'lblPrinterName
        '
        Me.PrinterNameLabel.Location = New System.Drawing.Point(0, 0)
        Me.PrinterNameLabel.Name = "lblPrinterName"
        Me.PrinterNameLabel.Size = New System.Drawing.Size(100, 23)
        Me.PrinterNameLabel.TabIndex = 0
        '
        'chkEmail
        '
        Me.EmailCheckBox.AutoSize = True
        Me.EmailCheckBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EmailCheckBox.Location = New System.Drawing.Point(27, 228)
        Me.EmailCheckBox.Name = "chkEmail"
        Me.EmailCheckBox.Size = New System.Drawing.Size(61, 17)
        Me.EmailCheckBox.TabIndex = 23
        Me.EmailCheckBox.Text = "&E-mail"
        Me.EmailCheckBox.UseVisualStyleBackColor = True
        '
        'cmbEmailFormat
        '
        Me.EmailFormatComboBox.AccessibleName = ""
        Me.EmailFormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.EmailFormatComboBox.Items.AddRange(New Object() {"Web Page (*.htm, *.html)", "Microsoft Excel (*.xlsx)", "CSV (Comma Delimited) (*.csv)"})
        Me.EmailFormatComboBox.Location = New System.Drawing.Point(86, 33)
        Me.EmailFormatComboBox.Name = "cmbEmailFormat"
        Me.EmailFormatComboBox.Size = New System.Drawing.Size(216, 21)
        Me.EmailFormatComboBox.TabIndex = 29
        '
        'lblEmailFileFormat
        '
        Me.EmailFileFormatLabel.AccessibleName = ""
        Me.EmailFileFormatLabel.AutoSize = True
        Me.EmailFileFormatLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EmailFileFormatLabel.Location = New System.Drawing.Point(10, 32)
        Me.EmailFileFormatLabel.Name = "lblEmailFileFormat"
        Me.EmailFileFormatLabel.Size = New System.Drawing.Size(62, 13)
        Me.EmailFileFormatLabel.TabIndex = 28
        Me.EmailFileFormatLabel.Text = "File format:"
        '
        'lblEmailToAddress
        '
        Me.ToAddressLabel.AutoSize = True
        Me.ToAddressLabel.Location = New System.Drawing.Point(10, 5)
        Me.ToAddressLabel.Name = "lblEmailToAddress"
        Me.ToAddressLabel.Size = New System.Drawing.Size(65, 13)
        Me.ToAddressLabel.TabIndex = 25
        Me.ToAddressLabel.Text = "To Address:"
        '
        'EmailPanel
        '
        Me.EmailPanel.Controls.Add(Me.ToAddressTextBox)
        Me.EmailPanel.Controls.Add(Me.CheckNamesButton)
        Me.EmailPanel.Controls.Add(Me.SettingsButton)
        Me.EmailPanel.Controls.Add(Me.ToAddressLabel)
        Me.EmailPanel.Controls.Add(Me.EmailFormatComboBox)
        Me.EmailPanel.Controls.Add(Me.EmailFileFormatLabel)
        Me.EmailPanel.Enabled = False
        Me.EmailPanel.Location = New System.Drawing.Point(86, 240)
        Me.EmailPanel.Name = "EmailPanel"
        Me.EmailPanel.Size = New System.Drawing.Size(534, 58)
        Me.EmailPanel.TabIndex = 24
        '
        'rtbToAddress
        '
        Me.ToAddressTextBox.Location = New System.Drawing.Point(86, 4)
        Me.ToAddressTextBox.Name = "rtbToAddress"
        Me.ToAddressTextBox.Size = New System.Drawing.Size(330, 21)
        Me.ToAddressTextBox.TabIndex = 32
        Me.ToAddressTextBox.Text = ""
        '
        'ToCheckNamesButton
        '
        Me.CheckNamesButton.Image = CType(resources.GetObject("ToCheckNamesButton.Image"), System.Drawing.Image)
        Me.CheckNamesButton.Location = New System.Drawing.Point(423, 4)
        Me.CheckNamesButton.Name = "ToCheckNamesButton"
        Me.CheckNamesButton.Size = New System.Drawing.Size(25, 23)
        Me.CheckNamesButton.TabIndex = 31
        Me.CheckNamesButton.UseVisualStyleBackColor = True
        '
        'cmdSettings
        '
        Me.SettingsButton.Location = New System.Drawing.Point(453, 3)
        Me.SettingsButton.Name = "cmdSettings"
        Me.SettingsButton.Size = New System.Drawing.Size(75, 23)
        Me.SettingsButton.TabIndex = 27
        Me.SettingsButton.Text = "Customi&ze.."
        Me.SettingsButton.UseVisualStyleBackColor = True
        '
        'DeliverExportCheckBox
        '
        Me.DeliverWhenEmptyCheckBox.AutoSize = True
        Me.DeliverWhenEmptyCheckBox.Location = New System.Drawing.Point(102, 346)
        Me.DeliverWhenEmptyCheckBox.Name = "DeliverExportCheckBox"
        Me.DeliverWhenEmptyCheckBox.Size = New System.Drawing.Size(298, 17)
        Me.DeliverWhenEmptyCheckBox.TabIndex = 38
        Me.DeliverWhenEmptyCheckBox.Text = "Deliver report even when there are no records to export"
        Me.DeliverWhenEmptyCheckBox.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.DeliverWhenEmptyCheckBox.UseVisualStyleBackColor = True
        '
        'PRDeliveryOptionsPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.DeliverWhenEmptyCheckBox)
        Me.Controls.Add(Me.EmailPanel)
        Me.Controls.Add(Me.EmailCheckBox)
        Me.Controls.Add(Me.PublishPanel)
        Me.Controls.Add(Me.ExportPanel)
        Me.Controls.Add(Me.PublishCheckBox)
        Me.Controls.Add(Me.ExportCheckBox)
        Me.Controls.Add(Me.ApplyToButton)
        Me.Controls.Add(Me.ReportNameLabel)
        Me.Controls.Add(Me.ReportNameCaptionLabel)
        Me.Controls.Add(Me.TopPanel)
        Me.Controls.Add(Me.SeparatorGroupBox)
        Me.Controls.Add(Me.PrinterPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "PRDeliveryOptionsPage"
        Me.Size = New System.Drawing.Size(637, 369)
        Me.TopPanel.ResumeLayout(False)
        Me.TopPanel.PerformLayout()
        CType(Me.PageIconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.HeaderPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ExportPanel.ResumeLayout(False)
        Me.ExportPanel.PerformLayout()
        Me.PublishPanel.ResumeLayout(False)
        Me.PublishPanel.PerformLayout()
        Me.PublishOptionsPanel.ResumeLayout(False)
        Me.PublishOptionsPanel.PerformLayout()
        Me.EmailPanel.ResumeLayout(False)
        Me.EmailPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ReportNameLabel As System.Windows.Forms.Label
    Friend WithEvents ReportNameCaptionLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents PageIconPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents SeparatorGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents ApplyToButton As System.Windows.Forms.Button
    Friend WithEvents PublishCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ExportCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ExportPanel As System.Windows.Forms.Panel
    Friend WithEvents ExportPathLabel As System.Windows.Forms.Label
    Friend WithEvents ExportBrowseButton As System.Windows.Forms.Button
    Friend WithEvents ExportPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PublishPanel As System.Windows.Forms.Panel
    Friend WithEvents PublishFormatLabel As System.Windows.Forms.Label
    Friend WithEvents PublishOptionsPanel As System.Windows.Forms.Panel
    Friend WithEvents OverwriteRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents DoNotOverwriteRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents IfFileExistsLabel As System.Windows.Forms.Label
    Friend WithEvents CreateNewVersionRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents PublishUrlBrowseButton As System.Windows.Forms.Button
    Friend WithEvents PublishUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PublishUrlLabel As System.Windows.Forms.Label
    Friend WithEvents PrinterPanel As System.Windows.Forms.Panel
    Friend WithEvents PrinterComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PrinterNameLabel As System.Windows.Forms.Label
    Friend WithEvents ExportFolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ExportFormatLabel As System.Windows.Forms.Label
    Friend WithEvents ExportFormatComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PublishFormatComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PageSetupButton As System.Windows.Forms.Button
    Friend WithEvents PrinterSetupDialog As System.Windows.Forms.PageSetupDialog
    Friend WithEvents EmailCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents EmailFormatComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents EmailFileFormatLabel As System.Windows.Forms.Label
    Friend WithEvents ToAddressLabel As System.Windows.Forms.Label
    Friend WithEvents EmailPanel As System.Windows.Forms.Panel
    Friend WithEvents SettingsButton As System.Windows.Forms.Button
    Friend WithEvents ToAddressTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents CheckNamesButton As System.Windows.Forms.Button
    Friend WithEvents DeliverWhenEmptyCheckBox As System.Windows.Forms.CheckBox

End Class
