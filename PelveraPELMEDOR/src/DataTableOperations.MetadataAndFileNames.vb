' Builds column layouts and file-name strings for metadata reports from SharePoint data.
' ListMetadataCollections turns a list view's or content type's fields into comma-separated
' bracketed nVarchar column definitions, using GetFieldDisplayName for view fields and a Hashtable
' to catch repeated names. GetManagedMetadataFormatFields walks every site collection of a web
' application and calls LoadTaxonomyTermTotals, which with the recursive GetTermNameCollection
' records each term's path length in the shared termTotals list. The deepest path is then turned
' into Term Level columns, so termTotals must be cleared before the walk, which
' GetManagedMetadataFormatFields does first. The remaining functions map report names to fixed
' header lists and build an "@#@"-separated name from a web application, site or list URL.
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging

Partial Public Class DataTableOperations

#Region " Create Collection Column "

    ''' <summary>
    ''' lists Metadata Collections 
    ''' </summary>
    ''' <param name="list"></param>
    ''' <param name="view"></param>
    ''' <param name="metadataFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ListMetadataCollections(ByVal list As SPList, ByVal view As String, ByVal metadataFormat As String) As String
        ' Returns a comma-separated list of bracketed column definitions: six fixed location
        ' columns, then one nVarchar(3999) column per field of the named view (metadataFormat
        ' "View") or per visible field of the named content type (metadataFormat "ContentType"),
        ' then a Version column when no collected name is "Version". In the ContentType case the
        ' view parameter carries the content type name.
        Dim fieldCollectionStructure As String = ""
        Dim fieldSourceFound As Boolean = False
        ' Keys are the names already used. Add throws on a repeated key, and the Catch blocks
        ' below rely on that to detect duplicates. Its Count also tells the later checks whether
        ' any field was collected.
        Dim duplicateNameTable As New Hashtable

        If fieldCollectionStructure = "" Then
            Dim viewCollection As SPViewCollection = list.Views
            Dim viewFieldCollection As SPViewFieldCollection = Nothing
            For Each viewobj As SPView In viewCollection
                ' The loop does not stop at the first match, so when several views share a title
                ' ignoring case, the fields of the last one are used.
                If String.Equals(viewobj.Title, view, StringComparison.InvariantCultureIgnoreCase) Then
                    viewFieldCollection = viewobj.ViewFields()
                End If
            Next

            ' dupFieldCount is reset to zero after each duplicate, so every renamed field gets the
            ' suffix "_1" before it is handed to checkValidNames. fieldQueue keeps names in the
            ' order they were accepted, and that order becomes the column order.
            Dim dupFieldCount As Integer = 0
            Dim dupFieldList As List(Of String) = New List(Of String)
            Dim fieldQueue As Queue
            fieldQueue = New Queue()
            ' Only a "View" request with a matching view takes this branch. A "View" request whose
            ' view is missing falls to the Else branch, collects no fields, and is returned empty
            ' by the check on fieldSourceFound at the end.
            If Not viewFieldCollection Is Nothing And metadataFormat = "View" Then
                fieldSourceFound = True
                fieldCollectionStructure = "[Web URL] nVarchar(2500), [Web Title] nVarchar(1250), [List URL] nVarchar(2500), [List Name] nVarchar(1250), [Item URL] nVarchar(1250),  [Item Name] nVarchar(1250), "
                For j As Integer = 0 To viewFieldCollection.Count - 1
                    fieldSourceFound = True
                    ' View fields hold internal names. This maps each one to the list field's
                    ' title, so the column carries the display name.
                    Dim fieldName As String = GetFieldDisplayName(viewFieldCollection(j), list)
                    Dim checkedName As String = ""
                    Try
                        duplicateNameTable.Add(fieldName, "")
                        fieldQueue.Enqueue(fieldName)
                    Catch ex As Exception
                        'If an exception occurs here, it is due to a duplicate column name.
                        'So, just change the column name by adding '_' + a unique id ex: columnName_5
                        dupFieldCount = dupFieldCount + 1
                        ' Example: a second field titled "Status" becomes "Status_1" and is
                        ' passed, with the queue and the table, to checkValidNames.
                        fieldName = fieldName + "_" + dupFieldCount.ToString()
                        checkedName = checkValidNames(fieldName, fieldQueue, dupFieldCount, duplicateNameTable)
                        dupFieldCount = 0
                    End Try
                Next
                For Each fieldName As String In fieldQueue
                    ' Closing brackets are doubled so a name stays one bracketed identifier. For
                    ' example, "A]B" is written as "[A]]B] nVarchar(3999), ".
                    fieldCollectionStructure = (String.Format("{0}[{1}] nVarchar(3999), ", fieldCollectionStructure, fieldName.Replace("]", "]]")))
                Next
            Else
                ' This branch runs for a missing view, for "ContentType" and for any other
                ' metadataFormat value. Only "ContentType" adds columns after the fixed six.
                Dim columns As String = "[Web URL] nVarchar(2500), [Web Title] nVarchar(1250), [List URL] nVarchar(2500), [List Name] nVarchar(1250), [Item URL] nVarchar(1250),  [Item Name] nVarchar(1250), "
                fieldCollectionStructure = (String.Format("{0}{1}", fieldCollectionStructure, columns))

                If metadataFormat = "ContentType" Then
                    Dim fieldCollectionType As SPFieldCollection = Nothing
                    Dim contentTypeCollection As SPContentTypeCollection = list.ContentTypes
                    Try
                        ' As with views, the last content type whose name equals view ignoring
                        ' case is the one used.
                        For Each contentType As SPContentType In contentTypeCollection
                            If String.Equals(contentType.Name, view, StringComparison.InvariantCultureIgnoreCase) Then
                                fieldCollectionType = contentType.Fields
                            End If
                        Next
                    Catch ex As Exception
                        If duplicateNameTable.Count = 0 Then
                            If metadataFormat = "View" Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListMetadataCollections()", "The Given View '" & view & "' is Not Found for the list '" & list.Title & "'")
                            ElseIf metadataFormat = "ContentType" Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListMetadataCollections()", "The Given Content type '" & view & "' is Not Found for the list '" & list.Title & "'")
                            End If
                            fieldCollectionStructure = ""
                        End If
                    End Try
                    ' If no content type matched, fieldCollectionType is still Nothing and the For
                    ' Each throws. The Catch below then logs and clears the result.
                    Try
                        Dim checkedName As String = ""
                        For Each field As SPField In fieldCollectionType
                            fieldSourceFound = True
                            ' Hidden fields are skipped and take no part in duplicate detection.
                            If field.Hidden = False Then
                                Try
                                    duplicateNameTable.Add(field.Title, "")
                                    fieldQueue.Enqueue(field.Title)
                                Catch ex As Exception
                                    'If an exception occurs here, it is due to a duplicate column name.
                                    'So, just change the column name by adding '_' + a unique id ex: columnName_5
                                    dupFieldCount = dupFieldCount + 1
                                    ' Here the suffix is written to the field object's own Title
                                    ' property, not to a local variable as in the view branch.
                                    field.Title = field.Title + "_" + dupFieldCount.ToString()
                                    checkedName = checkValidNames(field.Title, fieldQueue, dupFieldCount, duplicateNameTable)
                                    dupFieldCount = 0
                                End Try
                            End If
                        Next
                        For Each fieldName As String In fieldQueue
                            fieldCollectionStructure = (String.Format("{0}[{1}] nVarchar(3999), ", fieldCollectionStructure, fieldName.Replace("]", "]]")))
                        Next
                    Catch ex As Exception
                        If duplicateNameTable.Count = 0 Then
                            If metadataFormat = "View" Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListMetadataCollections()", "The Given View '" & view & "' is Not Found for the list '" & list.Title & "'")
                            ElseIf metadataFormat = "ContentType" Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListMetadataCollections()", "The Given Content type '" & view & "' is Not Found for the list '" & list.Title & "'")
                            End If
                        End If
                        ' Any failure while reading content type fields discards the whole
                        ' structure built so far, including the fixed columns.
                        fieldCollectionStructure = ""
                    End Try
                End If
            End If

            ' When no names were recorded, the requested view or content type is reported as not
            ' found; which message is logged depends on metadataFormat.
            If duplicateNameTable.Count = 0 Then
                If metadataFormat = "View" Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListMetadataCollections()", "The Given View '" & view & "' is Not Found for the list '" & list.Title & "'")
                ElseIf metadataFormat = "ContentType" Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListMetadataCollections()", "The Given Content type '" & view & "' is Not Found for the list '" & list.Title & "'")
                End If
            End If

            ' The Hashtable here uses the default comparer, so the key lookup is case-sensitive
            ' and a field titled "version" does not stop the extra column.
            If Not duplicateNameTable Is Nothing And duplicateNameTable.Count > 0 Then
                'If the collection  does not have a version column  add Version column
                If Not duplicateNameTable.Contains("Version") Then
                    fieldCollectionStructure = fieldCollectionStructure & "[Version] nVarchar(255), "
                End If
            End If

            ' Every definition is appended with a trailing ", ", so the last two characters are
            ' cut. Example: "...[Title] nVarchar(3999), [Version] nVarchar(255), " ends as
            ' "...[Title] nVarchar(3999), [Version] nVarchar(255)".
            If Not fieldCollectionStructure = "" And fieldCollectionStructure.EndsWith(", ") Then
                fieldCollectionStructure = fieldCollectionStructure.Substring(0, fieldCollectionStructure.Length - 2)
            End If

        End If

        ' fieldSourceFound stays False only when no view or content type field was iterated. With no names
        ' collected, the fixed columns are dropped too and an empty string is returned. A matched
        ' but empty view still returns the six fixed columns.
        If fieldSourceFound = False Then
            If duplicateNameTable.Count = 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "ListMetadataCollections()", "List:  " + list.Title + "does not have the view name: " + view)
                fieldCollectionStructure = ""
            End If
        End If
        Return fieldCollectionStructure
    End Function
    ''' <summary>
    ''' Returns the Title of the list field whose InternalName equals internalName, or internalName
    ''' itself when no field matches. The fallback runs inside the loop, so a later match still
    ''' overwrites it with the title. If the list has no fields, the result is an empty string
    ''' unless one of the fixed names below applies.
    ''' </summary>
    Public Shared Function GetFieldDisplayName(ByVal internalName As String, ByVal list As SPList) As String
        Dim displayName As String = ""
        Dim fieldCol As SPFieldCollection = list.Fields
        For Each fieldsObj As SPField In fieldCol
            If fieldsObj.InternalName = internalName Then
                displayName = fieldsObj.Title
            End If
            If displayName = "" Then
                displayName = internalName
            End If
        Next

        ' These fixed column names come back unchanged even if a list field with that internal
        ' name has another title. "Item URL" is not among them and goes through the lookup like
        ' any other field.
        If internalName = "Web URL" Then
            displayName = "Web URL"
        ElseIf internalName = "Web Title" Then
            displayName = "Web Title"
        ElseIf internalName = "List URL" Then
            displayName = "List URL"
        ElseIf internalName = "List Name" Then
            displayName = "List Name"
        ElseIf internalName = "Item Name" Then
            displayName = "Item Name"
        End If

        Return displayName
    End Function

    ''' <summary>
    ''' Returns a pipe-separated header list when fields is non-empty, and nVarchar column
    ''' definitions otherwise. Both hold four fixed taxonomy columns and one Term Level column per
    ''' term level below the term set, counted from the deepest term found in any site collection of
    ''' the web application at url.
    ''' </summary>
    Public Shared Function GetManagedMetadataFormatFields(ByVal url As String, Optional ByVal fields As String = "", Optional ByVal totalNumberOfTermsCollection As Integer = 0) As Object
        On Error GoTo Err
        Dim fieldCollectionStructure As String = ""
        ' termTotals is shared, and LoadTaxonomyTermTotals only appends to it. It must be emptied
        ' here, or values from an earlier call could raise the level count.
        termTotals.Clear()
        'If connected URL is not empty and valid the it's taxonomy will be read
        If (url <> "") Then
            'Start - Checking the given url is valid web application url and  is a valid url or not
            If CommonFunctions.IsValidWebApplication(url, False) And CommonFunctions.IsValidURL(url, False, False) Then
                If (fields <> "") Then
                    fieldCollectionStructure = "Web Application|Available Service Applications|Group|Term Set|"
                Else
                    fieldCollectionStructure = "[Web Application] nVarchar(2500), [Available Service Applications] nVarchar(2500), [Group] nVarchar(2500), [Term Set] nVarchar(2500), "
                End If
                Dim siteCollection As SPSite
                Dim siteCollectionList As Administration.SPSiteCollection
                Dim web As SPWeb = Nothing
                Dim webApp As Administration.SPWebApplication = Administration.SPWebApplication.Lookup(New Uri(url))
                siteCollectionList = webApp.Sites
                If siteCollectionList.Count <> 0 Then

                    'To get total number of Taxonomy term set
                    For Each siteCollection In siteCollectionList
                        ' The taxonomy is read once per site collection and the totals pile up
                        ' across them. Only the largest value is used, so term stores read again
                        ' through another site collection do not change the result.
                        web = siteCollection.OpenWeb()
                        LoadTaxonomyTermTotals(webApp, siteCollection)
                        taxonomyTermLevelCollection.Sort()
                    Next

                    Dim levelCount As Integer = 0
                    taxonomyTermLevelCollection.Sort()
                    Dim resultString As String = ""

                    totalNumberOfTermsCollection = taxonomyTermLevelCollection.Count

                    'For each term set total number of levels will be retrieved
                    For Each i As Integer In taxonomyTermLevelCollection
                        resultString += i.ToString()
                    Next

                    'To get the minimum number of Levels in the term sets
                    If termTotals.Count <> 0 Then
                        ' termTotals was sorted ascending, so the last item is the longest
                        ' recorded path. Every path starts with term store, group and term set, so
                        ' subtracting 3 leaves the number of term levels. Example: a path
                        ' store/group/set/term/child is recorded as 5, giving levelCount 2 and
                        ' "Term Level 1|Term Level 2".
                        levelCount = termTotals.Item(termTotals.Count - 1)
                        If levelCount > 2 Then
                            levelCount -= 3
                        End If
                    End If

                    If (fields <> "") Then
                        If levelCount <> 0 Then
                            For i As Integer = 1 To levelCount
                                fieldCollectionStructure = (String.Format("{0}Term Level {1}|", fieldCollectionStructure, i))
                            Next
                        End If
                        ' Only the trailing pipe is removed. With levelCount 0 the result ends at
                        ' "Term Set".
                        fieldCollectionStructure = fieldCollectionStructure.TrimEnd("|"c)
                    Else
                        'It will construct the column dynamically
                        If levelCount <> 0 Then
                            For i As Integer = 1 To levelCount
                                fieldCollectionStructure = (String.Format("{0} [Term Level {1}] nVarchar(2500), ", fieldCollectionStructure, i))
                            Next
                        End If
                        ' This drops the trailing ", " left by the last definition. Note that the
                        ' Term Level format also puts a space before each bracket.
                        fieldCollectionStructure = fieldCollectionStructure.Substring(0, fieldCollectionStructure.Length - 2)
                    End If

                End If
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DatatableOperations", "GetManagedMetadataFormatFields()", "Unable to connect to '" & url & "'. Please ensure the following: URL is a valid web application URL.")
            End If
            ' End - Checking the given url is valid web application url and  is a valid url or not
        End If
        ' This is the normal exit; returning here keeps execution from falling into the Err label.
        Return fieldCollectionStructure
Err:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetManagedMetadataFormatFields()", Err.Number & vbTab & Err.Description)
        ' Resume Next continues with the statement after the one that failed, so a failure partway
        ' through the walk still lets the function return what was built.
        Resume Next

    End Function

    ''' <summary>
    ''' Walks a term's children depth first. rowArray works as a path stack that the caller has
    ''' already filled with store, group, set and parent term. Each term's name is pushed, the path
    ''' length is recorded in termTotals, the children are visited, and the name is popped before
    ''' the next sibling.
    ''' </summary>
    Public Shared Sub GetTermNameCollection(ByVal termCollection As TermCollection, ByVal rowArray As ArrayList)
        On Error GoTo Err
        For Each t As Term In termCollection
            rowArray.Add(t.Name)
            ' rowArray is the caller's list itself, not a copy, so every name added here is seen
            ' by the caller. Each term at every depth records its full path length, not only leaf
            ' terms.
            termTotals.Add(rowArray.Count)
            If t.TermsCount > 0 Then
                columCollectionCount += 1
                ' When the recursion returns, every name pushed inside it has been popped again,
                ' so rowArray once more ends with t's name.
                GetTermNameCollection(t.Terms, rowArray)
            End If
            ' Pops t's name so the next sibling starts from the parent path. Example: entering
            ' with length 4, a child is recorded as 5 and a grandchild as 6, and the length is
            ' back to 4 after each child.
            If rowArray.Count > 1 Then
                rowArray.RemoveAt(rowArray.Count - 1)
                Continue For
            End If
        Next
        Exit Sub
Err:
        ' Logging is skipped only when the error number is 0 and the description is "Resume
        ' without error."; any other error is logged before execution resumes.
        If Not (Err.Description = "Resume without error.") Or Not Err.Number = 0 Then
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "getTermNameCollection()", Err.Number & vbTab & Err.Description)
        End If
        Resume Next
    End Sub
    ''' <summary>
    ''' Reads the taxonomy of the site collection and collects the number of term levels
    ''' </summary>
    ''' <param name="webApp"></param>
    ''' <param name="site"></param>
    ''' <remarks></remarks>
    Private Shared Sub LoadTaxonomyTermTotals(ByVal webApp As Administration.SPWebApplication, ByVal site As SPSite)
        ' Walks every term store, group, term set and top-level term reachable through the site's
        ' taxonomy session and records each term's path length in termTotals. At the end
        ' termTotals is sorted ascending, so the caller can read the maximum from its end.
        On Error GoTo Err
        ' open site
        Dim ts As New TaxonomySession(site, True)
        TaxonomySession.SyncHiddenList(site)
        ' get term stores
        Dim termStores As TermStoreCollection = ts.TermStores
        Dim rowArray As ArrayList
        rowArray = New ArrayList
        Dim noOfCol As Integer = 4
        Dim dtItem As New System.Data.DataTable
        Dim dr As System.Data.DataRow
        dr = dtItem.NewRow
        If termStores.Count > 0 Then

            ' loop through term stores
            For Each termStore As TermStore In termStores
                Dim groups As GroupCollection = termStore.Groups

                ' loop through groups
                For Each group As Group In groups

                    Dim termSets As TermSetCollection = group.TermSets
                    If termSets.Count = 0 Then
                        rowArray.Add(termStore.Name)
                        rowArray.Add(group.Name)
                    End If


                    If (rowArray.Count > 0) Then
                        rowArray.Clear()
                    End If

                    ' loop through termsets
                    For Each termSet As TermSet In termSets
                        Dim terms As TermCollection = termSet.Terms

                        If terms.Count = 0 Then
                            rowArray.Add(termStore.Name)
                            rowArray.Add(group.Name)
                            rowArray.Add(termSet.Name)
                        End If

                        If (rowArray.Count > 0) Then
                            rowArray.Clear()
                        End If

                        ' loop through terms
                        For Each term As Term In terms
                            ' A top-level term's path always has four entries: store, group, term
                            ' set and term.
                            rowArray.Add(termStore.Name)
                            rowArray.Add(group.Name)
                            rowArray.Add(termSet.Name)
                            rowArray.Add(term.Name)
                            Dim childTerms As TermCollection = term.Terms
                            If childTerms.Count > 0 Then
                                ' GetTermNameCollection records the path lengths of the child
                                ' terms, 5 and deeper. rowArray is cleared afterwards so the next
                                ' top-level term starts from an empty path.
                                GetTermNameCollection(childTerms, rowArray)
                                rowArray.Clear()
                            End If
                            ' columCollectionCount is shared with GetTermNameCollection, which
                            ' counts the terms that have children. It is reset after each
                            ' top-level term.
                            columCollectionCount = 0

                            If childTerms.Count = 0 Then
                                If rowArray.Count > 0 Then
                                    ' A top-level term without children is recorded as 4, which
                                    ' gives one Term Level column in the caller.
                                    termTotals.Add(rowArray.Count)
                                    rowArray.Clear()
                                End If


                            End If

                        Next term
                    Next termSet
                Next group
            Next termStore
        Else
            rowArray.Add(webApp.Name)
            rowArray.Clear()
        End If
        If termTotals.Count <> 0 Then
            ' Ascending order puts the longest path last, where GetManagedMetadataFormatFields
            ' reads it. termTotals is never cleared in this method.
            termTotals.Sort()
        End If

        If termStores.Count = 0 Then
            ' When there are no online term stores, the number of offline ones is logged to help
            ' explain an empty result.
            If ts.OfflineTermStoreNames.Count <> 0 Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "WriteTaxonomy()", site.Url + "TaxonomySession.OfflineTermStores Count: " + CStr(ts.OfflineTermStoreNames.Count))
            End If
        End If

        Exit Sub
Err:
        ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "WriteTaxonomy()", Err.Number & vbTab & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns the fixed pipe-separated columns of the two dynamic reports. Any other report name
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function GetDynamicReportsFields(ByVal reportName As String) As String
        Dim reportFields As String = String.Empty
        Select Case (reportName)
            Case "List Item Metadata"
                reportFields = "Web URL|Web Title|List URL|List Name|Item URL|Item Name"
            Case "Managed Metadata Collection"
                reportFields = "Web Application"
        End Select
        Return reportFields
    End Function

    ''' <summary>
    ''' Covers the same two reports, but returns the header used when a report is selected. It lists
    ''' the fixed columns plus placeholder entries ("." and "Column n" or "Term Level n") in place
    ''' of the columns found at run time.
    ''' </summary>
    Public Shared Function GetDynamicReportsFieldsInReportSelection(ByVal reportName As String) As String
        Dim reportFields As String = String.Empty
        Select Case (reportName)
            Case "List Item Metadata"
                reportFields = "Web URL|Web Title|List URL|List Name|Item URL|Item Name|Column 1|Column 2|.|.|.|.|Column n"
            Case "Managed Metadata Collection"
                reportFields = "Web Application|Available Service Applications|Group|Term Set|Term Level 1|Term Level 2|.|.|.|.|Term Level n"
        End Select
        Return reportFields
    End Function
    ''' <summary>
    ''' Returns True for exactly the two report names that the two functions above handle.
    ''' </summary>
    Public Shared Function IsDynamicReports(ByVal reportName As String) As Boolean
        Dim result As Boolean = False
        Select Case (reportName)
            Case "List Item Metadata", "Managed Metadata Collection"
                result = True
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Builds a name from three parts joined by "@#@". For sites and lists the parts are the web
    ''' title, its parent web's title, and the web application or list name, with "NoParentSite",
    ''' "NoWebApplicationName" or "NoListName" when a part is missing. Web application results have
    ''' two empty leading parts. Any exception is logged and whatever was built so far is returned.
    ''' </summary>
    Public Shared Function GetReportFileName(ByVal reportcategory As String, ByVal reportScope As String, ByVal reportURL As String) As String

        Dim reportName As String = ""
        Dim parentWeb As SPWeb = Nothing
        Dim grandparentWeb As SPWeb = Nothing
        Try

            ' For the List category the web is opened first, because the List branch below needs
            ' parentWeb.
            If reportcategory = "List" Then
                Dim spSite As SPSite = New SPSite(reportURL)
                parentWeb = spSite.OpenWeb()

            End If
            ' The zone is used only to get the central administration URL that is passed to
            ' GetCentralAdminName.
            Dim reportZone As Administration.SPUrlZone = CommonFunctions.FindUrlZone(reportURL)
            Select Case reportcategory
                Case "Web Application"
                    Select Case reportScope
                        Case "Connected web application only"
                            If reportURL = "All" Then
                                ' The special URL value "All" yields the placeholder name without
                                ' any lookup. Split on "@#@", "@#@@#@X" gives "", "" and "X",
                                ' matching the three-part site and list forms.
                                reportName = "@#@@#@" & "NoWebApplicationName"
                                GoTo Return_Statement
                            Else
                                Dim connectedWebApp As Administration.SPWebApplication = New SPSite(reportURL).WebApplication
                                If Not connectedWebApp Is Nothing Then
                                    If connectedWebApp.IsAdministrationWebApplication = True Then
                                        reportName = "@#@@#@" & GetCentralAdminName(connectedWebApp.GetResponseUri(reportZone).ToString())
                                    Else
                                        reportName = "@#@@#@" & connectedWebApp.Name.ToString()
                                    End If
                                End If
                                GoTo Return_Statement
                            End If
                        Case Else
                            ' Any other web application scope also gets the placeholder name.
                            reportName = "@#@@#@" & "NoWebApplicationName"
                            GoTo Return_Statement
                    End Select
                Case "Site"
                    Select Case reportScope
                        ' This scope names the result after the web application alone, so the web
                        ' title parts stay empty.
                        Case "All sites in web application"
                            Dim parentWebApp As Administration.SPWebApplication = New SPSite(reportURL).WebApplication
                            If Not parentWebApp Is Nothing Then
                                If parentWebApp.IsAdministrationWebApplication = True Then
                                    reportName = "@#@@#@" & GetCentralAdminName(parentWebApp.GetResponseUri(reportZone).ToString())
                                Else
                                    reportName = "@#@@#@" & parentWebApp.Name.ToString()
                                End If
                            Else
                                reportName = "@#@@#@" & "NoWebApplicationName"
                            End If
                            GoTo Return_Statement
                        Case Else
                            Dim spSite As SPSite = New SPSite(reportURL)
                            parentWeb = spSite.OpenWeb()
                            Dim parentWebApp As Administration.SPWebApplication = New SPSite(reportURL).WebApplication
                            If Not parentWeb Is Nothing Then
                                ' The site's own title comes first, followed by its parent web's
                                ' title and the web application name, or the placeholders when
                                ' those are missing.
                                reportName = parentWeb.Title.ToString()
                                'If parent site zero then assign as "NoParentSite"
                                grandparentWeb = parentWeb.ParentWeb
                                If Not parentWebApp Is Nothing Then
                                    If Not grandparentWeb Is Nothing Then
                                        reportName = reportName + "@#@" + grandparentWeb.Title.ToString() + "@#@" + parentWebApp.Name.ToString()
                                    Else
                                        reportName = reportName + "@#@NoParentSite@#@" + parentWebApp.Name.ToString()
                                    End If
                                Else
                                    If Not grandparentWeb Is Nothing Then
                                        reportName = reportName + "@#@" + grandparentWeb.Title.ToString() + "@#@NoWebApplicationName"
                                    Else
                                        reportName = reportName + "@#@NoParentSite@#@NoWebApplicationName"
                                    End If
                                End If
                            End If
                    End Select
                Case "List"
                    If Not parentWeb Is Nothing Then
                        Select Case reportScope
                            Case "Connected list only"
                                Dim listColl As SPListCollection = parentWeb.Lists
                                If Not listColl Is Nothing Then
                                    For Each listObj As SPList In listColl
                                        ' The list is matched by its full URL, the web URL plus
                                        ' "/" plus the root folder URL, compared ignoring case. If
                                        ' no list matches, reportName stays empty.
                                        If LCase(parentWeb.Url + "/" + listObj.RootFolder.Url) = LCase(reportURL) Then
                                            reportName = parentWeb.Title.ToString()
                                            'If parentweb's parent web is zero assign 'NoParentSite'
                                            grandparentWeb = parentWeb.ParentWeb
                                            If Not grandparentWeb Is Nothing Then
                                                reportName = reportName + "@#@" + grandparentWeb.Title.ToString()
                                            Else
                                                reportName = reportName + "@#@" + "NoParentSite"
                                            End If
                                            reportName = reportName + "@#@" + listObj.Title.ToString()
                                            listColl = Nothing
                                        End If
                                    Next
                                End If

                            Case Else
                                reportName = parentWeb.Title.ToString()
                                'If parentweb's parent web is zero assign 'NoParentSite'
                                grandparentWeb = parentWeb.ParentWeb
                                If Not grandparentWeb Is Nothing Then
                                    ' Example: a web titled "Team" under a web titled "Portal"
                                    ' gives "Team@#@Portal@#@NoListName".
                                    reportName = reportName + "@#@" + grandparentWeb.Title.ToString() + "@#@" + "NoListName"
                                Else
                                    reportName = reportName + "@#@" + "NoParentSite" + "@#@" + "NoListName"
                                End If

                        End Select
                    End If
            End Select
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DataTableOperations", "GetReportFileName", ex.Message.ToString)
        End Try

Return_Statement:
        ' Each GoTo Return_Statement above jumps here, and so does normal completion or an
        ' exception caught in the Catch block.
        Return reportName
    End Function
#End Region

End Class
