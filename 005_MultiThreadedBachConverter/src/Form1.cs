/*
 * Runs a window that drives up to three background conversion workers, one per grid row, each tied
 * to a printer, a profile and its input, converted, processed and failed directories. On load it
 * starts the auto-print library through native calls and fills the three rows from an INI file,
 * falling back to the library's default printer. Clicking a row's Status button runs
 * CheckStartCondition, which copies that row into shared form fields, prepares the directories and
 * the log file, and then hands those fields to a new BIThreads object on its own thread. Workers
 * report back through updateTable and createLogFile, which marshal onto the UI thread. Closing the
 * form writes every row back to the INI file and waits for running workers to end.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.IO;

namespace Multi_Threaded_Bach_Converter
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Each row index 0, 1 and 2 owns one BIThreads object and the Thread running its
        /// runThread. The pair is created fresh on every start of that row, and Form1_FormClosing
        /// checks the Thread for null and IsAlive before asking its worker to stop.
        /// </summary>
        private BIThreads BIThread1;
        private Thread thread1;
        private BIThreads BIThread2;
        private Thread thread2;
        private BIThreads BIThread3;
        private Thread thread3;

        /// <summary>
        /// Path of the INI file the settings were read from. Form1_FormClosing overwrites it with
        /// the application-data path before saving, so settings are always saved there, even when
        /// they were loaded from the file beside the executable.
        /// </summary>
        public string m_szIniFile;
        /// <summary>
        /// Scratch printer name shared by several steps. Form1_Load sets it for each row in turn
        /// just before adding that row, and CheckStartCondition reloads it from the started row's
        /// Printer cell right before the click handler copies it into the worker.
        /// </summary>
        public string m_szActualPrn;

        /// <summary>
        /// Shown in the title label on load and written as the first log line of every start.
        /// </summary>
        public const string VERSION_STR = "14.8.2.376";
        public const string COPYYEAR = "2017";

        /// <summary>
        /// Opened through the shell by help_pictureBox_Click.
        /// </summary>
        public const string ONLINE_HELP = "http://www.quatevio.example/Help/Tools/Auto-print%20SDK/webhelp/Multi-Threaded_Converter_C_Sample.htm";

        /// <summary>
        /// These path and profile fields are working copies, not per-row storage. Form1_Load fills
        /// them for one row at a time, and CheckStartCondition overwrites them from the row being
        /// started with expanded, trimmed paths; the worker receives whatever they hold right after
        /// that check. szLogFile stays empty until a start passes its log checks or the Browse
        /// button picks a file, and while it is empty createLogFile writes only to the screen.
        /// </summary>
        private String szProcDir = String.Empty;
        private String szFailedDir = String.Empty;
        private String szOutPutDir = String.Empty;
        private String szLogDir = String.Empty;
        private String szLogFile = String.Empty;
        private String szInputDir = String.Empty;
        private String szProfileName = String.Empty;
        /// <summary>
        /// Form1_FormClosing does all of its work, saving settings and stopping workers, only while
        /// this is true.
        /// </summary>
        private Boolean initializeOk = true;

        //PRINTERBUFFER
        const int PRINTERBUFFER = 259;

        /// <summary>
        /// GetPrivateProfileString copies the stored value, or the given default when the key or
        /// file is missing, into the StringBuilder, up to bufferSize characters including the
        /// terminating null.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileStringA", CharSet = CharSet.Ansi)]
        static extern int GetPrivateProfileString(string sectionName, string keyName, string defaultValue, StringBuilder returnbuffer, int bufferSize, string fileName);

        /// <summary>
        /// Writes one key per call, creating the file and section when needed but not the folder
        /// that holds the file.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileStringA", CharSet = CharSet.Ansi)]
        static extern int WritePrivateProfileString(string sectionName, string keyName, string keyValue, string fileName);

        /// <summary>
        /// Initialization must succeed in Form1_Load before the other library calls are used; a
        /// failure there closes the form.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPInitialize", CharSet = CharSet.Unicode)]
        static extern bool BIAPInitialize();
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPUnInitialize", CharSet = CharSet.Unicode)]
        static extern bool BIAPUnInitialize();
        /// <summary>
        /// Fills szPrinter with the default printer name. Callers pass a 2048-character buffer with
        /// a matching count and treat an empty result as failure, then read the reason through
        /// BIAPGetLastError.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPGetDefaultPrinterW", CharSet = CharSet.Unicode)]
        static extern bool BIAPGetDefaultPrinter([In, Out] StringBuilder szPrinter, ref UInt32 dwCount);
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPStartPrintingW", CharSet = CharSet.Unicode)]
        static extern bool BIAPStartPrinting(string szPrinter, string szFileName);
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPEndPrinting", CharSet = CharSet.Unicode)]
        static extern bool BIAPEndPrinting();
        /// <summary>
        /// Returns the code of the library's last failure; it is paired with BIAPGetErrorString to
        /// build messages of the form code: text.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPGetLastError", CharSet = CharSet.Unicode)]
        static extern Int32 BIAPGetLastError();
        /// <summary>
        /// Returns a pointer to a native wide string rather than a managed string; the wrapper
        /// below does the conversion.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPGetErrorStringW", CharSet = CharSet.Unicode)]
        static extern IntPtr BIAPGetErrorString_(int errorCode);
        /// <summary>
        /// Used through CheckPrinter to decide whether a saved printer name can be kept or must be
        /// replaced by the default printer.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPIsSupportedPrinterW", CharSet = CharSet.Unicode)]
        static extern bool IsSupportedPrinter(String szPrinter);

        /// <summary>
        /// Reads UTF-16 characters from the returned pointer up to the terminating null and gives
        /// them back as a managed string.
        /// </summary>
        private string BIAPGetErrorString(int iError)
        {
            return (Marshal.PtrToStringUni(BIAPGetErrorString_(iError)));
        }

        /// <summary>
        /// Builds the designer controls. If that throws, the user is told and the form is closed,
        /// so Form1_Load only does useful work after this has succeeded.
        /// </summary>
        public Form1()
        {
            try
            {
                InitializeComponent();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: InitializeComponent: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }

        }

        /// <summary>
        /// Initializes the library, picks the INI file, then adds the grid rows with ids 0, 1 and 2
        /// in that order, unless a step returns early. Every other method addresses rows by these
        /// fixed indices, so the order and count of the rows matter. Each row gets a printer, four
        /// directory texts, a profile, two zero counters, the status Stopped and the Settings
        /// button text.
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {
            //Version info
            label1.Text = "QuateVio Multi-Threaded Converter " + VERSION_STR + " for 32 bit";
            
            // A false result from BIAPInitialize is reported with the library's code and text; an
            // exception from the call lands in the catch below instead. Both paths clear
            // initializeOk and close the form.
            try
            {
                //Initialize Auto-print library.
                if (BIAPInitialize() == false)
                {
                    string resultError;
                    // BIAPGetLastError is called twice, once for the number and once for the text
                    // lookup.
                    resultError = BIAPGetLastError().ToString()
                    + ": " + BIAPGetErrorString(BIAPGetLastError());

                    MessageBox.Show("Error initializing: " + resultError, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    // Clearing initializeOk makes Form1_FormClosing skip saving.
                    initializeOk = false;
                    this.Close();
                    return;
                }
            }
            catch
            {
                // Any exception from the native call lands here, not only a missing library file;
                // the form then closes without saving.
                MessageBox.Show("The sample cannot find the BiAutoPrint32.dll. Please make sure that the file name is BiAutoPrint64.dll and it’s located in the sample executable file’s directory.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                initializeOk = false;
                this.Close();
                return;
            }
            
            try
            {
                // An INI file saved earlier in the user's application-data folder wins. Otherwise
                // the file beside the executable is read, and if neither exists, every read below
                // returns its default value.
                if (File.Exists(System.Environment.GetFolderPath(
                    System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK\\Multi-Threaded Converter C# Sample.ini") == true)
                {
                    m_szIniFile = System.Environment.GetFolderPath(
                    System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK\\Multi-Threaded Converter C# Sample.ini";
                }
                else
                {
                    m_szIniFile = Application.StartupPath + "\\Multi-Threaded Converter C# Sample.ini";
                }

                // Every read uses a buffer of 259 characters, so a longer stored value comes back
                // cut to fit.
                StringBuilder logFileValue = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Multi-Threaded Converter", "logfile", 
                    "%USERPROFILE%\\Documents\\Multi-Threaded Converter C# Sample.txt", logFileValue, PRINTERBUFFER, m_szIniFile);
                // An empty result happens when the key exists with no value; the same default path
                // under the user profile is then used.
                if (logFileValue.Length > 0)
                {
                    log_File_TextBox.Text = logFileValue.ToString();
                }
                else
                {
                  log_File_TextBox.Text = "%USERPROFILE%\\Documents\\Multi-Threaded Converter C# Sample.txt";
                }

                //Default printer
                StringBuilder printerName1 = new StringBuilder(PRINTERBUFFER);
                // A saved printer is kept only when it is non-empty and the library reports it
                // supported; otherwise the library's default printer takes its place for this row.
                GetPrivateProfileString("Printer Settings 1", "Printer Name", "", printerName1, PRINTERBUFFER, m_szIniFile);
                if (printerName1.Length > 0 && CheckPrinter(printerName1.ToString()) == true)
                {
                    m_szActualPrn = printerName1.ToString();
                }
                else
                {
                    StringBuilder szPrinter = new StringBuilder(2048);
                    UInt32 sizePrn = 2048;
                    // If no default printer comes back, the library error is shown and the method
                    // returns before this row and any later rows are added.
                    BIAPGetDefaultPrinter(szPrinter, ref sizePrn);
                    m_szActualPrn = szPrinter.ToString();
                    if (m_szActualPrn.Length == 0)
                    {
                        MessageBox.Show(BIAPGetLastError().ToString() + ": "
                        + BIAPGetErrorString(BIAPGetLastError()), "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                }
                
                // Missing directory keys fall back to the text Not Selected, which the click
                // handler treats as an input directory that is not set yet.
                StringBuilder inputDir1 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 1", "Input Directory", "Not Selected", inputDir1, PRINTERBUFFER, m_szIniFile);
                if (inputDir1.Length > 0)
                {
                    szInputDir = inputDir1.ToString();
                }
                else
                {
                    szInputDir = "Not Selected";
                }

                StringBuilder convertedDir1 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 1", "Converted Directory", "Not Selected", convertedDir1, PRINTERBUFFER, m_szIniFile);
                if (convertedDir1.Length > 0)
                {
                    szOutPutDir = convertedDir1.ToString();
                }
                else
                {
                    szOutPutDir = "Not Selected";
                }

                StringBuilder processedDir1 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 1", "Processed Directory", "Not Selected", processedDir1, PRINTERBUFFER, m_szIniFile);
                if (processedDir1.Length > 0)
                {
                    szProcDir = processedDir1.ToString();
                }
                else
                {
                    szProcDir = "Not Selected";
                }

                StringBuilder failedDir1 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 1", "Failed Directory", "Not Selected", failedDir1, PRINTERBUFFER, m_szIniFile);
                if (failedDir1.Length > 0)
                {
                    szFailedDir = failedDir1.ToString();
                }
                else
                {
                    szFailedDir = "Not Selected";
                }

                StringBuilder profile1 = new StringBuilder(PRINTERBUFFER);
                // A missing profile key falls back to the text Use current printer settings.
                GetPrivateProfileString("Printer Settings 1", "Profile", "Use current printer settings", profile1, PRINTERBUFFER, m_szIniFile);
                if (profile1.Length > 0)
                {
                    szProfileName = profile1.ToString();
                }
                else
                {
                    szProfileName = "Use current printer settings";
                }

                // Values go in column order: hidden id, input, converted, failed, processed,
                // printer, profile, converted count, failed count, Status button text, Settings
                // button text. The cell indices 1 to 9 used throughout this class follow this
                // order.
                listThread.Rows.Add(0, szInputDir, szOutPutDir, szFailedDir, szProcDir, m_szActualPrn, szProfileName, 0, 0, "Stopped", "Setting");
     
                // The second and third rows repeat the same reads under the sections Printer
                // Settings 2 and Printer Settings 3.
                StringBuilder printerName2 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 2", "Printer Name", "", printerName2, PRINTERBUFFER, m_szIniFile);
                if (printerName2.Length > 0 && CheckPrinter(printerName2.ToString()) == true)
                {
                    m_szActualPrn = printerName2.ToString();
                }
                else
                {
                    StringBuilder szPrinter = new StringBuilder(2048);
                    UInt32 sizePrn = 2048;
                    BIAPGetDefaultPrinter(szPrinter, ref sizePrn);
                    m_szActualPrn = szPrinter.ToString();
                    if (m_szActualPrn.Length == 0)
                    {
                        MessageBox.Show(BIAPGetLastError().ToString() + ": "
                            + BIAPGetErrorString(BIAPGetLastError()), "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                }
                StringBuilder inputDir2 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 2", "Input Directory", "Not Selected", inputDir2, PRINTERBUFFER, m_szIniFile);
                if (inputDir2.Length > 0)
                {
                    szInputDir = inputDir2.ToString();
                }

                StringBuilder convertedDir2 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 2", "Converted Directory", "Not Selected", convertedDir2, PRINTERBUFFER, m_szIniFile);
                if (convertedDir2.Length > 0)
                {
                    szOutPutDir = convertedDir2.ToString();
                }

                StringBuilder processedDir2 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 2", "Processed Directory", "Not Selected", processedDir2, PRINTERBUFFER, m_szIniFile);
                if (processedDir2.Length > 0)
                {
                    szProcDir = processedDir2.ToString();
                }

                StringBuilder failedDir2 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 2", "Failed Directory", "Not Selected", failedDir2, PRINTERBUFFER, m_szIniFile);
                if (failedDir2.Length > 0)
                {
                    szFailedDir = failedDir2.ToString();
                }

                StringBuilder profile2 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 2", "Profile", "Use current printer settings", profile2, PRINTERBUFFER, m_szIniFile);
                if (profile2.Length > 0)
                {
                    szProfileName = profile2.ToString();
                }

                // Adds the second row, id 1.
                listThread.Rows.Add(1, szInputDir, szOutPutDir, szFailedDir, szProcDir, m_szActualPrn, szProfileName, 0, 0, "Stopped", "Setting");

                StringBuilder printerName3 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 3", "Printer Name", "", printerName3, PRINTERBUFFER, m_szIniFile);
                if (printerName3.Length > 0 && CheckPrinter(printerName3.ToString()) == true)
                {
                    m_szActualPrn = printerName3.ToString();
                }
                else
                {
                    StringBuilder szPrinter = new StringBuilder(2048);
                    UInt32 sizePrn = 2048;
                    BIAPGetDefaultPrinter(szPrinter, ref sizePrn);
                    m_szActualPrn = szPrinter.ToString();
                    if (m_szActualPrn.Length == 0)
                    {
                        MessageBox.Show(BIAPGetLastError().ToString() + ": "
                            + BIAPGetErrorString(BIAPGetLastError()), "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                }
                StringBuilder inputDir3 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 3", "Input Directory", "Not Selected", inputDir3, PRINTERBUFFER, m_szIniFile);
                if (inputDir3.Length > 0)
                {
                    szInputDir = inputDir3.ToString();
                }

                StringBuilder convertedDir3 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 3", "Converted Directory", "Not Selected", convertedDir3, PRINTERBUFFER, m_szIniFile);
                if (convertedDir3.Length > 0)
                {
                    szOutPutDir = convertedDir3.ToString();
                }

                StringBuilder processedDir3 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 3", "Processed Directory", "Not Selected", processedDir3, PRINTERBUFFER, m_szIniFile);
                if (processedDir3.Length > 0)
                {
                    szProcDir = processedDir3.ToString();
                }

                StringBuilder failedDir3 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 3", "Failed Directory", "Not Selected", failedDir3, PRINTERBUFFER, m_szIniFile);
                if (failedDir3.Length > 0)
                {
                    szFailedDir = failedDir3.ToString();
                }

                StringBuilder profile3 = new StringBuilder(PRINTERBUFFER);
                GetPrivateProfileString("Printer Settings 3", "Profile", "Use current printer settings", profile3, PRINTERBUFFER, m_szIniFile);
                if (profile3.Length > 0)
                {
                    szProfileName = profile3.ToString();
                }

                // Adds the third row, id 2.
                listThread.Rows.Add(2, szInputDir, szOutPutDir, szFailedDir, szProcDir, m_szActualPrn, szProfileName, 0, 0, "Stopped", "Setting");
            }
            catch (Exception ex)
            {
                // Any exception while reading settings or adding rows closes the form.
                MessageBox.Show("Error: Form1_Load: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// Returns the library's verdict on the printer name unchanged.
        /// </summary>
        private bool CheckPrinter(String PrinterName)
        {
            return IsSupportedPrinter(PrinterName);
        }

        /// <summary>
        /// Handles clicks on both button columns; clicks on other cells and on the header row,
        /// whose RowIndex is -1, do nothing.
        /// </summary>
        private void listThread_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                // The Status button's action depends on the cell's current text: Running asks the
                // worker to stop, Stopping does nothing, and any other text starts the row unless
                // its input cell still reads Not Selected.
                if (e.ColumnIndex == listThread.Columns["listStatus"].Index && e.RowIndex >= 0)
                {
                    // Equals compares the stored cell object with the string; the status cell only
                    // ever holds strings written by this class.
                    if (listThread.Rows[e.RowIndex].Cells[e.ColumnIndex].Value.Equals("Running"))
                    {
                        switch (e.RowIndex)
                        {
                            // Only the flag and the cell change here. The cell stays Stopping
                            // until updateTable writes another status for this row.
                            case 0: BIThread1.thStatus = "Stopping";
                                // The row's worker object exists here, because the cell can only
                                // read Running after a start created it or a worker reported that
                                // status.
                                listThread.Rows[0].Cells[9].Value = "Stopping";
                                break;
                            case 1: BIThread2.thStatus = "Stopping";
                                listThread.Rows[1].Cells[9].Value = "Stopping";
                                break;
                            case 2: BIThread3.thStatus = "Stopping";
                                listThread.Rows[2].Cells[9].Value = "Stopping";
                                break;
                        }
                    }
                    else if (listThread.Rows[e.RowIndex].Cells[e.ColumnIndex].Value.Equals("Stopping"))
                    {
                    }
                    else if (listThread.Rows[e.RowIndex].Cells[1].Value.Equals("Not Selected"))
                    {
                        // The input check uses the raw cell text before any expansion, so only the
                        // literal Not Selected is caught here.
                        MessageBox.Show("Please select the input directory to be processed.");
                    }
                    else
                    {
                        switch (e.RowIndex)
                        {
                            case 0:
                                // CheckStartCondition must run first. Besides validating, it loads
                                // the shared fields from this row with expanded paths, and the
                                // lines below copy those fields into the new worker; reordering
                                // would hand the worker another row's values.
                                if (CheckStartCondition(0) == true)
                                {
                                    // A new worker object and thread are made for every start,
                                    // replacing the objects from an earlier run of this row.
                                    BIThread1 = new BIThreads(this);
                                    BIThread1.thID = 0;
                                    BIThread1.thLog = szLogFile;
                                    BIThread1.thInput = szInputDir;
                                    BIThread1.thConv = szOutPutDir;
                                    BIThread1.thFailed = szFailedDir;
                                    BIThread1.thProc = szProcDir;
                                    BIThread1.thPrinter = m_szActualPrn;
                                    BIThread1.thProfileName = szProfileName;
                                    BIThread1.thStatus = "Running";
                                    thread1 = new Thread(new ThreadStart(BIThread1.runThread));
                                    thread1.Start();
                                    // The grid shows Running only once the thread has been
                                    // started.
                                    listThread.Rows[0].Cells[9].Value = "Running";
                                }
                                break;

                            case 1:
                                // Same start sequence for the second row, id 1.
                                if (CheckStartCondition(1) == true)
                                {
                                    BIThread2 = new BIThreads(this);
                                    BIThread2.thID = 1;
                                    BIThread2.thLog = szLogFile;
                                    BIThread2.thInput = szInputDir;
                                    BIThread2.thConv = szOutPutDir;
                                    BIThread2.thFailed = szFailedDir;
                                    BIThread2.thProc = szProcDir;
                                    BIThread2.thPrinter = m_szActualPrn;
                                    BIThread2.thProfileName = szProfileName;
                                    BIThread2.thStatus = "Running";
                                    thread2 = new Thread(new ThreadStart(BIThread2.runThread));
                                    thread2.Start();
                                    listThread.Rows[1].Cells[9].Value = "Running";
                                }
                                break;

                            case 2:
                                // Same start sequence for the third row, id 2.
                                if (CheckStartCondition(2) == true)
                                {
                                    BIThread3 = new BIThreads(this);
                                    BIThread3.thID = 2;
                                    BIThread3.thLog = szLogFile;
                                    BIThread3.thInput = szInputDir;
                                    BIThread3.thConv = szOutPutDir;
                                    BIThread3.thFailed = szFailedDir;
                                    BIThread3.thProc = szProcDir;
                                    BIThread3.thPrinter = m_szActualPrn;
                                    BIThread3.thProfileName = szProfileName;
                                    BIThread3.thStatus = "Running";
                                    thread3 = new Thread(new ThreadStart(BIThread3.runThread));
                                    thread3.Start();
                                    listThread.Rows[2].Cells[9].Value = "Running";
                                }
                                break;
                        }
                    }
                }
                else if (e.ColumnIndex == listThread.Columns["listSetting"].Index && e.RowIndex >= 0)
                {
                    // The settings dialog is filled from the row's cells 1 to 6, shown modally,
                    // and only on OK are its values written back to the same cells. Neither the
                    // shared fields nor a running worker change; new values take effect on the
                    // next start and are saved on close.
                    Settings settingsForm = new Settings();
                    
                    switch (e.RowIndex)
                    {
                        case 0:
                            settingsForm.rowID = 0;
                            // Cells 1 to 6 hold input, converted, failed, processed, printer and
                            // profile, in that order.
                            settingsForm.dirInPath = listThread.Rows[0].Cells[1].Value.ToString();
                            settingsForm.dirConvPath = listThread.Rows[0].Cells[2].Value.ToString();
                            settingsForm.dirFailedPath = listThread.Rows[0].Cells[3].Value.ToString();
                            settingsForm.dirProcPath = listThread.Rows[0].Cells[4].Value.ToString();
                            settingsForm.printerName = listThread.Rows[0].Cells[5].Value.ToString();
                            settingsForm.profileName = listThread.Rows[0].Cells[6].Value.ToString();
                            break;
                        case 1:
                            settingsForm.rowID = 1;
                            settingsForm.dirInPath = listThread.Rows[1].Cells[1].Value.ToString();
                            settingsForm.dirConvPath = listThread.Rows[1].Cells[2].Value.ToString();
                            settingsForm.dirFailedPath = listThread.Rows[1].Cells[3].Value.ToString();
                            settingsForm.dirProcPath = listThread.Rows[1].Cells[4].Value.ToString();
                            settingsForm.printerName = listThread.Rows[1].Cells[5].Value.ToString();
                            settingsForm.profileName = listThread.Rows[1].Cells[6].Value.ToString();
                            break;
                        case 2:
                            settingsForm.rowID = 2;
                            settingsForm.dirInPath = listThread.Rows[2].Cells[1].Value.ToString();
                            settingsForm.dirConvPath = listThread.Rows[2].Cells[2].Value.ToString();
                            settingsForm.dirFailedPath = listThread.Rows[2].Cells[3].Value.ToString();
                            settingsForm.dirProcPath = listThread.Rows[2].Cells[4].Value.ToString();
                            settingsForm.printerName = listThread.Rows[2].Cells[5].Value.ToString();
                            settingsForm.profileName = listThread.Rows[2].Cells[6].Value.ToString();
                            break;
                    }

                    // ShowDialog blocks until the dialog closes; any result other than OK leaves
                    // the row unchanged.
                    if (settingsForm.ShowDialog() == DialogResult.OK)
                    {
                        switch (e.RowIndex)
                        {
                            case 0:
                                listThread.Rows[0].Cells[1].Value = settingsForm.dirInPath;
                                listThread.Rows[0].Cells[2].Value = settingsForm.dirConvPath;
                                listThread.Rows[0].Cells[3].Value = settingsForm.dirFailedPath;
                                listThread.Rows[0].Cells[4].Value = settingsForm.dirProcPath;
                                listThread.Rows[0].Cells[5].Value = settingsForm.printerName;
                                listThread.Rows[0].Cells[6].Value = settingsForm.profileName;
                                break;
                            case 1:
                                listThread.Rows[1].Cells[1].Value = settingsForm.dirInPath;
                                listThread.Rows[1].Cells[2].Value = settingsForm.dirConvPath;
                                listThread.Rows[1].Cells[3].Value = settingsForm.dirFailedPath;
                                listThread.Rows[1].Cells[4].Value = settingsForm.dirProcPath;
                                listThread.Rows[1].Cells[5].Value = settingsForm.printerName;
                                listThread.Rows[1].Cells[6].Value = settingsForm.profileName;
                                break;
                            case 2:
                                listThread.Rows[2].Cells[1].Value = settingsForm.dirInPath;
                                listThread.Rows[2].Cells[2].Value = settingsForm.dirConvPath;
                                listThread.Rows[2].Cells[3].Value = settingsForm.dirFailedPath;
                                listThread.Rows[2].Cells[4].Value = settingsForm.dirProcPath;
                                listThread.Rows[2].Cells[5].Value = settingsForm.printerName;
                                listThread.Rows[2].Cells[6].Value = settingsForm.profileName;
                                break;
                        }
                    }
                    // The dialog is disposed after either outcome.
                    settingsForm.Dispose();
                }

            }
            catch (Exception ex)
            {
                // Any exception in this handler closes the whole form, which runs
                // Form1_FormClosing.
                MessageBox.Show("Error: listThread_CellContentClick: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// Validates a row before its worker starts and, as a side effect, rewrites the shared
        /// fields and the log text box. It returns false at the first failed check, after telling
        /// the user by message box or log line. The log file is checked first so later lines can
        /// reach it, then the processed, converted, failed and input directories, then the
        /// duplicate-input and shared-printer rules.
        /// </summary>
        private bool CheckStartCondition(int rowID)
        {
            try
            {
                //Disable sorting to prevent error
                foreach (DataGridViewColumn dgvc in listThread.Columns)
                {
                    // Sorting is switched off for good on every column, because the code maps grid
                    // rows to workers by position, row 0 to BIThread1 and so on, and a sort would
                    // move rows away from those positions.
                    dgvc.SortMode = DataGridViewColumnSortMode.NotSortable;
                }

                //Check log file directory
                log_File_TextBox.Text = Environment.ExpandEnvironmentVariables(log_File_TextBox.Text.
                    Replace("<<", "%").Replace(">>", "%")).TrimEnd('\\');
                // The text box was just rewritten with its path expanded: <<NAME>> becomes %NAME%
                // first, so <<USERPROFILE>>\Logs\run.txt becomes %USERPROFILE%\Logs\run.txt and
                // then the full profile path, with any trailing backslash removed. The directory
                // part is taken from that result.
                string szPathDir = Path.GetDirectoryName(log_File_TextBox.Text);

                // A missing log directory is created; failure to create it stops the start.
                if (!Directory.Exists(szPathDir))
                {
                    if (createLogDirectory() == false)
                    {
                        return false;
                    }
                }

                // The log directory must pass both the write and the read rule checks.
                if (CheckAccesRules(szPathDir) == false)
                {
                    return false;
                }

                //Check log file
                string szFileName = Path.GetFileName(log_File_TextBox.Text);
                // The extension check is exact and case-sensitive, so run.txt passes while run.TXT
                // is rejected; a name without an extension gives an empty string and is rejected
                // as well.
                string szFileNameExtension = Path.GetExtension(log_File_TextBox.Text);

                // An empty file name is reported in a message box and on the screen log, but not
                // written to any log file.
                if (szFileName.Length < 1)
                {
                    MessageBox.Show("The specified log file is not valid.", 
                            "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    // Timestamps are month/day/year with a 24-hour clock, the same format
                    // updateTable and createLogFile use.
                    string dt = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";
                    logRichTextBox.AppendText(dt + "The specified log file is not valid.");
                    logRichTextBox.ScrollToCaret();
                    logRichTextBox.AppendText(Environment.NewLine);
                    return false;
                }

                if (!szFileNameExtension.Equals(".txt"))
                {
                    MessageBox.Show("The specified log file extension is incorrect, please use txt extension.", 
                            "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    string dt = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";
                    logRichTextBox.AppendText(dt + "The specified log file extension is incorrect, please use txt extension.");
                    logRichTextBox.ScrollToCaret();
                    logRichTextBox.AppendText(Environment.NewLine);
                    return false;
                }

                // These two header lines use szLogFile as it stood before this start, because the
                // new path is assigned only afterwards; on a first start without the Browse button
                // they appear on screen only.
                if (this.createLogFile("Multi-Threaded Converter C# Sample " + VERSION_STR) == false)
                {
                    return false;
                }

                if (this.createLogFile("Log file: " + log_File_TextBox.Text) == false)
                {
                    return false;
                }

                // From here on every createLogFile and updateTable call writes to this one file,
                // which all three workers share.
                szLogFile = log_File_TextBox.Text;

            }
            catch (Exception ex)
            {
                // Any exception in the log-file part, for example from the Path methods, rejects
                // the start.
                MessageBox.Show("Log file exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            try
            {
                // Each following value is read from the started row and logged, so the log records
                // the settings the worker receives.
                m_szActualPrn = listThread.Rows[rowID].Cells[5].Value.ToString();
                if (this.createLogFile("Using printer driver: " + m_szActualPrn) == false)
                {
                    return false;
                }

                szProfileName = listThread.Rows[rowID].Cells[6].Value.ToString();
                if (this.createLogFile("Using Profile: " + szProfileName) == false)
                {
                    return false;
                }

                //Check proc directory
                szProcDir = listThread.Rows[rowID].Cells[4].Value.ToString();
                // The processed path gets the same expansion as the log path; when missing it is
                // created through createProcDirectory, which also replaces szProcDir with its full
                // path.
                szProcDir = Environment.ExpandEnvironmentVariables(szProcDir.
                    Replace("<<", "%")
                    .Replace(">>", "%")).TrimEnd('\\');
                if (!Directory.Exists(szProcDir))
                {
                    if (this.createProcDirectory() == false)
                    {
                        return false;
                    }
                }
                if (CheckAccesRules(szProcDir) == false)
                {
                    return false;
                }
                if (this.createLogFile("Processed directory: " + szProcDir + "\\") == false)
                {
                    return false;
                }

                //Check output directory
                szOutPutDir = listThread.Rows[rowID].Cells[2].Value.ToString();
                szOutPutDir = Environment.ExpandEnvironmentVariables(szOutPutDir.
                    Replace("<<", "%").Replace(">>", "%")).TrimEnd('\\');
                // An empty converted path after expansion and trimming rejects the start with a
                // log line.
                if (szOutPutDir != String.Empty)
                {
                    if (!Directory.Exists(szOutPutDir))
                    {
                        if (this.createOutputDirectory() == false)
                        {
                            return false;
                        }
                    }
                    if (CheckAccesRules(szOutPutDir) == false)
                    {
                        return false;
                    }
                    // Appending a backslash before GetDirectoryName gives back the directory
                    // itself, so C:\out is logged as C:\out\.
                    if (this.createLogFile("Converted (Output) directory: " + Path.GetDirectoryName(szOutPutDir + "\\") + "\\") == false)
                    {
                        return false;
                    }
                }
                else
                {
                    this.createLogFile("Error: Converted (Output) directory): " + szOutPutDir + "\\ is not exists.");
                    return false;
                }

                //Check failed directory
                szFailedDir = listThread.Rows[rowID].Cells[3].Value.ToString();
                // The failed directory follows the same steps as the processed one; the result of
                // its log line is not checked.
                szFailedDir = Environment.ExpandEnvironmentVariables(szFailedDir.
                    Replace("<<", "%").
                    Replace(">>", "%")).TrimEnd('\\');

                if (!Directory.Exists(szFailedDir))
                {
                    if (this.createFailedDirectory() == false)
                    {
                        return false;
                    }
                }
                if (CheckAccesRules(szFailedDir) == false)
                {
                    return false;
                }
                this.createLogFile("Failed converted directory: " + szFailedDir + "\\");

                //Check input directory
                szInputDir = listThread.Rows[rowID].Cells[1].Value.ToString();
                szInputDir = Environment.ExpandEnvironmentVariables(szInputDir.
                    Replace("<<", "%").Replace(">>", "%")).TrimEnd('\\');

                // The input directory is never created here: it must already exist, otherwise the
                // start is rejected with a log line.
                if (!Directory.Exists(szInputDir))
                {
                    this.createLogFile("The Input directory : " + szInputDir + "\\ is not exists.");
                    return false;
                }
                if (CheckAccesRules(szInputDir) == false)
                {
                    return false;
                }

                // All three input cells are compared pairwise as raw text, skipping pairs where
                // either side reads Not Selected. Any match rejects the start, even when neither
                // row of the pair is the one being started: rows 1 and 2 both set to D:\in block
                // starting row 0. Raw text also means <<TEMP>>\in and its expanded form are not
                // seen as equal.
                if ((listThread.Rows[0].Cells[1].Value.ToString().Equals(listThread.Rows[1].Cells[1].Value.ToString())
                    && !listThread.Rows[0].Cells[1].Value.ToString().Equals("Not Selected")
                    && !listThread.Rows[1].Cells[1].Value.ToString().Equals("Not Selected"))
                    || (listThread.Rows[1].Cells[1].Value.ToString().Equals(listThread.Rows[2].Cells[1].Value.ToString())
                    && !listThread.Rows[1].Cells[1].Value.ToString().Equals("Not Selected")
                    && !listThread.Rows[2].Cells[1].Value.ToString().Equals("Not Selected"))
                    || (listThread.Rows[2].Cells[1].Value.ToString().Equals(listThread.Rows[0].Cells[1].Value.ToString())
                    && !listThread.Rows[2].Cells[1].Value.ToString().Equals("Not Selected")
                    && !listThread.Rows[0].Cells[1].Value.ToString().Equals("Not Selected")))
                {
                    this.createLogFile("The configured input directories must be different.");
                    return false;
                }

                this.createLogFile("Input directory: " + szInputDir + "\\");

                // The printer check looks only at rows other than rowID, and a shared printer is
                // refused when the two rows' Status texts differ. Trace: row 0 reads Stopped and
                // is being started, row 1 uses the same printer and reads Running, so the texts
                // differ and the start is refused; if row 1 also reads Stopped, the texts match
                // and the start goes ahead.
                switch (rowID)
                {
                    case 0:
                        if ((listThread.Rows[0].Cells[5].Value.ToString().Equals(listThread.Rows[1].Cells[5].Value.ToString())
                            && !listThread.Rows[0].Cells[9].Value.ToString().Equals(listThread.Rows[1].Cells[9].Value.ToString()))
                            || (listThread.Rows[0].Cells[5].Value.ToString().Equals(listThread.Rows[2].Cells[5].Value.ToString())
                            && !listThread.Rows[0].Cells[9].Value.ToString().Equals(listThread.Rows[2].Cells[9].Value.ToString())))
                        {
                            this.createLogFile("The selected printer must be different.");
                            MessageBox.Show("The selected printer must be different.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            return false;
                        }
                        break;

                    case 1:
                        if ((listThread.Rows[1].Cells[5].Value.ToString().Equals(listThread.Rows[0].Cells[5].Value.ToString())
                            && !listThread.Rows[1].Cells[9].Value.ToString().Equals(listThread.Rows[0].Cells[9].Value.ToString()))
                            || (listThread.Rows[1].Cells[5].Value.ToString().Equals(listThread.Rows[2].Cells[5].Value.ToString())
                            && !listThread.Rows[1].Cells[9].Value.ToString().Equals(listThread.Rows[2].Cells[9].Value.ToString())))
                        {
                            this.createLogFile("The selected printer must be different.");
                            MessageBox.Show("The selected printer must be different.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            return false;
                        }
                        break;

                    case 2:
                        if ((listThread.Rows[2].Cells[5].Value.ToString().Equals(listThread.Rows[0].Cells[5].Value.ToString())
                            && !listThread.Rows[2].Cells[9].Value.ToString().Equals(listThread.Rows[0].Cells[9].Value.ToString()))
                            || (listThread.Rows[2].Cells[5].Value.ToString().Equals(listThread.Rows[1].Cells[5].Value.ToString())
                            && !listThread.Rows[2].Cells[9].Value.ToString().Equals(listThread.Rows[1].Cells[9].Value.ToString())))
                        {
                            this.createLogFile("The selected printer must be different.");
                            MessageBox.Show("The selected printer must be different.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            return false;
                        }
                        break;
                }

                // Reached only after every check passed; the shared fields now hold this row's
                // expanded values for the caller to copy.
                return true;
            }
            catch (Exception ex)
            {
                // Any exception in the directory or row checks rejects the start instead of
                // closing the form.
                MessageBox.Show("Error: CheckStartCondition: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
        }

        /// <summary>
        /// Creates the directory part of the log path when missing and records its full path in
        /// szLogDir; it returns true when the directory already exists. Its success line goes
        /// through createLogFile while szLogFile may still hold the previous path.
        /// </summary>
        public bool createLogDirectory()
        {
            if (Directory.Exists(Path.GetDirectoryName(log_File_TextBox.Text)) == false)
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(Path.GetDirectoryName(log_File_TextBox.Text));
                    szLogDir = di.FullName;
                    createLogFile("Successfully created Log directory: " + Path.GetDirectoryName(log_File_TextBox.Text) + "\\");
                    return true;
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Created Log directory exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    createLogFile("Created Log directory exception: " + ex.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Creates szProcDir when missing and replaces it with the full path from DirectoryInfo, so
        /// a relative entry is resolved against the current directory before it is logged and
        /// handed to the worker.
        /// </summary>
        public bool createProcDirectory()
        {
            if (Directory.Exists(szProcDir) == false)
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(szProcDir);
                    szProcDir = di.FullName;
                    createLogFile("Successfully created Processed directory: " + szProcDir + "\\");
                    return true;
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Created Processed directory exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    createLogFile("Created Processed directory exception: " + ex.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Same steps as createProcDirectory, applied to szFailedDir.
        /// </summary>
        public bool createFailedDirectory()
        {
            if (Directory.Exists(szFailedDir) == false)
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(szFailedDir);
                    szFailedDir = di.FullName;
                    createLogFile("Successfully created Failed directory: " + szFailedDir + "\\");
                    return true;
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Created Failed directory exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    createLogFile("Created Failed directory exception: " + ex.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Same steps as createProcDirectory, applied to szOutPutDir.
        /// </summary>
        public bool createOutputDirectory()
        {
            if (Directory.Exists(szOutPutDir) == false)
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(szOutPutDir);
                    szOutPutDir = di.FullName;
                    createLogFile("Successfully created Converted (Output) directory: " + szOutPutDir + "\\");
                    return true;
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Created Converted (Output) directory exception: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    createLogFile("Created Converted (Output) directory exception: " + ex.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Called by workers with their row id, counters, status text and a log line. From another
        /// thread it re-enters itself through Invoke, which blocks the caller until the UI thread
        /// has run the update. An empty log argument updates only the grid.
        /// </summary>
        public void updateTable(int rowID, int convComp, int convFailed, string status, string log)
        {
            // A timestamp computed on a worker thread is dropped; the re-entered call on the UI
            // thread makes its own.
            string dt = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";
            if (listThread.InvokeRequired)
                    listThread.Invoke((MethodInvoker)delegate
            {
                updateTable(rowID, convComp, convFailed, status, log);
            });
            else
            {
                try
                {
                    if (log != String.Empty)
                    {
                        logRichTextBox.AppendText(dt + log);
                        logRichTextBox.ScrollToCaret();
                        logRichTextBox.AppendText(Environment.NewLine);
                        if (!File.Exists(szLogFile))
                        {
                            File.WriteAllText(szLogFile, dt + log + Environment.NewLine);
                        }
                        else
                        {
                            File.AppendAllText(szLogFile, dt + log + Environment.NewLine);
                        }

                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Log file error: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // Counters are stored as strings in columns 7 and 8 and the status in column 9; a
                // log error above does not stop this update.
                listThread.Rows[rowID].Cells[7].Value = convComp.ToString(); //totalConv
                listThread.Rows[rowID].Cells[8].Value = convFailed.ToString(); //Failed
                listThread.Rows[rowID].Cells[9].Value = status;

                // The log-file controls are enabled only while all three rows read Stopped, so the
                // log path cannot change while any worker is running or any row reads Stopping.
                if (listThread.Rows[0].Cells[9].Value.Equals("Stopped")
                    && listThread.Rows[1].Cells[9].Value.Equals("Stopped")
                    && listThread.Rows[2].Cells[9].Value.Equals("Stopped"))
                {
                    log_File_TextBox.Enabled = true;
                    log_File_Button.Enabled = true;
                }
                else
                {
                    log_File_TextBox.Enabled = false;
                    log_File_Button.Enabled = false;
                }
            }
        }

        /// <summary>
        /// Every message goes to the screen, and also to szLogFile when that is not empty; unlike
        /// updateTable, an empty message is still written. From another thread the call is
        /// marshaled through Invoke, and the result of the UI-thread call is dropped, so only
        /// UI-thread callers see a file write failure as false.
        /// </summary>
        public bool createLogFile(String log)
        {
            string dt = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";
            if (logRichTextBox.InvokeRequired)
                    logRichTextBox.Invoke((MethodInvoker)delegate
            {
                createLogFile(log);
            });
            else
            {
                // Screen text is appended before the file write, so it appears even when the write
                // below fails.
                logRichTextBox.AppendText(dt + log);
                logRichTextBox.ScrollToCaret();
                logRichTextBox.AppendText(Environment.NewLine);

                try
                {
                    if (szLogFile != "")
                    {
                        if (!File.Exists(szLogFile))
                        {
                            File.WriteAllText(szLogFile, dt + log + Environment.NewLine);
                        }
                        else
                        {
                            File.AppendAllText(szLogFile, dt + log + Environment.NewLine);
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Log file error: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Saves the log path and all three rows to the INI file in the application-data folder,
        /// then stops running workers one at a time; both steps run only while initializeOk is
        /// true. The close is never cancelled, so the form closes once the waits end.
        /// </summary>
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                if (initializeOk == true)
                {
                    // WritePrivateProfileString does not create folders, so the folder is made
                    // first.
                    if (!Directory.Exists(System.Environment.GetFolderPath(
                        System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK") == true)
                    {
                        Directory.CreateDirectory(System.Environment.GetFolderPath(
                            System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK");
                    }

                    m_szIniFile = System.Environment.GetFolderPath(
                        System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK\\Multi-Threaded Converter C# Sample.ini";

                    // Values saved are the raw cell texts, which may still hold <<NAME>> forms or
                    // Not Selected; the log path is the text box as last rewritten, expanded if a
                    // start ran.
                    WritePrivateProfileString("Multi-Threaded Converter", "logfile", log_File_TextBox.Text, m_szIniFile);

                    // Key names and cell indices mirror the reads in Form1_Load: 5 printer, 1
                    // input, 2 converted, 4 processed, 3 failed, 6 profile.
                    WritePrivateProfileString("Printer Settings 1", "Printer Name", listThread.Rows[0].Cells[5].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 1", "Input Directory", listThread.Rows[0].Cells[1].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 1", "Converted Directory", listThread.Rows[0].Cells[2].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 1", "Processed Directory", listThread.Rows[0].Cells[4].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 1", "Failed Directory", listThread.Rows[0].Cells[3].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 1", "Profile", listThread.Rows[0].Cells[6].Value.ToString(), m_szIniFile);

                    WritePrivateProfileString("Printer Settings 2", "Printer Name", listThread.Rows[1].Cells[5].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 2", "Input Directory", listThread.Rows[1].Cells[1].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 2", "Converted Directory", listThread.Rows[1].Cells[2].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 2", "Processed Directory", listThread.Rows[1].Cells[4].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 2", "Failed Directory", listThread.Rows[1].Cells[3].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 2", "Profile", listThread.Rows[1].Cells[6].Value.ToString(), m_szIniFile);

                    WritePrivateProfileString("Printer Settings 3", "Printer Name", listThread.Rows[2].Cells[5].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 3", "Input Directory", listThread.Rows[2].Cells[1].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 3", "Converted Directory", listThread.Rows[2].Cells[2].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 3", "Processed Directory", listThread.Rows[2].Cells[4].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 3", "Failed Directory", listThread.Rows[2].Cells[3].Value.ToString(), m_szIniFile);
                    WritePrivateProfileString("Printer Settings 3", "Profile", listThread.Rows[2].Cells[6].Value.ToString(), m_szIniFile);
                    
                    // Disabling the grid blocks new Start, Stop or Settings clicks while the waits
                    // below pump messages.
                    listThread.Enabled = false;
                    if (thread1 != null
                        && thread1.IsAlive)
                    {
                        // This is the same stop request the Status button makes.
                        BIThread1.thStatus = "Stopping";
                        listThread.Rows[0].Cells[9].Value = "Stopping";
                        // Application.DoEvents keeps the UI message loop running during the wait.
                        // A worker that reports through updateTable or createLogFile blocks in
                        // Control.Invoke until the UI thread runs that call, so a wait that pumps
                        // no messages would never see the thread end. The loop ends only when
                        // runThread has returned.
                        while (thread1.IsAlive)
                        {
                            Application.DoEvents();
                        }
                    }
                    // Workers are stopped in row order, so a later worker keeps running until
                    // every earlier one has ended.
                    if (thread2 != null
                        && thread2.IsAlive)
                    {
                        BIThread2.thStatus = "Stopping";
                        listThread.Rows[1].Cells[9].Value = "Stopping";
                        while (thread2.IsAlive)
                        {
                            Application.DoEvents();
                        }
                    }
                    if (thread3 != null
                        && thread3.IsAlive)
                    {
                        BIThread3.thStatus = "Stopping";
                        listThread.Rows[2].Cells[9].Value = "Stopping";
                        while (thread3.IsAlive)
                        {
                            Application.DoEvents();
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // An exception while saving or stopping is shown, and Close is called again.
                MessageBox.Show("Error: Form1_FormClosing: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        /// <summary>
        /// Lets the user pick the log file; the choice takes effect at once through szLogFile, not
        /// only at the next start.
        /// </summary>
        private void log_File_Button_Click(object sender, EventArgs e)
        {
            SaveFileDialog dialog = new SaveFileDialog();
            // The presets sit in a try with an empty catch because the Path methods can throw on
            // the text box contents; the dialog then opens without them.
            try
            {
                dialog.Filter = "Log Files (*.txt)|*.txt";
                dialog.DefaultExt = "txt";
                dialog.InitialDirectory = Path.GetDirectoryName(
                    log_File_TextBox.Text);
                dialog.FileName = Path.GetFileName(
                    log_File_TextBox.Text);
                dialog.RestoreDirectory = true;
            }
            catch { }

            // The choice is kept only when the dialog returns OK and the chosen folder passes the
            // access checks; otherwise the text box keeps its old value.
            if (dialog.ShowDialog() == DialogResult.OK && 
                CheckAccesRules(Path.GetDirectoryName(dialog.FileName)) == true)
            {
                log_File_TextBox.Text = dialog.FileName;
                szLogDir = Path.GetDirectoryName(log_File_TextBox.Text);
                szLogFile = log_File_TextBox.Text;
            }
        }

        /// <summary>
        /// Makes two passes over the folder's access rules, first for Write and then for Read,
        /// counting rules for every identity in the list rather than only the current user. Each
        /// pass needs at least one Allow rule carrying every bit of that right and no Deny rule
        /// carrying them all. A failed pass or any exception, such as a missing folder, shows a
        /// warning and returns false.
        /// </summary>
        public bool CheckAccesRules(String szPath)
        {
            bool bWrite = false;
            bool bDeny = false;

            DirectorySecurity dSecurity;
            AuthorizationRuleCollection collectionRule;

            try
            {               
                // Retrieve a DirectorySecurity object that encapsulates the access control list (ACL) 
                // entries for the specified directory.
                dSecurity = StandIns.DirectoryAccess.GetAccessControl(szPath);
                // A null result returns false without a message.
                if (dSecurity == null)
                    return false;

                // Obtain the collection of access rules for a specified security identifier type. 
                // This method returns a collection of rules that are inherited from parent containers.
                // This method also returns a collection of rules that are not inherited from parent containers.
                collectionRule = dSecurity.GetAccessRules(true, true, typeof(SecurityIdentifier));
                if (collectionRule == null)
                    return false;

                // Run through every FileSystemACE object and check the rights.
                foreach (FileSystemAccessRule fRule in collectionRule)
                {
                    // The mask test needs every Write bit in the rule, so a rule with only
                    // WriteData counts as neither Allow nor Deny here.
                    if ((FileSystemRights.Write & fRule.FileSystemRights) == FileSystemRights.Write)
                    {
                        if (fRule.AccessControlType == AccessControlType.Allow)
                        {
                            bWrite = true;
                        }
                        else if (fRule.AccessControlType == AccessControlType.Deny)
                        {
                            //Deny usually overrrides any Allow
                            bDeny = true;
                        }
                    }
                }

                // Trace: one Allow rule with FullControl and one Deny rule with Write set both
                // flags, so the folder is rejected.
                if (bWrite == false || bDeny == true)
                {
                    MessageBox.Show("The specified directory " + szPath + 
                        "\\ is not accessible for this user. Please contact the system administrator.",
                        "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }

                bool bModify = false;
                bool bDeny2 = false;

                // Retrieve a DirectorySecurity object that encapsulates the access control list (ACL) 
                // entries for the specified directory.
                dSecurity = StandIns.DirectoryAccess.GetAccessControl(szPath);
                if (dSecurity == null)
                    return false;

                // Obtain the collection of access rules for a specified security identifier type. 
                // This method returns a collection of rules that are inherited from parent containers.
                // This method also returns a collection of rules that are not inherited from parent containers.
                collectionRule = dSecurity.GetAccessRules(true, true, typeof(SecurityIdentifier));
                if (collectionRule == null)
                    return false;

                // Run through every FileSystemACE object and check the rights.
                foreach (FileSystemAccessRule fRule in collectionRule)
                {
                    // Same full-mask test, this time against the Read right.
                    if ((FileSystemRights.Read & fRule.FileSystemRights) == FileSystemRights.Read)
                    {
                        if (fRule.AccessControlType == AccessControlType.Allow)
                        {
                            bModify = true;
                        }
                        else if (fRule.AccessControlType == AccessControlType.Deny)
                        {
                            //Deny usually overrrides any Allow
                            bDeny2 = true;
                        }
                    }
                }

                // bModify is set by Read Allow rules; the folder passes only if such a rule exists
                // and no Read Deny rule does.
                if (bModify == false || bDeny2 == true)
                {
                    MessageBox.Show("The specified directory " + szPath +
                        "\\ is not accessible for this user. Please contact the system administrator.",
                        "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }

                return true;
            }
            catch
            {
                MessageBox.Show("The specified directory " + szPath + 
                    "\\ is not accessible for this user. Please contact the system administrator.",
                "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
        }

        /// <summary>
        /// Opens the help page through the shell's default handler; any failure shows a warning.
        /// </summary>
        private void help_pictureBox_Click(object sender, EventArgs e)
        {
            try
            {
                System.Diagnostics.Process proc =
                    StandIns.Shell.Start(ONLINE_HELP);
            }
            catch (Exception)
            {
                MessageBox.Show("Error opening web page.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
