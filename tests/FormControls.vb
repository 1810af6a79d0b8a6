''' <summary>Finds the controls and tree nodes of a window by name or text, as the UI tests drive them.</summary>
Friend Module FormControls
    Public Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    Public Function FindNode(ByVal nodes As TreeNodeCollection, ByVal text As String) As TreeNode
        For Each node As TreeNode In nodes
            If node.Text = text Then Return node
            Dim inner As TreeNode = FindNode(node.Nodes, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function
End Module
