' Works out short hint codes (such as LDI01 or IIS01) for a generated report from its name and a
' SharePoint web application URL, and supplies the message shown when a report has no rows.
' AnalyzeGeneratedReportInfo takes one of two paths. For "Last Deleted Items" it reads a
' deleted-items table from the application database and checks the web application's recycle bin
' setting. For the usage and hit reports it checks the web application's alternate URLs. Every
' code is added only if the caller's list lacks it. GetContextualMessageForNoRecords is a separate
' lookup that shares no state with the analysis.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration

Public Class ReportAnalyzer
    ''' <summary>
    ''' Results come back only through listOfIntelligence, which the method adds to but never
    ''' reassigns. Codes already in the list from earlier calls are kept and not repeated, so one
    ''' list can gather hints across several reports. A Nothing list fails at the first Contains
    ''' call, and the catch below logs that failure.
    ''' </summary>
    Public Shared Sub AnalyzeGeneratedReportInfo(ByVal reportName As String, ByVal url As String, ByRef listOfIntelligence As List(Of String))


        Try
            Dim tempAdapter As New SqlClient.SqlDataAdapter()

            Dim tempDataTable As New DataTable()
            Dim tempSqlDataReader As SqlClient.SqlDataReader
            Dim tempSPWebApplication As SPWebApplication
            ' Report names are matched as exact strings. A name outside both branches leaves the
            ' list unchanged.
            If reportName = "Last Deleted Items" Then

                ' The reader below is read while this connection is open, so every row check must
                ' stay inside this Using block, which disposes the connection even when an
                ' exception is thrown.
                Using ssatSqlConnection As SqlConnection = Data.OpenConnection(Common.AppDatabaseName, False, "", "")
                    ' HasRows on this reader picks the path. Rows lead to per-row checks, while an
                    ' empty table leads to the change log job check instead.
                    tempSqlDataReader = CommonFunctions.GetTableContentInfo("SiteLevelDeletedItemsTable", ssatSqlConnection)


                    ' The lookup happens before any row is read. A malformed URL makes New Uri
                    ' throw here, and the catch logs it with the list still unchanged by this
                    ' branch.
                    tempSPWebApplication = SPWebApplication.Lookup(New Uri(url))
                    If tempSqlDataReader.HasRows Then

                        ' Every row is examined, so hints build up across rows. The Contains
                        ' guards keep a code from appearing twice however many rows match.
                        While tempSqlDataReader.Read()

                            ' A null in column 2 picks between two codes by the web application's
                            ' recycle bin setting. For example, such a row with the recycle bin
                            ' enabled adds LDI02, and with it disabled adds LDI01.
                            If (tempSqlDataReader.IsDBNull(2) = True) Then
                                If tempSPWebApplication.RecycleBinEnabled = False Then
                                    If Not listOfIntelligence.Contains("LDI01") Then
                                        listOfIntelligence.Add("LDI01")
                                    End If

                                ElseIf Not listOfIntelligence.Contains("LDI02") Then

                                    listOfIntelligence.Add("LDI02")
                                End If

                            End If
                            ' This check is independent of the one above and runs for every row.
                            ' Because And evaluates both IsDBNull calls, a row with column 9 null
                            ' and column 2 filled adds LDI03. A row with column 2 null never adds
                            ' LDI03, whatever column 9 holds.
                            If (tempSqlDataReader.IsDBNull(9) = True And tempSqlDataReader.IsDBNull(2) = False) Then
                                If Not listOfIntelligence.Contains("LDI03") Then
                                    listOfIntelligence.Add("LDI03")
                                End If
                            End If
                        End While

                    Else
                        ' This branch runs only when the table has no rows. LDI04 is added only
                        ' when GetLastRunTimeOfChangeLogJob sets isChangeLogJobNeverRun to True.
                        ' Starting the flag at False means no hint is added when the call leaves
                        ' it unset.
                        Dim localLastChangeLogTime As DateTime = DateTime.MinValue
                        Dim isChangeLogJobNeverRun As Boolean = False
                        Data.GetLastRunTimeOfChangeLogJob(url, localLastChangeLogTime, isChangeLogJobNeverRun, False, DateTime.MinValue)

                        If isChangeLogJobNeverRun = True Then
                            If Not listOfIntelligence.Contains("LDI04") Then
                                listOfIntelligence.Add("LDI04")
                            End If

                        End If
                    End If
                End Using
            ElseIf reportName = "List Hits" Or reportName = "List Hits - Monthly Usage" Or reportName = "Page Hits" Or reportName = "Page Hits - Monthly Usage" Or reportName = "Site Hits Summary" Or reportName = "Site Hits Summary - Monthly Usage" Or reportName = "Site Usage Summary" Or reportName = "Site Visitors" Or reportName = "Site Visitors - Monthly Usage" Or reportName = "List Visits" Or reportName = "Page Visits" Then

                ' All eleven usage and hit report names listed in the ElseIf lead to this same
                ' single check. No database access happens on this path.
                Dim localSPWebApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(url))

                ' A web application with only its default URL has a count of 1 and adds nothing.
                ' Adding one more mapped URL raises the count to 2, which adds IIS01.
                If localSPWebApplication.AlternateUrls.Count > 1 Then

                    If Not listOfIntelligence.Contains("IIS01") Then

                        listOfIntelligence.Add("IIS01")
                    End If

                End If
            End If

        Catch ex As Exception
            ' Every exception in the analysis ends here: only the message is logged and nothing is
            ' rethrown. The caller therefore gets whatever codes were added before the failure.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListForm", "LinkLabel1_LinkClicked()", ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Gets the contextual message for no records.
    ''' </summary>
    ''' <param name="reportName">Name of the report.</param>
    ''' <returns>contextual message string</returns>
    Public Shared Function GetContextualMessageForNoRecords(ByVal reportName As String) As String
        ' The Case labels are matched as exact report names, and many reports share the same
        ' wording. A name not listed falls through to the generic message.
        Select Case reportName
            Case "Audit Checked-In Items"
                Return "No items checked-in within the specified date range."
            Case "Audit Checked-Out Items"
                Return "No items checked-out within the specified date range."
            Case "Audit Copied Items"
                Return "No items copied within the specified date range."
            Case "Audit Custom Events"
                Return "No custom events happened within the specified date range."
            Case "Audit Deleted Lists"
                Return "No lists deleted within the specified date range."
            Case "Audit Deleted Sites"
                Return "No sites deleted within the specified date range."
            Case "Audit Group Member Changes"
                Return "No changes happened within the specified date range."
            Case "Audit Item Actions"
                Return "No actions performed within the specified date range."
            Case "Audit Log Trimming"
                Return "No log trimming done within the specified date range."
            Case "Audit Page Visits"
                Return "No visits happened within the specified date range."
            Case "Audit Permission Changes"
                Return "No changes happened within the specified date range."
            Case "Audit Permission Level Changes"
                Return "No changes happened within the specified date range."
            Case "Audit Profile Changed"
                Return "No changes happened within the specified date range."
            Case "Audit Renamed Items"
                Return "No items renamed within the specified date range."
            Case "Audit Restored Items"
                Return "No items restored within the specified date range."
            Case "Audit Search"
                Return "No search happened within the specified date range."
            Case "Audit Settings Changes"
                Return "No changes happened within the specified date range."
            Case "Audit Visited Items"
                Return "No items visited within the specified date range."
            Case "Checked Out Documents (Library only)"
                Return "No documents checked out within the specified date range."
            Case "Farm Features"
                Return "No features found"
            ' This name also selects the deleted-items analysis in AnalyzeGeneratedReportInfo, so
            ' the string must be spelled the same in both places.
            Case "Last Deleted Items"
                Return "No items / documents deleted within the specified date range."
            Case "Last Modified Items"
                Return "No items / documents modified within the specified date range."
            Case "Newly Added Items"
                Return "No items / documents added within the specified date range."
            Case "Sandboxed Solutions"
                Return "No solutions found."
            Case "Site Collection Features"
                Return "No features found."
            Case "Site Features"
                Return "No features found."
            Case "Web Application Features"
                Return "No features found."
            Case "Web Part Pages Security"
                Return "No security found."
            Case "Authentication Providers"
                Return "No providers found."
            Case "Effective Permissions of list items"
                Return "No permissions found."
            Case "Effective Permissions of lists"
                Return "No permissions found."
            Case "Effective Permissions of sites"
                Return "No permissions found."
            Case "List Folders Security"
                Return "No folder security found."
            Case "List Item Security"
                Return "No list item security found."
            Case "List Permissions"
                Return "No list permissions granted."
            Case "Site Collection Administrators"
                Return "No administrators found."
            Case "Site Group Settings"
                Return "No group settings found."
            Case "Site Permission Levels"
                Return "No permission levels found."
            Case "Site Permissions"
                Return "No permissions granted."
            Case "Content Alerts"
                Return "No alerts found."
            Case "Content Databases"
                Return "No databases found."
            Case "File Types"
                Return "No file types found."
            Case "List Activity"
                Return "No activity happened within the specified date range."
            Case "List Columns"
                Return "No columns found."
            ' This and the other hit, visit and usage names here also trigger the alternate URL
            ' check in AnalyzeGeneratedReportInfo.
            Case "List Hits"
                Return "No hits occurred within the specified date range."
            Case "List Hits - Monthly Usage"
                Return "No hits occurred within the specified date range."
            Case "List Item Metadata"
                Return "No metadata found."
            Case "List Item Summary"
                Return "No list items found."
            Case "List Summary"
                Return "No lists found."
            Case "List Views"
                Return "No views found."
            Case "List Visits"
                Return "No visits happened within the specified date range."
            Case "List Workflow Settings"
                Return "No workflow configured."
            Case "List Workflow Status"
                Return "No workflow status found."
            Case "Managed Metadata Collection"
                Return "No metadata collection found."
            Case "Page Hits"
                Return "No hits occurred within the specified date range."
            Case "Page Hits - Monthly Usage"
                Return "No hits occurred within the specified date range."
            Case "Page Visits"
                Return "No visits happened within the specified date range."
            Case "Site Activity"
                Return "No activity happened within the specified date range."
            Case "Site Hits Summary"
                Return "No hits occurred within the specified date range."
            Case "Site Hits Summary - Monthly Usage"
                Return "No hits occurred within the specified date range."
            Case "Site Usage Summary"
                Return "No usage records found within the specified date range."
            Case "Site Visitors"
                Return "No visitors found within the specified date range."
            Case "Site Visitors - Monthly Usage"
                Return "No visitors found within the specified date range."
            Case "Web Pages"
                Return "No web pages found."
            Case "Alternate Access Mappings"
                Return "No mappings configured."
            Case "Alternate Access Mappings - External Resource"
                Return "No mappings configured."
            Case "List Templates"
                Return "No templates found."
            Case "Managed Paths"
                Return "No managed paths found."
            Case "Site Collection Workflow Templates"
                Return "No workflow templates found."
            Case "Site Columns"
                Return "No columns found."
            Case "Site Content Types"
                Return "No content types found."
            Case "Site Templates"
                Return "No templates found."
            Case "Site Workflows"
                Return "No workflows found."
            Case "Web Parts"
                Return "No web parts found."
            ' Unknown names, including ones with different spacing or wording, get this generic
            ' text, which has no trailing period.
            Case Else
                Return "No records found"
        End Select
    End Function


End Class
