Partial Public Class DeliveryOptionsPage
    ''' <summary>
    ''' Shows the page setup dialog for the chosen printer and keeps the result in
    ''' ReportManager.CurrentPageSetup when the user confirms it.
    ''' </summary>
    Private Sub PageSetupButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim settings As New System.Drawing.Printing.PageSettings
            If PrinterComboBox.Text <> "" Then settings.PrinterSettings.PrinterName = PrinterComboBox.Text
            PrinterSetupDialog.PageSettings = settings
            If PrinterSetupDialog.ShowDialog() = DialogResult.OK Then
                ReportManager.CurrentPageSetup = New ReportManager.PageSetupSettings(settings.Margins, settings.PaperSize, settings.PrinterSettings.PrintRange, settings.PaperSource, settings.Landscape, settings.PrinterSettings.PrinterName)
            End If
        Catch ex As Exception
            Pelvera.Office.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("DeliveryOptionsPage", "PageSetupButton_Click()", ex.Message)
        End Try
    End Sub
End Class
