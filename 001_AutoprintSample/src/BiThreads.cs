/*
 * Prints every file in an input folder through a print-to-file driver, one file at a time, and
 * then moves each input into a processed or failed folder. runThread creates the BiAutoPrint and
 * BlackIceDEVMODE objects and initializes the print SDK. For each visible, non-system file in
 * thInput it reads the printer's current settings to choose a print method and output name,
 * prints, ends the job and moves the input. The settings readers share run state with runThread:
 * on an exception each one shows a message box, clears thRunning, reports status and uninitializes
 * the SDK, and runThread checks thRunning afterwards to stop. Progress is reported back to the
 * owning frmMain through createLogFile, updateStatus and applyProfileName.
 */
using System;
using System.Threading;
using System.IO;
using System.Windows.Forms;
using BIAUTOPRINTLib;

namespace Autoprint_Sample
{
    /// <summary>
    /// Holds the folder paths, counters and COM objects for one print pass; runThread reads the th*
    /// paths but never sets them, so the caller must set them before calling it.
    /// </summary>
    class BiThreads
    {
        //The current form from which we start the printer thread - used for call-backs
        public frmMain frame;

        //Printing methods and file generation methods used with the printer
        private const short BIAP_SMETHOD_SINGLE_ASYNC = 1;
        private const short BIAP_SMETHOD_BATCH_ASYNC = 6;
        /// <summary>
        /// Compared with GetFileGenMethod's result; any other value, including -1 from a failed
        /// read, falls through to a single asynchronous print that logs the input path instead of
        /// an output file.
        /// </summary>
        private const int MULTI_SINGLE_PAGE_IMAGES = 6;
        private const int SINGLE_MULTI_PAGE_IMAGE = 3;
        /// <summary>
        /// Compared with BIAPLastError after a failed print; a match leaves the input file where it
        /// is and ends the run once that file is done.
        /// </summary>
        private const int ERR_LICENSE_INVALID = 57;

        //Member vars/functions
        private String _thInput;
        private String _thOutput;
        private String _thFailed;
        private String _thProc;
        /// <summary>
        /// runThread skips an input entry whose full path equals this string exactly, so a log kept
        /// inside the input folder is not printed.
        /// </summary>
        private String _thLog;
        private String _thPrinter;

        private int _thFailedCount;
        private int _thConvCount;
        private bool _thRunning;
        /// <summary>
        /// Read only after a file has been printed and moved, so setting it never interrupts the
        /// file in progress.
        /// </summary>
        private bool _stop;

        /// <summary>
        /// Both objects are null until runThread creates them, and the settings readers dereference
        /// BiDevmode, so those readers only work after runThread has started.
        /// </summary>
        public BiAutoPrint BiAutoPrintThread = null;
        public BLACKICEDEVMODELib.BlackIceDEVMODE BiDevmode = null;

        public string defaultOutPutFolder = string.Empty;
        public BiThreads(Form callingform)
        {
            // `as` yields null when the caller is not a frmMain, and every later callback through
            // frame would then throw.
            frame = callingform as frmMain;
        }

        //properties
        public String thInput
        {
            get { return _thInput; }
            set { _thInput = value; }
        }

        public String thOutput
        {
            get { return _thOutput; }
            set { _thOutput = value; }
        }

        public String thFailed
        {
            get { return _thFailed; }
            set { _thFailed = value; }
        }

        public String thProc
        {
            get { return _thProc; }
            set { _thProc = value; }
        }
        public String thLog
        {
            get { return _thLog; }
            set { _thLog = value; }
        }
        public String thPrinter
        {
            get { return _thPrinter; }
            set { _thPrinter = value; }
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
        public bool thRunning
        {
            get { return _thRunning; }
            set { _thRunning = value; }
        }
        public bool stop
        {
            get { return _stop; }
            set { _stop = value; }
        }
        //the thread executed
        public void runThread()
        {
            // If either COM object cannot be created, the run logs and returns before
            // BIAPInitialize, without touching thRunning or calling updateStatus.
            try
            {
                BiAutoPrintThread = new BiAutoPrint();
            }
            catch
            {
                frame.createLogFile("The BiAutoPrint SDK ActiveX Control 32-bit is not registered on computer.");
                return;
            }

            try
            {
                BiDevmode = new BLACKICEDEVMODELib.BlackIceDEVMODEClass();
            }
            catch
            {
                frame.createLogFile("The BlackIceDEVMODE ActiveX Control 32-bit is not registered on computer.");
                return;
            }

            // Paired with the BIAPUnInitialize calls on the exit paths below.
            BiAutoPrintThread.BIAPInitialize();

            thRunning = true;
            thConvCount = 0;
            thFailedCount = 0;
            // success is reassigned for each file. has_license only ever changes from true to
            // false, and once it is false the run stops after the current file.
            bool success = false;
            bool has_license = true;
            // The folder is listed once, so files added later are not picked up; a missing thInput
            // folder makes GetFiles throw here, before any file is handled.
            string[] files = System.IO.Directory.GetFiles(thInput);

            string resfile = string.Empty;
            foreach (string path in files)
            {
                // The File.Exists guards keep GetAttributes off an entry that has vanished since
                // the listing; such an entry then reaches the not-found branch below.
                bool isHidden = File.Exists(path) && (File.GetAttributes(path) & FileAttributes.Hidden) == FileAttributes.Hidden;
                bool isSystem = File.Exists(path) && (File.GetAttributes(path) & FileAttributes.System) == FileAttributes.System;
                if (path != thLog && !isHidden && !isSystem)
                {
                    if (System.IO.File.Exists(path))
                    {

                        frame.createLogFile("Printing was started, " + path);
                        // Called with false before a file is handled and with true on each path
                        // that leaves this file after that point.
                        frame.applyProfileName(false);
                        short method = BIAP_SMETHOD_BATCH_ASYNC;
                        // Default base name: with thOutput C:\Out and path C:\In\report.pdf this
                        // gives C:\Out\report.
                        string filename = thOutput + @"\" + System.IO.Path.GetFileNameWithoutExtension(path);

                        // This returns -1 if the settings cannot be read. That value matches
                        // neither constant, and the run ends before the file is printed.
                        int fType = GetFileGenMethod();

                        //Set method and output selection
                        bool merge = IsMergeProfile();

                        //*set output method*
                        if (fType == MULTI_SINGLE_PAGE_IMAGES)
                        {
                            // Uses the batch method with a base name taken from the input file,
                            // or, when merging, the fixed base Merged-documents for every input.
                            method = BIAP_SMETHOD_BATCH_ASYNC;

                            //Rename the multiple files into one
                            if (merge)
                            {
                                filename = thOutput + @"\Merged-documents";
                            }
                            else //Do not merge
                            {
                                filename = thOutput + @"\" + System.IO.Path.GetFileNameWithoutExtension(path);
                            }
                            // resfile is used only in the success log line; it is the base name, a
                            // dot and the driver's configured extension.
                            resfile = filename + "." + GetFileExtension();
                        }
                        else if (fType == SINGLE_MULTI_PAGE_IMAGE)
                        {
                            //Select single or multi print job based in 'IsMergeProfile()'
                            if (merge)
                            {
                                // When merging into one multi-page image, the output folder itself
                                // is passed as the name, and the logged file name comes from the
                                // driver's image file name setting rather than from the input.
                                method = BIAP_SMETHOD_SINGLE_ASYNC;
                                filename = thOutput;
                                resfile = thOutput + @"\" + GetImageFileName()+"."+GetFileExtension();
                            }
                            else
                            {
                                method = BIAP_SMETHOD_BATCH_ASYNC;
                                filename = thOutput + @"\" + System.IO.Path.GetFileNameWithoutExtension(path);
                                resfile = filename+"."+GetFileExtension();
                            }
                        }
                        else
                        {
                            // The output folder is passed, and the empty resfile makes the success
                            // log show the input path.
                            method = BIAP_SMETHOD_SINGLE_ASYNC;
                            filename = thOutput;
                            resfile = "";
                        }

                        // A settings reader that failed has already ended the run and uninitialized
                        // the SDK.
                        if (!thRunning)
                        {
                            frame.applyProfileName(true);
                            return;
                        }

                        // A true result marks the file as converted for the move below. On false,
                        // the SDK's last error code and its text are logged.
                        if (BiAutoPrintThread.BIAPStartPrintingEx(thPrinter, path, method, filename))
                        {
                            success = true;
                            if (resfile != string.Empty)
                            {
                                frame.createLogFile("Printing was successful. Output file: " + resfile);
                            }
                            else
                            {
                                frame.createLogFile("Printing was successful. Input file: " + path);
                            }
                        }
                        else
                        {
                            success = false;
                            frame.createLogFile("Error printing: " + path + ": " + BiAutoPrintThread.BIAPLastError + ": " +
                            BiAutoPrintThread.BIAPGetErrorString(BiAutoPrintThread.BIAPLastError));
                            // A license error skips the move, so the input stays in thInput, and
                            // ends the run at the stop check below.
                            if (BiAutoPrintThread.BIAPLastError == ERR_LICENSE_INVALID)
                                has_license = false;
                        }
                        // Called after either outcome; a failure here is only logged and does not
                        // change success.
                        if (!BiAutoPrintThread.BIAPEndPrinting())
                        {
                            frame.createLogFile("Error end printing: " + path + ": " + BiAutoPrintThread.BIAPLastError + ": " +
                            BiAutoPrintThread.BIAPGetErrorString(BiAutoPrintThread.BIAPLastError));
                        }

                        // Without a license the input is left in place, so a later run will list
                        // it again.
                        if (has_license)
                        {
                            bool found = true;
                            // found serves as the retry flag, and counter is shared by both move
                            // loops.
                            int counter = 0;
                            if (success)
                            {
                                // An IOException, such as a file still held open, triggers a retry
                                // once a second. The 11th failure (counter 11 > 10) logs the file
                                // and counts it as converted even though it stays in the input
                                // folder, after about 11 seconds of sleeping.
                                while (found)
                                {
                                    try
                                    {
                                        // Checked on every attempt, so a processed folder removed
                                        // between retries is created again by the form.
                                        if (!System.IO.Directory.Exists(thProc))
                                        {
                                            frame.createProcDirectory();
                                        }

                                        this.MoveTo(path, thProc);

                                        thConvCount++;
                                        found = false;
                                    }
                                    catch (IOException)
                                    {
                                        found = true;
                                        System.Threading.Thread.Sleep(1000);

                                        counter++;
                                        if (counter > 10)
                                        {
                                            frame.createLogFile("Error: Could not move the locked file: " + path);
                                            thConvCount++;
                                            found = false;
                                        }
                                    }
                                    catch
                                    {
                                        // Any exception other than IOException ends the whole run,
                                        // not just this file, and uninitializes the SDK before
                                        // returning.
                                        frame.createLogFile("Error printing: The " + thProc + @"\ is not accessible for this user. Please contact the system administrator.");
                                        frame.applyProfileName(true);
                                        thRunning = false;
                                        frame.updateStatus(thConvCount, thFailedCount, thRunning);
                                        BiAutoPrintThread.BIAPUnInitialize();
                                        return;
                                    }
                                }
                            }
                            else
                            {
                                // Same retry scheme as above, but the file goes to thFailed and is
                                // counted in thFailedCount, including when it is given up after 11
                                // failures.
                                while (found)
                                {
                                    try
                                    {
                                        if (!System.IO.Directory.Exists(thFailed))
                                        {
                                            frame.createFailedDirectory();
                                        }

                                        this.MoveTo(path, thFailed);

                                        thFailedCount++;
                                        found = false;
                                    }
                                    catch (IOException)
                                    {
                                        found = true;
                                        System.Threading.Thread.Sleep(1000);

                                        counter++;
                                        if (counter > 10)
                                        {
                                            frame.createLogFile("Error: Could not move the locked file: " + path);
                                            thFailedCount++;
                                            found = false;
                                        }
                                    }
                                    catch
                                    {
                                        frame.createLogFile("Error printing: The " + thFailed + @"\ is not accessible for this user. Please contact the system administrator.");
                                        frame.applyProfileName(true);
                                        thRunning = false;
                                        frame.updateStatus(thConvCount, thFailedCount, thRunning);
                                        BiAutoPrintThread.BIAPUnInitialize();
                                        return;
                                    }
                                }
                            }
                        }

                        // This is the only point where stop is checked, after the current file has
                        // been printed and moved.
                        if (stop || !has_license)
                        {
                            frame.createLogFile("Printing finished");
                            frame.applyProfileName(true);
                            thRunning = false;
                            frame.updateStatus(thConvCount, thFailedCount, thRunning);
                            BiAutoPrintThread.BIAPUnInitialize();
                            return;
                        }

                        // Reports progress after each file while thRunning is still true.
                        frame.updateStatus(thConvCount, thFailedCount, thRunning);
                        frame.applyProfileName(true);
                    }
                    else
                    {
                        // Reached for entries that were listed but no longer exist; neither
                        // counter changes.
                        frame.createLogFile("Error printing: " + path + " not found.");
                    }
                }
            }
            // Normal end after every listed entry has been handled or skipped.
            frame.createLogFile("Finished printing");
            thRunning = false;
            frame.updateStatus(thConvCount, thFailedCount, thRunning);
            BiAutoPrintThread.BIAPUnInitialize();
            return;
        }

        /// <summary>
        /// Moves a file into destPath without overwriting: a taken name gets a counter before the
        /// extension. For example, if report.pdf exists it tries report(1).pdf, then report(2).pdf,
        /// and so on. An IOException from File.Move (a locked file, or a name taken in the
        /// meantime) reaches runThread's retry loop.
        /// </summary>
        public void MoveTo(String sourceFileName, String destPath)
        {
            FileInfo file_info = new FileInfo(sourceFileName);
            String res = string.Empty;

            if (File.Exists(destPath + @"\" + Path.GetFileName(sourceFileName)))
            {
                int i = 1;
                string fileNameOnly = Path.GetFileNameWithoutExtension(file_info.Name);
                string extension = Path.GetExtension(file_info.Name);
                // res starts at the name already known to exist, so the loop below runs at least
                // once and the first candidate is name(1).
                res = Path.Combine(destPath, file_info.Name);

                while (File.Exists(res))
                {
                    String tempFileName = String.Format("{0}({1})", fileNameOnly, i++);
                    res = Path.Combine(destPath, tempFileName + extension);
                }
                File.Move(sourceFileName, res);
            }
            else
            {
                File.Move(sourceFileName, destPath + @"\" + Path.GetFileName(sourceFileName));
            }
        }

        /// <summary>
        /// Returns true only when the printer's settings have both multi-page image and
        /// keep-existing-files enabled. Each reader loads a settings instance for thPrinter by name
        /// and releases it before returning.
        /// </summary>
        public Boolean IsMergeProfile()
        {
            Boolean ret = false;

            try
            {
                int iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(thPrinter);

                if (BiDevmode.IsMultipageImageEnabled(iInstanceBD))
                {
                    if (BiDevmode.IsKeepExistingFilesEnabled(iInstanceBD))
                    {
                        ret = true;
                    }
                }
                BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                return ret;
            }
            catch (Exception e)
            {
                // On failure it returns false after ending the run, so the caller must check
                // thRunning to tell a failure from a real false.
                MessageBox.Show("Error: Is Merge Profile: " + e.Message, "Auto-print C# Sample",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                thRunning = false;
                frame.updateStatus(thConvCount, thFailedCount, thRunning);
                BiAutoPrintThread.BIAPUnInitialize();
                return false;
            }

        }
        /// <summary>
        /// Returns the driver's file generation method, or -1 after ending the run if the settings
        /// cannot be read.
        /// </summary>
        public int GetFileGenMethod()
        {
            try
            {
                int iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(thPrinter);
                int res = BiDevmode.GetFileGenerationMethod(iInstanceBD);
                BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                return res;
            }
            catch (Exception e)
            {
                MessageBox.Show("Error: Get file generation method: " + e.Message, "Auto-print C# Sample",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                thRunning = false;
                frame.updateStatus(thConvCount, thFailedCount, thRunning);
                BiAutoPrintThread.BIAPUnInitialize();
                return -1;
            }
        }

        /// <summary>
        /// Returns an empty string after ending the run if the image file name cannot be read.
        /// </summary>
        public string GetImageFileName()
        {
            try
            {
                int iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(thPrinter);
                string res = BiDevmode.GetImageFileName(iInstanceBD);
                BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                return res;
            }
            catch (Exception e)
            {
                MessageBox.Show("Error: Get Image FileName: " + e.Message, "Auto-print C# Sample",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                thRunning = false;
                frame.updateStatus(thConvCount, thFailedCount, thRunning);
                BiAutoPrintThread.BIAPUnInitialize();
                return "";
            }
        }

        /// <summary>
        /// Returns an empty string after ending the run if the extension cannot be read, so a name
        /// built from it would end in a bare dot; runThread checks thRunning before printing.
        /// </summary>
        public string GetFileExtension()
        {
            try
            {
                int iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(thPrinter);
                string res = BiDevmode.GetFileExtension(iInstanceBD);
                BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                return res;
            }
            catch (Exception e)
            {
                MessageBox.Show("Error: Get File Extension: " + e.Message, "Auto-print C# Sample",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                thRunning = false;
                frame.updateStatus(thConvCount, thFailedCount, thRunning);
                BiAutoPrintThread.BIAPUnInitialize();
                return "";
            }
        }
    }
}
