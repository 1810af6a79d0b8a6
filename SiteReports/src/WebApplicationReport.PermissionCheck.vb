' Checks whether the current account holds the rights the report needs on one site. If a right is
' missing, it inserts a resolution row into a SQL permission-error table, sets a shared error
' flag, disposes the SPWeb and logs the problem. Errors are logged and execution resumes at the
' next statement instead of propagating.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Partial Public Class WebApplicationReport
    Inherits ReportBase

    ''' <summary>
    ''' Fill and Update use this connection once a missing right is found, so it must be assigned
    ''' before then.
    ''' </summary>
    Private _dbConnection As SqlConnection

    ''' <summary>
    ''' This function is used to check the user havr required permission or not.If no permision, then it will write the sutaion into permission table.
    ''' </summary>
    ''' <param name="SPWeb"></param>
    ''' <param name="objSPWebApplication"></param>
    ''' <param name="pIsCheckPermissionFromConfigPage"></param>
    ''' <remarks></remarks>
    Public Sub CheckWebPermissions(ByVal SPWeb As SPWeb, ByVal objSPWebApplication As SPWebApplication, Optional ByRef pIsCheckPermissionFromConfigPage As Boolean = True)
        On Error GoTo ErrorHandler
        Dim objDataTable As New System.Data.DataTable
        Dim objDataAdapter As New SqlDataAdapter
        Dim sPermission As String
        sPermission = ""
        ' ElseIf stops at the first missing right, so sPermission names at most one; it only
        ' drives the non-empty test below.
        If SPWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then
            sPermission = "- Browse Directories"
        ElseIf SPWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then
            sPermission = sPermission & vbNewLine & "- View Pages"
        ElseIf SPWeb.DoesUserHavePermissions(SPBasePermissions.ViewUsageData) = False Then
            sPermission = sPermission & vbNewLine & "- ViewUsageData"
        End If
        If sPermission <> "" Then
            ' ByRef, so the caller's flag becomes False; it stays unchanged when all rights are
            ' present.
            pIsCheckPermissionFromConfigPage = False
            Pelvera.PELMEDOR.Common.GUserPermissionError = True
            Dim SQLStatement As String = SPWeb.Url
            objDataAdapter = New SqlDataAdapter("SELECT * FROM UserPermErrorTable" & Pelvera.PELMEDOR.Common.TaskTableName, _dbConnection)
            Dim objCommandBuilder As New SqlCommandBuilder(objDataAdapter)
            ' The builder derives the INSERT from the SELECT's schema; Fill gives the table its
            ' columns, and Update then inserts only the newly added row.
            objDataAdapter.InsertCommand = objCommandBuilder.GetInsertCommand

            objDataAdapter.Fill(objDataTable)
            If (Not objDataTable Is Nothing) Then
                Dim objDataRow As DataRow = objDataTable.NewRow()
                Dim cmbAlternateURLZone As SPUrlZone = Pelvera.PELMEDOR.CommonFunctions.FindUrlZone(_siteUrl)
                objDataRow("Web Application") = objSPWebApplication.GetResponseUri(cmbAlternateURLZone).ToString()
                objDataRow("Web URL") = SPWeb.Url
                objDataRow("Resolution") = "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at web application level:" & vbNewLine & "   - Browse Directories" & vbNewLine & "   - View Pages" & vbNewLine & "   - View Usage Data"
                objDataTable.Rows.Add(objDataRow)
                objDataRow = Nothing
                objDataAdapter.Update(objDataTable)
            End If

            If Not objDataTable Is Nothing Then
                objDataTable = Nothing
            End If

            objDataAdapter = Nothing

            If Not SPWeb Is Nothing Then
                SPWeb.Close()
                SPWeb.Dispose()
                ' SPWeb is ByVal, so this clears only the local copy; the caller still holds the
                ' disposed object.
                SPWeb = Nothing
            End If
            If _dateRangeInitialized Then
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "CheckPermission()", "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at web application level" & ":- Browse Directories,View Pages,View Usage Data (URL-" & SQLStatement & ")")
            End If
        End If
        Exit Sub
ErrorHandler:
        Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "CheckPermission()", Err.Number & vbTab & Err.Description & vbTab & objSPWebApplication.Name)
        ' Resume Next continues after the failing statement, so a failed Fill or Update is logged
        ' and the method keeps running.
        Resume Next
    End Sub
End Class
