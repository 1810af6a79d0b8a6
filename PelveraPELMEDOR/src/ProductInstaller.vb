Imports System.Collections
Imports System.Linq
Imports System.Threading
Imports System.Configuration.Install
Imports System.Configuration
Imports System.IO
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.ComponentModel

<RunInstaller(True)> _
Public Class ProductInstaller
    Inherits Installer

#Region " Component Designer generated code "

    '''<summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        Try
            Dim targetDir As String = Context.Parameters("target")
            Dim appdata As String = Context.Parameters("appdata")
            If Not stateSaver.Contains("ProgramFiles") Then
                stateSaver.Add("ProgramFiles", targetDir)
            End If
            If Not stateSaver.Contains("ProgramData") Then
                stateSaver.Add("ProgramData", appdata)
            End If
        Catch ex As Exception
            Throw New System.Configuration.Install.InstallException(ex.Message)
        Finally
            MyBase.Install(stateSaver)
        End Try
    End Sub

    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        Try
            Dim appdata As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "SharePoint Farm Reporter")
            If savedState.Contains("ProgramData") Then
                appdata = savedState.Item("ProgramData")
            End If
            If Directory.Exists(appdata) Then
                AddDirectorySecurity(appdata)
            End If
        Catch ex As Exception
            Throw New System.Configuration.Install.InstallException(ex.Message)
        Finally
            MyBase.Commit(savedState)
        End Try
    End Sub
    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
        MyBase.Rollback(savedState)
    End Sub
    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        MyBase.Uninstall(savedState)
    End Sub

    Public Sub AddDirectorySecurity(ByVal folderPath As String)
        ' Create a new DirectoryInfo object.
        Dim dInfo As New DirectoryInfo(folderPath)
        ' Get a DirectorySecurity object that represents the  
        ' current security settings.
        Dim dSecurity As DirectorySecurity = dInfo.GetAccessControl()

        ' Add the FileSystemAccessRule to the security settings.  
        Dim rule As New FileSystemAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
        dSecurity.AddAccessRule(rule)

        ' Set the access control of the directory to 
        ' include the new access rule.
        dInfo.SetAccessControl(dSecurity)

    End Sub

End Class
