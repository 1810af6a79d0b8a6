Imports WizardTypes

Partial Public Class PageContainer2

    Private WithEvents SourceTilePage As ReportSelectionPage

    Public Sub New(Optional ByVal IsOther As Boolean = False)
        MyBase.New()
        ' IsOther is set before InitializePages, which reads it to skip the first page.
        Me.IsOther = IsOther

        InitializePages()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Add all the pages to the container
    ''' </summary>
    Public Sub InitializePages()
        Try

            If IsOther = False Then
                SelectionPage = New ReportSelectionPage()
                Me.AddPage(SelectionPage)
            End If

            FieldsPage = New HeaderPanel(IsOther)
            Me.AddPage(FieldsPage)

            DefineCriteriaPage = New FooterPanel(IsOther)
            Me.AddPage(DefineCriteriaPage)


            SummaryPage = New NavigationPanel(IsOther)
            Me.AddPage(SummaryPage)

        Catch Ex As Exception
            ' Only the message is logged; the exception is then rethrown so the caller sees
            ' that construction failed.
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("PageContainer", "Initialize()", Ex.Message)
            Throw
        End Try
    End Sub

End Class
