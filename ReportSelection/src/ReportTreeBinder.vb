''' <summary>
''' Fills a report tree with three levels: the root (this machine's standard reports, its Tag the
''' server, user and OS text), one node per report category (Tag the category name) and the
''' category's reports, sorted by name. Image indexes are those DataTableOperations gives for each
''' category; the root uses 0 and every report 1.
''' </summary>
Public Class ReportTreeBinder
    Public Sub FillReportTree(ByVal tree As TreeView, ByVal images As ImageList, ByVal is2007 As Boolean)
        tree.BeginUpdate()
        tree.Nodes.Clear()
        If images IsNot Nothing Then tree.ImageList = images
        Dim root As TreeNode = tree.Nodes.Add(Environment.MachineName & " - Standard Reports")
        root.ImageIndex = 0
        root.SelectedImageIndex = 0
        root.Tag = "Server Name: " & Environment.MachineName & vbCrLf & vbCrLf & "Current user: " & Environment.UserDomainName & "\" & Environment.UserName & vbCrLf & vbCrLf & "OS Version: " & Environment.OSVersion.ToString
        For Each entry As String In Split(Pelvera.PELMEDOR.DataTableOperations.GetReportCategories(), ";")
            Dim parts() As String = Split(entry, "|")
            Dim category As New TreeNode(parts(0))
            category.Tag = parts(0)
            category.ImageIndex = CInt(parts(1))
            category.SelectedImageIndex = CInt(parts(1))
            Dim reports As String = If(is2007, Pelvera.PELMEDOR.DataTableOperations.GetReportsFor2007(parts(0)), Pelvera.PELMEDOR.DataTableOperations.GetReports(parts(0)))
            If reports <> "" Then
                Dim names() As String = Split(reports, ";")
                Array.Sort(names)
                For Each name As String In names
                    Dim report As TreeNode = category.Nodes.Add(name)
                    report.Tag = parts(0)
                    report.ImageIndex = 1
                    report.SelectedImageIndex = 1
                Next
            End If
            root.Nodes.Add(category)
        Next
        root.Expand()
        tree.EndUpdate()
    End Sub
End Class
