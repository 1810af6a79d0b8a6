''' <summary>
''' Edits the scope and URL of one row of the scope and URL page. CmbScope offers the scopes of the
''' report's level; the page reads CmbScope and TxtURL back on OK.
''' </summary>
Public Class ScopeEditDialog
    Inherits Form

    ''' <summary>
    ''' Public so the caller can read the chosen scope from SelectedItem or Text once ShowDialog
    ''' returns OK.
    ''' </summary>
    Public CmbScope As New ComboBox
    Public TxtURL As New TextBox
    Friend WithEvents ScopeLabel As New Label
    Friend WithEvents UrlLabel As New Label
    Friend WithEvents OkButton As New Button
    Friend WithEvents CancelDialogButton As New Button

    ''' <summary>
    ''' scopeToApply is not read. scopeLevel must exactly match one of the three Case labels, or the
    ''' list holds only the passed scope.
    ''' </summary>
    Public Sub New(ByVal scope As String, ByVal url As String, ByVal scopeLevel As String, ByVal scopeToApply As Object)
        Text = "Edit Scope and URL"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(420, 110)
        ScopeLabel.Text = "Scope:"
        ScopeLabel.SetBounds(12, 15, 60, 20)
        ' DropDownList lets the user pick only listed items, so the current scope has to be in
        ' Items before it can be shown as selected.
        CmbScope.DropDownStyle = ComboBoxStyle.DropDownList
        CmbScope.SetBounds(75, 12, 330, 21)
        UrlLabel.Text = "URL:"
        UrlLabel.SetBounds(12, 45, 60, 20)
        TxtURL.SetBounds(75, 42, 330, 21)
        OkButton.Text = "OK"
        ' Setting DialogResult on each button closes the modal dialog with that result, without
        ' any Click handler.
        OkButton.DialogResult = DialogResult.OK
        OkButton.SetBounds(249, 76, 75, 23)
        CancelDialogButton.Text = "Cancel"
        CancelDialogButton.DialogResult = DialogResult.Cancel
        CancelDialogButton.SetBounds(330, 76, 75, 23)
        Controls.AddRange(New Control() {ScopeLabel, CmbScope, UrlLabel, TxtURL, OkButton, CancelDialogButton})
        AcceptButton = OkButton
        CancelButton = CancelDialogButton
        Select Case scopeLevel
            Case "Web Application"
                CmbScope.Items.AddRange(New Object() {"All web applications", "Connected web application only"})
            Case "Site"
                CmbScope.Items.AddRange(New Object() {"All sites in web application", "Connected site and its sub-sites", "Connected site only"})
            Case "List"
                CmbScope.Items.AddRange(New Object() {"All lists in the connected site and its sub-sites", "All lists in the connected site", "Connected list only"})
        End Select
        ' A scope text the level does not offer is added as an extra item. For example, "Connected
        ' site only" with level "List" becomes a fourth item and is then selected.
        If Not CmbScope.Items.Contains(scope) Then CmbScope.Items.Add(scope)
        CmbScope.SelectedItem = scope
        TxtURL.Text = url
    End Sub
End Class
