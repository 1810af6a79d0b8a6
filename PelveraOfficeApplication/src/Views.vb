Namespace UI

    ''' <summary>A page with a name.</summary>
    Public Interface IView
        ReadOnly Property ViewName As String
    End Interface

    ''' <summary>Which moves a wizard page allows; read by the navigator and the dialog's buttons.</summary>
    Public Interface IWizardViewTransition
        ReadOnly Property SupportsBack As Boolean
        ReadOnly Property SupportsNext As Boolean
        ReadOnly Property SupportsFinish As Boolean
        ReadOnly Property SupportsCancel As Boolean
        ReadOnly Property ValidateOnBack As Boolean
    End Interface

    ''' <summary>State shared by the pages of one wizard.</summary>
    Public Class WizardContext
        Public Property IsModified As Boolean
    End Class

    Public Class ViewActivatedEventArgs
        Inherits EventArgs

        Private ReadOnly m_View As FormView

        Public Sub New(ByVal view As FormView)
            m_View = view
        End Sub

        Public ReadOnly Property View As FormView
            Get
                Return m_View
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A wizard or settings page, shown by a NavigatorBase inside its container. Pages override
    ''' Load (fill the controls), Validate (check the input) and Save (keep it).
    ''' </summary>
    Public Class FormView
        Inherits UserControl
        Implements IView

        Private m_ViewName As String = ""

        ''' <summary>Shows the page's input errors next to its controls.</summary>
        Protected Friend FormViewError As ErrorProvider

        Public Sub New()
            FormViewError = New ErrorProvider()
            FormViewError.ContainerControl = Me
        End Sub

        Public Sub New(ByVal viewName As String)
            Me.New()
            m_ViewName = viewName
            Title = viewName
        End Sub

        Public ReadOnly Property ViewName As String Implements IView.ViewName
            Get
                Return m_ViewName
            End Get
        End Property

        <Browsable(False)> Public Property Title As String = ""
        <Browsable(False)> Public Property Description As String = ""

        ''' <summary>True when the page holds changes that Save has not kept yet.</summary>
        <Browsable(False)> Public Property IsDirty As Boolean

        ''' <summary>The navigator that shows this page.</summary>
        <Browsable(False)> Public Property Navigator As NavigatorBase

        Public Overridable Shadows Sub Load()
        End Sub

        Public Overridable Shadows Function Validate() As Boolean
            Return True
        End Function

        Public Overridable Sub Save()
            IsDirty = False
        End Sub
    End Class

    ''' <summary>
    ''' Shows a sequence of FormView pages, one at a time, filling a container control. Navigate
    ''' moves with "next", "back", "finish" or "cancel", validating and saving the current page as
    ''' its IWizardViewTransition asks.
    ''' </summary>
    Public Class NavigatorBase
        Public Event ViewActivated(ByVal sender As Object, ByVal e As ViewActivatedEventArgs)

        Private ReadOnly m_Container As Control
        Private ReadOnly m_Views As New List(Of FormView)
        Private m_Index As Integer = -1

        Public Sub New(ByVal container As Control)
            m_Container = container
        End Sub

        Public Property IsDirty As Boolean

        Public ReadOnly Property CurrentView As FormView
            Get
                If m_Index < 0 OrElse m_Index >= m_Views.Count Then Return Nothing
                Return m_Views(m_Index)
            End Get
        End Property

        Public ReadOnly Property NextViewName As String
            Get
                If m_Index + 1 < m_Views.Count Then Return m_Views(m_Index + 1).ViewName
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property PreviousViewName As String
            Get
                If m_Index > 0 Then Return m_Views(m_Index - 1).ViewName
                Return String.Empty
            End Get
        End Property

        Public Sub AddView(ByVal view As FormView)
            view.Navigator = Me
            m_Views.Add(view)
        End Sub

        ''' <summary>Shows the first page.</summary>
        Public Overridable Sub StartNavigation()
            If m_Views.Count > 0 Then ShowView(0)
        End Sub

        ''' <summary>Moves as asked; False when the current page refuses its input.</summary>
        Public Overridable Function Navigate(ByVal direction As String) As Boolean
            Dim view As FormView = CurrentView
            If view Is Nothing Then Return False
            Dim transition As IWizardViewTransition = TryCast(view, IWizardViewTransition)
            Select Case LCase(Trim(direction))
                Case "next"
                    If transition IsNot Nothing AndAlso Not transition.SupportsNext Then Return False
                    If m_Index + 1 >= m_Views.Count OrElse Not view.Validate() Then Return False
                    view.Save()
                    ShowView(m_Index + 1)
                Case "back"
                    If transition IsNot Nothing AndAlso Not transition.SupportsBack Then Return False
                    If m_Index <= 0 Then Return False
                    If transition IsNot Nothing AndAlso transition.ValidateOnBack AndAlso Not view.Validate() Then Return False
                    ShowView(m_Index - 1)
                Case "finish"
                    If Not view.Validate() Then Return False
                    view.Save()
                Case "cancel"
                    If transition IsNot Nothing AndAlso Not transition.SupportsCancel Then Return False
                Case Else
                    Return False
            End Select
            Return True
        End Function

        ''' <summary>A page asks its owner to read its state again (buttons and the like).</summary>
        Public Sub SendInvalidateRequest(ByVal view As FormView)
            RaiseEvent ViewActivated(Me, New ViewActivatedEventArgs(view))
        End Sub

        Private Sub ShowView(ByVal index As Integer)
            m_Index = index
            Dim view As FormView = m_Views(index)
            If m_Container IsNot Nothing Then
                m_Container.SuspendLayout()
                m_Container.Controls.Clear()
                view.Dock = DockStyle.Fill
                m_Container.Controls.Add(view)
                m_Container.ResumeLayout()
            End If
            view.Load()
            RaiseEvent ViewActivated(Me, New ViewActivatedEventArgs(view))
        End Sub
    End Class

End Namespace
