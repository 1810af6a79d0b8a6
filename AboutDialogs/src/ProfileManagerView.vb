''' <summary>
''' The Profile Manager page of the settings dialog: the stored profiles (the accounts whose
''' passwords the program keeps, ProfileManagerClass), and a user name and password to add a
''' profile or change its password. Save Profile stores it at once; the dialog saves nothing for
''' this page and never enables Apply on it.
''' </summary>
Public Class ProfileManagerView
    Inherits SettingsPageView

    Friend ReadOnly ProfileListBox As New ListBox With {.Name = "lstProfiles"}
    Friend ReadOnly UserNameBox As New TextBox With {.Name = "txtProfileUserName"}
    Friend ReadOnly PasswordBox As New TextBox With {.Name = "txtProfilePassword", .UseSystemPasswordChar = True}
    Friend ReadOnly SaveProfileButton As New Button With {.Name = "cmdSaveProfile", .Text = "&Save Profile"}

    Friend Sub New(ByVal viewName As String, ByRef settings As ProfileManagerSettings)
        MyBase.New(viewName)
        AddRow("Stored profiles:", ProfileListBox, 150)
        AddRow("User name:", UserNameBox)
        AddRow("Password:", PasswordBox)
        AddRow("", SaveProfileButton, 23)
        SaveProfileButton.Width = 100
        AddHandler ProfileListBox.SelectedIndexChanged, AddressOf ProfileListBox_SelectedIndexChanged
        AddHandler SaveProfileButton.Click, AddressOf SaveProfileButton_Click
    End Sub

    Public Overrides Sub Load()
        Try
            ProfileListBox.Items.Clear()
            ProfileListBox.Items.AddRange(ProfileManagerClass.GetProfiles())
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerView", "Load()", ex.Message)
        Finally
            MyBase.Load()
            IsDirty = False
            Navigator.IsDirty = False
        End Try
    End Sub

    Private Sub ProfileListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If ProfileListBox.SelectedItem IsNot Nothing Then
            UserNameBox.Text = ProfileListBox.SelectedItem.ToString()
            PasswordBox.Text = ""
        End If
    End Sub

    ''' <summary>Adds the profile, or changes the password of the profile of that name.</summary>
    Friend Sub SaveProfileButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim userName As String = Trim(UserNameBox.Text)
        If userName = "" Then
            Refuse("Enter the user name of the profile.", UserNameBox)
        ElseIf PasswordBox.Text = "" Then
            Refuse("Enter the password of the profile.", PasswordBox)
        Else
            Dim saved As Boolean
            If ProfileManagerClass.IsProfileExists(userName) Then
                saved = ProfileManagerClass.UpdateProfile(userName, PasswordBox.Text)
            Else
                saved = ProfileManagerClass.AddProfile(userName, PasswordBox.Text)
            End If
            If saved Then
                PasswordBox.Text = ""
                Load()
                MsgBox("The profile '" & userName & "' is saved.", MsgBoxStyle.Information, AppMessages.AppRuntimeHelpers.ProductTitle)
            Else
                MsgBox("Unable to save the profile '" & userName & "'.", MsgBoxStyle.Exclamation, AppMessages.AppRuntimeHelpers.ProductTitle)
            End If
        End If
    End Sub
End Class
