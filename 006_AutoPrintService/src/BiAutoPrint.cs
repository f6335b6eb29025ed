namespace AutoPrintService
{
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Prints one file of the service on its own thread through the printer it was handed, with
    /// the configured profile applied around it, moves the file to the processed or failed folder,
    /// logs each step and then gives the printer back to the service's pool.
    /// </summary>
    public class BiAutoPrint
    {
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPStartPrintingExW", CharSet = CharSet.Unicode)]
        static extern bool BIAPStartPrintingEx(string szPrinter, string szFileName, int OutPutMode, string OutputFileName);
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        static extern bool BIAPEndPrinting();
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        static extern bool BIAPInitialize();
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        static extern bool BIAPUnInitialize();
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        static extern short BIAPGetLastError();
        [DllImport("BiAutoPrint32.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr BIAPGetErrorStringW(int errorCode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr LoadBlackIceDEVMODE(string szPrinter);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool SaveBlackIceDEVMODE(string szPrinter, IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool ReleaseBlackIceDEVMODE(IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool CreateProfile(string printerName, string profileName, string description, IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool ApplyProfile(string printerName, string profileName, IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool DeleteProfile(string printerName, string profileName);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool IsKeepExistingFilesEnabled(IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern bool IsMultipageImageEnabled(IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern int GetFileGenerationMethod(IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr GetImageFileName(IntPtr lDevmode);
        [DllImport("BlackIceDEVMODE.dll", CharSet = CharSet.Unicode)]
        static extern IntPtr GetFileExtension(IntPtr lDevmode);

        private const string TempProfile = "Auto Print Multi-Threaded Service C# Sample TempProfile";
        private readonly AutoPrintService service;

        public string apInput;
        public string apOutput;
        public string apFailed;
        public string apProc;
        public string apPrinter;
        public string apProfile;
        public string apLog;
        public int apUseFoxit;
        public string apFoxitPath;

        public BiAutoPrint(AutoPrintService service)
        {
            this.service = service;
        }

        public void runAutoPrint()
        {
            try
            {
                if (apInput != apLog && File.Exists(apInput))
                {
                    service.createLogFile(apPrinter + ": Printing was started, " + apInput);
                    bool success = apUseFoxit == 1 && Path.GetExtension(apInput).Equals(".pdf", StringComparison.OrdinalIgnoreCase)
                        ? PrintWithReader() : PrintWithPrinter();
                    string destination = success ? apProc : apFailed;
                    try
                    {
                        service.createLogFile(apPrinter + ": Moved to " + MoveTo(apInput, destination));
                    }
                    catch (Exception e)
                    {
                        service.createLogFile(apPrinter + ": Error moving " + apInput + " to " + destination + ": " + e.Message);
                    }
                }
            }
            finally
            {
                // The dispatch loop of the service waits for a free printer: this job's goes back.
                lock (service.printers)
                {
                    service.printers.Add(apPrinter);
                }
            }
        }

        private bool PrintWithPrinter()
        {
            BIAPInitialize();
            applyProfileName(false);

            // The output method and name follow the printer's settings: one file per document,
            // or all documents merged into one file when existing files of a multipage image are
            // kept.
            IntPtr hDevmode = LoadBlackIceDEVMODE(apPrinter);
            int method = GetFileGenerationMethod(hDevmode);
            bool merge = IsMultipageImageEnabled(hDevmode) && IsKeepExistingFilesEnabled(hDevmode);
            string extension = "." + Marshal.PtrToStringUni(GetFileExtension(hDevmode));
            string imageName = Marshal.PtrToStringUni(GetImageFileName(hDevmode));
            ReleaseBlackIceDEVMODE(hDevmode);

            int mode = 6;
            string output = apOutput + "\\" + (method == 6 && merge ? "Merged-documents" : Path.GetFileNameWithoutExtension(apInput));
            string result = "Output file: " + output + extension;
            if ((method == 3 && merge) || (method != 3 && method != 6))
            {
                // For another generation method the output name is not known: the input is logged.
                mode = 1;
                output = apOutput;
                result = method == 3 ? "Output file: " + apOutput + "\\" + imageName + extension : "Input file: " + apInput;
            }

            bool success = BIAPStartPrintingEx(apPrinter, apInput, mode, output);
            if (success)
                service.createLogFile(apPrinter + ": Printing was successful. " + result);
            else
                service.createLogFile(apPrinter + ": Error printing: " + apInput + ": " + BIAPGetLastError() + ": " + Marshal.PtrToStringUni(BIAPGetErrorStringW(BIAPGetLastError())));
            BIAPEndPrinting();

            applyProfileName(true);
            BIAPUnInitialize();
            return success;
        }

        /// <summary>
        /// A PDF is printed by the installed reader, which prints a file to a named printer and
        /// exits.
        /// </summary>
        private bool PrintWithReader()
        {
            using (Process reader = Process.Start(apFoxitPath, "/t \"" + apInput + "\" \"" + apPrinter + "\""))
            {
                reader.WaitForExit();
                bool success = reader.ExitCode == 0;
                service.createLogFile(apPrinter + (success ? ": Printing was successful. Input file: " : ": Error printing: ") + apInput);
                return success;
            }
        }

        /// <summary>
        /// With backup false, the printer's settings are kept as a temporary profile and apProfile
        /// is applied; with backup true they are restored. Nothing happens without a profile.
        /// </summary>
        private void applyProfileName(bool backup)
        {
            if (String.IsNullOrEmpty(apProfile))
                return;
            IntPtr hDevmode = LoadBlackIceDEVMODE(apPrinter);
            if (!backup)
            {
                CreateProfile(apPrinter, TempProfile, "", hDevmode);
                SaveBlackIceDEVMODE(apPrinter, hDevmode);
                ApplyProfile(apPrinter, apProfile, hDevmode);
            }
            else
            {
                ApplyProfile(apPrinter, TempProfile, hDevmode);
                DeleteProfile(apPrinter, TempProfile);
            }
            SaveBlackIceDEVMODE(apPrinter, hDevmode);
            ReleaseBlackIceDEVMODE(hDevmode);
        }

        /// <summary>
        /// Moves the file into destPath without overwriting: with report.doc and report(1).doc
        /// already there, the file becomes report(2).doc. Returns the new path.
        /// </summary>
        private static string MoveTo(string sourceFileName, string destPath)
        {
            string name = Path.GetFileNameWithoutExtension(sourceFileName);
            string extension = Path.GetExtension(sourceFileName);
            string target = Path.Combine(destPath, name + extension);
            for (int i = 1; File.Exists(target); i++)
                target = Path.Combine(destPath, String.Format("{0}({1}){2}", name, i, extension));
            File.Move(sourceFileName, target);
            return target;
        }
    }
}
