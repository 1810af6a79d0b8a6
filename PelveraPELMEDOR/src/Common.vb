' Shared state and helpers of the reporting program: product and license details, the server
' settings file, directory lookups, e-mail and zip export, and the location of the data folder. At
' startup InitializeApplicationInfo fills CommonAppInfo and gProduct, CreateApplicationFiles then
' builds m_ErrorLogWriter, and InitializeEvalCheck fills the license fields. Most file paths are
' built by appending to CommonAppDataPath, which RefreshConfigurationData sets, so that call must
' come before any settings are read or written. The directory helpers all bind the same way: read
' DefaultNamingContext from a RootDSE, then search under it, with explicit credentials only when a
' user name is given.
Imports System.Net.Mail
Imports System.IO
Imports System.IO.Packaging
Imports System.Runtime.InteropServices
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DirectoryServices
Imports Pelvera.ReportServices
Imports Pelvera.Office.Application.Logging
Imports Pelvera.Office.Application.UI
Public Module Common
    ''' <summary>
    ''' The parameterless InitializeProductInfo takes its names from PRODUCTLONGSHORTNAME,
    ''' PRODUCTLONGNAME and PRODUCTSHORTAPPNAME; the overload that takes file version info uses only
    ''' the last two and reads the others from the executable. PRODUCTSHORTNAME is the product name
    ''' handed to every Mailer built in this module.
    ''' </summary>
    Public Const PRODUCTLONGNAME As String = "SharePoint Farm Reporter"
    Public Const PRODUCTLONGSHORTNAME As String = "SharePoint Farm Reporter"
    Public Const PRODUCTSHORTNAME As String = "SharePoint Farm Reporter"
    Public Const PRODUCTSHORTAPPNAME As String = "SharePoint Farm Reporter"
    Public Const PRODUCTSHORTVERSION As String = "v4.4.1"
    ''' <summary>
    ''' The product version only when the executable's version info can't be read; it is also the
    ''' version text given to every Mailer built here, whatever gProduct._version holds.
    ''' </summary>
    Public Const PRODUCTVERSIONNO As String = "4.4.1"
    Public Const COPYRIGHT As String = "Copyright © 2012-2015 Pelvera Software Systems Private Limited. All rights reserved."
    Public Const CONTACT As String = "Email: support@reporter.example  Web: www.reporter.example"

    ' Global variables
    Private gProduct As ProductInfo
    ''' <summary>
    ''' Current report selection (view, metadata format, user, category, name, scope and URL),
    ''' shared with the rest of the program through these public fields.
    ''' </summary>
    Public GReportViewName As String
    Public GReportMetadataFormat As String
    Public GReportUserName As String
    Public filterString As String
    Public _ProgressTaskName As String = ""
    Public GReportCategory As String
    Public GReportName As String
    Public GReportScope As String
    Public GReportURL As String
    ''' <summary>
    ''' Log source name passed first to most log writes in this module; the e-mail settings helpers
    ''' log under their own source names instead.
    ''' </summary>
    Private Const s_SOURCENAME As String = "Common"
    ''' <summary>
    ''' The log source name of the web application report collector.
    ''' </summary>
    Public Const FirstProcessClassName As String = "WebApplicationReportCategory"
    Public Const Slash As String = "/"
    ''' <summary>
    ''' The user name forms of CommonFunctions.GetUserNameinADORNTFormat: 1 asks for the directory
    ''' (LDAP) form, 2 for the NT form DOMAIN\user. Cn, Com, Ou and Dc are the parts of a
    ''' distinguished name in the default Users container, cn=user,cn=Users,dc=DOMAIN,dc=com.
    ''' UserNameFirstChar is the index of a text found at the start of a name.
    ''' </summary>
    Public Const ADUserNameFormat As Integer = 1
    Public Const NTUserNameFormat As Integer = 2
    Public Const UserNameFirstChar As Integer = 0
    Public Const Cn As String = ",cn=Users,dc="
    Public Const Com As String = ",dc=com"
    Public Const Ou As String = ",ou="
    Public Const Dc As String = ",dc="
    Public Const NT As String = "\"
    Public Const ROWCOUNTDESC As String = "Number of rows: "
    Public ListActivityAndTransactionReportUnavailableDescription As String = ""
    Public ListOfUrlToCalculateData As New List(Of String)
    ''' <summary>
    ''' Error log writer created by CreateApplicationFiles. The permission check, LaunchNewProcess,
    ''' GetEmailSettings, WriteServerSettingsintoXML and the folder change log through it, so they
    ''' need that call to have run first; the other helpers log through
    ''' ErrorLog.ActiveErrorLogWriter.
    ''' </summary>
    Private m_ErrorLogWriter As IErrorLogWriter
    Public GSelectedReportNode As System.Windows.Forms.TreeNode = Nothing
    Public GIsCustomView As Boolean = False
    Public ReportDaysOptionSelected As Boolean = True
    Public ReportGenericdaterangeOptionSelected As Boolean = True
    Public IsDataCollectionCanceled As Boolean = False
    Public IsReportDaysDateRangeChanged As Boolean = False
    Public GUserPermissionError As Boolean = False
    Public IsCustomReportButtonClicked As Boolean = False
    Public ListFromDate As New List(Of Date)
    Public ListToDate As New List(Of Date)
    Public GAuditSettingsError As Boolean = False
    Public changelocation As Boolean = False
    Public IISLogBasedUsageReport As Boolean = True
    Public SystemActivityForUsageReport As Boolean = True
    ''' <summary>
    ''' Shown as the change-log time header by PRSendEmailUsingMailer, formatted with ToString, for
    ''' reports that CommonFunctions.IsChangeLogBasedReport accepts.
    ''' </summary>
    Public ChangeLogReportsDataAvailableSinceDate As Date
    ''' <summary>
    ''' Assigning Nothing to a Date gives DateTime.MinValue, so this starts at the earliest date
    ''' rather than at an empty value.
    ''' </summary>
    Public changelogmaximumallowedlimitforsite As Date = Nothing
    Public auditDataAvailableSince As Date
    ''' <summary>
    ''' Set True by RetrieveActiveDirectoryUsers when the user confirms the check-names dialog
    ''' without choosing a replacement, so that name is dropped; nothing in this module sets it back
    ''' to False.
    ''' </summary>
    Public deleteNameFromTextBox As Boolean = False
    Public EmailRecipients As New Dictionary(Of String, String)

    ''' <summary>
    ''' Handed to the evaluation component by ShowAboutDialog together with CommonApplicationPath
    ''' and CommonAppDataPath.
    ''' </summary>
    Public ProgramFilesPath As String = ""
    ''' <summary>
    ''' Cleared at the start of every RetrieveDataFromConfiguration call and filled with the
    ''' exception message when the data folder falls back to the user's Documents folder.
    ''' </summary>
    Public dataRetrievalError As String = ""
    ''' <summary>
    ''' Root of the settings, log and data files. It starts empty and is set only by
    ''' RefreshConfigurationData, called directly, through CurrentPath or after a folder change; the
    ''' settings XML paths and the Log folder are all built by appending to it.
    ''' </summary>
    Public CommonAppDataPath As String = ""
    ''' <summary>
    ''' Folder of the configuration file under the machine-wide application data folder;
    ''' RefreshConfigurationData recomputes it the same way before each read of the configuration.
    ''' </summary>
    Public CommonApplicationPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter")
    Public ConfigurationFilePath As String = Path.Combine(CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
    Public TaskTableName As String = ""
    Public SharePointWebServerName As String = ""

    ''' <summary>
    ''' Evaluated once when the module is first used, from the value CommonAppDataPath has at that
    ''' moment; RefreshConfigurationData does not recompute it.
    ''' </summary>
    Public PELMEDORSettingsPath As String = Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings")
    ''' <summary>
    ''' Picks the edition text in CreateApplicationFiles: x64 gives "x64 edition", x86 gives "x86
    ''' edition", and any other value leaves _edition unchanged.
    ''' </summary>
    Public ProductVersionType As SetupVersionType = Common.SetupVersionType.x64
    Public TaskOverAllPercentageCompleted As Integer = 0
    Public ReportStartDate As DateTime
    Public ReportEndDate As DateTime
    ''' <summary>
    ''' Defaults of the date-range choice: 30 with "Last N Days". The mailer helpers compare
    ''' collectDataFor with these exact strings when they build the date-range header.
    ''' </summary>
    Public ReportDays As Integer = 30
    Public CollectDataFor As String = "Last N Days"

    Public gdaterange As String
    Public GIsAllFieldsSelectedInCustomView As Boolean = False

    ''' <summary>
    ''' Reset at the start of SendEmail and set at its end to the failed-recipients list or the SMTP
    ''' error message; it is empty after a successful send and in the other cases.
    ''' </summary>
    Public MailStatusMessage As String = ""
    Public IsMailsent As Boolean = True
    ''' <summary>
    ''' Both delegates are handed to the evaluation component in ShowAboutDialog, the only place
    ''' this module passes them on; they lead back to OnAppDataFolderChange and OnLicenseActivated.
    ''' </summary>
    Private appDataFolderChangedCallback As New __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95.Xt53B(AddressOf OnAppDataFolderChange)
    Private licenseActivatedCallback As New __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95.__ne5d4e8f8fe3257fa1bfb963f(AddressOf OnLicenseActivated)
    ''' <summary>
    ''' Set to the old folder's full path just before its contents are copied or moved to a new data
    ''' folder.
    ''' </summary>
    Private appDataPath As String = String.Empty
    ''' <summary>
    ''' Filled once by InitializeApplicationInfo and read through the Application property, which
    ''' returns a copy; _globalDatabasePath and _errorLog are not filled in this module.
    ''' </summary>
    Public Structure ApplicationInfo
        Public _directory As String
        Public _errorLogDirectory As String
        Public _errorLogPath As String
        Public _globalDatabasePath As String
        Public _reportDatabasePath As String
        Public _errorLog As ErrorLog
    End Structure
    Public Structure ProductInfo
        Public _name As String
        Public _version As String
        Public _fullName As String
        Public _shortName As String
        Public _shortAppName As String
        Public _edition As String
        Public _copyRight As String
        Public _contact As String
        Public _evalMessage As String
        Public _evalType As EvalTypeEnum
        Public _licenseType As String
        Public _licenseDescription As String
        Public _licenseDisplayName As String
        Public _customerName As String
        Public _isEvaluationVersion As Boolean
        Public _evalExportRecordCount As Integer
        ''' <summary>
        ''' Joins _fullName and _version with no separator: "App" and "4.4" give "App4.4". With
        ''' String operands + concatenates like &amp;, and a Nothing operand counts as empty.
        ''' </summary>
        Public ReadOnly Property ApplicationName() As String
            Get
                Return _fullName + _version
            End Get
        End Property
        ''' <summary>
        ''' _nthDay and _totalDay are set by InitializeEvalCheck only for Eval and NFR licenses;
        ''' other license types keep whatever values these fields already held.
        ''' </summary>
        Public _nthDay As Integer
        Public _totalDay As Integer
        Public _isEvalPeriodExpired As Boolean
        Public IsWSS As Boolean

    End Structure
    ''' <summary>
    ''' populateWebUrlsInvoker points at CommonFunctions.PopulateWebUrlsIntoDatabase;
    ''' populateWebUrlsResult has the IAsyncResult type that a delegate's BeginInvoke returns.
    ''' </summary>
    Public Delegate Sub PopulateWebUrlsCallBack(ByVal webapp As SPWebApplication)
    Public populateWebUrlsInvoker As PopulateWebUrlsCallBack = AddressOf CommonFunctions.PopulateWebUrlsIntoDatabase
    Public populateWebUrlsResult As IAsyncResult
    Public IsCancelNeeded As Boolean = False


#Region "API Declarations"
    ''' <summary>
    ''' x64 (0) and x86 (1) are the values CreateApplicationFiles maps to edition text;
    ''' ProductVersionType starts at x64.
    ''' </summary>
    Public Enum SetupVersionType
        x64 = 0
        x86 = 1
        ' The editions that the uninstall wizard (UninstallWizard) compares on shutdown.
        Professional = 2
        Standard = 3
    End Enum

    ''' <summary>
    ''' ANSI account lookup. Under a Declare statement a ByVal String is marshalled so the function
    ''' can write into it and the text comes back, which is why ConvertSIDToAccountName passes
    ''' strings padded to 255 spaces, with their lengths as the buffer sizes.
    ''' </summary>
    Public Declare Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal systemName As String, ByVal psid() As Byte, ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean
    Private Declare Auto Function WNetAddConnection3 Lib "mpr.dll" (ByVal hWndOwner As IntPtr, <MarshalAs(UnmanagedType.Struct)> ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
    Private Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer
    ''' <summary>
    ''' Writes the folder path into pszPath; RetrieveDataFromConfiguration passes a StringBuilder
    ''' with room for 300 characters, more than the 260-character MAX_PATH.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFolderPath")> _
    Private Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal pszPath As System.Text.StringBuilder) As Integer
    End Function
    ''' <summary>
    ''' InitializeEvalCheck casts its license flag to this enum and keeps the number as text in
    ''' _licenseType, so Expired is "0" and Corporate is "4".
    ''' </summary>
    Public Enum EvalTypeEnum
        Expired = 0
        Eval = 1
        Full = 2
        NFR = 3
        Corporate = 4
    End Enum
    Enum VSSEvalType
        VSSEvalExpired = 0
        VSSEvalTypeEval = 1
        VSSEvalTypeFull = 2
        VSSEvalTypeFullFeature = 3
        VSSEvalTypeCorporate = 4
    End Enum
    ''' <summary>
    ''' SendEmailUsingMailer and PRSendEmailUsingMailer return these values as the Mailer gives
    ''' them. The numbers are explicit and don't follow declaration order: Failure is 1, Success 0
    ''' and None -1.
    ''' </summary>
    Public Enum EmailStatus
        Failure = 1
        Success = 0
        None = -1
        OK = 2
        Cancel = 3
        ' The further outcomes that the task runner (Display) and the main window (AboutDialogs) test for.
        NegativeRetryCount = 4
        MapiFailure = 5
        InvalidFileName = 6
        FileNotExists = 7
        AttachmentExist = 8
        ReportDuplicated = 9
        AttachmentSizeExceed = 10
        MaximumRecipientExceed = 11
    End Enum

    ' for adding network drive
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure NETRESOURCE
        Public dwScope As ResourceScope
        Public dwType As ResourceType
        Public dwDisplayType As ResourceDisplayType
        Public dwUsage As ResourceUsage
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpLocalName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpRemoteName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public lpComment As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Public pProvider As String
    End Structure
    ''' <summary>
    ''' Only the first member is numbered and the rest count up from it, so RESOURCE_GLOBALNET is 2
    ''' and RESOURCE_CONTEXT is 5.
    ''' </summary>
    Public Enum ResourceScope
        RESOURCE_CONNECTED = 1
        RESOURCE_GLOBALNET
        RESOURCE_REMEMBERED
        RESOURCE_RECENT
        RESOURCE_CONTEXT
    End Enum

    ''' <summary>
    ''' Unnumbered, so the members are 0 to 3 in declaration order: RESOURCETYPE_ANY is 0 and
    ''' RESOURCETYPE_DISK is 1.
    ''' </summary>
    Public Enum ResourceType
        RESOURCETYPE_ANY
        RESOURCETYPE_DISK
        RESOURCETYPE_PRINT
        RESOURCETYPE_RESERVED
    End Enum

    ''' <summary>
    ''' Numbered 0 to 11 in declaration order, from RESOURCEDISPLAYTYPE_GENERIC to
    ''' RESOURCEDISPLAYTYPE_NDSCONTAINER.
    ''' </summary>
    Public Enum ResourceDisplayType
        RESOURCEDISPLAYTYPE_GENERIC
        RESOURCEDISPLAYTYPE_DOMAIN
        RESOURCEDISPLAYTYPE_SERVER
        RESOURCEDISPLAYTYPE_SHARE
        RESOURCEDISPLAYTYPE_FILE
        RESOURCEDISPLAYTYPE_GROUP
        RESOURCEDISPLAYTYPE_NETWORK
        RESOURCEDISPLAYTYPE_ROOT
        RESOURCEDISPLAYTYPE_SHAREADMIN
        RESOURCEDISPLAYTYPE_DIRECTORY
        RESOURCEDISPLAYTYPE_TREE
        RESOURCEDISPLAYTYPE_NDSCONTAINER
    End Enum

    ''' <summary>
    ''' Bit flags; RESOURCEUSAGE_ALL is &amp;H1 Or &amp;H2 Or &amp;H10, which is &amp;H13 (19), and
    ''' leaves out NOLOCALDEVICE and SIBLING.
    ''' </summary>
    Public Enum ResourceUsage
        RESOURCEUSAGE_CONNECTABLE = &H1
        RESOURCEUSAGE_CONTAINER = &H2
        RESOURCEUSAGE_NOLOCALDEVICE = &H4
        RESOURCEUSAGE_SIBLING = &H8
        RESOURCEUSAGE_ATTACHED = &H10
        RESOURCEUSAGE_ALL = (RESOURCEUSAGE_CONNECTABLE Or RESOURCEUSAGE_CONTAINER Or RESOURCEUSAGE_ATTACHED)
    End Enum

#End Region

#Region "Properties"
    ''' <summary>
    ''' Cache for AppDatabaseName; an empty string means the name has not been looked up yet.
    ''' </summary>
    Private AppDatabaseNameStr As String = String.Empty
    ''' <summary>
    ''' Asks CommonFunctions.GetDatabaseName on first use and keeps the result; as long as that call
    ''' returns an empty string, each read asks again.
    ''' </summary>
    Public ReadOnly Property AppDatabaseName() As String
        Get
            If String.IsNullOrEmpty(AppDatabaseNameStr) Then
                AppDatabaseNameStr = CommonFunctions.GetDatabaseName()
            End If
            Return AppDatabaseNameStr
        End Get

    End Property

#End Region

#Region "Initialization"
    ' Application info is stored in global variable of Module and never modified after initialization.
    Private CommonAppInfo As ApplicationInfo

    ''' <summary>
    ''' Returns a copy of the ApplicationInfo structure, so changes made by a caller do not reach
    ''' CommonAppInfo.
    ''' </summary>
    Public ReadOnly Property Application() As ApplicationInfo
        Get
            Return CommonAppInfo
        End Get
    End Property

    Public ReadOnly Property Product() As ProductInfo
        Get
            Return gProduct
        End Get
    End Property

    ''' <summary>
    ''' Builds the application paths from the process's current directory at the moment of the call;
    ''' OnAppDataFolderChange later moves the current directory to the data folder, so the result
    ''' depends on when this runs. With "C:\App" the log directory is "C:\App\Log" and the log file
    ''' sits in it under a fixed name. Reading AppDatabaseName here makes the first database-name
    ''' lookup.
    ''' </summary>
    Public Sub InitializeApplicationInfo()
        ' Set application info values.
        CommonAppInfo._directory = Environment.CurrentDirectory
        CommonAppInfo._errorLogDirectory = CommonAppInfo._directory & "\Log"
        CommonAppInfo._errorLogPath = CommonAppInfo._errorLogDirectory & "\SharePointFarmReporterErrorLog.txt"
        CommonAppInfo._reportDatabasePath = AppDatabaseName
        ' Set product info values.
        Dim versionInfo As System.Diagnostics.FileVersionInfo = Nothing
        ' GetVersionInfo throws when the executable's file can't be read; the product info then
        ' falls back to the constants at the top of the module.
        Try
            versionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath)
        Catch ex As Exception
            versionInfo = Nothing
        End Try
        If versionInfo IsNot Nothing Then
            InitializeProductInfo(versionInfo)
        Else
            InitializeProductInfo()
        End If
    End Sub
    ''' <summary>
    ''' Creates the plain-text error log writer kept in m_ErrorLogWriter, adds a header with the
    ''' SharePoint version, and writes a first "App start" entry. The log folder is
    ''' CommonAppDataPath plus "\Log", so CommonAppDataPath should already be set. Returns True on
    ''' success; on any exception it returns False and the writer keeps whatever settings it had
    ''' received by then.
    ''' </summary>
    Public Function CreateApplicationFiles(ByVal splashScreen As Object) As Boolean
        Dim HeaderList As New ArrayList
        Try
            ' Error Log.
            m_ErrorLogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.PlainText)
            m_ErrorLogWriter.ProductName = "SharePointFarmReporter"
            m_ErrorLogWriter.ProductLongName = gProduct._fullName
            m_ErrorLogWriter.ProductVersion = gProduct._version
            m_ErrorLogWriter.GatewaySignalName = "SharePoint Farm Reporter Product Log Gateway"
            m_ErrorLogWriter.EnableSignaling = True

            CreateApplicationFiles = True
            ' GetSharePointVersion returns the exception message when the registry value can't be
            ' read, so this header may hold an error text instead of a version.
            HeaderList.Add(New LogHeader("Version of SharePoint service", GetSharePointVersion()))
            If ProductVersionType = Common.SetupVersionType.x64 Then
                gProduct._edition = "x64 edition"
            ElseIf ProductVersionType = Common.SetupVersionType.x86 Then
                gProduct._edition = "x86 edition"
            End If

            m_ErrorLogWriter.LogHeaders = HeaderList
            ' Set before the WriteToLog call below, so that first entry already goes to the Log
            ' folder under CommonAppDataPath.
            m_ErrorLogWriter.ErrorLogPath = CommonAppDataPath & "\Log"
            m_ErrorLogWriter.WriteToLog("App start", "", "")
            Return True
        Catch ex As Exception
            CreateApplicationFiles = False
            HeaderList = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Reads the license state from the evaluation component into gProduct. _isEvaluationVersion is
    ''' cleared first and set again only for an Eval license. register picks which component call
    ''' supplies the license flag; the flag then decides _licenseType, the day counters and the
    ''' evaluation message. On any exception it shows the message in a message box and returns
    ''' False; otherwise it returns True.
    ''' </summary>
    Public Function InitializeEvalCheck(Optional ByVal register As Boolean = False) As Boolean
        InitializeEvalCheck = True
        Dim Flag As Integer
        Try
            gProduct._isEvaluationVersion = False
            ' Version info.
            Dim lSDNETObject As New __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95
            If lSDNETObject Is Nothing = False Then
                lSDNETObject.__n0286482454c0813bfd5263ee("Admin Report Kit for SharePoint 2010")
                lSDNETObject.__nd14631f94615b613f290892d("PELMEDOR")
                lSDNETObject.mKNqpZ(gProduct._version)
                lSDNETObject.p9q9mZ(CommonApplicationPath)
                lSDNETObject.bfoznZ(gProduct._copyRight)
                lSDNETObject.GTOzg("Admin Report Kit for SharePoint 2010" & gProduct._version, False)
                If register Then
                    Flag = lSDNETObject.__n4fe53649a29863a462d8c79d
                Else
                    Flag = lSDNETObject.__nbb621e6121d9ca98affb6f48("PELMEDOR2010", Product._version, 1)
                End If

                gProduct._isEvalPeriodExpired = lSDNETObject.VNFoK()
                ' When registering yields 0, the type already kept in _licenseType is used
                ' instead: "2" converts to 2 and is mapped again below, while a Nothing string
                ' converts to 0.
                If register = True And Flag = 0 Then
                    Flag = Convert.ToUInt32(Product._licenseType)
                End If
                ' An expired evaluation sets the message here; the "0" it puts in _licenseType is
                ' replaced a few steps later, when _licenseType takes the flag's digits.
                If gProduct._isEvalPeriodExpired Then
                    gProduct._licenseType = "0"
                    gProduct._evalMessage = "This is a " & lSDNETObject.BkbC8Z() & "-day evaluation version of " & Product._fullName & "."
                End If
                gProduct._licenseDescription = lSDNETObject.__n60bd128676de680ef6b23239()

                gProduct._licenseDisplayName = lSDNETObject.__n6e6aca1edcbdccfba2467203()
                gProduct._customerName = lSDNETObject.__n6b33a9cdf27eec731fdabf51()

                ' Integer to String conversion: a flag of 2 becomes "2". The Select below writes
                ' the same digit for types 1 to 4, and any other flag, 0 included, keeps its own
                ' digits.
                gProduct._licenseType = Flag

                ' Eval marks the product as an evaluation and sets the day counters and the
                ' message; NFR sets the day counters only; Full and Corporate set only the type.
                Select Case CType(Flag, EvalTypeEnum)
                    Case EvalTypeEnum.Eval
                        gProduct._licenseType = "1"
                        gProduct._isEvaluationVersion = True
                        gProduct._nthDay = lSDNETObject.__nefea3e54b8515fe4cbbe4b68
                        gProduct._totalDay = lSDNETObject.BkbC8Z()
                        gProduct._evalMessage = "This is a " & lSDNETObject.BkbC8Z() & "-day evaluation version of " & Product._fullName & "."
                    Case EvalTypeEnum.Full
                        gProduct._licenseType = "2"
                    Case EvalTypeEnum.NFR
                        gProduct._licenseType = "3"
                        gProduct._nthDay = lSDNETObject.__nefea3e54b8515fe4cbbe4b68
                        gProduct._totalDay = lSDNETObject.BkbC8Z()

                    Case EvalTypeEnum.Corporate
                        gProduct._licenseType = "4"
                End Select
                ' Replaces the default of 100 that InitializeProductInfo stored.
                gProduct._evalExportRecordCount = Convert.ToInt32(lSDNETObject.__n7390a68492a000ed9d32d236())
                lSDNETObject = Nothing
                Return InitializeEvalCheck
            Else
                Return False
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, "SharePoint Farm Reporter Evaluation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try

    End Function

    Public Sub InitializeProductInfo(ByVal applicationVersion As System.Diagnostics.FileVersionInfo)
        Dim productVersion As String = ""
        gProduct._name = applicationVersion.ProductName
        If (applicationVersion.ProductMajorPart <> 0) Then
            productVersion = CStr(applicationVersion.ProductMajorPart)
        End If
        productVersion = productVersion & "." & CStr(applicationVersion.ProductMinorPart)
        If (applicationVersion.ProductBuildPart <> 0) Then
            productVersion = productVersion & "." & CStr(applicationVersion.ProductBuildPart)
        End If

        If (applicationVersion.ProductPrivatePart <> 0) Then
            productVersion = productVersion & "." & CStr(applicationVersion.ProductPrivatePart)
        End If
        gProduct._version = productVersion
        gProduct._shortName = applicationVersion.ProductName
        gProduct._fullName = PRODUCTLONGNAME
        gProduct._shortAppName = PRODUCTSHORTAPPNAME
        gProduct._copyRight = applicationVersion.LegalCopyright
        ' Contact text comes from the application settings on this path and from the CONTACT
        ' constant on the fallback path.
        gProduct._contact = My.Settings.Contact
        ' Export record limit until InitializeEvalCheck replaces it with the component's value.
        gProduct._evalExportRecordCount = 100
    End Sub

    ''' <summary>
    ''' Fallback used when the executable's version info can't be read: every field set here comes
    ''' from the module's constants.
    ''' </summary>
    Public Sub InitializeProductInfo()

        gProduct._name = PRODUCTLONGSHORTNAME
        gProduct._version = PRODUCTVERSIONNO
        gProduct._shortName = PRODUCTLONGSHORTNAME
        gProduct._fullName = PRODUCTLONGNAME
        gProduct._shortAppName = PRODUCTSHORTAPPNAME
        gProduct._copyRight = COPYRIGHT
        gProduct._contact = CONTACT
        gProduct._evalExportRecordCount = 100
    End Sub

#End Region

#Region "Check User Permission"
    ''' <summary>
    ''' Returns an empty string when the current account can reach the SharePoint content service,
    ''' count its web applications and open the central administration site at its default-zone URL;
    ''' otherwise it returns the explanatory message set first, after logging the step that failed.
    ''' The web and site it opens are closed and disposed before returning.
    ''' </summary>
    Public Function CheckUserPermissionInSharePoint() As String
        ' With On Error Resume Next a failing statement does not stop the function; execution goes
        ' on with the next line, so the Err.Number tests after each step are how failures are
        ' noticed. Each Err.Clear makes the next test see only the step that follows it.
        On Error Resume Next
        Dim objWebs As SPWebService
        Dim webAppCount As Integer
        Dim oWeb As Microsoft.SharePoint.SPWeb = Nothing
        Dim oSite As Microsoft.SharePoint.SPSite = Nothing
        CheckUserPermissionInSharePoint = "Unable to load web applications in the server." & vbCrLf & vbCrLf & "Ensure currently logged on user account is an Application Pool user account" & vbCrLf & "or a member of Administrators group in SharePoint Server and Database Server."
        Err.Clear()
        objWebs = SPWebService.ContentService
        If Err.Number <> 0 Then
            m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckUserPermissionInSharePoint()-Get Content Service from Web Service", Err.Description)
        Else
            If Not objWebs Is Nothing Then
                Err.Clear()
                If Not objWebs.WebApplications Is Nothing Then
                    webAppCount = objWebs.WebApplications.Count
                    If Err.Number <> 0 Then
                        m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckUserPermissionInSharePoint()-Get Web Application Count", Err.Description)
                    Else
                        Err.Clear()
                        ' Opens the central administration site through the local
                        ' SPAdministrationWebApplication's default-zone response URI; OpenWeb runs
                        ' only when that constructor raised no error, and a failure of either
                        ' leads to the same log entry.
                        oSite = New Microsoft.SharePoint.SPSite(Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local.GetResponseUri(Microsoft.SharePoint.Administration.SPUrlZone.Default).ToString)
                        If Err.Number = 0 Then oWeb = oSite.OpenWeb
                        If Err.Number <> 0 Then
                            m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckUserPermissionInSharePoint()-Open Web", Err.Description)
                        Else
                            ' Clearing the return value is the only success signal; every other
                            ' path keeps the message set at the start.
                            CheckUserPermissionInSharePoint = ""
                        End If
                    End If
                Else
                    m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckUserPermissionInSharePoint()-Web applicalication collection is nothing", Err.Description)
                End If
            Else
                m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckUserPermissionInSharePoint()-Content Service is nothing", Err.Description)
            End If
        End If
        ' The web is closed and disposed before the site it was opened from; objWebs is only
        ' released.
        If Not oWeb Is Nothing Then
            oWeb.Close()
            oWeb.Dispose()
            oWeb = Nothing
        End If
        If Not oSite Is Nothing Then
            oSite.Dispose()
            oSite = Nothing
        End If
        If Not objWebs Is Nothing Then
            objWebs = Nothing
        End If

        ' A second, generic log line is written for any failure, after the step-specific one.
        If CheckUserPermissionInSharePoint <> "" Then
            m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckUserPermissionInSharePoint()", "Currently logged on user does not have the permission to access the Content Service.")
        End If

    End Function

    ''' <summary>
    ''' Reads the Version value under the SharePoint Web Server Extensions key in HKLM. When the key
    ''' is missing, OpenSubKey returns Nothing and the GetValue call throws, so the exception
    ''' message becomes the result: callers get either a version string or an error text. The key is
    ''' closed in Finally.
    ''' </summary>
    Public Function GetSharePointVersion() As String
        Dim objKey As Microsoft.Win32.RegistryKey = Nothing
        GetSharePointVersion = ""
        Try
            objKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\15.0")
            GetSharePointVersion = CStr(objKey.GetValue("Version"))
        Catch ex As Exception
            GetSharePointVersion = ex.Message
        Finally
            If Not objKey Is Nothing Then
                objKey.Close()
                objKey = Nothing
            End If
        End Try
    End Function

    Public Function CheckUserProfile() As Boolean
        CheckUserProfile = True
        Try
        Catch ex As Exception
            CheckUserProfile = False
        End Try

    End Function

    ''' <summary>
    ''' Starts the profile manager program from the application folder under the given domain
    ''' account, passing the SQL user name and password as its arguments, and waits until it exits.
    ''' Returns True when the exit code is non-zero, since an Integer condition is True for any
    ''' value but 0: exit code 1 gives True, 0 gives False. Any exception is logged with the account
    ''' names and gives False.
    ''' </summary>
    Public Function LaunchNewProcess(ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strSQLUserName As String, ByVal strSQLUserPassword As String) As Boolean
        LaunchNewProcess = False
        Dim proc As Object
        Dim procInfo As Object
        Try
            ' ProcessStartInfo.Password needs a SecureString, built here character by character; a
            ' Nothing password leaves it empty. It is disposed right after Start, once the process
            ' exists.
            Dim securePassword As New System.Security.SecureString
            If (Not (strPassword Is Nothing)) Then
                For Each c As Char In strPassword
                    securePassword.AppendChar(c)
                Next
            End If
            Dim cmdString As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "SharePointFarmReporterProfileManager.exe")
            ' The two values are joined with one space and not quoted, so a user name or password
            ' that contains a space reaches the program as more than two arguments.
            Dim args As String = strSQLUserName & " " & strSQLUserPassword
            procInfo = New ProcessStartInfo

            procInfo.FileName = cmdString
            procInfo.Arguments = args
            procInfo.Domain = strDomainName
            procInfo.UserName = strUserName
            procInfo.Password = securePassword
            ' Starting a process under other credentials needs UseShellExecute False;
            ' LoadUserProfile loads that account's profile before the program runs.
            procInfo.LoadUserProfile = True
            procInfo.UseShellExecute = False

            proc = New Process
            proc.StartInfo = procInfo
            proc.EnableRaisingEvents = True
            proc.Start()
            securePassword.Dispose()
            ' Polls every 10 ms until the process has exited, blocking the calling thread for the
            ' whole run.
            Do
                proc.WaitForExit(10)
            Loop While proc.HasExited = False
            If proc.ExitCode Then
                LaunchNewProcess = True
            End If
            procInfo = Nothing
            proc = Nothing

        Catch ex As Exception
            m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "LaunchNewProcess()", ex.Message, strUserName, strSQLUserName, strDomainName)
        End Try
    End Function


#End Region

#Region "Email Methods"

    ''' <summary>
    ''' Reads the SMTP server and sender address from the first ServerParameters row of
    ''' ServerSettings.xml in the data folder's settings directory. The ByRef values stay as passed
    ''' when the file or row is missing, and errors are logged. It returns True whether or not
    ''' anything was read.
    ''' </summary>
    Public Function GetEmailSettings(ByRef smtpServerName As String, ByRef emailSenderAddress As String) As Boolean
        Dim mailDS As New DataSet
        ' The table is declared with its columns before ReadXml, so the read fills this schema;
        ' the column names must match those WriteServerSettingsintoXML writes.
        Dim mailDT As New DataTable("ServerParameters")
        Dim mailDataRow As DataRow
        Try
            mailDT.Columns.Add("Server Name")
            mailDT.Columns.Add("Authentication Mode")
            mailDT.Columns.Add("Username")
            mailDT.Columns.Add("SMTP Server Name")
            mailDT.Columns.Add("Email Sender Address")
            mailDT.Columns.Add("Export Path")
            mailDT.Columns.Add("Export Format")
            mailDS.Tables.Add(mailDT)
            mailDataRow = Nothing
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml") Then
                mailDS.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml")
                mailDT = mailDS.Tables("ServerParameters")
                If Not mailDT Is Nothing And mailDT.Rows.Count > 0 Then
                    mailDataRow = mailDT.Rows(0)
                    smtpServerName = mailDataRow("SMTP Server Name").ToString
                    emailSenderAddress = mailDataRow("Email Sender Address").ToString
                End If

            End If
        Catch ex As Exception
            m_ErrorLogWriter.WriteToLog("EmailServerSettings", "GetEmailSettings()", ex.Message)
        Finally
            mailDT = Nothing
            mailDS = Nothing

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns True when inputValue contains any of / \ : * ? " , &gt; |, and when replace is True
    ''' also rewrites each such character to "_" through the ByRef argument. "a/b:c" returns True
    ''' and, with replace, becomes "a_b_c". The result describes the text before replacement. A
    ''' Nothing input throws inside the Try, is logged, and gives False.
    ''' </summary>
    Public Function CheckOrReplaceSpecialCharacters(ByRef inputValue As String, ByVal replace As Boolean) As Boolean
        'Check and Replace for Directory Name
        Dim specialCharacterArray As String() = {"/", "\", ":", "*", "?", """", ",", ">", "|"}
        Dim index As Integer = 0
        Dim containsCharacterOnlySpecialCharacters As Boolean
        Try

            ' Stops at the first character found; the Else only keeps the flag False while nothing
            ' has matched yet.
            For index = 0 To UBound(specialCharacterArray)
                If inputValue.Contains(specialCharacterArray(index)) Then
                    containsCharacterOnlySpecialCharacters = True
                    Exit For
                Else
                    containsCharacterOnlySpecialCharacters = False
                End If
            Next

            If replace = True Then
                For index = 0 To UBound(specialCharacterArray)
                    If inputValue.Contains(specialCharacterArray(index)) Then
                        inputValue = inputValue.Replace(specialCharacterArray(index), "_")
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckOrReplaceSpecialCharacters()", ex.Message)
        End Try
        Return containsCharacterOnlySpecialCharacters

    End Function
    ''' <summary>
    ''' Rewrites the single ServerParameters row of the settings file. updateMode picks the one
    ''' group that comes from the arguments; every other group is reloaded from the stored file, so
    ''' saving one group leaves the others as they were. The groups are 1 SQL server, 2 SMTP, 3
    ''' directory server, 4 truncation days and flag, 5 export, and 6 publish. Any other mode, such
    ''' as 0, writes back every group as stored. Passwords never go into the XML. Any exception, or a
    ''' failed update of an existing profile, returns False.
    ''' </summary>
    Public Function WriteServerSettingsintoXML(ByVal xmlFilePath As String, ByVal processStatusUpdater As Pelvera.Office.Application.UI.ProcessStatusUpdater, ByVal updateMode As Integer, ByVal sqlServerName As String, ByVal sqlAuthenticationMode As String, ByVal sqlUserName As String, ByVal sqlpassword As String, Optional ByVal exportPath As String = "", Optional ByVal exportFormat As String = "", Optional ByVal directoryServerName As String = "", Optional ByVal directoryServerConnectOption As String = "", Optional ByVal directoryServerUserName As String = "", Optional ByVal directoryServerPassword As String = "", Optional ByVal daysSinceDatabaseLastTruncation As Integer = 2, Optional ByVal LastTruncationDate As Date = Nothing, Optional ByVal isTruncationDisabled As Boolean = False, Optional ByVal smtpServerName As String = "", Optional ByVal emailSenderAddress As String = "", Optional ByRef publishPath As String = "", Optional ByRef publishFormat As String = "", Optional ByRef publishOption As String = "") As Boolean
        ' #1/1/1111# is a "not known" sentinel, taken when the caller gives no date. The stored
        ' Last Truncation Date replaces it when present, and the column is written only when it is
        ' no longer the sentinel. A date the caller gives is written; otherwise the stored date
        ' round-trips, and a file without it stays without it.
        If LastTruncationDate = Nothing Then
            LastTruncationDate = #1/1/1111#
        End If
        WriteServerSettingsintoXML = False
        Dim xmlDataSet As New DataSet
        Dim xmlDS As New DataTable("ServerParameters")
        Dim xmlDataRow As DataRow
        Dim errorMessage As String
        ' An empty path means the default ServerSettings.xml under CommonAppDataPath, the same
        ' default GetServerSettingsfromXML uses.
        If xmlFilePath = "" Then
            xmlFilePath = CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"
        End If
        Try
            xmlDataRow = Nothing

            ' All sixteen columns are declared before ReadXml, so every lookup below finds its
            ' column even when the stored file lacks that element; a missing value reads as
            ' DBNull, and ToString turns that into an empty string.
            xmlDS.Columns.Add("Server Name")
            xmlDS.Columns.Add("Authentication Mode")
            xmlDS.Columns.Add("Username")
            xmlDS.Columns.Add("SMTP Server Name")
            xmlDS.Columns.Add("Email Sender Address")
            xmlDS.Columns.Add("Directory Server Name")
            xmlDS.Columns.Add("Directory Server Connect option")
            xmlDS.Columns.Add("Directory Server User Name")
            xmlDS.Columns.Add("Database Truncation Days")
            xmlDS.Columns.Add("Last Truncation Date")
            xmlDS.Columns.Add("Truncation Disabled")
            xmlDS.Columns.Add("Export Path")
            xmlDS.Columns.Add("Export Format")

            xmlDS.Columns.Add("Publish Path")
            xmlDS.Columns.Add("Publish Format")
            xmlDS.Columns.Add("Publish Option")

            xmlDataSet.Tables.Add(xmlDS)

            If File.Exists(xmlFilePath) Then
                xmlDataSet.ReadXml(xmlFilePath)
                xmlDS = xmlDataSet.Tables("ServerParameters")
                If Not xmlDS Is Nothing And xmlDS.Rows.Count > 0 Then
                    xmlDataRow = xmlDS.Rows(0)
                    ' When a stored row exists, the arguments of every group except the updated
                    ' one are replaced by stored values: with updateMode 2 the SMTP arguments are
                    ' written, while the SQL, directory, truncation, export and publish arguments
                    ' give way to the file. Without a stored row every argument is written as
                    ' given.
                    If updateMode <> 1 Then
                        sqlServerName = xmlDataRow("Server Name").ToString
                        sqlAuthenticationMode = xmlDataRow("Authentication Mode").ToString
                        sqlUserName = xmlDataRow("Username").ToString
                    End If

                    If updateMode <> 2 Then
                        smtpServerName = xmlDataRow("SMTP Server Name").ToString
                        emailSenderAddress = xmlDataRow("Email Sender Address").ToString
                    End If

                    If updateMode <> 3 Then
                        directoryServerName = xmlDataRow("Directory Server Name").ToString
                        directoryServerConnectOption = xmlDataRow("Directory Server Connect option").ToString
                        directoryServerUserName = xmlDataRow("Directory Server User Name").ToString

                    End If

                    If updateMode <> 4 Then
                        ' CInt of the stored text; text that is not a number throws, and the Catch
                        ' makes the method return False without writing the file.
                        If Not IsDBNull(xmlDataRow("Database Truncation Days")) Then
                            daysSinceDatabaseLastTruncation = CInt(xmlDataRow("Database Truncation Days").ToString)
                        End If

                        If Not IsDBNull(xmlDataRow("Truncation Disabled")) Then
                            ' The flag is stored as 1 or 0 below; CBool reads "1" as True and "0"
                            ' as False, and also accepts "True" and "False".
                            isTruncationDisabled = IIf(CBool(xmlDataRow("Truncation Disabled").ToString), True, False)
                        End If
                    End If

                    If LastTruncationDate = #1/1/1111# Then
                        If Not IsDBNull(xmlDataRow("Last Truncation Date")) Then
                            LastTruncationDate = FormatDateTime(CStr(xmlDataRow("Last Truncation Date")))
                        End If
                    End If
                    If updateMode <> 5 Then
                        exportPath = xmlDataRow("Export Path").ToString
                        exportFormat = xmlDataRow("Export Format").ToString

                    End If
                    ' The publish values are ByRef, so the stored values read here also reach the
                    ' caller's variables.
                    If updateMode <> 6 Then

                        publishPath = xmlDataRow("Publish Path").ToString
                        publishFormat = xmlDataRow("Publish Format").ToString
                        publishOption = xmlDataRow("Publish Option").ToString
                    End If
                    ' The stored row is removed so that the row built below takes its place.
                    xmlDS.Rows.Remove(xmlDataRow)
                    xmlDataRow = Nothing
                End If
            End If

            ' After a read, xmlDS is the table that xmlDataSet.Tables returned, so the new row
            ' belongs to the same DataSet that is written out.
            xmlDataRow = xmlDS.NewRow()
            xmlDataRow("Server Name") = sqlServerName
            xmlDataRow("Authentication Mode") = sqlAuthenticationMode
            xmlDataRow("Username") = sqlUserName
            xmlDataRow("SMTP Server Name") = smtpServerName
            xmlDataRow("Email Sender Address") = emailSenderAddress

            xmlDataRow("Directory Server Name") = directoryServerName
            xmlDataRow("Directory Server Connect option") = directoryServerConnectOption
            xmlDataRow("Directory Server User Name") = directoryServerUserName

            ' The Integer goes into an untyped String column as its text, which the CInt above
            ' reads back on the next save.
            xmlDataRow("Database Truncation Days") = daysSinceDatabaseLastTruncation

            ' Stored as 1 or 0; both readers turn it back into a Boolean with CBool.
            xmlDataRow("Truncation Disabled") = IIf(isTruncationDisabled, 1, 0)
            If LastTruncationDate <> #1/1/1111# Then
                xmlDataRow("Last Truncation Date") = LastTruncationDate
            End If


            errorMessage = ""
            xmlDataRow("Export Path") = exportPath
            xmlDataRow("Export Format") = exportFormat
            xmlDataRow("Publish Path") = publishPath
            xmlDataRow("Publish Format") = publishFormat
            xmlDataRow("Publish Option") = publishOption
            xmlDS.Rows.Add(xmlDataRow)
            ' AcceptChanges commits the removal and the addition; WriteXml with a file path writes
            ' the data without a schema and replaces the file.
            xmlDataSet.AcceptChanges()
            ' The XML is written before the password store is touched. If the profile update
            ' fails or throws, the new settings are already on disk, yet the method returns False.
            xmlDataSet.WriteXml(xmlFilePath)
            xmlDataRow = Nothing
            ' Only the updated group touches the password store: mode 1 with SQL Authentication
            ' keeps the SQL password, mode 3 with a specific user account keeps the directory
            ' password. An existing profile is updated, and a failed update returns False; a new
            ' profile is added without checking the result.
            If updateMode = 1 Then
                If sqlAuthenticationMode = "SQL Authentication" Then
                    If ProfileManagerClass.IsProfileExists(sqlUserName) = True Then
                        If Not ProfileManagerClass.UpdateProfile(sqlUserName, sqlpassword) Then Exit Function
                    Else
                        ProfileManagerClass.AddProfile(sqlUserName, sqlpassword)
                    End If

                End If
            ElseIf updateMode = 3 Then
                If directoryServerConnectOption = "Specific user account" Then
                    If ProfileManagerClass.IsProfileExists(directoryServerUserName) = True Then
                        If Not ProfileManagerClass.UpdateProfile(directoryServerUserName, directoryServerPassword) Then Exit Function
                    Else
                        ProfileManagerClass.AddProfile(directoryServerUserName, directoryServerPassword)
                    End If
                End If

            End If
            WriteServerSettingsintoXML = True
        Catch ex As Exception
            m_ErrorLogWriter.WriteToLog(s_SOURCENAME, "WriteServerSettingsintoXML()", ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Reads the single ServerParameters row that WriteServerSettingsintoXML writes, into the same
    ''' values in the same order. An empty xmlFilePath means the default ServerSettings.xml. The
    ''' passwords are not in the file: they come from the stored profiles of the SQL user (with
    ''' "SQL Authentication") and of the directory user (with "Specific user account"). A value
    ''' missing from the file keeps what the caller passed, except the Last Truncation Date, which
    ''' reads as #1/1/1111# when none is stored. Returns False when the file is missing or can't be
    ''' read.
    ''' </summary>
    Public Function GetServerSettingsfromXML(ByVal xmlFilePath As String, ByRef sqlServerName As String, ByRef sqlAuthenticationMode As String, ByRef sqlUserName As String, ByRef sqlpassword As String, ByRef exportPath As String, ByRef exportFormat As String, ByRef directoryServerName As String, ByRef directoryServerConnectOption As String, ByRef directoryServerUserName As String, ByRef directoryServerPassword As String, ByRef daysSinceDatabaseLastTruncation As Integer, ByRef LastTruncationDate As Date, ByRef isTruncationDisabled As Boolean, ByRef smtpServerName As String, ByRef emailSenderAddress As String, ByRef publishPath As String, ByRef publishFormat As String, ByRef publishOption As String) As Boolean
        GetServerSettingsfromXML = False
        Dim xmlDataSet As New DataSet
        Dim xmlDS As New DataTable("ServerParameters")
        Dim xmlDataRow As DataRow
        If xmlFilePath = "" Then
            xmlFilePath = CommonAppDataPath & "\SharePoint Farm Reporter Settings\ServerSettings.xml"
        End If
        Try
            ' Same sixteen columns as WriteServerSettingsintoXML, declared before ReadXml. A
            ' string value missing from the file comes back as an empty string, while the
            ' truncation days and flag change only when the file holds them.
            For Each columnName As String In New String() {"Server Name", "Authentication Mode", "Username", "SMTP Server Name", "Email Sender Address", "Directory Server Name", "Directory Server Connect option", "Directory Server User Name", "Database Truncation Days", "Last Truncation Date", "Truncation Disabled", "Export Path", "Export Format", "Publish Path", "Publish Format", "Publish Option"}
                xmlDS.Columns.Add(columnName)
            Next
            xmlDataSet.Tables.Add(xmlDS)
            If File.Exists(xmlFilePath) Then
                xmlDataSet.ReadXml(xmlFilePath)
                xmlDS = xmlDataSet.Tables("ServerParameters")
                If Not xmlDS Is Nothing AndAlso xmlDS.Rows.Count > 0 Then
                    xmlDataRow = xmlDS.Rows(0)
                    sqlServerName = xmlDataRow("Server Name").ToString
                    sqlAuthenticationMode = xmlDataRow("Authentication Mode").ToString
                    sqlUserName = xmlDataRow("Username").ToString
                    smtpServerName = xmlDataRow("SMTP Server Name").ToString
                    emailSenderAddress = xmlDataRow("Email Sender Address").ToString
                    directoryServerName = xmlDataRow("Directory Server Name").ToString
                    directoryServerConnectOption = xmlDataRow("Directory Server Connect option").ToString
                    directoryServerUserName = xmlDataRow("Directory Server User Name").ToString
                    If Not IsDBNull(xmlDataRow("Database Truncation Days")) Then
                        daysSinceDatabaseLastTruncation = CInt(xmlDataRow("Database Truncation Days").ToString)
                    End If
                    If Not IsDBNull(xmlDataRow("Truncation Disabled")) Then
                        isTruncationDisabled = CBool(xmlDataRow("Truncation Disabled").ToString)
                    End If
                    LastTruncationDate = #1/1/1111#
                    If Not IsDBNull(xmlDataRow("Last Truncation Date")) Then
                        LastTruncationDate = FormatDateTime(CStr(xmlDataRow("Last Truncation Date")))
                    End If
                    exportPath = xmlDataRow("Export Path").ToString
                    exportFormat = xmlDataRow("Export Format").ToString
                    publishPath = xmlDataRow("Publish Path").ToString
                    publishFormat = xmlDataRow("Publish Format").ToString
                    publishOption = xmlDataRow("Publish Option").ToString
                    ' The passwords are looked up from the stored profiles by the user names just
                    ' read from the file; the credential is cast to NetworkCredential to reach its
                    ' Password.
                    If sqlAuthenticationMode = "SQL Authentication" AndAlso ProfileManagerClass.IsProfileExists(sqlUserName) Then
                        sqlpassword = CType(ProfileManagerClass.GetNetworkCredential(sqlUserName), System.Net.NetworkCredential).Password
                    End If
                    If directoryServerConnectOption = "Specific user account" AndAlso ProfileManagerClass.IsProfileExists(directoryServerUserName) Then
                        directoryServerPassword = CType(ProfileManagerClass.GetNetworkCredential(directoryServerUserName), System.Net.NetworkCredential).Password
                    End If
                    GetServerSettingsfromXML = True
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetServerSettingsfromXML()", ex.Message, xmlFilePath)
        End Try
    End Function

    ''' <summary>
    ''' Parses date-time text that may be in another regional format. It tries a normal parse in the
    ''' current culture, then an exact parse with the culture's "G", "g", "f" and "F" patterns
    ''' adjusted to UTC, and, if both fail, rewrites the separators and tries the same two parses
    ''' again. When all fail it logs and returns DateTime.MinValue, the value TryParse leaves on
    ''' failure. Exceptions are logged and rethrown as a new Exception carrying only the message.
    ''' </summary>
    Public Function FormatDateTime(ByVal dateTimeStr As String) As DateTime
        Dim parsedDateTime As Date
        Dim seperator As Char
        Dim dtime As String()
        Try
            If Not DateTime.TryParse(dateTimeStr, parsedDateTime) Then
                If Not DateTime.TryParseExact(dateTimeStr, New String() {"G", "g", "f", "F"}, System.Globalization.DateTimeFormatInfo.CurrentInfo, System.Globalization.DateTimeStyles.AdjustToUniversal, parsedDateTime) Then
                    dtime = dateTimeStr.Split(" "c)
                    If dtime.Length >= 1 Then
                        ' The date part's first non-digit character is replaced everywhere in that
                        ' part by "/" (or by "." when the culture's time separator is "/"), and
                        ' the time part's first non-digit by ":". Text shaped dd-MM-yyyy HH.mm
                        ' becomes dd/MM/yyyy HH:mm.
                        If System.Globalization.DateTimeFormatInfo.CurrentInfo.TimeSeparator = "/" Then
                            ' A part with no non-digit character finds no separator to replace and
                            ' is left as it is.
                            For index As Integer = 0 To dtime(0).Length - 1
                                If Not Char.IsNumber(dtime(0)(index)) Then
                                    seperator = dtime(0)(index)
                                    Exit For
                                End If
                            Next
                            dtime(0) = dtime(0).Replace(seperator, ".")
                            If dtime.Length >= 2 Then
                                For index As Integer = 0 To dtime(1).Length - 1
                                    If Not Char.IsNumber(dtime(1)(index)) Then
                                        seperator = dtime(1)(index)
                                        Exit For
                                    End If
                                Next
                                dtime(1) = dtime(1).Replace(seperator, ":")
                            End If
                        Else
                            For index As Integer = 0 To dtime(0).Length - 1
                                If Not Char.IsNumber(dtime(0)(index)) Then
                                    seperator = dtime(0)(index)
                                    Exit For
                                End If
                            Next
                            dtime(0) = dtime(0).Replace(seperator, "/")
                            If dtime.Length >= 2 Then
                                For index As Integer = 0 To dtime(1).Length - 1
                                    If Not Char.IsNumber(dtime(1)(index)) Then
                                        seperator = dtime(1)(index)
                                        Exit For
                                    End If
                                Next
                                dtime(1) = dtime(1).Replace(seperator, ":")
                            End If
                        End If
                    End If
                    ' The parts are joined again with a space after each, so the rebuilt text ends
                    ' with a space.
                    dateTimeStr = String.Empty
                    For Each part As String In dtime
                        dateTimeStr = dateTimeStr & part & " "
                    Next
                    If Not DateTime.TryParse(dateTimeStr, parsedDateTime) Then
                        If Not DateTime.TryParseExact(dateTimeStr, New String() {"G", "g", "f", "F"}, System.Globalization.DateTimeFormatInfo.CurrentInfo, System.Globalization.DateTimeStyles.AdjustToUniversal, parsedDateTime) Then

                            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "FormatDateTime", "Unable to convert string parameter containing DateTime value to current System Regional or Culture Specific")
                        End If
                    End If


                End If
            End If
            Return parsedDateTime
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "FormatDateTime", ex.Message)
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the separators of date-time text the way FormatDateTime does when its first parses
    ''' fail, without parsing: "dd.MM.yyyy HH-mm" becomes "dd/MM/yyyy HH:mm " with a trailing space,
    ''' or the date separator becomes "." when the culture's time separator is "/". The Split runs
    ''' before the Try, so a Nothing argument throws without being logged.
    ''' </summary>
    Public Function FormatDateTimeForQuery(ByVal dateTime As String) As String
        Dim dtime As String() = dateTime.Split(" "c)
        Dim seperator As Char
        Try
            If dtime.Length >= 1 Then
                If System.Globalization.DateTimeFormatInfo.CurrentInfo.TimeSeparator = "/" Then
                    For index As Integer = 0 To dtime(0).Length - 1
                        If Not Char.IsNumber(dtime(0)(index)) Then
                            seperator = dtime(0)(index)
                            Exit For
                        End If
                    Next
                    dtime(0) = dtime(0).Replace(seperator, ".")
                    If dtime.Length >= 2 Then
                        For index As Integer = 0 To dtime(1).Length - 1
                            If Not Char.IsNumber(dtime(1)(index)) Then
                                seperator = dtime(1)(index)
                                Exit For
                            End If
                        Next
                        dtime(1) = dtime(1).Replace(seperator, ":")
                    End If
                Else
                    For index As Integer = 0 To dtime(0).Length - 1
                        If Not Char.IsNumber(dtime(0)(index)) Then
                            seperator = dtime(0)(index)
                            Exit For
                        End If
                    Next
                    dtime(0) = dtime(0).Replace(seperator, "/")
                    If dtime.Length >= 2 Then
                        For index As Integer = 0 To dtime(1).Length - 1
                            If Not Char.IsNumber(dtime(1)(index)) Then
                                seperator = dtime(1)(index)
                                Exit For
                            End If
                        Next
                        dtime(1) = dtime(1).Replace(seperator, ":")
                    End If
                End If
            End If
            dateTime = String.Empty
            For Each part As String In dtime
                dateTime = dateTime & part & " "
            Next
            Return dateTime
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "FormatDateTimeForQuery", ex.Message)
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Sub GetADGroupMembers(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal groupName As String, ByVal sidValue As String, ByRef memberCollection As List(Of String))
        Dim dirEnt As System.DirectoryServices.DirectoryEntry = Nothing
        Dim dirSearcher As System.DirectoryServices.DirectorySearcher = Nothing
        Dim adsPath As String = ""
        Dim namingContext As String = ""
        Dim findPropertiesFilter As String = ""
        Dim propertiesToLoad As String()
        Try
            propertiesToLoad = New String() {"name", "objectsid", "member"}
            findPropertiesFilter = "(&(ObjectClass=group)(objectSid=" & sidValue & "))"

            Dim memberName As String = ""

            'GC# retrieve DefaultNamingContext
            adsPath = "GC://" & GCName
            If GCName <> "" Then
                adsPath = adsPath & "/"
            End If
            adsPath = adsPath & "RootDSE"
            dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)

            ' Credentials are set only for a non-empty user name, in the directory form from
            ' GetUserNameinADORNTFormat; otherwise the entry binds with the process's own
            ' credentials.
            If userName <> "" Then
                dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                dirEnt.Password = password
                dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
            End If
            'Naming context
            Try
                namingContext = dirEnt.Properties("DefaultNamingContext").Value.ToString
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in retrieving naming context", ex.Message, adsPath)
            End Try

            adsPath = "GC://" & GCName
            If namingContext <> "" Then
                If GCName <> "" Then
                    adsPath = adsPath & "/"
                End If
                adsPath = adsPath & namingContext
            End If
            dirEnt = Nothing
            Try
                dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)
                If userName <> "" Then
                    dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                    dirEnt.Password = password
                    dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
                End If
                Try
                    'find properties
                    dirSearcher = New System.DirectoryServices.DirectorySearcher(dirEnt, findPropertiesFilter, propertiesToLoad, System.DirectoryServices.SearchScope.Subtree)
                    Try
                        Dim objSearchResult As System.DirectoryServices.SearchResultCollection = dirSearcher.FindAll()
                        If objSearchResult.Count >= 1 Then
                            For Each searchres As System.DirectoryServices.SearchResult In objSearchResult
                                If searchres.Properties("member").Count >= 1 Then
                                    Dim memberValue As Object
                                    ' Each value is a member's distinguished name, which is bound
                                    ' over LDAP here rather than through the global catalog.
                                    For Each memberValue In searchres.Properties("member")
                                        memberName = memberValue.ToString()
                                        Try
                                            dirEnt = Nothing
                                            adsPath = "LDAP://" & GCName
                                            If GCName <> "" Then
                                                adsPath = adsPath & "/"
                                            End If

                                            adsPath = adsPath & memberName
                                            dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)

                                            If userName <> "" Then
                                                dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                                                dirEnt.Password = password
                                                dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
                                            End If
                                            Try
                                                memberName = dirEnt.Name
                                                ' dirEnt.Name is the relative name, such as
                                                ' "CN=xyz"; the Substring keeps the text after the
                                                ' "CN=" that starts it, so "CN=xyz" gives "xyz".
                                                memberName = memberName.Substring(memberName.IndexOf("CN=") + 3, memberName.Length - 3)
                                                Dim ntAccountType As Type = GetType(System.Security.Principal.NTAccount)
                                                Dim ntAccount As System.Security.Principal.IdentityReference = Nothing
                                                Dim sidObject As System.Security.Principal.SecurityIdentifier = Nothing
                                                Try
                                                    sidObject = New System.Security.Principal.SecurityIdentifier(memberName)
                                                    If sidObject.IsAccountSid() Then
                                                        ntAccount = sidObject.Translate(ntAccountType)
                                                        memberName = ntAccount.ToString()
                                                    End If
                                                Catch ex As Exception
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in finding name of SID", ex.Message, memberName)
                                                End Try
                                                ntAccountType = Nothing
                                                ntAccount = Nothing
                                                sidObject = Nothing
                                                dirEnt = Nothing
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in find of Native Path  to retrieve member properties", ex.Message, adsPath)

                                            End Try
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in find of ads path to retrieve member properties", ex.Message, adsPath)

                                        End Try
                                        ' Added even after a failed lookup, with whatever
                                        ' memberName held at that point, such as the distinguished
                                        ' name when the bind failed.
                                        memberCollection.Add(memberName)
                                    Next
                                Else
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "No members found for the given group", groupName)
                                End If
                            Next
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "No matching group found, since search result is zero", groupName)

                        End If
                        objSearchResult.Dispose()
                        objSearchResult = Nothing
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in find of ads path to retrieve properties", ex.Message, adsPath)
                    End Try
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in search of ads path to retrieve properties", ex.Message, adsPath)
                End Try
                dirSearcher = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in binding to ads path to retrieve properties", ex.Message, adsPath)
            End Try
            dirEnt = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembers()", "Error in binding to ads path to retrieve naming context", ex.Message, adsPath)
        End Try
        dirEnt = Nothing
    End Sub

    Public Sub GetADGroupMembersTraversal(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal groupName As String, ByVal sidValue As String, ByRef memberCollection As List(Of String), ByVal isDataTableRequired As Boolean, Optional ByRef dTable As DataTable = Nothing, Optional ByVal isDomainGroup As Boolean = False)
        Dim loginName As String
        Dim adsPath As String
        Dim namingContext As String
        Dim department As String
        Dim dirEnt As System.DirectoryServices.DirectoryEntry = Nothing
        Dim dirSearcher As System.DirectoryServices.DirectorySearcher = Nothing
        Dim findPropertiesFilter As String
        Dim firstName As String
        Dim lastName As String
        Dim memberName As String
        Dim office As String
        Dim propertiesToLoad As String()
        Dim indexOfBackSlash As Integer
        Dim accountType As String
        Dim member As String
        Dim memberSid As String
        Dim displayName As String
        Dim account As String
        Dim memberAccountType As String
        Dim userSid As Byte()
        Dim accountSid As System.Security.Principal.SecurityIdentifier
        Dim ntAccount As System.Security.Principal.IdentityReference
        Dim sidObject As System.Security.Principal.SecurityIdentifier
        Dim ntAccountType As Type
        Dim categoryParts As String()

        ' "DOMAIN\grp" becomes "grp", because the search below matches the name attribute only.
        If groupName.Contains("\") Then
            indexOfBackSlash = groupName.IndexOf("\")
            groupName = groupName.Substring(indexOfBackSlash + 1)
        End If
        firstName = ""
        lastName = ""
        department = ""
        office = ""
        adsPath = ""
        namingContext = ""
        propertiesToLoad = New String() {"name", "member", "sAMAccountName", "givenName", "sn", "department", "physicalDeliveryOfficeName", "objectCategory"}
        ' The group is matched on name, not SID, so any object with that name is found; the
        ' recursive calls rely on this to search a member by its name.
        findPropertiesFilter = "(name=" & groupName & ")"
        memberName = ""
        loginName = ""
        'GC# retrieve DefaultNamingContext
        adsPath = "GC://" & GCName
        If GCName <> "" Then
            adsPath = adsPath & "/"
        End If
        adsPath = adsPath & "RootDSE"
        Try
            dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)

            If userName <> "" Then
                dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                dirEnt.Password = password
                dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
            End If
            'Naming context
            Try
                namingContext = dirEnt.Properties("DefaultNamingContext").Value.ToString
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembersTraversal()", "Error in retrieving naming context", ex.Message, adsPath)
            End Try

            adsPath = "GC://" & GCName
            If namingContext <> "" Then
                If GCName <> "" Then
                    adsPath = adsPath & "/"
                End If
                adsPath = adsPath & namingContext
            End If
            dirEnt = Nothing
            Try
                dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)
                If userName <> "" Then
                    dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                    dirEnt.Password = password
                    dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
                End If
                Try
                    'find properties
                    dirSearcher = New System.DirectoryServices.DirectorySearcher(dirEnt, findPropertiesFilter, propertiesToLoad, System.DirectoryServices.SearchScope.Subtree)
                    accountType = ""
                    Try
                        Dim objSearchResult As System.DirectoryServices.SearchResultCollection = dirSearcher.FindAll()
                        member = ""
                        memberSid = ""
                        displayName = ""
                        account = ""
                        memberAccountType = ""
                        If objSearchResult.Count >= 1 Then
                            For Each searchres As System.DirectoryServices.SearchResult In objSearchResult
                                If searchres.Properties("member").Count >= 1 Then
                                    Dim memberValue As Object
                                    For Each memberValue In searchres.Properties("member")
                                        memberName = memberValue.ToString()
                                        Try
                                            dirEnt = Nothing
                                            adsPath = "GC://" & GCName
                                            If GCName <> "" Then
                                                adsPath = adsPath & "/"
                                            End If

                                            adsPath = adsPath & memberName
                                            dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)

                                            If userName <> "" Then
                                                dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                                                dirEnt.Password = password
                                                dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
                                            End If
                                            memberName = dirEnt.Name
                                            userSid = CType(dirEnt.Properties("objectSid").Value, Byte())
                                            accountSid = New System.Security.Principal.SecurityIdentifier(CType(dirEnt.Properties("ObjectSid").Value, Byte()), 0)
                                            account = CStr(dirEnt.Properties("sAMAccountName").Value)

                                            memberName = memberName.Substring(memberName.IndexOf("CN=") + 3, memberName.Length - 3)
                                            firstName = CStr(dirEnt.Properties("givenName").Value)
                                            lastName = CStr(dirEnt.Properties("sn").Value)
                                            department = CStr(dirEnt.Properties("department").Value)
                                            office = CStr(dirEnt.Properties("physicalDeliveryOfficeName").Value)
                                            memberAccountType = CStr(dirEnt.Properties("objectCategory").Value)
                                            ' objectCategory is a distinguished name such as
                                            ' "CN=Person,CN=Schema,..."; cutting after "CN=" and
                                            ' keeping the text before the first comma gives
                                            ' "Person", or "Group" for groups. The loop exits on
                                            ' its first pass, so it takes element 0.
                                            memberAccountType = memberAccountType.Substring(memberAccountType.IndexOf("CN=") + 3, memberAccountType.Length - 3)
                                            categoryParts = Nothing
                                            categoryParts = memberAccountType.Split(","c)
                                            For index As Integer = 0 To categoryParts.Length - 1
                                                memberAccountType = categoryParts(index)
                                                Exit For
                                            Next

                                            ' CStr of a missing attribute gives Nothing, which
                                            ' VB's = treats as equal to "", so any missing detail
                                            ' triggers the LDAP lookup. That call fills only the
                                            ' values still empty and, with isSAMAccountRequired
                                            ' False, searches by the member's name.
                                            If department = "" Or office = "" Or firstName = "" Or lastName = "" Then
                                                GetADUserPropertiesUsingLDAP(GCName, userName, password, memberName, "", "", "", "", "", True, department, office, firstName, lastName, False, "")
                                                firstName = firstName
                                                lastName = lastName
                                                department = department
                                                office = office
                                            End If
                                            sidObject = Nothing
                                            ntAccountType = GetType(System.Security.Principal.NTAccount)
                                            Try
                                                sidObject = New System.Security.Principal.SecurityIdentifier(memberName)
                                                If sidObject.IsAccountSid() Then
                                                    ntAccount = sidObject.Translate(ntAccountType)
                                                    memberName = ntAccount.ToString()
                                                End If
                                            Catch ex As Exception

                                            End Try
                                            ConvertSIDToAccountName(accountSid, GCName, loginName, "")

                                            ntAccountType = Nothing
                                            ntAccount = Nothing
                                            sidObject = Nothing
                                            dirEnt = Nothing
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembersTraversal()", "Error in find of ads path to retrieve member properties", ex.Message, adsPath)
                                        End Try
                                        Dim isNewMember As Boolean = True
                                        ' A member without a sAMAccountName is not listed, but
                                        ' with isNewMember still True it is searched as a group
                                        ' below.
                                        If account <> "" Then
                                            Try
                                                If Not memberCollection.Exists(Function(item As String) String.Equals(item, loginName, StringComparison.InvariantCultureIgnoreCase)) Then
                                                    memberCollection.Add(loginName)
                                                Else
                                                    isNewMember = False
                                                End If
                                            Catch ex As Exception
                                            End Try


                                            If isDataTableRequired = True Then
                                                If Not dTable.Rows.Contains(loginName) Then
                                                    Dim member_row As DataRow
                                                    member_row = dTable.NewRow()
                                                    member_row("Display Name") = memberName
                                                    member_row("First Name") = firstName
                                                    member_row("Last Name") = lastName
                                                    member_row("Login Name") = loginName
                                                    member_row("Department") = department
                                                    member_row("Office") = office

                                                    Try
                                                        ' The category "Group" maps to "DomainGroup"; every
                                                        ' other category, users and computers included, is
                                                        ' stored as "Person".
                                                        member_row("Account Type") = IIf(memberAccountType = "Group", "DomainGroup", "Person")
                                                    Catch ex As Exception
                                                    End Try
                                                    dTable.Rows.Add(member_row)
                                                    member_row = Nothing
                                                End If
                                            End If
                                        End If
                                        ' Each member not already listed is searched again by name
                                        ' as if it were a group. A user found this way has no
                                        ' member values, so the Else branch below records it as a row.
                                        If isNewMember AndAlso isDataTableRequired = True Then
                                            GetADGroupMembersTraversal(GCName, userName, password, memberName, "", memberCollection, True, dTable, False)
                                        ElseIf isNewMember Then
                                            GetADGroupMembersTraversal(GCName, userName, password, memberName, "", memberCollection, False, dTable, False)
                                        End If
                                    Next
                                Else
                                    ' A search result without member values is the searched object
                                    ' itself, a user reached through the recursive call or a group
                                    ' with no members, and it is recorded as one row.
                                    ' memberDisplayName is filled only by the LDAP fallback call,
                                    ' from displayName, when one of the four details is missing.
                                    Dim userEntry As System.DirectoryServices.DirectoryEntry = searchres.GetDirectoryEntry
                                    Dim memberDisplayName As String = ""
                                    firstName = CStr(userEntry.Properties("givenName").Value)
                                    lastName = CStr(userEntry.Properties("sn").Value)
                                    department = CStr(userEntry.Properties("department").Value)
                                    office = CStr(userEntry.Properties("physicalDeliveryOfficeName").Value)
                                    Try
                                        memberAccountType = CStr(userEntry.Properties("objectCategory").Value)
                                        memberAccountType = memberAccountType.Substring(memberAccountType.IndexOf("CN=") + 3, memberAccountType.Length - 3)
                                    Catch ex As Exception
                                    End Try
                                    If department = "" Or office = "" Or firstName = "" Or lastName = "" Then
                                        GetADUserPropertiesUsingLDAP(GCName, userName, password, groupName, "", memberDisplayName, "", "", "", True, department, office, firstName, lastName, False, "")
                                        firstName = firstName
                                        lastName = lastName
                                        department = department
                                        office = office
                                    End If
                                    sidObject = Nothing
                                    ntAccountType = GetType(System.Security.Principal.NTAccount)
                                    userSid = CType(userEntry.Properties("objectSid").Value, Byte())
                                    accountSid = New System.Security.Principal.SecurityIdentifier(CType(userEntry.Properties("ObjectSid").Value, Byte()), 0)
                                    account = CStr(userEntry.Properties("sAMAccountName").Value)

                                    ConvertSIDToAccountName(accountSid, GCName, loginName, "")

                                    If isDataTableRequired = True Then
                                        If Not dTable.Rows.Contains(loginName) Then
                                            Dim member_row As DataRow
                                            member_row = dTable.NewRow()
                                            member_row("Display Name") = memberDisplayName
                                            member_row("First Name") = firstName
                                            member_row("Last Name") = lastName
                                            member_row("Login Name") = loginName
                                            member_row("Department") = department
                                            member_row("Office") = office

                                            Try
                                                member_row("Account Type") = IIf(memberAccountType = "Group", "DomainGroup", "Person")
                                            Catch ex As Exception
                                            End Try
                                            dTable.Rows.Add(member_row)
                                            member_row = Nothing
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        objSearchResult.Dispose()
                        objSearchResult = Nothing
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembersTraversal()", "Error in find of ads path to retrieve properties", ex.Message, adsPath)
                    End Try


                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembersTraversal()", "Error in search of ads path to retrieve properties", ex.Message, adsPath)
                End Try
                dirSearcher = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembersTraversal()", "Error in binding to ads path to retrieve properties", ex.Message, adsPath)
            End Try
            dirEnt = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADGroupMembersTraversal()", "Error in binding to ads path to retrieve naming context", ex.Message, adsPath)
        End Try
        dirEnt = Nothing
    End Sub

    ''' <summary>
    ''' Turns a SID into "DOMAIN\name" through LookupAccountSid on ServerName, or into just "name"
    ''' when the domain comes back empty, and returns True. When the lookup fails the account name
    ''' becomes "Account Unknown(" plus the SID text and ")" and the result is False; an exception
    ''' also gives False and leaves the account name unchanged. strDomainName is overwritten with
    ''' the looked-up domain.
    ''' </summary>
    Public Function ConvertSIDToAccountName(ByVal SID As System.Security.Principal.SecurityIdentifier, ByVal ServerName As String, ByRef strAccountName As String, Optional ByRef strDomainName As String = "") As Boolean
        Dim bRetVal As Boolean
        Dim strAcctName As String = ""
        ' sidBytes(100) declares 101 bytes, more than the 68 bytes a SID can take, so
        ' GetBinaryForm fits.
        Dim sidBytes(100) As Byte
        Dim lookupResult As Integer
        Dim intUse As Short

        Try
            bRetVal = False
            SID.GetBinaryForm(sidBytes, 0)

            lookupResult = LookupAccountSid(ServerName, sidBytes, strAcctName, Len(strAcctName), strDomainName, Len(strDomainName), intUse)
            ' The 255-space strings serve as the output buffers, and their lengths as the buffer
            ' sizes, for the call that follows.
            strAcctName = StrDup(255, " ")
            strDomainName = StrDup(255, " ")

            lookupResult = LookupAccountSid(ServerName, sidBytes, strAcctName, Len(strAcctName), strDomainName, Len(strDomainName), intUse)

            If lookupResult Then
                ' The API ends each text with a null character; InStr finds it and Left keeps what
                ' comes before, so "DOMAIN" followed by a null and padding becomes "DOMAIN". Were
                ' no null found, InStr would give 0 and Left with -1 would throw, which the Catch
                ' turns into False.
                strDomainName = Left(strDomainName, InStr(strDomainName, vbNullChar) - 1)
                strAcctName = Left(strAcctName, InStr(strAcctName, vbNullChar) - 1)

                If Not String.IsNullOrEmpty(strDomainName) Then
                    strAccountName = strDomainName & "\" & strAcctName
                Else
                    strAccountName = strAcctName
                End If
                bRetVal = True
            Else
                strAccountName = "Account Unknown(" & SID.Value & ")"
                bRetVal = False
            End If

        Catch ex As Exception
            bRetVal = False
        Finally
            ConvertSIDToAccountName = bRetVal
        End Try
    End Function

    ''' <summary>
    ''' Builds text from a binary SID: "S-" and byte 0, an authority value derived from bytes 1 to
    ''' 6, then one decimal value for each little-endian 4-byte group from offset 8 on, as many as
    ''' byte 7 gives. Errors are logged and return an empty string.
    ''' </summary>
    Private Function ConvertByteToString(ByVal userSid As Byte()) As Object
        Dim sidVal As New System.Text.StringBuilder
        Dim Idx, subAuthorityCount, subAuthorityIndex As Integer
        Dim DecValue As Long
        Dim BinValue As UInteger
        Dim BinValueStr As String
        sidVal.Append("S-")
        Try
            'Next 7 bytes cantain SID version and the SID number
            sidVal.Append(userSid(0).ToString())
            If (userSid(6) <> 0) Or (userSid(5) <> 0) Then
                BinValueStr = String.Format("0x{0:2x}{1:2x}{2:2x}{3:2x}{4:2x}{5:2x}", Int32.Parse(userSid(1)), Int32.Parse(userSid(2)), Int32.Parse(userSid(3)), Int32.Parse(userSid(4)), Int32.Parse(userSid(5)), Int32.Parse(userSid(6)))
                sidVal.Append("-")
                sidVal.Append(BinValueStr)
            Else
                DecValue = Int32.Parse(userSid(1)) + Int32.Parse(userSid(2) << (&H8)) + Int32.Parse(userSid(3) << (&H10)) + Int32.Parse(userSid(4) << (&H18))
                sidVal.Append("-")
                sidVal.Append(DecValue.ToString())
            End If
            'Next physical <<SubAuthorityCount>> 4-byte unions
            subAuthorityCount = System.Convert.ToInt32(userSid(7))
            Idx = 0
            'loop until subAuthorityCount so we get that many subvalues.
            subAuthorityIndex = 0

            ' The loop runs count + 1 times and the If skips the last pass, so exactly count
            ' values are appended; a count of 0 appends none.
            For subAuthorityIndex = 0 To subAuthorityCount Step +1
                If subAuthorityIndex < subAuthorityCount Then
                    Idx = 8 + (subAuthorityIndex * 4)
                    BinValue = System.BitConverter.ToUInt32(userSid, Idx)
                    sidVal.Append("-")
                    sidVal.Append(BinValue.ToString)
                End If
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "ConvertByteToString()", ex.Message)
            Return ""
        End Try
        Return sidVal.ToString
    End Function

#End Region

#Region "IIS log path methods"
    ''' <summary>
    ''' Returns True when IISLogFilesDirectory.xml exists in the settings folder and its first table
    ''' has at least one row; a missing file, an empty table or a read error gives False. The
    ''' columns are declared only when the file exists, just before ReadXml fills them.
    ''' </summary>
    Public Function CheckIISLogUsageSettings() As Boolean
        Dim dt As New DataTable("IISLogFilePathTable")
        Dim success As Boolean
        Dim settingsFilePath As String = ""
        Dim ds As New DataSet("IISLogFilesPath")
        success = False
        Try
            settingsFilePath = Path.Combine(Path.Combine(CommonAppDataPath, "SharePoint Farm Reporter Settings"), "IISLogFilesDirectory.xml")
            If (File.Exists(settingsFilePath)) Then
                dt.Columns.Add("Front-end Web Server")
                dt.Columns.Add("IIS log directory")
                ds.Tables.Add(dt)
                ds.ReadXml(settingsFilePath)
                dt = ds.Tables(0)
                If (dt.Rows.Count > 0) Then
                    success = True
                Else
                    success = False
                End If
            Else
                success = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckIISLogUsageSettings()", "Unable to read the file IISLogFilesPathSettings.xml")
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CheckIISLogUsageSettings()", ex.Message)
            success = False
        End Try
        CheckIISLogUsageSettings = success
    End Function

#End Region
    ''' <summary>
    ''' Sends one message over SMTP with one attachment and returns whether the send succeeded.
    ''' Recipients are split at ";" and empty entries skipped. With zipFileAbsolutePath set, the
    ''' ";"-separated items in attachmentPath are zipped into that file and the zip is attached;
    ''' otherwise attachmentPath itself is attached. Failure text goes to MailStatusMessage and into
    ''' ReportStatus; an empty SMTP server name is logged and gives False.
    ''' </summary>
    Public Function SendEmail(ByVal sender As String, ByVal recipients As String, ByVal subject As String, ByVal body As String, ByVal attachments As String, ByVal smtpServerName As String, ByVal attachmentPath As String, Optional ByVal zipFileAbsolutePath As String = "", Optional ByRef ReportStatus As String = "") As Boolean
        Dim attachment As System.Net.Mail.Attachment = Nothing
        Dim smtp As System.Net.Mail.SmtpClient
        Dim mail As System.Net.Mail.MailMessage
        Dim sendStatus As Boolean = False
        Dim recepients As String = ""
        Dim separator As Char = ";"c
        Dim smtpRecipientsString As String = ""
        Dim zipCreatedSuccessfully As Boolean = False
        Try

            MailStatusMessage = ""
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmail()", "recipients=" & recipients)
            If Not String.IsNullOrEmpty(smtpServerName) Then
                mail = New System.Net.Mail.MailMessage
                mail.From = New System.Net.Mail.MailAddress(sender)
                For Each recepient As String In recipients.Split(separator)
                    If Not String.IsNullOrEmpty(recepient) Then
                        mail.To.Add(recepient)
                    End If
                Next
                mail.Subject = subject
                mail.Body = body
                ' When zipping fails, attachment stays Nothing and adding Nothing to Attachments
                ' throws; the outer Catch then logs it and the result is False.
                If Not String.IsNullOrEmpty(zipFileAbsolutePath) Then
                    If (Not String.IsNullOrEmpty(attachmentPath)) And (Not String.IsNullOrEmpty(zipFileAbsolutePath)) Then
                        zipCreatedSuccessfully = ZipFilesAndFolders(attachmentPath, zipFileAbsolutePath)
                    End If
                    If (zipCreatedSuccessfully) Then
                        attachment = New System.Net.Mail.Attachment(zipFileAbsolutePath)
                    End If
                Else
                    attachment = New System.Net.Mail.Attachment(attachmentPath)
                End If
                mail.Attachments.Add(attachment)
                Try
                    ' A new SmtpClient for the given host; no credentials are set on it here.
                    smtp = New SmtpClient(smtpServerName)
                    smtp.Send(mail)
                    sendStatus = True
                    mail.Attachments.Clear()
                Catch failedRecipientsException As System.Net.Mail.SmtpFailedRecipientsException
                    sendStatus = False
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmail()", failedRecipientsException.Message)
                    smtpRecipientsString = "Failed to deliver message to following recipients."
                    For i As Integer = 0 To failedRecipientsException.InnerExceptions.Length - 1
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmail()", "Failed to deliver message to " & failedRecipientsException.InnerExceptions(i).FailedRecipient)
                        smtpRecipientsString = smtpRecipientsString & vbCrLf & failedRecipientsException.InnerExceptions(i).FailedRecipient
                    Next
                Catch ex As System.Net.Mail.SmtpException
                    sendStatus = False
                    smtpRecipientsString = ex.Message
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmail()", "SMTPException", ex.Message)
                End Try
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmail()", "SMTP Server name is not set. Go to Tools menu and click SharePoint Farm Reporter Settings (E-mail Settings) to Enter SMTP Server name.")
                sendStatus = False
            End If
        Catch ex As Exception
            sendStatus = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmail()", ex.Message, recipients)
        Finally
            ' Disposing the attachment releases its open file, such as the zip just created.
            If attachment IsNot Nothing Then
                attachment.Dispose()
            End If
            mail = Nothing
            smtp = Nothing
        End Try
        ' ReportStatus gains the failure text on a new line when it already holds text and takes
        ' it as it is otherwise; after a successful send the added text is empty, so a non-empty
        ' ReportStatus gains only a line break.
        MailStatusMessage = smtpRecipientsString
        If ReportStatus <> "" Then
            ReportStatus = ReportStatus & vbCrLf & smtpRecipientsString
        Else
            ReportStatus = smtpRecipientsString

        End If

        Return sendStatus
    End Function

    ''' <summary>
    ''' Zips the ";"-separated files and folders of itemToZip into a System.IO.Packaging package at
    ''' zipFilePath, deleting any file already there. A folder's contents go in under paths relative
    ''' to that folder, a file under its own name; items that don't exist are skipped. Returns True
    ''' unless an exception reaches this method, so files that fail to add, which the helpers log,
    ''' don't change the result.
    ''' </summary>
    Public Function ZipFilesAndFolders(ByVal itemToZip As String, ByVal zipFilePath As String) As Boolean
        Dim separator As Char = ";"c
        Dim fi As FileInfo
        Dim zipPackage As Package
        Dim zipstatus As Boolean
        Try
            zipstatus = False
            If Not String.IsNullOrEmpty(zipFilePath) Then
                Try
                    If File.Exists(zipFilePath) Then
                        File.Delete(zipFilePath)
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "ZipFilesAndFolders()", "File delete-" & ex.Message)
                End Try
            End If

            ' OpenOrCreate on the path just deleted creates a new package; an empty zipFilePath
            ' makes this throw, and the method returns False.
            zipPackage = Package.Open(zipFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            For Each item As String In itemToZip.Split(separator)
                If Directory.Exists(item) Then
                    ' tpath is the base cut from each full path: the folder itself for a folder,
                    ' and the file's folder for a file, so "C:\out\r.xls" is stored as "r.xls".
                    tpath = item
                    AddFilesAndFolder(item, zipPackage)
                ElseIf File.Exists(item) Then
                    fi = New FileInfo(item)
                    tpath = fi.Directory.FullName
                    AddFilesAndFolder(item, zipPackage)
                End If
            Next
            zipstatus = True
            zipPackage.Flush()
            zipPackage.Close()
        Catch ex As Exception
            zipstatus = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "ZipFilesAndFolders()", ex.Message)
        End Try
        Return zipstatus
    End Function

    ''' <summary>
    ''' Set by ZipFilesAndFolders before each AddFilesAndFolder call; it must be a prefix of every
    ''' path added, followed by a separator.
    ''' </summary>
    Private tpath As String
    ''' <summary>
    ''' Adds a file, or a folder's files and then its subfolders recursively, each under its path
    ''' relative to tpath. With tpath "C:\out", "C:\out\sub\a.csv" is stored as "sub\a.csv". Errors
    ''' are logged and end the pass over that folder.
    ''' </summary>
    Private Sub AddFilesAndFolder(ByVal sourcePath As String, ByVal pkg As Package)
        Dim fileToAddPath As String
        Dim directoryToAddPath As String
        Dim filePathInsideZipFile As String = ""
        Try
            If Directory.Exists(sourcePath) Then
                If Directory.GetFiles(sourcePath).Length > 0 Then
                    For Each fileName As String In Directory.GetFiles(sourcePath)
                        fileToAddPath = fileName
                        ' Skips tpath and the separator after it: the start index is tpath.Length
                        ' + 1 and the length is what remains of the path.
                        filePathInsideZipFile = fileToAddPath.Substring(tpath.Length + 1, fileToAddPath.Length - tpath.Length - 1)
                        AddFileToZip(filePathInsideZipFile, fileToAddPath, pkg)
                    Next
                End If
                If Directory.GetDirectories(sourcePath).Length > 0 Then
                    For Each directoryName As String In Directory.GetDirectories(sourcePath)
                        directoryToAddPath = directoryName
                        AddFilesAndFolder(directoryToAddPath, pkg)
                    Next
                Else
                    Exit Sub
                End If
            ElseIf File.Exists(sourcePath) Then
                filePathInsideZipFile = sourcePath.Substring(tpath.Length + 1, sourcePath.Length - tpath.Length - 1)
                AddFileToZip(filePathInsideZipFile, sourcePath, pkg)

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "AddFilesAndFolder()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one file as a package part. Spaces in the relative path become "_" before the part URI
    ''' is built, and PackUriHelper.CreatePartUri makes it an absolute part name, so "my report.xls"
    ''' becomes "/my_report.xls". An existing part with that name is deleted first, so the last file
    ''' with a given name wins. The content type follows the extension.
    ''' </summary>
    Private Sub AddFileToZip(ByVal zipFileRelativePath As String, ByVal fileToadd As String, ByVal zippackage As Package)
        Dim fileContentType As String
        Dim fileUri As String = ""
        fileContentType = ""
        Dim fileData As Byte()

        Try
            If zipFileRelativePath.Contains(" ") Then
                fileUri = zipFileRelativePath.Replace(" ", "_")
            Else
                fileUri = zipFileRelativePath

            End If
            Dim fileURIpath As Uri = PackUriHelper.CreatePartUri(New Uri(fileUri, UriKind.Relative))
            If zippackage.PartExists(fileURIpath) Then
                zippackage.DeletePart(fileURIpath)
            End If

            fileContentType = "application/zip"
            ' The extension is compared in lower case, so ".PDF" matches ".pdf". VB's Select Case
            ' never falls through, so the cases without Exit Select behave like the others.
            Select Case Path.GetExtension(fileToadd).ToLower()
                Case ".xml"
                    fileContentType = "text/xml"
                    Exit Select
                Case ".txt"
                    fileContentType = "text/plain"
                    Exit Select
                Case ".rtf"
                    fileContentType = "application/rtf"
                    Exit Select
                Case ".gif"
                    fileContentType = "image/gif"
                    Exit Select
                Case ".jpeg"
                    fileContentType = "image/jpeg"
                    Exit Select
                Case ".tiff"
                    fileContentType = "image/tiff"
                    Exit Select
                Case ".pdf"
                    fileContentType = "application/pdf"
                    Exit Select
                ' Unlisted extensions such as ".jpg" or ".csv" get "application/octet-stream".
                Case ".doc"
                    fileContentType = "application/msword"
                Case ".docx"
                    fileContentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
                Case ".ppt"
                    fileContentType = "application/vnd.ms-powerpoint"
                    Exit Select
                Case ".xls"
                    fileContentType = "application/vnd.ms-excel"
                    Exit Select
                Case Else
                    fileContentType = "application/octet-stream"
                    Exit Select
            End Select

            ' Normal compression; the whole file is read into memory and written to the part
            ' stream in one call.
            Dim zipPackagePart As PackagePart = zippackage.CreatePart(fileURIpath, fileContentType, CompressionOption.Normal)
            fileData = File.ReadAllBytes(fileToadd)
            zipPackagePart.GetStream().Write(fileData, 0, fileData.Length)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "AddFileToZip()", ex.Message)

        End Try
    End Sub

    Public Function IsValidEmailAddressFormat(ByVal recipientsAddress As String, Optional ByVal showMessageBox As Boolean = False) As Boolean
        Dim validEmailAddress As Boolean = False
        Dim emailAddress As String = ""
        Dim emailAddresses As String() = Nothing
        If recipientsAddress.Contains(";") Then
            emailAddresses = recipientsAddress.Split(";"c)

        Else
            Array.Resize(emailAddresses, 1)
            emailAddresses(0) = recipientsAddress
        End If
        For Each recipientAddress As String In emailAddresses
            emailAddress = recipientAddress
            If emailAddress.Contains("@") Then
                Dim addressParts As String() = emailAddress.Split("@"c)
                Dim i As Integer = 0
                ' Containing "@" means Split gives at least two parts, so this test keeps exactly
                ' two: the local part and the domain.
                If addressParts.Length <= 2 Then
                    For Each part As String In addressParts

                        If part = "" Then
                            validEmailAddress = False
                            If showMessageBox = True Then
                                MessageBox.Show("Invalid E-mail address format-'" & emailAddress & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                            Return validEmailAddress
                        ElseIf i = 1 Then

                            If part.Contains(".") Then
                                Dim address As String() = part.Split("."c)
                                If address(0) = "" Or address(1) = "" Then
                                    validEmailAddress = False
                                    If showMessageBox = True Then
                                        MessageBox.Show("Invalid E-mail address format-'" & emailAddress & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End If
                                    Return validEmailAddress
                                Else
                                    validEmailAddress = True
                                End If
                            Else
                                validEmailAddress = False
                                If showMessageBox = True Then
                                    MessageBox.Show("Invalid E-mail address format-'" & emailAddress & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                                Return validEmailAddress
                            End If

                        End If

                        i = i + 1
                    Next

                Else
                    validEmailAddress = False
                    If showMessageBox = True Then
                        MessageBox.Show("Invalid E-mail address format-'" & emailAddress & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    Return validEmailAddress
                End If
            Else
                validEmailAddress = False
                If showMessageBox = True Then
                    MessageBox.Show("Invalid E-mail address format-'" & emailAddress & "'", Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return validEmailAddress

            End If
        Next
        Return validEmailAddress

    End Function

    ''' <summary>
    ''' Resolves each ";"-separated name against the directory, searching users whose mail (for text
    ''' with "@") or Name starts with the text. A single match is replaced by its Name; an exact
    ''' Name match among several keeps the typed text; no match or several inexact matches open
    ''' CheckNamesDialog to pick a replacement, drop the name, or keep it when cancelled. Returns
    ''' the results joined by ";" without a trailing one, or an empty string on any error.
    ''' </summary>
    Public Function RetrieveActiveDirectoryUsers(ByVal toNames As String, Optional ByVal isPRTask As Boolean = True) As String
        Dim Adapter As System.Data.OleDb.OleDbDataAdapter
        Dim Connection As System.Data.OleDb.OleDbConnection = Nothing
        Dim EmailAddress As String = ""
        Dim connStr As String = ""
        Dim separator As Char = ";"c
        Dim ds As DataSet
        Dim dt As DataTable
        Dim index As Integer = 0
        Dim objRootDSE As Object
        Dim namingContext As String = ""
        Dim sqlQuery As String
        Dim namesList As String = ""
        Dim mailingName As String
        Dim changeToName As String
        Dim isExactMatchFound As Boolean
        Try
            ' ADsDSOObject is the OLE DB provider for directory queries; each SQL-like query names
            ' an LDAP path as its table, here the root domain naming context read from RootDSE.
            connStr = "Provider=ADsDSOObject;Data Source=Active Directory Provider"

            Connection = New System.Data.OleDb.OleDbConnection(connStr)
            Connection.Open()

            objRootDSE = GetObject("LDAP://RootDSE")
            namingContext = objRootDSE.Get("RootDomainNamingContext")
            namingContext = "LDAP://" & namingContext

            If Not String.IsNullOrEmpty(toNames) Then
                For Each username As String In toNames.Split(separator)
                    mailingName = ""
                    changeToName = ""
                    isExactMatchFound = True
                    If Not String.IsNullOrEmpty(username) Then

                        If username.Contains("@") Then
                            ' Single quotes are doubled so the name stays inside the quoted
                            ' literal, and the trailing "*" makes the test a prefix match.
                            sqlQuery = "Select Name,mail from '" & namingContext & "' where objectcategory ='user' and objectclass='user' and mail='" & username.Replace("'", "''") & "*'"
                        Else
                            sqlQuery = "Select Name,mail from '" & namingContext & "' where objectcategory ='user' and objectclass='user' and Name='" & username.Replace("'", "''") & "*'"

                        End If

                        Adapter = New System.Data.OleDb.OleDbDataAdapter(sqlQuery, Connection)
                        ds = New DataSet
                        Adapter.Fill(ds, "ADUsers")
                        ' Closing inside the loop does not stop the next query, because a
                        ' DataAdapter's Fill opens a closed connection itself and closes it again
                        ' afterwards.
                        Connection.Close()

                        dt = ds.Tables("ADUsers")
                        ' And evaluates both tests; together they mean exactly one row.
                        If dt.Rows.Count > 0 And dt.Rows.Count < 2 Then
                            For Each row As DataRow In dt.Rows
                                changeToName = row(0).ToString
                                If Not String.IsNullOrEmpty(changeToName) Then
                                    mailingName = CType(row("Name"), String)
                                End If

                            Next

                        ElseIf dt.Rows.Count >= 2 Then
                            mailingName = dt.Rows(0)("Name") & " [" & dt.Rows(0)(0) & "]"
                            For Each row As DataRow In dt.Rows
                                changeToName = row(0).ToString
                                ' A Name equal to the typed text, compared case-sensitively under
                                ' the default Option Compare Binary, stops the scan and keeps the
                                ' typed name without showing the dialog.
                                If row("Name").ToString = username Then
                                    isExactMatchFound = False
                                    Exit For
                                End If
                                If Not String.IsNullOrEmpty(changeToName) Then
                                    ' Candidates are listed as the Name followed by the first
                                    ' column in brackets and a ";", for the dialog; the last ";"
                                    ' is trimmed below.
                                    namesList = namesList & row("Name") & " [" & row(0) & "];"
                                End If
                            Next
                            If namesList.EndsWith(";") Then
                                namesList = namesList.Remove(namesList.Length - 1, 1)
                            End If

                        Else
                            mailingName = username

                        End If

                        If isExactMatchFound Then
                            ' Both no match and several inexact matches open the dialog with the
                            ' candidate list and the typed name.
                            If dt.Rows.Count >= 2 Or dt.Rows.Count = 0 Then
                                Dim checknameDialog As New CheckNamesDialog(namesList, username)
                                checknameDialog.ShowDialog()
                                If (checknameDialog.DialogResult = System.Windows.Forms.DialogResult.OK) Then

                                    If checknameDialog.ChangeToOptionSelected = True Then
                                        mailingName = checknameDialog.SelectedUserName
                                        EmailAddress = EmailAddress & mailingName & ";"
                                    Else
                                        EmailAddress = EmailAddress
                                        ' Confirming without choosing a replacement drops the name
                                        ' and sets deleteNameFromTextBox for the caller.
                                        deleteNameFromTextBox = True
                                    End If
                                    checknameDialog.SelectedUserName = ""
                                    namesList = ""
                                    checknameDialog = Nothing
                                Else
                                    mailingName = username
                                    EmailAddress = EmailAddress & mailingName & ";"
                                End If
                            Else
                                EmailAddress = EmailAddress & mailingName & ";"
                            End If
                        Else
                            namesList = ""
                            mailingName = username
                            EmailAddress = EmailAddress & mailingName & ";"
                        End If

                        ds = Nothing
                        dt = Nothing

                    End If
                Next
                If Not String.IsNullOrEmpty(EmailAddress) Then
                    If EmailAddress.EndsWith(";") Then
                        EmailAddress = EmailAddress.Remove(EmailAddress.Length - 1, 1)
                    End If
                End If
            End If

        Catch ex As Exception
            EmailAddress = ""
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "RetrieveActiveDirectoryUsers()", ex.Message)
        Finally
            If Connection IsNot Nothing Then
                Connection.Close()
            End If
        End Try
        Return EmailAddress
    End Function

    ''' <summary>
    ''' Turns each ";"-separated name into the mail attribute of the first directory user whose mail
    ''' or Name starts with it, keeping the typed text when nothing matches or the mail is empty.
    ''' Every entry is followed by ";", so "name1;name2" gives "mail1;mail2;" with a trailing
    ''' separator, unlike RetrieveActiveDirectoryUsers. Any error returns an empty string.
    ''' </summary>
    Public Function GetMailAddress(ByVal users As String) As String
        Dim Adapter As System.Data.OleDb.OleDbDataAdapter
        Dim Connection As System.Data.OleDb.OleDbConnection = Nothing
        Dim EmailAddress As String = ""
        Dim separator As Char = ";"c

        Dim connStr As String = ""
        Dim ds As DataSet = New DataSet
        Dim dt As DataTable
        Dim dr As DataRow = Nothing
        Dim objRootDSE As Object
        Dim namingContext As String = ""
        Dim sqlQuery As String = ""
        Dim mailingName As String = ""

        Try

            connStr = "Provider=ADsDSOObject;Data Source=Active Directory Provider"

            Connection = New System.Data.OleDb.OleDbConnection(connStr)
            Connection.Open()

            objRootDSE = GetObject("LDAP://RootDSE")

            namingContext = objRootDSE.Get("RootDomainNamingContext")
            namingContext = "LDAP://" & namingContext

            For Each username As String In users.Split(separator)
                If Not String.IsNullOrEmpty(username) Then
                    If username.Contains("@") Then
                        sqlQuery = "Select mail from '" & namingContext & "' where objectcategory ='user' and objectclass='user' and mail='" & username.Replace("'", "''") & "*'"
                    Else
                        sqlQuery = "Select mail from '" & namingContext & "' where objectcategory ='user' and objectclass='user' and Name='" & username.Replace("'", "''") & "*'"
                    End If
                    Adapter = New System.Data.OleDb.OleDbDataAdapter(sqlQuery, Connection)
                    ds = New DataSet
                    Adapter.Fill(ds, "ADUsers")
                    Connection.Close()

                    dt = ds.Tables("ADUsers")
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            dr = dt.Rows(0)
                            mailingName = dr(0).ToString
                        End If
                    End If
                    If String.IsNullOrEmpty(mailingName) Then
                        EmailAddress = EmailAddress & username & ";"
                    Else
                        EmailAddress = EmailAddress & mailingName & ";"
                    End If

                    ' Reset for each name, so a name without a match can't inherit the previous
                    ' name's address.
                    mailingName = ""
                End If
                ds = Nothing
                dt = Nothing
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailSettings", "GetMailAddress()", ex.Message)
            EmailAddress = ""
        Finally
            If Connection IsNot Nothing Then
                Connection.Close()
            End If
        End Try
        Return EmailAddress
    End Function
#Region "AppData Path Methods"

#Region "Current Path Method"
    ''' <summary>
    ''' Decides the data folder. It uses the configuration file's path when that file exists,
    ''' otherwise the Public Documents folder, and on any error the current user's Documents folder,
    ''' with the error kept in dataRetrievalError.
    ''' The product folder name is appended in every case. The EndsWith test prevents a double
    ''' append: "D:\Data" gains the folder name, while a path already ending in it is kept.
    ''' </summary>
    Public Function RetrieveDataFromConfiguration() As String
        Dim applicationFolderLocation As String = String.Empty
        dataRetrievalError = String.Empty
        Try
            If File.Exists(ConfigurationFilePath) Then
                ' Deserialize loads the configuration file into
                ' ProductConfiguration.ConfigurationManager.ProductConfig, whose CommonAppDataPath
                ' is the folder chosen for the data.
                ProductConfiguration.ConfigurationManager.Deserialize()
                If ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath.EndsWith("SharePoint Farm Reporter", StringComparison.InvariantCultureIgnoreCase) Then
                    applicationFolderLocation = ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath
                Else
                    applicationFolderLocation = Path.Combine(ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath, "SharePoint Farm Reporter")
                End If

            Else
                Dim sb As New System.Text.StringBuilder(300)
                Dim CSIDL_COMMON_DOCUMENTS As Integer = &H2E
                SHGetFolderPath(IntPtr.Zero, CSIDL_COMMON_DOCUMENTS, IntPtr.Zero, 0, sb)

                applicationFolderLocation = Path.Combine(sb.ToString(), "SharePoint Farm Reporter")

            End If
        Catch ex As System.Exception
            ' The programs test dataRetrievalError after this call and stop when it holds text.
            dataRetrievalError = ex.Message
            applicationFolderLocation = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "SharePoint Farm Reporter")
        End Try
        Return applicationFolderLocation
    End Function

    ''' <summary>
    ''' Refreshes the paths and returns CommonAppDataPath both through str and as the result.
    ''' </summary>
    Public Function CurrentPath(ByRef str As String) As String
        ' Update the CommonAppDataPath based on OS and configuration file.
        RefreshConfigurationData()
        str = CommonAppDataPath
        Return str
    End Function

    ''' <summary>
    ''' ConfigurationFilePath is recomputed before RetrieveDataFromConfiguration runs because that
    ''' function reads it to decide whether a configuration file exists.
    ''' </summary>
    Public Sub RefreshConfigurationData()
        CommonApplicationPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\SharePoint Farm Reporter")
        ConfigurationFilePath = Path.Combine(CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml")
        CommonAppDataPath = RetrieveDataFromConfiguration()
    End Sub
    ''' <summary>
    ''' Called back when the data folder changes. It saves the new path to the configuration file,
    ''' refreshes the paths (which may append the product folder name), creates the folder and makes
    ''' it the current directory. When the full paths differ and the old path ends in the product
    ''' folder name, old contents are carried over: copy only, after a Yes, while a task cleaner or
    ''' runner process runs; otherwise the settings-copier dialog picks move or copy, and cancelling
    ''' creates only an empty settings folder.
    ''' </summary>
    Private Sub OnAppDataFolderChange(ByVal oldPath As String, ByVal newPath As String)
        Try
            ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppDataPath = newPath
            ProductConfiguration.ConfigurationManager.Serialize()

            RefreshConfigurationData()
            If (Not Directory.Exists(CommonAppDataPath)) Then
                Directory.CreateDirectory(CommonAppDataPath)
            End If
            ' From here on, relative paths and anything built from Environment.CurrentDirectory,
            ' such as the paths of InitializeApplicationInfo, resolve under the new data folder.
            Environment.CurrentDirectory = CommonAppDataPath

            Dim newInfo As New DirectoryInfo(CommonAppDataPath)
            Dim oldInfo As New DirectoryInfo(oldPath)
            Dim isFolderConatinsinNewFolder As Boolean = newInfo.FullName.StartsWith(oldInfo.FullName & "\")
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "OnAppDataFolderChange", "Old", oldInfo.FullName)
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "OnAppDataFolderChange", "New", newInfo.FullName)
            ' Full paths are compared ignoring case, so a change that only alters letter case
            ' copies nothing.
            If (String.Compare(oldInfo.FullName, newInfo.FullName, StringComparison.InvariantCultureIgnoreCase) <> 0 AndAlso oldPath.EndsWith("\SharePoint Farm Reporter", StringComparison.InvariantCultureIgnoreCase)) Then
                ' EnsureApplicationInstanceRunning also returns True when the process list can't
                ' be read, which leads to this copy-only branch.
                If (EnsureApplicationInstanceRunning()) Then
                    If (MessageBox.Show("SharePoint Farm Reporter is currently running. You will be able to copy all contents that are available upto this instance. Do you wish to proceed?" & vbCrLf & vbCrLf & "Note: You can manually copy all application settings and data later from the old folder location to the new folder location.", "Copy data", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes) Then
                        appDataPath = oldInfo.FullName
                        CopyDirectoryRecursively(oldInfo, newInfo, False)
                    End If
                Else
                    Dim copierForm As Dialogs.SettingsCopierConfirmationDialog
                    Dim isCopyDataSelected As Boolean
                    copierForm = New Dialogs.SettingsCopierConfirmationDialog
                    If (copierForm.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
                        ' Only the MoveSettings choice moves; any other choice confirmed with OK
                        ' copies.
                        isCopyDataSelected = copierForm.SettingsCopierConfirmationDialogResult = Dialogs.SettingsCopierConfirmationType.MoveSettings
                        appDataPath = oldInfo.FullName
                        CopyDirectoryRecursively(oldInfo, newInfo, isCopyDataSelected)
                    Else
                        Directory.CreateDirectory(CommonAppDataPath & "\SharePoint Farm Reporter Settings")
                    End If
                End If
            Else
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "OnAppDataFolderChange", "Move or Copy operation not triggered")
            End If

            ' Uses m_ErrorLogWriter, so CreateApplicationFiles must have run; an exception here
            ' lands in the Catch and is shown to the user.
            m_ErrorLogWriter.ErrorLogPath = CommonAppDataPath & "\Log"

        Catch ex As System.Exception
            MessageBox.Show("The following error has occurred on changing Application Data Folder: " & vbCrLf & vbCrLf & ex.Message, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "OnAppDataFolderChange", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Logs for Eval, NFR and Corporate licenses only; gProduct is not changed here, and
    ''' ShowAboutDialog refreshes it with InitializeEvalCheck once the component's call returns.
    ''' </summary>
    Private Sub OnLicenseActivated(ByVal newLicenseType As __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95.__n1c46d5f1dd713e11838ae543)

        Try
            Select Case CType(newLicenseType, EvalTypeEnum)
                Case EvalTypeEnum.Eval, EvalTypeEnum.NFR, EvalTypeEnum.Corporate
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "OnLicenseActivated", "New document limit was set")
            End Select


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "OnLicenseActivated", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Copies, or with isMove moves, every file of old into new, then treats each subfolder the
    ''' same way through CreateSubdirectory, which succeeds when the folder already exists. A file
    ''' already present in the target makes CopyTo or MoveTo throw; it is logged and skipped. After
    ''' a move, old is deleted only when nothing is left in it, so any skipped file keeps the
    ''' folder.
    ''' </summary>
    Private Sub CopyDirectoryRecursively(ByVal old As DirectoryInfo, ByVal [new] As DirectoryInfo, Optional ByVal isMove As Boolean = False)
        Try

            If (isMove = True) Then
                For Each fileInfo As FileInfo In old.GetFiles()
                    Try
                        fileInfo.MoveTo(Path.Combine([new].FullName, fileInfo.Name))
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CopyDirectoryRecursively", "MoveFiles", fileInfo.FullName, [new].FullName, ex.Message)
                    End Try
                Next
            Else
                For Each fileInfo As FileInfo In old.GetFiles()
                    Try
                        fileInfo.CopyTo(Path.Combine([new].FullName, fileInfo.Name))
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CopyDirectoryRecursively", "CopyFiles", fileInfo.FullName, [new].FullName, ex.Message)
                    End Try
                Next
            End If

            For Each dir As DirectoryInfo In old.GetDirectories()
                ' The current data folder may lie inside the old one; it is not copied into itself.
                If String.Compare(dir.FullName, New DirectoryInfo(CommonAppDataPath).FullName, StringComparison.InvariantCultureIgnoreCase) = 0 Then Continue For
                Try
                    ' A failure inside one subfolder is logged here, and the remaining subfolders
                    ' still run.
                    CopyDirectoryRecursively(dir, [new].CreateSubdirectory(dir.Name), isMove)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CopyDirectoryRecursively", "Recursive", dir.FullName, [new].FullName)
                End Try
            Next

            If isMove = True Then
                Try
                    Dim subDirectoryArray As String() = Directory.GetDirectories(old.FullName)
                    If subDirectoryArray.Length = 0 Then
                        Dim directoryFileArray As String() = Directory.GetFiles(old.FullName)
                        If directoryFileArray.Length = 0 Then
                            old.Delete()
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CopyDirectoryRecursively", "Delete empty directory", old.FullName, "The directory still contains some files")

                        End If
                    Else

                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CopyDirectoryRecursively", "Delete empty directory", old.FullName, "The directory still contains some sub-directories")

                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CopyDirectoryRecursively", "Delete empty directory", old.FullName, [new].FullName, ex.Message)

                End Try

            End If
        Catch ex As Exception
            MessageBox.Show("Unable to copy existing settings to the new location due to the following error" & vbCrLf & vbCrLf & ex.Message, Common.Product._shortName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "CopyDirectoryRecursively", old.FullName, [new].FullName, ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Returns True when a task cleaner process or, failing that, a task runner process is found by
    ''' process name. Any error while listing processes also returns True, so the caller treats the
    ''' processes as running.
    ''' </summary>
    Public Function EnsureApplicationInstanceRunning() As Boolean
        Dim success As Boolean = False
        Dim processInstance As Process() = Nothing
        Try

            processInstance = Process.GetProcessesByName("SharePointFarmReporterTaskCleaner")
            If ((processInstance IsNot Nothing) AndAlso (processInstance.Length > 0)) Then
                success = True
            Else
                processInstance = Nothing

                processInstance = Process.GetProcessesByName("SharePointFarmReporterTaskRunner")
                If ((processInstance IsNot Nothing) AndAlso (processInstance.Length > 0)) Then
                    success = True
                End If
            End If
        Catch ex As InvalidOperationException
            success = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "EnsureApplicationInstanceRunning", ex.Message)
        Catch ex As Exception
            success = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "EnsureApplicationInstanceRunning", ex.Message)
        End Try
        Return success
    End Function


#End Region

#End Region

#Region "About dialog"
    Public Sub ShowAboutDialog(ByVal parent As Form, ByVal productLogo As Bitmap, Optional ByVal loadAtStartup As Boolean = False)
        Dim Flag As EvalTypeEnum
        Dim evalObject As __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95 = Nothing
        Try
            evalObject = New __nd516e8a2a468459ad2126239.__n7f6da546940e236f99d92d95
            If evalObject Is Nothing Then
                MessageBox.Show("Unable to create evaluation component", gProduct.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            evalObject.p9q9mZ(CommonApplicationPath)

            evalObject.__n0286482454c0813bfd5263ee(gProduct._fullName)
            evalObject.__nd14631f94615b613f290892d(gProduct._fullName)

            evalObject.mKNqpZ(gProduct._version)
            evalObject.bfoznZ(gProduct._copyRight)
            evalObject.GTOzg(gProduct._fullName & gProduct._version, False)
            Flag = gProduct._evalType
            evalObject.__n1eede465b46bdf8838ff9711(parent, loadAtStartup, productLogo, ProgramFilesPath, CommonApplicationPath, CommonAppDataPath, "SharePoint Farm Reporter", loadAtStartup, appDataFolderChangedCallback, licenseActivatedCallback)
            InitializeEvalCheck(False)
            evalObject = Nothing
            Exit Sub
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "ShowAboutDialog()", ex.Message)
            MessageBox.Show("Unable to create evaluation component", Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Builds a Mailer for one exported report, adds the report headers in a fixed order, then
    ''' sends at once when isSchedule is True or shows the e-mail dialog, returning the Mailer's
    ''' status. Metadata and name headers appear only for the "List Item Metadata" report in the
    ''' List category, Accounts only for the three effective-permission reports, Criteria and List
    ''' Template only when non-empty, and Date range only for reports that
    ''' CommonFunctions.DoesReportHaveNDaysOption accepts. Exceptions are logged.
    ''' </summary>
    Public Function SendEmailUsingMailer(ByVal isSchedule As Boolean, ByVal errorLogFileName As String, ByVal isEvalVersion As Boolean, ByVal evalExportRecordCount As Integer, ByVal serverName As String, ByVal reportCategory As String, ByVal reportNewClassifyCategory As String, ByVal reportName As String, ByVal reportFileName As String, ByVal reportScope As String, ByVal reportURL As String, ByVal reportCriteria As String, ByVal reportListTemplate As String, ByVal NdaysReportName As String, ByVal reportForNDays As Integer, ByVal collectDataFor As String, ByVal reportStartingDate As Date, ByVal reportEndingDate As Date, ByVal smtpServerName As String, ByVal sender As String, ByVal recipients As String, ByVal subject As String, ByVal body As String, ByVal attachmentFormat As String, ByVal attachmentExportPath As String, ByVal isZipNeeded As Boolean, ByVal recordCount As Integer, ByVal exportquery As String, ByVal authenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal databaseName As String, ByVal sqlservername As String, ByVal sqluserName As String, ByVal sqluserPassword As String, Optional ByVal errorMessage As String = "", Optional ByVal customReportName As String = "", Optional ByVal metadataSetting As String = "", Optional ByVal viewName As String = "", Optional ByVal userName As String = "") As EmailStatus
        Dim mailer As Pelvera.DirectoryServices.Mailer = Nothing
        ' mailStatus starts as 0, which is EmailStatus.Success. If an exception is caught before
        ' it is assigned, the caller sees Success.
        Dim mailStatus As EmailStatus
        Try
            mailer = New Pelvera.DirectoryServices.Mailer("Pelvera's SharePoint Farm Reporter", PRODUCTSHORTNAME, Common.PRODUCTVERSIONNO, reportFileName, attachmentExportPath, errorLogFileName, isEvalVersion, evalExportRecordCount, smtpServerName, sender)
            mailer.AddReportHeader("Server Name", serverName)
            mailer.AddReportHeader("Report Category", reportNewClassifyCategory)
            mailer.AddReportHeader("Report Name", reportName)
            mailer.AddReportHeader("Scope", reportScope)
            mailer.AddReportHeader("URL", reportURL)
            mailer.AddReportHeader("Number of Records", CStr(recordCount))
            If (String.Equals(reportCategory, "List", System.StringComparison.InvariantCultureIgnoreCase)) Then
                If (customReportName = "List Item Metadata") Then
                    mailer.AddReportHeader("Metadata Settings", metadataSetting)
                    Dim culture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
                    Dim myTI As System.Globalization.TextInfo = culture.TextInfo
                    ' ToTitleCase capitalizes each word's first letter in the thread's culture,
                    ' "all items" becoming "All Items"; words already in capitals stay as they
                    ' are.
                    mailer.AddReportHeader("Name", myTI.ToTitleCase(viewName))
                End If
            End If
            If customReportName = "Effective Permissions of sites" Or customReportName = "Effective Permissions of lists" Or customReportName = "Effective Permissions of list items" Then
                mailer.AddReportHeader("Accounts", userName)
            End If
            If (reportCriteria <> "") Then
                mailer.AddReportHeader("Criteria", reportCriteria)
            End If
            If (reportListTemplate <> "") Then
                mailer.AddReportHeader("List Template", reportListTemplate)
            End If

            If CommonFunctions.DoesReportHaveNDaysOption(NdaysReportName) = True Then
                ' "Last N Days" with 7 gives "Last 7 days"; "Custom Date" gives "Between" and the
                ' two dates' Date values in their default string form; any other value is shown as
                ' it stands.
                If collectDataFor = "Last N Days" Then
                    mailer.AddReportHeader("Date range", "Last " & reportForNDays & " days")
                ElseIf collectDataFor = "Last N Weeks" Then
                    mailer.AddReportHeader("Date range", "Last " & reportForNDays & " Weeks")
                ElseIf collectDataFor = "Last N Months" Then
                    mailer.AddReportHeader("Date range", "Last " & reportForNDays & " Months")
                ElseIf collectDataFor = "Custom Date" Then
                    mailer.AddReportHeader("Date range", "Between " & reportStartingDate.Date & " and " & reportEndingDate.Date)
                Else
                    mailer.AddReportHeader("Date range", collectDataFor)

                End If
            End If
            If isSchedule Then
                ' Schedule mode passes errorMessage and an empty final argument; dialog mode
                ' passes errorMessage as its last argument.
                mailStatus = mailer.SendMailInScheduleMode(recipients, subject, body, attachmentFormat, isZipNeeded, exportquery, authenticationMode, databaseName, sqlservername, sqluserName, sqluserPassword, errorMessage, "")
            Else
                mailStatus = mailer.ShowEmailDialog(exportquery, authenticationMode, databaseName, sqlservername, sqluserName, sqluserPassword, errorMessage)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmailUsingMailer()", ex.Message)
        Finally
            If Not mailer Is Nothing Then
                mailer = Nothing
            End If
        End Try
        Return mailStatus
    End Function


    ''' <summary>
    ''' Like SendEmailUsingMailer, but the headers come from headernameMask, one "Header: value"
    ''' line per header, whose placeholders such as &lt;Report Name&gt;, &lt;URL&gt;,
    ''' &lt;Criteria&gt; and &lt;Date range&gt; are replaced by this report's values. Criteria, list
    ''' template, date range and change-log time default to "Not applicable". An empty mask adds no
    ''' headers.
    ''' </summary>
    Public Function PRSendEmailUsingMailer(ByVal isSchedule As Boolean, ByVal errorLogFileName As String, ByVal isEvalVersion As Boolean, ByVal evalExportRecordCount As Integer, ByVal serverName As String, ByVal reportCategory As String, ByVal newClassifyreportCategory As String, ByVal reportName As String, ByVal reportFileName As String, ByVal reportScope As String, ByVal reportURL As String, ByVal reportCriteria As String, ByVal reportListTemplate As String, ByVal NdaysReportName As String, ByVal reportForNDays As Integer, ByVal collectDataFor As String, ByVal reportStartingDate As Date, ByVal reportEndingDate As Date, ByVal smtpServerName As String, ByVal sender As String, ByVal recipients As String, ByVal subject As String, ByVal body As String, ByVal attachmentFormat As String, ByVal attachmentExportPath As String, ByVal isZipNeeded As Boolean, ByVal headernameMask As String, ByVal recordcount As Integer, ByVal exportquery As String, ByVal authenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal databaseName As String, ByVal sqlservername As String, ByVal sqluserName As String, ByVal sqluserPassword As String, Optional ByVal errorMessage As String = "", Optional ByVal customReportName As String = "", Optional ByVal metadataSettings As String = "", Optional ByVal name As String = "", Optional ByVal userName As String = "") As EmailStatus
        Dim criteria As String
        Dim listTemplate As String
        Dim dateTimeRange As String
        Dim changelogtime As String
        Dim metadataSetting As String
        Dim viewname As String
        Dim mailer As Pelvera.DirectoryServices.Mailer = Nothing
        Dim mailStatus As EmailStatus
        Try
            mailer = New Pelvera.DirectoryServices.Mailer("Pelvera's SharePoint Farm Reporter", PRODUCTSHORTNAME, Common.PRODUCTVERSIONNO, reportFileName, attachmentExportPath, errorLogFileName, isEvalVersion, evalExportRecordCount, smtpServerName, sender)
            criteria = ""
            listTemplate = ""
            dateTimeRange = ""
            changelogtime = ""
            metadataSetting = ""
            viewname = ""
            If (String.Equals(reportCategory, "List", System.StringComparison.InvariantCultureIgnoreCase)) Then
                If (customReportName = "List Item Metadata") Then
                    metadataSetting = metadataSettings
                    Dim culture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
                    Dim myTI As System.Globalization.TextInfo = culture.TextInfo
                    viewname = myTI.ToTitleCase(name)
                End If
            End If

            If (reportCriteria <> "") Then
                criteria = reportCriteria
            Else
                criteria = "Not applicable"
            End If
            If (reportListTemplate <> "") Then
                listTemplate = reportListTemplate
            Else
                listTemplate = "Not applicable"
            End If
            ' Here a custom range is recognised by the text "Custom"; any other value, "Custom
            ' Date" included, is shown as it stands. Change-log based reports get
            ' ChangeLogReportsDataAvailableSinceDate as their change-log time.
            If CommonFunctions.DoesReportHaveNDaysOption(NdaysReportName) = True Then
                If collectDataFor = "Last N Days" Then
                    dateTimeRange = "Last " & reportForNDays & " days"
                ElseIf collectDataFor = "Last N Weeks" Then
                    dateTimeRange = "Last " & reportForNDays & " Weeks"
                ElseIf collectDataFor = "Last N Months" Then
                    dateTimeRange = "Last " & reportForNDays & " Months"
                ElseIf collectDataFor = "Custom" Then
                    dateTimeRange = "Between " & reportStartingDate.Date & " and " & reportEndingDate.Date
                Else
                    dateTimeRange = collectDataFor

                End If

                If CommonFunctions.IsChangeLogBasedReport(NdaysReportName) Then
                    changelogtime = ChangeLogReportsDataAvailableSinceDate.ToString
                Else
                    changelogtime = "Not applicable"
                End If
            Else

                dateTimeRange = "Not applicable"
                changelogtime = "Not applicable"
            End If

            Dim strArray As String()
            Dim counter As Integer
            If (headernameMask <> "") Then
                strArray = headernameMask.Split(vbCrLf)
                For counter = 0 To strArray.Length - 1
                    strArray(counter) = strArray(counter).Trim()
                    Dim temp As String()
                    ' Each line is cut at ": " and only the first two pieces are used, so "URL:
                    ' <URL>" gives the header "URL" with the report URL, and text after a second
                    ' ": " is dropped. A line without ": " has no temp(1); the exception ends the
                    ' method through the Catch before anything is sent, returning the unassigned
                    ' status 0, Success.
                    temp = strArray(counter).Split(New [String]() {": "}, StringSplitOptions.None)
                    Dim header As String = temp(0)
                    Dim headerData As String = temp(1)
                    headerData = headerData.Replace("<Report Category>", newClassifyreportCategory)
                    headerData = headerData.Replace("<Report Name>", reportName)
                    headerData = headerData.Replace("<Scope>", reportScope)
                    headerData = headerData.Replace("<URL>", reportURL)
                    headerData = headerData.Replace("<List Template>", listTemplate)
                    headerData = headerData.Replace("<Criteria>", criteria)
                    headerData = headerData.Replace("<Date range>", dateTimeRange)
                    headerData = headerData.Replace("<Number of records>", recordcount.ToString)
                    headerData = headerData.Replace("<Metadata Settings>", metadataSetting)
                    headerData = headerData.Replace("<Name>", viewname)
                    headerData = headerData.Replace("<Accounts>", userName)
                    mailer.AddReportHeader(header, headerData)
                Next
            End If
            If isSchedule Then

                mailStatus = mailer.SendMailInScheduleMode(recipients, subject, body, attachmentFormat, isZipNeeded, exportquery, authenticationMode, databaseName, sqlservername, sqluserName, sqluserPassword, errorMessage, "")
            Else
                ' The dialog call gets an empty error message here rather than errorMessage.
                mailStatus = mailer.ShowEmailDialog(exportquery, authenticationMode, databaseName, sqlservername, sqluserName, sqluserPassword, "")
            End If
        Catch ex As Exception
            ' Logged under the SendEmailUsingMailer() name.
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "SendEmailUsingMailer()", ex.Message)
        Finally
            If Not mailer Is Nothing Then
                mailer = Nothing
            End If
        End Try
        Return mailStatus
    End Function

#End Region

    ''' <summary>
    ''' Returns True when taskName equals, ignoring case, a report name in any of the six report
    ''' categories, checked in order up to the first match; otherwise it reaches the end and returns
    ''' the default False.
    ''' </summary>
    Function IsNameAsReportName(ByVal taskName As String) As Boolean
        Dim reportList As String = ""
        reportList = DataTableOperations.GetReports("CONFIGURATION REPORTS")
        If IsSearchItemInAllReportNamesList(reportList, taskName) Then
            Return True
        End If
        reportList = DataTableOperations.GetReports("SECURITY REPORTS")
        If IsSearchItemInAllReportNamesList(reportList, taskName) Then
            Return True
        End If
        reportList = DataTableOperations.GetReports("AUDIT AND COMPLIANCE REPORTS")
        If IsSearchItemInAllReportNamesList(reportList, taskName) Then
            Return True
        End If

        reportList = DataTableOperations.GetReports("USAGE REPORTS")
        If IsSearchItemInAllReportNamesList(reportList, taskName) Then
            Return True
        End If
        reportList = DataTableOperations.GetReports("POLICY REPORTS")
        If IsSearchItemInAllReportNamesList(reportList, taskName) Then
            Return True
        End If
        reportList = DataTableOperations.GetReports("INVENTORY REPORTS")
        If IsSearchItemInAllReportNamesList(reportList, taskName) Then
            Return True
        End If

    End Function


    ''' <summary>
    ''' Splits the ";"-separated list and compares each entry with searchForItem, ignoring case
    ''' under the invariant culture. An empty list, or no match, returns the default False.
    ''' </summary>
    Private Function IsSearchItemInAllReportNamesList(ByVal searchIn As String, ByVal searchForItem As String) As Boolean
        Dim index As Integer
        Dim list As Array
        If searchIn <> "" Then
            list = Split(searchIn, ";")
            If Not list Is Nothing Then
                Array.Sort(list)
                For index = 0 To UBound(list)
                    If [String].Equals(searchForItem, list(index), StringComparison.InvariantCultureIgnoreCase) Then
                        Return True
                    End If
                Next
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns True when task_Name contains a forbidden character: / \ : * ? " , &gt; | [ ] or '.
    ''' "a[b" gives True and "Daily" gives False. A Nothing name throws inside the Try, is logged,
    ''' and the function returns False.
    ''' </summary>
    Public Function IsValidTaskname1(ByVal task_Name As String) As Boolean
        Dim specialCharArray As String() = {"/", "\", ":", "*", "?", """", ",", ">", "|", "[", "]", "'"}
        Dim index As Integer = 0
        Dim isInvalidCharFound As Boolean = False
        Try

            For index = 0 To UBound(specialCharArray)
                If task_Name.Contains(specialCharArray(index)) Then
                    isInvalidCharFound = True
                    Exit For
                Else
                    isInvalidCharFound = False
                End If


            Next
            Return isInvalidCharFound
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "IsValidTaskname()", Err.Number.ToString, ex.Message & "-" & task_Name)
        End Try
    End Function

    ''' <summary>
    ''' Returns the name without leading and trailing spaces, " Daily " becoming "Daily"; each end
    ''' is trimmed only when it starts or ends with a space.
    ''' </summary>
    Public Function isTaskNameConatinsSpace(ByVal task_Name As String) As String
        Dim str As String = task_Name
        If str.StartsWith(" ") Then str = str.TrimStart(New Char() {CChar(" "), CChar("")})
        If str.EndsWith(" ") Then str = str.TrimEnd(New Char() {CChar(" "), CChar("")})
        Return str
    End Function

    ''' <summary>
    ''' Returns True when TaskProperties.xml in the settings folder has a row whose Task Name equals
    ''' task_Name. DataTableOperations.GetTaskPropertiesFields shapes the table before the read.
    ''' Quotes are doubled for the filter, and DataTable comparisons ignore case by default, so
    ''' "Daily" finds "daily". A missing file or table, or any error, gives False.
    ''' </summary>
    Public Function isTaskNameExistInFile(ByVal task_Name As String) As Boolean
        Dim ds As New DataSet
        Dim dt As New DataTable("TaskProperties")
        Dim dr As DataRow
        Dim Found As Boolean = False
        Try
            ds.Tables.Add(dt)
            DataTableOperations.GetTaskPropertiesFields(dt)
            If File.Exists(CommonAppDataPath & "\SharePoint Farm Reporter Settings\TaskProperties.xml") Then
                ds.ReadXml(CommonAppDataPath & "\SharePoint Farm Reporter Settings\TaskProperties.xml")
                dt = ds.Tables("TaskProperties")
                If dt Is Nothing Then Return False
                Dim rows As DataRow() = dt.Select("[Task Name]='" & If(task_Name, "").Replace("'", "''") & "'")
                If Not rows Is Nothing Then
                    If rows.Length > 0 Then
                        dr = rows(0)
                        Found = True
                    Else
                        Found = False
                    End If
                Else
                    Found = False
                End If
                dt = Nothing

            Else
                Found = False
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "isTaskNameAlreadyExistInFile()", ex.Message)
        End Try
        Return Found
    End Function

    ''' <summary>
    ''' Reads a directory object's details from the global catalog into the ByRef arguments. Without
    ''' isTraversal it finds a user by objectSid and reads display name, name, title and company;
    ''' with isTraversal it finds an object by sAMAccountName or name and reads first and last name,
    ''' department, office, display name and account type. Details still empty are filled by
    ''' GetADUserPropertiesUsingLDAP. errorFlag is set True only when the naming-context step fails
    ''' and is never cleared here.
    ''' </summary>
    Public Sub GetADUserProperties(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal spuserName As String, ByVal sidValue As String, ByRef fullName As String, ByRef name As String, ByRef designation As String, ByRef companyName As String, ByRef errorFlag As Boolean, Optional ByVal isTraversal As Boolean = False, Optional ByRef firstName As String = "", Optional ByRef lastName As String = "", Optional ByRef department As String = "", Optional ByRef office As String = "", Optional ByVal isSAMAccountRequired As Boolean = False, Optional ByRef accountType As String = "")
        Dim dirEnt As System.DirectoryServices.DirectoryEntry = Nothing
        Dim dirSearcher As System.DirectoryServices.DirectorySearcher = Nothing
        Dim adsPath As String = ""
        Dim namingContext As String = ""

        Dim findPropertiesFilter As String
        Dim propertiesToLoad As String() = Nothing

        findPropertiesFilter = Nothing

        If isTraversal Then
            propertiesToLoad = New String() {"name", "member", "sAMAccountName", "givenName", "sn", "department", "physicalDeliveryOfficeName", "displayName", "objectCategory"}
            If isSAMAccountRequired Then
                findPropertiesFilter = "(sAMAccountName=" & spuserName & ")"
            Else
                findPropertiesFilter = "(name=" & spuserName & ")"
            End If
        Else
            propertiesToLoad = New String() {"name", "displayName", "title", "company"}
            findPropertiesFilter = "(&(objectClass=user)(objectSid=" & sidValue & "))"
        End If

        'GC# retrieve DefaultNamingContext

        adsPath = "GC://" & GCName
        If GCName <> "" Then
            adsPath = adsPath & "/"
        End If

        adsPath = adsPath & "RootDSE"

        Try
            dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)

            If userName <> "" Then
                dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                dirEnt.Password = password
                dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
            End If
            'Naming context
            Try

                namingContext = dirEnt.Properties("DefaultNamingContext").Value.ToString


                adsPath = "GC://" & GCName
                If namingContext <> "" Then
                    If GCName <> "" Then
                        adsPath = adsPath & "/"
                    End If
                    adsPath = adsPath & namingContext
                End If
                dirEnt = Nothing
                Try
                    dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)
                    If userName <> "" Then
                        dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                        dirEnt.Password = password
                        dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
                    End If
                    Try
                        'find properties
                        dirSearcher = New System.DirectoryServices.DirectorySearcher(dirEnt, findPropertiesFilter, propertiesToLoad)
                        Try
                            Dim objSearchResult As System.DirectoryServices.SearchResultCollection = Nothing
                            Try
                                ' A failed search leaves objSearchResult as Nothing; the Count
                                ' below then throws and the enclosing handler logs it.
                                objSearchResult = dirSearcher.FindAll()
                            Catch ex As Exception

                            End Try
                            If objSearchResult.Count >= 1 Then
                                Try
                                    For Each searchres As System.DirectoryServices.SearchResult In objSearchResult
                                        Dim userEntry As System.DirectoryServices.DirectoryEntry
                                        'getting object directory entry of searched user
                                        userEntry = searchres.GetDirectoryEntry
                                        If isTraversal Then
                                            ' Value is an Object assigned into String arguments by
                                            ' late conversion; a missing attribute gives Nothing.
                                            firstName = userEntry.Properties("givenName").Value
                                            lastName = userEntry.Properties("sn").Value
                                            department = userEntry.Properties("department").Value
                                            office = userEntry.Properties("physicalDeliveryOfficeName").Value
                                            fullName = userEntry.Properties("displayName").Value

                                            accountType = userEntry.Properties("objectCategory").Value
                                            If accountType <> "" Then
                                                ' Keeps the first component of the objectCategory
                                                ' DN: "CN=Person,CN=Schema,..." gives "CN=Person",
                                                ' mapped to "Person"; "CN=Group" maps to
                                                ' "DomainGroup"; other categories keep their "CN="
                                                ' text.
                                                accountType = accountType.Substring(0, accountType.IndexOf(","))
                                                If accountType = "CN=Group" Then
                                                    accountType = "DomainGroup"
                                                ElseIf accountType = "CN=Person" Then
                                                    accountType = "Person"
                                                End If
                                            End If

                                            If fullName = "" Or department = "" Or office = "" Or firstName = "" Or lastName = "" Or accountType = "" Then
                                                ' The fallback searches by sAMAccountName even when
                                                ' this call searched by name, because it passes
                                                ' isSAMAccountRequired True.
                                                GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName:=fullName, _
                                                                               name:=name, designation:=designation, companyName:=companyName, isTraversal:=True, department:=department, _
                                                                               office:=office, firstName:=firstName, lastName:=lastName, isSAMAccountRequired:=True, accountType:=accountType)
                                            End If
                                        Else
                                            fullName = userEntry.Properties("displayName").Value
                                            name = userEntry.Properties("name").Value
                                            designation = userEntry.Properties("title").Value

                                            companyName = userEntry.Properties("company").Value

                                            If fullName = "" Or name = "" Or designation = "" Or companyName = "" Then
                                                ' isTraversal is False here, so the fallback
                                                ' searches by objectSid and the isSAMAccountRequired
                                                ' value it gets has no effect.
                                                GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName, name, designation, companyName, False, department, office, firstName, lastName, True, "")
                                            End If
                                        End If

                                        userEntry = Nothing
                                    Next
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserProperties()", "Error while retrieving properties", ex.Message, spuserName)

                                End Try
                            Else
                                ' No object matched; the LDAP lookup is still tried whenever a
                                ' detail is empty.
                                If isTraversal Then
                                    If fullName = "" Or name = "" Or designation = "" Or companyName = "" Or department = "" Or office = "" Or firstName = "" Or lastName = "" Then
                                        GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName, name, designation, companyName, isTraversal:=True, department:=department, _
                                                                     office:=office, firstName:=firstName, lastName:=lastName, isSAMAccountRequired:=True, accountType:=accountType)

                                    End If
                                Else
                                    If fullName = "" Or name = "" Or designation = "" Or companyName = "" Then
                                        GetADUserPropertiesUsingLDAP(GCName, userName, password, spuserName, sidValue, fullName, name, designation, companyName)
                                    End If
                                End If
                            End If
                            objSearchResult.Dispose()
                            objSearchResult = Nothing
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserProperties()", "Error in find of ads path to retrieve properties", ex.Message, adsPath)
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserProperties()", "Error in search of ads path to retrieve properties", ex.Message, adsPath)
                    End Try
                    dirSearcher = Nothing
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserProperties()", "Error in binding to ads path to retrieve properties", ex.Message, adsPath)

                End Try
                dirEnt = Nothing

            Catch ex As Exception

                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserProperties()", "Error in retrieving naming context", ex.Message, adsPath)
                errorFlag = True
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserProperties()", "Error in binding to ads path to retrieve naming context", ex.Message, adsPath)
        End Try

        dirEnt = Nothing
    End Sub


    Public Sub GetADUserPropertiesUsingLDAP(ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal spuserName As String, ByVal sidValue As String, ByRef fullname As String, ByRef name As String, ByRef designation As String, ByRef companyname As String, Optional ByVal isTraversal As Boolean = False, Optional ByRef department As String = "", Optional ByRef office As String = "", Optional ByRef firstName As String = "", Optional ByRef lastName As String = "", Optional ByVal isSAMAccountRequired As Boolean = False, Optional ByRef accountType As String = "")
        Dim dirEnt As System.DirectoryServices.DirectoryEntry = Nothing
        Dim dirSearcher As System.DirectoryServices.DirectorySearcher = Nothing
        Dim adsPath As String = String.Empty
        Dim namingContext As String = ""
        Dim findPropertiesFilter As String = ""
        Dim propertiesToLoad As String() = Nothing

        If isTraversal Then
            propertiesToLoad = New String() {"name", "member", "sAMAccountName", "givenName", "sn", "department", "physicalDeliveryOfficeName", "objectCategory", "displayName"}
            If isSAMAccountRequired Then
                findPropertiesFilter = "(sAMAccountName=" & spuserName & ")"
            Else
                findPropertiesFilter = "(name=" & spuserName & ")"
            End If
        Else
            propertiesToLoad = New String() {"name", "displayName", "title", "company"}

            findPropertiesFilter = "(&(objectClass=user)(objectSid=" & sidValue & "))"
        End If
        'GC# retrieve DefaultNamingContext

        adsPath = "GC://" & GCName
        If GCName <> "" Then
            adsPath = adsPath & "/"
        End If

        adsPath = adsPath & "RootDSE"
        Try
            dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)

            If userName <> "" Then
                dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                dirEnt.Password = password
                dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
            End If
            'Naming context
            Try
                namingContext = dirEnt.Properties("DefaultNamingContext").Value.ToString
                adsPath = "LDAP://" & GCName
                If namingContext <> "" Then
                    If GCName <> "" Then
                        adsPath = adsPath & "/"
                    End If
                    adsPath = adsPath & namingContext
                End If
                dirEnt = Nothing
                Try
                    dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)
                    If userName <> "" Then
                        dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                        dirEnt.Password = password
                        dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
                    End If
                    Try
                        'find properties
                        dirSearcher = New System.DirectoryServices.DirectorySearcher(dirEnt, findPropertiesFilter, propertiesToLoad)
                        Try
                            Dim objSearchResult As System.DirectoryServices.SearchResultCollection = Nothing
                            Try
                                objSearchResult = dirSearcher.FindAll()
                            Catch ex As Exception

                            End Try

                            If objSearchResult.Count >= 1 Then
                                Try
                                    For Each searchres As System.DirectoryServices.SearchResult In objSearchResult
                                        Dim userEntry As System.DirectoryServices.DirectoryEntry
                                        'getting object directory entry of searched user
                                        userEntry = searchres.GetDirectoryEntry

                                        If isTraversal Then
                                            If firstName = "" Then
                                                firstName = userEntry.Properties("givenName").Value
                                            End If
                                            If lastName = "" Then
                                                lastName = userEntry.Properties("sn").Value
                                            End If
                                            If department = "" Then
                                                department = userEntry.Properties("department").Value
                                            End If
                                            If office = "" Then
                                                office = userEntry.Properties("physicalDeliveryOfficeName").Value
                                            End If
                                            If fullname = "" Then
                                                fullname = userEntry.Properties("displayName").Value
                                            End If


                                            If accountType = "" Then
                                                accountType = userEntry.Properties("objectCategory").Value
                                                If accountType <> "" Then
                                                    ' An objectCategory without a comma makes IndexOf
                                                    ' return -1 and the Substring throw; the handler
                                                    ' around the loop logs it.
                                                    accountType = accountType.Substring(0, accountType.IndexOf(","))
                                                    If accountType = "CN=Group" Then
                                                        accountType = "DomainGroup"
                                                    ElseIf accountType = "CN=Person" Then
                                                        accountType = "Person"
                                                    End If
                                                End If

                                            End If
                                        Else
                                            If fullname = "" Then
                                                fullname = userEntry.Properties("displayName").Value
                                            End If

                                            If name = "" Then
                                                name = userEntry.Properties("name").Value
                                            End If
                                            If designation = "" Then
                                                designation = userEntry.Properties("title").Value
                                            End If

                                            If companyname = "" Then
                                                companyname = userEntry.Properties("company").Value
                                            End If

                                        End If
                                    Next
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserPropertiesUsingLDAP()", "Error while retrieving properties", ex.Message, spuserName)
                                End Try
                            End If
                            objSearchResult.Dispose()
                            objSearchResult = Nothing
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserPropertiesUsingLDAP()", "Error in find of ads path to retrieve properties", ex.Message, adsPath)
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserPropertiesUsingLDAP()", "Error in search of ads path to retrieve properties", ex.Message, adsPath)
                    End Try
                    dirSearcher = Nothing
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserPropertiesUsingLDAP()", "Error in binding to ads path to retrieve properties", ex.Message, adsPath)
                End Try
                dirEnt = Nothing
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserPropertiesUsingLDAP()", "Error in retrieving naming context", ex.Message, adsPath)
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "GetADUserPropertiesUsingLDAP()", "Error in binding to ads path to retrieve naming context", ex.Message, adsPath)
        End Try
        dirEnt = Nothing
    End Sub


    ''' <summary>
    ''' Returns True when the RootDSE of the given global catalog, or of the serverless path for an
    ''' empty name, can be read with the given credentials. DirectoryEntry binds lazily, so reading
    ''' DefaultNamingContext is the step that contacts the server and checks the account; a failure
    ''' is logged with callingFunction and returns False. An earlier error is logged and returns the
    ''' default False.
    ''' </summary>
    Public Function IsDirectoryServiceNamingContextValid(ByVal gcname As String, ByVal userName As String, ByVal password As String, ByVal callingFunction As String) As Boolean
        Dim adsPath As String
        Dim dirEnt As System.DirectoryServices.DirectoryEntry
        Dim namingContext As String
        Try
            adsPath = ""
            dirEnt = Nothing
            namingContext = ""

            adsPath = "GC://" & gcname
            If gcname <> "" Then
                adsPath = adsPath & "/"
            End If

            adsPath = adsPath & "RootDSE"
            dirEnt = New System.DirectoryServices.DirectoryEntry(adsPath)

            If userName <> "" Then
                dirEnt.Username = CommonFunctions.GetUserNameinADORNTFormat(Common.ADUserNameFormat, userName)
                dirEnt.Password = password
                dirEnt.AuthenticationType = System.DirectoryServices.AuthenticationTypes.Secure
            End If
            'Naming context
            Try
                namingContext = dirEnt.Properties("DefaultNamingContext").Value.ToString
                Return True
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "IsDirectoryServiceNamingContextValid()", "Error in retrieving naming context", ex.Message, adsPath & " - Calling Function - " & callingFunction)
                Return False
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog(s_SOURCENAME, "IsDirectoryServiceNamingContextValid()", ex.Message)
        End Try
    End Function
End Module
