''' <summary>
''' The wizard framework the report wizards are built on: ReportPageBase is one page, ContainerBase
''' holds the pages of the task and custom-report wizards and moves between them. The pages name
''' their hooks differently from one another, so the base runs every variant at each step: each
''' validation hook must pass before a page is left forward, every save hook runs on the way out,
''' and every entry event is raised when a page is shown.
''' </summary>
Namespace Global.WizardTypes

    Public Enum MoveDirection
        Forward
        Backward
    End Enum

    Public Class ReportPageBase
        Inherits UserControl

        ' Raised once, the first time the page is shown.
        Public Event InitializePage(ByVal sender As ReportPageBase)
        ' Raised each time the page is about to be shown.
        Public Event Loading(ByVal sender As ReportPageBase)
        Public Event BeforeEnter(ByVal sender As ReportPageBase)
        Public Event NavigatingToPage(ByVal sender As ReportPageBase)
        Public Event BeforeDisplay(ByVal sender As ReportPageBase)
        ' Raised once the page is shown.
        Public Event AfterEnter(ByVal sender As ReportPageBase)
        Public Event PageActivate(ByVal sender As ReportPageBase)
        ' Raised when the page is left, in either direction.
        Public Event BeforeLeave(ByVal sender As ReportPageBase)
        Public Event BeforeExit(ByVal sender As ReportPageBase)
        Public Event NavigatedFromPage(ByVal sender As ReportPageBase)
        ' Raised when the page is left forward, after it validated.
        Public Event Commit(ByVal sender As ReportPageBase)

        Private _initialized As Boolean
        Private _title As String = ""
        Private _description As String = ""
        Private _skipped As Boolean

#Region "Title and description"
        Public Property Title() As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

        Public Property HelpText() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

        Public Sub SetPageTitle(ByVal value As String)
            _title = value
        End Sub

        Public Sub SetPageDescription(ByVal value As String)
            _description = value
        End Sub

        Public Function GetTitle() As String
            Return _title
        End Function

        Public Function GetDescription() As String
            Return _description
        End Function
#End Region

        ''' <summary>
        ''' True leaves the page out when the container moves through its pages.
        ''' </summary>
        Public Sub SetSkipped(ByVal skip As Boolean)
            _skipped = skip
        End Sub

        Public ReadOnly Property IsSkipped() As Boolean
            Get
                Return _skipped
            End Get
        End Property

#Region "Hooks the pages override"
        Public Overridable Sub OnPageInitialize()
        End Sub
        Public Overridable Sub OnPageShown()
        End Sub
        Public Overridable Sub OnPageActivated()
        End Sub
        Public Overridable Sub OnPageDeactivate()
        End Sub
        Public Overridable Sub RefreshPage()
        End Sub
        Public Overridable Sub ResetPage()
        End Sub
        Public Overridable Sub SavePageState()
        End Sub
        Public Overridable Sub SavePageSettings()
        End Sub
        Public Overridable Sub SavePageData()
        End Sub
        Public Overridable Function ValidateSelection() As Boolean
            Return True
        End Function
        Public Overridable Function ValidatePage() As Boolean
            Return True
        End Function
        Public Overridable Function ValidateInput2() As Boolean
            Return True
        End Function
        Public Overridable Function IsPageValid() As Boolean
            Return True
        End Function
        Public Overridable Function DoesPageContainValidData2() As Boolean
            Return True
        End Function
        Public Overridable Function DoesPageContainValidData3() As Boolean
            Return True
        End Function
        Public Overridable Function DoesPageContainValidData4() As Boolean
            Return True
        End Function
        Public Overridable Function DoesPageContainValidData5() As Boolean
            Return True
        End Function
#End Region

#Region "Steps the wizards run"
        ''' <summary>
        ''' True when every validation hook of the page passes.
        ''' </summary>
        Public ReadOnly Property IsReportRequestAllowed() As Boolean
            Get
                Return ValidateSelection() AndAlso ValidatePage() AndAlso ValidateInput2() AndAlso IsPageValid() AndAlso
                    DoesPageContainValidData2() AndAlso DoesPageContainValidData3() AndAlso DoesPageContainValidData4() AndAlso DoesPageContainValidData5()
            End Get
        End Property

        ''' <summary>
        ''' Writes what the page shows into the settings it edits.
        ''' </summary>
        Public Sub GetFinalNode()
            SavePageState()
            SavePageSettings()
            SavePageData()
        End Sub

        Public Sub EnterPage()
            If Not _initialized Then
                _initialized = True
                ' The page's own Load (its defaults) runs when it first shows, before it is filled.
                Visible = True
                OnPageInitialize()
                RaiseEvent InitializePage(Me)
            End If
            RaiseEvent Loading(Me)
            RaiseEvent BeforeEnter(Me)
            RaiseEvent NavigatingToPage(Me)
            RaiseEvent BeforeDisplay(Me)
            Visible = True
            BringToFront()
            OnPageShown()
            OnPageActivated()
            RaiseEvent AfterEnter(Me)
            RaiseEvent PageActivate(Me)
        End Sub

        ''' <summary>
        ''' Leaving forward needs the page to be valid and saves it; leaving backward does neither.
        ''' Returns False when the page refused to be left.
        ''' </summary>
        Public Function LeavePage(ByVal direction As MoveDirection) As Boolean
            If direction = MoveDirection.Forward Then
                If Not IsReportRequestAllowed Then Return False
                GetFinalNode()
            End If
            RaiseEvent BeforeLeave(Me)
            RaiseEvent BeforeExit(Me)
            RaiseEvent NavigatedFromPage(Me)
            If direction = MoveDirection.Forward Then RaiseEvent Commit(Me)
            OnPageDeactivate()
            Visible = False
            Return True
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Holds the pages of a wizard in the order they were added, shows one at a time and moves
    ''' between them, passing over pages marked as skipped.
    ''' </summary>
    Public Class ContainerBase
        Inherits UserControl

        Public Event PageChanged(ByVal oldPage As ReportPageBase, ByVal newPage As ReportPageBase)

        Private ReadOnly _pages As New List(Of ReportPageBase)
        Private _current As Integer = -1

        Public Sub AddPage(ByVal page As ReportPageBase)
            page.Dock = DockStyle.Fill
            page.Visible = False
            _pages.Add(page)
            Controls.Add(page)
        End Sub

        Public ReadOnly Property Pages() As List(Of ReportPageBase)
            Get
                Return _pages
            End Get
        End Property

        Public ReadOnly Property CurrentPage() As ReportPageBase
            Get
                If _current < 0 OrElse _current >= _pages.Count Then Return Nothing
                Return _pages(_current)
            End Get
        End Property

        Public ReadOnly Property IsLastPage() As Boolean
            Get
                Return NextIndex(MoveDirection.Forward) < 0
            End Get
        End Property

        ''' <summary>
        ''' Shows the first page that is not skipped.
        ''' </summary>
        Public Sub Start()
            _current = -1
            ShowPage(NextIndex(MoveDirection.Forward))
        End Sub

        ''' <summary>
        ''' Leaves the current page and shows the next one in that direction. Returns False when the
        ''' current page refused to be left or there is no page that way.
        ''' </summary>
        Public Function MoveTo(ByVal direction As MoveDirection) As Boolean
            Dim target As Integer = NextIndex(direction)
            If target < 0 Then Return False
            If CurrentPage IsNot Nothing AndAlso Not CurrentPage.LeavePage(direction) Then Return False
            ShowPage(target)
            Return True
        End Function

        Private Function NextIndex(ByVal direction As MoveDirection) As Integer
            Dim stepBy As Integer = If(direction = MoveDirection.Forward, 1, -1)
            Dim i As Integer = _current + stepBy
            While i >= 0 AndAlso i < _pages.Count
                If Not _pages(i).IsSkipped Then Return i
                i += stepBy
            End While
            Return -1
        End Function

        Private Sub ShowPage(ByVal index As Integer)
            If index < 0 Then Return
            Dim oldPage As ReportPageBase = CurrentPage
            _current = index
            _pages(index).EnterPage()
            RaiseEvent PageChanged(oldPage, _pages(index))
        End Sub
    End Class

End Namespace
