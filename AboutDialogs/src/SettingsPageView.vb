''' <summary>
''' The frame of the plain settings pages (SQL Server, Directory Server, E-mail, Profile Manager):
''' caption and box rows laid out down the page, the moves of the settings dialog, and the change
''' tracking of the other settings views (edits after Load mark the page and its navigator dirty
''' and let the dialog enable Apply).
''' </summary>
Public Class SettingsPageView
    Inherits FormView
    Implements IWizardViewTransition

    ''' <summary>False while Load fills the boxes, so that filling them is no user change.</summary>
    Protected isLoaded As Boolean
    Private nextRowTop As Integer = 12

    Public Sub New(ByVal viewName As String)
        MyBase.New(viewName)
    End Sub

    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsCancel() As Boolean Implements IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFinish() As Boolean Implements IWizardViewTransition.SupportsFinish
        Get
            ' Finish (Apply) is offered only after the user has changed a value on this page.
            Return IsDirty
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements IWizardViewTransition.SupportsNext
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements IWizardViewTransition.ValidateOnBack
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A page's Load: fill fills the boxes with isLoaded off, so that filling them is no user
    ''' change; the page then starts unchanged.
    ''' </summary>
    Protected Sub LoadPage(ByVal fill As Action)
        Try
            isLoaded = False
            fill()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(Me.GetType().Name, "Load()", ex.Message)
        Finally
            MyBase.Load()
            isLoaded = True
            IsDirty = False
            Navigator.IsDirty = False
        End Try
    End Sub

    ''' <summary>Adds a caption and its control as the next row of the page.</summary>
    Protected Sub AddRow(ByVal caption As String, ByVal box As Control, Optional ByVal height As Integer = 20)
        If caption <> "" Then
            Controls.Add(New Label With {.Text = caption, .Location = New Point(12, nextRowTop + 3), .AutoSize = True})
        End If
        box.SetBounds(170, nextRowTop, 320, height)
        Controls.Add(box)
        nextRowTop += height + 10
        AddHandler box.TextChanged, AddressOf Setting_Changed
        If TypeOf box Is RadioButton Then AddHandler CType(box, RadioButton).CheckedChanged, AddressOf Setting_Changed
    End Sub

    Protected Sub Setting_Changed(ByVal sender As Object, ByVal e As EventArgs)
        If isLoaded Then
            IsDirty = True
            Navigator.IsDirty = True
            Navigator.SendInvalidateRequest(Me)
        End If
    End Sub

    ''' <summary>Shows a page's input error and puts the focus on the box to mend.</summary>
    Protected Function Refuse(ByVal message As String, ByVal box As Control) As Boolean
        MsgBox(message, MsgBoxStyle.Exclamation, AppMessages.AppRuntimeHelpers.ProductTitle)
        If box.CanFocus Then box.Focus()
        Return False
    End Function

    Public Overrides Sub Save()
        IsDirty = False
        Navigator.IsDirty = False
        MyBase.Save()
    End Sub
End Class
