/*
 * Entry point of a helper process that prints one email through EmailPrinter and reports the
 * outcome both as its exit code and as a fixed-size binary record on standard output. Main checks
 * the argument count, turns file logging on from an INI beside the executable, runs Print with the
 * first five arguments, and writes either OK or the error kept in iErrorID and sErrorMSG.
 * EmailPrinter uses Log, the error codes and these fields, and calls SendSTDOMsg itself for
 * exceptions it catches.
 */
using Rebex.Mail;
using System;
using Rebex.Mime;
using System.IO;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Web;
using System.Runtime.ExceptionServices;

namespace BiPrintEmail
{
    static class Program
    {
        /// <summary>
        /// Set by EmailPrinter.Print when a load, decrypt or print step fails, and written out by
        /// Main when Print returns nonzero.
        /// </summary>
        public static int iErrorID = 0;
        public static string sErrorMSG = "";
        public const string VERSION_STR = "14.8.2.376";        
        public const string COPYYEAR = "2015";
        private const int BIAP_ERROR_BAD_ARGUMENTS = 160;
        public const int BIAP_ERROR_UNHANDLED_EXCEPTION = 574;
        public const int BIAP_ERROR_LOAD_EMAIL_FILE = 133;
        public const int BIAP_ERROR_DECRYPT_EMAIL = 134;
        public const int BIAP_ERROR_PRINT_EMAIL_BODY = 135;
        public const int BIAP_ERROR_END_PRINT_EMAIL_BODY = 136;
        public const int BIAP_ERROR_PRINT_EMAIL_ATTACHMENT = 137;
        public const int BIAP_ERROR_END_PRINT_EMAIL_ATTACHMENT = 138;
        public const int BIAP_ERROR_FILE_PATH_IS_TOO_LONG = 139;
        private static bool logEnabled = false;

        [DllImport("kernel32.dll")]
        private static extern UInt32 GetPrivateProfileInt(
            string lpAppName,
            string lpKeyName,
            int nDefault,
            string lpFileName);

        /// <summary>
        /// Appends a timestamped line to a fixed log file only when logging was enabled; any write
        /// error is swallowed, so logging never changes the result.
        /// </summary>
        public static void Log(string msg)
        {
            if (logEnabled)
            {
                try
                {
                    File.AppendAllText(@"c:\temp\BiPrintEmailLog.txt", DateTime.Now.ToString() + ": " + msg + Environment.NewLine);
                }
                catch
                {
                    // nothing
                }
            }
        }

        /// <summary>
        /// HandleProcessCorruptedStateExceptions lets the catch below also receive corrupted-state
        /// exceptions, such as access violations raised inside the native print library.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        [STAThread]
        static int Main(string[] args)
        {
            // Six arguments are required, though only the first five reach Print and the sixth is
            // only logged.
            if (args.Length < 6)
            {                                
                SendSTDOMsg(1, "Invalid arguments number counter. One or more parameter(s) is missing.");
                return BIAP_ERROR_BAD_ARGUMENTS;
            }
            try
            {
                string dir = Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);
                string iniFile = Path.Combine(dir, "BiAutoPrint.ini");

                // Reads LogEnabled in section Debug of BiAutoPrint.ini, defaulting to 0; any
                // nonzero value turns logging on, and Log writes nothing before this line.
                logEnabled = Convert.ToBoolean(GetPrivateProfileInt("Debug", "LogEnabled", 0, iniFile));
                Log("BiAutoPrint Email helper (BiPrintEmail) " + VERSION_STR);
                Log("Starting email helper with following parameters: " + args[0] + " - " + args[1] + " - " + args[2] + " - " + args[3] + " - " + args[4] + " - " + args[5]);

                EmailPrinter ep = new EmailPrinter();
                int res = ep.Print(args[0], args[1], args[2], args[3], args[4]);
                Log("Finished printing: " + res.ToString());
                if (0 == res)
                {
                    SendSTDOMsg(res, "OK");
                }
                else
                {
                    SendSTDOMsg(iErrorID, sErrorMSG);
                }
                return res;
            }
            catch (Exception ex)
            {
                Log("Error Exception: " + ex.ToString());                
                SendSTDOMsg(1, ex.Message);
                return BIAP_ERROR_UNHANDLED_EXCEPTION; // unhandled exception
            }
        }

        #region Output std
        /// <summary>
        /// Copies a struct's marshaled layout into a byte array through a temporary unmanaged
        /// buffer that is freed before returning.
        /// </summary>
        private static byte[] StructureToByteArray(object obj)
        {
            int len = Marshal.SizeOf(obj);
            byte[] arr = new byte[len];
            IntPtr ptr = Marshal.AllocHGlobal(len);
            Marshal.StructureToPtr(obj, ptr, true);
            Marshal.Copy(ptr, arr, 0, len);
            Marshal.FreeHGlobal(ptr);
            return arr;
        }

        /// <summary>
        /// Pack 1 and a 1024-character inline UTF-16 field give a 2052-byte record: a 4-byte code
        /// followed by 2048 bytes of text, with longer messages truncated.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = System.Runtime.InteropServices.CharSet.Unicode,
        Pack = 1)]
        struct APErrorInfo
        {
            public int iLastError;
            [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst = 1024)]
            public string szErrorInfo;
        }

        public static void SendSTDOMsg(int iErrorCode, string sErrorMsg)
        {
            byte[] buffer = StructureToByteArray(new APErrorInfo
            {
                iLastError = iErrorCode,
                szErrorInfo = sErrorMsg
            });
            // The bytes go straight to the standard output stream rather than through text
            // encoding, so a reader receives the exact record.
            Console.OpenStandardOutput().Write(buffer, 0, buffer.Length);
        }
        #endregion
    }
}
