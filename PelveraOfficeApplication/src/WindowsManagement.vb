' Stands in for the Windows credential vault (Credential Manager) behind StoredCredential: the
' credentials of every program of this machine's user are kept in one file,
' StoredCredential.StoreFile: <ApplicationData>\Pelvera\StoredCredentials.xml
' (~/.config/Pelvera/StoredCredentials.xml under Mono). A profile saved by one program is read by
' the others from there. The password is kept as given (callers store it encrypted).
Namespace WindowsManagement

    ''' <summary>
    ''' Stored in the file by name through ToString and read back with Enum.Parse, so renaming a
    ''' member strands entries saved under the old name; the numbers are never written.
    ''' </summary>
    Public Enum StoredCredentialType
        Generic = 1
        DomainPassword = 2
    End Enum

    Public Enum StoredCredentialPersistence
        Session = 1
        LocalMachine = 2
        Enterprise = 3
    End Enum

    Public Class StoredCredential
        Implements IDisposable

        ''' <summary>
        ''' Resolved once, when the type is first used; every instance and StoredCredentialCache
        ''' read and write this one file.
        ''' </summary>
        Public Shared ReadOnly StoreFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Pelvera", "StoredCredentials.xml")
        ''' <summary>
        ''' Serializes the read-modify-write of the store between threads of this process.
        ''' </summary>
        Private Shared ReadOnly s_Lock As New Object

        Public Property TargetName As String
        Public Property Type As StoredCredentialType
        Public Property UserName As String = ""
        Public Property Password As SecureString
        Public Property Persistence As StoredCredentialPersistence = StoredCredentialPersistence.LocalMachine
        Public Property Description As String = ""

        Public Sub New(ByVal targetName As String, ByVal type As StoredCredentialType)
            Me.TargetName = targetName
            Me.Type = type
        End Sub

        Public Sub New(ByVal targetName As String, ByVal type As StoredCredentialType, ByVal userName As String, ByVal password As SecureString, ByVal persistence As StoredCredentialPersistence, ByVal description As String)
            Me.New(targetName, type)
            Me.UserName = userName
            Me.Password = password
            Me.Persistence = persistence
            Me.Description = description
        End Sub

        ''' <summary>
        ''' Parses the whole file on each call; a missing file counts as an empty store, so the
        ''' answer is False.
        ''' </summary>
        Public Shared Function Exists(ByVal targetName As String, ByVal type As StoredCredentialType) As Boolean
            SyncLock s_Lock
                Return FindEntry(ReadStore(), targetName, type) IsNot Nothing
            End SyncLock
        End Function

        ''' <summary>Reads the stored credential of TargetName and Type; fails when there is none.</summary>
        Public Sub Load()
            Dim entry As XmlElement
            SyncLock s_Lock
                ' Only the lookup is locked; FromEntry then fills this object, including
                ' TargetName with the casing stored in the file.
                entry = FindEntry(ReadStore(), TargetName, Type)
            End SyncLock
            If entry Is Nothing Then Throw New InvalidOperationException("Element not found: no stored credential '" & TargetName & "'.")
            FromEntry(entry)
        End Sub

        ''' <summary>Adds the credential to the store, or replaces the one of the same TargetName and Type.</summary>
        Public Sub Save()
            If String.IsNullOrEmpty(TargetName) Then Throw New InvalidOperationException("A stored credential needs a target name.")
            SyncLock s_Lock
                Dim store As XmlDocument = ReadStore()
                Dim entry As XmlElement = FindEntry(store, TargetName, Type)
                ' With no match for TargetName and Type, a new Credential element is appended to
                ' the root; otherwise the found one is overwritten attribute by attribute.
                If entry Is Nothing Then
                    entry = store.CreateElement("Credential")
                    store.DocumentElement.AppendChild(entry)
                End If
                ' Writing TargetName again takes the current casing, since FindEntry matched it
                ' ignoring case.
                entry.SetAttribute("TargetName", TargetName)
                entry.SetAttribute("Type", Type.ToString())
                entry.SetAttribute("UserName", UserName)
                ' The password goes in as UTF-8 bytes in Base64, which FromEntry reverses; a
                ' Nothing password is saved as an empty one.
                entry.SetAttribute("Password", Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ReadSecure(Password))))
                entry.SetAttribute("Persistence", Persistence.ToString())
                entry.SetAttribute("Description", Description)
                entry.SetAttribute("LastWritten", DateTime.Now.ToString("s"))
                Directory.CreateDirectory(Path.GetDirectoryName(StoreFile))
                ' The whole document is written to a temporary file first, so a failing write
                ' leaves the existing store file untouched.
                Dim tempFile As String = StoreFile & ".tmp"
                store.Save(tempFile)
                If File.Exists(StoreFile) Then File.Delete(StoreFile)
                File.Move(tempFile, StoreFile)
            End SyncLock
        End Sub

        ''' <summary>
        ''' After Dispose the Password is Nothing, so a later Save stores an empty password.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Password IsNot Nothing Then Password.Dispose()
            Password = Nothing
        End Sub

        Friend Sub FromEntry(ByVal entry As XmlElement)
            TargetName = entry.GetAttribute("TargetName")
            ' Enum.Parse throws ArgumentException when the attribute is missing or names no member
            ' of the enum.
            Type = CType([Enum].Parse(GetType(StoredCredentialType), entry.GetAttribute("Type")), StoredCredentialType)
            UserName = entry.GetAttribute("UserName")
            Description = entry.GetAttribute("Description")
            Persistence = CType([Enum].Parse(GetType(StoredCredentialPersistence), entry.GetAttribute("Persistence")), StoredCredentialPersistence)
            Dim secure As New SecureString
            ' Reverses the Base64 and UTF-8 encoding of Save, rebuilding the password one
            ' character at a time into a new SecureString.
            For Each c As Char In System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(entry.GetAttribute("Password")))
                secure.AppendChar(c)
            Next
            Password = secure
        End Sub

        ''' <summary>
        ''' A missing file yields a document with just an empty StoredCredentials root; a malformed
        ''' file makes XmlDocument.Load throw.
        ''' </summary>
        Friend Shared Function ReadStore() As XmlDocument
            Dim store As New XmlDocument
            If File.Exists(StoreFile) Then
                store.Load(StoreFile)
            Else
                store.AppendChild(store.CreateElement("StoredCredentials"))
            End If
            Return store
        End Function

        Private Shared Function FindEntry(ByVal store As XmlDocument, ByVal targetName As String, ByVal type As StoredCredentialType) As XmlElement
            For Each entry As XmlElement In store.DocumentElement.SelectNodes("Credential")
                ' Target names compare ordinally ignoring case, and Type by its enum name: "Mail"
                ' finds an entry saved as "MAIL" only when both are Generic.
                If String.Equals(entry.GetAttribute("TargetName"), targetName, StringComparison.OrdinalIgnoreCase) AndAlso entry.GetAttribute("Type") = type.ToString() Then Return entry
            Next
            Return Nothing
        End Function

        Private Shared Function ReadSecure(ByVal value As SecureString) As String
            If value Is Nothing Then Return ""
            ' Copies the secret into an unmanaged BSTR to read it as a String; the Finally frees
            ' the BSTR even if that read fails.
            Dim bstr As IntPtr = Marshal.SecureStringToBSTR(value)
            Try
                Return Marshal.PtrToStringBSTR(bstr)
            Finally
                Marshal.FreeBSTR(bstr)
            End Try
        End Function
    End Class

    ''' <summary>The stored credentials whose target name fits a filter ("*" for all, "name*" for a prefix).</summary>
    Public Class StoredCredentialCache
        Implements IEnumerable(Of StoredCredential), IDisposable

        Private ReadOnly m_Credentials As New List(Of StoredCredential)

        Public Sub New(ByVal filter As String)
            Dim store As XmlDocument = StoredCredential.ReadStore()
            For Each entry As XmlElement In store.DocumentElement.SelectNodes("Credential")
                ' Matches with the VB Like operator, so ?, # and [ ] act as wildcards too, and
                ' case handling follows the project's Option Compare, not FindEntry's
                ' case-insensitive rule; an empty or Nothing filter takes every entry.
                If entry.GetAttribute("TargetName") Like If(String.IsNullOrEmpty(filter), "*", filter) Then
                    ' Generic is only a placeholder: FromEntry replaces it with the stored Type,
                    ' so DomainPassword entries are included too.
                    Dim credential As New StoredCredential(entry.GetAttribute("TargetName"), StoredCredentialType.Generic)
                    credential.FromEntry(entry)
                    m_Credentials.Add(credential)
                End If
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of StoredCredential) Implements IEnumerable(Of StoredCredential).GetEnumerator
            Return m_Credentials.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Credentials.GetEnumerator()
        End Function

        ''' <summary>
        ''' Disposes the password of every cached credential and empties the list, so enumerating
        ''' afterwards yields nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each credential As StoredCredential In m_Credentials
                credential.Dispose()
            Next
            m_Credentials.Clear()
        End Sub
    End Class

End Namespace
