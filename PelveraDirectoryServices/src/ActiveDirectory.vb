''' <summary>
''' Resolves recipient names against the directory server named in the program's settings
''' (ServerSettings.xml, "Directory Server Name", in the folder beside the log folder): an entry
''' is found by display name, common name, account name or mail address, and only entries that
''' have a mail address count. The search binds anonymously.
''' </summary>
Public Class ActiveDirectory
    Const CLASSNAME As String = "Pelvera.DirectoryServices.ActiveDirectory"
    Private m_DirectoryServerName As String = String.Empty

    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ErrorLogFileName As String)
        Common.gProductLongName = ProductLongName
        Common.gProductShortName = ProductShortName
        Common.gErrorLogFileName = ErrorLogFileName
        Try
            ' The log is <application data>\log\<file>; the settings are
            ' <application data>\SharePoint Farm Reporter Settings\ServerSettings.xml. Callers join the
            ' log name with "\", which is made this system's separator.
            Dim settingsFile As String = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(ErrorLogFileName.Replace("\"c, Path.DirectorySeparatorChar))), "SharePoint Farm Reporter Settings", "ServerSettings.xml")
            If File.Exists(settingsFile) Then
                Dim settings As New DataSet
                settings.ReadXml(settingsFile)
                If settings.Tables.Contains("ServerParameters") AndAlso settings.Tables("ServerParameters").Columns.Contains("Directory Server Name") AndAlso settings.Tables("ServerParameters").Rows.Count > 0 Then
                    m_DirectoryServerName = settings.Tables("ServerParameters").Rows(0)("Directory Server Name").ToString().Trim()
                End If
            End If
        Catch ex As Exception
            Common.WriteToLogFile(CLASSNAME, "New", ex.Message, ErrorLogFileName)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the directory object with a mail address that the name stands for.
    ''' </summary>
    Private Function FindRecipient(ByVal name As String, ByRef displayName As String, ByRef mailAddress As String) As Boolean
        If String.IsNullOrEmpty(m_DirectoryServerName) Then
            Common.WriteToLogFile(CLASSNAME, "FindRecipient", "Directory server name is not set.", Common.gErrorLogFileName)
            Return False
        End If
        Try
            Dim root As New DirectoryEntry("LDAP://" & m_DirectoryServerName)
            ' A server that binds the empty name to its root entry names its directory there.
            Dim rootEntry As SearchResult = New DirectorySearcher(root, "(objectClass=*)", New String() {"namingContexts"}, SearchScope.Base).FindOne()
            If rootEntry IsNot Nothing AndAlso rootEntry.Properties("namingContexts").Count > 0 Then
                root = New DirectoryEntry("LDAP://" & m_DirectoryServerName & "/" & rootEntry.Properties("namingContexts")(0).ToString())
            End If
            Dim value As String = System.Text.RegularExpressions.Regex.Replace(name.Trim(), "[\\*()\x00]", Function(m) "\" & Asc(m.Value).ToString("x2"))
            Dim filter As String = "(&(mail=*)(|(displayName=" & value & ")(cn=" & value & ")(uid=" & value & ")(sAMAccountName=" & value & ")(mail=" & value & ")))"
            Dim found As SearchResult = New DirectorySearcher(root, filter, New String() {"displayName", "cn", "mail"}, SearchScope.Subtree).FindOne()
            If found Is Nothing Then Return False
            mailAddress = found.Properties("mail")(0).ToString()
            displayName = If(found.Properties("displayName").Count > 0, found.Properties("displayName")(0), found.Properties("cn")(0)).ToString()
            Return True
        Catch ex As Exception
            Common.WriteToLogFile(CLASSNAME, "FindRecipient", ex.Message, Common.gErrorLogFileName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives the mail address of the directory object named; empty when none is found.
    ''' </summary>
    Public Function GetEMailAddressForADObjects(ByVal name As String, ByRef mailAddress As String) As Boolean
        Dim displayName As String = String.Empty
        mailAddress = String.Empty
        Return FindRecipient(name, displayName, mailAddress)
    End Function

    ''' <summary>
    ''' Checks the names in the recipient box: each entry found in the directory is replaced by
    ''' its display name (underlined), a plain mail address not found stays as it is, and any
    ''' other entry is marked red.
    ''' </summary>
    Public Sub GetDisplayNames(ByVal rtb As RichTextBox)
        Dim entries As String() = rtb.Text.Split(";"c)
        rtb.Clear()
        For Each entry As String In entries
            If entry.Trim() = "" Then Continue For
            Dim displayName As String = entry.Trim()
            Dim mailAddress As String = String.Empty
            Dim found As Boolean = FindRecipient(entry, displayName, mailAddress)
            rtb.SelectionFont = New Font(rtb.Font, If(found, FontStyle.Underline, FontStyle.Regular))
            rtb.SelectionColor = If(found OrElse Common.IsValidMailAddress(displayName), Color.Black, Color.Red)
            rtb.SelectedText = displayName
            rtb.SelectionFont = New Font(rtb.Font, FontStyle.Regular)
            rtb.SelectionColor = Color.Black
            rtb.SelectedText = ";"
        Next
    End Sub
End Class
