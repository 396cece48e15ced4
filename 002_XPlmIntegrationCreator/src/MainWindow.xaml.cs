/*
 * Builds integrations from zipped sources in the integrationSources folder under the XPLM root
 * directory. On Create, a background task runs Creat. Creat checks elevation and picks a config
 * XML, then reads debug switches and checks build prerequisites, which collects placeholder
 * values. It then extracts the configured zip packages into a temporary working folder, runs each
 * project's build command as a batch file, copies the results into the root directory and can copy
 * them to a user-chosen overlay folder. The check methods fill the shared variables dictionary,
 * which ReplaceVariables later substitutes into build commands and copy lists. ShowError with
 * cancelExecution true throws CancelException, so any failing step ends the run after its message
 * has been shown.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Principal;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using com.xplm.XPlmDotNetDialogs.UserControls;
using Ionic.Zip;
using Microsoft.Win32;
using XPlmComConnector;
using XPlmComDataTypes;
using XPlmDialogs;
using MessageBoxButton = XPlmDialogs.MessageBoxButton;

namespace XPlmIntegrationCreator
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        private const int REGDB_E_CLASSNOTREG = -2147221164;
        /// <summary>
        /// Name of the subkey under SOFTWARE\Classes\AppID whose default value CheckCameo and
        /// CheckCreo read; that value names the HKLM SOFTWARE subkey under which the installation
        /// parameters are looked up.
        /// </summary>
        private const string ourCompanyGuid = "{00C5925B-AB63-4D19-89B6-2483E1DD6824}";

        /// <summary>
        /// Supplies the root directory, the XML configuration access (GetXmlParameterList3) and the
        /// ICR_* properties read by SetDebugConditions.
        /// </summary>
        private readonly IXPlmUtilities xplmUtil;
        /// <summary>
        /// Window title and heading; the version part is the assembly version of this program, e.g.
        /// "V.1.2.0.0 R".
        /// </summary>
        private readonly string title = $"XPLM Integration Creator | V.{Assembly.GetAssembly(typeof(MainWindow)).GetName().Version} R";
        private readonly string xplmRootDir;
        private readonly string sourcesDir;
        /// <summary>
        /// Fixed folder in the user's temp path, so every run extracts into and deletes the same
        /// folder; ExtractPackages puts one subfolder per zip package here.
        /// </summary>
        private readonly string workingDir;
        /// <summary>
        /// Single batch file reused by every RunCommand call; it is rewritten for each command.
        /// </summary>
        private readonly string commandFile;
        /// <summary>
        /// Placeholder-to-value map, for example "#javaHome#" to a JDK folder. It is filled by the
        /// Check* methods and ReadSourcesVariables and applied by ReplaceVariables. It is cleared
        /// only at the start of CheckBuildConditions, so its keys must not repeat within one run.
        /// </summary>
        private readonly Dictionary<string, string> variables;

        private const string integrationSources = "integrationSources";
        private const string visualStudioVarsSubPath = "\\VC\\Auxiliary\\Build\\vcvars64.bat";
        private const string buildToolsVarsSubPath = "\\Common7\\Tools\\VsDevCmd.bat";
        /// <summary>
        /// Used only as the name of the working folder inside the temp path.
        /// </summary>
        private const string guid = "FD200575-303E-42DF-8208-8209754691D3";

        /// <summary>
        /// Characters with special meaning in a batch file; user input that gets pasted into a
        /// command (license server, Cameo version) is rejected if it contains any of them.
        /// </summary>
        private static readonly char[] commandSpecialChars = { '"', '&', '|', '<', '>', '^', '%', '\r', '\n' };

        private IntPtr hWnd;
        private string xmlFile;
        /// <summary>
        /// Parsed "Parameter" node of the chosen XML file; it stays null until SetConfig succeeds,
        /// which is why the readers use null-conditional access.
        /// </summary>
        private IParameterList config;

        /// <summary>
        /// Separates entries in list values such as FileCopy ("a,b;c,d") and MSBuildVersions
        /// ("2022;2019").
        /// </summary>
        private const char fileSeparator = ';';
        /// <summary>
        /// Separates source and target inside one FileCopy entry; MSBuildVersions also accepts it
        /// as a list separator.
        /// </summary>
        private const char pathSeparator = ',';

        /// <summary>
        /// Debug switches, set by SetDebugConditions, that let single steps of Creat be skipped or
        /// keep temporary files for inspection.
        /// </summary>
        private bool checkBuildConditionsDisabled;
        private bool extractPackagesDisabled;
        private bool buildProjectsDisabled;
        private bool deleteCommandFileDisabled;
        private bool deleteWorkDirDisabled;
        private bool exitDisabled;

        public MainWindow()
        {
            // The COM utilities object must exist before the root directory and properties can be
            // read, so it is created first.
            xplmUtil = new CXPlmUtilitiesClass();
            xplmRootDir = xplmUtil.GetRootDir();
            sourcesDir = Path.Combine(xplmRootDir, integrationSources);
            workingDir = Path.Combine(Path.GetTempPath(), guid);
            commandFile = Path.Combine(workingDir, "command.bat");
            variables = new Dictionary<string, string>();

            // The WNDICON resource is expected to be an Image control; its Source becomes the
            // window icon.
            Icon = ((Image)TryFindResource("WNDICON")).Source;
            Title = title;

            Closed += MainWindow_Closed;
            ContentRendered += MainWindow_ContentRendered;

            // SetDebugConditions runs here while config is still null, so only the xplmUtil
            // properties set the debug flags at startup; Creat calls it again after SetConfig so
            // that the DEBUG structure of the chosen XML can override them.
            xplmUtil.ReadXmlConfigurationFiles();
            SetDebugConditions();

            InitializeComponent();
        }

        private void MainWindow_ContentRendered(object sender, EventArgs e)
        {
            // The native handle exists only once the window has been shown; it is stored for use
            // as the owner of every message and input box.
            hWnd = new WindowInteropHelper(this).Handle;
            Heading.Content = title;
            TitleIcon.Source = ((Image)this.TryFindResource("WNDICON")).Source;
        }
        private void MainWindow_Closed(object sender, System.EventArgs e)
        {
            // Removes the temporary extraction folder when the window is closed, unless
            // DisableDeleteWorkDir is set.
            DeleteWorkingDir();
        }
        private void Close_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
        private async void Create_Click(object sender, RoutedEventArgs e)
        {
            // The button is hidden while the task runs, so a second run cannot start in parallel
            // on the same working folder and command file.
            createButton.Visibility = Visibility.Hidden;
            progressBar.Visibility = Visibility.Visible;
            // Creat runs on a thread-pool thread, so everything it does to the UI goes through
            // Dispatcher.Invoke. When Creat reaches Exit without the debug switch, the process
            // ends here and the lines below do not run.
            await Task.Run(Creat);
            createButton.Visibility = Visibility.Visible;
            progressBar.Visibility = Visibility.Hidden;
        }
        /// <summary>
        /// Order matters: the working folder must exist before extraction, SetConfig must precede
        /// SetDebugConditions and the checks, CheckBuildConditions fills the variables used by the
        /// build, and ExtractPackages must precede ReadSourcesVariables and BuildProjects because
        /// both read from the extracted folders. The working folder is removed before
        /// CreateOverlay, which copies from the root directory.
        /// </summary>
        private void Creat()
        {
            try
            {
                SetStatus("Create...");
                CreateWorkingDir();
                CheckAdminPrivilege();
                CheckSourceFolderExistence();
                SetXmlFile();
                SetConfig();
                SetDebugConditions();
                CheckBuildConditions();
                ExtractPackages();
                ReadSourcesVariables();
                BuildProjects();
                DeleteWorkingDir();
                CreateOverlay();
                Exit();
            }
            catch (Exception e)
            {
                // CancelException comes from ShowError after its message has already been shown,
                // so it is ended silently; any other exception is shown with its full text.
                if (e is CancelException) return;
                ShowError(e.ToString(), false);
            }
            finally
            {
                // Runs on success, cancellation and unexpected errors, so the extracted sources
                // are removed in every case unless DisableDeleteWorkDir is set.
                DeleteWorkingDir();
                SetStatus("");
            }
        }

        private void CreateWorkingDir()
        {
            if (Directory.Exists(workingDir)) return;

            Directory.CreateDirectory(workingDir);
        }
        private void CheckAdminPrivilege()
        {
            // IsInRole(Administrator) is true only when the process token holds the administrators
            // group, which under UAC means the program was started elevated; it is needed because
            // results are copied into the root directory.
            bool isElevated;
            using (WindowsIdentity identity = WindowsIdentity.GetCurrent())
            {
                WindowsPrincipal principal = new WindowsPrincipal(identity);
                isElevated = principal.IsInRole(WindowsBuiltInRole.Administrator);
            }
            if (isElevated) return;

            ShowError($"The application was started without administrator privileges. Please restart the application with administrator privileges.", true);
        }
        private void CheckSourceFolderExistence()
        {
            if (Directory.Exists(sourcesDir)) return;

            ShowError($"No directory 'integrationSources' located in {xplmRootDir}. Nothing to create!", true);
        }
        private void SetXmlFile()
        {
            // Only the top level of integrationSources is searched.
            IEnumerable<string> xmlFiles = Directory.GetFiles(sourcesDir, "*.xml");

            // With no files, ShowError throws, so the Count check below is never reached on an
            // empty list.
            if (!xmlFiles.Any()) ShowError($"No xml files located in \"{sourcesDir}\". Nothing to create!", true);
            if (xmlFiles.Count() == 1)
            {
                xmlFile = xmlFiles.First();
                return;
            }

            // The selection dialog must run on the UI thread; SelectXmlFile writes the field
            // xmlFile, and the check below reads that result back on the worker thread.
            Dispatcher.Invoke(() => SelectXmlFile(xmlFiles));
            if (xmlFile == null) ShowError("No Xml-File selected.", true);
        }
        private void SelectXmlFile(IEnumerable<string> xmlFiles)
        {
            // The dialog is modal and returns the filled model; it has one radio button per XML
            // file plus OK and Cancel.
            XPlmMessageBoxModel messageBoxModel = new XPlmMessageBoxModel
            {
                Text = $"Please select the config xml file which should be used for creation.",
                Title = title,
                ButtonList = new List<MessageBoxButton>()
            };
            messageBoxModel.ButtonList.Add(new MessageBoxButton(
                id: "ok",
                caption: "OK",
                buttonColorStyle: XPlmMessageBox.buttonColorStyle.BUTTON_COLOR_STYLE_BLUE,
                standardCloseButton: true,
                isEnabled: true,
                isCancelButton: false
            ));
            messageBoxModel.ButtonList.Add(new MessageBoxButton(
                id: "cancel",
                caption: "Cancel",
                buttonColorStyle: XPlmMessageBox.buttonColorStyle.BUTTON_COLOR_STYLE_GREY,
                standardCloseButton: true,
                isEnabled: true,
                isCancelButton: true
            ));

            ComboRadioBox comboRadioBox = new ComboRadioBox(
                id: "",
                labelText: "",
                showType: XPlmMessageBox.comboRadioType.RADIOBOXES_AS_ROWS_WITH_OPTIONAL_LABELS,
                comboRadioBoxItemLists: new List<ComboRadioBoxItem>(),
                defaultItem: null,
                requiresSelection: true,
                isEnabled: true
            );
            // Each radio item's ID is the full path and its caption only the file name, so the
            // selection read back at the end is directly usable as xmlFile.
            foreach (string xmlFile in xmlFiles) comboRadioBox.ComboRadioBoxItemLists.Add(new ComboRadioBoxItem(xmlFile, Path.GetFileName(xmlFile), true, true));
            messageBoxModel.ComboRadioBoxList = new List<ComboRadioBox>();
            messageBoxModel.ComboRadioBoxList.Add(comboRadioBox);

            messageBoxModel = XPlmMessageBox.Show(messageBoxModel, XPlmMessageBox.PictureArt.XPLM_ART_QUESTION, this.hWnd);
            string selectedButtonId = messageBoxModel?.SelectedButton?.ID;
            string selectedComboBoxItemId = messageBoxModel?.ComboBoxSelection?.FirstOrDefault()?.ID;
            // Cancel, closing the box or an empty selection leaves xmlFile null, which SetXmlFile
            // turns into a cancelling error.
            xmlFile = selectedButtonId == "ok" ? selectedComboBoxItemId : null;
        }
        private void SetConfig()
        {
            try
            {
                // Any failure while reading the file is reported as a missing Parameter node,
                // whatever the actual cause.
                config = xplmUtil.GetXmlParameterList3(xmlFile, "Parameter", null);
            }
            catch (Exception)
            {
                ShowError($"No xml-node with name \"Parameter\" found in file {xmlFile}.", true);
            }
        }
        /// <summary>
        /// The six ICR_* properties are read first; if the config has a DEBUG structure, its fields
        /// replace all six values rather than being combined with them. Values count as true only
        /// for "true" or "1" (see StrToBool).
        /// </summary>
        private void SetDebugConditions()
        {
            checkBuildConditionsDisabled = StrToBool(xplmUtil.GetProperty("ICR_DisableCheckBuildConditions"));
            extractPackagesDisabled = StrToBool(xplmUtil.GetProperty("ICR_DisableExtractPackages"));
            buildProjectsDisabled = StrToBool(xplmUtil.GetProperty("ICR_DisableBuildProjects"));
            deleteCommandFileDisabled = StrToBool(xplmUtil.GetProperty("ICR_DisableDeleteCommandFile"));
            deleteWorkDirDisabled = StrToBool(xplmUtil.GetProperty("ICR_DisableDeleteWorkDir"));
            exitDisabled = StrToBool(xplmUtil.GetProperty("ICR_DisableExit"));

            // Null on the constructor call because config is not loaded yet, and null whenever the
            // XML has no DEBUG structure.
            IFieldCollection fieldCollection = config?.getStructure("DEBUG")?.FieldCollection;
            if (fieldCollection == null) return;

            checkBuildConditionsDisabled = StrToBool(fieldCollection.getItemByName2("DisableCheckBuildConditions"));
            extractPackagesDisabled = StrToBool(fieldCollection.getItemByName2("DisableExtractPackages"));
            buildProjectsDisabled = StrToBool(fieldCollection.getItemByName2("DisableBuildProjects"));
            deleteCommandFileDisabled = StrToBool(fieldCollection.getItemByName2("DisableDeleteCommandFile"));
            deleteWorkDirDisabled = StrToBool(fieldCollection.getItemByName2("DisableDeleteWorkDir"));
            exitDisabled = StrToBool(fieldCollection.getItemByName2("DisableExit"));
        }
        private void CheckBuildConditions()
        {
            // When the checks are skipped, variables is not cleared and keeps whatever an earlier
            // run in this window left in it.
            if (checkBuildConditionsDisabled) {
                return;
            }
            SetStatus("Check build conditions...");
            // Clearing is needed because the Check* methods use Add, which would throw on keys
            // left from a previous Create in the same session.
            variables.Clear();

            IFieldCollection buildConditions = config?.getStructure("BuildConditions")?.FieldCollection;
            // ShowError with true throws, so buildConditions is non-null on every line after this
            // one.
            if (buildConditions == null) ShowError("The structure BuildConditions is not set or empty in the config file.", true);

            string msBuildVersions = buildConditions.getItemByName2("MSBuildVersions");
            // Only a non-blank list triggers the check; a blank value means no #msBuildVars# or
            // #msBuildVersion# variables are set.
            if (!string.IsNullOrWhiteSpace(msBuildVersions)) CheckMSBuild(msBuildVersions);

            string checkJava = buildConditions.getItemByName2("CheckJava");
            if (StrToBool(checkJava)) CheckJava();

            string checkSolidWorks = buildConditions.getItemByName2("CheckSolidWorks");
            if (StrToBool(checkSolidWorks)) CheckSolidWorks();

            string checkPDMW = buildConditions.getItemByName2("CheckPDMW");
            if (StrToBool(checkPDMW)) CheckPDMW();

            string checkCameo = buildConditions.getItemByName2("CheckCameo");
            // CheckCameo and CheckCameo(true) can both run in one pass; they write the same two
            // keys, and the plugin variant's values win because it runs second.
            if (StrToBool(checkCameo)) CheckCameo(false);

            string checkCameoPlugin = buildConditions.getItemByName2("CheckCameoPlugin");
            if (StrToBool(checkCameoPlugin)) CheckCameo(true);

            string checkCreo = buildConditions.getItemByName2("CheckCreo");
            if (StrToBool(checkCreo)) CheckCreo();
        }
        /// <summary>
        /// Takes the first of the given Visual Studio versions (for example "2022;2019") that is
        /// installed with its x64 build environment, a full Visual Studio (vcvars64.bat) or the
        /// Build Tools (VsDevCmd.bat), and hands that batch file to the build commands as
        /// #msBuildVars# and its version as #msBuildVersion#.
        /// </summary>
        private void CheckMSBuild(string msBuildVersions)
        {
            string[] programFolders = { Environment.GetEnvironmentVariable("ProgramFiles"), Environment.GetEnvironmentVariable("ProgramFiles(x86)") };
            // Versions are tried in the given order, and within each version the 64-bit Program
            // Files folder is tried before the x86 one. For "2022;2019", every 2022 edition is
            // checked before any 2019 edition.
            foreach (string version in msBuildVersions.Split(new[] { fileSeparator, pathSeparator }, StringSplitOptions.RemoveEmptyEntries).Select(v => v.Trim()))
            {
                // Either variable can be missing on a system, so empty entries are dropped before
                // building paths.
                foreach (string programFolder in programFolders.Where(f => !string.IsNullOrEmpty(f)))
                {
                    string versionDir = Path.Combine(programFolder, "Microsoft Visual Studio", version);
                    if (!Directory.Exists(versionDir)) continue;
                    foreach (string editionDir in Directory.GetDirectories(versionDir))
                    {
                        // Within one edition folder vcvars64.bat is preferred, and VsDevCmd.bat is
                        // the fallback for an installation without it.
                        string varsFile = File.Exists(editionDir + visualStudioVarsSubPath) ? editionDir + visualStudioVarsSubPath : editionDir + buildToolsVarsSubPath;
                        if (!File.Exists(varsFile)) continue;
                        // The first edition with a usable batch file wins, and the method returns
                        // before ShowError is reached.
                        variables.Add("#msBuildVars#", varsFile);
                        variables.Add("#msBuildVersion#", version);
                        return;
                    }
                }
            }
            ShowError($"No Visual Studio or Build Tools of the version(s) {msBuildVersions} installed. Please install one of them first.", true);
        }
        /// <summary>
        /// Hands the JDK to the build commands as #javaHome#: JAVA_HOME, else the current JDK
        /// registered under SOFTWARE\JavaSoft\JDK.
        /// </summary>
        private void CheckJava()
        {
            string javaHome = Environment.GetEnvironmentVariable("JAVA_HOME");
            // The registry is consulted only when JAVA_HOME is unset or blank.
            if (string.IsNullOrWhiteSpace(javaHome))
            {
                // Registry.GetValue returns null when the key or value is missing, so the as-cast
                // yields null rather than throwing.
                string version = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\JavaSoft\JDK", "CurrentVersion", null) as string;
                javaHome = Registry.GetValue($@"HKEY_LOCAL_MACHINE\SOFTWARE\JavaSoft\JDK\{version}", "JavaHome", null) as string;
            }
            // A folder without bin\javac.exe, such as a runtime-only Java installation, is
            // rejected just like a missing one.
            if (string.IsNullOrWhiteSpace(javaHome) || !File.Exists(Path.Combine(javaHome, "bin\\javac.exe"))) ShowError($"No Java Development Kit installed. Please install a JDK first.", true);
            variables.Add("#javaHome#", javaHome);
        }
        private void CheckSolidWorks()
        {
            // GetUserInput never returns null: a cancelled input arrives as an empty string and
            // fails the length check.
            string version = Dispatcher.Invoke(() => { return GetUserInput("Please enter the SolidWorks version as 4 digit string e. g., 2021."); });
            // Both checks together require exactly four digits: "2021" passes, while "21" and
            // "20a1" stop the run.
            if (version?.Length != 4) ShowError($"The entered string '{version}' is not exactly 4 characters long.", true);
            if (!int.TryParse(version, out int _)) ShowError($"The entered string '{version}' is not a valid number e. g., 2021.", true);
            // The entered year selects the registry key, e.g. "2021" reads SolidWorks\SOLIDWORKS
            // 2021\Setup.
            string installDir = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\SolidWorks\SOLIDWORKS " + version + @"\Setup", "SolidWorks Folder", null) as string;
            if (installDir == null) ShowError($"No SolidWorks installed. Please install SolidWorks first.", true);
            String interopDir = installDir + @"api\redist\";
            variables.Add("#swInteropDir#", interopDir);
            variables.Add("#swVersion#", version);
            variables.Add("#swInstallDir#", installDir);
            // The example data is searched first under the public Documents folder for that
            // version and then under the installation folder; the folder found becomes
            // #swConstDir#.
            string docsInstallDir = Path.Combine(Environment.GetEnvironmentVariable("PUBLIC"), $@"Documents\SOLIDWORKS\SOLIDWORKS {version}\samples\appcomm\win32");
            if (!Directory.Exists(docsInstallDir))
            {
                docsInstallDir = Path.Combine(installDir, "samples\\appcomm\\win32");
                if (!Directory.Exists(docsInstallDir)) ShowError($"No SolidWorks example data installed. Please install this sub component first.\n\nInstallation directory: {installDir}\nExample data directory: {docsInstallDir}", true);
            }
            variables.Add("#swConstDir#", docsInstallDir);
            // CommonProgramW6432 is the 64-bit Common Files folder, which is read from the
            // environment here independent of the process bitness.
            string docMgrInstallDir = Path.Combine(Environment.GetEnvironmentVariable("CommonProgramW6432"), "SOLIDWORKS Shared");
            if (!Directory.Exists(docMgrInstallDir)) ShowError($"The SolidWorks Document Manager is not installed. Please install this sub component first.", true);
            variables.Add("#swDocMgrDir#", docMgrInstallDir);
        }
        private void CheckPDMW()
        {
            string version = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\SolidWorks\IM", "IMSchedulerVersion", null) as string;
            // The version is asked for only when the registry value is missing; otherwise it is
            // taken as is.
            if (version == null)
            {
                version = Dispatcher.Invoke(() => { return GetUserInput("Please enter the SolidWorks PDMW version as 4 digit string e. g., 2021."); });
                if (version?.Length != 4) ShowError($"The entered string '{version}' is not exactly 4 characters long.", true);
                if (!int.TryParse(version, out int _)) ShowError($"The entered string '{version}' is not a valid number e. g., 2021.", true);
            }
            // Only the first four characters are kept, e.g. "2021 SP3" becomes "2021". A registry
            // value shorter than four characters would make Substring throw, and Creat shows that
            // as an error.
            string pdmwVersion = version.Substring(0, 4);
            string installDir = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\SolidWorks\Applications\PDMWorks Enterprise", "Location", null) as string;
            if (installDir == null) ShowError($"No SolidWorks PDMW installed. Please install SolidWorks PDMW first.", true);
            variables.Add("#pdmwInstallDir#", installDir);
            variables.Add("#pdmwVersion#", pdmwVersion);
        }
        private void CheckCameo(bool checkPlugIn)
        {
            // The checkPlugIn flag selects which pair of registry names is read; the pairs are
            // used as they stand.
            string cameoKey = checkPlugIn ? "{5C570F61-228D-421F-8ABB-73A8BE84A6F9}" : "{15BA6CD1-EE93-4D9A-B8D7-161CA5712EEC}";
            string entryKey = checkPlugIn ? "{4C917C41-9586-4D8E-B8CD-3ACB58762F13}" : "{EF8A03A4-E5F0-4DB5-B1EA-E6D156AAB866}";
            // This is a two-step lookup: the default value of the AppID key names a subkey of
            // HKLM\SOFTWARE, and the install folder is stored under <that
            // subkey>\<cameoKey>\Parameter in the value named entryKey.
            RegistryKey appIdKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Classes\AppID\" + ourCompanyGuid);
            string appIdEntry = appIdKey?.GetValue("") as string;
            string installDir = Registry.GetValue($@"HKEY_LOCAL_MACHINE\SOFTWARE\{appIdEntry}\{cameoKey}\Parameter", entryKey, null) as string;
            if (string.IsNullOrWhiteSpace(installDir) || !Directory.Exists(installDir)) ShowError($"Cameo not installed or incorrect Cameo base directory selected during the XPlm Integration installation.", true);
            string version = Dispatcher.Invoke(() => { return GetUserInput("Please enter the Cameo version as 4 digit string e. g., 22R1."); });
            // The version is inserted into build commands, so batch special characters are
            // refused; an empty entry is still accepted.
            if (version != null && version.IndexOfAny(commandSpecialChars) >= 0) ShowError($"The entered string '{version}' contains invalid characters.", true);
            // The indexer is used instead of Add so that the second call (plugin check after base
            // check) overwrites the keys instead of throwing on duplicates.
            variables["#cameoInstallDir#"] = installDir;
            variables["#cameoVersion#"] = version;
        }
        private string GetCompareKeyDottedVersion(string v)
        {
            try
            {
                List<string> vparts = v.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries).ToList();
                while (vparts.Count < 4)
                {
                    vparts.Add("0");
                }
                return $"{int.Parse(vparts[0]):D8}.{int.Parse(vparts[1]):D8}.{int.Parse(vparts[2]):D8}.{int.Parse(vparts[3]):D8}";
            }
            catch (Exception)
            {
                // ignore
            }
            return v;
        }
        private void CheckCreo()
        {
            // This uses the same AppID indirection as CheckCameo; the value read is the connector
            // version that the installed Creo package was built for, and it selects both the
            // matching Creo version and the connector folder.
            string appIDGUID = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Classes\AppID\" + ourCompanyGuid)?.GetValue("") as string;
            string xplmConnectorVersion = Registry.GetValue($@"HKEY_LOCAL_MACHINE\SOFTWARE\{appIDGUID}\{{16FA0D4B-FF60-45DB-93C7-9B545BB5F424}}\Parameter", "{356CB68C-DF41-4B81-8AE0-65F06A6E34C1}", null) as string;
            if (string.IsNullOrWhiteSpace(xplmConnectorVersion))
            {
                ShowError($"The XPLM-CreoParametric-Package is not installed on this machine.", true);
            }

            // Keyed by GetCompareKeyDottedVersion so that the keys can later be sorted numerically
            // and the same version found in two registry branches is kept only once.
            Dictionary<string, PtcCreoIdent> unsortedPTCFoundProducts = new Dictionary<string, PtcCreoIdent>();

            // Both product-name spellings are searched, first in the 64-bit registry branch and
            // then in the Wow6432Node (32-bit) branch; Is64Bit records which branch a version came
            // from.
            RootKeyIdent[] ptcRootSearchKeys =
            {
                new RootKeyIdent { Key = "SOFTWARE\\PTC\\Creo Parametric", Is64Bit = true },
                new RootKeyIdent { Key = "SOFTWARE\\PTC\\PTC Creo Parametric", Is64Bit = true },
                new RootKeyIdent { Key = "SOFTWARE\\Wow6432Node\\PTC\\Creo Parametric", Is64Bit = false },
                new RootKeyIdent { Key = "SOFTWARE\\Wow6432Node\\PTC\\PTC Creo Parametric", Is64Bit = false },
            };

            foreach (RootKeyIdent root in ptcRootSearchKeys)
            {
                RegistryKey creoRootKey = Registry.LocalMachine.OpenSubKey(root.Key);
                if (creoRootKey != null)
                {
                    foreach (string subKeyName in creoRootKey.GetSubKeyNames())
                    {
                        if (Regex.IsMatch(subKeyName, @"^[0-9]+(\.[0-9]+)+$"))
                        {
                            RegistryKey subKey = creoRootKey.OpenSubKey(subKeyName);
                            if (subKey != null)
                            {
                                // Interpolating the value gives an empty string when
                                // CommonFilesLocation is missing, which is then shown as "n/a".
                                string location = $"{subKey.GetValue("CommonFilesLocation")}";
                                if (string.IsNullOrEmpty(location))
                                {
                                    location = "n/a";
                                }
                                string dictKey = GetCompareKeyDottedVersion(subKeyName);
                                // When the same version appears under several root keys, the first
                                // one in the ptcRootSearchKeys order is kept, so the 64-bit keys,
                                // which are listed first, take precedence.
                                if (!unsortedPTCFoundProducts.ContainsKey(dictKey))
                                {
                                    PtcCreoIdent p = new PtcCreoIdent
                                    {
                                        CommonFilesLocation = location,
                                        Is64Bit = root.Is64Bit,
                                        VersionRegistryKey = $"{root.Key}\\{subKeyName}",
                                        Version = subKeyName,
                                        IsMatchingWithXPlmInstallation = Regex.IsMatch(subKeyName, @"^" + xplmConnectorVersion + @"(\.[0-9]+)*$"),
                                    };
                                    // The search must run before the product is stored, because
                                    // the selection below relies on FilesPresent.
                                    p.CheckForFiles();
                                    unsortedPTCFoundProducts.Add(dictKey, p);
                                }
                            }
                        }
                    }
                }
            }

            if (unsortedPTCFoundProducts.Count == 0)
            {
                ShowError($"Creo Parametric is not installed on this machine.", true);
            }

            // sort the Keys (aka versions) of the result dictionary):
            List<string> keyList = unsortedPTCFoundProducts.Keys.ToList();
            // The padded keys make this ascending sort follow numeric version order.
            keyList.Sort();
            Dictionary<string, PtcCreoIdent> sortedPTCFoundProducts = new Dictionary<string, PtcCreoIdent>();
            foreach (string key in keyList)
            {
                sortedPTCFoundProducts.Add(key, unsortedPTCFoundProducts[key]);
            }

            // find the best matching ident:
            PtcCreoIdent creoForUse = null;
            // Only versions with both tools present that match the connector are candidates.
            // Walking upward in version order, the first candidate is kept, and a later one
            // replaces it only while the held one is 32-bit. The result is the lowest matching
            // 64-bit version, or, if none is 64-bit, the highest matching 32-bit version.
            foreach (KeyValuePair<string, PtcCreoIdent> pair in sortedPTCFoundProducts)
            {
                PtcCreoIdent p = pair.Value;
                if (p.FilesPresent)
                {
                    if (p.IsMatchingWithXPlmInstallation)
                    {
                        if (creoForUse == null)
                        {
                            creoForUse = p;
                        }
                        else if (!creoForUse.Is64Bit && (creoForUse != p))
                        {
                            // prefer 64bit:
                            creoForUse = p;
                        }
                    }
                }
            }

            if (creoForUse == null)
            {
                // The message lists every version found, using PtcCreoIdent.ToString, which notes
                // the missing tools next to each version.
                ShowError($"There is no matching installation for Creo Parametric:\n    - XPLM Creo Parametric connector version: " + xplmConnectorVersion + $"\n\nInstalled Creo Parametric system(s):\n    - " + string.Join("\n    - ", sortedPTCFoundProducts.Values), true);
            }

            // determine full paths for Creo* files
            string creoConnectorFullPath = Path.Combine(xplmRootDir, "bin\\x64\\CreoParametric" + xplmConnectorVersion + "\\XPlmCreoParametricConnector.dll");
            string creoConnectorAsyncFullPath = Path.Combine(xplmRootDir, "bin\\x64\\CreoParametric" + xplmConnectorVersion + "\\XPlmCreoParametricConnectorAsync.exe");

            // GetUserInput yields an empty string on cancel, which the next check rejects.
            string ptcLicenseServer = Dispatcher.Invoke(() => { return GetUserInput("Please enter the PTC license server (port@server)."); });
            if (string.IsNullOrEmpty(ptcLicenseServer))
            {
                ShowError($"Cannot continue without a valid PTC license server (port@server).", true);
            }
            // The server string is placed inside a batch command line, so batch special characters
            // are refused before it is used.
            if (ptcLicenseServer.IndexOfAny(commandSpecialChars) >= 0)
            {
                ShowError($"The entered license server '{ptcLicenseServer}' contains invalid characters.", true);
            }
            // test license server:
            ProcessOutput checkLicenseOutput = RunCommand(
                "@echo off\n" +
                "echo calling license server " + ptcLicenseServer + "...\n" +
                @"echo." + "\n" +
                "\"" + creoForUse.Files[PtcCreoIdent.LM_UTIL_EXE] + "\" lmstat -lm -c \"" + ptcLicenseServer + "\"");
            // The check fails if the word "error" appears anywhere in the output, in any case, or
            // if the exit code is nonzero.
            if (((checkLicenseOutput.Result ?? "").IndexOf("error", StringComparison.InvariantCultureIgnoreCase) >= 0)
                || (checkLicenseOutput.Code != 0))
            {
                ShowError($"The license server is not available or the url is incorrect.\n\n{checkLicenseOutput.Result}\n\nExitCode={checkLicenseOutput.Code}", true);
            }

            // These keys are filled only after a successful license check, so the build commands
            // see them only when Creo is usable.
            variables.Add("#ptcLicenseServer#", ptcLicenseServer);
            variables.Add("#protk_unlockFullPath#", creoForUse.Files[PtcCreoIdent.PRO_TK_UNLOCK_EXE]);
            variables.Add("#creoConnectorFullPath#", creoConnectorFullPath);
            variables.Add("#creoConnectorAsyncFullPath#", creoConnectorAsyncFullPath);
            variables.Add("#xplmCreoVersion#", xplmConnectorVersion);
        }
        private void ExtractPackages()
        {
            if (extractPackagesDisabled)
            {
                return;
            }

            // Each row of the Packages table names a zip file in sourcesDir and its password.
            IFieldCollectionTable packageTable = config?.getTable("Packages")?.FieldCollectionTable;
            if (packageTable == null) ShowError("No packages defined in Table 'Packages' in the config.", true);
            SetStatus("Extract packages...");

            foreach (IFieldCollection package in packageTable)
            {
                string zipName = package.getItemByName2("ZipName");
                string zipPassword = package.getItemByName2("Password");
                string zipFileName = Path.Combine(sourcesDir, zipName);
                if (!File.Exists(zipFileName)) ShowError($"The package {zipName} defined in the config is not in the directory {sourcesDir}.", true);
                // The zip name without its extension becomes the subfolder, e.g. "Cameo.zip" is
                // extracted to <workingDir>\Cameo, which is the path ReadSourcesVariables and
                // SolutionPath values rely on.
                string targetDir = Path.Combine(workingDir, Path.GetFileNameWithoutExtension(zipName));
                using (ZipFile zip = ZipFile.Read(zipFileName))
                {
                    zip.Password = zipPassword;
                    // Existing files from an earlier extraction in the same folder are replaced
                    // without prompting.
                    zip.ExtractAll(targetDir, ExtractExistingFileAction.OverwriteSilently);
                }
                DirectoryInfo tmpDir = new DirectoryInfo(targetDir);
                tmpDir.Attributes |= FileAttributes.Hidden;
            }
        }
        private void ReadSourcesVariables()
        {
            // This is tied to the same switch as CheckBuildConditions, so skipping the checks also
            // skips these version variables.
            if (checkBuildConditionsDisabled) return;

            IFieldCollection buildConditions = config?.getStructure("BuildConditions")?.FieldCollection;

            string checkCameo = buildConditions?.getItemByName2("CheckCameo");
            if (StrToBool(checkCameo))
            {
                // The first line of the version file shipped in the extracted Cameo package
                // becomes #cameoAddinVersion#; a missing or empty file throws, and Creat reports
                // it as an error.
                string cameoVersion = File.ReadAllLines(Path.Combine(workingDir, "Cameo\\XPlmCameoAddinConnector.ver")).First();
                variables.Add("#cameoAddinVersion#", cameoVersion);
            }

            string checkCameoPlugin = buildConditions?.getItemByName2("CheckCameoPlugin");
            if (StrToBool(checkCameoPlugin))
            {
                // The same applies for the plugin package, which is extracted to the XSPHERE-Cameo
                // subfolder.
                string xspherePluginVersion = File.ReadAllLines(Path.Combine(workingDir, "XSPHERE-Cameo\\XPlmCameoXSpherePlugin.ver")).First();
                variables.Add("#cameoPluginVersion#", xspherePluginVersion);
            }
        }
        private void BuildProjects()
        {
            if (buildProjectsDisabled)
            {
                return;
            }

            IFieldCollectionTable projects = config?.getTable("Projects")?.FieldCollectionTable;
            // ShowError throws here, so the loop never runs on a missing table.
            if (projects == null) ShowError("No projects defined to build in Table 'Projects' in the config.", true);

            foreach (IFieldCollection project in projects)
            {
                BuildProject(project);
            }
        }
        /// <summary>
        /// Builds one project with its BuildCommand; a missing BuildCommand or SolutionPath stops
        /// the run with an error. The SolutionPath is taken relative to the working folder.
        /// </summary>
        private void BuildProject(IFieldCollection project)
        {
            // #solutionPath# is replaced before the collected variables, so its value is taken
            // directly from SolutionPath rather than from the variables dictionary.
            if (project == null) return;

            string name = project.getItemByName2("Name");
            SetStatus($"Build {name}...");

            string buildCommand = project.getItemByName2("BuildCommand");
            if (string.IsNullOrWhiteSpace(buildCommand)) ShowError($"No BuildCommand set for project {name}.", true);

            string solutionPath = project.getItemByName2("SolutionPath");
            if (string.IsNullOrWhiteSpace(solutionPath)) ShowError($"No SolutionPath set for project {name}.", true);
            solutionPath = Path.Combine(workingDir, solutionPath);
            buildCommand = buildCommand.Replace("#solutionPath#", solutionPath);
            buildCommand = ReplaceVariables(buildCommand);

            // The exit code of the build is not examined here; a missing or zero-length output
            // file in the copy step below, or a failed PostCheck, is what stops the run.
            ProcessOutput output = RunCommand(buildCommand);

            // FileCopy is a ';'-separated list of "source,target" pairs, e.g.
            // "Proj\bin\a.dll,bin\x64\a.dll". A relative source is taken under the working folder
            // and the target under the root directory. Placeholders are replaced in the same way
            // as in the build command.
            string fileCopy = project.getItemByName2("FileCopy");
            fileCopy = ReplaceVariables(fileCopy);
            string postCheck = project.getItemByName2("PostCheck");
            // The post-check runs before any file is copied, so a failed signing leaves the root
            // directory unchanged for this project.
            if (!string.IsNullOrWhiteSpace(postCheck))
            {
                PostCheck(postCheck, output);
            }

            foreach (string value in fileCopy.Split(fileSeparator))
            {
                if (string.IsNullOrWhiteSpace(value)) continue;

                string[] paths = value.Split(pathSeparator);
                string sourcePath = paths[0].Trim();
                // An entry whose source is NO_COPY, in any letter case, is skipped in this copy
                // step.
                if (sourcePath.ToUpper() == "NO_COPY")
                {
                    continue;
                }
                if (!Path.IsPathRooted(sourcePath)) sourcePath = Path.Combine(workingDir, sourcePath);
                FileInfo sourceFile = new FileInfo(sourcePath);
                // A zero-length file is treated like a missing one, and the message includes the
                // captured build output for diagnosis.
                if ((!sourceFile.Exists) || (sourceFile.Length == 0)) ShowError($"The following file does not exist:\n\"{sourcePath}\"\n\nThe following copy command is incorrect or the build failed for project {name}:\n\"{value}\"\n\nCheck the build output:\n{output.Result}", true);
                string targetPath = Path.Combine(xplmRootDir, paths[1].Trim());
                if (!Directory.Exists(Path.GetDirectoryName(targetPath))) Directory.CreateDirectory(Path.GetDirectoryName(targetPath));
                // The third argument of File.Copy overwrites an existing file in the root
                // directory.
                File.Copy(sourcePath, targetPath, true);
            }
        }
        /// <summary>
        /// "Creo" is the only value acted on; any other non-blank PostCheck value passes without a
        /// check.
        /// </summary>
        private void PostCheck(string postCheck, ProcessOutput output)
        {
            if (postCheck == "Creo")
            {
                PostCheckCreo(output);
            }
        }
        /// <summary>
        /// The output of the unlock tool must contain, for both the connector DLL and the async
        /// EXE, a line naming the file together with either "successfully unlocked application" or
        /// "executable is already unlocked". The comparison ignores case, and each file is judged
        /// line by line.
        /// </summary>
        private void PostCheckCreo(ProcessOutput output)
        {
            bool signingSuccessfulFound = false;
            bool signingSuccessfulFound2 = false;
            // output.Result can be null if the process gave no stdout stream, in which case
            // StringReader would throw; Creat shows that as an error.
            using (StringReader reader = new StringReader(output.Result))
            {
                while (reader.Peek() != -1)
                {
                    string line = reader.ReadLine();
                    if (line.IndexOf("xplmcreoparametricconnector.dll", StringComparison.InvariantCultureIgnoreCase) >= 0)
                    {
                        if ((line.IndexOf("successfully unlocked application", StringComparison.InvariantCultureIgnoreCase) >= 0)
                            || (line.IndexOf("executable is already unlocked", StringComparison.InvariantCultureIgnoreCase) >= 0))
                        {
                            signingSuccessfulFound = true;
                        }
                    }
                    if (line.IndexOf("xplmcreoparametricconnectorasync.exe", StringComparison.InvariantCultureIgnoreCase) >= 0)
                    {
                        if ((line.IndexOf("successfully unlocked application", StringComparison.InvariantCultureIgnoreCase) >= 0)
                            || (line.IndexOf("executable is already unlocked", StringComparison.InvariantCultureIgnoreCase) >= 0))
                        {
                            signingSuccessfulFound2 = true;
                        }
                    }
                }
            }
            if ((!signingSuccessfulFound) || (!signingSuccessfulFound2))
            {
                ShowError($"Signing the Connector files is not successful. Check the following output of the signing tool:\n\n{output.Result}", true);
            }
        }
        /// <summary>
        /// Writes the command text to commandFile and runs it without a window, capturing only
        /// standard output; standard error is not redirected. It returns the output text and the
        /// exit code.
        /// </summary>
        private ProcessOutput RunCommand(string command)
        {
            try
            {
                File.WriteAllText(commandFile, command);
                ProcessStartInfo start = new ProcessStartInfo
                {
                    FileName = commandFile,
                    CreateNoWindow = true,
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                };
                using (Process process = Process.Start(start))
                {
                    // The output is read to the end before waiting, so a full output pipe cannot
                    // block the batch process while this thread waits for it to exit.
                    string result = process?.StandardOutput?.ReadToEnd();
                    process?.WaitForExit();
                    return new ProcessOutput { Result = result, Code = process.ExitCode };
                }
            }
            finally
            {
                // The finally block deletes the batch file even when starting or reading fails,
                // unless DisableDeleteCommandFile keeps it for inspection.
                if (!deleteCommandFileDisabled && File.Exists(commandFile)) File.Delete(commandFile);
            }
        }
        /// <summary>
        /// This is called from ShowError, from Creat (in the sequence and in finally) and on window
        /// close; the recursive delete removes all extracted packages and build output.
        /// </summary>
        private void DeleteWorkingDir()
        {
            if (deleteWorkDirDisabled) return;

            if (Directory.Exists(workingDir)) Directory.Delete(workingDir, true);
        }
        private void CreateOverlay()
        {
            // Without builds there are no fresh files to offer, so the overlay step is skipped.
            if (buildProjectsDisabled) return;

            SetStatus($"Create overlay...");
            // The report box and folder browser must run on the UI thread; a null or blank result
            // means the user declined, and nothing is copied.
            string overlayPath = Dispatcher.Invoke(GetOverlayPath);
            if (string.IsNullOrWhiteSpace(overlayPath)) return;

            IFieldCollectionTable projects = config?.getTable("Projects")?.FieldCollectionTable;
            foreach (IFieldCollection project in projects)
            {
                string fileCopy = project.getItemByName2("FileCopy");
                fileCopy = ReplaceVariables(fileCopy);
                foreach (string value in fileCopy.Split(fileSeparator))
                {
                    if (string.IsNullOrWhiteSpace(value)) continue;

                    string[] paths = value.Split(pathSeparator);
                    // This copies the files already placed in the root directory, not the build
                    // outputs, to the same relative target path inside the overlay folder.
                    string sourcePath = Path.Combine(xplmRootDir, paths[1].Trim());
                    if (!File.Exists(sourcePath)) ShowError($"The following file does not exist:\n\"{sourcePath}\"", true);
                    string targetPath = Path.Combine(overlayPath, paths[1].Trim());
                    if (!Directory.Exists(Path.GetDirectoryName(targetPath))) Directory.CreateDirectory(Path.GetDirectoryName(targetPath));
                    File.Copy(sourcePath, targetPath, true);
                }
            }
        }
        /// <summary>
        /// Shows the list of created files with OK and Cancel. Only OK opens the folder browser,
        /// and the chosen folder is returned; cancelling either dialog returns null.
        /// </summary>
        private string GetOverlayPath()
        {
            string overlayPath = null;
            XPlmMessageBoxModel messageBoxModel = new XPlmMessageBoxModel
            {
                Text = GetReportText(),
                Title = title,
                ButtonList = new List<MessageBoxButton>()
            };
            messageBoxModel.ButtonList.Add(new MessageBoxButton(
                id: "ok",
                caption: "OK",
                buttonColorStyle: XPlmMessageBox.buttonColorStyle.BUTTON_COLOR_STYLE_BLUE,
                standardCloseButton: true,
                isEnabled: true,
                isCancelButton: false
            ));
            messageBoxModel.ButtonList.Add(new MessageBoxButton(
                id: "cancel",
                caption: "Cancel",
                buttonColorStyle: XPlmMessageBox.buttonColorStyle.BUTTON_COLOR_STYLE_GREY,
                standardCloseButton: true,
                isEnabled: true,
                isCancelButton: true
            ));
            messageBoxModel = XPlmMessageBox.Show(messageBoxModel, XPlmMessageBox.PictureArt.XPLM_ART_NO_PICTURE, hWnd);
            string selectedButtonId = messageBoxModel?.SelectedButton?.ID;
            if (selectedButtonId != "ok") return overlayPath;

            using (System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog())
            {
                System.Windows.Forms.DialogResult result = dialog.ShowDialog();
                if ((result == System.Windows.Forms.DialogResult.OK) && !string.IsNullOrWhiteSpace(dialog.SelectedPath))
                {
                    overlayPath = dialog.SelectedPath;
                }
            }
            return overlayPath;
        }
        private string GetReportText()
        {
            StringBuilder reportBuilder = new StringBuilder();
            reportBuilder.Append("The files listed below have been successfully created. Do you like to add them to an overlay?");
            reportBuilder.AppendLine();
            reportBuilder.AppendLine();

            // The listed paths are the FileCopy targets resolved under the root directory, one per
            // line.
            IFieldCollectionTable projects = config?.getTable("Projects")?.FieldCollectionTable;
            foreach (IFieldCollection project in projects)
            {
                string fileCopy = project.getItemByName2("FileCopy");
                fileCopy = ReplaceVariables(fileCopy);
                foreach (string value in fileCopy.Split(fileSeparator))
                {
                    if (string.IsNullOrWhiteSpace(value)) continue;

                    string[] paths = value.Split(pathSeparator);
                    string path = Path.Combine(xplmRootDir, paths[1].Trim());
                    reportBuilder.AppendLine(path);
                }
            }
            return reportBuilder.ToString();
        }
        private void Exit()
        {
            // Environment.Exit ends the whole process with code 0 right after a successful run;
            // DisableExit keeps the window open instead.
            if (exitDisabled) return;

            Environment.Exit(0);
        }
        /// <summary>
        /// Applies every collected placeholder by plain text replacement, e.g.
        /// "\"#javaHome#\\bin\\javac\"" becomes the JDK path. Placeholders without a stored value
        /// stay in the text unchanged.
        /// </summary>
        private string ReplaceVariables(string value)
        {
            foreach (KeyValuePair<string, string> pair in variables)
            {
                value = value.Replace(pair.Key, pair.Value);
            }
            return value;
        }
        /// <summary>
        /// The result is always non-null and trimmed; a cancelled or empty input becomes "".
        /// </summary>
        private string GetUserInput(string msg)
        {
            string version = XPlmInputBox.Show(title, msg, null, hWnd);
            return !string.IsNullOrEmpty(version) ? version.Trim() : string.Empty;
        }
        /// <summary>
        /// The working folder is deleted before the message is shown. Dispatcher.Invoke blocks the
        /// worker until the box is closed. With cancelExecution true, the thrown CancelException
        /// makes each ShowError call act like a return that unwinds Creat, which catches it without
        /// a second message.
        /// </summary>
        private void ShowError(string msg, bool cancelExecution)
        {
            DeleteWorkingDir();
            this.Dispatcher.Invoke(() => XPlmMessageBox.Show(msg, XPlmMessageBox.PictureArt.XPLM_ART_ERROR, title, hWnd));
            if (cancelExecution)
            {
                throw new CancelException();
            }
        }
        private void SetStatus(string status)
        {
            // progressText belongs to the UI thread, so the update is marshalled through the
            // Dispatcher.
            this.Dispatcher.Invoke(() => { return progressText.Text = status; });
        }
        /// <summary>
        /// Only "true" or "1" count as true, after trimming and ignoring case; null, "", "yes" and
        /// every other value give false.
        /// </summary>
        private bool StrToBool(string value)
        {
            value = value?.Trim()?.ToLower();
            return (value == "true") || (value == "1");
        }

        /// <summary>
        /// Marks a run already stopped with a shown message, so Creat can tell it apart from
        /// unexpected errors.
        /// </summary>
        private class CancelException : Exception { }

        /// <summary>
        /// Result is the captured standard output of the batch run, and Code is its exit code.
        /// </summary>
        internal class ProcessOutput
        {
            public string Result { get; set; }
            public int Code { get; set; }
        }

        /// <summary>
        /// One registry search root for CheckCreo; Is64Bit is false for the Wow6432Node branches.
        /// </summary>
        internal class RootKeyIdent
        {
            public string Key { get; set; }
            public bool Is64Bit { get; set; }
        }

        /// <summary>
        /// One Creo version found in the registry, together with the tool paths found under its
        /// CommonFilesLocation and the flags that CheckCreo uses to choose a version.
        /// </summary>
        internal class PtcCreoIdent
        {
            public const string PRO_TK_UNLOCK_EXE = "protk_unlock.exe";
            public const string LM_UTIL_EXE = "lmutil.exe";

            public string Version { get; set; } = string.Empty;
            public string CommonFilesLocation { get; set; } = "n/a";
            public bool Is64Bit { get; set; }
            public string VersionRegistryKey { get; set; } = string.Empty;
            public Dictionary<string, string> Files { get; set; } = new Dictionary<string, string>();
            public bool IsMatchingWithXPlmInstallation { get; set; }
            public bool FilesPresent { get; set; }

            /// <summary>
            /// Both Files keys are added with null first, so later lookups by these keys never
            /// throw even if nothing is found. The search is recursive and the first hit of each
            /// name is used. Access errors during the search are ignored and leave the entry null.
            /// FilesPresent is true only when both paths point to existing files; File.Exists
            /// returns false for null.
            /// </summary>
            public void CheckForFiles()
            {
                Files.Add(PRO_TK_UNLOCK_EXE, null);
                Files.Add(LM_UTIL_EXE, null);

                // The "n/a" placeholder is not an existing folder in practice, so versions without
                // a location end up with FilesPresent false.
                if (!string.IsNullOrEmpty(CommonFilesLocation) && Directory.Exists(CommonFilesLocation))
                {
                    try
                    {
                        string[] foundUnlockFiles = Directory.GetFiles(CommonFilesLocation, PRO_TK_UNLOCK_EXE, SearchOption.AllDirectories);
                        if (foundUnlockFiles.Length > 0) Files[PRO_TK_UNLOCK_EXE] = foundUnlockFiles.First();

                        string[] foundLmUtilFiles = Directory.GetFiles(CommonFilesLocation, LM_UTIL_EXE, SearchOption.AllDirectories);
                        if (foundLmUtilFiles.Length > 0) Files[LM_UTIL_EXE] = foundLmUtilFiles.First();
                    }
                    catch (Exception)
                    {
                        // ignore
                    }
                }
                FilesPresent = File.Exists(Files[PRO_TK_UNLOCK_EXE]) && File.Exists(Files[LM_UTIL_EXE]);
            }
            public override string ToString()
            {
                string missingFilesNote = "";
                if (!FilesPresent)
                {
                    missingFilesNote = " ('protk_unlock.exe' and/or 'lmutil.exe' not found)";
                }
                return Version + " @ " + CommonFilesLocation + missingFilesNote;
            }
        }
    }
}
