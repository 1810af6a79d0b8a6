' Stands in for the SharePoint server object model (Microsoft.SharePoint.WebPartPages): the web parts of a page,
' read from the page's <WebPart Title StorageKey .../> elements in the farm file.

Namespace Microsoft.SharePoint.WebPartPages

    Public Class SPLimitedWebPartManager
        Implements IDisposable
        Private ReadOnly Page As SPFile

        Friend Sub New(page As SPFile)
            Me.Page = page
            WebParts = New SPLimitedWebPartCollection(Function() If(page.E Is Nothing, New XElement() {}, page.E.Elements("WebPart")).Select(Function(w) New WebPart(w)))
        End Sub

        Public ReadOnly Property WebParts As SPLimitedWebPartCollection

        Public Function GetStorageKey(webPart As System.Web.UI.WebControls.WebParts.WebPart) As Guid
            Dim w = TryCast(webPart, WebPart)
            Return If(w Is Nothing, Guid.Empty, New SPFarmDummy(w.E).IdOf())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SPLimitedWebPartCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub

        ''' <summary>
        ''' Only the integer index exists in this stub; SharePoint's SPLimitedWebPartCollection can
        ''' also be indexed by a web part's storage key Guid or by its ID string.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As System.Web.UI.WebControls.WebParts.WebPart
            Get
                Return CType(At(index), System.Web.UI.WebControls.WebParts.WebPart)
            End Get
        End Property
    End Class

    Public Class WebPart
        Inherits System.Web.UI.WebControls.WebParts.WebPart
        Friend ReadOnly E As XElement

        Friend Sub New(e As XElement)
            Me.E = e
            Title = e.S("Title")
            Description = e.S("Description")
        End Sub
    End Class

End Namespace
