' Works out which role ids one principal holds on a web by replaying SharePoint audit entries. The
' constructor stores the web and the principal id, and both are used by every member.
' GetLastPermissionOn gets its query from CreateAuditQuery, which limits it to group-creation and
' role-binding events. It reads the entries through the web's audit object and parses each entry's
' event data as XML. It then adds or removes role ids for the matching principal, so the list it
' returns is the net result. Failures are logged and whatever has been collected so far is
' returned.
Imports Microsoft.SharePoint
Imports System.Collections.Generic
Imports Microsoft.SharePoint.Administration
Imports System.Xml
Imports Pelvera.Office.Application.Logging

Friend Class PermissionAuditor

#Region "#Local Variables"

    ''' <summary>
    ''' Matched against the principalid element of each entry's event data, and also the id looked
    ''' up by IsUserPrincipal.
    ''' </summary>
    Private mPrincipalId As Integer
    Private mWeb As SPWeb
    Private vSPGroup As SPGroup = Nothing
    Private vSPUser As SPUser = Nothing
#End Region

#Region "#Constructor"

    ''' <summary>
    ''' Only stores the web and the id, and no SharePoint call happens here; the web is used later,
    ''' so it must stay usable for as long as this object is used.
    ''' </summary>
    Public Sub New(ByVal pWebObj As SPWeb, ByVal pPrincipalId As Integer)
        mWeb = pWebObj
        mPrincipalId = pPrincipalId
    End Sub

#End Region

#Region "#Methods"

    ''' <summary>
    ''' True only when the web's user collection returns a non-null user for the id that is not a
    ''' domain group.
    ''' </summary>
    Private ReadOnly Property IsUserPrincipal() As Boolean
        Get
            ' Any failure, including an id that is not a user of this web, gives False.
            Dim vResult As Boolean = True
            Try
                Dim vUser As SPUser = mWeb.Users.GetByID(mPrincipalId)
                vResult = vUser IsNot Nothing AndAlso Not vUser.IsDomainGroup
            Catch ex As Exception
                vResult = False
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "IsUserPrincipal", mWeb.Url, mPrincipalId, ex.Message)
            End Try
            Return vResult
        End Get
    End Property

#End Region

#Region "#Function to Create Query"

    Public Function CreateAuditQuery(ByVal pFromDate As DateTime) As SPAuditQuery
        Dim vAuditQuery As SPAuditQuery = Nothing
        Try
            ' The query is scoped to the web's site collection, but the entries are later read
            ' through this web's audit object.
            vAuditQuery = New SPAuditQuery(mWeb.Site)
            If vAuditQuery IsNot Nothing Then
                vAuditQuery.AddEventRestriction(SPAuditEventType.SecGroupCreate)
                vAuditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindUpdate)
                ' The range ends one second before pFromDate; for example, a pFromDate of 10:00:00
                ' gives an end of 09:59:59.
                vAuditQuery.SetRangeEnd(pFromDate.AddSeconds(-1)) 'to restric duplicate entries
                ' Entries are not narrowed to a user here: RestrictToUser keeps the entries that
                ' user performed, not the changes made to the principal. GetLastPermissionOn
                ' filters them by principalid.
            End If
        Catch ex As Exception
            ' On failure the query may be Nothing or partly built, and it is returned as it is.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "CreateAuditQuery", mWeb.Url, pFromDate, mPrincipalId, ex.Message)
        End Try
        Return vAuditQuery
    End Function

#End Region

#Region "#Function to Fetch the Audit Entries"

    ''' <summary>
    ''' Replays entries in the order the collection yields them: "ensure added" adds a role id once
    ''' and "ensure removed" drops it, so the list ends as the net set. For example, add 5, add 7,
    ''' then remove 5 returns [7]. A repeated add or the removal of an absent id is only logged.
    ''' </summary>
    Public Function GetLastPermissionOn(ByVal pFromDate As DateTime) As List(Of Integer)
        Dim vListOfRoleIDs As New List(Of Integer)

        Try
            Dim vAuditQuery As SPAuditQuery = CreateAuditQuery(pFromDate)
            Dim vAudit As SPAudit = mWeb.Audit
            Dim vAuditEntries As SPAuditEntryCollection = vAudit.GetEntries(vAuditQuery)
            If vAuditEntries.Count > 0 Then
                For Each vAuditEntry As SPAuditEntry In vAuditEntries
                    ' The per-entry try means a malformed entry or a non-numeric id is logged and
                    ' skipped without stopping the loop.
                    Try
                        Dim doc As New XmlDocument()
                        ' With no resolver, external references in the event data are not fetched.
                        doc.XmlResolver = Nothing
                        ' Wrapping the data in one root lets LoadXml accept several sibling
                        ' elements; the lookups below read the children of that root.
                        doc.LoadXml(String.Format("<EventData>{0}</EventData>", vAuditEntry.EventData))
                        Dim principalIdNode As XmlElement = doc.FirstChild.Item("principalid")
                        If principalIdNode IsNot Nothing Then
                            ' Entries about any other principal are ignored.
                            If mPrincipalId = CInt(principalIdNode.InnerText) Then
                                Dim vOperationNode As XmlElement = doc.FirstChild.Item("operation")
                                Dim vRoleIdNode As XmlElement = doc.FirstChild.Item("roleid")
                                If vOperationNode IsNot Nothing AndAlso vRoleIdNode IsNot Nothing Then
                                    Dim vOperationVal As String = vOperationNode.InnerText
                                    Dim vRoldIDVal As Integer = CInt(vRoleIdNode.InnerText)
                                    ' Operation values other than these two leave the list
                                    ' unchanged.
                                    If vOperationVal = "ensure added" Then
                                        If Not vListOfRoleIDs.Contains(vRoldIDVal) Then
                                            vListOfRoleIDs.Add(vRoldIDVal)
                                        Else
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "GetLastPermissionOn", "Role already exist", vRoldIDVal.ToString())
                                        End If
                                    ElseIf vOperationVal = "ensure removed" Then
                                        If vListOfRoleIDs.Contains(vRoldIDVal) Then
                                            vListOfRoleIDs.Remove(vRoldIDVal)
                                        Else
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "GetLastPermissionOn", "Role not exist", vRoldIDVal.ToString())
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "GetLastPermissionOn", "Inner loop", mWeb.Url, pFromDate, mPrincipalId, ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            ' An outer failure, such as in the query or the entry fetch, still returns the ids
            ' collected so far.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionManipulator", "GetLastPermissionOn", mWeb.Url, pFromDate, mPrincipalId, ex.Message)
        End Try
        Return vListOfRoleIDs
    End Function

#End Region

End Class
