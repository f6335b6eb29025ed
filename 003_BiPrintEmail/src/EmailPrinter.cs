/*
 * Prints one email file through an auto-print library, calling its 32-bit or 64-bit DLL to match
 * the process. Print decodes a flag into print, merge and folder choices, prepares the message
 * with Rebex, and saves its HTML body and each attachment as files in a new temp folder. After one
 * initialize call, the body and then each attachment, as selected, go to the library as a start
 * call and an end call, with mode and target chosen from ipMode. Load, decrypt and print failures
 * leave a code and message in Program fields for Main; full success deletes the temp folder and
 * returns 0.
 */
using Rebex.Mail;
using System;
using Rebex.Mime;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Web;
using System.Threading;

namespace BiPrintEmail
{
    /// <summary>
    /// Print writes its decoded flag digits and the printer name into instance fields, so a second
    /// call on the same instance overwrites what the first one left.
    /// </summary>
    class EmailPrinter
    {
        /// <summary>
        /// Set by Print to the printer name it passes to every start call; empty until Print runs.
        /// </summary>
        public string _printer = string.Empty;
        public const string VERSION_STR = "14.5.2.327";
        public const string COPYYEAR = "2017";

        #region x86

        /// <summary>
        /// Turns the library's message for an error code into a managed string by reading the
        /// returned pointer as null-terminated UTF-16 text.
        /// </summary>
        private string BIAPGetErrorString(int iError)
        {
            return Marshal.PtrToStringUni(BIAPGetErrorString_x86(iError));
        }
        /// <summary>
        /// These imports bind to BiAutoPrint32.dll and mirror the _x64 set below; Print calls only
        /// one set, chosen by Is64Bit, because a process can load only a native DLL of its own
        /// bitness.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPInitialize", CharSet = CharSet.Unicode)]
        private static extern bool BIAPInitialize(); 
        
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPUnInitialize", CharSet = CharSet.Unicode)]
        private static extern bool BIAPUnInitialize();
        
        /// <summary>
        /// Bound to the wide-character export, so Unicode marshaling passes all three strings as
        /// UTF-16; OutPutMode carries the numeric mode Print computes, and OutputFileName is empty
        /// for preview.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPStartPrintingExW", CharSet = CharSet.Unicode)]
        private static extern bool
            BIAPStartPrintingEx(string szPrinter, string szFileName,
                          int OutPutMode, string OutputFileName);
        
        /// <summary>
        /// Closes the job opened by the last successful start call; Print calls it once after each
        /// document it starts.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPEndPrinting", CharSet = CharSet.Unicode)]
        private static extern bool BIAPEndPrinting();
        
        /// <summary>
        /// Returns the code of the library's last failure; Print widens this Int16 to its own int
        /// result and returns it unchanged.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPGetLastError", CharSet = CharSet.Unicode)]
        private static extern Int16 BIAPGetLastError();

        /// <summary>
        /// Returns a pointer to the message text rather than a string, which is why the
        /// BIAPGetErrorString wrapper above converts it.
        /// </summary>
        [DllImport("BiAutoPrint32.dll", EntryPoint = "BIAPGetErrorStringW", CharSet = CharSet.Unicode)]
        private static extern System.IntPtr BIAPGetErrorString_x86(int errorCode);
        #endregion

        #region x64
        /// <summary>
        /// 64-bit counterparts of the imports above, bound to BiAutoPrint64.dll with the same
        /// entry-point names and signatures.
        /// </summary>
        [DllImport("BiAutoPrint64.dll", EntryPoint = "BIAPInitialize", CharSet = CharSet.Unicode)]
        private static extern bool BIAPInitialize_x64();

        [DllImport("BiAutoPrint64.dll", EntryPoint = "BIAPStartPrintingExW", CharSet = CharSet.Unicode)]
        private static extern bool
        BIAPStartPrintingEx_x64(string szPrinter, string szFileName,
                      int OutPutMode, string OutputFileName);

        [DllImport("BiAutoPrint64.dll", EntryPoint = "BIAPGetLastError", CharSet = CharSet.Unicode)]
        private static extern Int16 BIAPGetLastError_x64();

        [DllImport("BiAutoPrint64.dll", EntryPoint = "BIAPUnInitialize", CharSet = CharSet.Unicode)]
        private static extern bool BIAPUnInitialize_x64();
        [DllImport("BiAutoPrint64.dll", EntryPoint = "BIAPEndPrinting", CharSet = CharSet.Unicode)]
        private static extern bool BIAPEndPrinting_x64();

        /// <summary>
        /// Same conversion as BIAPGetErrorString, but reading the pointer returned by the 64-bit
        /// library.
        /// </summary>
        private string BIAPGetErrorString_x64(int iError)
        {
            return Marshal.PtrToStringUni(BIAPGetErrorString_x64_(iError));
        }

        [DllImport("BiAutoPrint64.dll", EntryPoint = "BIAPGetErrorStringW", CharSet = CharSet.Unicode)]
        private static extern System.IntPtr BIAPGetErrorString_x64_(int errorCode);
        #endregion

        #region Check OS Bit
        /// <summary>
        /// Returns false for a 32-bit process: the process reports x86, on a 32-bit OS and on
        /// 64-bit Windows alike, and can load only the 32-bit library.
        /// </summary>
        private bool Is64Bit()
        {
            // The variable is read from the process environment; any value other than exactly x86,
            // including a missing variable that yields null, selects the 64-bit library.
            string osArc = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");

            if (osArc == "x86")
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// Reports whether a file exists and can be opened for reading. A missing file gives false
        /// at once; an exception while opening waits 100 ms and retries by calling itself, so it
        /// returns only when the open succeeds or the file is gone.
        /// </summary>
        bool CheckFileHasCopied(string FilePath)
        {
            try
            {
                if (System.IO.File.Exists(FilePath))
                {
                    // The stream is opened only to test access and is closed by the using block
                    // before true is returned.
                    using (System.IO.File.OpenRead(FilePath))
                    {
                        return true;
                    }
                }
                return false;
            }
            catch (Exception)
            {
                System.Threading.Thread.Sleep(100);
                return CheckFileHasCopied(FilePath);
            }
        }
        #endregion
        public string _OutPutName = string.Empty;
        /// <summary>
        /// Print overwrites sPrinting, sMerge and sCreateDir with single hex digits taken from its
        /// flag argument, so these starting values show only until the first call.
        /// </summary>
        public string sPrinting = "1";
        public string sMerge = "0";
        public string sCreateDir = "0";
        public int _OutputMode = 6;
        /// <summary>
        /// Prints one email file and returns 0 on success or a nonzero code. sFileName is the
        /// message file, sOutputPath a target whose meaning depends on ipMode, iFlag a decimal
        /// integer whose low hex digits pick the options, and ipMode the decimal output mode. Steps
        /// run in a fixed order: decode options, prepare the message, save body and attachments to
        /// a temp folder, print the body, print attachments, delete the temp folder.
        /// </summary>
        internal int Print
            (string sFileName, string sOutputPath, string sPrinter, string iFlag, string ipMode)
        {
            Program.Log("Start printing: File name: " + sFileName + ", Output Path: " + sOutputPath + ", Printer: " + sPrinter + ", flag: " + iFlag + ", Print Mode: " + ipMode);
            // int.Parse runs outside the try below, so a non-numeric iFlag or ipMode throws out of
            // Print to the handler in Main.
            int _flags = int.Parse(iFlag); // printing flag            
            // X8 gives eight upper-case hex digits, so indices 5, 6 and 7 are the third-lowest,
            // second-lowest and lowest digits. Example: iFlag 258 is 0x102, formatted 00000102,
            // giving sCreateDir 1, sMerge 0 and sPrinting 2, which prints the body only.
            string hFlags = _flags.ToString("X8");
            // Create Directory is being added during bitwise operation. 
            // I need pass this flag for directory creation.
            Program.Log("Flag: " + hFlags);
            // A digit that matches no case in the switches below, such as 3 or A to F, leaves that
            // option at its default; a negative flag such as -1 formats as FFFFFFFF and keeps
            // every default.
            sCreateDir = hFlags[5].ToString();
            Program.Log("Create Directory: " + sCreateDir);
            sMerge = hFlags[6].ToString();
            Program.Log("Merge: " + sMerge);
            sPrinting = hFlags[7].ToString();
            Program.Log("Print Mode: " + sPrinting);
            Program.Log("Output Mode: " + ipMode);

            int iOutputMode = int.Parse(ipMode);

            // Keeps the mode as parsed, before the merge bit may be added, so later branches can
            // restore it for attachments.
            int iOutputModeDef = iOutputMode;

            // Defaults used when a digit matches no case: print body and attachments, merged.
            bool printBody = true,
                printAttachment = true,
                isMerge = true;

            // Becomes true only when the directory digit is exactly 1.
            bool createDirectory = false;

            // sPrinting 1      Print all (body and attach)
            //           2      Print body
            //           4      Print Attachment
            switch (sPrinting)
            {
                case "1":
                    printBody = true;
                    printAttachment = true;
                    Program.Log("Printing email body and attachment(s)");
                    break;
                case "2":
                    printBody = true;
                    printAttachment = false;
                    Program.Log("Printing only email body");
                    break;
                case "4":
                    printBody = false;
                    printAttachment = true;
                    Program.Log("Printing only attachment(s)");
                    break;
                default:
                    break;
            }

            // sMerge 1      Merge:  - direcory - email body and attachment
            //                       - non directory - one file (merged into pdf, if ncessary)
            //        0 or 2        Non merged: - email body and attachment in pdf format
            //                                  - email attachment(s) printed as is
            switch (sMerge)
            {
                case "1":
                    isMerge = true;
                    // Adding 8 turns mode 2 into 10 and mode 6 into 14, the same numbers also
                    // accepted directly as ipMode values below; other modes are left unchanged.
                    if(ipMode == "2" || ipMode == "6")
                        iOutputMode |= 8; // merge into pdf file
                    Program.Log("Merge is enabled");
                    break;
                // Digits 0 and 2 both turn merging off; any other unlisted digit keeps merging on
                // but without adding the merge bit to the output mode.
                case "2":
                case "0":
                    isMerge = false;
                    Program.Log("Merge is disabled");
                    break;
                default:
                    break;
            }
            // sCreateDir 1   Yes, create directory for email. 
            //                Pdf of body and attachments will be located in dedicated directory but NOT in the activity directory
            //            0   No, leave email body and attachment in activity directory.
            switch (sCreateDir)
            {
                case "1":
                    createDirectory = true;
                    Program.Log("Create separated directory for email body and attachments");
                    break;
                default:
                    break;
            }
            // Stored on the instance as well as passed directly as sPrinter to each start call.
            _printer = sPrinter;
            // Filled inside the try and read by the print steps afterwards; sTempDir is also used
            // to strip the temp path out of library error messages.
            string sOutputFileName = string.Empty;
            string sFileNameNoExt = string.Empty;
            string sTempDir = string.Empty;

            List<String> attFiles = new List<String>();

            // Decided once, so every library call in this run goes to the same DLL.
            bool isX64 = Is64Bit();

            Rebex.Mail.MailMessage m;

            // Every step from loading to saving runs in this try: a too-long path returns 139 and
            // any other exception 574, each after writing a result record to standard output,
            // while load and decrypt failures return early with their own codes.
            try
            {
                m = new Rebex.Mail.MailMessage();
                try
                {
                    // A load failure returns before the library is initialized and is the only
                    // exception inside this block handled apart from the outer catches.
                    m.Load(sFileName);
                }
                catch (Exception ex)
                {
                    Program.Log("Error loading email file: " + ex.Message);
                    Program.iErrorID = Program.BIAP_ERROR_LOAD_EMAIL_FILE;
                    Program.sErrorMSG = ex.Message;
                    return Program.BIAP_ERROR_LOAD_EMAIL_FILE; // FAIL_READ_EMAIL_FILE
                }
                // Initialize runs once per Print call, before any start call; on failure the
                // library's own last-error code becomes the return value, and Program.iErrorID is
                // left as it was.
                if (isX64)
                {
                    Program.Log("Initialize (64-bit)");
                    if (!BIAPInitialize_x64())
                    {
                        return BIAPGetLastError_x64();
                    }
                }
                else
                {
                    Program.Log("Initialize (32-bit)");
                    if (!BIAPInitialize())
                    {
                        return BIAPGetLastError();
                    }
                }
                if (m.IsSigned)
                {
                    Program.Log("Remove signature from email file");
                    m.RemoveSignature();
                }
                if (m.IsEncrypted)
                {
                    Program.Log("Encrypted mail");
                    // A message that cannot be decrypted stops here with code 134 before anything
                    // is written to disk.
                    if (!m.CanDecrypt)
                    {
                        Program.Log("Error decrypting mail");
                        Program.iErrorID = Program.BIAP_ERROR_DECRYPT_EMAIL;
                        Program.sErrorMSG = "Error encrypte email file";
                        return Program.BIAP_ERROR_DECRYPT_EMAIL;
                    }
                    Program.Log("Decrypt mail");
                    // Decrypts in place, so the body and attachments read afterwards are the
                    // decrypted content.
                    m.Decrypt();
                }
                // Only an HTML body is printed, so a plain-text body is converted into one, and a
                // message with neither gets an empty HTML body.
                if (!m.HasBodyHtml)
                {
                    Program.Log("Email HTML body is empty");
                    if (m.HasBodyText)
                    {
                        Program.Log("Encoding email text body to html");
                        // HTML-encoding and the <pre> wrapper make markup characters in the text
                        // show literally, so "a < b" becomes "a &lt; b", and line breaks and
                        // spacing are kept.
                        m.BodyHtml = "<pre>" + HttpUtility.HtmlEncode(m.BodyText) + "</pre>";
                    }
                    else
                    {
                        Program.Log("Email text body is empty");
                        m.BodyHtml = string.Empty;
                    }
                }
                Program.Log("Remove all non-HTML bodies");
                // Every alternate view other than text/html is removed; j steps back after each
                // removal because RemoveAt shifts the next view into index j, which would
                // otherwise be skipped.
                for (int j = 0; j < m.AlternateViews.Count; j++)
                {
                    if (m.AlternateViews[j].ContentType.MediaType != "text/html")
                    {
                        m.AlternateViews.RemoveAt(j);
                        j--;
                    }
                }
                // --- Temporary dir works with short name without spaces. But Temp dir can be a path with spaces ---                    
                sTempDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                // Each Print call gets its own new folder named by a GUID, so files of separate
                // calls do not share a folder.
                Program.Log("Temp directory: " + sTempDir);
                // Created before anything is saved into it; the attachment path check below
                // compares against this folder.
                Directory.CreateDirectory(sTempDir);

                // getting file name without extension - 
                sFileNameNoExt = Path.GetFileNameWithoutExtension(sFileName);
                // The body is saved under the message file's base name with an .mht extension, and
                // that path is the input for the body start call.
                Program.Log("File name without extension: " + sFileNameNoExt);
                // !!! Added .mht extension
                sOutputFileName = Path.Combine(sTempDir, sFileNameNoExt + ".mht");
                Program.Log("Path of Output MHT file: " + sOutputFileName);

                // saving attachments from email file in the temporary folder
                foreach (Rebex.Mail.Attachment att in m.Attachments)
                {
                    // Path.GetFileName drops any directory part of the attachment name, and the
                    // check that follows rejects a name that still resolves outside the temp
                    // folder. Example: a name of .. resolves to the temp folder's parent, whose
                    // own directory differs, so an IOException is thrown and the outer catch
                    // returns 574.
                    string sFullFileName = Path.GetFullPath(Path.Combine(sTempDir, Path.GetFileName(att.FileName)));
                    if (!string.Equals(Path.GetDirectoryName(sFullFileName), Path.GetFullPath(sTempDir).TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase))
                    {
                        throw new IOException("Invalid attachment file name: " + att.FileName);
                    }
                    // A name already saved gets a number, so two attachments with the same name
                    // keep their own files: report.txt, then report(1).txt.
                    string sBaseName = Path.GetFileNameWithoutExtension(sFullFileName), sExtension = Path.GetExtension(sFullFileName);
                    // The counter keeps rising until a free name is found, so a third attachment
                    // named report.txt becomes report(2).txt.
                    for (int i = 1; File.Exists(sFullFileName); i++)
                    {
                        sFullFileName = Path.Combine(sTempDir, String.Format("{0}({1}){2}", sBaseName, i, sExtension));
                    }
                    // Saving happens before the attachments are removed from the message below, so
                    // every attachment's content is already on disk.
                    Program.Log("Saving attachment: " + sFullFileName);
                    att.Save(sFullFileName);
                    while(!CheckFileHasCopied(sFullFileName));
                    // attFiles keeps save order, which is the order the attachments are printed
                    // in.
                    Program.Log("Adding attachment to file list: " + sFullFileName);
                    attFiles.Add(sFullFileName);                    
                }
                // Attachments leave the message only after all are on disk, so the body file saved
                // next holds no attachment data.
                Program.Log("Removing attachments");
                while (m.Attachments.Count > 0)
                {
                    m.Attachments.RemoveAt(0);
                }
                // The wait after saving repeats the readability check until the body file can be
                // opened, before printing uses it.
                Program.Log("Saving email body: " + sOutputFileName);
                m.Save(sOutputFileName);
                while (!CheckFileHasCopied(sOutputFileName));
            }
            catch (PathTooLongException ex)
            {
                // PathTooLongException derives from IOException and is caught ahead of the general
                // handler, so it gets its own code 139.
                Program.Log(ex.ToString());
                Program.SendSTDOMsg(Program.BIAP_ERROR_FILE_PATH_IS_TOO_LONG, ex.Message);
                return Program.BIAP_ERROR_FILE_PATH_IS_TOO_LONG; // FILE_PATH_TOO_LONG
            }
            catch (Exception ex)
            {
                Program.Log(ex.ToString());
                Program.SendSTDOMsg(1, ex.Message);
                return Program.BIAP_ERROR_UNHANDLED_EXCEPTION;
            }
            // printed holds the result of the latest start call; outputFileName is shared by the
            // body and attachment steps and reassigned by each mode branch.
            bool printed = false;
            string outputFileName = string.Empty;
            // Skipped when the print digit is 4; the body file was still saved to the temp folder
            // above.
            if (printBody)
            {
                // Each ipMode branch picks outputFileName, and mode 1 also the output mode; an
                // ipMode not listed leaves outputFileName empty and the mode as computed above.
                if (ipMode == "0")
                {
                    // Preview. sOutputpath is dummy
                    outputFileName = "";
                }
                else if (ipMode == "1")
                {
                    // Save to directory                    
                    if (createDirectory)
                    {
                        // Mode 1 always uses output mode 6 for the body. With a folder, the target
                        // is sOutputPath, then the message name as folder, then the message name
                        // again; only the folder part has trailing spaces trimmed, so a name "Mail
                        // " gives folder Mail and file part "Mail ".
                        iOutputMode = 6;
                        outputFileName = Path.Combine(sOutputPath, sFileNameNoExt.TrimEnd(), sFileNameNoExt);
                        if (!Directory.Exists(Path.Combine(sOutputPath, sFileNameNoExt.TrimEnd())))
                        {
                            Directory.CreateDirectory(Path.Combine(sOutputPath, sFileNameNoExt.TrimEnd()));
                        }
                    }
                    else
                    {
                        // Without a folder, the target is the message name directly under
                        // sOutputPath.
                        iOutputMode = 6;
                        outputFileName = Path.Combine(sOutputPath, sFileNameNoExt);
                    }
                }
                else if (ipMode == "2")
                {
                    //Save merged (Single File Form Multiple Documents - email body and attachment)
                    if (createDirectory)
                    {
                        // Example: sOutputPath out\mail.pdf gives out\mail\mail.pdf, and the
                        // folder out\mail is created when missing.
                        outputFileName =
                            Path.Combine(Path.GetDirectoryName(sOutputPath), Path.GetFileNameWithoutExtension(sOutputPath).TrimEnd(),
                            Path.GetFileNameWithoutExtension(sOutputPath) + Path.GetExtension(sOutputPath));
                        if (!Directory.Exists(Path.GetDirectoryName(outputFileName)))
                        {
                            Directory.CreateDirectory(Path.GetDirectoryName(outputFileName));
                        }
                    }
                    else
                    {
                        // Without a folder, mode 2 uses sOutputPath as given.
                        outputFileName = sOutputPath;
                    }
                }
                else if (ipMode == "6")
                {
                    // disk with TiFF
                    if (createDirectory)
                    {
                        // With a folder, mode 6 treats sOutputPath itself as the folder and names
                        // the body after the message file inside it.
                        if (!Directory.Exists(sOutputPath.TrimEnd()))
                        {
                            Directory.CreateDirectory(sOutputPath.TrimEnd());
                        }
                        outputFileName = Path.Combine(sOutputPath.TrimEnd(), sFileNameNoExt);
                    }
                    else
                    {
                        outputFileName = sOutputPath;
                    }

                }
                else if (ipMode == "10")
                {
                    // Modes 10 and 14 pass sOutputPath unchanged, with the output mode still as
                    // parsed.
                    outputFileName = sOutputPath;
                }
                else if (ipMode == "14")
                {
                    outputFileName = sOutputPath;
                }
                // The body file from the temp folder goes out with the chosen mode and target;
                // false means the library failed and holds an error code.
                if (isX64)
                {
                    Program.Log("Call BIAPStartPrintingEx_x64, Printer: " + sPrinter + ", Input File: " + sOutputFileName + ", Output mode: " + iOutputMode.ToString() + ", Output path: " + outputFileName);
                    printed = BIAPStartPrintingEx_x64(sPrinter, sOutputFileName, iOutputMode, outputFileName);
                }
                else
                {
                    Program.Log("Call BIAPStartPrintingEx, Printer: " + sPrinter + ", Input File: " + sOutputFileName + ", Output mode: " + iOutputMode.ToString() + ", Output path: " + outputFileName);
                    printed = BIAPStartPrintingEx(sPrinter, sOutputFileName, iOutputMode, outputFileName);
                }
                if (!printed)
                {
                    if (isX64)
                    {
                        // The message removes the temp folder prefix, so paths inside it show bare
                        // file names, and it ends with the body file's name; BIAPGetLastError is
                        // called again for the return value.
                        string error = "Error " + BIAPGetLastError_x64() + ": " + BIAPGetErrorString_x64(BIAPGetLastError_x64()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(sOutputFileName);
                        Program.Log("Error printing (64-bit): " + sOutputFileName + ": " + error);
                        Program.iErrorID = Program.BIAP_ERROR_PRINT_EMAIL_BODY;
                        Program.sErrorMSG = error;
                        return BIAPGetLastError_x64(); // FAIL_PRINT_EMAIL_BODY
                    }
                    else
                    {
                        string error = "Error: " + BIAPGetLastError() + ": " + BIAPGetErrorString(BIAPGetLastError()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(sOutputFileName);
                        Program.Log("Error printing (32-bit): " + sOutputFileName + ": " + error);
                        Program.iErrorID = Program.BIAP_ERROR_PRINT_EMAIL_BODY;
                        Program.sErrorMSG = error;
                        return BIAPGetLastError(); // FAIL_PRINT_EMAIL_BODY
                    }
                }
                // Each successful start call is followed by one end call before the next document
                // starts.
                if (isX64)
                {
                    Program.Log("Call EndPrinting (64-bit)");
                    if (!BIAPEndPrinting_x64())
                    {
                        string error = "Error " + BIAPGetLastError_x64() + ": " + BIAPGetErrorString_x64(BIAPGetLastError_x64()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(sOutputFileName);
                        Program.iErrorID = Program.BIAP_ERROR_END_PRINT_EMAIL_BODY;
                        Program.sErrorMSG = error;
                        Program.Log("Error EndPrinting (64-bit): " + error);
                        return BIAPGetLastError_x64(); // FAIL_END_PRINT_EMAIL_BODY
                    }
                }
                else
                {
                    Program.Log("Call EndPrinting (32-bit)");
                    if (!BIAPEndPrinting())
                    {
                        string error = "Error " + BIAPGetLastError() + ": " + BIAPGetErrorString(BIAPGetLastError()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(sOutputFileName);
                        Program.iErrorID = Program.BIAP_ERROR_END_PRINT_EMAIL_BODY;
                        Program.sErrorMSG = error;
                        Program.Log("Error EndPrinting (32-bit): " + error);
                        return BIAPGetLastError(); // FAIL_END_PRINT_EMAIL_BODY
                    }
                }
            }
            // attachment printed when isMerge is on (print as separate file)
            // and when attachment print is uncheck(Print all files or print attachment)
            if (printAttachment)
            {
                // Attachments print one at a time in attFiles order; the first failure returns at
                // once, and later attachments are not sent.
                Program.Log("Print attachment(s)");
                foreach (string attachmentName in attFiles)
                {
                    // With merging on, each attachment goes to the same target the body used, with
                    // mode 10 or 14, and preview restores the parsed mode. With merging off, modes
                    // 2 and 6 name each target after the attachment, mode 1 passes a folder, and
                    // modes 0, 1, 2 and 6 restore the parsed mode.
                    if (isMerge)
                    {
                        if (ipMode == "0")
                        {
                            outputFileName = "";
                            iOutputMode = iOutputModeDef;
                        }
                        else if (ipMode == "1")
                        {
                            if (createDirectory)
                            {
                                // Merged mode 1 switches to 14 and reuses the body's target path,
                                // creating the message folder when missing.
                                iOutputMode = 14;
                                outputFileName = Path.Combine(sOutputPath, sFileNameNoExt.TrimEnd(), sFileNameNoExt);
                                if (!Directory.Exists(Path.Combine(sOutputPath, sFileNameNoExt.TrimEnd())))
                                {
                                    Directory.CreateDirectory(Path.Combine(sOutputPath, sFileNameNoExt.TrimEnd()));
                                }
                            }
                            else
                            {
                                iOutputMode = 14;
                                outputFileName = Path.Combine(sOutputPath, sFileNameNoExt);
                            }
                        }
                        else if (ipMode == "2")
                        {
                            // The norm is to print email body and all attachments into one merged pdf.
                            // but we have to print attachment files one by one into separate single pdf since IIS doesn't provide
                            // file names to us in the temporary directory.
                            if (createDirectory)
                            {
                                // Sends the attachment to the same file path the body used in mode
                                // 2, with mode 10.
                                iOutputMode = 10;
                                outputFileName =
                                    Path.Combine(Path.GetDirectoryName(sOutputPath), Path.GetFileNameWithoutExtension(sOutputPath).TrimEnd(),
                                    Path.GetFileNameWithoutExtension(sOutputPath) + Path.GetExtension(sOutputPath));
                                if (!Directory.Exists(Path.GetDirectoryName(outputFileName)))
                                {
                                    Directory.CreateDirectory(Path.GetDirectoryName(outputFileName));
                                }
                            }
                            else
                            {
                                iOutputMode = 10;
                                outputFileName = sOutputPath;
                            }
                        }
                        else if (ipMode == "6")
                        {
                            if (createDirectory)
                            {
                                // Merged mode 6 switches to 14 and reuses the body's target for
                                // the chosen folder setting.
                                iOutputMode = 14;
                                outputFileName = Path.Combine(sOutputPath.TrimEnd(), sFileNameNoExt);
                                if (!Directory.Exists(sOutputPath.TrimEnd()))
                                {
                                    Directory.CreateDirectory(sOutputPath.TrimEnd());
                                }
                            }
                            else
                            {
                                iOutputMode = 14;
                                outputFileName = sOutputPath;
                            }

                        }
                        else if (ipMode == "10")
                        {
                            iOutputMode = 10;
                            outputFileName = sOutputPath;
                        }
                        else if (ipMode == "14")
                        {
                            iOutputMode = 14;
                            outputFileName = sOutputPath;
                        }
                    }
                    else
                    {
                        // Non-merged preview clears the target and restores the mode as parsed, so
                        // a mode changed in an earlier iteration does not carry over.
                        if (ipMode == "0")
                        {
                            // Preview. sOutputpath is dummy
                            outputFileName = "";
                            iOutputMode = iOutputModeDef;
                        }
                        else if (ipMode == "1")
                        {
                            // Save to dir                    
                            if (createDirectory)
                            {
                                // Without merging, mode 1 passes a folder rather than a file path:
                                // the message-named subfolder of sOutputPath, created when
                                // missing.
                                outputFileName =
                                Path.Combine(sOutputPath, sFileNameNoExt.TrimEnd());
                                if (!Directory.Exists(outputFileName))
                                {
                                    Directory.CreateDirectory(outputFileName);
                                }
                            }
                            else
                            {
                                outputFileName = sOutputPath;
                            }
                            // Mode 1 keeps the parsed mode for attachments when not merging,
                            // unlike the body, which always used 6.
                            iOutputMode = iOutputModeDef;
                        }
                        else if (ipMode == "2")
                        {
                            //Save all files to merged (Single File Form Multiple Documents - email body and attachment)                    
                            if (createDirectory)
                            {
                                // Example: sOutputPath out\mail.pdf and attachment report.docx
                                // give out\mail\report.pdf with a folder and out\report.pdf
                                // without; the extension always comes from sOutputPath.
                                outputFileName =
                                    Path.Combine(Path.GetDirectoryName(sOutputPath), Path.GetFileNameWithoutExtension(sOutputPath).TrimEnd(),
                                    Path.GetFileNameWithoutExtension(attachmentName) + Path.GetExtension(sOutputPath));
                                if (!Directory.Exists(Path.GetDirectoryName(outputFileName)))
                                {
                                    Directory.CreateDirectory(Path.GetDirectoryName(outputFileName));
                                }
                            }
                            else
                            {
                                outputFileName =
                                    Path.Combine(Path.GetDirectoryName(sOutputPath),
                                    Path.GetFileNameWithoutExtension(attachmentName) + Path.GetExtension(sOutputPath));
                            }
                            iOutputMode = iOutputModeDef;
                        }
                        else if (ipMode == "6")
                        {
                            // Names the target after the attachment without its extension, inside
                            // sOutputPath used as a folder when a folder is wanted, or beside
                            // sOutputPath otherwise.
                            if (createDirectory)
                            {
                                // disk with tif                    
                                outputFileName =
                                Path.Combine(sOutputPath.TrimEnd(), Path.GetFileNameWithoutExtension(attachmentName));
                                if (!Directory.Exists(sOutputPath.TrimEnd()))
                                {
                                    Directory.CreateDirectory(sOutputPath.TrimEnd());
                                }
                            }
                            else
                            {
                                outputFileName =
                                    Path.Combine(Path.GetDirectoryName(sOutputPath), Path.GetFileNameWithoutExtension(attachmentName));
                            }
                            iOutputMode = iOutputModeDef;
                        }
                        else if (ipMode == "10")
                        {
                            // file
                            iOutputMode = 10;
                            outputFileName = sOutputPath;
                        }
                        else if (ipMode == "14")
                        {
                            // file
                            iOutputMode = 14;
                            outputFileName = sOutputPath;
                        }
                    }


                    // Each attachment's own temp file is the input here, in place of the body
                    // file.
                    if (isX64)
                    {
                        Program.Log("Call BIAPStartPrintingEx_x64, Printer: " + sPrinter + ", Input File: " + sOutputFileName + ", Output mode: " + iOutputMode.ToString() + ", Output path: " + outputFileName);
                        printed = BIAPStartPrintingEx_x64(sPrinter, attachmentName, iOutputMode, outputFileName);
                    }
                    else
                    {
                        Program.Log("Call BIAPStartPrintingEx, Printer: " + sPrinter + ", Input File: " + sOutputFileName + ", Output mode: " + iOutputMode.ToString() + ", Output path: " + outputFileName);
                        printed = BIAPStartPrintingEx(sPrinter, attachmentName, iOutputMode, outputFileName);
                    }
                    if (!printed)
                    {

                        if (isX64)
                        {
                            // Same error text as for the body, but ending with the attachment's
                            // file name.
                            string error = "Error " + BIAPGetLastError_x64() + ": " + BIAPGetErrorString_x64(BIAPGetLastError_x64()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(attachmentName);
                            Program.Log("Error printing (64-bit): " + attachmentName + ": " + error);
                            Program.iErrorID = Program.BIAP_ERROR_PRINT_EMAIL_ATTACHMENT;
                            Program.sErrorMSG = error;
                            return BIAPGetLastError_x64(); // FAIL_PRINT_EMAIL_ATTACHMENT
                        }
                        else
                        {
                            string error = "Error " + BIAPGetLastError() + ": " + BIAPGetErrorString(BIAPGetLastError()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(attachmentName);
                            Program.Log("Error printing (32-bit): " + attachmentName + ": " + error);
                            Program.iErrorID = Program.BIAP_ERROR_PRINT_EMAIL_ATTACHMENT;
                            Program.sErrorMSG = error;
                            return BIAPGetLastError(); // FAIL_PRINT_EMAIL_ATTACHMENT
                        }
                    }
                    if (isX64)
                    {
                        Program.Log("Call EndPrinting (64-bit)");
                        // Closes the attachment's job before the loop starts the next one.
                        if (!BIAPEndPrinting_x64())
                        {
                            string error = "Error " + BIAPGetLastError_x64() + ": " + BIAPGetErrorString_x64(BIAPGetLastError_x64()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(attachmentName);
                            Program.iErrorID = Program.BIAP_ERROR_END_PRINT_EMAIL_ATTACHMENT;
                            Program.sErrorMSG = error;
                            Program.Log("Error EndPrinting (64-bit): " + error);
                            return BIAPGetLastError_x64(); // FAIL_END_PRINT_EMAIL_ATTACHMENT
                        }
                    }
                    else
                    {
                        Program.Log("Call EndPrinting (32-bit)");
                        if (!BIAPEndPrinting())
                        {
                            string error = "Error " + BIAPGetLastError() + ": " + BIAPGetErrorString(BIAPGetLastError()).Replace(sTempDir + "\\", "") + "; " + Path.GetFileName(attachmentName);
                            Program.iErrorID = Program.BIAP_ERROR_END_PRINT_EMAIL_ATTACHMENT;
                            Program.sErrorMSG = error;
                            Program.Log("Error EndPrinting (32-bit): " + error);
                            return BIAPGetLastError(); // FAIL_END_PRINT_EMAIL_ATTACHMENT
                        }
                    }
                }
            }
            // Each failure above returns before this point, so the temp folder is deleted only
            // when every requested print step succeeded.
            if (Directory.Exists(sTempDir))
            {
                Program.Log("Deleting temp directorty: " + sTempDir);
                DirectoryInfo tempDir = new DirectoryInfo(sTempDir);

                // Files go first and subfolders recursively, so the final non-recursive
                // Directory.Delete finds the folder empty.
                foreach (FileInfo fileI in tempDir.GetFiles())
                {
                    fileI.Delete();
                }
                foreach (DirectoryInfo dirI in tempDir.GetDirectories())
                {
                    dirI.Delete(true);
                }
                Directory.Delete(sTempDir);

            }

            // 0 means success; Main turns it into an OK record.
            return 0;
        }
    }
}
