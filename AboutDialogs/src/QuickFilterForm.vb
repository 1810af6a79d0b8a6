' Lets the user build a one-condition filter for the current report by choosing a field, an
' operator that fits the field's data type, and a value. On load it fills the field list from a
' source that depends on the report, then restores the last saved filter from FilterTable.
' Choosing a field sets mstrDataType, the operator list and the value label, and choosing an
' operator switches between the free-text value box and the preset box. OK checks the value by
' type, builds the filter through GridDisplayFunctions2.MakeFilterQuery into MainForm2.RowFilter
' and saves it as the one row for this report category and name. Clear deletes that saved row
' instead.
Imports Pelvera.PELMEDOR

Partial Class QuickFilterForm

#Region "   Form Variable Declaration"
    Private mbytDecimal As Boolean = False
    ''' <summary>
    ''' .NET type name of the selected field, such as "System.String" or "System.DateTime". The
    ''' field handler sets it, and the key, OK, operator and save code all read it, so they rely on
    ''' a field having been selected first.
    ''' </summary>
    Private mstrDataType As String
    ''' <summary>
    ''' SQL column list built by LoadSTSUsageReportFields for monthly usage reports: the fixed
    ''' columns, a computed [Total Hits], then each month column in brackets.
    ''' </summary>
    Private monthlyUsageColumns As String = ""
    Private mstrWhereString As String = ""
#End Region

#Region "   Form Contructor"
    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region

#Region "		Form Event Procedures Section"

    Private Sub Filter_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' Resume Next in the handler below logs a failing statement and carries on with the next
        ' one. So if the field list is empty and SelectedIndex = 0 throws, the saved filter is
        ' still loaded.
        On Error GoTo ErrorHandler

        ' Monthly usage reports get a fixed field list. All other reports take a "|"-separated
        ' field string.
        If CommonFunctions.IsEnhancedSTSUsageReport() = True Then
            LoadSTSUsageReportFields()
        Else

            Dim strFields As String

            If Common.GReportName = "List Item Metadata" Then
                ' For these two reports a field string already held by DataTableOperations is
                ' reused when it is not empty. Otherwise the fields are looked up by category and
                ' name only.
                If DataTableOperations.listItemMetadataFieldsCollection <> "" Then
                    strFields = DataTableOperations.listItemMetadataFieldsCollection
                Else
                    strFields = DataTableOperations.GetFields(Common.GReportCategory, Common.GReportName)
                End If
            ElseIf Common.GReportName = "Managed Metadata Collection" Then
                If DataTableOperations.managedMetadataFieldsCollection <> "" Then
                    strFields = DataTableOperations.managedMetadataFieldsCollection
                Else
                    strFields = DataTableOperations.GetFields(Common.GReportCategory, Common.GReportName)
                End If
            Else
                ' Other reports also pass the URL, view name and metadata format to the field
                ' lookup.
                strFields = DataTableOperations.GetFields(Common.GReportCategory, Common.GReportName, False, Common.GReportURL, Common.GReportViewName, Common.GReportMetadataFormat)
            End If


            ' The pattern includes the leading "|", so the field is dropped only when it is not
            ' first. For example, "Web URL|Hits|Last 31 day hits" becomes "Web URL|Hits". List
            ' Visits drops "Visited Time" whether or not the report is IIS log based.
            If Common.GReportName = "Site Hits Summary" And Common.IISLogBasedUsageReport = True Then
                strFields = strFields.Replace("|Last 31 day hits", "")
            ElseIf Common.GReportName = "Site Visitors" And Common.IISLogBasedUsageReport = True Then
                strFields = strFields.Replace("|Last 31 day hits", "")
            ElseIf Common.GReportName = "Page Hits" And Common.IISLogBasedUsageReport = True Then
                strFields = strFields.Replace("|Last 31 day hits", "")
            ElseIf Common.GReportName = "List Hits" And Common.IISLogBasedUsageReport = True Then
                strFields = strFields.Replace("|Last 31 day hits", "")
            ElseIf Common.GReportName = "List Visits" Then
                strFields = strFields.Replace("|Visited Time", "")
            End If

            ' Split of an empty string gives one empty element, so an empty field string adds one
            ' blank entry to the list.
            Dim arrFields As Array = Split(strFields, "|")
            ' Recycle Bin Summary ignores the split list and offers only the headers of the
            ' visible columns in the shared site grid.
            If String.Equals(Common.GReportName, "Recycle Bin Summary") Then
                Dim dataColumn As DataGridViewColumn
                For Each dataColumn In SiteReportForm._sharedSiteGrid.Columns
                    If dataColumn.Visible Then
                        FieldNameComboBox.Items.Add(dataColumn.HeaderText)
                    End If
                Next
            Else
                For index As Integer = 0 To UBound(arrFields, 1)
                    FieldNameComboBox.Items.Add(arrFields(index))
                Next
            End If
        End If

        ' Selecting the first field raises the field handler, which sets mstrDataType and the
        ' operators before any saved filter is restored.
        FieldNameComboBox.SelectedIndex = 0

        UpdateFilterValue("LoadFilterValues")

        Exit Sub

ErrorHandler:

        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Filter", "Filter_Load()", _
                                                                    Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Adds Web URL, Web Title, the columns for the report, Total Hits and then each month column.
    ''' At the same time it builds the SQL that sums the month columns into Total Hits.
    ''' </summary>
    Private Sub LoadSTSUsageReportFields()
        Try

            FieldNameComboBox.Items.Add("Web URL")
            FieldNameComboBox.Items.Add("Web Title")

            If Common.GReportName = "Site Visitors - Monthly Usage" Then

                FieldNameComboBox.Items.Add("UserName")
                FieldNameComboBox.Items.Add("Last Accessed Date")

            ElseIf Common.GReportName = "Page Hits - Monthly Usage" Then
                FieldNameComboBox.Items.Add("Page URL")
                FieldNameComboBox.Items.Add("Last Accessed Date")
            ElseIf Common.GReportName = "Site Hits Summary - Monthly Usage" Then
            ElseIf Common.GReportName = "List Hits - Monthly Usage" Then
                FieldNameComboBox.Items.Add("List URL")
                FieldNameComboBox.Items.Add("List Name")
            End If

            FieldNameComboBox.Items.Add("Total Hits")

            Dim SqlQueryString As String = ""
            For Each colName As String In CommonFunctions2.MonthColumnNames
                FieldNameComboBox.Items.Add(colName)
                ' For month columns M1 and M2 the loop builds "[M1],[M2]," and "[M1]+[M2]+", and
                ' the trailing separators are cut below. With no month columns both strings stay
                ' empty.
                monthlyUsageColumns += "[" & colName & "],"
                SqlQueryString += "[" & colName & "]" & "+"
            Next

            If monthlyUsageColumns.EndsWith(",") Then
                monthlyUsageColumns = monthlyUsageColumns.Remove(monthlyUsageColumns.Length - 1)
            End If

            If SqlQueryString.EndsWith("+") Then
                SqlQueryString = SqlQueryString.Remove(SqlQueryString.Length - 1)
            End If

            My.Forms.MainForm2.TotalHitsUpdateSql = ""

            ' With M1 and M2 this becomes " Update SiteMonthlyHitsTable set [Total Hits]=
            ' ([M1]+[M2]) ".
            My.Forms.MainForm2.TotalHitsUpdateSql = " Update SiteMonthlyHitsTable set [Total Hits]= (" & SqlQueryString & ") "

            ' Wraps the sum as a sub-select so it can be given as a column expression: "[Total
            ' Hits]= (Select [M1]+[M2] as [Total Hits])".
            SqlQueryString = " (Select " & SqlQueryString & " as [Total Hits]) "

            If Common.GReportName = "List Hits - Monthly Usage" Then

                monthlyUsageColumns = " [Web URL],[Web Title],[List Name],[Total Hits]=" & SqlQueryString & " , " & monthlyUsageColumns

            ElseIf Common.GReportName = "Site Hits Summary - Monthly Usage" Then

                monthlyUsageColumns = " [Web URL],[Web Title],[Total Hits]=" & SqlQueryString & " , " & monthlyUsageColumns

            Else
                ' Any report name not matched below keeps "[Page URL]" as its item column.
                Dim Reportitemname As String = "[Page URL]"
                If Common.GReportName = "Page Hits - Monthly Usage" Then
                    Reportitemname = "[Page URL]"
                ElseIf Common.GReportName = "Site Visitors - Monthly Usage" Then
                    Reportitemname = "[UserName]"
                End If

                monthlyUsageColumns = " [Web URL],[Web Title]," & Reportitemname & ",[Last Accessed Date],[Total Hits]=" & SqlQueryString & " , " & monthlyUsageColumns

            End If

            ' A custom view replaces the whole built list with the stored column selection. That
            ' selection may end in a comma, so the trim that follows is needed again.
            If Common.GIsCustomView Then
                monthlyUsageColumns = GridDisplayFunctions2._selectedFilterValue
            End If

            If monthlyUsageColumns.EndsWith(",") Then
                monthlyUsageColumns = monthlyUsageColumns.Remove(monthlyUsageColumns.Length - 1)
            End If
        Catch ex As Exception
            ' Logged under the "Filter_Load()" name because this runs only from the load handler.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Filter", "Filter_Load()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the value against the field's type and then builds and saves the filter. If the check
    ''' fails, a message is shown and the dialog stays open. If a statement fails, Resume Next still
    ''' reaches the save and DialogResult.OK.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OkButton.Click

        Dim strValue As String = ""
        Dim isDateTime As Boolean

        On Error GoTo ErrorHandler

        If mstrDataType = "System.String" Then

            ' For text fields an empty value is allowed only with "=", "<>", "Is Null" and "Is Not
            ' Null". The other text operators need a value.
            If "<>" <> OperatorComboBox.Text And "=" <> OperatorComboBox.Text And "Is Null" <> OperatorComboBox.Text And "Is Not Null" <> OperatorComboBox.Text And FilterTextBox.Text = "" Then

                MsgBox("Please enter the value to filter the report data.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                Exit Sub

            End If
            strValue = FilterTextBox.Text

        End If

        ' The null operators take whatever is in the disabled text box. The comparison operators
        ' need text that IsNumeric accepts. With any type name other than the four checked here,
        ' strValue stays empty and no check runs.
        If mstrDataType = "System.Int32" Or mstrDataType = "System.Double" Then
            If OperatorComboBox.Text = "Is Null" Or OperatorComboBox.Text = "Is Not Null" Then
                strValue = FilterTextBox.Text
            Else
                If IsNumeric(FilterTextBox.Text) = False Then
                    MsgBox("Invalid Number.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                    Exit Sub
                Else
                    strValue = FilterTextBox.Text
                End If
            End If
        End If

        If mstrDataType = "System.DateTime" Then
            If OperatorComboBox.Text = "Is Null" Or OperatorComboBox.Text = "Is Not Null" Then
                strValue = FilterTextBox.Text
            Else
                ' A named preset is passed on as its text, for example "Last 7 days", for
                ' MakeFilterQuery to interpret. The preset box counts only while its panel is
                ' shown.
                If PresetComboBox.Visible = True And (PresetComboBox.Text = "Today" Or PresetComboBox.Text = "Yesterday" Or PresetComboBox.Text = "Last Week" Or PresetComboBox.Text = "Last Month" Or PresetComboBox.Text = "This Week" Or PresetComboBox.Text = "This Month" Or PresetComboBox.Text = "Last 7 days" Or PresetComboBox.Text = "Last 14 days" Or PresetComboBox.Text = "Last 30 days") Then
                    strValue = PresetComboBox.Text
                ElseIf IsDate(PresetComboBox.Text) = True And PresetComboBox.Visible = True Then
                    ' The whole text is parsed, and any typed time is dropped.
                    Dim filterDate As DateTime
                    filterDate = DateTime.Parse(PresetComboBox.Text).Date
                    isDateTime = False

                    ' List Visits always gets the bare date, whatever the operator.
                    If Common.GReportName = "List Visits" Then
                        strValue = filterDate
                    Else
                        ' The time added depends on the operator, so a whole day is either in or
                        ' out. For a parsed day D, ">" and "<=" use D & " 11:59:59PM", and ">="
                        ' and "<" use D & " 12:00:00AM". Because .Date is midnight, converting D
                        ' to a string gives the short date with no time part.
                        Select Case OperatorComboBox.Text
                            Case "="
                                strValue = filterDate


                            Case "<>"
                                strValue = filterDate


                            Case ">"
                                strValue = filterDate & " 11:59:59PM"
                            Case ">="
                                strValue = filterDate & " 12:00:00AM"
                            Case "<"
                                strValue = filterDate & " 12:00:00AM"


                            Case "<="
                                strValue = filterDate & " 11:59:59PM"


                        End Select

                    End If


                ElseIf IsDate(FilterTextBox.Text) = True And FilterTextBox.Visible = True Then

                    ' Reached when the preset panel is hidden, or its text is neither a preset nor
                    ' a date. FilterTextBox.Visible is False while its panel is hidden.
                    Dim filterDate As DateTime
                    filterDate = DateTime.Parse(FilterTextBox.Text).Date
                    isDateTime = False
                    If Common.GReportName = "List Visits" Then
                        strValue = filterDate
                    Else

                        Select Case OperatorComboBox.Text
                            Case "="
                                strValue = filterDate


                            Case "<>"
                                strValue = filterDate


                            Case ">"
                                strValue = filterDate & " 11:59:59PM"
                            Case ">="
                                strValue = filterDate & " 12:00:00AM"
                            Case "<"
                                strValue = filterDate & " 12:00:00AM"


                            Case "<="
                                strValue = filterDate & " 11:59:59PM"


                        End Select
                    End If

                Else
                    ' Neither box holds a usable date, so the dialog stays open.
                    MsgBox("Invalid Date and Time.", MsgBoxStyle.Exclamation, Common.Product._shortName)
                    Exit Sub
                End If

            End If
        End If

        ' Monthly usage reports filter over all columns ("*"). Other reports use the grid's
        ' current column selection. isDateTime is always False here.
        If CommonFunctions.IsEnhancedSTSUsageReport() = True Then
            My.Forms.MainForm2.RowFilter = _
                            GridDisplayFunctions2.MakeFilterQuery(DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName), _
                                                                     "*", FieldNameComboBox.Text, OperatorComboBox.Text, strValue, isDateTime)
        Else
            My.Forms.MainForm2.RowFilter = _
                            GridDisplayFunctions2.MakeFilterQuery(DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName), _
                                                                     GridDisplayFunctions2._selectedFilterValue, FieldNameComboBox.Text, OperatorComboBox.Text, strValue, isDateTime)
        End If

        ' The report table, field, operator and value are stored beside the built RowFilter.
        ' _showAllColumns receives isDateTime.
        GridDisplayFunctions2._reportSource = DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName)
        GridDisplayFunctions2._filterField = FieldNameComboBox.Text
        GridDisplayFunctions2._filterOperator = OperatorComboBox.Text
        GridDisplayFunctions2._filterValue = strValue
        GridDisplayFunctions2._showAllColumns = isDateTime

        ' The filter is saved only after RowFilter has been set, so a failed save still leaves the
        ' new filter applied.
        UpdateFilterValue("AddFilterValues")

        ' Setting DialogResult on a modal form closes it with OK.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Exit Sub

ErrorHandler:

        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Filter", "cmdOK_Click()", _
                                                                    Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    ''' <summary>
    ''' Clears the operators and the value. It then looks up the field's type, from the monthly
    ''' usage field types or from the report table.
    ''' </summary>
    Private Sub cmbFieldName_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles FieldNameComboBox.SelectedIndexChanged

        On Error GoTo ErrorHandler

        OperatorComboBox.Items.Clear()
        FilterTextBox.Text = ""

        Dim strFieldName As String
        Dim strValue As String

        strFieldName = FieldNameComboBox.Text

        If CommonFunctions.IsEnhancedSTSUsageReport() = True Then
            mstrDataType = CommonFunctions.GetDataTypeOfSTSReportField(strFieldName)
        Else
            mstrDataType = DataTableOperations.GetFieldDataType(Common.GReportCategory, DataTableOperations.GetTableName(Common.GReportCategory, Common.GReportName), strFieldName)
        End If
        ' These three reports can report time columns as "System.Object". They are treated as
        ' DateTime so that date operators and date parsing apply.
        If Common.GReportName = "Content Alerts" And strFieldName = "Alert Time" Then
            If mstrDataType = "System.Object" Then
                mstrDataType = "System.DateTime"
            End If
        End If
        If Common.GReportName = "Site User Logon" And (strFieldName = "Logon Time" Or strFieldName = "Logon Date") Then
            If mstrDataType = "System.Object" Then
                mstrDataType = "System.DateTime"
            End If
        End If
        If Common.GReportName = "List Visits" And (strFieldName = "Visited Date" Or strFieldName = "Visited Time") Then
            If mstrDataType = "System.Object" Then
                mstrDataType = "System.DateTime"
            End If
        End If
        ' Number and date fields get comparison operators. All other types get the text operators.
        ' Every list ends with "Is Null" and "Is Not Null".
        If mstrDataType = "System.Int32" Or mstrDataType = "System.Double" Then
            OperatorComboBox.Items.Add("=")
            OperatorComboBox.Items.Add("<>")
            OperatorComboBox.Items.Add(">")
            OperatorComboBox.Items.Add(">=")
            OperatorComboBox.Items.Add("<")
            OperatorComboBox.Items.Add("<=")
            OperatorComboBox.Items.Add("Is Null")
            OperatorComboBox.Items.Add("Is Not Null")

        ElseIf mstrDataType = "System.DateTime" Then

            OperatorComboBox.Items.Add("=")
            OperatorComboBox.Items.Add("<>")
            OperatorComboBox.Items.Add(">")
            OperatorComboBox.Items.Add(">=")
            OperatorComboBox.Items.Add("<")
            OperatorComboBox.Items.Add("<=")
            OperatorComboBox.Items.Add("Is Null")
            OperatorComboBox.Items.Add("Is Not Null")
        Else
            OperatorComboBox.Items.Add("=")
            OperatorComboBox.Items.Add("<>")
            OperatorComboBox.Items.Add("Starts With")
            OperatorComboBox.Items.Add("Does Not Start With")
            OperatorComboBox.Items.Add("Ends With")


            OperatorComboBox.Items.Add("Does Not End With")

            OperatorComboBox.Items.Add("Contains")


            OperatorComboBox.Items.Add("Does Not Contain")
            OperatorComboBox.Items.Add("Is Null")
            OperatorComboBox.Items.Add("Is Not Null")
        End If

        ' Index 0 is always "=". Selecting it raises the operator handler, which for a DateTime
        ' field shows the preset panel.
        OperatorComboBox.SelectedIndex = 0
        ' Only DateTime fields use strValue as their label. Content Alerts' Alert Time shows the
        ' hint "Value (hh AM)". For types not listed below, the label keeps its earlier text.
        strValue = "Value"
        If Common.GReportName = "Content Alerts" And strFieldName = "Alert Time" Then
            strValue = "Value (hh AM)"
        End If
        Select Case mstrDataType

            Case "System.String"
                ValueLabel.Text = "Value (String Format)"
                ValueLabel.Refresh()

            Case "System.Int32", "System.Double"
                ValueLabel.Text = "Value (Number Format)"
                ValueLabel.Refresh()

            Case "System.DateTime"
                ValueLabel.Text = strValue
                ValueLabel.Refresh()


        End Select

        Exit Sub

ErrorHandler:

        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Filter", "cmbFieldName_SelectedIndexChanged()", _
                                                                     Err.Number & vbTab & Err.Description)
        Resume Next

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Deletes the saved filter and clears Common.filterString. It ends with DialogResult.Yes,
    ''' which is distinct from the OK result, and it does not change MainForm2.RowFilter.
    ''' </summary>
    Private Sub ClearButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ClearButton.Click

        FilterTextBox.Text = ""

        UpdateFilterValue("ClearFilterValues")

        If Common.filterString Is Nothing = False Then

            Common.filterString = Nothing

        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.Yes

    End Sub

    ''' <summary>
    ''' Only Int32 fields block keys. A letter is replaced with Chr(0) so it is not typed, while
    ''' digits and punctuation still pass. Double and DateTime fields accept any key and are checked
    ''' in OK.
    ''' </summary>
    Private Sub txtFilter_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles FilterTextBox.KeyPress

        Try

            Select Case mstrDataType

                Case "System.String"

                    Exit Sub

                Case "System.Int32"

                    If Char.IsLetter(eventArgs.KeyChar) = True Then

                        eventArgs.KeyChar = Chr(0)

                    End If

                Case "System.DateTime"

            End Select


        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Filter", "txtFilter_KeyPress()", Err.Number & vbTab & Err.Description)
        End Try

    End Sub


    ''' <summary>
    ''' Keeps at most one saved filter row per report category and name in FilterTable. It loads,
    ''' replaces or deletes that row depending on strOption. An unknown option, or a connection that
    ''' is missing or not open, does nothing apart from opening and closing the connection.
    ''' </summary>
    Private Sub UpdateFilterValue(ByVal strOption As String)
        On Error GoTo ErrorHandler
        Dim Conn As New SqlClient.SqlConnection()
        Dim objFilterValues As DataTable
        objFilterValues = New DataTable




        Conn = Pelvera.PELMEDOR.Data.OpenConnection(Common.Application._reportDatabasePath, , , _
                                     "AddORDeleteFilterValuesfromDB")


        If Conn Is Nothing = False Then
            If Conn.State = ConnectionState.Open Then

                Select Case strOption

                    Case "LoadFilterValues"

                        ' The report category and name go through EscapeSqlValue before being
                        ' quoted into the query.
                        objFilterValues = Pelvera.PELMEDOR.Data.OpenQuery("SELECT * FROM FilterTable WHERE " & _
                                                                                       "[Report Category]='" & EscapeSqlValue(Common.GReportCategory) & "' " & _
                                                                                       "AND [Report Name]='" & EscapeSqlValue(Common.GReportName) & "'", _
                                                                                           Conn, "AddORDeleteFilterValuesfromDB")


                        If objFilterValues Is Nothing = False Then
                            If objFilterValues.Rows.Count > 0 Then
                                For Each objRow As DataRow In objFilterValues.Rows
                                    ' Each pass reads row 0, so the first row's values are the
                                    ' ones shown. Setting the field text raises the field handler,
                                    ' which rebuilds the operators and clears the value box. That
                                    ' is why the operator and value are set after the field.
                                    FieldNameComboBox.Text = objFilterValues.Rows(0).Item("Field Name").ToString
                                    ' Setting the operator after the field means it is in the
                                    ' rebuilt list. This raises the operator handler, which shows
                                    ' the preset box for "=" on a date field before the value is
                                    ' written into it.
                                    OperatorComboBox.Text = objFilterValues.Rows(0).Item("Operator").ToString

                                    ' This mirrors how the row is saved. Under "=" on a date field
                                    ' the value is stored from the preset box, and otherwise from
                                    ' the value box.
                                    If OperatorComboBox.Text = "=" And mstrDataType = "System.DateTime" Then
                                        PresetComboBox.Text = objFilterValues.Rows(0).Item("Value").ToString
                                    Else
                                        FilterTextBox.Text = objFilterValues.Rows(0).Item("Value").ToString
                                    End If

                                    ClearButton.Enabled = True
                                Next

                            Else
                                ' With no saved row there is nothing to clear, so the Clear button
                                ' is disabled.
                                ClearButton.Enabled = False
                            End If
                            objFilterValues = Nothing
                        End If

                    Case "AddFilterValues"

                        ' The command builder generates the INSERT from this SELECT *. Fill loads
                        ' any existing row for this report so that new rows get the same columns.
                        Dim objFilterDataAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM FilterTable WHERE " & _
                                                                                       "[Report Category]='" & EscapeSqlValue(Common.GReportCategory) & "' " & _
                                                                                       "AND [Report Name]='" & EscapeSqlValue(Common.GReportName) & "'", Conn)
                        Dim objFilterDataCommand As New SqlClient.SqlCommandBuilder(objFilterDataAdapter)
                        objFilterDataAdapter.InsertCommand = objFilterDataCommand.GetInsertCommand
                        objFilterDataAdapter.Fill(objFilterValues)

                        If objFilterValues Is Nothing = False Then
                            If objFilterValues.Rows.Count > 0 Then
                                ' The old row is deleted directly in the database. The rows loaded
                                ' by Fill stay Unchanged, so Update below sends only the new Added
                                ' row as an INSERT.
                                Pelvera.PELMEDOR.Data.ExecuteQuery("DELETE FROM FilterTable WHERE " & _
                                                                        "[Report Category]='" & EscapeSqlValue(Common.GReportCategory) & "' " & _
                                                                        "AND [Report Name]='" & EscapeSqlValue(Common.GReportName) & "'", _
                                                                        Conn, _
                                                                          "AddORDeleteFilterValuesfromDB")
                                Dim newFilterRow As DataRow = objFilterValues.NewRow()

                                newFilterRow("Report Category") = Common.GReportCategory
                                newFilterRow("Report Name") = Common.GReportName
                                newFilterRow("Field Name") = FieldNameComboBox.Text
                                newFilterRow("Operator") = OperatorComboBox.Text

                                ' The value is taken from the preset box under "=" on a date field
                                ' and from the text box otherwise, which matches how the load code
                                ' writes it back.
                                If OperatorComboBox.Text = "=" And mstrDataType = "System.DateTime" Then
                                    newFilterRow("Value") = PresetComboBox.Text
                                Else
                                    newFilterRow("Value") = FilterTextBox.Text
                                End If

                                objFilterValues.Rows.Add(newFilterRow)

                                If newFilterRow Is Nothing = False Then
                                    newFilterRow = Nothing

                                End If

                                objFilterDataAdapter.Update(objFilterValues)

                            Else
                                ' No saved row exists, so only the INSERT is needed.
                                Dim newFilterRow As DataRow = objFilterValues.NewRow()

                                newFilterRow("Report Category") = Common.GReportCategory
                                newFilterRow("Report Name") = Common.GReportName
                                newFilterRow("Field Name") = FieldNameComboBox.Text
                                newFilterRow("Operator") = OperatorComboBox.Text

                                If OperatorComboBox.Text = "=" And mstrDataType = "System.DateTime" Then
                                    newFilterRow("Value") = PresetComboBox.Text
                                Else
                                    newFilterRow("Value") = FilterTextBox.Text
                                End If

                                objFilterValues.Rows.Add(newFilterRow)
                                If newFilterRow Is Nothing = False Then
                                    newFilterRow = Nothing

                                End If
                                objFilterDataAdapter.Update(objFilterValues)

                            End If

                        End If

                    Case "ClearFilterValues"

                        ' Removes every saved row for this report category and name.
                        Pelvera.PELMEDOR.Data.ExecuteQuery("DELETE FROM FilterTable WHERE " & _
                                                              "[Report Category]='" & EscapeSqlValue(Common.GReportCategory) & "' " & _
                                                              "AND [Report Name]='" & EscapeSqlValue(Common.GReportName) & "'", _
                                                              Conn, _
                                                                "AddORDeleteFilterValuesfromDB")

                End Select

            End If
        End If

        If objFilterValues Is Nothing = False Then
            objFilterValues = Nothing
        End If


        ' Because the handler resumes at the next statement, these cleanup lines still run after
        ' an error, and the connection is closed.
        If Conn Is Nothing = False Then
            Conn.Close()
            Conn = Nothing
        End If
        Exit Sub
ErrorHandler:

        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Filter", "AddORDeleteFilterValuesfromDB()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. For example,
    ''' "Owner's Report" becomes "Owner''s Report".
    ''' </summary>
    Private Function EscapeSqlValue(ByVal strValue As String) As String
        Return Replace(strValue, "'", "''")
    End Function

    ''' <summary>
    ''' Both panels are hidden first, then exactly one is shown. Null operators show the text box
    ''' disabled because no value is needed. "=" on a date field shows the preset box. Every other
    ''' case shows the enabled text box.
    ''' </summary>
    Private Sub cmbOperator_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OperatorComboBox.SelectedIndexChanged
        Me.SubPanel1.Visible = False
        Me.SubPanel2.Visible = False

        If OperatorComboBox.Text = "Is Null" Or OperatorComboBox.Text = "Is Not Null" Then
            Me.FilterTextBox.Enabled = False
            Me.SubPanel1.Visible = True
            Me.SubPanel1.Dock = System.Windows.Forms.DockStyle.Fill
            Me.FilterTextBox.Dock = System.Windows.Forms.DockStyle.Fill


        ElseIf OperatorComboBox.Text = "=" And mstrDataType = "System.DateTime" Then


            Me.SubPanel2.Visible = True
            Me.SubPanel1.Visible = False
            Me.SubPanel2.Dock = System.Windows.Forms.DockStyle.Fill
            Me.PresetComboBox.Dock = System.Windows.Forms.DockStyle.Fill
            ' Selecting index 0 overwrites any text in the preset box. While a saved filter is
            ' loading, its value is written after this handler runs, so the saved value replaces
            ' this default.
            Me.PresetComboBox.SelectedIndex = 0
        Else

            Me.FilterTextBox.Enabled = True
            Me.SubPanel1.Visible = True
            Me.SubPanel1.Dock = System.Windows.Forms.DockStyle.Fill
            Me.FilterTextBox.Dock = System.Windows.Forms.DockStyle.Fill
            Me.FilterTextBox.Enabled = True

        End If
    End Sub

    Private Sub txtFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FilterTextBox.TextChanged

    End Sub

#End Region

End Class
