Imports ReportSelection
Imports Pelvera.Office.Application.Logging

Namespace Global.App.Pages
    Partial Public Class PageContainer
        Inherits FormBase

        Private isDesignMode As Boolean
        Private configuration As Configuration
        Private pageControl As PageControl
        Private toolbar As PageToolbar
        Private viewer As PageViewer
        Private WithEvents sharedConfiguration As Configuration

        Public Sub New(Optional ByVal useDesignMode As Boolean = False)
            ' Set before Initialize2, which reads it to decide whether the settings part is built.
            isDesignMode = useDesignMode
            Initialize2()
            InitializeComponent()
        End Sub

        Public Sub Initialize2()
            Try
                ' In design mode configuration stays Nothing, so code using it must allow for
                ' that.
                If Not isDesignMode Then
                    configuration = New Configuration()
                    AddPageComponent(configuration)
                End If
                pageControl = New PageControl(isDesignMode)
                AddPageComponent(pageControl)
                toolbar = New PageToolbar(isDesignMode)
                AddPageComponent(toolbar)
                viewer = New PageViewer(isDesignMode)
                AddPageComponent(viewer)
            Catch ex As Exception
                ' A failure skips the remaining parts; only the message is logged and construction
                ' continues.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PageContainer", "Initialize()", ex.Message)
            End Try
        End Sub
    End Class
End Namespace
