/*
 * Runs as a Windows service that watches one configured directory and hands the files that appear
 * there, in batches, to a print component. OnStart starts a background thread on ServiceMain. That
 * thread first validates settings read from an INI file beside the assembly (CheckStartCondition)
 * and checks that the print library initializes (CheckLicensed). It then starts a
 * FileSystemWatcher. The watcher handler and a one-time directory scan both append paths to
 * tempFileList under a lock on that list. The main loop polls every three seconds, moves the
 * queued paths into filePath and runs a BiAutoPrint batch. Messages go to both a text log and the
 * Windows event log, and stopRequested ends the loop.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Threading;
using System.ServiceProcess;
using System.Runtime.InteropServices;
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Security.AccessControl;
using System.Security.Principal;

namespace AutoPrintService
{
    /// <summary>
    /// Runs ServiceMain on its own thread. Its settings fields are filled once by
    /// CheckStartCondition before the watcher starts, and are only read after that, except where
    /// the create*Directory methods rewrite a path to its full form.
    /// </summary>
    public class AutoPrintService : System.ServiceProcess.ServiceBase
	{
        /// <summary>
        /// Starts as true; nothing in this class reads or changes it.
        /// </summary>
        public bool apClassStopped = true;

        #region Struct used with SetServiceStatus

        /// <summary>
        /// Sequential layout makes Marshal copy the seven 32-bit fields in declaration order. That
        /// order is what the native SERVICE_STATUS record expects, so fields must not be reordered
        /// or retyped.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct SERVICE_STATUS
        {
            public uint serviceType;
            public CurrentState currentState;
            public uint controlsAccepted;
            public uint win32ExitCode;
            public uint serviceSpecificExitCode;
            public uint checkPoint;
            public uint waitHint;
        };
        /// <summary>
        /// The uint base keeps this field the same 4-byte size as the native DWORD. The values 1 to
        /// 7 are the Win32 service state codes.
        /// </summary>
        public enum CurrentState : uint
        {
            SERVICE_STOPPED = 0x00000001,
            SERVICE_START_PENDING = 0x00000002,
            SERVICE_STOP_PENDING = 0x00000003,
            SERVICE_RUNNING = 0x00000004,
            SERVICE_CONTINUE_PENDING = 0x00000005,
            SERVICE_PAUSE_PENDING = 0x00000006,
            SERVICE_PAUSED = 0x00000007,
        }
        #endregion

        /// <summary>
        /// The ANSI entry point is bound explicitly, so keys, section names and the returned value
        /// are marshalled as ANSI text. When a key is missing the empty default is copied, so
        /// ToString yields "" and each caller treats Length &lt; 1 as "not configured". With a
        /// 256-character buffer at most 255 characters come back, and longer values are truncated.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileStringA", CharSet = CharSet.Ansi)]
        private static extern int GetPrivateProfileString(
            string sectionName,
            string keyName,
            string defaultValue,
            StringBuilder returnbuffer,
            int bufferSize,
            string fileName);

        /// <summary>
        /// These raw overloads take a pointer to unmanaged memory. The struct overloads below
        /// allocate that memory, copy to or from it, and free it.
        /// </summary>
        [DllImport("Advapi32.dll")]
        public static extern bool QueryServiceStatus(IntPtr hService, IntPtr lpServiceStatus);
        [DllImport("Advapi32.dll")]
        public static extern bool SetServiceStatus(IntPtr hServiceStatus, IntPtr lpServiceStatus);

        /// <summary>
        /// Allocates an unmanaged buffer of the struct's size and lets the native call fill it. It
        /// then copies the buffer into the managed out parameter and frees it. The copy-back
        /// happens whatever the call returned, so callers must check the bool before trusting the
        /// struct.
        /// </summary>
        public static bool QueryServiceStatus(IntPtr hService, out SERVICE_STATUS lpServiceStatus)
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(SERVICE_STATUS)));
            bool result = QueryServiceStatus(hService, ptr);
            lpServiceStatus = (SERVICE_STATUS)Marshal.PtrToStructure(ptr, typeof(SERVICE_STATUS));
            Marshal.FreeHGlobal(ptr);

            return result;
        }
        /// <summary>
        /// Copies the struct into a fresh unmanaged buffer and passes that buffer to the native
        /// call, then frees it. The false argument to StructureToPtr is correct because a newly
        /// allocated buffer holds no earlier structure to release.
        /// </summary>
        public static bool SetServiceStatus(IntPtr hServiceStatus, SERVICE_STATUS lpServiceStatus)
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(SERVICE_STATUS)));
            Marshal.StructureToPtr(lpServiceStatus, ptr, false);
            bool result = SetServiceStatus(hServiceStatus, ptr);
            Marshal.FreeHGlobal(ptr);

            return result;
        }

        /// <summary>
        /// biThread runs ServiceMain. stopRequested is the flag its loop polls. biService is a
        /// controller on this service's own name, used only to wait for the Running state.
        /// </summary>
        protected Thread        biThread;
        protected bool          stopRequested;
        protected string        serviceName;
        private readonly ServiceController biService;

        /// <summary>
        /// BiAutoPrinter is created in CheckStartCondition and used there to initialize the library
        /// and test the configured printer. service is the controller stopService uses to stop this
        /// service. BiDevmode serves profile lookup and switching.
        /// </summary>
        private BIAUTOPRINTLib.BiAutoPrint              BiAutoPrinter;
        public ServiceController service = new ServiceController("Auto Print Service C# Sample");
        public BLACKICEDEVMODELib.BlackIceDEVMODE       BiDevmode;

        /// <summary>
        /// These paths and settings are read from the INI file by CheckStartCondition. logFileDir
        /// is set only when createLogDirectory actually creates the directory.
        /// </summary>
        private string      logFile, logFileDir;
        private string		failedDir;
        private string      convDir;
        private string      procDir;
        private string		monDir;
        private string      printer;
        /// <summary>
        /// startupDelay is a count of seconds. CheckStartCondition sleeps one second per unit
        /// before it waits for the spooler.
        /// </summary>
        private int			startupDelay;
        private string      profileName;

        /// <summary>
        /// While isPrinting is true the main loop will not start a batch. loadProfile is true only
        /// when the configured profile name was found on the printer.
        /// </summary>
        public bool         isPrinting;
        public bool         loadProfile;
        public FileSystemWatcher watcher;

        /// <summary>
        /// tempFileList is the pending queue. Both the watcher's event thread and the main loop use
        /// it, always under lock(tempFileList). filePath holds the batch most recently taken from
        /// the queue.
        /// </summary>
        public List<string> filePath = new List<string>();
        public List<string> tempFileList = new List<string>();

        /// <summary>
        /// A new instance is built for every batch in ServiceMain.
        /// </summary>
        private BiAutoPrint BiAPClass;

        private System.ComponentModel.IContainer components = null;


        /// <summary>
        /// The same name is set in InitializeComponent, and both controllers look the service up by
        /// it, so the strings must stay identical.
        /// </summary>
        public AutoPrintService()
		{
            InitializeComponent();

			serviceName = "Auto Print Service C# Sample";
            biService = new ServiceController(serviceName);

			stopRequested = false;
		}

        /// <summary>
        /// Sets the SCM of the Service to Started
        /// </summary>
        protected override void OnStart(string[] args)
        {
            // The work runs on a separate thread so the SCM start callback returns at once.
            // IsBackground keeps that thread from holding the process open. A failure here can go
            // only to the event log, because the log file path has not been read yet.
            try
            {
                ThreadStart service_main = new ThreadStart(ServiceMain);
                biThread = new Thread(service_main);
                biThread.IsBackground = true;

                stopRequested = false;

                biThread.Start();
                this.ExitCode = 0;
            }
            catch (Exception eOS)
            {
                MakeLogEntry(String.Format("{0}", "ERROR: " + eOS.Message), EventLogEntryType.Error);
            }

            base.OnStart(args);
        }

        /// <summary>
        /// Sets the SCM of the Service to Stopped
        /// </summary>
        protected override void OnStop()
        {
            // Setting isPrinting keeps the loop from starting a new batch in the pass after its
            // sleep, before it sees stopRequested. Join then waits for whatever ServiceMain is
            // still doing. That may be a running batch, the startup delay or the spooler wait.
            isPrinting = true;
            stopRequested = true;
            biThread.Join();

            this.ExitCode = 0;
            base.OnStop();
        }

        /// <summary>
        /// Use Windows Event Log to create Event log entries
        /// </summary>
        /// <param name="entry"> the log entry to report</param>
        /// <param name="type"> the type of event log<see cref="EventLogEntryType"/>
        /// to report (Error, Information, Warning)</param>
        public void MakeLogEntry(string entry, EventLogEntryType type)
        {
            // Uses serviceName as the event source. Any failure to write is swallowed so that
            // logging never throws into the caller.
            try
            {
                EventLog.WriteEntry(serviceName, entry, type);
            }
            catch
            {
                // Possibly no rights, will be logged in file anyway
            }
        }

        protected void stopService()
        {
            // Runs on the worker thread after a failed start check. It sets the same flags as
            // OnStop, records exit code -1 and asks the SCM to stop the service. ServiceMain
            // returns right after this, which lets the Join in OnStop finish.
            Thread.Sleep(3000);
            isPrinting = true;
            stopRequested = true;
            createLogFile("Auto-print Service C# Sample stopped");
            this.ExitCode = -1;
            service.Stop();
            service.Close();
        }

        /// <summary>
        /// The body of BI service, which is called from the
        /// ServiceMainFunc ( within the new thread)
        /// </summary>
        protected void ServiceMain()
        {
            // Blocks until the SCM reports this service as Running, which follows OnStart
            // returning. Any stopService call therefore comes after start has completed.
            biService.WaitForStatus(ServiceControllerStatus.Running);

            // The checks read the log file first, so later failures can also be written to the
            // file. Then come the COM components, the printer, the four directories, the profile,
            // the startup delay and the spooler.
            if (!CheckStartCondition())
            {
                MakeLogEntry(String.Format("Error checking Start Conditions!"), EventLogEntryType.Error);
                stopService();
                return;
            }

            if (!CheckLicensed())
            {
                stopService();
                return;
            }

            //do the "real" work here			

            watcher = new FileSystemWatcher();

            // The "*.*" filter lets every file through. FileName in NotifyFilter is the flag that
            // makes creations raise events, and only the Created event is handled.
            watcher.Filter = "*.*";
            watcher.Path = monDir;

            watcher.NotifyFilter = (NotifyFilters.FileName | NotifyFilters.LastWrite | NotifyFilters.LastAccess);

            watcher.Created += new FileSystemEventHandler(OnChanged);

            // Watching starts before the scan below, so a file created between the two steps is
            // still seen. IncludeSubdirectories is left at its default of false, so events come
            // only from files directly in monDir.
            watcher.EnableRaisingEvents = true;

            createLogFile("Auto-print Service C# Sample started");

            // The scan recurses into subdirectories and queues every file already present when the
            // service starts. Unlike OnChanged, it adds paths without a duplicate check.
            if (System.IO.Directory.GetFiles(monDir, "*", SearchOption.AllDirectories).Length > 0)
            {
                lock (tempFileList)
                {
                    tempFileList.AddRange(Directory.GetFiles(monDir, "*.*", SearchOption.AllDirectories));
                }
            }

            while (!stopRequested)
            {
                //Execute every x sec.
                Thread.Sleep(3000);

                try
                {
                    // The count is copied under the lock, so the test below needs no lock while
                    // the watcher thread keeps adding.
                    int cnt = 0;

                    lock (tempFileList)
                    {
                        cnt = tempFileList.Count;
                    }
                    
                    if (!isPrinting && cnt > 0)
                    {
                        isPrinting = true;

                        createLogFile("Started printing.");

                        // The pending paths move into filePath and the queue is cleared under one
                        // lock, the one OnChanged holds while it reads the queue. Files that
                        // arrive while this batch prints are queued for the next batch and are
                        // not lost.
                        lock (tempFileList)
                        {
                            filePath.Clear();
                            filePath.AddRange(tempFileList);
                            tempFileList.Clear();
                        }

                        // Each batch gets a fresh BiAutoPrint bound to this service. Its output,
                        // failed, processed, printer and log settings are copied from the values
                        // CheckStartCondition read.
                        BiAPClass = new BiAutoPrint(this);

                        BiAPClass.apOutput = convDir;
                        BiAPClass.apFailed = failedDir;
                        BiAPClass.apProc = procDir;
                        BiAPClass.apPrinter = printer;
                        BiAPClass.apLog = logFile;

                        // runAutoPrint runs synchronously on this thread, so no second batch can
                        // start until it returns, even with the flag cleared here.
                        isPrinting = false;

                        // With a profile configured, the printer's current settings are saved to a
                        // temporary profile and the configured one is applied. The finally block
                        // restores them even when runAutoPrint throws, and the catch below then
                        // logs that exception.
                        if (loadProfile) { applyProfileName(false); }

                        try
                        {
                            BiAPClass.runAutoPrint();
                        }
                        finally
                        {
                            if (loadProfile) { applyProfileName(true); }
                        }

                        createLogFile("Auto-print Service C# Sample waiting...");
                    }
                }
                catch (Exception x)
                {
                    // An exception in one pass is logged and the loop carries on with the next
                    // pass after its sleep.
                    createLogFile("Error: " + x.Message);
                }
            }

            createLogFile("Auto-print Service C# Sample stopped");
        }

        /// <summary>
        /// Runs on a thread-pool thread for each created entry. Names beginning with "~" are never
        /// queued.
        /// </summary>
        private void OnChanged(object sender, FileSystemEventArgs e)
        {
            if (e.ChangeType == WatcherChangeTypes.Created && !e.Name.StartsWith("~"))
            { 
                bool add = false;

                lock (tempFileList)
                {
                    // A path is skipped when it is already queued. Only the membership test is
                    // done under the lock.
                    add = !ContainsLoop(tempFileList, e.FullPath);
                }
            
                // The lock is released before this wait, so a slow copy does not block the
                // main loop from reading the queue. The path is queued only once the file can
                // be opened for reading, and not when it is gone or is no file.
                if (add && CheckFileHasCopied(e.FullPath))
                {
                    lock (tempFileList)
                    {
                        tempFileList.Add(e.FullPath);
                    }
                }
            }
        }

        /// <summary>
        /// A linear scan with string ==, which is an ordinal, case-sensitive comparison. Paths that
        /// differ only in letter case count as different entries.
        /// </summary>
        private bool ContainsLoop(List<string> list, string value)
        {
            for (int i = 0; i < list.Count; i++)
                if (list[i] == value)
                    return true;

            return false;
        }

        /// <summary>
        /// Each line is prefixed with two-digit month, day and year and 24-hour time, followed by
        /// ", ". The "/" in the format is replaced by the current culture's date separator. Before
        /// CheckStartCondition sets logFile it is null, so the write throws and the message reaches
        /// only the event log through the catch.
        /// </summary>
        internal void createLogFile(string log)
        {
            try
            {
                string date = System.DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";

                //Check and make an entry into a log file
                if (!File.Exists(logFile))
                {
                    System.IO.File.WriteAllText(logFile, date + log + Environment.NewLine);
                }
                else
                {
                    System.IO.File.AppendAllText(logFile, date + log + Environment.NewLine);
                }
            }
            catch (Exception e)
            {
                MakeLogEntry(String.Format("{0}", "Error creating Log file: " + e.Message), EventLogEntryType.Error);
            }
        }

        internal bool CheckStartCondition()
        {
            var configFile = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase) + "\\Auto Print Service C# Sample.ini";
            configFile = configFile.Remove(0, 6);

            //Read Log File location from Auto Print Service C# Sample.ini
            try
            {
                StringBuilder logFilePath = new StringBuilder(256);

                GetPrivateProfileString("AutoPrint Service", "logfile", "", logFilePath, 256, configFile);
                logFile = logFilePath.ToString();
                var fName = Path.GetFileName(logFile);
                var ext = Path.GetExtension(logFile);

                // A missing logfile key gives "", and GetFileName("") is also "", so the service
                // refuses to start without a log file name. A path ending in a separator fails the
                // same way.
                if (fName.Length < 1)
                {
                    MakeLogEntry(String.Format("{0}", "Error reading Log file location from " + configFile + ""), EventLogEntryType.Error);
                    return false;
                }
                else
                {
                    MakeLogEntry(String.Format("{0}", "Log file: " + logFile + ""), EventLogEntryType.Information);

                    //Check of map bestaat
                    var logDir = Path.GetDirectoryName(logFile);

                    if (!Directory.Exists(logDir))
                    {
                        if (!createLogDirectory())
                        {
                            createLogFile("Error creating Log directory: " + logDir);
                            MakeLogEntry(String.Format("{0}", "Error creating Log directory: " + logDir + ""), EventLogEntryType.Error);
                            return false;
                        }
                    }

                    //Check of we er in mogen schrijven
                    if (!CheckAccesRules(logDir))
                    {
                        MakeLogEntry(String.Format("{0}", "Error writing Log directory: " + logDir + ""), EventLogEntryType.Error);
                        createLogFile("Error writing Log directory: " + logDir);
                        return false;
                    }
                }
            }
            catch
            {
                MakeLogEntry(String.Format("{0}", "Error reading Log file from " + configFile + ""), EventLogEntryType.Error);
                return false;
            }

            // These lines are written only after the log directory passed both the creation and
            // access checks.
            createLogFile("Auto-print Service C# Sample 14.8.2.376");
            createLogFile("Log file: " + logFile);

            try
            { 
                // Creating a COM object whose class is not registered throws. The catch turns that
                // into a start failure with a message in both logs.
                BiAutoPrinter = new BIAUTOPRINTLib.BiAutoPrint();
            }
            catch
            {
                createLogFile("The BiAutoPrint SDK ActiveX Control 64-bit is not registered on computer.");
                MakeLogEntry(String.Format("The BiAutoPrint SDK ActiveX Control 32-bit is not registered on computer."), EventLogEntryType.Error);
                return false;
            }

            try
            { 
                BiDevmode = new BLACKICEDEVMODELib.BlackIceDEVMODE();
            }
            catch
            {
                createLogFile("The BlackIceDEVMODE ActiveX Control 64-bit is not registered on computer.");
                MakeLogEntry(String.Format("The BlackIceDEVMODE ActiveX Control 32-bit is not registered on computer."), EventLogEntryType.Error);
                return false;
            }  

            //Check if printer exists + is Black Ice Printer

            StringBuilder printerNameBuilder = new StringBuilder(256);

            GetPrivateProfileString("Printer Settings", "Printer Name", "", printerNameBuilder, 256, configFile);
            printer = printerNameBuilder.ToString();

            

            if (printer.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading printer name from " + configFile + ""), EventLogEntryType.Error);
                createLogFile("Error reading printer name from " + configFile + "");
                return false;
            }

            // BIAPInitialize must succeed before the printer queries below are made on the same
            // instance.
            if (!BiAutoPrinter.BIAPInitialize())
            {
                createLogFile("Error initializing Auto-print.");
                MakeLogEntry(String.Format("Error initializing Auto-print."), EventLogEntryType.Error);
                return false;
            }

            // An unsupported printer is split into two cases: one the library recognizes as its
            // own driver type but cannot use, and one it does not recognize at all. Both cases
            // stop the start.
            if (!BiAutoPrinter.BIAPIsSupportedPrinter(printer))
            {
                if (BiAutoPrinter.BIAPIsBlackIcePrinter(printer))
                {
                    MakeLogEntry(String.Format("{0}", "The configured Printer in the Auto Print Service C# Sample.ini \"" + printer + "\" cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required."), EventLogEntryType.Error);
                    createLogFile("The configured Printer in the Auto Print Service C# Sample.ini \"" + printer + "\" cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required.");
                }
                else
                {
                    MakeLogEntry(String.Format("{0}", "The configured Printer in the Auto Print Service C# Sample.ini \"" + printer + "\" does not exist or is not a Black Ice Printer."), EventLogEntryType.Error);
                    createLogFile("The configured Printer in the Auto Print Service C# Sample.ini \"" + printer + "\" does not exist or is not a Black Ice Printer.");
                }
                return false;
                
            }
            else
            {
                MakeLogEntry(String.Format("{0}", "Using printer driver: " + printer + ""), EventLogEntryType.Information);
                createLogFile("Using printer driver: " + printer + "");
            }

            StringBuilder monDirectory = new StringBuilder(256);

            // The monitored, processed, failed and converted directories follow one pattern. Each
            // is read from the INI, created if missing and then checked with CheckAccesRules. Only
            // the converted directory may be left empty.
            GetPrivateProfileString("AutoPrint Service", "Monitored Directory", "", monDirectory, 256, configFile);
            monDir = monDirectory.ToString();

            if (monDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Monitored Directory from " + configFile + ""), EventLogEntryType.Error);
                createLogFile("Error reading Monitored Directory from " + configFile + "");
                return false;
            }
            else
            {
                //Check of directory bestaat, wanneer niet aanmaken
                if (!Directory.Exists(monDir))
                {
                    // createMonDirectory replaces monDir with its full path, so the watcher and
                    // the scan use the absolute form.
                    if (!createMonDirectory())
                    {
                        MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Monitored Directory could not be created: " + monDir + ""), EventLogEntryType.Error);
                        createLogFile("Error: unable to start Auto-print Service C#, the configured Monitored Directory could not be created: " + monDir + "");
                        return false;
                    }
                }

                //Check of we er in mogen schrijven
                if (!CheckAccesRules(monDir))
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Monitored Directory is not accessible: " + monDir + ""), EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Service C#, the configured Monitored Directory could is not accessible: " + monDir + "");
                    return false;
                }

                MakeLogEntry(String.Format("{0}", "Monitored Directory: " + monDir + ""), EventLogEntryType.Information);
                createLogFile("Monitored Directory: " + monDir + "");
            }

            //Getting the Processed Directory and checking if it is present and accessible
            StringBuilder procDirectory = new StringBuilder(256);

            GetPrivateProfileString("AutoPrint Service", "Processed Directory", "", procDirectory, 256, configFile);
            procDir = procDirectory.ToString();

            if (procDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Processed Directory from " + configFile + ""), EventLogEntryType.Error);
                createLogFile("Error reading Processed Directory from " + configFile + "");
                return false;
            }
            else
            {
                if (!Directory.Exists(procDir))
                {
                    if (!createProcDirectory())
                    {
                        MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Processed Directory could not be created: " + procDir + ""), EventLogEntryType.Error);
                        createLogFile("Error: unable to start Auto-print Service C#, the configured Processed Directory could not be created: " + procDir + "");
                        return false;
                    }
                }

                //Check of we er in mogen schrijven
                if (!CheckAccesRules(procDir))
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Processed Directory is not accessible:  " + procDir + ""), EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Service C#, the configured Processed Directory is not accessible: " + procDir + "");
                    return false;
                }

                MakeLogEntry(String.Format("{0}", "Processed Directory: " + procDir + ""), EventLogEntryType.Information);
                createLogFile("Processed Directory: " + procDir + "");
            }

            //Getting the Failed Directory and checking if it is present and accessible
            StringBuilder failedDirectory = new StringBuilder(256);

            GetPrivateProfileString("AutoPrint Service", "Failed Directory", "", failedDirectory, 256, configFile);
            failedDir = failedDirectory.ToString();

            if (failedDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Failed Directory from " + configFile + ""), EventLogEntryType.Error);
                createLogFile("Error reading Failed Directory from " + configFile + "");
                return false;
            }
            else
            {
                if (!Directory.Exists(failedDir))
                {
                    if (!createFailedDirectory())
                    {
                        MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Failed Directory could not be created: " + failedDir + ""), EventLogEntryType.Error);
                        createLogFile("Error: unable to start Auto-print Service C#, the configured Failed Directory could not be created: " + failedDir + "");
                        return false;
                    }
                }

                //Check of we er in mogen schrijven
                if (!CheckAccesRules(failedDir))
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Failed Directory is not accessible: " + failedDir + ""), EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Service C#, the configured Failed Directory is not accessible: " + failedDir + "");
                    return false;
                }
                createLogFile("Failed Directory: " + failedDir);
                MakeLogEntry(String.Format("{0}", "Failed Directory: " + failedDir + ""), EventLogEntryType.Information);
            }

            //Getting the Converted Directory (if it is specified)
            //and checking if it is present and accessible

            StringBuilder convertedDirectory = new StringBuilder(256);

            GetPrivateProfileString("AutoPrint Service", "Converted Directory", "", convertedDirectory, 256, configFile);
            convDir = convertedDirectory.ToString();

            //If it is not specified then the Black Ice Printer driver's output directory is used
            if (convDir.Length < 1)
            {
                MakeLogEntry(String.Format("{0}", "Error reading Converted Directory from " + configFile + ""), EventLogEntryType.Error);
                createLogFile("Error reading Converted Directory from " + configFile + "");
                // When no converted directory is configured, the printer's own output directory is
                // used instead. That directory is neither created nor checked for access here.
                convDir = GetOutPutDirectoryFromPrinter();
                MakeLogEntry(String.Format("{0}", "Converted Directory: Using current printer settings: " + convDir), EventLogEntryType.Information);
                createLogFile("Converted Directory: Using current printer settings: " + convDir);
            }
            else
            {
                //Check if output directory existis, if not create a new one
                if (!Directory.Exists(convDir))
                {
                    if (!createConvDirectory())
                    {
                        MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Converted Directory could not be created: " + convDir + ""), EventLogEntryType.Error);
                        createLogFile("Error: unable to start Auto-print Service C#, the configured Converted Directory could not be created: " + convDir + "");
                        return false;
                    }
                }

                //Check if we have the rights to write to the output directory, if not write a Log entry
                if (!CheckAccesRules(convDir))
                {
                    MakeLogEntry(String.Format("{0}", "Error: unable to start Auto-print Service C#, the configured Converted Directory is not accessible: " + convDir + ""), EventLogEntryType.Error);
                    createLogFile("Error: unable to start Auto-print Service C#, the configured Converted Directory is not accessible: " + convDir + "");
                    return false;
                }
                MakeLogEntry(String.Format("{0}", "Converted Directory: " + convDir + ""), EventLogEntryType.Information);
                createLogFile("Converted Directory: " + convDir + "");
            }

            //Check if we have to apply a Profile Name or we just use the printer driver's current settings
            StringBuilder profileValue = new StringBuilder(256);

            // An empty name leaves loadProfile at its default of false. A name that is not found
            // on the printer sets it to false explicitly, so batches then print with the driver's
            // current settings.
            GetPrivateProfileString("AutoPrint Service", "Profile", "", profileValue, 256, configFile);
            profileName = profileValue.ToString();

            //If no profile name is specified then print using the printer driver's current settings
            if (profileName.Length < 1)
            {
                MakeLogEntry(String.Format("Profile: Using current printer settings."), EventLogEntryType.Information);
                createLogFile("Profile: Using current printer settings.");
            }
            //Check if the Profile exists
            else if (checkProfile(profileName))
            {
                MakeLogEntry(String.Format("{0}", "Profile: " + profileName + ""), EventLogEntryType.Information);
                createLogFile("Profile: " + profileName + "");
                loadProfile = true;
            }
            else
            {
                MakeLogEntry(String.Format("Profile: Using current printer settings."), EventLogEntryType.Information);
                createLogFile("Profile: Using current printer settings.");
                loadProfile = false;
            }

            //Check if we have a Startup Delay specified in the Auto Print Service C# Sample.ini file
            StringBuilder startupDelayValue = new StringBuilder(256);

            GetPrivateProfileString("AutoPrint Service", "Startup Delay", "", startupDelayValue, 256, configFile);
            // A missing or non-numeric value gives a one-second delay. A value of "5" gives five
            // one-second sleeps, and zero or a negative number gives none.
            if (int.TryParse(startupDelayValue.ToString(), out int n))
            {
                startupDelay = n;
            }
            else
            {
                //If it is not present default the Startup Delay to 1 second
                startupDelay = 1;
            }

            MakeLogEntry(String.Format("{0}", "Startup Delay: " + startupDelay + ""), EventLogEntryType.Information);
                createLogFile("Startup Delay: " + startupDelay + "");
            for (int i = 0; i < startupDelay; i++)
                Thread.Sleep(1000);

            //Wait for the Windows Spooler Service to start
            createLogFile("Waiting for the spooler service...");
            // Blocks until the spooler is running, with no time limit. The returned value is not
            // used.
            WaitForSpooler();

            return true;
        }

        /// <summary>
        /// Re-checks existence, then creates the directory along with any missing parents. It
        /// stores DirectoryInfo.FullName, so a relative setting becomes absolute for all later use.
        /// Errors are logged and reported as false rather than thrown.
        /// </summary>
        internal Boolean createProcDirectory()
        {

            if (!Directory.Exists(procDir))
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(procDir);
                    procDir = di.FullName;

                    MakeLogEntry(String.Format("{0}", "Successfully created Processed Directory: " + procDir + ""), EventLogEntryType.Information);
                    createLogFile("Successfully created Processed directory: " + procDir + "");
                    return true;
                }
                catch (Exception e)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Processed Directory: " + e.Message + ""), EventLogEntryType.Error);
                    createLogFile("Error creating Processed Directory: " + e.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Same pattern as createProcDirectory, applied to failedDir.
        /// </summary>
        internal Boolean createFailedDirectory()
        {

            if (!Directory.Exists(failedDir))
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(failedDir);
                    failedDir = di.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Failed Directory: " + failedDir + ""), EventLogEntryType.Information);
                    createLogFile("Successfully created Failed directory: " + failedDir + "");
                    return true;
                }
                catch (Exception e)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Failed Directory: " + e.Message + ""), EventLogEntryType.Error);
                    createLogFile("Error creating Failed Directory: " + e.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Same pattern, applied to convDir. Only the branch where convDir was configured calls it.
        /// </summary>
        public Boolean createConvDirectory()
        {
            if (!Directory.Exists(convDir))
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(convDir);
                    convDir = di.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Converted (Output) Directory: " + convDir + ""), EventLogEntryType.Information);
                    createLogFile("Successfully created Converted (Output) directory: " + convDir + "");
                    return true;
                }
                catch (Exception e)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Converted (Output) Directory: " + e.Message + ""), EventLogEntryType.Error);
                    createLogFile("Error creating Converted (Output) Directory): " + e.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// Same pattern, applied to monDir.
        /// </summary>
        public Boolean createMonDirectory()
        {
            if (!Directory.Exists(monDir))
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(monDir);
                    monDir = di.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Monitoring Directory: " + monDir + ""), EventLogEntryType.Information);
                    createLogFile("Successfully created Monitoring Directory: " + monDir + "");
                    return true;
                }
                catch (Exception e)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Monitoring Directory: " + e.Message + ""), EventLogEntryType.Error);
                    createLogFile("Error creating Monitoring Directory: " + e.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Works on the directory part of logFile. logFile itself is left unchanged; only
        /// logFileDir receives the full path. Messages written here go to the event log only if the
        /// file write cannot succeed yet.
        /// </summary>
        public Boolean createLogDirectory()
        {
            if (!Directory.Exists(Path.GetDirectoryName(logFile)))
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(Path.GetDirectoryName(logFile));
                    logFileDir = di.FullName;
                    MakeLogEntry(String.Format("{0}", "Successfully created Log directory: " + Path.GetDirectoryName(logFile) + ""), EventLogEntryType.Information);
                    createLogFile("Successfully created Log directory: " + Path.GetDirectoryName(logFile) + "");
                    return true;
                }
                catch (Exception e)
                {
                    MakeLogEntry(String.Format("{0}", "Error creating Log directory: " + e.Message + ""), EventLogEntryType.Error);
                    createLogFile("Error creating Log directory: " + e.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Loads a settings handle for the configured printer and reads its output directory.
        /// Variables written as &lt;&lt;NAME&gt;&gt; are turned into %NAME% so that
        /// ExpandEnvironmentVariables can resolve them. For example, "&lt;&lt;TEMP&gt;&gt;\out"
        /// becomes "%TEMP%\out" and then the actual temp path. The handle is released before
        /// returning.
        /// </summary>
        public string GetOutPutDirectoryFromPrinter()
        {
            createLogFile("GetOutPutDirectoryFromPrinter start");
            BLACKICEDEVMODELib.BlackIceDEVMODE Devmode = new BLACKICEDEVMODELib.BlackIceDEVMODE();

            createLogFile("GetOutPutDirectoryFromPrinter: Printer: " + printer);
            long DevmodeHandle = Devmode.LoadBlackIceDEVMODE(printer);

            string outPutDir = Devmode.GetOutputDirectory(DevmodeHandle).Replace("<<", "%").Replace(">>", "%");

            string expanded_outPutDir = Environment.ExpandEnvironmentVariables(outPutDir);
            createLogFile("GetOutPutDirectoryFromPrinter: Actual Output Dir: " + expanded_outPutDir);

            Devmode.ReleaseBlackIceDEVMODE(DevmodeHandle);
            return expanded_outPutDir;
        }

        /// <summary>
        /// Called with false before a batch and with true after it, and the calls must come in that
        /// pair. False copies the current settings into a fixed-name temporary profile, then
        /// applies and saves the configured profile. True applies the temporary profile back,
        /// deletes it and saves. Each call loads and releases its own handle.
        /// </summary>
        private void applyProfileName(bool backup)
        {
            if(!backup)
            {
                //backup current printer settings to temp profile
                long hInfo = BiDevmode.LoadBlackIceDEVMODE(printer);
                BiDevmode.CreateProfile(printer, "Auto Print Service C# Sample TempProfile", "", hInfo); 
                BiDevmode.SaveBlackIceDEVMODE(printer, hInfo);

                BiDevmode.ApplyProfile(printer, profileName, hInfo);
                BiDevmode.SaveBlackIceDEVMODE(printer, hInfo);

                BiDevmode.ReleaseBlackIceDEVMODE(hInfo);
            }
            else
            {
                //reset to temp profile
                long hInfo = BiDevmode.LoadBlackIceDEVMODE(printer);
                BiDevmode.ApplyProfile(printer, "Auto Print Service C# Sample TempProfile", hInfo);

                BiDevmode.DeleteProfile (printer, "Auto Print Service C# Sample TempProfile");
                BiDevmode.SaveBlackIceDEVMODE(printer, hInfo);

                BiDevmode.ReleaseBlackIceDEVMODE(hInfo);
            }
          
            
        }

        /// <summary>
        /// Walks profile indices 0 to n-1 and compares each name with an exact, case-sensitive
        /// Equals. A count of zero or less finds nothing. The handle is released on both the found
        /// and not-found paths.
        /// </summary>
        private bool checkProfile(string profile)
        {
            long hInfo = BiDevmode.LoadBlackIceDEVMODE(printer);
            int n = BiDevmode.GetNumberOfProfiles(printer);

            for (uint j = 0; j < n; j++)
            {
                if (BiDevmode.GetProfileName(printer, j).Equals(profile))
                {
                    BiDevmode.ReleaseBlackIceDEVMODE(hInfo);
                    return true;
                }
            }
            BiDevmode.ReleaseBlackIceDEVMODE(hInfo);
            return false;
        }

        /// <summary>
        /// Gets the directory's ACL, including inherited rules, with identities as SIDs. Rules for
        /// every identity count; the account the service runs as is not looked up. A single Deny
        /// rule outweighs any number of Allow rules. Both write and read must pass, and any
        /// exception counts as no access.
        /// </summary>
        private bool CheckAccesRules(string szPath)
        {
 
            bool writeAllowed = false;
            bool writeDenied = false;
 
            try
            {
                //eerste get access
                DirectorySecurity Sec = StandIns.DirectoryAccess.GetAccessControl(szPath);
                if (Sec == null)
                {
                    return false;
                }
                // Get the collection of authorization rules that apply to
                // the current directory, including inherited rules
                AuthorizationRuleCollection Rules = Sec.GetAccessRules(true, true, typeof(SecurityIdentifier));
                if (Rules == null)
                {
                    return false;
                }
 
                foreach (FileSystemAccessRule Rule in Rules)
                {
                    // A rule matches only if it carries all of the bits in FileSystemRights.Write.
                    // That value combines WriteData, AppendData, WriteAttributes and
                    // WriteExtendedAttributes. Modify and FullControl include all of them, but a
                    // rule granting only WriteData does not match.
                    if ((FileSystemRights.Write & Rule.FileSystemRights) == FileSystemRights.Write)
                    {
                        if (Rule.AccessControlType == AccessControlType.Allow)
                        {
                            writeAllowed = true;  //allowed
                        }
                        else if (Rule.AccessControlType == AccessControlType.Deny)
                        {
                            writeDenied = true;  //denied
                        }
                    }
                }
                //deny heeft priority
                if (!writeAllowed || writeDenied)
                {
                    //user can't write or is denied write
                    MakeLogEntry(String.Format("{0}", "The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator."), EventLogEntryType.Error);
                    createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                    return false;
                }
                else
                {
                    bool readAllowed = false;
                    bool readDenied = false;
                    //get new
                    DirectorySecurity ReadSec = StandIns.DirectoryAccess.GetAccessControl(szPath);
                    if (ReadSec == null)
                    {
                        return false;
                    }
                    AuthorizationRuleCollection ReadRules = ReadSec.GetAccessRules(true, true, typeof(SecurityIdentifier));
                    if (ReadRules == null)
                    {
                        return false;
                    }
 
                    foreach (FileSystemAccessRule ReadRule in ReadRules)
                    {
                        if ((FileSystemRights.Read & ReadRule.FileSystemRights) == FileSystemRights.Read)
                        {
                            if (ReadRule.AccessControlType == AccessControlType.Allow)
                            {
                                readAllowed = true;  //allowed
                            }
                            else if (ReadRule.AccessControlType == AccessControlType.Deny)
                            {
                                readDenied = true;  //denied
                            }
                        }
                    }
                    //deny heeft priority
                    if (!readAllowed || readDenied)
                    {
                        //use can't read or is denied read
                        MakeLogEntry(String.Format("{0}", "The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator."), EventLogEntryType.Error);
                        createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }
            catch
            {
                MakeLogEntry(String.Format("{0}", "The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator."), EventLogEntryType.Error);
                createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                return false;
            }
        }

        /// <summary>
        /// In a do-while, continue jumps to the condition. The first pass therefore only tests the
        /// status, and an already running spooler returns at once with no sleep and no log line.
        /// Otherwise it logs once, then re-checks every two seconds.
        /// </summary>
        private bool WaitForSpooler()
        {
            ServiceController service = new ServiceController("Spooler");

            bool bFirst = true;
            bool bLog = true;

            do
            {
                if (bFirst)
                {
                    bFirst = false;
                    continue;
                }
                else
                {
                    if (bLog)
                    {
                        bLog = false;
                        createLogFile("Spooler service is not running. Start spooler service!");                      
                    }
                    Thread.Sleep(2000);
                    // Status keeps the value first read until it is refreshed.
                    service.Refresh();
                }

            }
            while (service.Status != ServiceControllerStatus.Running);

            return false;
        }

        /// <summary>
        /// Uses a separate instance just to test BIAPInitialize, then uninitializes it on success.
        /// A failed initialize logs the library's error number and text. An exception, such as
        /// failing to create the object, is reported as a missing DLL.
        /// </summary>
        private bool CheckLicensed()
        {
            try
            {
                BIAUTOPRINTLib.BiAutoPrint APClass = new BIAUTOPRINTLib.BiAutoPrint();
                if (!APClass.BIAPInitialize())
                {
                    string errString = APClass.BIAPGetErrorString(APClass.BIAPLastError);
                    createLogFile("Error initializing BiAutoPrint64.ocx. " + APClass.BIAPLastError + ": " + errString);
                    return false;
                }
                APClass.BIAPUnInitialize();
            }
            catch
            {
                MakeLogEntry(String.Format("The sample cannot find the BiAutoPrint64.dll. Please make sure that the file name is BiAutoPrint64.dll and it’s located in the sample executable file’s directory."), EventLogEntryType.Error);
                createLogFile("The sample cannot find the BiAutoPrint64.dll. Please make sure that the file name is BiAutoPrint64.dll and it’s located in the sample executable file’s directory.");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Blocks the watcher's event thread until the file can be opened for reading. A file that
        /// is deleted while waiting ends the loop with false. Any exception, not only a sharing
        /// violation, leads to another try.
        /// </summary>
        private bool CheckFileHasCopied(string FilePath)
        {
            while (true)
            {
                try
                {
                    if (File.Exists(FilePath))
                    {
                        using (File.OpenRead(FilePath))
                        {
                            //File is not locked
                            return true;
                        }
                    }
                    else
                    {
                        //File does not even exist any more.
                        return false;
                    }

                }
                catch (Exception)
                {
                    // Retried in this loop, 100 ms apart, for as long as the file stays locked.
                    Thread.Sleep(100);
                }
            }
        }

        /// <summary>
        /// The standard component disposal pattern: the container is disposed only on an explicit
        /// Dispose, not from a finalizer.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// ServiceName must match the installed service name and the string the ServiceController
        /// fields use.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = "Auto Print Service C# Sample";
        }
    }
}
