Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class AuditReportBuilder
    Implements IPermissionReporter

#Region "Local Variables"
    'Local variables
    Private _reportLabel As String
    Private _siteUrl As String
    Private _listTemplateNames As String
    Private _permissionTargets As String
    'Datatable that we use to get all the required data to write into the DB
    'DataAdapter object that we will use to store the datatable in our DB
    Private _siteCollectionUrl As String
    Private _siteUserInfoList As SPList

#End Region



End Class
