' Builds audit report rows from SharePoint data and writes them to a SQL table through the shared
' _reportTable and _reportAdapter. WriteVersionHistory turns each version of one list item into a
' row, and WriteWorkflowSettings turns each workflow association of a list into a row. Both call
' _reportAdapter.Update after every row instead of in one batch. ProcessWeb and
' ReportTaxonomyCategoryDefault start work on one web: with _scopeMode 3 they handle only _list,
' otherwise they pass every list of _web to EnumerateLists2. Errors are taken by On Error handlers
' that log or skip and then resume, so one bad field or association does not stop the run.
Imports System.Xml
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder

    ''' <summary>
    ''' Columns 0 to 5 of each row get the web, list and item identifiers. Each name in oFieldsList
    ''' then fills the next column from 6 upward, so the order of oFieldsList must match the column
    ''' order of _reportTable. The cell variable records how far the current field got, so the
    ''' handler can tell which errors to blank, ignore or log.
    ''' </summary>
    Private Sub WriteVersionHistory(ByVal oVersions As SPListItemVersionCollection, ByVal oListItem As SPListItem, ByVal oFieldsList As List(Of String), ByVal oList As SPList)
        On Error GoTo ErrHandler
        ' Counts versions already seen. On the first version, where break is 0, the inner loop
        ' exits after filling the fixed columns and the row is never added, so the first version
        ' enumerated gives no report row.
        Dim break As Integer = 0
        Dim dummy As Boolean = False
        ' Holds the value for the current field and is reset after every field at the bottom of
        ' the inner loop.
        Dim strCheckInComments As String = ""
        Dim cell As Integer = 0
        For Each oVersionListItem As SPListItemVersion In oVersions
            WriteToInfoBox_CurrentThread("Retrieving Version History information for '" & oListItem.Name & "' of version id " & oVersionListItem.VersionId & "'", 0)
            Dim oDataRow As DataRow = _reportTable.NewRow
            ' Field values start at index 6 because indexes 0 to 5 are the fixed identifier
            ' columns set below.
            Dim rowCount As Integer = 6
            Dim oFields As SPFieldCollection = oVersionListItem.Fields
            For Each strFieldName As String In oFieldsList
                ' A cancel request stops filling this row only. The row is still added below when
                ' break is not 0, and the outer loop moves on to the next version.
                If ThreadKill_CurrentThread() Then
                    Exit For
                End If
                ' The test reads the content type of the current item, not of the version, so it
                ' has the same outcome for every version. When it fails, no column is filled and
                ' rowCount stays at 6.
                If String.Equals(oListItem.GetFormattedValue("ContentType"), _contentTypeName, StringComparison.InvariantCultureIgnoreCase) Then
                    oDataRow("Web URL") = _web.Url
                    oDataRow("Web Title") = _web.Title
                    oDataRow("List URL") = _list.RootFolder.ServerRelativeUrl
                    oDataRow("List Name") = _list.Title
                    oDataRow("Item URL") = oListItem.Url
                    oDataRow("Item Name") = ""
                    If break = 0 Then
                        Exit For
                    End If
                    ' LinkFilename23 writes nothing, but rowCount still advances, so its column
                    ' stays empty.
                    If String.Equals(strFieldName, "LinkFilename23") Then
                    ElseIf strFieldName = "Created" Then
                        oDataRow(rowCount) = oVersionListItem.Created
                    ElseIf strFieldName = "Author" Then
                        oDataRow(rowCount) = oVersionListItem.CreatedBy.LookupValue
                    ElseIf strFieldName = "Editor" Then
                        ' Editor is cut from its raw lookup text: take the part after the first
                        ' '#', cut it at the first comma, then take the part after any further
                        ' '#'. For example '5;#Some Name,#more' gives 'Some Name,#more', then
                        ' 'Some Name', and the last step keeps it whole because IndexOf returns
                        ' -1. A value without a comma makes Substring throw, and control goes to
                        ' ErrHandler.
                        Dim A As String = oVersionListItem(strFieldName).ToString()
                        A = A.Substring(A.IndexOf("#") + 1)
                        A = A.Substring(0, A.IndexOf(","))
                        oDataRow(rowCount) = A.Substring(A.IndexOf("#") + 1)
                        ' By default 'content type' metadata not showing content type name. Hence we need to get the content type name and display it in report (June - 03 - 2013 & July - 04 - 2013)
                    Else
                        Dim strFieldType As String = ""
                        ' The name returned by GetFieldDisplayName is the key into the version's
                        ' Fields, and the resulting field and its type drive the formatting below.
                        Dim strFieldId As String = GetFieldDisplayName(strFieldName, oList)
                        Dim fieldType As SPFieldType = oVersionListItem.Fields(strFieldId).Type
                        ' Date time should consider from data and time zone aspects of farm and user (sep-18-2013)
                        Dim currentField As SPField = oVersionListItem.Fields(strFieldId)
                        ' Marks the fetch stage. A Nothing value here raises error 91, which the
                        ' handler answers by blanking the value and resuming, so the column ends
                        ' up empty.
                        cell = 0
                        If strFieldName = "_CheckinComment" Then
                            ' Check-in comments and file sizes are read from SPFileVersion, so the
                            ' file's versions are scanned for the one whose VersionLabel matches
                            ' this item version.
                            Dim fileVersionsCollection As SPFileVersionCollection = oVersionListItem.ListItem.File.Versions
                            For Each commentVersion As SPFileVersion In fileVersionsCollection
                                If commentVersion.VersionLabel = oVersionListItem.VersionLabel Then
                                    strCheckInComments = commentVersion.CheckInComment
                                End If
                            Next
                        ElseIf strFieldName = "FileSizeDisplay" Or strFieldName = "File_x0020_Size" Then
                            Dim fileVersionsCollection As SPFileVersionCollection = oVersionListItem.ListItem.File.Versions
                            For Each commentVersion As SPFileVersion In fileVersionsCollection
                                If commentVersion.VersionLabel = oVersionListItem.VersionLabel Then
                                    Dim FilSize As Integer = commentVersion.Size
                                    strCheckInComments = FilSize.ToString
                                End If
                            Next
                        ElseIf strFieldName = "ContentType" Then
                            ' The content type is found through the matching file version's
                            ' property bag. Its ContentTypeId is compared with the Id of each
                            ' content type in the document library, and the name of the match is
                            ' kept.
                            Dim fileVersionsCollection As SPFileVersionCollection = oVersionListItem.ListItem.File.Versions
                            For Each spVersion As SPFileVersion In fileVersionsCollection
                                Dim propHash As Hashtable = spVersion.Properties
                                Dim hashKeys As ICollection = propHash.Keys
                                Dim strCTypeId As String = ""
                                Dim boolExe As Boolean = False
                                If oVersionListItem.VersionLabel = spVersion.VersionLabel Then
                                    Dim colVersion As String
                                    colVersion = "V" & spVersion.VersionLabel
                                    ' A version is used only when vti_sourcecontrolversion equals
                                    ' 'V' plus its label, for example 'V2.0' for label '2.0'.
                                    If propHash("vti_sourcecontrolversion").ToString() = colVersion Then
                                        For Each sKey In hashKeys
                                            If sKey.ToString() = "ContentTypeId" Then
                                                strCTypeId = propHash(sKey.ToString).ToString()
                                            End If
                                        Next
                                        Dim lstDocLib As SPList = spVersion.File.DocumentLibrary
                                        Dim spContentTypeColl As SPContentTypeCollection = lstDocLib.ContentTypes
                                        For Each spContentType As SPContentType In spContentTypeColl
                                            If spContentType.Id.ToString() = strCTypeId Then
                                                strCheckInComments = spContentType.Name
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        Else
                            ' Every other field takes its raw value. A Nothing value raises error
                            ' 91 here while cell is still 0.
                            strCheckInComments = oVersionListItem(strFieldName).ToString()
                        End If
                        ' From here on, an error is logged unless it happens while cell is 2.
                        cell = 1
                        ' Only non-empty values are formatted. Empty ones are written to the
                        ' column as an empty string.
                        If strCheckInComments <> "" Then
                            strCheckInComments = FormatFieldValue(strFieldName, strCheckInComments, fieldType, currentField, oListItem)
                            'add on 21-02-2015 for manage value from name
                            strCheckInComments = FormatColumnValue(strFieldName, strCheckInComments, Nothing)
                            If fieldType = SPFieldType.DateTime Then
                                ' The date text is parsed with the current culture and converted
                                ' to local time before the field's Format attribute is applied.
                                Dim objDateTime As DateTime = DateTime.Parse(strCheckInComments)
                                objDateTime = objDateTime.ToLocalTime()
                                strCheckInComments = objDateTime.ToString()
                                Dim xmlDoc1 As XmlDocument = New XmlDocument()
                                ' The schema is read from the current item's field, not the
                                ' version's, and is loaded into a second document from the first
                                ' one's InnerXml before Format is read.
                                xmlDoc1.LoadXml(oListItem.Fields(strFieldId).SchemaXml)
                                Dim xmlDoc As XmlDocument = New XmlDocument()
                                xmlDoc.LoadXml(xmlDoc1.InnerXml)
                                ' Covers the read of Format. A schema without that attribute
                                ' raises error 91, which the handler ignores, so the local-time
                                ' string is kept.
                                cell = 2
                                If xmlDoc("Field").Attributes("Format").InnerText <> "" Then
                                    dummy = True
                                    Dim strxmlfield As String
                                    strxmlfield = xmlDoc("Field").Attributes("Format").InnerText
                                    'date like 3/1/2014 4:16:00 PM
                                    Select Case strxmlfield
                                        Case "DateOnly"
                                            ' DateOnly keeps the text before the first space:
                                            ' '3/1/2014 4:16:00 PM' becomes '3/1/2014'.
                                            If (strCheckInComments.Contains(" ")) Then
                                                strCheckInComments = strCheckInComments.Substring(0, strCheckInComments.IndexOf(" "))
                                            End If
                                        Case Else
                                            strCheckInComments = strCheckInComments
                                    End Select
                                    strxmlfield = ""
                                End If
                                cell = 3
                            End If
                            ' And binds tighter than Or, so '<div></div>' is blanked for the Body
                            ' and BodyAndMore fields and for any Text or Note field.
                            If strCheckInComments = "<div></div>" And strFieldName = "Body" Or strCheckInComments = "<div></div>" And strFieldName = "BodyAndMore" Or strCheckInComments = "<div></div>" And fieldType = SPFieldType.Text Or strCheckInComments = "<div></div>" And fieldType = SPFieldType.Note Then
                                strCheckInComments = ""
                            End If
                        End If
                        oDataRow(rowCount) = strCheckInComments
                    End If
                    strCheckInComments = ""
                    rowCount = rowCount + 1
                End If
            Next
            ' Rows are written one version at a time. Update inserts the added row and by default
            ' marks it unchanged, so later Update calls do not insert it again.
            If break <> 0 Then
                _reportTable.Rows.Add(oDataRow)
                If Not oDataRow Is Nothing Then
                    oDataRow = Nothing
                End If
                _reportAdapter.Update(_reportTable)
                _reportAdapter.SelectCommand = New SqlCommand("SELECT * FROM " & _tableName, _connection)
                _reportAdapter.SelectCommand.Connection = _connection
            End If
            break = break + 1
        Next
        Exit Sub
ErrHandler:
        ' Logging happens only when cell is neither 0 nor 2. At those two stages, errors other
        ' than 91 are also passed over without a log. Resume Next continues with the statement
        ' after the one that failed.
        If cell = 0 Then
            If Err.Number = 91 Then
                strCheckInComments = ""
            End If
        ElseIf cell = 2 Then
            If Err.Number = 91 Then
                strCheckInComments = strCheckInComments
            End If
        Else
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetVersionHistoryDetails()", Err.Number & vbTab & Err.Description & vbTab & _web.Url)
        End If
        Resume Next
    End Sub

    ''' <summary>
    ''' Hides the Visual Basic IsDate inside this class. Returns true only when DateTime.Parse
    ''' accepts the text under the current culture.
    ''' </summary>
    Private Function IsDate(ByVal expression As [String]) As [Boolean]
        Try
            ' if the expression can be converted to a date then the TryCatch block is passed and true is returned
            Dim theDate As DateTime = DateTime.Parse(expression)
            Return True
        Catch ex As Exception
            ' the expression can not be converted to a date so the catch block is executed and false returned
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On Error Resume Next lets a failure in either branch pass without logging. With _scopeMode 3
    ''' only the workflow associations of _list are written; any other mode hands every list of _web
    ''' to EnumerateLists2.
    ''' </summary>
    Private Sub ProcessWeb()
        On Error Resume Next

        WriteToInfoBox_CurrentThread("Working on '" & _siteUrl & "'", 0)


        If _scopeMode = 3 Then
            WriteWorkflowSettings(_web, _list)
        Else
            Dim oListCollection As SPListCollection = _web.Lists

            EnumerateLists2(_web, oListCollection, Nothing, Nothing)

            oListCollection = Nothing



        End If
    End Sub

    ''' <summary>
    ''' Writes one row per workflow association of spList. Each row is pushed to the database and
    ''' _reportTable is cleared right away. A failing property read, such as a Nothing description
    ''' raising error 91, is logged and skipped with Resume Next, which leaves that column unset in
    ''' the row.
    ''' </summary>
    Private Sub WriteWorkflowSettings(ByVal spWeb As SPWeb, ByVal spList As SPList)
        On Error GoTo ErrHandler

        Dim spws As Microsoft.SharePoint.Workflow.SPWorkflowAssociation
        Dim wsc As SPWorkflowAssociationCollection = spList.WorkflowAssociations

        Dim backgroundThreadCreatedInfo = False

        For Each spws In wsc
            Dim oDataRow As DataRow = _reportTable.NewRow
            oDataRow("Web URL") = spWeb.Url
            oDataRow("Web Title") = spWeb.Title
            oDataRow("Base Template") = spList.BaseTemplate.ToString
            oDataRow("List Name") = spList.Title
            oDataRow("Workflow Template") = spws.BaseTemplate.Name.ToString
            oDataRow("Workflow Name") = spws.Name.ToString
            oDataRow("Description") = spws.Description.ToString
            oDataRow("Created Date") = spws.Created
            oDataRow("Modified Date") = spws.Modified
            oDataRow("Task List") = spws.TaskListTitle.ToString
            oDataRow("History List") = spws.HistoryListTitle.ToString
            oDataRow.Item("Allow Manual Start") = spws.AllowManual
            oDataRow.Item("Auto Start Workflow On Item Creation") = spws.AutoStartCreate.ToString
            oDataRow.Item("Auto Start Workflow On Item Change") = spws.AutoStartChange.ToString
            oDataRow("Permissions") = spws.PermissionsManual.ToString
            _reportTable.Rows.Add(oDataRow)
            If Not oDataRow Is Nothing Then
                oDataRow = Nothing
            End If
            _reportAdapter.Update(_reportTable)
            _reportTable.Rows.Clear()

            ' The progress message is shown once per list, after its first association has been
            ' written, so a list with no associations shows no message.
            If backgroundThreadCreatedInfo = False Then
                WriteToInfoBox_CurrentThread("Retrieving " & _reportLabel & " information for '" & spList.Title & "' in '" & spWeb.Title & "'", 0)
                backgroundThreadCreatedInfo = True
            End If

        Next
        wsc = Nothing

        Exit Sub
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListWorkflowSettingsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & spWeb.Url)
        Resume Next
    End Sub



    ''' <summary>
    ''' Same dispatch as ProcessWeb, except that _scopeMode 3 calls WriteListItemSummary for _list.
    ''' </summary>
    Private Sub ReportTaxonomyCategoryDefault()
        On Error Resume Next

        WriteToInfoBox_CurrentThread("Working on '" & _siteUrl & "'", 0)

        If _scopeMode = 3 Then
            WriteListItemSummary(_web, _list)
        Else
            Dim oListCollection As SPListCollection = _web.Lists
            EnumerateLists2(_web, oListCollection, Nothing, Nothing)
            oListCollection = Nothing

        End If
    End Sub

End Class
