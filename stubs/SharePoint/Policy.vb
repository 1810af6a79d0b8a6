' Stands in for the SharePoint server object model (Microsoft.Office.Policy): the check whether a library's
' information management features are on, read from the farm kept in memory (see Farm.vb).

Namespace Microsoft.Office.Policy

    Public NotInheritable Class SPTasks
        ''' <summary>True when the url names a document library whose web or site has the policy feature
        ''' (a &lt;Feature DisplayName="...Policy..."/&gt;) activated, or whose list sets PolicyEnabled="true".</summary>
        Public Shared Function IsFeatureActivated(url As String) As Boolean
            Using site As New SPSite(url)
                Dim web = site.OpenWeb()
                Dim list = web.GetListFromUrl(url)
                If list.BaseType <> SPBaseType.DocumentLibrary Then Return False
                Dim feats = web.Features.Cast(Of SPFeature)().Concat(site.Features.Cast(Of SPFeature)())
                Return list.E.B("PolicyEnabled") OrElse feats.Any(Function(f) f.Definition.DisplayName.IndexOf("Policy", StringComparison.OrdinalIgnoreCase) >= 0)
            End Using
        End Function
    End Class

End Namespace
