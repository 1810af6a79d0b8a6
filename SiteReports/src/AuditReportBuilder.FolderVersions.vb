' Writes version-history rows into the shared report table and chooses how a site report is
' generated. WriteFolderVersions walks one of two paths. When CommonFunctions2.IsLibrary3 accepts
' the list, it walks a folder tree file by file and recurses into subfolders. Otherwise it reads
' every item of the list and its list-item versions. Each row is pushed through
' _reportAdapter.Update as soon as it is added, so the output grows while the scan runs, and
' WorkerThreadShouldStop is polled between items so a stop request ends the walk early.
' GenerateReport either builds audit rows for one list, with a separate pass per event for "Audit
' Item Actions", or hands every list of _web to EnumerateLists2.
Imports Microsoft.SharePoint
Imports Pelvera.Office.Application.Logging
Imports Pelvera.PELMEDOR.Common

Partial Public Class AuditReportBuilder

#Region " Constants/ Enumerations/ Structures "

#End Region

#Region " Private / Internal Methods "

    ''' <summary>
    ''' Adds rows to _reportTable for every file below objSPFolder, or for every item of objSPList
    ''' when IsLibrary3 rejects the list. A file or item gets one row per field that has
    ''' ShowInVersionHistory set, for each of its versions. A library file with no list item gets
    ''' one row per version and no field columns. The method calls itself for each subfolder, and
    ''' each call keeps its own local state, including the header flag.
    ''' </summary>
    Private Sub WriteFolderVersions(ByVal objSPWeb As SPWeb, ByVal objSPList As SPList, ByVal objSPFolder As SPFolder)

        ' Holds the pieces of a RelatedItems value after splitting on "}", which are used only to
        ' count the related entries.
        Dim arrRelatedItems() As String
        Dim iCount As Integer
        Dim objListItemVersions As SPListItemVersionCollection = Nothing
        Dim objListItemVersion As SPListItemVersion = Nothing
        Dim objDataRow As DataRow
        Dim objChangedValue As Object
        Dim strChangedValue As String = ""
        ' Local to each call, so every folder level of the recursion writes its own progress line
        ' before its first row.
        Dim bIsHeaderAdded As Boolean = False

        ' Every runtime error jumps to LabelError, which logs it and resumes at the next
        ' statement, so one bad file, field or version does not end the scan.
        On Error GoTo LabelError

        ' Decides between the folder walk, which needs objSPFolder, and the item walk, which uses
        ' only objSPList.
        If CommonFunctions2.IsLibrary3(objSPList) Then

            If objSPFolder IsNot Nothing Then
                If objSPFolder.Exists Then
                    ' The marquee call runs only when _marqueeText has text. It is made once per
                    ' call, before this level starts writing rows.
                    If Not (String.IsNullOrEmpty(_marqueeText)) Then
                        MarqueeRunner.OnTaskRunnerMarquee(False)
                    End If

                    ' Only the files directly in this folder are read here. Subfolders are handled
                    ' by the recursive loop after this one.
                    For Each objSPFile As SPFile In objSPFolder.Files

                        objListItemVersion = Nothing

                        ' Polled once per file, so a stop request takes effect before the next
                        ' file and leaves the rows already written in place.
                        If WorkerThreadShouldStop() Then
                            Exit Sub
                        End If

                        If objSPFile IsNot Nothing Then
                            ' Files whose URL ends in ".aspx" are skipped entirely: they get no
                            ' row and none of their versions are read.
                            If Not objSPFile.Url.EndsWith(".aspx") Then
                                Dim objLstItem As SPListItem = objSPFile.Item

                                If objLstItem IsNot Nothing Then
                                    objListItemVersions = objLstItem.Versions

                                    If objListItemVersions IsNot Nothing Then

                                        ' Searches the item's versions for the one flagged as
                                        ' current. The rows below read their field values from
                                        ' that version.
                                        For Each objItemVersion As SPListItemVersion In objListItemVersions
                                            If objItemVersion.IsCurrentVersion Then
                                                objListItemVersion = objItemVersion
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' A file gets no current-version field rows when its item has
                                    ' no current version or its versions collection is Nothing.
                                    ' Its older file versions are still processed below.
                                    If objListItemVersion IsNot Nothing Then

                                        Dim objListFields As SPFieldCollection = objListItemVersion.Fields
                                        Dim objFile As SPFile

                                        If objListFields IsNot Nothing Then

                                            ' Produces one row per field: a file with, for
                                            ' example, 4 fields that show in version history gets
                                            ' 4 rows for its current version.
                                            For Each objListField As SPField In objListFields

                                                If objListField IsNot Nothing Then
                                                    If objListField.ShowInVersionHistory Then

                                                        objDataRow = _reportTable.NewRow()
                                                        objFile = objSPFile

                                                        objDataRow.Item("Item URL") = objFile.Url
                                                        ' The current version label is built from the live
                                                        ' file, e.g. MajorVersion 3 and MinorVersion 2 give
                                                        ' "3.2". The same text also fills Version ID,
                                                        ' because this row describes the current version.
                                                        objDataRow.Item("Latest Version") = objFile.MajorVersion & "." & objFile.MinorVersion
                                                        ' SPFile.Versions holds only the earlier versions,
                                                        ' so adding 1 counts the current one too: 2 stored
                                                        ' versions give 3.
                                                        objDataRow.Item("Number of Versions") = objFile.Versions.Count + 1
                                                        objDataRow.Item("Version ID") = objFile.MajorVersion & "." & objFile.MinorVersion
                                                        objDataRow.Item("Created By") = objFile.Author.LoginName
                                                        ' TimeCreated is in UTC and is converted to the
                                                        ' web's regional time zone before it is stored.
                                                        objDataRow.Item("Created Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objFile.TimeCreated)
                                                        objDataRow.Item("Modified By") = objFile.ModifiedBy.LoginName
                                                        objDataRow.Item("Modified Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objFile.TimeLastModified)
                                                        ' Bytes are turned into megabytes and formatted with
                                                        ' "#.000". For example, 2,621,440 bytes gives
                                                        ' "2.500", and 524,288 bytes gives ".500" because
                                                        ' "#" prints no leading zero.
                                                        objDataRow.Item("Size (in MB)") = Format(objFile.TotalLength / CLng(1024 * 1024), "#.000")

                                                        Dim strColumnDisplayName As String = objListField.Title

                                                        objChangedValue = Nothing

                                                        If Not (strColumnDisplayName Is Nothing) Then
                                                            objDataRow.Item("Changed Field") = strColumnDisplayName
                                                            ' The value is looked up by InternalName on the
                                                            ' version, while the row shows the display Title.
                                                            ' When Title is Nothing, the value stays Nothing and
                                                            ' the row gets an empty Changed Value.
                                                            objChangedValue = objListItemVersion.Item(objListField.InternalName)
                                                        End If

                                                        If Not (objChangedValue Is Nothing) Then

                                                            strChangedValue = objChangedValue.ToString()

                                                            ' A RelatedItems field of type Invalid is shown as a
                                                            ' count of related entries instead of its raw text.
                                                            ' Every other field goes through the two formatting
                                                            ' helpers.
                                                            If (objListField.InternalName = "RelatedItems" AndAlso objListField.Type = SPFieldType.Invalid) Then

                                                                strChangedValue = objListItemVersion.Item(objListField.InternalName)

                                                                ' Leading "[" and trailing "]" characters are
                                                                ' removed only when both occur somewhere in the
                                                                ' value.
                                                                If (strChangedValue.Contains("[") AndAlso strChangedValue.Contains("]")) Then

                                                                    strChangedValue = strChangedValue.TrimStart("[")
                                                                    strChangedValue = strChangedValue.TrimEnd("]")

                                                                End If

                                                                iCount = Nothing

                                                                ' Each entry ends in "}", so splitting yields one
                                                                ' more piece than there are entries. For example,
                                                                ' "{a},{b}" splits into "{a", ",{b" and "", which is
                                                                ' 3 pieces and therefore 2 items.
                                                                arrRelatedItems = strChangedValue.Split("}")

                                                                If arrRelatedItems.Count <= 0 Then
                                                                    iCount = 0
                                                                Else
                                                                    iCount = arrRelatedItems.Count - 1
                                                                End If

                                                                ' Counts of 0 and 1 both take the singular wording,
                                                                ' e.g. "1 related item", while 2 gives "2 related
                                                                ' items".
                                                                strChangedValue = IIf(iCount <= 1, _
                                                                                 iCount.ToString() + " related item", _
                                                                                 iCount.ToString() + " related items")


                                                            Else

                                                                ' The raw text is passed first through
                                                                ' FormatFieldValue, using the field's type and
                                                                ' definition, and its result then goes through
                                                                ' FormatColumnValue, keyed by the internal name.
                                                                strChangedValue = FormatFieldValue(objListField.InternalName, _
                                                                                                            strChangedValue, objListField.Type, objListField, Nothing)

                                                                strChangedValue = FormatColumnValue(objListField.InternalName, strChangedValue, Nothing)

                                                            End If

                                                            objDataRow.Item("Changed Value") = strChangedValue

                                                        Else
                                                            objDataRow.Item("Changed Value") = ""

                                                        End If


                                                        ' The row is added and then saved immediately, one
                                                        ' row per adapter update, so the saved rows keep
                                                        ' pace with the scan.
                                                        _reportTable.Rows.Add(objDataRow)

                                                        If (objDataRow IsNot Nothing) Then
                                                            objDataRow = Nothing
                                                        End If

                                                        _reportAdapter.Update(_reportTable)
                                                        ' After Update has saved the rows, clearing them
                                                        ' removes them from the in-memory table.
                                                        _reportTable.Rows.Clear()

                                                        ' The progress line is written only once per call,
                                                        ' after the first row that call has saved.
                                                        If Not (bIsHeaderAdded) Then

                                                            Me.MyDialogWrite("Retrieving  " + _reportLabel + " information for '" + objSPWeb.Url + "' in '" + objSPWeb.Title + "'", DialogWriteType.All)

                                                            bIsHeaderAdded = True
                                                        End If

                                                    End If
                                                End If

                                            Next

                                        End If

                                    End If

                                    ' Reset so the loop over older file versions does not reuse
                                    ' the current version found above when no label matches.
                                    objListItemVersion = Nothing

                                    Dim objFileVersions As SPFileVersionCollection = objSPFile.Versions
                                    Dim objFileVersion As SPFileVersion

                                    If objFileVersions IsNot Nothing Then

                                        ' Each earlier file version is matched to a list-item
                                        ' version so its field values can be reported.
                                        ' Cancellation is checked once per version.
                                        For Each objFileVersion In objFileVersions

                                            If WorkerThreadShouldStop() Then
                                                Exit Sub
                                            End If

                                            objListItemVersion = Nothing

                                            If objListItemVersions IsNot Nothing Then

                                                For Each objItemVersion As SPListItemVersion In objListItemVersions
                                                    ' The match is made by comparing version-label text.
                                                    ' A file version whose label has no matching
                                                    ' list-item version produces no rows.
                                                    If objItemVersion.VersionLabel.ToString() = objFileVersion.VersionLabel.ToString() Then

                                                        objListItemVersion = objItemVersion
                                                        Exit For
                                                    End If
                                                Next

                                            End If

                                            If objListItemVersion IsNot Nothing Then

                                                Dim objListFields As SPFieldCollection = objListItemVersion.Fields
                                                Dim objFile As SPFile

                                                If objListFields IsNot Nothing Then

                                                    For Each objListField As SPField In objListFields

                                                        If objListField IsNot Nothing Then
                                                            If objListField.ShowInVersionHistory Then

                                                                objDataRow = _reportTable.NewRow()
                                                                objFile = objSPFile

                                                                objDataRow.Item("Item URL") = objFile.Url
                                                                ' Mid with start 2 keeps everything from the second
                                                                ' character onward of the file's
                                                                ' vti_sourcecontrolversion property.
                                                                objDataRow.Item("Latest Version") = Mid(objFile.Properties.Item("vti_sourcecontrolversion"), 2)
                                                                objDataRow.Item("Number of Versions") = objFile.Versions.Count + 1
                                                                ' Version ID comes from the same property read on
                                                                ' this older version, so it differs from Latest
                                                                ' Version.
                                                                objDataRow.Item("Version ID") = Mid(objFileVersion.Properties.Item("vti_sourcecontrolversion"), 2)
                                                                objDataRow.Item("Created By") = objFile.Author.LoginName
                                                                objDataRow.Item("Created Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objFile.TimeCreated)
                                                                ' For an older version, the modifier, date and size
                                                                ' come from the SPFileVersion itself, not from the
                                                                ' live file.
                                                                objDataRow.Item("Modified By") = objFileVersion.CreatedBy.LoginName
                                                                objDataRow.Item("Modified Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objFileVersion.Created)
                                                                ' Same megabyte formula as for the current version,
                                                                ' but CDbl turns the formatted text back into a
                                                                ' number, e.g. ".500" becomes 0.5.
                                                                objDataRow.Item("Size (in MB)") = CDbl(Format(objFileVersion.Size / CLng(1024 * 1024), "#.000"))

                                                                objChangedValue = Nothing
                                                                Dim strColumnDisplayName As String = objListField.Title

                                                                If Not (strColumnDisplayName Is Nothing) Then
                                                                    objDataRow.Item("Changed Field") = strColumnDisplayName
                                                                    objChangedValue = objListItemVersion.Item(objListField.InternalName)
                                                                End If

                                                                If Not (objChangedValue Is Nothing) Then

                                                                    strChangedValue = objChangedValue.ToString()

                                                                    If (objListField.InternalName = "RelatedItems" AndAlso objListField.Type = SPFieldType.Invalid) Then

                                                                        strChangedValue = objListItemVersion.Item(objListField.InternalName)

                                                                        If (strChangedValue.Contains("[") AndAlso strChangedValue.Contains("]")) Then

                                                                            strChangedValue = strChangedValue.TrimStart("[")
                                                                            strChangedValue = strChangedValue.TrimEnd("]")

                                                                        End If

                                                                        iCount = Nothing

                                                                        arrRelatedItems = strChangedValue.Split("}")

                                                                        If arrRelatedItems.Count <= 0 Then
                                                                            iCount = 0
                                                                        Else
                                                                            iCount = arrRelatedItems.Count - 1
                                                                        End If

                                                                        strChangedValue = IIf(iCount <= 1, _
                                                                                         iCount.ToString() + " related item", _
                                                                                         iCount.ToString() + " related items")


                                                                    Else

                                                                        strChangedValue = FormatFieldValue(objListField.InternalName, _
                                                                                                                    strChangedValue, objListField.Type, objListField, Nothing)

                                                                        strChangedValue = FormatColumnValue(objListField.InternalName, strChangedValue, Nothing)

                                                                    End If

                                                                    objDataRow.Item("Changed Value") = strChangedValue

                                                                Else
                                                                    objDataRow.Item("Changed Value") = ""

                                                                End If


                                                                _reportTable.Rows.Add(objDataRow)

                                                                If (objDataRow IsNot Nothing) Then
                                                                    objDataRow = Nothing
                                                                End If

                                                                ' Here the saved rows are not cleared from
                                                                ' _reportTable after Update.
                                                                _reportAdapter.Update(_reportTable)

                                                            End If
                                                        End If

                                                    Next

                                                End If

                                            End If

                                        Next

                                    End If

                                Else

                                    'This section handles list item attached files for older versions and get the information of attached file for current version as Versions.Count will be equal to Zero.

                                    objDataRow = _reportTable.NewRow()

                                    ' This row describes the current file and has no Changed Field
                                    ' or Changed Value, because there is no list item to read
                                    ' fields from.
                                    objDataRow.Item("Item URL") = objSPFile.Url

                                    objDataRow.Item("Latest Version") = objSPFile.MajorVersion & "." & objSPFile.MinorVersion
                                    ' Again Versions.Count plus 1, so a file with no earlier
                                    ' versions reports 1.
                                    objDataRow.Item("Number of Versions") = objSPFile.Versions.Count + 1
                                    objDataRow.Item("Version ID") = objSPFile.MajorVersion & "." & objSPFile.MinorVersion
                                    objDataRow.Item("Created By") = objSPFile.Author.LoginName
                                    objDataRow.Item("Created Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objSPFile.TimeCreated)
                                    objDataRow.Item("Modified By") = objSPFile.ModifiedBy.LoginName
                                    objDataRow.Item("Modified Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objSPFile.TimeLastModified)
                                    objDataRow.Item("Size (in MB)") = Format(objSPFile.TotalLength / CLng(1024 * 1024), "#.000")

                                    _reportTable.Rows.Add(objDataRow)

                                    If (objDataRow IsNot Nothing) Then
                                        objDataRow = Nothing
                                    End If

                                    _reportAdapter.Update(_reportTable)

                                    If Not (bIsHeaderAdded) Then
                                        Me.MyDialogWrite("Retrieving  " + _reportLabel + " information for '" + objSPWeb.Url + "' in '" + objSPWeb.Title + "'", DialogWriteType.All)
                                        bIsHeaderAdded = True
                                    End If

                                    Dim objFileVersions As SPFileVersionCollection = objSPFile.Versions
                                    Dim objFileVersion As SPFileVersion

                                    ' Adds one more row per earlier version, using that version's
                                    ' author, date and size, so a file with 2 stored versions
                                    ' gives 3 rows in total.
                                    For Each objFileVersion In objFileVersions

                                        If WorkerThreadShouldStop() Then
                                            Exit Sub
                                        End If

                                        If objFileVersion IsNot Nothing Then
                                            objDataRow = _reportTable.NewRow()

                                            objDataRow.Item("Item URL") = objSPFile.Url

                                            ' Mid with start 2 again drops the first character of
                                            ' the vti_sourcecontrolversion text for both version
                                            ' columns.
                                            objDataRow.Item("Latest Version") = Mid(objSPFile.Properties.Item("vti_sourcecontrolversion"), 2)
                                            objDataRow.Item("Number of Versions") = objSPFile.Versions.Count + 1
                                            objDataRow.Item("Version ID") = Mid(objFileVersion.Properties.Item("vti_sourcecontrolversion"), 2)
                                            objDataRow.Item("Created By") = objSPFile.Author.LoginName
                                            objDataRow.Item("Created Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objSPFile.TimeCreated)
                                            objDataRow.Item("Modified By") = objFileVersion.CreatedBy.LoginName
                                            objDataRow.Item("Modified Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objFileVersion.Created)
                                            objDataRow.Item("Size (in MB)") = CDbl(Format(objFileVersion.Size / CLng(1024 * 1024), "#.000"))

                                            _reportTable.Rows.Add(objDataRow)

                                            If (objDataRow IsNot Nothing) Then
                                                objDataRow = Nothing
                                            End If

                                            _reportAdapter.Update(_reportTable)

                                            If Not (bIsHeaderAdded) Then
                                                Me.MyDialogWrite("Retrieving  " + _reportLabel + " information for '" + objSPWeb.Url + "' in '" + objSPWeb.Title + "'", DialogWriteType.All)
                                                bIsHeaderAdded = True
                                            End If

                                        End If

                                    Next

                                End If
                            End If
                        End If
                    Next

                    ' Each subfolder is processed by a recursive call on the same web and list, so
                    ' the whole tree below the starting folder is covered depth first.
                    For Each objSubSPFolder As SPFolder In objSPFolder.SubFolders

                        If WorkerThreadShouldStop() Then
                            Exit Sub
                        End If

                        If objSubSPFolder IsNot Nothing Then

                            ' A subfolder named "Forms" in any letter case is skipped along with
                            ' everything inside it.
                            If (objSubSPFolder.Name.ToUpper() = "FORMS") Then
                                Continue For
                            End If

                            ' Stops the loop over subfolders when a stop has been requested,
                            ' instead of descending into the next one.
                            If WorkerThreadShouldStop() Then
                                Exit For
                            Else
                                WriteFolderVersions(objSPWeb, objSPList, objSubSPFolder)
                            End If

                        End If
                    Next

                End If
            End If
        Else
            ' Non-library path: every version of every item is reported. Files and subfolders are
            ' not read.
            If objSPList IsNot Nothing Then

                If Not (String.IsNullOrEmpty(_marqueeText)) Then
                    MarqueeRunner.OnTaskRunnerMarquee(False)
                End If

                For Each objSPListItem As SPListItem In objSPList.Items

                    If WorkerThreadShouldStop() Then
                        Exit Sub
                    End If

                    If objSPListItem IsNot Nothing Then

                        objListItemVersions = objSPListItem.Versions

                        If objListItemVersions IsNot Nothing Then

                            ' The current version found here fills the Latest Version column of
                            ' every row written for this item.
                            For Each objItemVersion As SPListItemVersion In objListItemVersions
                                If objItemVersion.IsCurrentVersion Then
                                    objListItemVersion = objItemVersion
                                    Exit For
                                End If
                            Next

                            ' Unlike the library path, every version in the collection is visited,
                            ' including the current one, and each is paired with its own field
                            ' values.
                            For Each objVersion As SPListItemVersion In objListItemVersions

                                If objVersion IsNot Nothing Then

                                    Dim objListFields As SPFieldCollection = objVersion.Fields

                                    If objListFields IsNot Nothing Then

                                        For Each objListField As SPField In objListFields

                                            If objListField IsNot Nothing Then
                                                If objListField.ShowInVersionHistory Then

                                                    objDataRow = _reportTable.NewRow()
                                                    objDataRow.Item("Item URL") = objSPListItem.Url.ToString()

                                                    'Get the latest version.
                                                    objDataRow.Item("Latest Version") = objListItemVersion.VersionLabel.ToString()

                                                    ' Counts every list-item version, including the
                                                    ' current one, so no 1 is added here.
                                                    objDataRow.Item("Number of Versions") = objListItemVersions.Count

                                                    ' VersionId is divided by 512 (1024 / 2), giving a
                                                    ' Double. For example, a VersionId of 1024 gives 2.
                                                    objDataRow.Item("Version ID") = objVersion.VersionId / CLng(1024 / 2)

                                                    ' The Author field text is used in place of a user
                                                    ' object. Anything up to and including the first "#"
                                                    ' is cut off, so a value such as "5;#X" becomes "X".
                                                    Dim strAuthor As String = objSPListItem("Author").ToString()

                                                    If (strAuthor.Contains("#")) Then
                                                        strAuthor = strAuthor.Substring(strAuthor.IndexOf("#") + 1)
                                                    End If
                                                    objDataRow.Item("Created By") = strAuthor

                                                    ' Created is copied from the item as stored. Only
                                                    ' Modified Date below goes through the web's
                                                    ' time-zone conversion.
                                                    objDataRow.Item("Created Date") = objSPListItem("Created")

                                                    objDataRow.Item("Modified By") = objVersion.CreatedBy.User.LoginName
                                                    objDataRow.Item("Modified Date") = objSPWeb.RegionalSettings.TimeZone.UTCToLocalTime(objVersion.Created)

                                                    objChangedValue = Nothing

                                                    Dim strColumnDisplayName As String = objListField.Title

                                                    ' Here an empty Title is treated like Nothing:
                                                    ' Changed Field is left unset and Changed Value
                                                    ' becomes "".
                                                    If Not (String.IsNullOrEmpty(strColumnDisplayName)) Then
                                                        objDataRow.Item("Changed Field") = strColumnDisplayName
                                                        objChangedValue = objVersion.Item(objListField.InternalName)
                                                    End If

                                                    If Not (objChangedValue Is Nothing) Then

                                                        strChangedValue = objChangedValue.ToString()

                                                        ' The same RelatedItems counting and two-step
                                                        ' formatting as on the library path, applied to this
                                                        ' version's values.
                                                        If (objListField.InternalName = "RelatedItems" AndAlso objListField.Type = SPFieldType.Invalid) Then

                                                            strChangedValue = objVersion.Item(objListField.InternalName)

                                                            If (strChangedValue.Contains("[") AndAlso strChangedValue.Contains("]")) Then

                                                                strChangedValue = strChangedValue.TrimStart("[")
                                                                strChangedValue = strChangedValue.TrimEnd("]")

                                                            End If

                                                            iCount = Nothing

                                                            arrRelatedItems = strChangedValue.Split("}")

                                                            If arrRelatedItems.Count <= 0 Then
                                                                iCount = 0
                                                            Else
                                                                iCount = arrRelatedItems.Count - 1
                                                            End If

                                                            strChangedValue = IIf(iCount <= 1, _
                                                                             iCount.ToString() + " related item", _
                                                                             iCount.ToString() + " related items")


                                                        Else

                                                            strChangedValue = FormatFieldValue(objListField.InternalName, _
                                                                                                        strChangedValue, objListField.Type, objListField, Nothing)

                                                            strChangedValue = FormatColumnValue(objListField.InternalName, strChangedValue, Nothing)

                                                        End If

                                                        objDataRow.Item("Changed Value") = strChangedValue
                                                    Else
                                                        objDataRow.Item("Changed Value") = ""
                                                    End If

                                                    _reportTable.Rows.Add(objDataRow)

                                                    If (objDataRow IsNot Nothing) Then
                                                        objDataRow = Nothing
                                                    End If

                                                    ' The row is saved at once. As on the
                                                    ' older-file-version path, the table is not cleared
                                                    ' afterwards.
                                                    _reportAdapter.Update(_reportTable)

                                                    If Not (bIsHeaderAdded) Then

                                                        Me.MyDialogWrite("Retrieving  " + _reportLabel + " information for '" + objSPWeb.Url + "' in '" + objSPWeb.Title + "'", DialogWriteType.All)

                                                        bIsHeaderAdded = True
                                                    End If

                                                End If
                                            End If
                                        Next

                                    End If

                                End If

                            Next

                        End If

                    End If

                Next

            End If

        End If

        ' Keeps normal completion from falling through into the error handler.
        Exit Sub

LabelError:

        ' Logs the error number, its description and the web URL, separated by tabs, under the
        ' method name shown.
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListVersionHistoryReportInfoIntoDB()",
                                                    CStr(Err.Number) & vbTab & Err.Description & vbTab & objSPWeb.Url)
        ' Execution continues with the statement after the one that failed, so a failing field or
        ' file only loses the part of its row that was still to be filled.
        Resume Next

    End Sub

    ''' <summary>
    ''' Produces the report for the current scope. Scope mode 3 reads audit entries for _list, and
    ''' any other mode passes every list of _web to EnumerateLists2.
    ''' </summary>
    Private Sub GenerateReport()

        ' With Resume Next, a failing statement is skipped, so Err.Number is tested after each
        ' event lookup to choose between logging and building rows.
        On Error Resume Next
        Me.MyDialogWrite("Working on '" + _siteUrl + "'", DialogWriteType.All)

        If (_scopeMode = 3) Then 'List
            ' Clears any error left by the dialog write so it is not taken as a failed event
            ' lookup.
            Err.Clear()

            Dim AuditEvent As SPAuditEventType
            Dim AuditEventCreated As SPAuditEventType
            Dim AuditEventUpdated As SPAuditEventType
            Dim AuditEventDeleted As SPAuditEventType

            ' "Audit Item Actions" runs three passes: created, updated and deleted. Each pass
            ' passes its own label to BuildAuditReport. A lookup that fails is logged, and only
            ' that pass is skipped.
            If _reportLabel = "Audit Item Actions" Then
                ' Cleared before each lookup so an error from an earlier pass cannot suppress a
                ' later one.
                Err.Clear()
                AuditEventCreated = CommonFunctions2.AuditEventTypeFromName("Audit Created Items")
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name + " - Get Audit Event",
                                                               CStr(Err.Number) & vbTab & Err.Description & vbTab & _web.Url)

                Else
                    BuildAuditReport(_web, _list, AuditEventCreated, "Audit Created Items")
                End If
                Err.Clear()
                AuditEventUpdated = CommonFunctions2.AuditEventTypeFromName("Audit Updated Items")
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name + " - Get Audit Event",
                                                               CStr(Err.Number) & vbTab & Err.Description & vbTab & _web.Url)

                Else
                    BuildAuditReport(_web, _list, AuditEventUpdated, "Audit Updated Items")
                End If
                Err.Clear()
                AuditEventDeleted = CommonFunctions2.AuditEventTypeFromName("Audit Deleted Items")
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name + " - Get Audit Event",
                                                               CStr(Err.Number) & vbTab & Err.Description & vbTab & _web.Url)

                Else
                    BuildAuditReport(_web, _list, AuditEventDeleted, "Audit Deleted Items")
                End If
            Else
                ' Any other label is itself the event name. This lookup relies on the earlier
                ' Err.Clear, and its rows are built by BuildAuditRows instead of BuildAuditReport.
                AuditEvent = CommonFunctions2.AuditEventTypeFromName(_reportLabel)
                If Err.Number <> 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", Reflection.MethodBase.GetCurrentMethod().Name + " - Get Audit Event",
                                                               CStr(Err.Number) & vbTab & Err.Description & vbTab & _web.Url)

                Else
                    BuildAuditRows(_web, _list, AuditEvent)

                End If
            End If

        Else

            ' The list collection of _web is passed on with Nothing for the other two arguments,
            ' which is the only work done outside list scope.
            Dim objSPLists As SPListCollection
            objSPLists = _web.Lists
            EnumerateLists2(_web, objSPLists, Nothing, Nothing)

        End If

    End Sub

#End Region

End Class
