' Writer moved out of SiteReportGenerator.SiteMembers.vb (Effective Permissions of sites).
' SiteUsageReports builds it into its SiteUsageReporter; SiteReports' copy of the class is not built.
Partial Public Class SiteUsageReporter

    ''' <summary>
    ''' Writes effective-permission rows for one web. The users come from _userSelection, which can
    ''' be the whole site user list, a semicolon-separated set of names, or a single name. The web
    ''' is closed and disposed before the method returns, so the caller hands it over and must not
    ''' use it afterward.
    ''' </summary>
    Private Sub GetSitePermissionsInformation3(ByVal web As SPWeb)
        Try
            ' Scope 1 checks for cancellation and runs CheckSitePermissions before doing any work,
            ' but it does not check the URL. The other scopes check the URL but do not poll for
            ' cancellation.
            If _reportScope = 1 Then
                Try
                    If IsCancellationRequested() Then
                        Return
                    End If
                    CheckSitePermissions(web)
                    Dim selection As String = _userSelection
                    Dim userInfoList As SPList = web.SiteUserInfoList
                    ' The site user info list is stored in the shared UserList field before any of
                    ' the writer methods are called.
                    UserList = userInfoList
                    ' In this branch the match on the all-users text is case-sensitive, while the
                    ' branch for other scopes ignores case.
                    If selection = "All users/groups in the site collection" Then
                        Try
                            ProcessSiteUsers(userInfoList, web)
                        Catch ex As Exception
                            ' Each failure is logged with a tag naming the scope and case, the
                            ' exception message and the web URL, and the method then goes on to
                            ' the dispose step.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteEffectivePermissions()", New Object() {"Report Scope 1", "All users", ex.Message, web.Url})
                        End Try
                    ElseIf selection.Contains(";") Then
                        ' For example, "a;b;" splits into three entries, the last one empty, and
                        ' every entry, including the empty one, is passed to
                        ' WriteEffectivePermissions. Each call has its own Try, so a failing name
                        ' is logged and the remaining names still run.
                        Dim users As String() = Split(selection, ";")
                        For index As Integer = 0 To UBound(users)
                            Try
                                WriteEffectivePermissions(web, users(index), "")
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteEffectivePermissions()", New Object() {"Report Scope 1", "enum userarray", ex.Message, web.Url})
                            End Try
                        Next
                    Else
                        Try
                            WriteEffectivePermissions(web, selection, "")
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteEffectivePermissions()", New Object() {"Report Scope 1", "singleuser", ex.Message, web.Url})
                        End Try
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteEffectivePermissions()", New Object() {"Report Scope 1", "Enum web Collection", ex.Message, web.Url})
                End Try
            Else
                Try
                    ' A web is processed here only when its URL passes IsValidUrl with the current
                    ' hidden-item setting.
                    If Not (web Is Nothing) And CommonFunctions2.IsValidUrl(web.Url, _includeHidden, False, Nothing) Then
                        Dim selection As String = _userSelection
                        Dim userInfoList As SPList = web.SiteUserInfoList
                        UserList = userInfoList
                        If String.Equals(selection, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
                            Try
                                If userInfoList IsNot Nothing Then
                                    ProcessSiteUsers(userInfoList, web)
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteEffectivePermissions()", New Object() {"All Users", ex.Message})
                            End Try
                        Else
                            Try
                                If selection.Contains(";") Then
                                    Dim users As String() = Split(selection, ";")
                                    ' Here the whole loop shares one Try, so the first name that
                                    ' fails is logged and the names after it are skipped.
                                    For index As Integer = 0 To UBound(users)
                                        WriteEffectivePermissions(web, users(index), "")
                                    Next
                                Else
                                    WriteEffectivePermissions(web, selection, "")
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteEffectivePermissions()", New Object() {"Specific", ex.Message})
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSiteEffectivePermissions()", New Object() {"Report Scope 2 or 3", ex.Message, web.Url})
                End Try
            End If
            ' This runs after either scope branch, because the inner Try blocks catch their own
            ' errors and let control reach this point.
            If web IsNot Nothing Then
                web.Close()
                web.Dispose()
                web = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetSitePermissionsInformation()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url)
        End Try
    End Sub
End Class
