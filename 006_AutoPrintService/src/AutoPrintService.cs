/*
 * Runs as a Windows service that watches a configured directory and hands each new file to a
 * BiAutoPrint job on its own thread, with one free printer per job. OnStart starts ServiceMain on
 * a background thread. ServiceMain waits until the service reports Running, then calls
 * CheckStartCondition, which reads the INI file beside the assembly, checks the log and the four
 * work directories, fills the printer list, resolves the profile and waits for the spooler. A
 * FileSystemWatcher feeds new paths into tempFileList through OnChanged, and every three seconds
 * ServiceMain moves that list into filePath and gives each file the first printer in printers.
 * tempFileList is the lock shared by the watcher callback and the main loop, and stopRequested
 * ends the loop.
 */
namespace AutoPrintService
{
    using System;
    using System.IO;
    using System.Text;
    using System.Threading;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using System.ServiceProcess;
    using Microsoft.Win32;
    using System.Security.AccessControl;
    using System.Security.Principal;

    /// <summary>
    /// CheckStartCondition reads its configuration once into private fields. The lists filePath,
    /// tempFileList and printers are shared between the watcher callback, the polling loop and the
    /// print threads it starts.
    /// </summary>
    public class AutoPrintService : ServiceBase
    {
        #region Native functions
        /// <summary>
        /// Win32 INI reader. It copies at most bufferSize characters, including the terminator, and
        /// writes defaultValue when the key or file is missing. Every caller passes an empty
        /// default and then tests the length, so a missing key and an empty value are treated the
        /// same.
        /// </summary>
        [DllImport("kernel32", CharSet = CharSet.Ansi)]
        private static extern int GetPrivateProfileString(string sectionName, string keyName, string defaultValue, StringBuilder returnbuffer, int bufferSize, string fileName);
        /// <summary>
        /// Returns nDefault when the key is missing. CheckStartCondition passes 1, so an INI file
        /// without "Number of Printers" configures exactly one printer.
        /// </summary>
        [DllImport("kernel32.dll")]
        static extern uint GetPrivateProfileInt(string sectionName, string lpKeyName, int nDefault, string lpFileName);
        /// <summary>
        /// BIAPInitialize must succeed before the printer checks in AddPrinter. Each call to it in
        /// this class is followed by BIAPUnInitialize on both the success and failure paths.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        private static extern bool BIAPInitialize();
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        private static extern bool BIAPUnInitialize();
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        private static extern Int16 BIAPGetLastError();
        /// <summary>
        /// Returns a pointer to a UTF-16 string. Callers use the managed wrapper BIAPGetErrorString
        /// below, which copies that text into a string, and never touch the pointer.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPGetErrorStringW", CharSet = CharSet.Unicode)]
        private static extern IntPtr BIAPGetErrorString_(Int32 errorCode);
        /// <summary>
        /// Used only by CheckPrinterDriver, together with BIAPIsSupportedPrinter. That pairing
        /// tells an installed driver that is too old apart from a name that is not such a printer
        /// at all.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        private static extern bool BIAPIsBlackIcePrinter(string szPrinter);
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        private static extern bool BIAPIsSupportedPrinter(string szPrinter);
        /// <summary>
        /// Returns a handle that checkProfile releases with ReleaseBlackIceDEVMODE on both of its
        /// return paths.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr LoadBlackIceDEVMODE(string szPrinter);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        private static extern bool ReleaseBlackIceDEVMODE(IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        private static extern int GetNumberOfProfiles(string szPrinter, ref int profileCount);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        private static extern bool GetProfileName(string szPrinter, uint iProfile, [In, Out] StringBuilder profileName, ref uint size);
        [DllImport("Advapi32.dll")]
        public static extern bool QueryServiceStatus(IntPtr hService, IntPtr lpServiceStatus);
        [DllImport("Advapi32.dll")]
        public static extern bool SetServiceStatus(IntPtr hServiceStatus, IntPtr lpServiceStatus);
        [DllImport("eLicense.dll", EntryPoint = "eLic_Initialize", CharSet = CharSet.Ansi)]
        static extern int eInitialize(int ProductID, string ProductName, string company, string email);
        [DllImport("eLicense.dll", EntryPoint = "eLic_GetDemoPeriodFromLN", CharSet = CharSet.Ansi)]
        static extern uint GetDemoPeriodFromLN(string licenseN, ref uint Day);
        [DllImport("eLicense.dll", EntryPoint = "eLic_GetDemoDateFromLN", CharSet = CharSet.Ansi)]
        static extern uint GetDemoDateFromLN(string licenseN, ref uint Year, ref uint Month, ref uint Day);
        #endregion

        #region Get Error String with IntPtr input for BiAutoPrint DLL
        /// <summary>
        /// Copies the native UTF-16 string into managed text. A zero pointer gives null from
        /// PtrToStringUni, and string concatenation in the callers turns that null into empty text.
        /// </summary>
        string BIAPGetErrorString(int iError)
        {
            return Marshal.PtrToStringUni(BIAPGetErrorString_(iError));
        }
        #endregion
        

        /// <summary>
        /// Set only by IsFoxitReaderInstalled, when the registry names an executable that exists.
        /// Otherwise it stays empty and is passed to every job as is.
        /// </summary>
        private string sFoxitExePath = string.Empty;
    /// <summary>
    /// Controller for this service's own name. stopService uses it to ask for a stop from inside
    /// the worker thread and then closes it.
    /// </summary>
    public ServiceController service = new ServiceController("Auto Print Multi-Threaded Service C# Sample");
        /// <summary>
        /// The batch currently being printed. ServiceMain rebuilds it from tempFileList and
        /// OnChanged reads it for duplicate checks, both while holding the tempFileList lock.
        /// </summary>
        public List<string> filePath = new List<string>();
        /// <summary>
        /// Paths waiting for the next batch, filled by OnChanged and by the startup scan and
        /// emptied by ServiceMain. Every access in this class locks this list.
        /// </summary>
        public List<String> tempFileList = new List<String>();
        /// <summary>
        /// Printers free to take a job, filled at start by AddPrinter in INI order. ServiceMain
        /// takes and removes the first entry for each file and keeps waiting while the list is
        /// empty.
        /// </summary>
        public volatile List<string> printers = new List<string>();

        #region Variables
        /// <summary>
        /// The numbers match the Win32 service state codes, and the enum is uint-sized, so
        /// SERVICE_STATUS.currentState marshals directly as this enum.
        /// </summary>
        public enum CurrentState : uint
        {
            SERVICE_STOPPED = 1,
            SERVICE_START_PENDING = 2,
            SERVICE_STOP_PENDING = 3,
            SERVICE_RUNNING = 4,
            SERVICE_CONTINUE_PENDING = 5,
            SERVICE_PAUSE_PENDING = 6,
            SERVICE_PAUSED = 7,
        };

        /// <summary>
        /// Runs ServiceMain. OnStop joins it, so a stop waits until ServiceMain returns.
        /// </summary>
        protected Thread biThread;
        /// <summary>
        /// Set by OnStop and stopService. ServiceMain checks it in its outer loop, in the per-file
        /// loop and in the printer wait, so a stop takes effect at the next of those checks.
        /// </summary>
        protected bool stopRequested;
        protected string serviceName;

        /// <summary>
        /// Used only by ServiceMain to wait until the service reports Running before any startup
        /// work begins.
        /// </summary>
        private readonly ServiceController biService;
        /// <summary>
        /// Path read from the logfile key. createLogFile appends to it once it is set.
        /// </summary>
        private string logFile;
        /// <summary>
        /// Written only by createLogDirectory, as the full path of the directory it created.
        /// </summary>
        private string logFileDir;
        private string failedDir;
        private string convDir;
        private string procDir;
        private string monDir;
        /// <summary>
        /// Seconds that CheckStartCondition sleeps before waiting for the spooler. A missing or
        /// non-numeric INI value gives 1.
        /// </summary>
        private int startupDelay;
        /// <summary>
        /// Passed to every job. It is empty when the INI value is blank or when the first printer
        /// has no profile with that exact name, and empty means current printer settings.
        /// </summary>
        private string profileName;
        public bool isPrinting; 
        /// <summary>
        /// 1 only when IsAdobeReaderInstalled is false and IsFoxitReaderInstalled is true; 0 in
        /// every other case. It is passed to each job unchanged.
        /// </summary>
        private int iUseFoxit;
                
        /// <summary>
        /// Raises Created on a thread-pool thread, which runs OnChanged while ServiceMain's loop
        /// runs at the same time.
        /// </summary>
        public FileSystemWatcher watcher;
        /// <summary>
        /// Replaced for every job. Each print thread is bound to the runAutoPrint method of the
        /// instance that existed when it was created, so a later replacement does not affect
        /// running jobs.
        /// </summary>
        private BiAutoPrint BiAPClass;
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Seven 32-bit fields in the Win32 SERVICE_STATUS order, so Marshal.SizeOf gives 7 × 4 =
        /// 28 bytes for the unmanaged buffer.
        /// </summary>
        public struct SERVICE_STATUS
        {
            public UInt32 serviceType;
            public AutoPrintService.CurrentState currentState;
            public UInt32 controlsAccepted;
            public UInt32 win32ExitCode;
            public UInt32 serviceSpecificExitCode;
            public UInt32 checkPoint;
            public UInt32 waitHint;
        };
        #endregion
        #region Query/Set service status
        /// <summary>
        /// Allocates a buffer the size of SERVICE_STATUS, lets the native call fill it, copies it
        /// into the out struct and frees the buffer. The struct is copied whatever the call
        /// returned, so check the bool before using lpServiceStatus.
        /// </summary>
        public static bool QueryServiceStatus(IntPtr hService, out SERVICE_STATUS lpServiceStatus)
        {
            IntPtr statusBuffer = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(SERVICE_STATUS)));
            bool ret = QueryServiceStatus(hService, statusBuffer);
            lpServiceStatus = (SERVICE_STATUS)Marshal.PtrToStructure(statusBuffer, typeof(SERVICE_STATUS));
            Marshal.FreeHGlobal(statusBuffer);

            return ret;
        }
        /// <summary>
        /// Copies the struct into a new unmanaged buffer, passes it to the native call and frees it
        /// afterwards. fDeleteOld is false because the new buffer holds no earlier structure to
        /// release.
        /// </summary>
        public static bool SetServiceStatus(IntPtr hServiceStatus, SERVICE_STATUS lpServiceStatus)
        {
            IntPtr statusBuffer = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(SERVICE_STATUS)));
            Marshal.StructureToPtr(lpServiceStatus, statusBuffer, false);
            bool ret = SetServiceStatus(hServiceStatus, statusBuffer);
            Marshal.FreeHGlobal(statusBuffer);

            return ret;
        }
        #endregion

        /// <summary>
        /// InitializeComponent sets ServiceName to the same text as serviceName. That text is also
        /// the event-log source in MakeLogEntry and the name biService waits on, so all three must
        /// stay equal.
        /// </summary>
        public AutoPrintService()
        {
            InitializeComponent();
            serviceName = "Auto Print Multi-Threaded Service C# Sample";
            biService = new ServiceController(serviceName);
            stopRequested = false;
        }

        /// <summary>
        /// Returns right after starting the worker, so the service control manager sees the start
        /// complete quickly. All configuration and license checks run later in ServiceMain.
        /// </summary>
        protected override void OnStart(string[] args)
        {
            try
            {
                ThreadStart threadStart = new ThreadStart(this.ServiceMain);
                biThread = new Thread(threadStart);
                // A background thread does not keep the process alive on its own once the service
                // host ends.
                biThread.IsBackground = true;
                stopRequested = false;
                biThread.Start();
                this.ExitCode = 0;
            }
            catch (Exception ex)
            {
                MakeLogEntry(String.Format("{0}", "ERROR: " + ex.Message), System.Diagnostics.EventLogEntryType.Error);
            }
            base.OnStart(args);
        }

        /// <summary>
        /// Sets the flags and then blocks until ServiceMain returns. ServiceMain notices the flag
        /// only at its checks, so a stop can take up to the three-second sleep plus the step in
        /// progress.
        /// </summary>
        protected override void OnStop()
        {
            isPrinting = true;
            stopRequested = true;
            biThread.Join();

            this.ExitCode = 0;

            base.OnStop();
        }

        /// <summary>
        /// Writes to the Windows event log with serviceName as the source. Any failure, such as a
        /// source that cannot be registered, is swallowed, so logging never throws into callers.
        /// </summary>
        public void MakeLogEntry(string entry, System.Diagnostics.EventLogEntryType type)
        {
            try
            {
                System.Diagnostics.EventLog.WriteEntry(serviceName, entry, type);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Called from ServiceMain when a startup check fails. It waits three seconds, sets the
        /// stop flags, writes a line to the log file, sets ExitCode to -1 so a nonzero exit is
        /// reported, and then asks the service controller to stop this service.
        /// </summary>
        protected void stopService()
        {
            Thread.Sleep(3000);
            
            isPrinting = true;
            stopRequested = true;
            createLogFile("Auto-print Multi-Threaded Service C# Sample stopped");
            this.ExitCode = -1;
            service.Stop();
            service.Close();
        }

        protected void ServiceMain()
        {
            // WaitForStatus polls until the service reports Running, which happens after OnStart
            // returns, so no startup work runs while the start is still pending.
            biService.WaitForStatus(ServiceControllerStatus.Running);


            // Both checks run before the watcher exists, so when either fails the service stops
            // without ever queueing a file.
            if (CheckStartCondition() == false)
            {
                MakeLogEntry(String.Format("Error checking Start Conditions!"),  System.Diagnostics.EventLogEntryType.Error);
                stopService();
                return;
            }
            if (CheckLicensed() == false)
            {
                stopService();
                return;
            }

            // Only Created is subscribed below, so files renamed into the directory and changes to
            // existing files queue nothing, whatever NotifyFilter includes.
            watcher = new FileSystemWatcher();
            // 1048576 bytes (1 MB) for the watcher's event buffer. Many files created at once
            // overflow it later than they would the default size.
            watcher.InternalBufferSize = 1048576;
            watcher.Filter = "*.*";
            // IncludeSubdirectories keeps its default here, so the watcher reports files created
            // directly in monDir, while the startup scan below also walks subdirectories.
            watcher.Path = monDir;
            watcher.NotifyFilter = NotifyFilters.LastAccess | NotifyFilters.LastWrite
                                                            | NotifyFilters.FileName;
            watcher.Created += new FileSystemEventHandler(OnChanged);
            // Handlers are attached before raising is enabled, so no event arrives without a
            // handler.
            watcher.EnableRaisingEvents = true;
            createLogFile("Auto-print Multi-Threaded Service C# Sample started");
            // Only logs the evaluation status; its result does not stop the service.
            CheckLicense();

            // Files that were already in the directory when the service started are queued here,
            // subdirectories included, since the watcher reports only new ones.
            if (Directory.GetFiles(monDir, "*", SearchOption.AllDirectories).Length > 0)
            {
                lock (tempFileList)
                {
                    tempFileList.AddRange(Directory.GetFiles(monDir, "*.*", SearchOption.AllDirectories));
                }
            }

            // Polls every three seconds. A stop request is seen at the top of each pass, so the
            // last pass may still start a batch before the loop ends.
            while (!stopRequested)
            {
                Thread.Sleep(3000);
                try
                {
                    // Reading the count under the lock keeps the test consistent with what
                    // OnChanged adds; the actual handover happens under a second lock below.
                    int copyCount = 0;
                    lock (tempFileList)
                    {
                        copyCount = tempFileList.Count;
                    }
                    if (copyCount > 0)
                    {
                        createLogFile("Started printing.");
                        // Copy and clear under one lock, the one OnChanged holds while it reads
                        // both lists, so a path added by OnChanged in between lands in the next
                        // batch instead of being lost or printed twice.
                        lock (tempFileList)
                        {
                            filePath.Clear();
                            filePath.AddRange(tempFileList);
                            tempFileList.Clear();
                        }
                        
                        // Files are handed out in queue order. Each one blocks here until a
                        // printer is free, so a batch of five files with two printers starts two
                        // jobs at once and then waits for the list to refill.
                        foreach (string file in filePath)
                        {
                            if (stopRequested)
                            {
                                break;
                            }

                            // Spins while printers is empty. The only ways out are taking a
                            // printer or a stop request.
                            bool waitingForPrinter = true;
                            while (waitingForPrinter)
                            {
                                // Holding the printers lock keeps the count test, the read of
                                // printers[0] and RemoveAt together against other code that locks
                                // this list.
                                lock (printers)
                                {
                                    // This break leaves only the wait loop. The stopRequested
                                    // check at the top of the foreach then ends the batch.
                                    if (stopRequested)
                                    {
                                        break;
                                    }
                                    //if none of the printers are ready, and if the service is stopped,
                                    //it should exit from loop
                
                                    if (printers.Count > 0)
                                    {
                                        // A new BiAutoPrint per job carries every per-job setting.
                                        // The this reference gives the job access to this service
                                        // instance.
                                        BiAPClass = new BiAutoPrint(this);
                                        BiAPClass.apInput = file;
                                        BiAPClass.apOutput = convDir;
                                        BiAPClass.apFailed = failedDir;
                                        BiAPClass.apProc = procDir;
                                        // The first free printer always takes the job. With two
                                        // printers named A and B in that order, the first file
                                        // goes to A and the next to B.
                                        BiAPClass.apPrinter = printers[0];
                                        BiAPClass.apProfile = profileName;
                                        BiAPClass.apLog = logFile;
                                        BiAPClass.apUseFoxit = iUseFoxit;
                                        BiAPClass.apFoxitPath = sFoxitExePath;
                                        // runAutoPrint runs on its own thread, so several files
                                        // print at the same time, one per printer taken from the
                                        // list. The apartment state must be set before Start.
                                        Thread runPrint = new Thread(new ThreadStart(BiAPClass.runAutoPrint));
                                        runPrint.SetApartmentState(ApartmentState.STA);
                                        // Monitor locks are reentrant, so this inner lock taken by
                                        // the same thread does not block.
                                        lock (printers)
                                        {
                                            // Removing the printer marks it busy, so later files
                                            // wait until the list is non-empty again.
                                            printers.RemoveAt(0);
                                        }
                                        runPrint.Start();
                                        // Setting the flag and breaking both end the wait; the
                                        // break also leaves the lock block at once.
                                        waitingForPrinter = false;
                                        break;
                                    }
                                }
                            }
                            // A short pause between handing out jobs, also taken when a stop
                            // request ended the wait.
                            Thread.Sleep(10);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception ends only the current pass; the loop continues on the next
                    // three-second tick.
                    createLogFile("Error: " + ex.Message);
                }
            }

            // Written once ServiceMain's loop has ended, whether the stop came from OnStop or from
            // stopService.
            createLogFile("Auto-print Multi-Threaded Service C# Sample stopped");
        }

        
        /// <summary>
        /// Runs on a watcher thread for each created entry and queues its path for ServiceMain,
        /// skipping duplicates and names that start with "~", such as "~$report.docx".
        /// </summary>
        void OnChanged(object sender, FileSystemEventArgs e)
        {
            try
            {
                if (e.ChangeType == WatcherChangeTypes.Created)
                {
                    if (!e.Name.StartsWith("~"))
                    {
                        //checks if filenames inside the tempFileList and in the filePath list contain the newly created file
                        bool isNew = false;
                        lock (tempFileList)
                        {
                            // isNew is true only when the path is in neither
                            // the pending list nor the batch being printed, and only then is the
                            // path queued. The comparison is ordinal and case-sensitive, so the
                            // same file seen with a different letter case counts as new.
                            isNew = !ContainsLoop(tempFileList, e.FullPath) && !ContainsLoop(filePath, e.FullPath);
                        }
                        // A file that is gone before it can be read is not queued.
                        if (isNew == true && CheckFileHasCopied(e.FullPath))
                        {
                            // CheckFileHasCopied blocks this watcher callback until File.OpenRead
                            // succeeds, so a path is queued only once the file can be opened for
                            // reading.
                            lock (tempFileList)
                            {
                                //if not it adds the new filename
                                tempFileList.Add(e.FullPath);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures here go to the log file only and drop that single event.
                createLogFile("OnChanged error: " + ex.Message);
            }
        }

        //checks if the list contains a value
        private bool ContainsLoop(List<String> list, String value)
        {
            // Linear scan with ordinal == comparison, so the cost grows with the list length. An
            // empty list returns false.
            for (int i = 0; i < list.Count; i++)
            {
                if (list[i] == value)
                {
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// Appends one line of the form "&lt;two-digit month/day/year&gt; &lt;24-hour time&gt;,
        /// message" to logFile, using local time.
        /// </summary>
        internal void createLogFile(string log)
        {
            try
            {  
                string date = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";
                if (!File.Exists(logFile))
                {
                    // WriteAllText creates the file when it does not exist; either branch leaves
                    // exactly one new line at the end.
                    File.WriteAllText(logFile, date + log + Environment.NewLine);
                }
                else
                {
                    File.AppendAllText(logFile, date + log + Environment.NewLine);
                }
            }
            catch (Exception ex)
            {
                // Log-file failures go to the event log instead, so a bad log path never
                // interrupts the caller.
                MakeLogEntry(String.Format("{0}", "Error creating Log file: " + ex.Message), System.Diagnostics.EventLogEntryType.Error);
            }
       }

        /// <summary>
        /// Reads and checks every setting in order: log file, printers, the monitored, processed,
        /// failed and converted directories, profile, reader choice and startup delay, and then
        /// waits for the spooler. It returns false at the first failure, and fields set before that
        /// point keep their values.
        /// </summary>
        internal bool CheckStartCondition()
        {
            //read the paths form the Auto Print Multi-Threaded Service C# Sample.ini file
            string sIniFile = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase) + "\\" + "Auto Print Multi-Threaded Service C# Sample.ini";
            // Drops the first six characters, the URI scheme prefix that the CodeBase value leaves
            // in front of the directory, so the INI path becomes a plain file path beside the
            // assembly.
            sIniFile = sIniFile.Remove(0, 6);

            //read the log file path from the ini file
            try
            {
                //read log file path
                StringBuilder logFilePath = new StringBuilder(256);

                GetPrivateProfileString("AutoPrint Multi-Threaded Service", "logfile", "", logFilePath, 256, sIniFile);
                logFile = logFilePath.ToString();
                string logFileName = System.IO.Path.GetFileName(logFile);
                string logFileEx = System.IO.Path.GetExtension(logFile);

                // An empty value, or one ending in a separator, has no file name and stops startup
                // before anything is written to the log file.
                if (logFileName.Length < 1)
                {
                    MakeLogEntry(String.Format("{0}", "Error reading Log file location from " + sIniFile), System.Diagnostics.EventLogEntryType.Error);
                    return false;
                }
                MakeLogEntry(String.Format("{0}", "Log file: " + logFile), System.Diagnostics.EventLogEntryType.Information);
                // A bare file name gives an empty directory here; a missing directory is created
                // before the access check.
                string logDirectory = System.IO.Path.GetDirectoryName(logFile);
                if ((System.IO.Directory.Exists(logDirectory) == false))
                {
                    if (createLogDirectory() == false)
                    {
                        createLogFile("Error creating Log directory: " + logDirectory);
                        MakeLogEntry(String.Format("{0}", "Error creating Log directory: " + logDirectory), System.Diagnostics.EventLogEntryType.Error);
                        return false;
                    }
                }

                // The log directory must grant both write and read, as checked by CheckAccesRules;
                // otherwise startup fails.
                if (CheckAccesRules(logDirectory) == false)
                {
                    MakeLogEntry(String.Format("{0}", "Error writing Log directory: " + logDirectory), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error writing Log directory: " + logDirectory);
                    return false;
                }
            }
            catch
            {
                MakeLogEntry(String.Format("{0}", "Error reading Log file from " + sIniFile), System.Diagnostics.EventLogEntryType.Error);
                return false;
            }
            createLogFile("Auto-print Multi-Threaded Service C# Sample 16.0.4.446");
            createLogFile("Log file: " + logFile);

            // The library is initialized here only for the printer checks in AddPrinter and
            // released on both of the paths that follow.
            if (BIAPInitialize() == false)
            {
                createLogFile("Error initializing Auto-print: " + BIAPGetLastError().ToString() + ": " + BIAPGetErrorString(BIAPGetLastError()));
                MakeLogEntry(String.Format("Error initializing Auto-print."), System.Diagnostics.EventLogEntryType.Error);
                return false;
            }

            // With a count of 0, AddPrinter reads no names and leaves printers empty.
            uint printerCount = GetPrivateProfileInt("Printer Settings", "Number of Printers", 1, sIniFile);
            // AddPrinter stops at the first missing name or unsupported driver. Printers already
            // added stay in the list, but startup fails anyway.
            if (!AddPrinter(sIniFile, printerCount))
            {
                BIAPUnInitialize();
                return false;
            }

            BIAPUnInitialize();
            //reads the paths from the .ini file
            StringBuilder monDirectory = new StringBuilder(256);
            StringBuilder procDirectory = new StringBuilder(256);
            StringBuilder failedDirectory = new StringBuilder(256);
            StringBuilder convertedDirectory = new StringBuilder(256);
            StringBuilder profileValue = new StringBuilder(256);
            StringBuilder startupDelayValue = new StringBuilder(256);
            // The four directories go through the same steps in turn: an empty value fails
            // startup, a missing directory is created and its field replaced by the full path, and
            // the access check must pass before the value is logged.
            GetPrivateProfileString("AutoPrint Multi-Threaded Service", "Monitored Directory", "", monDirectory, 256, sIniFile);
            monDir = monDirectory.ToString(); 
            if (monDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Monitored Directory from " + sIniFile), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error reading Monitored Directory from " + sIniFile);
                return false;
            }
            // createMonDirectory rechecks existence and, on success, rewrites monDir as an
            // absolute path resolved against the process's current directory.
            if (!Directory.Exists(monDir))
            {
                if (!createMonDirectory())
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Monitored Directory could not be created: " + monDir), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Monitored Directory could not be created: " + monDir);
                    return false;
                }
            }
            //check the access
            if (!CheckAccesRules(monDir))
            {
                MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Monitored Directory is not accessible: " + monDir), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Monitored Directory could is not accessible: " + monDir);
                return false;
            }
            MakeLogEntry(String.Format("{0}", "Monitored Directory: " + monDir), System.Diagnostics.EventLogEntryType.Information);
            createLogFile("Monitored Directory: " + monDir);
 
            GetPrivateProfileString("AutoPrint Multi-Threaded Service", "Processed Directory", "", procDirectory, 256, sIniFile);
            procDir = procDirectory.ToString();
            if (procDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Processed Directory from " + sIniFile), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error reading Processed Directory from " + sIniFile);
                return false;
            }
            // Same create-then-check sequence as for the monitored directory, applied to procDir.
            if (!Directory.Exists(procDir))
            {
                if (!createProcDirectory())
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Processed Directory could not be created: " + procDir), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Processed Directory could not be created: " + procDir);
                    return false;
                }
            }
            //Check the access
            if (!CheckAccesRules(procDir))
            {
                MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Processed Directory is not accessible:  " + procDir), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Processed Directory is not accessible: " + procDir);
                return false;
            }
            MakeLogEntry(String.Format("{0}", "Processed Directory: " + procDir), System.Diagnostics.EventLogEntryType.Information);
            createLogFile("Processed Directory: " + procDir);

            GetPrivateProfileString("AutoPrint Multi-Threaded Service", "Failed Directory", "", failedDirectory, 256, sIniFile);
            failedDir = failedDirectory.ToString();
            if (failedDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Failed Directory from " + sIniFile), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error reading Failed Directory from " + sIniFile);
                return false;
            }
            // Same create-then-check sequence, applied to failedDir.
            if (!Directory.Exists(failedDir))
            {
                if (!createFailedDirectory())
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Failed Directory could not be created: " + failedDir), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Failed Directory could not be created: " + failedDir);
                    return false;
                }
            }
            //Check the access
            if (!CheckAccesRules(failedDir))
            {
                MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Failed Directory is not accessible: " + failedDir), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Failed Directory is not accessible: " + failedDir);
                return false;
            }
            createLogFile("Failed Directory: " + failedDir);
            MakeLogEntry(String.Format("{0}", "Failed Directory: " + failedDir), System.Diagnostics.EventLogEntryType.Information);


            GetPrivateProfileString("AutoPrint Multi-Threaded Service", "Converted Directory", "", convertedDirectory, 256, sIniFile);
            convDir = convertedDirectory.ToString();
            if (convDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Converted Directory from " + sIniFile), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error reading Converted Directory from " + sIniFile);
                return false;
            }
            // Same create-then-check sequence, applied to convDir.
            if (!Directory.Exists(convDir))
            {
                if (!createConvDirectory())
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Converted Directory could not be created: " + convDir), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Converted Directory could not be created: " + convDir);
                    return false;
                }
            }
            //Check the access
            if (!CheckAccesRules(convDir))
            {
                MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Multi-Threaded Service C#, the configured Converted Directory is not accessible: " + convDir), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("Error: unable to start Auto-print Multi-Threaded Service C#, the configured Converted Directory is not accessible: " + convDir);
                return false;
            }
            MakeLogEntry(String.Format("{0}", "Converted Directory: " + convDir), System.Diagnostics.EventLogEntryType.Information);
            createLogFile("Converted Directory: " + convDir);


            GetPrivateProfileString("AutoPrint Multi-Threaded Service", "Profile", "", profileValue, 256, sIniFile);
            // Trim makes a whitespace-only value count as no profile.
            profileName = profileValue.ToString().Trim();
            if (profileName.Length < 1)
            {
                MakeLogEntry(String.Format("Profile: Using current printer settings."), System.Diagnostics.EventLogEntryType.Information);
                createLogFile("Profile: Using current printer settings.");
            }
            else
            {
                // The profile is checked only on the first configured printer, when there is one,
                // but is passed to every job, whichever printer that job gets.
                if (printers.Count > 0 && checkProfile(profileName, printers[0]))
                {
                    MakeLogEntry(String.Format("{0}", "Profile: " + profileName), System.Diagnostics.EventLogEntryType.Information);
                    createLogFile("Profile: " + profileName);

                }
                else
                {
                    MakeLogEntry(String.Format("Profile: Using current printer settings."), System.Diagnostics.EventLogEntryType.Information);
                    createLogFile("Profile: Using current printer settings.");
                    profileName = string.Empty;
                }
            }

            // IsAdobeReaderInstalled is tried first. IsFoxitReaderInstalled runs only when it is
            // false, and only that path can set sFoxitExePath.
            if (IsAdobeReaderInstalled())
            {
                iUseFoxit = 0;
            }
            else
            {
                if (IsFoxitReaderInstalled())
                {
                    iUseFoxit = 1;
                }
                else
                {
                    iUseFoxit = 0;
                }
            }

            // Read as text and parsed with int.TryParse, so "30" gives 30, while a missing or
            // non-numeric value falls back to 1.
            GetPrivateProfileString("AutoPrint Multi-Threaded Service", "Startup Delay", "", startupDelayValue, 256, sIniFile);
            int sValue;
            if (int.TryParse(startupDelayValue.ToString(), out sValue))
            {
                startupDelay = sValue;
            }
            else
            {
                startupDelay = 1;
            }
            MakeLogEntry(String.Format("{0}", "Startup Delay: " + sValue), System.Diagnostics.EventLogEntryType.Information);
            createLogFile("Startup Delay: " + sValue);
            //adds some "time" until the user is logged in.
            for (int i = 0; i < startupDelay; i++)
            {
                // One second per unit; for example, "Startup Delay" = 30 waits 30 seconds, and 0
                // or a negative value skips the wait.
                Thread.Sleep(1000);
            }

            createLogFile("Waiting for the spooler service...");
            // Blocks until the spooler service reports Running; its return value is not used here.
            WaitForSpooler();

            return true;
        }

        #region Directory handling
        /// <summary>
        /// Returns true when the directory already exists. When it creates the directory, procDir
        /// becomes DirectoryInfo.FullName, so a relative INI value turns into an absolute path.
        /// Errors are logged and give false.
        /// </summary>
        internal bool createProcDirectory()
        {
            //if the Processed folder doesn't exist, it creates a new one
            if (!Directory.Exists(procDir))
            {
                try
                {
                    DirectoryInfo d = Directory.CreateDirectory(procDir);
                    procDir = d.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Processed Directory: " + procDir), System.Diagnostics.EventLogEntryType.Information);
                    createLogFile("Successfully created Processed directory: " + procDir);
                    return true;
                }
                catch (Exception ex)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Processed Directory: " + ex.Message), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error creating Processed Directory: " + ex.Message);
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Same create-or-keep behaviour as createProcDirectory, applied to failedDir.
        /// </summary>
        internal bool createFailedDirectory()
        {
            //if the Failed folder doesn't exist, it creates a new one
            if (!Directory.Exists(failedDir))
            {
                try
                {
                    DirectoryInfo d = Directory.CreateDirectory(failedDir);
                    failedDir = d.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Failed Directory: " + failedDir), System.Diagnostics.EventLogEntryType.Information);
                    createLogFile("Successfully created Failed directory: " + failedDir);
                    return true;
                }
                catch (Exception ex)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Failed Directory: " + ex.Message), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error creating Failed Directory: " + ex.Message);
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Same create-or-keep behaviour, applied to convDir.
        /// </summary>
        public bool createConvDirectory()
        {
            //if the Output folder doesn't exist, it creates a new one
            if (!Directory.Exists(convDir))
            {
                try
                {
                    DirectoryInfo d = Directory.CreateDirectory(convDir);
                    convDir = d.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Converted (Output) Directory: " + convDir), System.Diagnostics.EventLogEntryType.Information);
                    createLogFile("Successfully created Converted (Output) directory: " + convDir);
                    return true;
                }
                catch (Exception ex)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Converted (Output) Directory: " + ex.Message), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error creating Converted (Output) Directory): " + ex.Message);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Same create-or-keep behaviour, applied to monDir.
        /// </summary>
        public bool createMonDirectory()
        {
            //if the Input folder doesn't exist, it creates a new one
            if (!Directory.Exists(monDir))
            {
                try
                {
                    DirectoryInfo d = Directory.CreateDirectory(monDir);
                    monDir = d.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Monitoring Directory: " + monDir), System.Diagnostics.EventLogEntryType.Information);
                    createLogFile("Successfully created Monitoring Directory: " + monDir);
                    return true;
                }
                catch (Exception ex)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Monitoring Directory: " + ex.Message), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error creating Monitoring Directory: " + ex.Message);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Creates the directory part of logFile. logFile itself keeps the value read from the INI
        /// file; the full directory path goes to logFileDir.
        /// </summary>
        public bool createLogDirectory()
        {
            if (!Directory.Exists(System.IO.Path.GetDirectoryName(logFile)))
            {
                try
                {
                    DirectoryInfo d = Directory.CreateDirectory(System.IO.Path.GetDirectoryName(logFile));
                    logFileDir = d.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Log directory: " + System.IO.Path.GetDirectoryName(logFile)), System.Diagnostics.EventLogEntryType.Information);
                    createLogFile("Successfully created Log directory: " + System.IO.Path.GetDirectoryName(logFile));
                    return true;
                }
                catch (Exception ex)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Log directory: " + ex.Message), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error creating Log directory: " + ex.Message);
                    return false;
                }
            }
            return true;
        }
        #endregion

        //checks if the printer has a profile with the same name as the profile in the settings file
        private bool checkProfile(string profile, string sPrinter)
        {
            // Returns true only when one of the printer's profile names equals profile exactly,
            // case-sensitive.
            int profileNumber = 0;
            // The DEVMODE handle is loaded before the profile queries and released before each
            // return.
            IntPtr hDevmode = LoadBlackIceDEVMODE(sPrinter);
            // If the call writes nothing, profileNumber stays 0, the loop runs no times and the
            // result is false.
            GetNumberOfProfiles(sPrinter, ref profileNumber);
            for (uint k = 0; k < profileNumber; k++)
            {
                // Both the buffer and size are reset for every profile because GetProfileName
                // takes size by ref and may change it.
                StringBuilder sbProfileName = new StringBuilder(2048);
                uint size = 2048;
                GetProfileName(sPrinter, k, sbProfileName, ref size);
                if (sbProfileName.ToString().Equals(profile))
                {
                    ReleaseBlackIceDEVMODE(hDevmode);
                    return true;
                }
            }
            ReleaseBlackIceDEVMODE(hDevmode);
            return false;
        }

        /// <summary>
        /// Reads the directory's ACL entries, explicit and inherited, for every identity. It
        /// requires at least one Allow entry covering all Write bits and none denying them, then
        /// the same for Read. A null ACL or any exception gives false and a log entry.
        /// </summary>
        private bool CheckAccesRules(string szPath)
        {
            bool writeAllowed = false;
            bool writeDenied = false;
            try
            {
                DirectorySecurity sec = StandIns.DirectoryAccess.GetAccessControl(szPath);
                if (sec == null)
                    return false;
                // true, true includes both explicit and inherited entries, and identities come
                // back as SecurityIdentifier values.
                AuthorizationRuleCollection acl1 = sec.GetAccessRules(true, true, typeof(SecurityIdentifier));
                if (acl1 == null)
                    return false;
                foreach (FileSystemAccessRule ace in acl1)
                {
                    // FileSystemRights.Write combines several flags, so the mask test matches only
                    // entries that include all of them; an entry granting only some of them is
                    // ignored.
                    if((ace.FileSystemRights & FileSystemRights.Write) == FileSystemRights.Write)
                    {
                        if (ace.AccessControlType == AccessControlType.Allow)
                            writeAllowed = true;
                        else if (ace.AccessControlType == AccessControlType.Deny)
                            writeDenied = true;
                    }
                }
                // Any matching Deny fails the check, even alongside an Allow, for example an Allow
                // for one group and a Deny for another.
                if (writeAllowed == false || writeDenied == true)
                {
                    MakeLogEntry(String.Format("{0}", "The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator."), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                    return false;
                }
                bool readAllowed = false;
                bool readDenied = false;
                // The ACL is read a second time for the Read pass, with the same null checks.
                DirectorySecurity sec2 = StandIns.DirectoryAccess.GetAccessControl(szPath);
                if (sec2 == null)
                    return false;
                AuthorizationRuleCollection acl2 = sec2.GetAccessRules(true, true, typeof(SecurityIdentifier));
                if (acl2 == null)
                    return false;
                foreach (FileSystemAccessRule ace2 in acl2)
                {
                    // Read is also a combination of flags, so the same all-bits rule applies as
                    // for Write.
                    if ((ace2.FileSystemRights & FileSystemRights.Read) == FileSystemRights.Read)
                    {
                        if (ace2.AccessControlType == AccessControlType.Allow)
                            readAllowed = true;
                        else if (ace2.AccessControlType == AccessControlType.Deny)
                            readDenied = true;
                    }
                }
                if (readAllowed == false || readDenied == true)
                {
                    MakeLogEntry(String.Format("{0}", "The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator."), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                    return false;
                }
                return true;
            }
            catch
            {
                MakeLogEntry(String.Format("{0}", "The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator."), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                return false;
            }
        }

        /// <summary>
        /// The first pass checks the status without sleeping. After that it logs the "not running"
        /// line once and polls every two seconds until the spooler reports Running. It returns
        /// false on every path.
        /// </summary>
        private bool WaitForSpooler()
        {
            ServiceController spooler = new ServiceController("Spooler");
            bool firstEntry = true;
            bool waiting = true;
            do
            {
                if (firstEntry)
                {
                    firstEntry = false;                   
                }
                else
                {
                    if (waiting)
                    {
                        waiting = false;
                        createLogFile("Spooler service is not running. Start spooler service!");
                    }
                    Thread.Sleep(2000);
                    // Status keeps the value first read until it is refreshed.
                    spooler.Refresh();
                }
            }
            while (spooler.Status != ServiceControllerStatus.Running);
            return false;
        }

        /// <summary>
        /// Confirms that BiAutoPrint32.dll can be loaded and initialized by calling BIAPInitialize
        /// once and releasing it. Any exception, such as the DLL not being found, lands in the
        /// catch and gives false.
        /// </summary>
        private bool CheckLicensed()
        {
            try
            {
                if (BIAPInitialize() == false)
                {
                    // The error text is fetched first; BIAPGetLastError is then called again for
                    // the code in the log line.
                    string errorMessage = BIAPGetErrorString(BIAPGetLastError());
                    createLogFile("Error initializing BiAutoPrint32.dll. " + BIAPGetLastError().ToString() + ": " + errorMessage);
                    return false;
                }
                BIAPUnInitialize();
            }
            catch
            {
                MakeLogEntry(String.Format("The sample cannot find the BiAutoPrint32.dll. Please make sure that the file name is BiAutoPrint32.dll and it’s located in the sample executable file’s directory."), System.Diagnostics.EventLogEntryType.Error);
                createLogFile("The sample cannot find the BiAutoPrint32.dll. Please make sure that the file name is BiAutoPrint32.dll and it’s located in the sample executable file’s directory.");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns false at once if the file no longer exists. Otherwise it returns true as soon as
        /// File.OpenRead succeeds, and the handle is disposed straight away.
        /// </summary>
        private bool CheckFileHasCopied(string FilePath)
        {
            while (true)
            {
                try
                {
                    if (System.IO.File.Exists(FilePath))
                    {
                        using (System.IO.File.OpenRead(FilePath))
                            return true;
                    }
                    else
                        return false;
                }
                catch (Exception)
                {
                    // Any open failure retries after 100 ms in this loop until the open succeeds.
                    Thread.Sleep(100);
                }
            }
        }

        //checks if the printer is a supported Black Ice printer
        private bool CheckPrinterDriver(string sPrinterName)
        {
            // A supported printer is logged and accepted. An unsupported one gives one of two
            // messages, depending on BIAPIsBlackIcePrinter, and false in both cases.
            if (!BIAPIsSupportedPrinter(sPrinterName))
            {
                if (BIAPIsBlackIcePrinter(sPrinterName))
                {
                    MakeLogEntry(String.Format("{0}", "The configured Printer in the Auto Print Multi-Threaded Service C# Sample.ini \"" + sPrinterName + "\" cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required."), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("The configured Printer in the Auto Print Multi-Threaded Service C# Sample.ini \"" + sPrinterName + "\" cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required.");
                    return false;
                }
                else
                {
                    MakeLogEntry(String.Format("{0}", "The configured Printer in the Auto Print Multi-Threaded Service C# Sample.ini \"" + sPrinterName + "\" does not exist or is not a Black Ice Printer."), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("The configured Printer in the Auto Print Multi-Threaded Service C# Sample.ini \"" + sPrinterName + "\" does not exist or is not a Black Ice Printer.");
                    return false;
                }
            }
            else
            {
                MakeLogEntry(String.Format("{0}", "Using printer driver: " + sPrinterName), System.Diagnostics.EventLogEntryType.Information);
                createLogFile("Using printer driver: " + sPrinterName);
            }
            return true;
        }

        //checks the license settings if its a demo version
        private void CheckLicense()
        {
            // Reads a license value from the 32-bit registry view when Is64Bit is true. If the
            // value is missing, the method logs nothing and returns.
            String registryPath;
            if (Is64Bit())
            {
                registryPath = @"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Black Ice Software LLC\License Information\Black Ice";
            }
            else
            {
                registryPath = @"HKEY_LOCAL_MACHINE\SOFTWARE\Black Ice Software LLC\License Information\Black Ice";
            }
            // The registry value name is used exactly as written.
            string licenseNameFromRegistry = "82dLN";
            if (Registry.GetValue(registryPath, licenseNameFromRegistry, null) != null)
            {
                string licenseName = Registry.GetValue(registryPath, licenseNameFromRegistry, null).ToString();
                uint uiDay = 0;
                uint uiMonth = 0;
                uint uiYear = 0;
                uint uiDemoPeriod = 0;

                // A nonzero result from eInitialize is logged and ends the license check.
                int result = eInitialize(82, "Black Ice Auto-print SDK", "Black Ice", "not specified");
                if (0 != result)
                {
                    MakeLogEntry(String.Format("{0}", "Error while initializing eLicense.dll!: " + result), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error while initializing eLicense.dll!: " + result);
                    return;
                }

                // A result of 0 means the date fields were filled and the remaining days are
                // worked out; any other result logs an error.
                if (0 == GetDemoDateFromLN(licenseName, ref uiYear, ref uiMonth, ref uiDay))
                {
                    // DateTime's constructor needs a valid calendar date built from the three
                    // values returned.
                    DateTime dtEnd = new DateTime(Convert.ToInt32(uiYear), Convert.ToInt32(uiMonth), Convert.ToInt32(uiDay));
                    // Difference in days.   
                    int result2 = (DateTime.Now - dtEnd).Days;
                    // For example, uiDemoPeriod 30 and a date 10 days ago give 30 − 10 = 20,
                    // logged as "You have 20 day(s)". A date further back than the period gives a
                    // negative count.
                    if (0 == GetDemoPeriodFromLN(licenseName, ref uiDemoPeriod))
                    {
                        // result2 contains the number of days passed since 'dtEnd'
                        // uiDemoPeriod equals the length of the demo license in days.
                        result2 = Convert.ToInt32(uiDemoPeriod) - result2;
                        createLogFile("Evaluation version (You have " + result2.ToString() + " day(s))");
                        return;
                    }
                    else
                    {
                        MakeLogEntry(String.Format("{0}", "Error reading the Demo period!: " + result), System.Diagnostics.EventLogEntryType.Error);
                        createLogFile("Error reading the Demo period!: " + result);
                        return;
                    }
                }
                else
                {
                    MakeLogEntry(String.Format("{0}", "Error reading the Demo period!: " + result), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error reading the Demo period!: " + result);
                    return;
                }
            }
        }

        //Add printers to list
        private bool AddPrinter(string sIniFile, uint iPrintCount)
        {
            // Reads the keys "Printer Name 1" to "Printer Name N"; for example, a count of 2 reads
            // "Printer Name 1" and "Printer Name 2". With a count of 0 the loop body never runs
            // and the result is true.
            for (int iCount = 1; iCount < iPrintCount + 1; iCount++)
            {
                //check printer
                StringBuilder printerNameBuilder = new StringBuilder(256);
                GetPrivateProfileString("Printer Settings", "Printer Name " + iCount.ToString(), "", printerNameBuilder, 256, sIniFile);
                string printerName = printerNameBuilder.ToString();
                if (printerName.Length < 1)
                {
                    MakeLogEntry(String.Format("{0}", "Error reading printer name " + iCount.ToString() + " from " + sIniFile), System.Diagnostics.EventLogEntryType.Error);
                    createLogFile("Error reading printer name " + iCount.ToString() + " from " +sIniFile);
                    return false;
                }
                //check Driver
                if (!CheckPrinterDriver(printerName))
                {
                    return false;
                }
                // Added in INI order, so "Printer Name 1" ends up in printers[0], which is the
                // printer checkProfile uses.
                printers.Add(printerName);
            }
            return true;
        }

        //checks if Adobe Reader is installed on operating system
        public bool IsAdobeReaderInstalled()
        {
            // Returns true when any of six version subkeys exists under the registry key chosen
            // below. A missing key or any exception gives false.
            try
            {
                //used for Adobe Reader PDFs
                bool adobe10 = false;
                bool adobe11 = false;
                bool adobeDC = false;

                //used for Acrobat Exchange PDFs
                bool acrobat10 = false;
                bool acrobat11 = false;
                bool acrobatDC = false;

                string registry;
                if (Is64Bit())
                {
                    //OS is 64-Bit 
                    registry = @"SOFTWARE\Wow6432Node\Adobe";
                }
                else
                {
                    //OS is 32-Bit
                    registry = @"SOFTWARE\Adobe";
                }

                // OpenSubKey returns null for a missing key, so each check below is a plain
                // existence test.
                using (RegistryKey checkAdobe = Registry.LocalMachine.OpenSubKey(registry))
                {
                    if (checkAdobe == null)
                        return false;

                    //check if Adobe Reader is installed
                    if (checkAdobe.OpenSubKey("Acrobat Reader") != null)
                    {                           
                        //check for version 10.0
                        if (checkAdobe.OpenSubKey("Acrobat Reader\\10.0") != null)
                        {
                            adobe10 = true;
                        }
                        //check for version 11.0
                        if (checkAdobe.OpenSubKey("Acrobat Reader\\11.0") != null)
                        {
                            adobe11 = true;
                        }
                        //check for DC version
                        if (checkAdobe.OpenSubKey("Acrobat Reader\\DC\\Installer") != null)
                        {
                            adobeDC = true;
                        }
                    }
                    //check if Adobe Acrobat is installed
                    if (checkAdobe.OpenSubKey("Adobe Acrobat") != null)
                    {
                        //check for version 10.0
                        if (checkAdobe.OpenSubKey("Adobe Acrobat\\10.0") != null)
                        {
                            acrobat10 = true;
                        }
                        //check for version 11.0
                        if (checkAdobe.OpenSubKey("Adobe Acrobat\\11.0") != null)
                        {
                            acrobat11 = true;
                        }
                        //check for DC version
                        if (checkAdobe.OpenSubKey("Adobe Acrobat\\DC\\Installer") != null)
                        {
                            acrobatDC = true;
                        }
                    }
                    //returns true if one of the registry-keys exists on the OS
                    return adobe10 || adobe11 || adobeDC || acrobat10 || acrobat11 || acrobatDC;
                }
            }
            catch
            {
                return false;
            }
        }

        //checks if Foxit Reader is installed on operating system
        public bool IsFoxitReaderInstalled()
        {
            string registry;
            // Reads InstallPath and InstallAppName from the key. A missing value makes
            // Path.Combine throw, and the catch turns that into false.
            if (Is64Bit())
            {
                //OS is 64-Bit 
                registry = @"SOFTWARE\WOW6432Node\Foxit Software\Foxit Reader";
            }
            else
            {
                //OS is 32-Bit
                registry = @"SOFTWARE\Foxit Software\Foxit Reader";
            }
            try
            {
                using (RegistryKey checkFoxit = Registry.LocalMachine.OpenSubKey(registry))
                {
                    if (checkFoxit == null)
                        return false;
                    string installPath = (string)checkFoxit.GetValue("InstallPath");
                    string installAppFile = (string)checkFoxit.GetValue("InstallAppName");
                    if (File.Exists(Path.Combine(installPath, installAppFile)))
                    {
                        // Stored only when the combined path names an existing file; this is the
                        // only assignment to sFoxitExePath.
                        sFoxitExePath = Path.Combine(installPath, installAppFile);
                        return true;
                    }
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Any architecture other than x86, such as AMD64 or ARM64, gives true. So does a 32-bit
        /// process on a 64-bit OS, which sees x86 but has PROCESSOR_ARCHITEW6432 set.
        /// </summary>
        public bool Is64Bit()
        {
            string architecture = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");
            string architecture6432 = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432");

            // If the OS is 32-bit, the processor architecture’
            // will be x86 and the PROCESSOR_ARCHITEW6432 variable will have no value.
            
            if (architecture == "x86" && architecture6432 == null) { return false; }
            return true; 
        }

        #region Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.ServiceName = "Auto Print Multi-Threaded Service C# Sample";
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Disposes the designer container, then lets ServiceBase release its own resources.
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }
        #endregion
    }
}
