/*
 * Creates or updates a named profile from the command line and reports the outcome through the
 * process exit code. RunProfileCommand first sets the shared paths and application info in Common.
 * It then sets up the error log writer under the data path read from configuration. Next it checks
 * whether the profile exists to choose between adding and updating it. Every outcome, including
 * exceptions, is written to the active error log writer rather than to the console.
 */
namespace SharePointFarmReporterProfileManager
{
    using System;
    using System.Collections;
    using Pelvera.PELMEDOR;
    using Pelvera.Office.Application.Logging;
    using Microsoft.VisualBasic.CompilerServices;
    using System.Windows.Forms;
    using System.IO;

    [StandardModule]
    internal sealed class Program
    {
        /// <summary>
        /// Set by CreateErrorLogFile; the logging calls in this class go through
        /// ErrorLog.ActiveErrorLogWriter instead of this field.
        /// </summary>
        public static IErrorLogWriter ErrorLogWriter;

        public static void Main()
        {
            // Main only delegates; the result is reported through Environment.ExitCode, not
            // through a return value.
            RunProfileCommand();
        }

        /// <summary>
        /// Entry routine. The exit code is 1 on success (created or updated) and 0 on a wrong
        /// argument count, a failed add or update, or any exception.
        /// </summary>
        [STAThread]
        public static void RunProfileCommand()
        {
            // These assignments depend on their order: the configuration file path is built from
            // CommonApplicationPath, and the log folder passed to CreateErrorLogFile is built from
            // the CommonAppDataPath that RetrieveDataFromConfiguration returns.
            Pelvera.PELMEDOR.Common.ProgramFilesPath = Application.StartupPath;
            Pelvera.PELMEDOR.Common.CommonApplicationPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\\SharePoint Farm Reporter");
            Pelvera.PELMEDOR.Common.ConfigurationFilePath = Path.Combine(Common.CommonApplicationPath, "SharePoint Farm Reporter Configuration.xml");
            Pelvera.PELMEDOR.Common.CommonAppDataPath = Pelvera.PELMEDOR.Common.RetrieveDataFromConfiguration();
            Pelvera.PELMEDOR.Common.InitializeApplicationInfo();
            CreateErrorLogFile(Common.CommonAppDataPath + @"\Log");
            // Starts at 0 and is set to 1 only after AddProfile or UpdateProfile returns true.
            int exitCode = 0;

            try
            {
                string[] args;

                string profileDetails, profileName;
                // GetCommandLineArgs puts the executable path at index 0, so a length of 3 means
                // exactly two user arguments; for example, Manager.exe Farm1 "details" yields
                // args[1] = Farm1 and args[2] = details.
                args = Environment.GetCommandLineArgs();

                if (args.Length == 3)
                {
                    profileName = args[1];
                    profileDetails = args[2];

                    // The negation combined with == true reads as "profile does not exist",
                    // sending new names to AddProfile and known names to UpdateProfile.
                    if (!ProfileManagerClass.IsProfileExists(profileName) == true)
                    {
                        if (ProfileManagerClass.AddProfile(profileName, profileDetails))
                        {
                            exitCode = 1;
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter ProfileManager", "Main", "Profile created successfully", profileName);
                        }
                        else
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter ProfileManager", "Main", "Error in creating profile", "End");
                        }
                    }
                    else
                    {
                        // An existing profile reports success only when UpdateProfile succeeds.
                        if (ProfileManagerClass.UpdateProfile(profileName, profileDetails))
                        {
                            exitCode = 1;
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter ProfileManager", "Main", "Profile already exists", "End");
                        }
                        else
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter ProfileManager", "Main", "Error in updating profile", "End");
                        }
                    }
                }
                else
                {
                    // Logs the raw count including the executable path, so a call with one user
                    // argument is logged as 2.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter ProfileManager", "Main", "Arguments is not equal to three", args.Length);
                }
            }
            catch (Exception ex)
            {
                // SetProjectError and ClearProjectError record the exception in the Visual Basic
                // Err state and reset it once the message is logged; exitCode keeps whatever value
                // it had when the exception was thrown.
                ProjectData.SetProjectError(ex);
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter ProfileManager", "Main", "In exception handler", ex.Message);
                ProjectData.ClearProjectError();
            }

            // Because Main returns void, the value assigned here becomes the process exit code
            // when Main returns.
            Environment.ExitCode = exitCode;
        }

        /// <summary>
        /// Builds the error log writer, fills in the product name, version, signaling gateway and a
        /// SharePoint version header, and points it at logPath. The result is true whether or not
        /// an exception was caught.
        /// </summary>
        public static bool CreateErrorLogFile(string logPath)
        {
            try
            {
                ArrayList logHeaders = new ArrayList();
                ErrorLogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.ApplicationNameLogFile);
                ErrorLogWriter.ProductName = "SharePointFarmReporter";
                ErrorLogWriter.ProductLongName = Common.Product._fullName;
                ErrorLogWriter.ProductVersion = Common.Product._version;
                ErrorLogWriter.GatewaySignalName = "SharePoint Farm Reporter Product Log Gateway";
                ErrorLogWriter.EnableSignaling = true;
                logHeaders.Add(new LogHeader("Version of SharePoint service", Common.GetSharePointVersion()));
                ErrorLogWriter.LogHeaders = logHeaders;
                ErrorLogWriter.ErrorLogPath = logPath;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // A failure here is reported through ActiveErrorLogWriter, which is separate from
                // the ErrorLogWriter field; that field may be left partly configured.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePoint Farm Reporter ProfileManager", "CreateErrorLogFile()", ex.Message + "- Log file creation");
                ProjectData.ClearProjectError();
            }
            return true;
        }
    }
}
