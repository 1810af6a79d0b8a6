Partial Public Class DataTableOperations

    ''' <summary>
    ''' The web application tables. With a web application URL, the managed metadata table is
    ''' added, its term level columns read from that web application's term store.
    ''' </summary>
    Public Shared Function GetWebApplicationTablesCollection(ByVal url As String) As Hashtable
        Dim tablesAndQueries As Hashtable = WebApplicationTablesAndQueries(url)
        If url <> "" Then
            Dim managedMetadataColumns As String = CStr(GetManagedMetadataFormatFields(url))
            If managedMetadataColumns <> "" Then
                tablesAndQueries("ManagedMetadataTable") = managedMetadataColumns
            End If
        End If
        Return tablesAndQueries
    End Function

    Public Shared Function GetSiteTablesCollection() As Hashtable
        Return SiteTablesAndQueries()
    End Function

    ''' <summary>
    ''' The list tables. With a list, the list metadata table is added, its columns taken from the
    ''' list's view or content type named by view, as metadataFormat says.
    ''' </summary>
    Public Shared Function CollectListData(ByVal list As SPList, ByVal url As String, ByVal view As String, ByVal metadataFormat As String, ByVal reportName As String) As Hashtable
        Dim tablesAndQueries As Hashtable = ListTablesAndQueries(list, url, view, metadataFormat, reportName)
        If list IsNot Nothing Then
            Dim metadataColumns As String = ListMetadataCollections(list, view, metadataFormat)
            If metadataColumns <> "" Then
                tablesAndQueries("ListMetadataCollectionTable") = metadataColumns
            End If
        End If
        Return tablesAndQueries
    End Function
End Class
