/*
 * Lets the user pick a Black Ice printer, a printer profile and four working folders (input,
 * processed, failed, converted), checks them, and hands the choices back through public properties
 * when Save succeeds. Settings_Load fills the form from those properties and starts the printer
 * library. Selecting a printer reloads the printer's DEVMODE into pDevMode, and the driver's
 * output folder and profile list come from it. Each folder text box edit re-runs checkTextField,
 * which gates the Save button. saveButton_Click creates and checks the folders, and only when all
 * of them pass does it release the library and DEVMODE and return DialogResult.OK.
 */
using System;
using System.IO;
using System.Drawing.Printing;
using System.Security.AccessControl;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Text;
using System.Windows.Forms;

namespace Multi_Threaded_Bach_Converter
{
    public partial class Settings : System.Windows.Forms.Form
    {
        /// <summary>
        /// Backing fields for the properties below; the caller sets them before showing the form
        /// and reads them back after an OK result.
        /// </summary>
        private int _rowID;
        private string _printerName;
        private string _dirInPath;
        private string _dirProcPath;
        private string _dirConvPath;
        private string _dirFailedPath;
        private string _profileName;

        public int rowID
        {
            get { return _rowID; }
            set { _rowID = value; }
        }
        public string printerName
        {
            get { return _printerName; }
            set { _printerName = value; }
        }
        public string dirInPath
        {
            get { return _dirInPath; }
            set { _dirInPath = value; }
        }
        public string dirProcPath
        {
            get { return _dirProcPath; }
            set { _dirProcPath = value; }
        }
        public string dirConvPath
        {
            get { return _dirConvPath; }
            set { _dirConvPath = value; }
        }
        public string dirFailedPath
        {
            get { return _dirFailedPath; }
            set { _dirFailedPath = value; }
        }
        public string profileName
        {
            get { return _profileName; }
            set { _profileName = value; }
        }

        /// <summary>
        /// DEVMODE handle from LoadBlackIceDEVMODE for the currently selected printer. It is owned
        /// by this form: replaced on each printer change and released by Close or a successful
        /// Save.
        /// </summary>
        public IntPtr pDevMode;

        /// <summary>
        /// Per-field results of the last checkTextField run; Save is enabled only when all four are
        /// true.
        /// </summary>
        bool isInputText;
        bool isOutputText;
        bool isProcText;
        bool isFailedText;

        /// <summary>
        /// Each handle returned here is paired in this class with a ReleaseBlackIceDEVMODE call
        /// once the caller is done with it.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr LoadBlackIceDEVMODE(string szPrinter);

        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool ApplyProfileFile(string szPrinter, string szProfile, IntPtr lDevmode);

        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool SaveBlackIceDEVMODE(string szPrinter, IntPtr lDevmode);

        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool ReleaseBlackIceDEVMODE(IntPtr lDevmode);

        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        static extern bool BIAPInitialize();

        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        static extern bool BIAPUnInitialize();

        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode, EntryPoint ="BIAPIsBlackIcePrinterW")]
        static extern bool IsBlackIcePrinter(string szPrinter);

        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode, EntryPoint = "BIAPIsSupportedPrinterW")]
        static extern bool IsSupportedPrinter(string szPrinter);

        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern int GetNumberOfProfiles(string szPrinter, ref int profileCount);

        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern Boolean GetProfileName(string szPrinter, UInt32 iProfile, [In, Out] StringBuilder profileName, ref UInt32 size);

        /// <summary>
        /// Raw export; the string wrapper below is what the rest of the class calls.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode, EntryPoint = "GetOutputDirectory")]
        static extern IntPtr GetOutputDirectory_(IntPtr lDevmode);

        /// <summary>
        /// Marshal.PtrToStringUni copies the null-terminated UTF-16 string at the returned pointer
        /// and gives null for a zero pointer. Callers then call Replace on the result, so a null
        /// here ends in their catch blocks.
        /// </summary>
        static string GetOutputDirectory(IntPtr lDevmode)
        {
            return Marshal.PtrToStringUni(GetOutputDirectory_(lDevmode));
        }

        /// <summary>
        /// Win32 DocumentProperties. Passing fMode 0 returns the DEVMODE size in bytes, and a
        /// nonzero mode combines the DM_ flags; see OpenPrinterPreferencesDialog for the call
        /// sequence.
        /// </summary>
        [DllImport("winspool.Drv", EntryPoint = "DocumentPropertiesW",
           SetLastError = true, ExactSpelling = true,
           CallingConvention = CallingConvention.StdCall)]
        static extern int DocumentProperties(IntPtr hwnd, IntPtr hPrinter,
            [MarshalAs(UnmanagedType.LPWStr)] string pDeviceName,
            IntPtr pDevModeOutput, IntPtr pDevModeInput, int fMode);

        /// <summary>
        /// A failure while building the controls is reported and the form closes, so it is never
        /// shown half built.
        /// </summary>
        public Settings()
        {
            try
            {
                InitializeComponent();
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: InitializeComponent: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// The folder boxes are filled from the properties first. Their TextChanged events run
        /// checkTextField, so Save starts enabled only if all four incoming paths are longer than
        /// two characters.
        /// </summary>
        private void Settings_Load(object sender, EventArgs e)
        {
            input_Dir_TextBox.Text = dirInPath;
            failed_Dir_TextBox.Text = dirFailedPath;
            proc_Dir_TextBox.Text = dirProcPath;
            // Copied now because selecting a printer below fires
            // printer_ComboBox_SelectedIndexChanged, and that handler overwrites conv_Dir_TextBox
            // with the driver's output folder. The saved value is put back at the end.
            string convDirPath = dirConvPath;
            try
            {
                // Must run before the IsBlackIcePrinter and IsSupportedPrinter calls below.
                // BIAPUnInitialize in closeButton_Click and saveButton_Click is its pair.
                BIAPInitialize();
                
                // Loaded for the previously saved printer; the selection change below releases
                // this handle and loads the one for the printer actually chosen.
                pDevMode = LoadBlackIceDEVMODE(printerName);

                // Only printers that the library reports as both Black Ice and supported are
                // offered.
                foreach (string szPrinter in PrinterSettings.InstalledPrinters)
                {
                    if (IsBlackIcePrinter(szPrinter) && IsSupportedPrinter(szPrinter))
                    {
                        printer_ComboBox.Items.Add(szPrinter);
                    }

                }

                if (printer_ComboBox.Items.Count == 0)
                {
                    System.Windows.Forms.MessageBox.Show("No Black Ice Printer Drivers detected! Multi-Threaded Converter C# Sample cannot convert documents without an installed Black Ice Printer Driver. Please install a Black Ice Printer Driver and run the sample again.", "Multi-Threaded Converter C# Sample", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    this.Close();
                }

                // Either branch changes the selection and so runs the SelectedIndexChanged
                // handler, which rebuilds the profile list before the profile is matched below.
                if (printer_ComboBox.Items.Contains(printerName))
                {
                    printer_ComboBox.SelectedItem = printerName;
                }
                else
                {
                    printer_ComboBox.SelectedIndex = 0;
                }

                // FindStringExact matches the first item equal to profileName, ignoring case,
                // and returns -1 when nothing matches.
                if (profile_ComboBox.FindStringExact(profileName) > -1)
                {
                    // Index 0 is the "Use current printer settings" entry, so falling back to it
                    // means no profile file is used.
                    profile_ComboBox.SelectedIndex = profile_ComboBox.FindStringExact(profileName);
                }
                else if (profile_ComboBox.Items.Count > 0)
                {
                    profile_ComboBox.SelectedIndex = 0;
                }

                // "Not Selected" keeps the driver's output folder set by the printer handler; any
                // other stored value replaces it. A null dirConvPath throws here and lands in the
                // catch.
                if (!convDirPath.Equals("Not Selected"))
                {
                    conv_Dir_TextBox.Text = convDirPath;
                }
            }
            catch
            {
                MessageBox.Show("Error loading printer settings.\nPlease check if the Print Spooler service is running.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// Runs on every selection change, including the ones made in Settings_Load. The old
        /// DEVMODE is released before the new one is loaded, so pDevMode only ever holds the
        /// current printer's handle.
        /// </summary>
        private void printer_ComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                printerName = printer_ComboBox.Text;
                ReleaseBlackIceDEVMODE(pDevMode);
                pDevMode = LoadBlackIceDEVMODE(printerName);
                if (IsSupportedPrinter(printerName))
                {
                    // The driver stores variables as <<NAME>>. They are turned into %NAME% so
                    // ExpandEnvironmentVariables can resolve them; for example <<TEMP>>\Out
                    // becomes %TEMP%\Out and then the expanded temp path plus \Out.
                    conv_Dir_TextBox.Text = System.Environment.ExpandEnvironmentVariables(GetOutputDirectory(pDevMode).Replace("<<", "%").Replace(">>", "%"));
                    // Re-enabled here because an unsupported printer disables the list;
                    // setProfileList may disable it again for the 64-bit case.
                    profile_ComboBox.Enabled = true;
                    setProfileList();
                }
                else
                {
                    MessageBox.Show("The selected Black Ice Printer cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required. The Auto-print SDK Release version can be used with any Black Ice Printer Driver.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    profile_ComboBox.Items.Clear();
                    profile_ComboBox.Enabled = false;
                }
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: printer_ComboBox_SelectedIndexChanged: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// Rebuilds the profile list for printerName and always selects the first entry when one
        /// exists.
        /// </summary>
        public void setProfileList()
        {
            try
            {
                profile_ComboBox.Items.Clear();
                // Profiles are not read when Is64Bit reports true; a single disabled message entry
                // takes the place of the list.
                if (Is64Bit())
                {
                    profile_ComboBox.Enabled = false;
                    profile_ComboBox.Items.Add("32-bit samples cannot load profiles from 64-bit Printers.");
                }
                else
                {
                    // This entry sits at index 0, so driver profile i appears at combo box index i
                    // + 1.
                    profile_ComboBox.Items.Add("Use current printer settings");
                    int nProfiles = 0;
                    // The return code is ignored; nProfiles stays 0 if the call does not set it,
                    // and the list then holds only the default entry.
                    GetNumberOfProfiles(printerName, ref nProfiles);

                    for (uint i = 0; i < nProfiles; i++)
                    {
                        // A fresh 2048-character buffer per profile, with size passed in as that
                        // same capacity.
                        StringBuilder profileName = new StringBuilder(2 * 1024);
                        uint size = 2 * 1024;
                        GetProfileName(printerName, i, profileName, ref size);
                        profile_ComboBox.Items.Add(profileName.ToString());
                    }
                }

                if (profile_ComboBox.Items.Count > 0)
                {
                    profile_ComboBox.SelectedIndex = 0;
                }
            }

            catch (System.Exception ex)
            {
                MessageBox.Show("Error: setProfileList: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// Undoes what Settings_Load set up: the library is uninitialized and the current DEVMODE
        /// released before the form closes.
        /// </summary>
        private void closeButton_Click(object sender, EventArgs e)
        {
            try
            {
                BIAPUnInitialize();
                ReleaseBlackIceDEVMODE(pDevMode);
                Close();
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: closeButton_Click: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// The four folders are checked in separate try blocks, so one bad path does not stop the
        /// others and every failing folder gets its own message. Any failure clears status, and the
        /// form stays open.
        /// </summary>
        private void saveButton_Click(object sender, EventArgs e)
        {
            bool status = true;

            try
            {
                // Expanded and made absolute only to create the folder. The property is then set
                // back to the raw box text at the end of the block, so <<NAME>> tokens and
                // relative forms are what the caller receives.
                dirProcPath = System.Environment.ExpandEnvironmentVariables(proc_Dir_TextBox.Text.Replace("<<", "%").Replace(">>", "%"));
                DirectoryInfo dirInfo = new DirectoryInfo(dirProcPath);
                dirProcPath = dirInfo.FullName.TrimEnd('\\');

                if (!Directory.Exists(dirProcPath))
                {
                    DirectoryInfo di = Directory.CreateDirectory(dirProcPath);
                    dirProcPath = di.FullName.TrimEnd('\\');
                }
                dirProcPath = proc_Dir_TextBox.Text;
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Check Processed folder:\n" + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                status = false;
            }

            try
            {
                dirFailedPath = System.Environment.ExpandEnvironmentVariables(failed_Dir_TextBox.Text.Replace("<<", "%").Replace(">>", "%"));
                DirectoryInfo dirInfo = new DirectoryInfo(dirFailedPath);
                dirFailedPath = dirInfo.FullName.TrimEnd('\\');

                if (!Directory.Exists(dirFailedPath))
                {
                    DirectoryInfo di = Directory.CreateDirectory(dirFailedPath);
                    dirFailedPath = di.FullName.TrimEnd('\\');
                }
                dirFailedPath = failed_Dir_TextBox.Text;
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Check Failed folder:\n" + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                status = false;
            }

            try
            {
                dirInPath = System.Environment.ExpandEnvironmentVariables(input_Dir_TextBox.Text.Replace("<<", "%").Replace(">>", "%"));
                // The input folder is created here directly, without the Exists check the other
                // three blocks make first.
                DirectoryInfo di = Directory.CreateDirectory(dirInPath);
                dirInPath = di.FullName.TrimEnd('\\');

                if (!Directory.Exists(dirInPath))
                {
                    DirectoryInfo dir = Directory.CreateDirectory(dirInPath);
                    dirInPath = dir.FullName.TrimEnd('\\');
                }
                dirInPath = input_Dir_TextBox.Text;
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Check Input folder:\n" + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                status = false;
            }

            try
            {
                dirConvPath = System.Environment.ExpandEnvironmentVariables(conv_Dir_TextBox.Text.Replace("<<", "%").Replace(">>", "%"));
                DirectoryInfo dirInfo = new DirectoryInfo(dirConvPath);
                dirConvPath = dirInfo.FullName.TrimEnd('\\');

                if (!Directory.Exists(dirConvPath))
                {
                    DirectoryInfo dir = Directory.CreateDirectory(dirConvPath);
                    dirConvPath = dir.FullName.TrimEnd('\\');
                }
                dirConvPath = conv_Dir_TextBox.Text;
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Check Converted folder:\n" + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                status = false;
            }

            // Taken from the combo box text, so a disabled profile list still returns whatever
            // text it shows, such as the 64-bit message.
            printerName = printer_ComboBox.Text;
            profileName = profile_ComboBox.Text;

            // CheckStartCondition works on the raw text stored above, so an unexpanded <<NAME>>
            // path fails its Directory.Exists test.
            if (status && CheckStartCondition())
            {
                // Setting DialogResult closes the modal dialog and reports OK to the caller. The
                // library and pDevMode are released as in closeButton_Click.
                BIAPUnInitialize();
                ReleaseBlackIceDEVMODE(pDevMode);
                DialogResult = System.Windows.Forms.DialogResult.OK;
            }
        }

        /// <summary>
        /// Stops at the first failure. The processed, converted and failed folders are created if
        /// missing, while the input folder must already exist. Each folder must then pass
        /// CheckAccesRules, which shows its own warning.
        /// </summary>
        private Boolean CheckStartCondition()
        {
            try
            {
                if (!Directory.Exists(dirProcPath))
                {
                    if (!createProcDirectory())
                    {
                        return false;
                    }
                }

                if (!CheckAccesRules(dirProcPath))
                {
                    return false;
                }

                // An empty converted path skips both the creation and the access check for that
                // folder.
                if (dirConvPath != string.Empty)
                {
                    if (!Directory.Exists(dirConvPath))
                    {
                        if (!createConvDirectory())
                        {
                            return false;
                        }
                    }
                    if (!CheckAccesRules(dirConvPath))
                    {
                        return false;
                    }

                }

                if (!Directory.Exists(dirFailedPath))
                {
                    if (!createFailedDirectory())
                    {
                        return false;
                    }
                }

                if (!CheckAccesRules(dirFailedPath))
                {
                    return false;
                }

                if (!Directory.Exists(dirInPath))
                {
                    return false;
                }

                if (!CheckAccesRules(dirInPath))
                {
                    return false;
                }

                return true;
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: CheckStartCondition: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
        }

        /// <summary>
        /// Creates the folder only if it is missing and stores the full path without trimming a
        /// trailing backslash. Creation errors are shown and reported as false.
        /// </summary>
        public bool createProcDirectory()
        {
            if (!Directory.Exists(dirProcPath))
            {
                try
                {
                    DirectoryInfo dirInfo = Directory.CreateDirectory(dirProcPath);
                    dirProcPath = dirInfo.FullName;
                    return true;
                }
                catch (System.Exception ex)
                {
                    MessageBox.Show("Created Processed directory exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }

            return true;
        }
        /// <summary>
        /// Same steps as createProcDirectory, applied to dirFailedPath.
        /// </summary>
        public bool createFailedDirectory()
        {
            if (!Directory.Exists(dirFailedPath))
            {
                try
                {
                    DirectoryInfo dirInfo = Directory.CreateDirectory(dirFailedPath);
                    dirFailedPath = dirInfo.FullName;
                    return true;
                }
                catch (System.Exception ex)
                {
                    MessageBox.Show("Created Failed directory exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }

            return true;
        }
        /// <summary>
        /// Same steps as createProcDirectory, applied to dirConvPath.
        /// </summary>
        public bool createConvDirectory()
        {
            if (!Directory.Exists(dirConvPath))
            {
                try
                {
                    DirectoryInfo dirInfo = Directory.CreateDirectory(dirConvPath);
                    dirConvPath = dirInfo.FullName;
                    return true;
                }
                catch (System.Exception ex)
                {
                    MessageBox.Show("Created Converted (Output) directory exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Called from all four TextChanged handlers. A path counts as filled when it is longer
        /// than two characters: "C:\" (3) passes and "C:" (2) does not.
        /// </summary>
        private void checkTextField()
        {
            try
            {
                if (input_Dir_TextBox.Text.Length > 2)
                {
                    isInputText = true;
                }
                else
                {
                    isInputText = false;
                }

                if (conv_Dir_TextBox.Text.Length > 2)
                {
                    isOutputText = true;
                }
                else
                {
                    isOutputText = false;
                }

                if (proc_Dir_TextBox.Text.Length > 2)
                {
                    isProcText = true;
                }
                else
                {
                    isProcText = false;
                }

                if (failed_Dir_TextBox.Text.Length > 2)
                {
                    isFailedText = true;
                }
                else
                {
                    isFailedText = false;
                }

                // Only when all four boxes pass are the properties refreshed from the raw texts.
                // Otherwise they keep their last values while Save is disabled.
                if (isInputText && isOutputText && isProcText && isFailedText)
                {
                    saveButton.Enabled = true;
                    dirInPath = input_Dir_TextBox.Text;
                    dirConvPath = conv_Dir_TextBox.Text;
                    dirFailedPath = failed_Dir_TextBox.Text;
                    dirProcPath = proc_Dir_TextBox.Text;
                }
                else {
                    saveButton.Enabled = false;
                }
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: checkTextField: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void input_Dir_TextBox_TextChanged(object sender, EventArgs e)
        {
            checkTextField();
        }

        private void output_Dir_TextBox_TextChanged(object sender, EventArgs e)
        {
            checkTextField();
        }

        private void proc_Dir_TextBox_TextChanged(object sender, EventArgs e)
        {
            checkTextField();
        }

        private void failed_Dir_TextBox_TextChanged(object sender, EventArgs e)
        {
            checkTextField();
        }

        /// <summary>
        /// Choosing an input folder also points the processed and failed boxes at subfolders of it.
        /// For D:\Jobs they become D:\Jobs\Processed and D:\Jobs\Failed, replacing any earlier
        /// choice.
        /// </summary>
        private void input_Dir_Button_Click(object sender, EventArgs e)
        {
            try
            {
                FolderBrowserDialog fbd = new FolderBrowserDialog();
                fbd.SelectedPath = input_Dir_TextBox.Text;

                // The folder is accepted only if it also passes CheckAccesRules; otherwise the
                // boxes keep their old text.
                if (fbd.ShowDialog() == DialogResult.OK && CheckAccesRules(fbd.SelectedPath))
                {
                    input_Dir_TextBox.Text = fbd.SelectedPath;
                    proc_Dir_TextBox.Text = input_Dir_TextBox.Text + "\\Processed";
                    failed_Dir_TextBox.Text = input_Dir_TextBox.Text + "\\Failed";

                    try
                    {
                        DirectoryInfo dirInfo = new DirectoryInfo(input_Dir_TextBox.Text);
                        // These box changes have already run checkTextField, which may have stored
                        // the raw texts. The full paths computed here then overwrite those values.
                        dirInPath = dirInfo.FullName;
                        DirectoryInfo workingProcDir = new DirectoryInfo(proc_Dir_TextBox.Text);
                        dirProcPath = workingProcDir.FullName;
                        DirectoryInfo workingFailedDir = new DirectoryInfo(failed_Dir_TextBox.Text);
                        dirFailedPath = workingFailedDir.FullName;
                        saveButton.Enabled = isInputText && isOutputText && isProcText && isFailedText;
                    }
                    catch (System.Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: input_Dir_Button_Click: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Makes two passes over the folder's access rules, first for Write and then for
        /// ReadAndExecute. A rule counts only if its rights hold every bit of the tested right, so
        /// Modify counts for Write while ReadData alone does not. A pass fails if no matching Allow
        /// rule exists or if any matching Deny rule exists. Rules of every identity count,
        /// inherited ones included. Any failure, including an exception, shows a warning and
        /// returns false.
        /// </summary>
        public bool CheckAccesRules(string szPath)
        {
            bool allowAccess = false;
            bool denyAccess = false;
            DirectorySecurity directorySecurity;
            AuthorizationRuleCollection acl;

            try
            {
                // A null security object or rule collection fails the check without showing the
                // warning.
                directorySecurity = StandIns.DirectoryAccess.GetAccessControl(szPath);
                if (directorySecurity == null)
                    return false;

                acl = directorySecurity.GetAccessRules(true, true, typeof(SecurityIdentifier));
                if (acl == null)
                    return false;

                foreach (FileSystemAccessRule rule in acl)
                {
                    if ((FileSystemRights.Write & rule.FileSystemRights) == FileSystemRights.Write)
                    {
                        if (rule.AccessControlType == AccessControlType.Allow)
                            allowAccess = true;
                        else if (rule.AccessControlType == AccessControlType.Deny)
                            denyAccess = true;
                    }
                }

                if (allowAccess == false || denyAccess == true)
                {
                    MessageBox.Show("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }

                // Flags are reset so the Write pass cannot carry into the ReadAndExecute pass; the
                // security data is read again for that pass.
                allowAccess = false;
                denyAccess = false;
                directorySecurity = StandIns.DirectoryAccess.GetAccessControl(szPath);
                if (directorySecurity == null)
                    return false;

                acl = directorySecurity.GetAccessRules(true, true, typeof(SecurityIdentifier));
                if (acl == null)
                    return false;

                foreach (FileSystemAccessRule rule in acl)
                {
                    if ((FileSystemRights.ReadAndExecute & rule.FileSystemRights) == FileSystemRights.ReadAndExecute)
                    {
                        if (rule.AccessControlType == AccessControlType.Allow)
                            allowAccess = true;
                        else if (rule.AccessControlType == AccessControlType.Deny)
                            denyAccess = true;
                    }
                }

                if (allowAccess == false || denyAccess == true)
                {
                    MessageBox.Show("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
                else
                    return true;
            }
            catch
            {
                MessageBox.Show("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
        }

        /// <summary>
        /// Updates only the converted folder and its property, and only when the chosen folder
        /// passes CheckAccesRules.
        /// </summary>
        private void output_Dir_Button_Click(object sender, EventArgs e)
        {
            try
            {
                FolderBrowserDialog fbd = new FolderBrowserDialog();
                fbd.SelectedPath = conv_Dir_TextBox.Text;

                if (fbd.ShowDialog() == DialogResult.OK && CheckAccesRules(fbd.SelectedPath))
                {
                    conv_Dir_TextBox.Text = fbd.SelectedPath;
                    DirectoryInfo dirInfo = new DirectoryInfo(conv_Dir_TextBox.Text);
                    dirConvPath = dirInfo.FullName;
                }

            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: output_Dir_Button_Click: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Same steps as the converted folder browse, for the processed folder.
        /// </summary>
        private void proc_Dir_Button_Click(object sender, EventArgs e)
        {
            try
            {
                FolderBrowserDialog fbd = new FolderBrowserDialog();
                fbd.SelectedPath = proc_Dir_TextBox.Text;

                if (fbd.ShowDialog() == DialogResult.OK && CheckAccesRules(fbd.SelectedPath))
                {
                    proc_Dir_TextBox.Text = fbd.SelectedPath;
                    DirectoryInfo dirInfo = new DirectoryInfo(proc_Dir_TextBox.Text);
                    dirProcPath = dirInfo.FullName;
                }
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: proc_Dir_Button_Click: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Same steps as the converted folder browse, for the failed folder.
        /// </summary>
        private void failed_Dir_Button_Click(object sender, EventArgs e)
        {
            try
            {
                FolderBrowserDialog fbd = new FolderBrowserDialog();
                fbd.SelectedPath = failed_Dir_TextBox.Text;

                if (fbd.ShowDialog() == DialogResult.OK && CheckAccesRules(fbd.SelectedPath))
                {
                    failed_Dir_TextBox.Text = fbd.SelectedPath;
                    DirectoryInfo dirInfo = new DirectoryInfo(failed_Dir_TextBox.Text);
                    dirFailedPath = dirInfo.FullName;
                }
            }
            catch (System.Exception ex)
            {
                MessageBox.Show("Error: failed_Dir_Button_Click: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Reads the driver's output folder before the dialog opens. Afterwards the box is
        /// refreshed only if it still matched that folder, so a folder the user picked is never
        /// overwritten by a driver change.
        /// </summary>
        private void printingPreferences_Button_Click(object sender, EventArgs e)
        {
            try
            {
                // A local handle separate from the pDevMode field. It is released right after
                // reading, since the dialog below loads its own copy.
                IntPtr pDevMode = LoadBlackIceDEVMODE(printer_ComboBox.Text);
                string szOutputDir = GetOutputDirectory(pDevMode);
                ReleaseBlackIceDEVMODE(pDevMode);
                szOutputDir = System.Environment.ExpandEnvironmentVariables(szOutputDir.Replace("<<", "%").Replace(">>", "%"));
                string szUserTextboxOutputDir = System.Environment.ExpandEnvironmentVariables(conv_Dir_TextBox.Text.Replace("<<", "%").Replace(">>", "%"));

                PrinterSettings printerSettings = new PrinterSettings();
                printerSettings.PrinterName = printer_ComboBox.Text;
                OpenPrinterPreferencesDialog(printerSettings);

                if (szUserTextboxOutputDir.Equals(szOutputDir))
                {
                    IntPtr pDevMode2 = LoadBlackIceDEVMODE(printer_ComboBox.Text);
                    string szOutputDir2 = GetOutputDirectory(pDevMode2);
                    ReleaseBlackIceDEVMODE(pDevMode2);
                    szOutputDir2 = System.Environment.ExpandEnvironmentVariables(szOutputDir2.Replace("<<", "%").Replace(">>", "%"));
                    conv_Dir_TextBox.Text = szOutputDir2;
                }
            }
            catch
            {
                MessageBox.Show("Error loading printer settings.\nPlease check if the Print Spooler service is running.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }
        /// <summary>
        /// First asks DocumentProperties for the DEVMODE size (mode 0) and allocates that many
        /// bytes. It then calls again with mode 14, which is DM_IN_BUFFER (8) + DM_IN_PROMPT (4) +
        /// DM_OUT_BUFFER (2): the dialog starts from the Black Ice DEVMODE and writes the edited
        /// one into the buffer.
        /// </summary>
        private void OpenPrinterPreferencesDialog(PrinterSettings printerSettings)
        {
            IntPtr hBlackIceDevmode;
            IntPtr pDevMode;
            int sizeNeeded;
            int result;

            hBlackIceDevmode = LoadBlackIceDEVMODE(printer_ComboBox.Text);
            sizeNeeded = DocumentProperties(this.Handle, System.IntPtr.Zero, printerSettings.PrinterName, System.IntPtr.Zero, hBlackIceDevmode, 0);
            pDevMode = Marshal.AllocHGlobal(sizeNeeded);
            result = DocumentProperties(this.Handle, System.IntPtr.Zero, printerSettings.PrinterName, pDevMode, hBlackIceDevmode, 14);

            // 1 is IDOK; if the user cancels, nothing is saved. Both buffers are freed either way.
            if (result == 1) // If OK
            {
                SaveBlackIceDEVMODE(printerName, pDevMode);
            }

            Marshal.FreeHGlobal(pDevMode);
            ReleaseBlackIceDEVMODE(hBlackIceDevmode);
        }

        /// <summary>
        /// Reports false only when PROCESSOR_ARCHITECTURE is x86 and PROCESSOR_ARCHITEW6432 is
        /// unset. A 32-bit process on 64-bit Windows sees x86 plus AMD64 in the second variable, so
        /// it returns true, and native AMD64 also returns true.
        /// </summary>
        public Boolean Is64Bit()
        {
            string envVar = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");
            string programFilesVar = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432");
            if ((envVar == "x86") && (programFilesVar == null))
            {
                return false;
            }
            else
            {
                return true;
            }
        }
    }
}
