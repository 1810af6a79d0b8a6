Imports Pelvera.Office.Application.WindowsManagement
Imports Pelvera.Office.Application.Logging
Imports System.Globalization

''' <summary>
''' Registers a new stored profile from a user name and a password typed twice, through
''' ProfileManagerClass.AddProfile. cmdOK_Click runs CheckValue first. Only when that passes are the
''' trimmed values copied into the private fields behind UserName and Password, so the caller can
''' read them once the dialog has closed. DialogResult becomes OK only when AddProfile reports
''' success. A duplicate name, a failed add or an exception shows a message and leaves the dialog
''' open.
''' </summary>
Public Class ProfileDialog

    Private mUserName As String
    Private mPassword As String

    Public ReadOnly Property UserName As String
        Get
            Return mUserName
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return mPassword
        End Get
    End Property

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If CheckValue() = True Then
            Dim isAdded As Boolean = False
            ' Both values are trimmed, so leading and trailing spaces in a password are never
            ' stored. CheckValue compares trimmed text too, so what was confirmed is exactly what
            ' gets saved.
            mUserName = Me.txtUserName.Text.Trim
            mPassword = Me.txtPassword.Text.Trim

            'Add Profile
            Try
                'Check for "Exists" to find whether the profile is already exists.
                If StoredCredential.Exists(mUserName, StoredCredentialType.Generic) = False Then
                    ' AddProfile repeats the existence check and returns False without an error. A
                    ' name that appears between the two checks is therefore reported as "Unable to
                    ' add" rather than as a duplicate.
                    isAdded = ProfileManagerClass.AddProfile(mUserName, mPassword)
                    If isAdded = True Then
                        Me.DialogResult = DialogResult.OK
                    Else
                        MessageBox.Show("Unable to add new profile", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    MessageBox.Show("'" & mUserName & "' already exists", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                ' Failures from the existence check or from AddProfile are logged by message only
                ' and shown as a generic error, and the dialog stays open for another try.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileDialog", "cmdOK_Click", ex.Message)
                MessageBox.Show("Unable to add new profile", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first failing rule. It shows one message and moves focus to the offending box
    ''' only when that box can take focus.
    ''' </summary>
    Private Function CheckValue() As Boolean
        If Trim(Me.txtUserName.Text) = "" Then
            MessageBox.Show("Enter a valid user name.", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If txtUserName.CanFocus = True Then
                Me.txtUserName.Focus()
            End If
            Return False
        End If
        ' The non-short-circuit And fires only when both boxes are blank. When just one is blank,
        ' the comparison below rejects it as a mismatch, e.g. "abc" against "".
        If (Me.txtPassword.Text.Trim = "" And Me.txtConfirmPassword.Text.Trim = "") Then
            MessageBox.Show("Password should not be empty.", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If txtPassword.CanFocus = True Then
                Me.txtPassword.Focus()
            End If
            Return False
        End If
        ' The comparison is case-sensitive under invariant-culture rules, so "abc" and "ABC" count
        ' as different and are rejected.
        If (String.Compare(Me.txtPassword.Text.Trim, Me.txtConfirmPassword.Text.Trim, False, CultureInfo.InvariantCulture) = 0) = False Then
            MessageBox.Show("Password and confirm password must be same", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If txtPassword.CanFocus = True Then
                Me.txtPassword.Focus()
            End If
            Return False
        End If
        Return True
    End Function

End Class
