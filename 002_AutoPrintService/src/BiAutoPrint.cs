using System;
using System.IO;

namespace AutoPrintService
{
    /// <summary>
    /// Prints one batch of the service, the files in its filePath list, through the printer. Each
    /// file goes to the processed folder when it printed and to the failed folder when it did not,
    /// and every step is written to the service's log file.
    /// </summary>
    class BiAutoPrint
    {
        //Printing methods and file generation methods used with the printer
        private const short BIAP_SMETHOD_SINGLE_ASYNC = 1;
        private const short BIAP_SMETHOD_BATCH_ASYNC = 6;
        private const int MULTI_SINGLE_PAGE_IMAGES = 6;
        private const int SINGLE_MULTI_PAGE_IMAGE = 3;

        private readonly AutoPrintService service;

        public string apOutput;
        public string apFailed;
        public string apProc;
        public string apPrinter;
        public string apLog;

        public BiAutoPrint(AutoPrintService service)
        {
            this.service = service;
        }

        public void runAutoPrint()
        {
            service.apClassStopped = false;
            BIAUTOPRINTLib.BiAutoPrint printer = new BIAUTOPRINTLib.BiAutoPrint();
            BLACKICEDEVMODELib.BlackIceDEVMODE devmode = new BLACKICEDEVMODELib.BlackIceDEVMODE();
            printer.BIAPInitialize();

            foreach (string path in service.filePath)
            {
                // The log file is never printed, and a file removed since it was queued is skipped.
                if (path == apLog)
                    continue;
                if (!File.Exists(path))
                {
                    service.createLogFile("Error printing: " + path + " not found.");
                    continue;
                }
                service.createLogFile("Printing was started, " + path);

                // The output method and name follow the printer's current settings: one file per
                // document, or every document merged into one file when the settings keep existing
                // files of a multipage image.
                long handle = devmode.LoadBlackIceDEVMODE(apPrinter);
                int fType = devmode.GetFileGenerationMethod(handle);
                bool merge = devmode.IsMultipageImageEnabled(handle) && devmode.IsKeepExistingFilesEnabled(handle);
                string extension = "." + devmode.GetFileExtension(handle);
                string imageName = devmode.GetImageFileName(handle);
                devmode.ReleaseBlackIceDEVMODE(handle);

                short method = BIAP_SMETHOD_BATCH_ASYNC;
                string filename = apOutput + @"\" + Path.GetFileNameWithoutExtension(path);
                string resfile = "Output file: " + filename + extension;
                if (fType == MULTI_SINGLE_PAGE_IMAGES && merge)
                {
                    filename = apOutput + @"\Merged-documents";
                    resfile = "Output file: " + filename + extension;
                }
                else if ((fType == SINGLE_MULTI_PAGE_IMAGE && merge) || (fType != MULTI_SINGLE_PAGE_IMAGES && fType != SINGLE_MULTI_PAGE_IMAGE))
                {
                    method = BIAP_SMETHOD_SINGLE_ASYNC;
                    filename = apOutput;
                    // For another generation method the output name is not known: the input is logged.
                    resfile = fType == SINGLE_MULTI_PAGE_IMAGE ? "Output file: " + apOutput + @"\" + imageName + extension : "Input file: " + path;
                }

                bool success = printer.BIAPStartPrintingEx(apPrinter, path, method, filename);
                if (success)
                    service.createLogFile("Printing was successful. " + resfile);
                else
                    service.createLogFile("Error printing: " + path + ": " + printer.BIAPLastError + ": " + printer.BIAPGetErrorString(printer.BIAPLastError));
                printer.BIAPEndPrinting();

                string destination = success ? apProc : apFailed;
                try
                {
                    service.createLogFile("Moved to " + MoveTo(path, destination));
                }
                catch (Exception e)
                {
                    service.createLogFile("Error moving " + path + " to " + destination + ": " + e.Message);
                }
            }

            printer.BIAPUnInitialize();
            service.createLogFile("Finished printing.");
            service.apClassStopped = true;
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
