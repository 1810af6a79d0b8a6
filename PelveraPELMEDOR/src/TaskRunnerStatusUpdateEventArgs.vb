''' <summary>
''' Carries the details of a task-runner status update event: a report name, a status text, a step
''' percentage and an overall percentage. Each of the three constructors fills a different subset:
''' the overall percentage alone, the status text with a step percentage, or the report name with a
''' status text. Fields a constructor does not fill keep their defaults, Nothing for strings and 0
''' for integers. The properties return these stored fields, so their values come only from the
''' constructor that was used.
''' </summary>
Public Class TaskRunnerStatusUpdateEventArgs
    Inherits EventArgs
    Private strReportName As String
    Private strSourceText As String
    Private intPercentageCompleted As Integer
    Private intOverallPercentageCompleted As Integer

    Public Sub New(ByVal overAllPercentageCompleted As Integer)
        Me.intOverallPercentageCompleted = overAllPercentageCompleted
    End Sub

    Public Sub New(ByVal sourceString As String, ByVal percentageCompleted As Integer)

        Me.strSourceText = sourceString
        Me.intPercentageCompleted = percentageCompleted
        Me.intOverallPercentageCompleted = Me.OverallPercentageCompleted
    End Sub

    Public Sub New(ByVal report As String, ByVal status As String)
        Try
            Me.strReportName = report
            Me.strSourceText = status

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Public Property SourceText() As String
        Get
            Return strSourceText
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property ReportName() As String
        Get
            Return strReportName
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property PercentageCompleted() As Integer
        Get
            Return intPercentageCompleted
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Public Property OverallPercentageCompleted() As Integer
        Get
            Return Me.intOverallPercentageCompleted

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property
End Class
