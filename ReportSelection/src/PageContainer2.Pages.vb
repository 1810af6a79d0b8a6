Partial Public Class PageContainer2
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' True when the wizard starts from a report already chosen, so the report selection page is
    ''' left out.
    ''' </summary>
    Private IsOther As Boolean
    ''' <summary>
    ''' The fields are named for other roles than their types suggest: FieldsPage picks the fields,
    ''' DefineCriteriaPage takes the name and criteria, and SummaryPage saves the custom report.
    ''' </summary>
    Private SelectionPage As ReportSelectionPage
    Private FieldsPage As HeaderPanel
    Private DefineCriteriaPage As FooterPanel
    Private SummaryPage As NavigationPanel
End Class

''' <summary>
''' The custom-report wizard's pages after the report selection (CategoryResolver.DefaultSettings
''' names the chosen report): the fields to keep, the criteria with the custom report's name, and
''' the summary, which saves the custom report into CustomReportSettings.xml, where
''' DatabaseManager.LoadCustomReportSettings and the report trees read it.
''' </summary>
Public Class HeaderPanel
    Inherits WizardTypes.ReportPageBase

    ''' <summary>
    ''' Items are plain field-name strings, and SavePageData casts CheckedItems to String.
    ''' </summary>
    Friend ReadOnly FieldList As New CheckedListBox With {.Name = "FieldList", .CheckOnClick = True, .Dock = DockStyle.Fill}
    ''' <summary>
    ''' The report whose fields are listed now; "" until the first load.
    ''' </summary>
    Private _reportName As String = ""

    Public Sub New(ByVal isOther As Boolean)
        Title = "Select Fields"
        Controls.Add(FieldList)
    End Sub

    ''' <summary>Lists the chosen report's fields, all ticked, when the report changed.</summary>
    Private Sub HeaderPanel_BeforeEnter(ByVal sender As WizardTypes.ReportPageBase) Handles Me.BeforeEnter
        Dim reportName As String = CategoryResolver.DefaultSettings.Name
        ' Coming back for the same report keeps the user's ticks. Only a changed report refills
        ' the list with every field ticked again.
        If reportName = _reportName Then Exit Sub
        _reportName = reportName
        FieldList.Items.Clear()
        ' GetFields returns one "|"-separated string, and empty pieces are skipped. Example:
        ' "|Title|Author" lists Title and Author, both ticked.
        For Each field As String In Split(Pelvera.PELMEDOR.DataTableOperations.GetFields(CategoryResolver.GetCategory(reportName), reportName), "|")
            If field <> "" Then FieldList.Items.Add(field, True)
        Next
    End Sub

    Public Overrides Function ValidatePage() As Boolean
        If FieldList.CheckedItems.Count > 0 Then Return True
        MsgBox("Select at least one field.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
        Return False
    End Function

    ''' <summary>The chosen fields, one a line, as the task runner reads them.</summary>
    Public Overrides Sub SavePageData()
        ' Example: ticked Title and Author become "Title" & vbCrLf & "Author". NavigationPanel
        ' writes this value into the saved row.
        DatabaseManager.SelectedFields = String.Join(vbCrLf, FieldList.CheckedItems.Cast(Of String)())
    End Sub
End Class

''' <summary>
''' Takes the custom report's name, description and criteria. ValidatePage refuses an empty or taken
''' name, SavePageData stores the name and criteria in shared state, and NavigationPanel reads
''' Description from this page directly.
''' </summary>
Public Class FooterPanel
    Inherits WizardTypes.ReportPageBase

    Friend ReadOnly CriteriaBox As New TextBox With {.Name = "CriteriaBox", .Multiline = True}
    Friend ReadOnly NameBox As New TextBox With {.Name = "CustomReportNameBox"}
    Friend ReadOnly DescriptionBox As New TextBox With {.Name = "DescriptionBox"}

    Public Sub New(ByVal isOther As Boolean)
        Title = "Define Criteria"
        Dim top As Integer = 12
        For Each entry As KeyValuePair(Of String, TextBox) In New KeyValuePair(Of String, TextBox)() {
                New KeyValuePair(Of String, TextBox)("Custom report name:", NameBox),
                New KeyValuePair(Of String, TextBox)("Description:", DescriptionBox),
                New KeyValuePair(Of String, TextBox)("Criteria:", CriteriaBox)}
            Controls.Add(New Label With {.Text = entry.Key, .Location = New Point(12, top + 3), .AutoSize = True})
            ' Rows are 32 pixels apart from top 12, so the name box sits at 12, description at 44
            ' and criteria at 76. Only the criteria box is 80 high.
            entry.Value.SetBounds(140, top, 440, If(entry.Value Is CriteriaBox, 80, 20))
            Controls.Add(entry.Value)
            top += 32
        Next
    End Sub

    Public Overrides Function ValidatePage() As Boolean
        Dim name As String = Trim(NameBox.Text)
        If name = "" Then
            MsgBox("Enter a name for the custom report.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
            Return False
        End If
        ' The trimmed name is checked against both report names and existing report templates.
        If Pelvera.PELMEDOR.Common.IsNameAsReportName(name) OrElse DatabaseManager.ReportTemplateExists(name) Then
            MsgBox("A report named '" & name & "' already exists.", MsgBoxStyle.Exclamation, DatabaseManager.ProductName)
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub SavePageData()
        ' Trimmed the same way as in ValidatePage, so the stored name is the one that was checked.
        CategoryResolver.DefaultSettings.CustomReportName = Trim(NameBox.Text)
        DatabaseManager.Criteria = Trim(CriteriaBox.Text)
    End Sub

    ''' <summary>
    ''' Not stored by SavePageData; NavigationPanel reads it from this page when it saves.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return Trim(DescriptionBox.Text)
        End Get
    End Property
End Class

Public Class NavigationPanel
    Inherits WizardTypes.ReportPageBase

    Friend ReadOnly StatusLabel As New Label With {.Name = "StatusLabel"}

    Public Sub New(ByVal isOther As Boolean)
        Title = "Summary"
        StatusLabel.SetBounds(12, 20, 500, 60)
        Controls.Add(StatusLabel)
    End Sub

    ''' <summary>
    ''' True only once WriteXml has finished without an exception.
    ''' </summary>
    Public Property Saved As Boolean

    ''' <summary>Saves the custom report defined on the pages before (one row of CustomReportSettings.xml).</summary>
    Private Sub NavigationPanel_BeforeEnter(ByVal sender As WizardTypes.ReportPageBase) Handles Me.BeforeEnter
        Dim name As String = CategoryResolver.DefaultSettings.CustomReportName
        Dim details As FooterPanel = Nothing
        ' Looks for the criteria page among the sibling pages; without one, the description is
        ' saved as "".
        If Parent IsNot Nothing Then details = Parent.Controls.OfType(Of FooterPanel)().FirstOrDefault()
        Try
            DatabaseManager.EnsureSettingsFolder()
            Dim file As String = Pelvera.PELMEDOR.Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\CustomReportSettings.xml"
            Dim customReports As New DataSet
            Dim table As New DataTable("CustomReportSettings")
            customReports.Tables.Add(table)
            ' The table's columns are set up before ReadXml, so rows already in the file load into
            ' this table named CustomReportSettings.
            Pelvera.PELMEDOR.DataTableOperations.GetCustomReportFields(table)
            ' With no file yet, only the new row is written.
            If System.IO.File.Exists(file) Then customReports.ReadXml(file)
            ' Values go in column order: custom report name, description, chosen report, fields,
            ' criteria.
            table.Rows.Add(name, If(details IsNot Nothing, details.Description, ""), CategoryResolver.DefaultSettings.Name, DatabaseManager.SelectedFields, DatabaseManager.Criteria)
            ' Rewrites the whole file with the earlier rows plus the new one.
            customReports.WriteXml(file)
            Saved = True
            StatusLabel.Text = "The custom report '" & name & "' is saved."
        Catch ex As Exception
            ' A failure in the folder check, the read, the add or the write lands here.
            Saved = False
            StatusLabel.Text = "The custom report '" & name & "' could not be saved."
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("PageContainer2", "Save()", ex.Message)
        End Try
    End Sub
End Class
