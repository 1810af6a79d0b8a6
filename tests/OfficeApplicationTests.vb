''' <summary>
''' Exercises three library pieces through their public calls: the plain-text error log writer, the
''' credential store with its Rijndael cipher, and ProcessStatusUpdater running work on another
''' thread while its dialog shows. Each test builds a GUID-based name for its log folder or
''' credential, so runs never share state, and removes what it made in a Finally block. In the log
''' test, the writer is configured through the object that CreateErrorLogWriter returns but written
''' through ErrorLog.ActiveErrorLogWriter, so the file under logPath only appears if that new writer
''' is the active one. RemoveFromStore clears the test credential by editing the store's XML
''' directly.
''' </summary>
Public Class OfficeApplicationTests

    <Fact>
    Public Sub LogLineReachesItsFileUnderTheHeaders()
        Dim logPath As String = Path.Combine(Path.GetTempPath(), "OfficeAppLog-" & Guid.NewGuid().ToString("N"))
        Dim writer As IErrorLogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.PlainText)
        writer.ProductName = "SharePointFarmReporter"
        writer.ProductLongName = "SharePoint Farm Reporter"
        writer.ProductVersion = "1.0"
        Dim headers As New ArrayList
        headers.Add(New LogHeader("Version of SharePoint service", "15.0"))
        writer.LogHeaders = headers
        writer.ErrorLogPath = logPath
        Try
            ' Two overloads are used: one takes a message and a number (42), the other a Boolean;
            ' the asserts below check both as the last two lines of the file.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "OpenConnection()", "no server", 42)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Data", "ExecuteQuery()", True)

            ' logPath is used as a folder: the file inside it is named from ProductName plus
            ' "ErrorLog.txt", and the Finally block deletes the folder recursively.
            Dim lines As String() = File.ReadAllLines(Path.Combine(logPath, "SharePointFarmReporterErrorLog.txt"))
            Assert.Contains("Version of SharePoint service: 15.0", lines)
            ' The header line must appear exactly once, even though two entries were written under
            ' it.
            Assert.Equal(1, lines.Count(Function(l) l.StartsWith("Version of SharePoint service")))
            ' The entry before last is the first write, as tab-separated fields: a "yyyy-MM-dd
            ' HH:mm:ss" stamp, module, method, message and number.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\tData\tOpenConnection\(\)\tno server\t42$", lines(lines.Length - 2))
            Assert.EndsWith(vbTab & "Data" & vbTab & "ExecuteQuery()" & vbTab & "True", lines(lines.Length - 1))
        Finally
            If Directory.Exists(logPath) Then Directory.Delete(logPath, True)
        End Try
    End Sub

    ' The calls of ProfileManagerClass (PelveraPELMEDOR): AddProfile, IsProfileExists, GetProfiles, GetNetworkCredential.
    <Fact>
    Public Sub ProfileSavedInTheCredentialStoreIsReadBack()
        ' Encrypt and decrypt receive the same key, salt, 1000 iterations, IV and key size 256;
        ' the round trip only succeeds when every one of these matches.
        Const Key As String = "PASSPHRASE_PLACEHOLDER", Salt As String = "SALT_PLACEHOLDER", IV As String = "IV_PLACEHOLDER16"
        Const Description As String = "Pelvera Stored Profile"
        Dim profileName As String = "OfficeApplicationTests-" & Guid.NewGuid().ToString("N")
        Try
            Assert.False(StoredCredential.Exists(profileName, StoredCredentialType.Generic))
            Dim cipher As String = Cryptographer.RijndaelEncrypt("s3cret pass", Key, Salt, 1000, IV, 256)
            Assert.NotEqual("s3cret pass", cipher)
            Dim secure As New SecureString
            ' StoredCredential takes its password as a SecureString, so the cipher text, not the
            ' plain password, is copied into one character by character.
            For Each c As Char In cipher
                secure.AppendChar(c)
            Next
            Using saved As New StoredCredential(profileName, StoredCredentialType.Generic, "DOMAIN\" & profileName, secure, StoredCredentialPersistence.LocalMachine, Description)
                saved.Save()
            End Using

            Assert.True(StoredCredential.Exists(profileName, StoredCredentialType.Generic))
            Using loaded As New StoredCredential(profileName, StoredCredentialType.Generic)
                loaded.Load()
                Assert.Equal(Description, loaded.Description)
                Assert.Equal("DOMAIN\" & profileName, loaded.UserName)
                ' SecureStringToBSTR makes an unmanaged copy of the password; the Finally block
                ' frees it even when the assert fails.
                Dim bstr As IntPtr = Marshal.SecureStringToBSTR(loaded.Password)
                Try
                    Assert.Equal("s3cret pass", Cryptographer.RijndaelDecrypt(Marshal.PtrToStringBSTR(bstr), Key, Salt, 1000, IV, 256))
                Finally
                    Marshal.FreeBSTR(bstr)
                End Try
            End Using
            ' The "*" filter lists every stored credential, so the saved entry must also show up
            ' in the enumeration, not only through Exists and Load.
            Using cache As New StoredCredentialCache("*")
                Assert.Contains(cache, Function(c) c.TargetName = profileName AndAlso c.Type = StoredCredentialType.Generic)
            End Using
        Finally
            RemoveFromStore(profileName)
        End Try
    End Sub

    <Fact>
    Public Sub StartProcessRunsTheProcessOnAWorkerWhileTheDialogShows()
        Dim updater As New ProcessStatusUpdater(True)
        Dim callerThread As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim workerThread As Integer = callerThread
        Dim dialogShown As Boolean = False
        Dim startInfo As Object = Nothing
        ' The handler records the thread it runs on, whether the dialog is visible and the start
        ' info it receives, then reports 50% progress and asks to cancel.
        AddHandler updater.ProcessStart, Sub(sender As Object, e As ProcessStartEventArgs)
                                             workerThread = Threading.Thread.CurrentThread.ManagedThreadId
                                             dialogShown = updater.UpdaterUI.Visible
                                             startInfo = e.ProcessStartInfo
                                             updater.OnProcessStatusUpdate("Working", 50)
                                             updater.CancelProcess()
                                         End Sub
        Dim cancelRaised As Boolean = False
        AddHandler updater.ProcessCancel, Sub(sender As Object, e As ProcessCancelEventArgs) cancelRaised = True

        ' The third argument, "info", should arrive as e.ProcessStartInfo. Since the asserts read
        ' values set by the handler, the test expects StartProcess to return only after the
        ' handler has run and the dialog is hidden again.
        updater.StartProcess(Nothing, "Root", "info")

        Assert.NotEqual(callerThread, workerThread)
        Assert.True(dialogShown)
        Assert.Equal("info", startInfo)
        Assert.True(cancelRaised)
        Assert.True(updater.IsCancelRequested)
        Assert.False(updater.UpdaterUI.Visible)
    End Sub

    ''' <summary>
    ''' When the store file does not exist, there is nothing to remove. The GUID-based name contains
    ''' no quote, so it can sit inside the quoted XPath literal.
    ''' </summary>
    Private Shared Sub RemoveFromStore(ByVal targetName As String)
        If Not File.Exists(StoredCredential.StoreFile) Then Exit Sub
        Dim store As New XmlDocument
        store.Load(StoredCredential.StoreFile)
        For Each entry As XmlElement In store.SelectNodes("//Credential[@TargetName='" & targetName & "']")
            entry.ParentNode.RemoveChild(entry)
        Next
        store.Save(StoredCredential.StoreFile)
    End Sub
End Class
