' Lets a user resolve an entered name against a semicolon-separated list of suggested "Name
' [address]" entries. The constructor stores the suggestions and the original name, the Load
' handler fills the list or disables the change option when there are none, and the OK handler
' parses the chosen entries. Unseen names are added to Common.EmailRecipients, and the outcome
' goes to the public fields that the caller reads after the dialog returns OK.
Imports Pelvera.Office.Application.Logging

Public Class CheckNamesDialog
    Public SelectedUserName As String = ""
    Public mailAddress As String = ""
    Public SelectedUserNames As ArrayList
    ''' <summary>
    ''' True means the caller should replace the entered name with SelectedUserName, and False means
    ''' the delete option was chosen.
    ''' </summary>
    Public ChangeToOptionSelected As Boolean = False
    Private userNames, userName As String
    Private firstLoad As Boolean = False

    ''' <summary>
    ''' userNames holds the suggestions separated by semicolons, and userName is the name shown in
    ''' the status message; both are read only in the Load handler.
    ''' </summary>
    Sub New(ByVal userNames As String, ByVal userName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.userNames = userNames
        Me.userName = userName

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim tempUserNames As String = ""
        Try
            If Me.optChange.Checked Then
                ChangeToOptionSelected = True
                If Me.NameList.SelectedItems.Count > 0 Then
                    If Me.NameList.SelectedItems.Count = 1 Then
                        ' The name is the text before the first "[", trimmed, so "Smith [s@h]"
                        ' gives "Smith".
                        SelectedUserName = Me.NameList.SelectedItem.ToString.Substring(0, Me.NameList.SelectedItem.ToString.IndexOf("[")).Trim
                        ' Existing keys keep their stored address, and skipping Add avoids the
                        ' duplicate-key exception it would throw.
                        If Not Common.EmailRecipients.ContainsKey(SelectedUserName) Then
                            mailAddress = ""
                            ' The address is the text after the first "[". For "Smith [s@h]" this
                            ' is "s@h]", and the last character is then dropped to give "s@h".
                            mailAddress = Me.NameList.SelectedItem.ToString.Substring(Me.NameList.SelectedItem.ToString.IndexOf("[") + 1)
                            If mailAddress.Contains("]") Then
                                mailAddress = mailAddress.Remove(mailAddress.Length - 1)
                            End If
                            Common.EmailRecipients.Add(SelectedUserName, mailAddress)
                        End If
                    Else
                        For Each selectedName As Object In Me.NameList.SelectedItems
                            Dim userName As String = ""
                            userName = selectedName.ToString.Substring(0, selectedName.ToString.IndexOf("[")).Trim
                            If Not Common.EmailRecipients.ContainsKey(userName) Then
                                mailAddress = ""
                                mailAddress = selectedName.ToString.Substring(selectedName.ToString.IndexOf("[") + 1)
                                If mailAddress.Contains("]") Then
                                    mailAddress = mailAddress.Remove(mailAddress.Length - 1)
                                End If
                                Common.EmailRecipients.Add(userName, mailAddress)
                            End If
                            ' Names are joined with ";", so selecting two names gives "A;B;", and
                            ' the trailing separator is then removed to give "A;B".
                            tempUserNames = tempUserNames + selectedName.ToString.Substring(0, selectedName.ToString.IndexOf("[")).Trim + ";"
                        Next selectedName

                        If tempUserNames.EndsWith(";") Then
                            SelectedUserName = tempUserNames.Remove(tempUserNames.Length - 1)
                        End If
                    End If
                Else
                    MessageBox.Show("You must select a name if you want to choose from the list below.", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Returning without setting DialogResult keeps the dialog open so the user can
                    ' pick a name.
                    Exit Sub
                End If
            ElseIf Me.optDelete.Checked Then
                ChangeToOptionSelected = False
            End If
            ' If neither option is checked, the dialog still returns OK with the field defaults.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' On an exception the dialog stays open because DialogResult was not set.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "cmdOK_Click()", ex.Message)
        End Try
    End Sub

    Private Sub CheckNamesDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim suggestedName As String = ""
        Try
            Me.lblMessage.Text = ""
            If (userNames <> "") Then
                If userNames.Contains(";") Then

                    ' Any string containing ";" splits into two or more parts, so "A [a];" shows
                    ' the multiple-match message even though the empty second part is skipped
                    ' below.
                    If userNames.Split(";"c).Length > 1 Then
                        Me.lblMessage.Text = "More than one matches found for name '" + userName + "'"
                    End If
                    For Each suggestedName In userNames.Split(";"c)
                        If Not suggestedName = String.Empty Then _
                            Me.NameList.Items.Add(suggestedName)
                    Next
                    ' The first suggestion is preselected so that OK with the change option works
                    ' without a click.
                    NameList.SelectedIndex = 0
                Else
                    Me.NameList.Items.Add(userNames)
                    NameList.SelectedIndex = 0
                End If
            Else
                Me.lblMessage.Text = "SharePoint Farm Reporter does not recognize '" + userName + "'"
                ' With no suggestions only the delete option is usable, and the placeholder entry
                ' cannot be selected.
                Me.optDelete.Checked = True
                Me.optChange.Enabled = False
                Me.NameList.Enabled = False
                Me.NameList.Items.Clear()
                Me.NameList.Items.Add("No suggestions")
                Me.NameList.SelectionMode = SelectionMode.None
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "CheckNamesDialog_Load()", ex.Message)
        End Try
    End Sub
End Class
