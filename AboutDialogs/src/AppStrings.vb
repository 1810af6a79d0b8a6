Namespace AppStrings

    ''' <summary>
    ''' The URLs whose audit settings or audit log trimming were found missing while a report
    ''' collected its data; the error report lists them.
    ''' </summary>
    Public Module AuditErrors
        Public arr_WebAppAuditError As New ArrayList
        Public arraudittrimming As New ArrayList
    End Module

    ''' <summary>
    ''' The sites whose user or group access could not be read while a site report collected its
    ''' data.
    ''' </summary>
    Public Module AccessLogs
        Public SiteURLsInsideCollectionUserAccessLog As New ArrayList
        Public SiteURLsInsideCollectionGroupAccessLog As New ArrayList
    End Module

End Namespace
