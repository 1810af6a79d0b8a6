Imports Pelvera.Office.Application.WindowsManagement
Imports Pelvera.Office.Application.Logging

Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Net
Imports Pelvera.Office.Application.Text


'---------------------------------------------------------
' Comments      :    
'It provides the Add,Update and value retrieval options for storing PELMEDOR profiles in the Windows stored credentials.
'---------------------------------------------------------
Public Class ProfileManagerClass


    ''' <summary>
    ''' The encryption settings from here down to SecureBitSize are passed unchanged to both
    ''' RijndaelEncrypt and RijndaelDecrypt. Changing any of them leaves passwords that were already
    ''' saved unreadable to GetNetworkCredential.
    ''' </summary>
    Private Const SecureKey As String = "PASSPHRASE_PLACEHOLDER"

    Private Const SecureAlgo As String = "SALT_PLACEHOLDER"

    Private Const SecureIteration As Integer = 1000

    Private Const SecureInitVector As String = "IV_PLACEHOLDER16"

    Private Const SecureBitSize As Integer = 256

    ''' <summary>
    ''' This description marks a credential as a profile of this class. IsProfileExists and
    ''' GetProfiles match it case-insensitively, so generic credentials from elsewhere are ignored
    ''' even when their names match.
    ''' </summary>
    Private Const CredentialDescription As String = "Pelvera Stored Profile"


    '---------------------------------------------------------
    ' Comments      : 
    '   provides domain alone and username alone along with password
    'Input          : profilename
    'Output         : Networkcredentials
    '---------------------------------------------------------
    Public Shared Function GetNetworkCredential(ByVal profileName As String) As ICredentials

        ' The process's default credentials are returned when the profile does not pass
        ' IsProfileExists, and also when any later step throws, since the exception is only
        ' logged.
        Dim retVal As ICredentials = CredentialCache.DefaultCredentials
        Dim domain As String = ""
        Dim password As String
        Dim storedCred As StoredCredential = Nothing

        If IsProfileExists(profileName) = True Then
            Try
                storedCred = New StoredCredential(profileName, StoredCredentialType.Generic)
                storedCred.Load()

                ' The stored password is the encrypted text held in a SecureString. It is copied
                ' out through a BSTR, which the inner Finally frees even if decryption throws.
                Dim BSTR As IntPtr = Marshal.SecureStringToBSTR(storedCred.Password)

                Try
                    password = Marshal.PtrToStringBSTR(BSTR)
                    password = Cryptographer.RijndaelDecrypt(password, SecureKey, SecureAlgo, SecureIteration, SecureInitVector, SecureBitSize)
                Finally
                    Marshal.FreeBSTR(BSTR)
                End Try

                Dim domainuser As String = storedCred.UserName
                Dim Username As String = Nothing
                If (domainuser.Contains("\")) = True Then
                    domain = domainuser.Substring(0, domainuser.IndexOf("\"))
                    Username = domainuser.Substring(domainuser.IndexOf("\") + 1)
                Else
                    Username = domainuser
                End If

                retVal = New NetworkCredential(Username, password, domain)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "GetNetworkCredential", profileName, ex.Message)
            Finally
                If storedCred IsNot Nothing Then
                    storedCred.Dispose()
                    storedCred = Nothing
                End If
            End Try
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Returns True only when a generic credential with this target exists and its description
    ''' matches CredentialDescription. A failed load is logged and yields False.
    ''' </summary>
    Public Shared Function IsProfileExists(ByVal profileName As String) As Boolean
        Dim retVal As Boolean = False

        If StoredCredential.Exists(profileName, StoredCredentialType.Generic) = True Then
            Dim storedCred As StoredCredential = Nothing
            Try
                storedCred = New StoredCredential(profileName, StoredCredentialType.Generic)
                storedCred.Load()
                retVal = String.Equals(storedCred.Description, CredentialDescription, StringComparison.InvariantCultureIgnoreCase)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "IsProfileExists", profileName, ex.Message)
            Finally
                If storedCred IsNot Nothing Then
                    storedCred.Dispose()
                    storedCred = Nothing
                End If
            End Try
        End If
        Return retVal
    End Function

    Public Shared Function GetProfiles() As String()

        Dim retVal As New List(Of String)

        Try
            ' The "*" filter enumerates every stored credential. Only generic ones carrying the
            ' profile description are kept, by target name.
            Using storedCache As New StoredCredentialCache("*")
                For Each cred As StoredCredential In storedCache
                    If cred.Type = StoredCredentialType.Generic And String.Equals(cred.Description, CredentialDescription, StringComparison.InvariantCultureIgnoreCase) = True Then
                        retVal.Add(cred.TargetName)
                    End If
                Next
            End Using
        Catch ex As Exception
            ' On an exception the names gathered before the failure are still returned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "GetProfiles", ex.Message)
        End Try

        retVal.TrimExcess()

        ' The result is an empty array, not Nothing, when no profiles are found.
        Return retVal.ToArray

    End Function

    '---------------------------------------------------------
    ' Comments      : 
    '   add new profile
    '---------------------------------------------------------
    Public Shared Function AddProfile(ByVal userName As String, ByVal password As String) As Boolean
        Dim retVal As Boolean = False
        Dim storedCred As StoredCredential = Nothing
        Dim secure As SecureString = Nothing

        Try
            ' The raw Exists check is used here, not IsProfileExists. Any generic credential with
            ' this name, even one from elsewhere, blocks the add, and the method then returns
            ' False without logging.
            If StoredCredential.Exists(userName, StoredCredentialType.Generic) = False Then
                secure = New SecureString
                ' What goes into the SecureString, char by char, is the encrypted text.
                ' GetNetworkCredential decrypts it again.
                password = Cryptographer.RijndaelEncrypt(password, SecureKey, SecureAlgo, SecureIteration, SecureInitVector, SecureBitSize)
                For Each c As Char In password
                    secure.AppendChar(c)
                Next

                ' The target name and the user name are both userName, which is why
                ' GetNetworkCredential takes any domain from the profile name itself.
                storedCred = New StoredCredential(userName, StoredCredentialType.Generic, userName, secure, StoredCredentialPersistence.LocalMachine, CredentialDescription)
                storedCred.Save()

                retVal = True
            End If
        Catch ex As Exception
            retVal = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "AddProfile", userName, ex.Message)
        Finally
            If storedCred IsNot Nothing Then
                storedCred.Dispose()
                storedCred = Nothing
            End If
            If secure IsNot Nothing Then
                secure.Dispose()
                secure = Nothing
            End If
        End Try


        Return retVal

    End Function
    '---------------------------------------------------------
    ' Comments      : 
    '   update value of profile
    '---------------------------------------------------------
    Public Shared Function UpdateProfile(ByVal userName As String, ByVal password As String) As Boolean

        Dim retVal As Boolean = False
        Dim storedCred As StoredCredential = Nothing
        Dim secure As SecureString = Nothing

        ' Unlike AddProfile, this requires the description match. Loading the existing credential
        ' keeps its user name and description, so only the password is replaced.
        If IsProfileExists(userName) = True Then
            Try
                storedCred = New StoredCredential(userName, StoredCredentialType.Generic)
                storedCred.Load()

                secure = New SecureString
                password = Cryptographer.RijndaelEncrypt(password, SecureKey, SecureAlgo, SecureIteration, SecureInitVector, SecureBitSize)
                For Each c As Char In password
                    secure.AppendChar(c)
                Next

                storedCred.Password = secure

                storedCred.Save()

                retVal = True
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "UpdateProfile", userName, ex.Message)
            Finally
                If storedCred IsNot Nothing Then
                    storedCred.Dispose()
                    storedCred = Nothing
                End If
                If secure IsNot Nothing Then
                    secure.Dispose()
                    secure = Nothing
                End If
            End Try
        End If

        ' Returns False when the profile is not found or when loading, encrypting or saving
        ' throws.
        Return retVal

    End Function

End Class
