Imports System.Xml
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.PELMEDOR
Imports Pelvera.Office.Application.Logging

Partial Public Class SiteReportGenerator
    Implements IPermissionReporter

End Class
