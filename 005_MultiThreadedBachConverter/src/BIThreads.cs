/*
 * Runs one worker's batch conversion. It prints every ordinary file in the input folder to one
 * printer through a native print library, then moves each source file to a processed or failed
 * folder. Before each file it saves the printer's current settings as a temporary profile and
 * applies the thread's chosen profile. Afterwards it applies the temporary profile back and
 * deletes it. The output name depends on the file generation method and on whether the settings
 * enable both multipage images and keeping existing files. Progress goes to the form through
 * updateTable. A public thStatus of "Stopping", which nothing in this class sets, ends the run
 * after the current file.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.IO;
using System.Threading;

namespace Multi_Threaded_Bach_Converter
{
    /// <summary>
    /// One instance drives one conversion run. All the th properties must be set before runThread
    /// starts, because it reads them without checking.
    /// </summary>
    public class BIThreads
    {
        /// <summary>
        /// Set with an "as" cast, so it is null when the calling form is not a Form1. Every
        /// updateTable and createLogFile call would then throw.
        /// </summary>
        public Form1 frame;

        /// <summary>
        /// The fields are volatile so that a write from one thread, such as a stop request, is seen
        /// by the thread running runThread.
        /// </summary>
        private volatile int _thID;
        private volatile string _thInput;
        private volatile string _thConv;
        private volatile string _thFailed;
        private volatile string _thProc;
        private volatile string _thLog;
        private volatile string _thPrinter;
        /// <summary>
        /// The exact value "Use current printer settings" means the printer's settings are left
        /// unchanged while converting.
        /// </summary>
        private volatile string _thProfileName;

        /// <summary>
        /// Per-run counters. runThread resets both to zero and passes them with every updateTable
        /// call.
        /// </summary>
        private volatile int _thFailedCount;
        private volatile int _thConvCount;
        /// <summary>
        /// runThread compares this with Equals against "Stopping" and "Stopped", so it must never
        /// be null while a run is active.
        /// </summary>
        private volatile string _thStatus;

        public BIThreads(Form callingform)
        {
            this.frame = callingform as Form1;
        }

        #region Public Getter/Setter

        public int thID
        {
            get { return _thID; }
            set { _thID = value; }
        }

        public string thInput
        {
            get { return _thInput; }
            set { _thInput = value; }
        }

        /// <summary>
        /// Output folder. Paths are built by appending "\\" and a name, so the value should not end
        /// with a backslash.
        /// </summary>
        public string thConv
        {
            get { return _thConv; }
            set { _thConv = value; }
        }

        /// <summary>
        /// Destination for files that failed to print. createFailedDirectory creates it on demand
        /// before the first move.
        /// </summary>
        public string thFailed
        {
            get { return _thFailed; }
            set { _thFailed = value; }
        }

        public string thProc
        {
            get { return _thProc; }
            set { _thProc = value; }
        }

        /// <summary>
        /// A file whose full path equals this string exactly is skipped during the scan, so a log
        /// kept in the input folder is not printed.
        /// </summary>
        public string thLog
        {
            get { return _thLog; }
            set { _thLog = value; }
        }

        /// <summary>
        /// Printer name passed to every native print and settings call, and shown at the start of
        /// each table message.
        /// </summary>
        public string thPrinter
        {
            get { return _thPrinter; }
            set { _thPrinter = value; }
        }

        public string thProfileName
        {
            get { return _thProfileName; }
            set { _thProfileName = value; }
        }

        public int thFailedCount
        {
            get { return _thFailedCount; }
            set { _thFailedCount = value; }
        }

        public int thConvCount
        {
            get { return _thConvCount; }
            set { _thConvCount = value; }
        }

        /// <summary>
        /// Compared by exact string, so "Stopping" must be spelled and cased exactly as runThread
        /// checks it.
        /// </summary>
        public string thStatus
        {
            get { return _thStatus; }
            set { _thStatus = value; }
        }

        #endregion

        #region Public functions (used in this file or elsewhere)

        /// <summary>
        /// Prints one file to the named printer using an output mode and an output file or folder
        /// name. A false result means failure, and BIAPGetLastError then supplies the code.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPStartPrintingExW", CharSet=CharSet.Unicode)]
        static extern bool BIAPStartPrintingEx(
            string szPrinter,
            string szFileName,
            int OutPutMode,
            string OutputFileName);

        /// <summary>
        /// Called once per file after BIAPStartPrintingEx, whether or not printing succeeded.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", CharSet=CharSet.Unicode)]
        static extern bool BIAPEndPrinting();

        /// <summary>
        /// Paired with BIAPUnInitialize. runThread initializes once at start, and each of its exits
        /// uninitializes, either directly or through a failing settings reader.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", CharSet=CharSet.Unicode)]
        static extern bool BIAPInitialize();

        [DllImport("BiAutoPrint32.dll", CharSet=CharSet.Unicode)]
        static extern bool BIAPUnInitialize();

        /// <summary>
        /// Returns the code of the most recent failure. The error messages call it more than once
        /// for the same failure.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", CharSet=CharSet.Unicode)]
        static extern short BIAPGetLastError();

        [DllImport("BiAutoPrint32.dll", CharSet=CharSet.Unicode)]
        static extern IntPtr BIAPGetErrorStringW(
            int errorCode);

        /// <summary>
        /// Turns the native UTF-16 string pointer for an error code into a managed string. The
        /// pointer itself is not released here.
        /// </summary>
        string BIAPGetErrorString(int iError)
        {
            return Marshal.PtrToStringUni(BIAPGetErrorStringW(iError));
        }

        /// <summary>
        /// Returns a handle to the printer's current settings. Every caller in this class hands
        /// that handle to ReleaseBlackIceDEVMODE when done.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern IntPtr LoadBlackIceDEVMODE(
            string szPrinter);

        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool ApplyProfileFile(
            string szPrinter,
            string szProfile,
            IntPtr lDevmode);

        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool SaveBlackIceDEVMODE(
            string szPrinter,
            IntPtr lDevmode);

        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool ReleaseBlackIceDEVMODE(
            IntPtr lDevmode);

        /// <summary>
        /// Used to snapshot the printer's current settings under a temporary profile name, so they
        /// can be reapplied after the file prints.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool CreateProfile(
            string printerName,
            string profileName,
            string description,
            IntPtr lDevmode);

        /// <summary>
        /// Copies a named profile's settings into the loaded handle. A later SaveBlackIceDEVMODE
        /// writes them back to the printer.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool ApplyProfile(
            string printerName,
            string profileName,
            IntPtr lDevmode);

        /// <summary>
        /// Removes the temporary profile once its settings have been applied back.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool DeleteProfile(
            string printerName,
            string profileName);

        /// <summary>
        /// Together with IsMultipageImageEnabled, decides whether IsMergeProfile reports a merged
        /// profile.
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool IsKeepExistingFilesEnabled(IntPtr lDevmode);

        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern bool IsMultipageImageEnabled(IntPtr lDevmode);

        /// <summary>
        /// Returns the method number that runThread branches on (6, 3 or other).
        /// </summary>
        [DllImport("BlackIceDEVMODE.dll", CharSet=CharSet.Unicode)]
        static extern int GetFileGenerationMethod(IntPtr lDevmode);

        [DllImport("BlackIceDEVMODE.dll", EntryPoint = "GetImageFileName", CharSet = CharSet.Unicode)]
        static extern IntPtr GetImageFileName_(IntPtr lDevmode);

        /// <summary>
        /// Wraps the raw pointer export so callers get a managed string. GetFileExtension below
        /// does the same.
        /// </summary>
        static string GetImageFileName(IntPtr lDevmode)
        {
            return Marshal.PtrToStringUni(GetImageFileName_(lDevmode));
        }

        [DllImport("BlackIceDEVMODE.dll", EntryPoint = "GetFileExtension", CharSet=CharSet.Unicode)]
        static extern IntPtr GetFileExtension_(IntPtr lDevmode);

        static string GetFileExtension(IntPtr lDevmode)
        {
            return Marshal.PtrToStringUni(GetFileExtension_(lDevmode));
        }

        /// <summary>
        /// Processes the input folder file by file on the calling thread and returns when the
        /// folder is done or the run stops. Each printed file goes through four steps: apply the
        /// profile, choose the output mode and name, print, then move the source file. A stop
        /// request or printer error code 57 ends the run after the current file has been moved. A
        /// non-IO failure while moving ends it at once.
        /// </summary>
        public void runThread()
        {
            BIAPInitialize();

            thConvCount = 0;
            thFailedCount = 0;
            bool ConvertSuccess = false;
            bool IsPrinterError = false;
            String[] ConFiles;
            string output;

            // Lists only the top level of the input folder, and the listing order is not
            // guaranteed. Files that arrive later are not picked up in this run.
            ConFiles = Directory.GetFiles(thInput);
            output = string.Empty;

            foreach (string sFile in ConFiles)
            {
                // File.Exists is checked first because a file may vanish after listing, and
                // GetAttributes would throw for it.
                bool isHidden = File.Exists(sFile) && (File.GetAttributes(sFile) & FileAttributes.Hidden) == FileAttributes.Hidden;
                bool isSystemFile = File.Exists(sFile) && (File.GetAttributes(sFile) & FileAttributes.System) == FileAttributes.System;
                // The log check is a plain string comparison, so thLog must match the path form
                // GetFiles returns, including case.
                if (sFile != thLog && !isHidden&&!isSystemFile)
                {

                    // The file can still disappear between the attribute checks and here. In that
                    // case it is only logged through the form, and neither counter changes.
                    if (File.Exists(sFile))
                    {
                        frame.updateTable(thID, thConvCount,
                            thFailedCount, thStatus,
                            "" + thPrinter + ": Printing was started, " + sFile);

                        //Check and apply the profile assigned to the thread
                        applyProfileName(false);

                        // These are defaults that every branch below overwrites. For example,
                        // thConv "C:\out" and sFile "C:\in\report.doc" give szOutput
                        // "C:\out\report".
                        int nOutputMode = 6;
                        string szOutput = thConv + "\\" + Path.GetFileNameWithoutExtension(sFile);

                        //Check Profile OutputMode
                        int iMethod = GetFileGenMethod();
                        // Each settings reader loads and releases its own handle, so these calls
                        // see the settings applied just above.
                        bool isMergedProfile = this.IsMergeProfile();

                        //Check OutputMode and Single/Multipage TIFF I OR M specified in the Profile
                        if (iMethod == 6)
                        {
                            // Method 6 writes per-file output named after the input, or a fixed
                            // "Merged-documents" name when merged. With extension "tif", output
                            // becomes "C:\out\report.tif" or "C:\out\Merged-documents.tif".
                            nOutputMode = 6;
                            if (isMergedProfile)
                            {
                                szOutput = thConv + "\\Merged-documents";
                            }
                            else
                            {
                                szOutput = thConv + "\\" + Path.GetFileNameWithoutExtension(sFile);
                            }
                            output = szOutput + "." + GetFileNameExtension();
                        }
                        else if (iMethod == 3)
                        {
                            // For method 3 with a merged profile, only the folder is passed to the
                            // print call, and the displayed name comes from the file name stored
                            // in the printer settings.
                            if (isMergedProfile)
                            {
                                nOutputMode = 1;
                                szOutput = thConv;
                                output = thConv + "\\" + GetFileName() + "." + GetFileNameExtension();
                            }
                            else
                            {
                                nOutputMode = 6;
                                szOutput = thConv + "\\" + Path.GetFileNameWithoutExtension(sFile);
                                output = szOutput + "." + GetFileNameExtension();
                            }

                        }
                        else
                        {
                            // Any other method value, including -1 from a failed GetFileGenMethod,
                            // passes only the folder. The empty output makes the success message
                            // show the input file instead.
                            nOutputMode = 1;
                            szOutput = thConv;
                            output = string.Empty;
                        }

                        // A settings reader that failed has already restored the profile, stopped
                        // the run and uninitialized the library.
                        if (this.thStatus.Equals("Stopped"))
                        {
                            return;
                        }

                        //Call to print the file
                        if (BIAPStartPrintingEx(thPrinter, sFile, nOutputMode, szOutput))
                        {
                            // ConvertSuccess alone decides whether the source file goes to the
                            // processed or the failed folder below.
                            ConvertSuccess = true;
                            if (output != string.Empty)
                            {
                                frame.updateTable(thID, thConvCount,
                                thFailedCount, thStatus,
                                "" + thPrinter + ": Printing was successful. Output file: " + output);
                            }
                            else
                            {
                                frame.updateTable(thID, thConvCount,
                                thFailedCount, thStatus,
                                "" + thPrinter + ": Printing was successful. Input file: " + sFile);
                            }
                        }
                        else
                        {
                            ConvertSuccess = false;
                            frame.updateTable(thID, thConvCount,
                                thFailedCount, thStatus,
                                "" + thPrinter + ": Error printing: " + sFile + ": " + BIAPGetLastError().ToString() + ": " + BIAPGetErrorString(BIAPGetLastError()));
                            // Error code 57 sets IsPrinterError. The file is still moved to the
                            // failed folder, and then the run stops.
                            if (BIAPGetLastError() == 57)
                            {
                                IsPrinterError = true;
                            }
                        }
                        // A failure here is only logged. It changes neither ConvertSuccess nor the
                        // destination folder.
                        if (!BIAPEndPrinting())
                        {
                            frame.updateTable(thID, thConvCount,
                                thFailedCount, thStatus,
                                "" + thPrinter + ": Error end printing: " + sFile + ": " + BIAPGetLastError().ToString() + ": " + BIAPGetErrorString(BIAPGetLastError()));
                        }

                        // Moves file to Processed or Failed folder
                        bool again = true;
                        // One counter covers all retries for this file. Each IOException sleeps
                        // 1000 ms, and on the eleventh failure the code gives up, which takes
                        // about 11 seconds.
                        int iteration_count = 0;
                        if (ConvertSuccess)
                        {
                            while (again)
                            {
                                try
                                {
                                    // If createProcDirectory fails, it returns false (ignored
                                    // here). MoveTo then throws DirectoryNotFoundException, which
                                    // is an IOException, so the retry path handles it.
                                    if (!Directory.Exists(thProc))
                                    {
                                        createProcDirectory(thProc);
                                    }

                                    this.MoveTo(sFile, thProc);
                                    // Counted only after the move succeeds, so a throw from MoveTo
                                    // leaves the counter unchanged until the retries give up.
                                    thConvCount++;

                                    again = false;
                                }
                                catch (IOException)
                                {
                                    again = true;
                                    Thread.Sleep(1000);
                                    iteration_count++;
                                    // After giving up, the file is still counted as converted but
                                    // stays in the input folder.
                                    if (iteration_count > 10)
                                    {
                                        frame.updateTable(thID, thConvCount,
                                            thFailedCount, thStatus,
                                            "" + thPrinter + ": Error: Could not move the locked file: " + sFile);
                                        thConvCount++;
                                        again = false;
                                    }
                                }
                                catch
                                {
                                    // Any exception that is not an IOException, such as
                                    // UnauthorizedAccessException, restores the settings, marks
                                    // the run Stopped, uninitializes and leaves runThread at once.
                                    applyProfileName(true);
                                    this.thStatus = "Stopped";
                                    frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                                        "" + thPrinter + ": Error printing: The " + thProc + "\\ is not accessible for this user. Please contact the system administrator.");

                                    BIAPUnInitialize();
                                    return;
                                }
                            }
                        }
                        else
                        {
                            // Mirrors the processed branch for failed prints, using thFailed and
                            // thFailedCount. It shares the same retry limit and stop rules.
                            while (again)
                            {
                                try
                                {
                                    if (!Directory.Exists(thFailed))
                                    {
                                        createFailedDirectory(thFailed);
                                    }

                                    this.MoveTo(sFile, thFailed);
                                    thFailedCount++;

                                    again = false;
                                }
                                catch (IOException)
                                {
                                    again = true;
                                    Thread.Sleep(1000);
                                    iteration_count++;
                                    if (iteration_count > 10)
                                    {
                                        frame.updateTable(thID, thConvCount,
                                            thFailedCount, thStatus,
                                            "" + thPrinter + ": Error: Could not move the locked file: " + sFile);
                                        thFailedCount++;
                                        again = false;
                                    }
                                }
                                catch
                                {
                                    applyProfileName(true);
                                    this.thStatus = "Stopped";
                                    frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                                        "" + thPrinter + ": Error printing: The " + thFailed + "\\ is not accessible for this user. Please contact the system administrator.");

                                    BIAPUnInitialize();
                                    return;
                                }
                            }

                        }

                        // Check if thread was stopped
                        if (this.thStatus.Equals("Stopping") | IsPrinterError)
                        {
                            // The single | evaluates both operands. The settings are restored
                            // before the status becomes Stopped and the library is uninitialized.
                            applyProfileName(true);
                            this.thStatus = "Stopped";
                            frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                                "" + thPrinter + ": Printing finished");

                            BIAPUnInitialize();
                            return;
                        }
                        else
                        {
                            // An empty message refreshes the table's counters and status without
                            // logging text.
                            frame.updateTable(this.thID, thConvCount,
                                thFailedCount, this.thStatus,
                                string.Empty);
                        }
                        // Restoring after every file means the next file's snapshot captures the
                        // original settings again, not the previous file's profile.
                        applyProfileName(true);
                    }
                    else
                    {
                        // Written to the form's log file rather than to the table, and the loop
                        // continues with the next file.
                        frame.createLogFile("Error printing: " + sFile + " not found.");
                    }
                }
            }

            // Reached only when every listed file has been handled without a stop.
            this.thStatus = "Stopped";
            frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                                "" + thPrinter + ": Finished printing");

            BIAPUnInitialize();
            return;
        }

        /// <summary>
        /// Moves a file into destPath, adding "(n)" before the extension when the name is taken.
        /// For example, if report.pdf and report(1).pdf both exist, the file lands as
        /// report(2).pdf.
        /// </summary>
        public void MoveTo(string sourceFileName, string destPath)
        {
            FileInfo sourceFile = new FileInfo(sourceFileName);
            string destFilePath = string.Empty;

            // The first loop pass tests the original name, which exists, so numbering starts at
            // (1). An IOException from a race reaches runThread's retry loop.
            if (File.Exists(destPath + "\\" + Path.GetFileName(sourceFileName)))
            {
                int FileNameAppendCount = 1;

                String shortName = Path.GetFileNameWithoutExtension(sourceFile.Name);
                String shortExtension = Path.GetExtension(sourceFile.Name);

                destFilePath = Path.Combine(destPath, sourceFile.Name);
                while (File.Exists(destFilePath))
                {
                    string TempFileName = string.Format("{0}({1})", shortName, FileNameAppendCount++);
                    destFilePath = Path.Combine(destPath, TempFileName + shortExtension);
                }
                File.Move(sourceFileName, destFilePath);
            }
            else
            {
                File.Move(sourceFileName, destPath + "\\" + Path.GetFileName(sourceFileName));
            }
        }

        /// <summary>
        /// With backup false, saves the current settings as the temporary profile and then applies
        /// thProfileName. With backup true, applies the temporary profile back and deletes it.
        /// Native results are ignored, and exceptions are shown in a message box and swallowed, so
        /// the caller carries on.
        /// </summary>
        public void applyProfileName(bool backup)
        {
            try
            {
                if (!backup)
                {
                    // When no profile is chosen, no temporary profile is created. The backup
                    // branch does not check this and still runs its restore calls.
                    if (!this.thProfileName.Equals("Use current printer settings"))
                    {
                        IntPtr hDevmode = LoadBlackIceDEVMODE(thPrinter);
                        // The snapshot must be saved before ApplyProfile overwrites the loaded
                        // settings. Otherwise the restore step would have nothing to apply back.
                        CreateProfile(thPrinter, "Multi-Threaded Converter C# Sample TempProfile", "", hDevmode);

                        // Saved before and after ApplyProfile, so the printer holds the chosen
                        // profile when BIAPStartPrintingEx runs.
                        SaveBlackIceDEVMODE(thPrinter, hDevmode);
                        ApplyProfile(thPrinter, this.thProfileName, hDevmode);
                        SaveBlackIceDEVMODE(thPrinter, hDevmode);
                        ReleaseBlackIceDEVMODE(hDevmode);
                    }
                }
                else
                {
                    // The temporary name must match the one used at creation exactly, or nothing
                    // is restored or deleted.
                    IntPtr hDevmode = LoadBlackIceDEVMODE(thPrinter);
                    ApplyProfile(thPrinter, "Multi-Threaded Converter C# Sample TempProfile", hDevmode);
                    DeleteProfile(thPrinter, "Multi-Threaded Converter C# Sample TempProfile");
                    SaveBlackIceDEVMODE(thPrinter, hDevmode);
                    ReleaseBlackIceDEVMODE(hDevmode);
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(
                    "Error: " + "applyProfileName: " + e.Message,
                    "Multi-Threaded Converter C# Sample",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Returns true if the folder already exists or was created. On failure it shows a message
        /// box, logs to the table and returns false. runThread ignores the result.
        /// </summary>
        public bool createProcDirectory(string szProcDir)
        {
            if (!Directory.Exists(szProcDir))
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(szProcDir);
                    // Reassigned only so the success message shows the full path.
                    szProcDir = di.FullName;
                    frame.updateTable(this.thID, thConvCount,
                                thFailedCount, this.thStatus,
                                "" + thPrinter + ": Successfully created Processed Directory: " + szProcDir + "\\");
                    return true;
                }
                catch (Exception e)
                {
                    MessageBox.Show("Created Processed Directory (" + szProcDir + "\\) exception: " + e.Message,
                        "Multi-Threaded Converter C# Sample",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                    frame.updateTable(this.thID, thConvCount,
                                thFailedCount, this.thStatus,
                                "" + thPrinter + ": Created Processed Directory exception: " + e.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Same contract as createProcDirectory, for the failed folder.
        /// </summary>
        public bool createFailedDirectory(string szFailedDir)
        {
            if (!Directory.Exists(szFailedDir))
            {
                try
                {
                    DirectoryInfo di = Directory.CreateDirectory(szFailedDir);
                    szFailedDir = di.FullName;
                    frame.updateTable(this.thID, thConvCount,
                                thFailedCount, this.thStatus,
                                "" + thPrinter + ": Successfully created Failed Directory: " + szFailedDir + "\\");
                    return true;
                }
                catch (Exception e)
                {
                    MessageBox.Show("Created Failed Directory (" + szFailedDir + "\\) exception: " + e.Message,
                        "Multi-Threaded Converter C# Sample",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                    frame.updateTable(this.thID, thConvCount,
                                thFailedCount, this.thStatus,
                                "" + thPrinter + ": Created Failed Directory exception: " + e.Message);
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Used to get If merged profile
        /// </summary>
        /// <returns>true if multipage image and keep existing files are enabled</returns>
        public bool IsMergeProfile()
        {
            // Returns true only when both multipage images and keeping existing files are enabled.
            // Either flag alone gives false.
            try
            {
                IntPtr hDevmode = LoadBlackIceDEVMODE(thPrinter);
                bool result = false;
                if (IsMultipageImageEnabled(hDevmode) && IsKeepExistingFilesEnabled(hDevmode))
                {
                    result = true;
                }
                ReleaseBlackIceDEVMODE(hDevmode);
                return result;
            }
            catch (Exception e)
            {
                // On failure it restores the settings, sets Stopped and uninitializes. runThread
                // sees Stopped before printing and returns.
                MessageBox.Show("Error: " + "Is Merge Profile: " + e.Message, "Multi-Threaded Converter C# Sample",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);
                applyProfileName(true);
                this.thStatus = "Stopped";
                frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                        "" + thPrinter + ": Error: Get file generation method: " + e.Message);
                BIAPUnInitialize();
                return false;
            }
        }
    

        /// <summary>
        /// Used to get FileGenMethod
        /// </summary>
        /// <returns>int of Method type</returns>
        public int GetFileGenMethod()
        {
            // Loads, reads and releases its own handle on each call.
            try
            {
                IntPtr hDevmode = LoadBlackIceDEVMODE(thPrinter);
                int iMethod = GetFileGenerationMethod(hDevmode);
                ReleaseBlackIceDEVMODE(hDevmode);
                return iMethod;
            }
            catch (Exception e)
            {
                MessageBox.Show("Error: " + "Get file generation method: " + e.Message, "Multi-Threaded Converter C# Sample",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);
                applyProfileName(true);
                this.thStatus = "Stopped";
                frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                        "" + thPrinter + ": Error: Get file generation method: " + e.Message);
                BIAPUnInitialize();
                // -1 matches none of runThread's method cases, so it falls to the folder-only
                // branch before the Stopped check returns.
                return -1;
            }
        }

        /// <summary>
        /// Used to get FileName
        /// </summary>
        /// <returns>string value of FileName in Devmode </returns>
        public string GetFileName()
        {
            // Returns the file name stored in the printer settings, or "" after a failure that has
            // already stopped the run.
            try
            {
                IntPtr hDevmode = LoadBlackIceDEVMODE(thPrinter);
                string strFileName = GetImageFileName(hDevmode);
                ReleaseBlackIceDEVMODE(hDevmode);
                return strFileName;
            }
            catch (Exception e)
            {
                MessageBox.Show("Error: " + "Get FileName: " + e.Message, "Multi-Threaded Converter C# Sample",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);
                applyProfileName(true);
                this.thStatus = "Stopped";
                frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                        "" + thPrinter + ": Error: Get Image FileName: " + e.Message);
                BIAPUnInitialize();
                return "";
            }
        }

        /// <summary>
        /// Its result is joined with "." onto the output path. After a failure it returns "", so
        /// the shown name ends with a bare dot.
        /// </summary>
        public string GetFileNameExtension()
        {
            try
            {
                IntPtr hDevmode = LoadBlackIceDEVMODE(thPrinter);
                string strFileExt = GetFileExtension(hDevmode);
                ReleaseBlackIceDEVMODE(hDevmode);
                return strFileExt;
            }
            catch (Exception e)
            {
                MessageBox.Show("Error: " + "Get File Name Extension: " + e.Message, "Multi-Threaded Converter C# Sample",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);
                applyProfileName(true);
                this.thStatus = "Stopped";
                frame.updateTable(this.thID, thConvCount, thFailedCount, this.thStatus,
                        "" + thPrinter + ": Error: Get Image FileName: " + e.Message);
                BIAPUnInitialize();
                return "";
            }
        }
        #endregion // Public functions (used in this file or elsewhere)
    }
}
