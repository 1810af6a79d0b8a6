' Stands in for the Windows programs that the uninstall wizard starts: Windows Installer
' (MsiExec.exe) and the Control Panel (control.exe). Each records the request, a line
' "<time> TAB <program> TAB <arguments>", in the file that the environment variable
' SPFR_REQUEST_LOG names, by default <common application data>/WindowsStandIns/requests.log,
' and exits with 0. Nothing is installed or removed.
Module RecordRequest
    Function Main() As Integer
        Dim logFile As String = Environment.GetEnvironmentVariable("SPFR_REQUEST_LOG")
        If String.IsNullOrEmpty(logFile) Then logFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WindowsStandIns", "requests.log")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(logFile)))
        Dim program As String = Reflection.Assembly.GetEntryAssembly().GetName().Name
        Dim arguments As String = String.Join(" ", Environment.GetCommandLineArgs().Skip(1))
        IO.File.AppendAllText(logFile, Date.Now.ToString("s") & vbTab & program & vbTab & arguments & Environment.NewLine)
        Return 0
    End Function
End Module
