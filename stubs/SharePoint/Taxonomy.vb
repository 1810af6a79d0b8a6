' Stands in for the SharePoint server object model (Microsoft.SharePoint.Taxonomy): the managed metadata term stores,
' read from the farm's <TermStore Name Online><Group Name><TermSet Name><Term Name><Term .../></Term>... elements.

Namespace Microsoft.SharePoint.Taxonomy

    ''' <summary>
    ''' Wraps each TermStore, Group, TermSet and Term element in an object whose collection
    ''' properties return a new collection over that element's children on every read.
    ''' </summary>
    Public Class TaxonomySession
        ''' <summary>
        ''' Both arguments are ignored here and every online TermStore in the farm is listed,
        ''' whereas SharePoint picks the term stores connected to the site and refreshes its cache
        ''' when updateCache is true.
        ''' </summary>
        Public Sub New(site As SPSite, updateCache As Boolean)
            TermStores = New TermStoreCollection(Function() Root.Elements("TermStore").Where(Function(t) t.S("Online", "true") <> "false").Select(Function(t) New TermStore(t)))
            OfflineTermStoreNames = Root.Elements("TermStore").Where(Function(t) t.S("Online", "true") = "false").Select(Function(t) t.S("Name")).ToList()
        End Sub

        Public ReadOnly Property TermStores As TermStoreCollection
        Public ReadOnly Property OfflineTermStoreNames As List(Of String)

        ''' <summary>Nothing to bring up to date: the hidden taxonomy list is the farm file itself.</summary>
        Public Shared Sub SyncHiddenList(site As SPSite)
        End Sub
    End Class

    Public MustInherit Class TaxonomyItem
        Inherits SPFarmObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return E.S("Name")
            End Get
        End Property

        Public ReadOnly Property Id As Guid
            Get
                Return IdOf()
            End Get
        End Property
    End Class

    Public Class TermStore
        Inherits TaxonomyItem
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public ReadOnly Property Groups As GroupCollection
            Get
                Return New GroupCollection(Function() E.Elements("Group").Select(Function(g) New Group(g)))
            End Get
        End Property
    End Class

    Public Class Group
        Inherits TaxonomyItem
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public ReadOnly Property TermSets As TermSetCollection
            Get
                Return New TermSetCollection(Function() E.Elements("TermSet").Select(Function(t) New TermSet(t)))
            End Get
        End Property
    End Class

    Public Class TermSet
        Inherits TaxonomyItem
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public ReadOnly Property Terms As TermCollection
            Get
                Return New TermCollection(Function() E.Elements("Term").Select(Function(t) New Term(t)))
            End Get
        End Property
    End Class

    Public Class Term
        Inherits TaxonomyItem
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub

        Public ReadOnly Property Terms As TermCollection
            Get
                Return New TermCollection(Function() E.Elements("Term").Select(Function(t) New Term(t)))
            End Get
        End Property

        Public ReadOnly Property TermsCount As Integer
            Get
                Return E.Elements("Term").Count()
            End Get
        End Property
    End Class

    Public Class TermStoreCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class GroupCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class TermSetCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

    Public Class TermCollection
        Inherits SPBaseCollection
        Friend Sub New(src As Func(Of IEnumerable))
            MyBase.New(src)
        End Sub
    End Class

End Namespace
