' Checks whether the current account may browse directories, view pages and view usage data on a
' SharePoint web. When any right is missing, it adds a resolution row to a SQL table, sets a
' global error flag and closes the web. The fields hold the report URL, an open SQL connection and
' the scheduled-run flag, and CheckWebPermissions reads all three.
Imports System.Data.SqlClient
Imports Pelvera.Office.Application.Logging
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR

Partial Public Class WebApplicationReportCategory2
    Implements IPermissionReporter

    Private _targetUrl As String
    Private _databaseConnection As SqlConnection
    Private _isScheduledTask As Boolean

#Region " Check for Permission "
    ''' <summary>
    ''' Validation is only ever set to False, so the caller supplies its starting value. On failure
    ''' the web passed in is closed and disposed, so the caller should not use it once Validation
    ''' comes back False.
    ''' </summary>
    Public Sub CheckWebPermissions(ByVal oSpWeb As SPWeb, ByVal objWebApplication As SPWebApplication, Optional ByRef Validation As Boolean = True)
        ' Any failing step is logged with the application name, and execution resumes at the
        ' following statement, so a failed Fill still reaches the row and update steps.
        On Error GoTo ErrHandler
        Dim objTable As New DataTable
        Dim objData As New SqlDataAdapter

        Dim ErrMsg As String
        Dim obuilder As SqlCommandBuilder
        Dim drow As DataRow
        Dim sURL As String

        Dim iUrlZone As SPUrlZone
        ' The zone found from the report URL picks which response URL of the web application goes
        ' into the row.
        iUrlZone = CommonFunctions.FindUrlZone(_targetUrl)

        ErrMsg = ""
        ' ErrMsg only signals that some right is missing. The stored resolution always lists all
        ' three rights.
        If oSpWeb.DoesUserHavePermissions(SPBasePermissions.BrowseDirectories) = False Then ErrMsg = "- Browse Directories"
        If oSpWeb.DoesUserHavePermissions(SPBasePermissions.ViewPages) = False Then ErrMsg = ErrMsg & vbNewLine & "- View Pages"
        If oSpWeb.DoesUserHavePermissions(SPBasePermissions.ViewUsageData) = False Then ErrMsg = ErrMsg & vbNewLine & "- ViewUsageData"

        If ErrMsg <> "" Then
            Validation = False
            Common.GUserPermissionError = True
            sURL = oSpWeb.Url
            ' Loading the whole table lets the command builder derive an INSERT. Update then sends
            ' only the newly added row.
            objData = New SqlDataAdapter("SELECT * FROM UserPermErrorTable", _databaseConnection)
            obuilder = New SqlCommandBuilder(objData)
            objData.InsertCommand = obuilder.GetInsertCommand
            objData.Fill(objTable)
            If objTable IsNot Nothing Then
                drow = objTable.NewRow
                drow("Web Application") = objWebApplication.GetResponseUri(iUrlZone).ToString
                drow("Web URL") = oSpWeb.Url
                drow("Resolution") = "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at web application level:" & vbNewLine & "   - Browse Directories" & vbNewLine & "   - View Pages" & vbNewLine & "   - View Usage Data"
                objTable.Rows.Add(drow)
                drow = Nothing
                objData.Update(objTable)
            End If

            If objTable IsNot Nothing Then objTable = Nothing
            objData = Nothing
            If oSpWeb IsNot Nothing Then oSpWeb.Close() : oSpWeb.Dispose() : oSpWeb = Nothing
            ' Only scheduled runs write this entry to the log.
            If _isScheduledTask Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "CheckPermission()", "Ensure '" & Environment.UserDomainName & "\" & Environment.UserName & "' has the following rights at web application level:- Browse Directories,View Pages,View Usage Data" & " (URL-" & sURL & ")")
            End If
        End If
        Exit Sub
ErrHandler:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationReportCategory", "CheckPermission()", Err.Number & vbTab & Err.Description & vbTab & objWebApplication.Name)
        Resume Next
    End Sub
#End Region

End Class

Public Enum AccessLevel As Integer
    None = 0
    [Partial] = 1
    Limited = 2
    Full = 3
End Enum

Public Interface IPermissionReporter
    Sub SetReportName(ByVal reportName As String)
    Sub StartDataCollection(Optional ByRef cancelRequested As Boolean = False, Optional ByVal isPrintOnly As Boolean = False)
End Interface
