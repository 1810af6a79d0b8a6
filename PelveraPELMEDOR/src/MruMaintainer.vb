' Keeps a most-recently-used list of URLs, each tagged with a scope and a last-access time, and
' stores it as MRU.xml through XmlSerializer. MruMaintainer holds one shared list that is loaded
' on the first read of MruUrls. AddToMruList changes that list in memory only. Shrink is the only
' caller of Save: it writes the 20 newest entries of each of the scopes WebApp, Site and List.
' Load reads from the folder given by Common.RetrieveDataFromConfiguration, while Save writes
' under Common.CommonAppDataPath.
Imports System.Xml.Serialization
Imports System.IO

<XmlRoot(ElementName:="MostRecentlyUsedUrls")>
Public Class MostRecentlyUsedSharePointUrlList
    Private _AllUrls As New List(Of RecentUrl)
    <XmlElement(ElementName:="Url")>
    Public Property AllUrls() As List(Of RecentUrl)
        Get
            Return _AllUrls
        End Get
        Set(ByVal value As List(Of RecentUrl))
            _AllUrls = value
        End Set
    End Property
End Class
''' <summary>
''' Serialized as a Url element with Scope and Accessed attributes and the URL itself as the element
''' text.
''' </summary>
Public Class RecentUrl
    Private _Scope As String
    <XmlAttribute("Scope")>
    Public Property Scope() As String
        Get
            Return _Scope
        End Get
        Set(ByVal value As String)
            _Scope = value
        End Set
    End Property
    Private _Accessed As DateTime
    <XmlAttribute("Accessed")>
    Public Property Accessed() As DateTime
        Get
            Return _Accessed
        End Get
        Set(ByVal value As DateTime)
            _Accessed = value
        End Set
    End Property
    Private _Url As String
    <XmlText()>
    Public Property Url() As String
        Get
            Return _Url
        End Get
        Set(ByVal value As String)
            _Url = value
        End Set
    End Property
End Class
Public Class MruMaintainer
    ''' <summary>
    ''' Stays Nothing until MruUrls is first read, and is then shared by every caller.
    ''' </summary>
    Private Shared _MruUrls As MostRecentlyUsedSharePointUrlList = Nothing
    Public Shared ReadOnly Property MruUrls() As MostRecentlyUsedSharePointUrlList
        Get
            ' Load always leaves a non-Nothing list, so only the first read loads the file.
            If _MruUrls Is Nothing Then
                Load()
            End If
            Return _MruUrls
        End Get
    End Property

    Private Shared Sub Load()
        Try
            Dim folderPath As String = Common.RetrieveDataFromConfiguration()
            If File.Exists(folderPath & "\SharePoint Farm Reporter Settings\MRU.xml") Then
                Using objStreamReader As TextReader = New StreamReader(folderPath & "\SharePoint Farm Reporter Settings\MRU.xml")
                    Dim serializer As New XmlSerializer(GetType(MostRecentlyUsedSharePointUrlList))
                    Dim obj As Object = serializer.Deserialize(objStreamReader)
                    objStreamReader.Close()
                    _MruUrls = CType(obj, MostRecentlyUsedSharePointUrlList)
                End Using
            End If

        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MruMaintainer", "Load", ex.Message)
        End Try
        ' Falls back to an empty list when the file is missing, fails to read or deserializes to
        ' nothing, so callers never get Nothing.
        If _MruUrls Is Nothing Then
            _MruUrls = New MostRecentlyUsedSharePointUrlList()
        End If
    End Sub
    ''' <summary>
    ''' Replaces MRU.xml with the given list; any exception is logged and not rethrown.
    ''' </summary>
    Private Shared Sub Save(ByVal urlList As MostRecentlyUsedSharePointUrlList)
        Try
            Using objStreamWriter As TextWriter = New StreamWriter(Common.CommonAppDataPath & "\SharePoint Farm Reporter Settings\" & "MRU.xml")
                Dim serializer As New XmlSerializer(GetType(MostRecentlyUsedSharePointUrlList))
                serializer.Serialize(objStreamWriter, urlList)
                objStreamWriter.Close()
            End Using
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MruMaintainer", "Save", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' An entry is matched on both URL and scope, so the same URL under two scopes is kept as two
    ''' entries. A repeat call only refreshes Accessed, so each URL and scope pair appears at most
    ''' once in lists built by this method.
    ''' </summary>
    Public Shared Sub AddToMruList(ByVal url As String, ByVal scope As String)
        Try
            Dim obj = From info In MruUrls.AllUrls _
           Where info.Url = url And info.Scope = scope _
           Select info
            Dim urlObjectInfo As RecentUrl = obj.FirstOrDefault
            If (urlObjectInfo Is Nothing) Then
                urlObjectInfo = New RecentUrl()
                urlObjectInfo.Accessed = DateTime.Now
                urlObjectInfo.Url = url
                urlObjectInfo.Scope = scope
                MruUrls.AllUrls.Add(urlObjectInfo)
            Else
                urlObjectInfo.Accessed = DateTime.Now
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "AddToMruList", url, scope, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Example: with 25 WebApp entries, 3 Site entries and no List entries, the saved file holds
    ''' the 20 newest WebApp entries plus all 3 Site entries. Entries under any other scope are left
    ''' out of the file.
    ''' </summary>
    Public Shared Sub Shrink()
        Try
            Dim webAppObjects = From info In MruUrls.AllUrls _
          Where info.Scope = "WebApp" _
               Order By info.Accessed Descending _
          Take 20 _
          Select info
            Dim siteObjects = From info In MruUrls.AllUrls _
           Where info.Scope = "Site" _
            Order By info.Accessed Descending _
            Take 20 _
            Select info
            Dim listObjects = From info In MruUrls.AllUrls _
            Where info.Scope = "List" _
            Order By info.Accessed Descending _
            Take 20 _
            Select info
            ' A new list is built, so the shared in-memory list keeps all its entries and only the
            ' saved copy is trimmed.
            Dim mostRecentlyUsedObjects As New MostRecentlyUsedSharePointUrlList()
            mostRecentlyUsedObjects.AllUrls.AddRange(webAppObjects)
            mostRecentlyUsedObjects.AllUrls.AddRange(siteObjects)
            mostRecentlyUsedObjects.AllUrls.AddRange(listObjects)
            Save(mostRecentlyUsedObjects)
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "Shrink", ex.Message)
        End Try
    End Sub

End Class
