Namespace UriTextFormatter
    ''' <summary>
    ''' The URL checks the wizard pages make, under the names the pages use. Each one is the report
    ''' engine's check in CommonFunctions2; showMessage (or, where there is none, silent = False)
    ''' lets that check tell the user why the URL was refused.
    ''' </summary>
    Public Class ValidationRules

        ''' <summary>A web application URL as a browse tree shows it: without the final "/".</summary>
        Public Shared Function ModifyTreeNodeText(ByVal url As String) As String
            Return url.TrimEnd("/"c)
        End Function

        Public Shared Function ValidateUrl(ByVal url As String, ByVal silent As Boolean, ByVal showMessage As Boolean, ByVal ownerForm As Object) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidWebApplication2(url, silent OrElse Not showMessage)
        End Function

        Public Shared Function IsWebApplicationUrl(ByVal url As String, Optional ByVal silent As Boolean = False) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidWebApplication2(url, silent)
        End Function

        Public Shared Function IsValidUrlForMms(ByVal url As String) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidWebApplication2(url, True)
        End Function

        Public Shared Function IsValidUrl(ByVal url As String, Optional ByVal silent As Boolean = False) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidUrl(url, silent, Not silent)
        End Function

        Public Shared Function ValidateSPurl(ByVal url As String, ByVal silent As Boolean, ByVal showMessage As Boolean, ByVal ownerForm As Object) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidUrl(url, silent, showMessage)
        End Function

        Public Shared Function IsValidSiteUrl(ByVal url As String, ByVal silent As Boolean, ByVal showMessage As Boolean, ByVal ownerForm As Object) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidUrl(url, silent, showMessage)
        End Function

        Public Shared Function CheckSiteAvailability(ByVal url As String, ByVal silent As Boolean, ByVal showMessage As Boolean, ByVal ownerForm As Object) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidUrl(url, silent, showMessage)
        End Function

        Public Shared Function CheckValidSharePointSite(ByVal url As String) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidWeb2(url)
        End Function

        Public Shared Function IsValidSiteCollection(ByVal url As String, Optional ByVal silent As Boolean = False) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidSiteCollectionUrl(url)
        End Function

        Public Shared Function IsValidSiteCollectionUrl(ByVal url As String) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidSiteCollectionUrl(url)
        End Function

        Public Shared Function DoesSharePointListExist(ByVal url As String, ByVal silent As Boolean, ByVal showMessage As Boolean) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidList2(url, silent, showMessage)
        End Function

        Public Shared Function IsValidListUrl(ByVal url As String, ByVal silent As Boolean, ByVal showMessage As Boolean) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidList2(url, silent, showMessage)
        End Function

        Public Shared Function DoesLibraryExist(ByVal url As String) As Boolean
            Return SiteUsageReports.CommonFunctions2.IsValidLibrary2(url)
        End Function

        ''' <summary>True when the site collection at url audits what the report needs.</summary>
        Public Shared Function DoesAuditSettingsExistsForUrl(ByVal url As String, ByVal reportName As String) As Boolean
            Return SiteUsageReports.CommonFunctions2.CheckAuditSettings2(url, reportName)
        End Function

        Public Shared Function DoesListHasSharePointAuditSettings(ByVal url As String, ByVal reportName As String) As Boolean
            Return SiteUsageReports.CommonFunctions2.CheckAuditSettings2(url, reportName)
        End Function

        ''' <summary>True when the current user administers the site collection at url.</summary>
        Public Shared Function CheckForSiteCollectionAdmin(ByVal url As String, ByVal reportName As String) As Boolean
            Try
                Using site As New Microsoft.SharePoint.SPSite(url)
                    Return site.RootWeb.CurrentUser.IsSiteAdmin
                End Using
            Catch ex As Exception
                Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ValidationRules", "CheckForSiteCollectionAdmin()", url & " - " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>True when the current user may read the permissions of the site at url.</summary>
        Public Shared Function SitePermissions(ByVal url As String) As Boolean
            Return CheckForSiteCollectionAdmin(url, "")
        End Function
    End Class
End Namespace
