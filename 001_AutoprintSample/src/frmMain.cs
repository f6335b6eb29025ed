/*
 * Windows Forms front end that lets the user pick a supported printer, an optional printer
 * profile, input, output, processed and failed folders and a log file, then runs folder conversion
 * on a background BiThreads worker. Settings are restored from an ini file at load and written
 * back to the per-user application data ini on close. When Start is pressed, CheckStartCondition
 * checks each path and creates the missing folders. Printer settings are read and saved through
 * the BiDevmode COM object as load, use, release of an instance number. createLogFile and
 * updateStatus marshal themselves onto the UI thread, so they can be called from the worker.
 */
using System;
using System.Text;
using System.IO;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Diagnostics;


namespace Autoprint_Sample
{
    /// <summary>
    /// Main window and program entry point. It owns the two COM objects, the current printer name
    /// and the folder paths that Start hands to a BiThreads worker.
    /// </summary>
    public class frmMain : System.Windows.Forms.Form
    {
        //API
        [DllImport("kernel32", CharSet = CharSet.Ansi)]
        private static extern int WritePrivateProfileString(string sectionName, string keyName, string keyValue, string fileName);

        /// <summary>
        /// ANSI profile read used for every setting at load. It copies at most bufferSize
        /// characters, including the terminator, into returnbuffer and falls back to defaultValue,
        /// which every call below passes as empty. A zero-length buffer therefore means the key was
        /// not found.
        /// </summary>
        [DllImport("kernel32", CharSet = CharSet.Ansi)]
        private static extern int GetPrivateProfileString(string sectionName, string keyName, string defaultValue, StringBuilder returnbuffer, int bufferSize, string fileName);

        [DllImport("winspool.drv", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern bool OpenPrinter(string pPrinterName, out IntPtr phPrinter, ref PRINTER_DEFAULTS pDefaults);

        [DllImport( "winspool.drv", CharSet = CharSet.Auto, SetLastError = true )]
        private static extern bool GetPrinter( IntPtr hPrinter, int dwLevel, IntPtr pPrinter, int cbBuf, out int pcbNeeded );

        [ DllImport( "winspool.drv", CharSet = CharSet.Auto, SetLastError = true )]
        private static extern bool ClosePrinter( IntPtr hPrinter );

        /// <summary>
        /// Binds the wide-character entry point explicitly, so the printer name is marshalled as
        /// UTF-16. OpenPrinterPreferencesDialog calls it twice: first with fMode 0 to learn the
        /// buffer size, then again to show the dialog.
        /// </summary>
        [DllImport("winspool.Drv", EntryPoint = "DocumentPropertiesW", SetLastError = true, ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        private static extern int DocumentProperties(IntPtr hwnd, IntPtr hPrinter, [MarshalAs(UnmanagedType.LPWStr)] string pDeviceName, IntPtr pDevModeOutput, IntPtr pDevModeInput, int fMode);

        [DllImport("gdi32.dll")]
        static extern IntPtr CreateDC(string lpszDriver, string lpszDevice, string lpszOutput, IntPtr lpInitData);

        [DllImport("gdi32.dll")]
        static extern bool DeleteDC(IntPtr hdc);

        private const int WM_DEVMODECHANGE = 0x001B;
        // Version Info
        public const string VERSION_STR = "14.8.2.376";
        public const string COPYYEAR = "2017";

        public const UInt32 PRINTER_ACCESS_USE = 0x00000008;

        //DLL Objects
        public BIAUTOPRINTLib.BiAutoPrint BiAutoPrint;
        /// <summary>
        /// COM object for reading and saving printer settings. Each use loads an instance number
        /// for a printer, works on it and releases it with ReleaseBlackIceDEVMODE.
        /// </summary>
        public BLACKICEDEVMODELib.BlackIceDEVMODE BiDevmode;

        //Printer Objects
        public string m_szActualPrn;
        /// <summary>
        /// Ini path chosen at load: the per-user application data copy if it exists, otherwise one
        /// beside the executable. FormClosing resets it to the application data path before saving.
        /// </summary>
        public string m_szIniFile;

        //Other Objects
        private bool m_bPrinterIsGood;
        private bool m_bUsedLog;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem menuItem4;
        private System.ComponentModel.IContainer components;
        string[] m_strParams;
        /// <summary>
        /// Worker created afresh on each Start. stop_Button_Click ends a run only by setting this
        /// object's stop flag.
        /// </summary>
        private BiThreads BiThread;
        /// <summary>
        /// Thread running BiThread.runThread. FormClosing checks IsAlive to decide whether it must
        /// stop and wait for it.
        /// </summary>
        private Thread thread;
        /// <summary>
        /// Paths handed to the worker. checkTextField copies the raw text box values here whenever
        /// all five boxes hold more than two characters, while the browse handlers store
        /// DirectoryInfo.FullName. start_Button_Click expands &lt;&lt;NAME&gt;&gt; markers in the
        /// four folder paths before validation.
        /// </summary>
        private string szProcDir = string.Empty;
        private string szFailedDir = string.Empty;        
        private string szOutPutDir = string.Empty;
        private string szLogDir = string.Empty;
        private string szLogFile = string.Empty;
        private string szInputDir = string.Empty;
        /// <summary>
        /// Cleared when BIAPInitialize fails or its library cannot be loaded. FormClosing then
        /// neither saves settings nor calls BIAPUnInitialize.
        /// </summary>
        private bool initializeOk = true;
        // Web Help Info
        public const string ONLINE_HELP = "http://www.vendor.example/Help/Tools/Auto-print%20SDK/webhelp/Auto-print_C_Sample.htm";
        // Status Info
        private bool isInputText = false;
        /// <summary>
        /// Together with isInputText, these hold the per-box results of checkTextField; Start is
        /// enabled only while all five are true.
        /// </summary>
        private bool isOutputText = false;
        private bool isProcText = false;
        private bool isFailedText = false;
        private bool isLogText = false;
        private System.Windows.Forms.TextBox input_Dir_TextBox;
        private System.Windows.Forms.Button input_Dir_Button;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.TextBox log_File_TextBox;
        private System.Windows.Forms.Button log_File_Button;
        private System.Windows.Forms.TextBox failed_Dir_TextBox;
        private System.Windows.Forms.Button failed_Dir_Button;
        private System.Windows.Forms.TextBox proc_Dir_TextBox;
        private System.Windows.Forms.Button proc_Dir_Button;
        private System.Windows.Forms.ComboBox printer_ComboBox;
        public System.Windows.Forms.RichTextBox result_RichTextBox;
        private System.Windows.Forms.Label label3;
        public System.Windows.Forms.Label converted_Count_Label;
        public System.Windows.Forms.Label failed_Converted_Count_Label;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Button start_Button;
        private System.Windows.Forms.Button stop_Button;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Button printingPreferences_Button;
        private System.Windows.Forms.Button viewLog_Button;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.TextBox output_Dir_TextBox;
        private System.Windows.Forms.Button output_Dir_Button;
        private System.Windows.Forms.PictureBox help_pictureBox;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.ComboBox profile_ComboBox;

        /// <summary>
        /// Stores the command-line arguments, builds the controls, then creates both COM objects.
        /// If either class cannot be instantiated, the user is told and the process ends with exit
        /// code 1 before the form is shown.
        /// </summary>
        public frmMain( string[] iParams )
        {
            m_strParams = iParams;        
            InitializeComponent();

            //Create COM Objects
            try
            {
                BiAutoPrint = new BIAUTOPRINTLib.BiAutoPrint();
            }
            catch
            {
                MessageBox.Show("The BiAutoPrint SDK ActiveX Control 32-bit is not registered on computer.", "AutoPrint C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Environment.Exit(1);
            }

            try
            {
                BiDevmode = new BLACKICEDEVMODELib.BlackIceDEVMODEClass();
            }
            catch
            {
                MessageBox.Show("The BlackIceDEVMODE ActiveX Control 32-bit is not registered on computer.", "AutoPrint C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Environment.Exit(1);
            }
        }

        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.label2 = new System.Windows.Forms.Label();
            this.mainMenu1 = new System.Windows.Forms.MainMenu(this.components);
            this.menuItem4 = new System.Windows.Forms.MenuItem();
            this.input_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.input_Dir_Button = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.label9 = new System.Windows.Forms.Label();
            this.label11 = new System.Windows.Forms.Label();
            this.profile_ComboBox = new System.Windows.Forms.ComboBox();
            this.output_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.output_Dir_Button = new System.Windows.Forms.Button();
            this.printingPreferences_Button = new System.Windows.Forms.Button();
            this.label8 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.printer_ComboBox = new System.Windows.Forms.ComboBox();
            this.log_File_TextBox = new System.Windows.Forms.TextBox();
            this.log_File_Button = new System.Windows.Forms.Button();
            this.failed_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.failed_Dir_Button = new System.Windows.Forms.Button();
            this.proc_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.proc_Dir_Button = new System.Windows.Forms.Button();
            this.result_RichTextBox = new System.Windows.Forms.RichTextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.converted_Count_Label = new System.Windows.Forms.Label();
            this.failed_Converted_Count_Label = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.start_Button = new System.Windows.Forms.Button();
            this.stop_Button = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.viewLog_Button = new System.Windows.Forms.Button();
            this.label10 = new System.Windows.Forms.Label();
            this.help_pictureBox = new System.Windows.Forms.PictureBox();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.help_pictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(213, 2);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(346, 68);
            this.label2.TabIndex = 2;
            this.label2.Text = resources.GetString("label2.Text");
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItem4});
            // 
            // menuItem4
            // 
            this.menuItem4.Index = 0;
            this.menuItem4.Text = "&About";
            this.menuItem4.Click += new System.EventHandler(this.menuItem4_Click);
            // 
            // input_Dir_TextBox
            // 
            this.input_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.input_Dir_TextBox.Location = new System.Drawing.Point(141, 59);
            this.input_Dir_TextBox.Name = "input_Dir_TextBox";
            this.input_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.input_Dir_TextBox.TabIndex = 7;
            this.input_Dir_TextBox.TabStop = false;
            this.input_Dir_TextBox.TextChanged += new System.EventHandler(this.input_Dir_TextBox_TextChanged);
            // 
            // input_Dir_Button
            // 
            this.input_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.input_Dir_Button.Location = new System.Drawing.Point(468, 59);
            this.input_Dir_Button.Margin = new System.Windows.Forms.Padding(0);
            this.input_Dir_Button.Name = "input_Dir_Button";
            this.input_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.input_Dir_Button.TabIndex = 8;
            this.input_Dir_Button.Text = "Browse";
            this.input_Dir_Button.UseVisualStyleBackColor = true;
            this.input_Dir_Button.Click += new System.EventHandler(this.input_Dir_Button_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.label9);
            this.panel1.Controls.Add(this.label11);
            this.panel1.Controls.Add(this.profile_ComboBox);
            this.panel1.Controls.Add(this.output_Dir_TextBox);
            this.panel1.Controls.Add(this.output_Dir_Button);
            this.panel1.Controls.Add(this.printingPreferences_Button);
            this.panel1.Controls.Add(this.label8);
            this.panel1.Controls.Add(this.label7);
            this.panel1.Controls.Add(this.label5);
            this.panel1.Controls.Add(this.label4);
            this.panel1.Controls.Add(this.label1);
            this.panel1.Controls.Add(this.printer_ComboBox);
            this.panel1.Controls.Add(this.log_File_TextBox);
            this.panel1.Controls.Add(this.log_File_Button);
            this.panel1.Controls.Add(this.failed_Dir_TextBox);
            this.panel1.Controls.Add(this.failed_Dir_Button);
            this.panel1.Controls.Add(this.proc_Dir_TextBox);
            this.panel1.Controls.Add(this.proc_Dir_Button);
            this.panel1.Controls.Add(this.input_Dir_TextBox);
            this.panel1.Controls.Add(this.input_Dir_Button);
            this.panel1.Location = new System.Drawing.Point(15, 71);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(587, 192);
            this.panel1.TabIndex = 12;
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(4, 35);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(105, 13);
            this.label9.TabIndex = 41;
            this.label9.Text = "Select Printer Profile:";
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(4, 87);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(129, 13);
            this.label11.TabIndex = 37;
            this.label11.Text = "Converted (Output) folder:";
            // 
            // profile_ComboBox
            // 
            this.profile_ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.profile_ComboBox.FormattingEnabled = true;
            this.profile_ComboBox.Location = new System.Drawing.Point(141, 32);
            this.profile_ComboBox.Name = "profile_ComboBox";
            this.profile_ComboBox.Size = new System.Drawing.Size(318, 21);
            this.profile_ComboBox.TabIndex = 40;
            // 
            // output_Dir_TextBox
            // 
            this.output_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.output_Dir_TextBox.Location = new System.Drawing.Point(141, 85);
            this.output_Dir_TextBox.Name = "output_Dir_TextBox";
            this.output_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.output_Dir_TextBox.TabIndex = 35;
            this.output_Dir_TextBox.TabStop = false;
            this.output_Dir_TextBox.TextChanged += new System.EventHandler(this.output_Dir_TextBox_TextChanged);
            // 
            // output_Dir_Button
            // 
            this.output_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.output_Dir_Button.Location = new System.Drawing.Point(468, 85);
            this.output_Dir_Button.Margin = new System.Windows.Forms.Padding(0);
            this.output_Dir_Button.Name = "output_Dir_Button";
            this.output_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.output_Dir_Button.TabIndex = 36;
            this.output_Dir_Button.Text = "Browse";
            this.output_Dir_Button.UseVisualStyleBackColor = true;
            this.output_Dir_Button.Click += new System.EventHandler(this.output_Dir_Button_Click);
            // 
            // printingPreferences_Button
            // 
            this.printingPreferences_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.printingPreferences_Button.Location = new System.Drawing.Point(468, 5);
            this.printingPreferences_Button.Margin = new System.Windows.Forms.Padding(0);
            this.printingPreferences_Button.Name = "printingPreferences_Button";
            this.printingPreferences_Button.Size = new System.Drawing.Size(108, 21);
            this.printingPreferences_Button.TabIndex = 34;
            this.printingPreferences_Button.Text = "Printing Preferences";
            this.printingPreferences_Button.UseVisualStyleBackColor = true;
            this.printingPreferences_Button.Click += new System.EventHandler(this.printingPreferences_Button_Click);
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(4, 165);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(44, 13);
            this.label8.TabIndex = 33;
            this.label8.Text = "Log file:";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(4, 139);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(67, 13);
            this.label7.TabIndex = 32;
            this.label7.Text = "Failed folder:";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(4, 113);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(89, 13);
            this.label5.TabIndex = 31;
            this.label5.Text = "Processed folder:";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(4, 61);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(63, 13);
            this.label4.TabIndex = 30;
            this.label4.Text = "Input folder:";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(4, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(73, 13);
            this.label1.TabIndex = 29;
            this.label1.Text = "Select Printer:";
            // 
            // printer_ComboBox
            // 
            this.printer_ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.printer_ComboBox.FormattingEnabled = true;
            this.printer_ComboBox.Location = new System.Drawing.Point(141, 5);
            this.printer_ComboBox.Name = "printer_ComboBox";
            this.printer_ComboBox.Size = new System.Drawing.Size(318, 21);
            this.printer_ComboBox.TabIndex = 28;
            this.printer_ComboBox.SelectedIndexChanged += new System.EventHandler(this.printer_ComboBox_SelectedIndexChanged);
            // 
            // log_File_TextBox
            // 
            this.log_File_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.log_File_TextBox.Location = new System.Drawing.Point(141, 162);
            this.log_File_TextBox.Name = "log_File_TextBox";
            this.log_File_TextBox.Size = new System.Drawing.Size(318, 20);
            this.log_File_TextBox.TabIndex = 19;
            this.log_File_TextBox.TabStop = false;
            this.log_File_TextBox.TextChanged += new System.EventHandler(this.log_File_TextBox_TextChanged);
            // 
            // log_File_Button
            // 
            this.log_File_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.log_File_Button.Location = new System.Drawing.Point(468, 161);
            this.log_File_Button.Name = "log_File_Button";
            this.log_File_Button.Size = new System.Drawing.Size(108, 21);
            this.log_File_Button.TabIndex = 20;
            this.log_File_Button.Text = "Browse";
            this.log_File_Button.UseVisualStyleBackColor = true;
            this.log_File_Button.Click += new System.EventHandler(this.log_File_Button_Click);
            // 
            // failed_Dir_TextBox
            // 
            this.failed_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.failed_Dir_TextBox.Location = new System.Drawing.Point(141, 136);
            this.failed_Dir_TextBox.Name = "failed_Dir_TextBox";
            this.failed_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.failed_Dir_TextBox.TabIndex = 16;
            this.failed_Dir_TextBox.TabStop = false;
            this.failed_Dir_TextBox.TextChanged += new System.EventHandler(this.failed_Dir_TextBox_TextChanged);
            // 
            // failed_Dir_Button
            // 
            this.failed_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.failed_Dir_Button.Location = new System.Drawing.Point(468, 136);
            this.failed_Dir_Button.Name = "failed_Dir_Button";
            this.failed_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.failed_Dir_Button.TabIndex = 17;
            this.failed_Dir_Button.Text = "Browse";
            this.failed_Dir_Button.UseVisualStyleBackColor = true;
            this.failed_Dir_Button.Click += new System.EventHandler(this.failed_Dir_Button_Click);
            // 
            // proc_Dir_TextBox
            // 
            this.proc_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.proc_Dir_TextBox.Location = new System.Drawing.Point(141, 110);
            this.proc_Dir_TextBox.Name = "proc_Dir_TextBox";
            this.proc_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.proc_Dir_TextBox.TabIndex = 13;
            this.proc_Dir_TextBox.TabStop = false;
            this.proc_Dir_TextBox.TextChanged += new System.EventHandler(this.proc_Dir_TextBox_TextChanged);
            // 
            // proc_Dir_Button
            // 
            this.proc_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.proc_Dir_Button.Location = new System.Drawing.Point(468, 110);
            this.proc_Dir_Button.Name = "proc_Dir_Button";
            this.proc_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.proc_Dir_Button.TabIndex = 14;
            this.proc_Dir_Button.Text = "Browse";
            this.proc_Dir_Button.UseVisualStyleBackColor = true;
            this.proc_Dir_Button.Click += new System.EventHandler(this.proc_Dir_Button_Click);
            // 
            // result_RichTextBox
            // 
            this.result_RichTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.result_RichTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.result_RichTextBox.HideSelection = false;
            this.result_RichTextBox.Location = new System.Drawing.Point(15, 314);
            this.result_RichTextBox.Name = "result_RichTextBox";
            this.result_RichTextBox.ReadOnly = true;
            this.result_RichTextBox.Size = new System.Drawing.Size(587, 205);
            this.result_RichTextBox.TabIndex = 13;
            this.result_RichTextBox.Text = "";
            this.result_RichTextBox.WordWrap = false;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(19, 274);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(59, 13);
            this.label3.TabIndex = 14;
            this.label3.Text = "Converted:";
            // 
            // converted_Count_Label
            // 
            this.converted_Count_Label.AutoSize = true;
            this.converted_Count_Label.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.converted_Count_Label.Location = new System.Drawing.Point(82, 274);
            this.converted_Count_Label.Name = "converted_Count_Label";
            this.converted_Count_Label.Size = new System.Drawing.Size(14, 13);
            this.converted_Count_Label.TabIndex = 15;
            this.converted_Count_Label.Text = "0";
            // 
            // failed_Converted_Count_Label
            // 
            this.failed_Converted_Count_Label.AutoSize = true;
            this.failed_Converted_Count_Label.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.failed_Converted_Count_Label.Location = new System.Drawing.Point(218, 274);
            this.failed_Converted_Count_Label.Name = "failed_Converted_Count_Label";
            this.failed_Converted_Count_Label.Size = new System.Drawing.Size(14, 13);
            this.failed_Converted_Count_Label.TabIndex = 17;
            this.failed_Converted_Count_Label.Text = "0";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(175, 274);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(38, 13);
            this.label6.TabIndex = 16;
            this.label6.Text = "Failed:";
            // 
            // start_Button
            // 
            this.start_Button.Enabled = false;
            this.start_Button.Location = new System.Drawing.Point(422, 269);
            this.start_Button.Name = "start_Button";
            this.start_Button.Size = new System.Drawing.Size(75, 21);
            this.start_Button.TabIndex = 18;
            this.start_Button.Text = "Start";
            this.start_Button.UseVisualStyleBackColor = true;
            this.start_Button.Click += new System.EventHandler(this.start_Button_Click);
            // 
            // stop_Button
            // 
            this.stop_Button.Enabled = false;
            this.stop_Button.Location = new System.Drawing.Point(512, 269);
            this.stop_Button.Name = "stop_Button";
            this.stop_Button.Size = new System.Drawing.Size(75, 21);
            this.stop_Button.TabIndex = 19;
            this.stop_Button.Text = "Stop";
            this.stop_Button.UseVisualStyleBackColor = true;
            this.stop_Button.Click += new System.EventHandler(this.stop_Button_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(15, 5);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(194, 52);
            this.pictureBox1.TabIndex = 20;
            this.pictureBox1.TabStop = false;
            // 
            // viewLog_Button
            // 
            this.viewLog_Button.Enabled = false;
            this.viewLog_Button.Location = new System.Drawing.Point(330, 270);
            this.viewLog_Button.Name = "viewLog_Button";
            this.viewLog_Button.Size = new System.Drawing.Size(75, 21);
            this.viewLog_Button.TabIndex = 22;
            this.viewLog_Button.Text = "View Log";
            this.viewLog_Button.UseVisualStyleBackColor = true;
            this.viewLog_Button.Click += new System.EventHandler(this.viewLog_Button_Click);
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(19, 295);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(52, 13);
            this.label10.TabIndex = 23;
            this.label10.Text = "Event log";
            // 
            // help_pictureBox
            // 
            this.help_pictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.help_pictureBox.Image = ((System.Drawing.Image)(resources.GetObject("help_pictureBox.Image")));
            this.help_pictureBox.Location = new System.Drawing.Point(588, 523);
            this.help_pictureBox.Margin = new System.Windows.Forms.Padding(0);
            this.help_pictureBox.Name = "help_pictureBox";
            this.help_pictureBox.Size = new System.Drawing.Size(25, 25);
            this.help_pictureBox.TabIndex = 25;
            this.help_pictureBox.TabStop = false;
            this.help_pictureBox.Click += new System.EventHandler(this.help_pictureBox_Click);
            // 
            // frmMain
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(616, 551);
            this.Controls.Add(this.help_pictureBox);
            this.Controls.Add(this.label10);
            this.Controls.Add(this.viewLog_Button);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.stop_Button);
            this.Controls.Add(this.start_Button);
            this.Controls.Add(this.failed_Converted_Count_Label);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.converted_Count_Label);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.result_RichTextBox);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.label2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Menu = this.mainMenu1;
            this.Name = "frmMain";
            this.Text = "Auto-print C# Sample for 32 bit";
            this.Load += new System.EventHandler(this.frmMain_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmMain_FormClosing);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.help_pictureBox)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        [STAThread]
        static void Main(string[] args)
        {
            Boolean new_inst = false;
            // The mutex is created unowned by name. new_inst comes back false when another process
            // already created a mutex of that name, in which case a warning is shown and the
            // program returns without opening a window.
            Mutex m = new Mutex(false, "AUTOPRINT_C_SHARP_MUTEX", out new_inst);
            if (!new_inst)
            {
                MessageBox.Show("The Auto-print sample is already running.", "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            Application.EnableVisualStyles();
            Application.Run(new frmMain(args));
            // Keeps the mutex reference reachable until Run returns, so the mutex cannot be
            // collected and its handle closed while this instance is still open; otherwise a
            // second instance could start.
            GC.KeepAlive(m);
        }

        private void menuItem4_Click( object sender, System.EventArgs e )
        {          
            // The About window is shown modally, so the main form is blocked until it closes.
            About AboutForm = new About();
            AboutForm.ShowDialog();
        }

        /// <summary>
        /// Initializes the SDK, then restores the last session in order: printer, log file,
        /// folders, profile list and saved profile. It then installs tooltips and enables Start if
        /// all five paths look filled. An initialization failure or a missing library clears
        /// initializeOk and closes the form, so nothing is saved on exit.
        /// </summary>
        private void frmMain_Load( object sender, System.EventArgs e )
        {
            try
            {
                if( !BiAutoPrint.BIAPInitialize() )
                {
                    // The last error code reported by the SDK is turned into readable text for the
                    // message.
                    string szError = BiAutoPrint.BIAPGetErrorString( BiAutoPrint.BIAPLastError );
                    MessageBox.Show("Error initializing BiAutoPrint32.ocx.\n" + szError, "Auto-print C# Sample");
                    initializeOk = false;
                    this.Close();
                    return;
                }
            }
            catch
            {
                // Any exception from the call, not only a false return, is treated as the library
                // being unavailable.
                MessageBox.Show("The sample cannot find the BiAutoPrint32.dll. Please make sure that the file name is BiAutoPrint32.dll and it’s located in the sample executable file’s directory."
                                , "Auto-print C# Sample");
                initializeOk = false;
                Close();
                return;
            }  

            try
            {
                //Get last used settings from ini file
                if (File.Exists(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK\\Auto Print C# Sample.ini"))
                {
                    // The application data copy is the one FormClosing writes, so it wins once the
                    // program has been closed at least once; before that, the ini beside the
                    // executable is read.
                    m_szIniFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK\\Auto Print C# Sample.ini";
                }
                else
                {
                    m_szIniFile = System.Windows.Forms.Application.StartupPath + "\\Auto Print C# Sample.ini";
                }

                // Each setting is read into a 259-character buffer, and longer values are cut to
                // fit.
                StringBuilder szPrinterBuffer = new StringBuilder(259);
                GetPrivateProfileString("Printer Settings", "Printer Name", "", szPrinterBuffer, 259, m_szIniFile);

                // A saved printer is reused only if the SDK still reports it as supported.
                // Otherwise the default printer is taken, and an empty default ends Load early
                // with Start still disabled and no paths restored.
                if (szPrinterBuffer.Length > 0 && CheckPrinter(szPrinterBuffer.ToString()))
                {
                    m_szActualPrn = szPrinterBuffer.ToString();
                }
                else
                {
                    //Get default printer
                    m_szActualPrn = BiAutoPrint.BIAPGetDefaultPrinter();

                    if (m_szActualPrn.Length == 0)
                    {
                        MessageBox.Show(BiAutoPrint.BIAPGetErrorString(BiAutoPrint.BIAPLastError), "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }
                }

                //Add installed printers to combobox
                string szTempPrinter;
                // Only printers the SDK recognises as its own drivers are listed, so the combo can
                // hold fewer entries than InstalledPrinters.
                for (int i = 0; i < PrinterSettings.InstalledPrinters.Count; i++)
                {
                    szTempPrinter = PrinterSettings.InstalledPrinters[i];
                    if (BiAutoPrint.BIAPIsBlackIcePrinter(szTempPrinter))
                    {
                        printer_ComboBox.Items.Add(szTempPrinter);
                    }
                }

                if (printer_ComboBox.Items.Count == 0)
                {
                    MessageBox.Show("No Black Ice Printer Drivers detected! Auto-print sample cannot convert documents without an installed Black Ice Printer Driver. Please install a Black Ice Printer Driver and run the sample again.", "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    Close();
                }

                // Selecting an item raises SelectedIndexChanged, which sets m_szActualPrn, fills
                // the output box from that printer's stored output directory and rebuilds the
                // profile list. If the chosen printer is not listed, the first entry is selected
                // instead.
                if (printer_ComboBox.Items.Contains(m_szActualPrn))
                {
                    printer_ComboBox.SelectedItem = m_szActualPrn;
                }
                else
                {
                    printer_ComboBox.SelectedIndex = 0;
                }

                m_bPrinterIsGood = CheckPrinter(m_szActualPrn);

                StringBuilder szLogFileBuffer = new StringBuilder(259);
                GetPrivateProfileString("AutoPrint", "logfile", "", szLogFileBuffer, 259, m_szIniFile);
                if (szLogFileBuffer.Length > 0)
                {
                    // Assigning a text box fires its TextChanged handler. checkTextField therefore
                    // runs after each restored path and copies all five boxes into the path fields
                    // once every one is filled.
                    szLogFile = log_File_TextBox.Text = szLogFileBuffer.ToString();
                }

                StringBuilder szInputDirBuffer = new StringBuilder(259);
                GetPrivateProfileString("AutoPrint", "Input Directory", "", szInputDirBuffer, 259, m_szIniFile);
                if (szInputDirBuffer.Length > 0)
                {
                    szInputDir = input_Dir_TextBox.Text = szInputDirBuffer.ToString();
                }

                // Read after the printer selection above, so a saved Converted Directory replaces
                // the output directory that printer_ComboBox_SelectedIndexChanged put into the
                // box.
                StringBuilder szOutputDirBuffer = new StringBuilder(259);
                GetPrivateProfileString("AutoPrint", "Converted Directory", "", szOutputDirBuffer, 259, m_szIniFile);
                if (szOutputDirBuffer.Length > 0)
                {
                    szOutPutDir = output_Dir_TextBox.Text = szOutputDirBuffer.ToString();
                }

                StringBuilder szProcessedDirBuffer = new StringBuilder(259);
                GetPrivateProfileString("AutoPrint", "Processed Directory", "", szProcessedDirBuffer, 259, m_szIniFile);
                if (szProcessedDirBuffer.Length > 0)
                {
                    szProcDir = proc_Dir_TextBox.Text = szProcessedDirBuffer.ToString();
                }

                StringBuilder szFailedDirBuffer = new StringBuilder(259);
                GetPrivateProfileString("AutoPrint", "Failed Directory", "", szFailedDirBuffer, 259, m_szIniFile);
                if (szFailedDirBuffer.Length > 0)
                {
                    szFailedDir = failed_Dir_TextBox.Text = szFailedDirBuffer.ToString();
                }

                // setProfileList has already run from the selection handler. Calling it again
                // rebuilds the list for the final printer before the saved profile name is matched
                // against it.
                setProfileList();

                StringBuilder szProfileBuffer = new StringBuilder(259);
                GetPrivateProfileString("AutoPrint", "Profile", "", szProfileBuffer, 259, m_szIniFile);
                // With no saved profile, the selection stays at index 0 as set by setProfileList;
                // outside 64-bit systems that entry is "Use current printer settings".
                if (szProfileBuffer.Length > 0)
                {
                    // FindStringExact matches the first item equal to the text, ignoring case.
                    // When nothing matches, the first entry is used.
                    if (profile_ComboBox.FindStringExact(szProfileBuffer.ToString()) > -1)
                    {
                        profile_ComboBox.SelectedIndex = profile_ComboBox.FindStringExact(szProfileBuffer.ToString());
                    }
                    else
                    {
                        profile_ComboBox.SelectedIndex = 0;
                    }
                }

                //additional settings
                ToolTip helpToolTip = new ToolTip();

                // Set up the delays for the ToolTip.
                helpToolTip.AutoPopDelay = 5000;
                // Delays are in milliseconds: a tip appears after one second and stays five
                // seconds, and moving to another control reshows a tip after a tenth of a second.
                helpToolTip.InitialDelay = 1000;
                helpToolTip.ReshowDelay = 100;
                // Force the ToolTip text to be displayed whether or not the form is active.
                helpToolTip.ShowAlways = true;
                helpToolTip.SetToolTip(this.printer_ComboBox, "Select the Black Ice Printer Driver to convert documents.");
                helpToolTip.SetToolTip(this.input_Dir_Button, "Select the input folder with the documents you would like to convert.");
                helpToolTip.SetToolTip(this.output_Dir_Button, "Select the converted (Output) folder to place the successfully converted document.");
                helpToolTip.SetToolTip(this.proc_Dir_Button, "Select the processed folder. The converted source documents will be moved into this folder.");
                helpToolTip.SetToolTip(this.failed_Dir_Button, "Select the Failed folder. The files which cannot be converted will be moved into this directory.");
                helpToolTip.SetToolTip(this.log_File_Button, "Specify the log file with full path. The sample logs every printed filename with path, printing date/time, elapsing time and every occurring warnings and errors during the printing.");
                helpToolTip.SetToolTip(this.start_Button, "Start the conversion.");
                helpToolTip.SetToolTip(this.stop_Button, "Stop the conversion.");
                helpToolTip.SetToolTip(this.converted_Count_Label, "Successfully converted documents.");
                helpToolTip.SetToolTip(this.failed_Converted_Count_Label, "Documents cannot be converted.");

                // Same rule as checkTextField: every path must be longer than two characters, so
                // "C:\" (three characters) passes while "C:" does not. Start and View Log are
                // enabled together.
                if (input_Dir_TextBox.Text.Length > 2 && output_Dir_TextBox.Text.Length > 2 && failed_Dir_TextBox.Text.Length > 2 && proc_Dir_TextBox.Text.Length > 2 && log_File_TextBox.Text.Length > 2)
                {
                    start_Button.Enabled = true;
                    viewLog_Button.Enabled = true;                        
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Load form: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
            }            
        }

        /// <summary>
        /// Runs on every printer selection change, including the one made in frmMain_Load. For a
        /// supported printer it overwrites the output box with the printer's stored output
        /// directory and rebuilds the profile list; for an unsupported one it empties and disables
        /// the profile list. Any exception closes the form.
        /// </summary>
        private void printer_ComboBox_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            try
            {
                m_szActualPrn = printer_ComboBox.Text;

                if (BiAutoPrint.BIAPIsSupportedPrinter(m_szActualPrn))
                {
                    Int32 iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrn);

                    output_Dir_TextBox.Text = BiDevmode.GetOutputDirectory(iInstanceBD);
                    // szOutPutDir is also set directly, so the printer's directory is used even
                    // when checkTextField did not copy the boxes because another box is still too
                    // short.
                    szOutPutDir = BiDevmode.GetOutputDirectory(iInstanceBD);

                    BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);

                    // Enabled before setProfileList, which disables the combo again on 64-bit
                    // systems.
                    profile_ComboBox.Enabled = true;
                    setProfileList();
                }
                else
                {
                    MessageBox.Show("The selected Black Ice Printer cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required. The Auto-print SDK Release version can be used with any Black Ice Printer Driver."
                                    , "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    // With the combo emptied, SelectedIndex is -1, so applyProfileName with backup
                    // false applies nothing.
                    profile_ComboBox.Items.Clear();
                    profile_ComboBox.Enabled = false;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Select printer: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
            }
        }

        /// <summary>
        /// Saves every control value to the application data ini, creating its folder first. It
        /// then stops a running worker, waits for it to end and shuts the SDK down. The whole
        /// handler is skipped when initialization failed. Its CancelEventArgs parameter accepts
        /// FormClosingEventArgs, which derives from it.
        /// </summary>
        private void frmMain_FormClosing( object sender, System.ComponentModel.CancelEventArgs e )
        {
            try
            {
                if (initializeOk)
                {
                    if (!Directory.Exists(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK"))
                    {
                        Directory.CreateDirectory(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK");
                    }

                    //Save settings to ini file
                    m_szIniFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\Auto-print SDK\\Auto Print C# Sample.ini";
                    // Section and key names match the reads in frmMain_Load. The values are the
                    // control texts as shown, so <<NAME>> markers typed into a box are saved
                    // unexpanded.
                    WritePrivateProfileString("Printer Settings", "Printer Name", printer_ComboBox.Text, m_szIniFile);
                    WritePrivateProfileString("AutoPrint", "logfile", log_File_TextBox.Text, m_szIniFile);
                    WritePrivateProfileString("AutoPrint", "Input Directory", input_Dir_TextBox.Text, m_szIniFile);
                    WritePrivateProfileString("AutoPrint", "Converted Directory", output_Dir_TextBox.Text, m_szIniFile);
                    WritePrivateProfileString("AutoPrint", "Processed Directory", proc_Dir_TextBox.Text, m_szIniFile);
                    WritePrivateProfileString("AutoPrint", "Failed Directory", failed_Dir_TextBox.Text, m_szIniFile);
                    WritePrivateProfileString("AutoPrint", "Profile", profile_ComboBox.Text, m_szIniFile);

                    if (thread != null && thread.IsAlive == true)
                    {
                        // Passing null is enough because stop_Button_Click uses neither argument.
                        // It acts only while the Stop button is enabled, so a stop already
                        // requested is not repeated.
                        stop_Button_Click(null, null);

                        // Waits with DoEvents instead of blocking so the UI thread keeps handling
                        // messages. createLogFile and updateStatus wait on this thread through
                        // Invoke, and a blocking wait here would hang if the worker called them
                        // while finishing.
                        while (thread.IsAlive == true)
                        {
                            Application.DoEvents();
                        }
                    }

                    // Uninitialization runs only after any worker thread has ended.
                    BiAutoPrint.BIAPUnInitialize();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Form Closing: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
            }
        }

        private Boolean CheckPrinter(string PrinterName)
        {
            return BiAutoPrint.BIAPIsSupportedPrinter(PrinterName);
        }

        /// <summary>
        /// After the access check passes, the chosen folder is used to derive the Processed and
        /// Failed subfolders and the log file. For D:\in these become D:\in\Processed, D:\in\Failed
        /// and D:\in\Auto-print C# Sample logfile.txt. The subfolders are not created here;
        /// CheckStartCondition creates them on Start.
        /// </summary>
        private void input_Dir_Button_Click(object sender, System.EventArgs e)
        {
            try
            {                
                FolderBrowserDialog dialog = new FolderBrowserDialog();
                // The dialog opens at the current path. The text box keeps its value if the dialog
                // is cancelled or the access check fails.
                dialog.SelectedPath = input_Dir_TextBox.Text;

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    if (CheckAccesRules(dialog.SelectedPath))
                    {
                        input_Dir_TextBox.Text = dialog.SelectedPath;

                        proc_Dir_TextBox.Text = input_Dir_TextBox.Text + "\\Processed";
                        failed_Dir_TextBox.Text = input_Dir_TextBox.Text + "\\Failed";
                        log_File_TextBox.Text = Path.Combine(input_Dir_TextBox.Text, "Auto-print C# Sample logfile.txt");
                        try
                        {
                            DirectoryInfo INFdir = new DirectoryInfo(input_Dir_TextBox.Text);
                            // FullName turns each text into an absolute path. The text assignments
                            // above have already triggered checkTextField, and these assignments
                            // replace the raw values it copied.
                            szInputDir = INFdir.FullName;
                            szLogFile = log_File_TextBox.Text;
                            DirectoryInfo INFdir2 = new DirectoryInfo(proc_Dir_TextBox.Text);
                            szProcDir = INFdir2.FullName;
                            DirectoryInfo INFdir3 = new DirectoryInfo(failed_Dir_TextBox.Text);
                            szFailedDir = INFdir3.FullName;

                            start_Button.Enabled = true;
                            viewLog_Button.Enabled = true;
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Auto-print C# Sample");

                            if (m_bUsedLog)
                            {
                                this.createLogFile(ex.Message);
                            }
                        }
                    }
                }                
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Input folder browse button: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                
            }            
        }

        /// <summary>
        /// Same steps as the input folder, but only the output path changes. A folder that fails
        /// CheckAccesRules leaves both the box and the field as they were.
        /// </summary>
        private void output_Dir_Button_Click(object sender, System.EventArgs e)
        {
            try
            {
                FolderBrowserDialog dialog = new FolderBrowserDialog();
                dialog.SelectedPath = output_Dir_TextBox.Text;

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    if (CheckAccesRules(dialog.SelectedPath))
                    {
                        output_Dir_TextBox.Text = dialog.SelectedPath;
                        DirectoryInfo INFdir = new DirectoryInfo(output_Dir_TextBox.Text);
                        szOutPutDir = INFdir.FullName;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Converted (Output) folder browse button: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning); 
            }            
        }

        /// <summary>
        /// Same pattern for the Failed folder: the box and szFailedDir change only after the access
        /// check passes.
        /// </summary>
        private void failed_Dir_Button_Click(object sender, System.EventArgs e)
        {
            try {

                FolderBrowserDialog dialog = new FolderBrowserDialog();
                dialog.SelectedPath = failed_Dir_TextBox.Text;

                if( dialog.ShowDialog() == DialogResult.OK )
                {
                    if (CheckAccesRules(dialog.SelectedPath))
                    {
                        failed_Dir_TextBox.Text = dialog.SelectedPath;
                        DirectoryInfo INFdir = new DirectoryInfo(failed_Dir_TextBox.Text);
                        szFailedDir = INFdir.FullName;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Failed folder browse button: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);               
            }
        }

        /// <summary>
        /// Same pattern for the Processed folder: the box and szProcDir change only after the
        /// access check passes.
        /// </summary>
        private void proc_Dir_Button_Click(object sender, System.EventArgs e)
        {
            try
            {
                FolderBrowserDialog dialog = new FolderBrowserDialog();
                dialog.SelectedPath = proc_Dir_TextBox.Text;

                if( dialog.ShowDialog() == DialogResult.OK )
                {
                    if (CheckAccesRules(dialog.SelectedPath))
                    {
                        proc_Dir_TextBox.Text = dialog.SelectedPath;
                        DirectoryInfo INFdir = new DirectoryInfo(proc_Dir_TextBox.Text);
                        szProcDir = INFdir.FullName;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Processed folder browse button: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// The first block seeds the dialog from the current text and swallows any error, such as
        /// Path.GetDirectoryName throwing on an empty box, so the dialog still opens with its
        /// defaults. The access check applies to the folder that will contain the file, not to the
        /// file itself.
        /// </summary>
        private void log_File_Button_Click(object sender, EventArgs e)
        {
            SaveFileDialog dialog = new SaveFileDialog();
            try
            {
                dialog.Filter = "Log Files (*.log;*.txt)|*.log;*.txt";
                dialog.DefaultExt = "txt";
                dialog.InitialDirectory = Path.GetDirectoryName(log_File_TextBox.Text);
                dialog.FileName = Path.GetFileName(log_File_TextBox.Text);
                dialog.RestoreDirectory = true;
            }
            catch
            {
            }
            try
            {
                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    if (CheckAccesRules(Path.GetDirectoryName(dialog.FileName)))
                    {
                        log_File_TextBox.Text = dialog.FileName;
                        // szLogDir records the folder, but CheckStartCondition recomputes the
                        // folder from the text box on Start.
                        szLogDir = Path.GetDirectoryName(log_File_TextBox.Text);
                        szLogFile = log_File_TextBox.Text;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Log file browse button: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Expands &lt;&lt;NAME&gt;&gt; markers into environment values. For example,
        /// "&lt;&lt;TEMP&gt;&gt;\in" becomes "%TEMP%\in" and then the real temp path, while unknown
        /// names stay as %NAME%. It then validates everything with CheckStartCondition and only
        /// then launches the worker and locks the settings controls. The log path is expanded
        /// inside CheckStartCondition.
        /// </summary>
        private void start_Button_Click(object sender, System.EventArgs e)
        {
            try
            {
                szOutPutDir = Environment.ExpandEnvironmentVariables(szOutPutDir.Replace("<<", "%").Replace(">>", "%"));
                szInputDir = Environment.ExpandEnvironmentVariables(szInputDir.Replace("<<", "%").Replace(">>", "%"));
                szProcDir = Environment.ExpandEnvironmentVariables(szProcDir.Replace("<<", "%").Replace(">>", "%"));
                szFailedDir = Environment.ExpandEnvironmentVariables(szFailedDir.Replace("<<", "%").Replace(">>", "%"));

                if (this.CheckStartCondition())
                {                    
                    // Each run gets a new BiThreads object holding the paths as they are after
                    // expansion and after CheckStartCondition has replaced created folders with
                    // their absolute form.
                    BiThread = new BiThreads(this);
                    BiThread.thInput = szInputDir;
                    // Appending a separator and taking the directory name yields the folder itself
                    // without a trailing separator: "C:\out" becomes "C:\out\" and then "C:\out"
                    // again.
                    BiThread.thOutput = Path.GetDirectoryName(szOutPutDir + "\\");
                    BiThread.thFailed = szFailedDir;
                    BiThread.thProc = szProcDir;
                    BiThread.thPrinter = m_szActualPrn;            
                    
                    BiThread.thLog = szLogFile;

                    thread = new Thread(new ThreadStart(BiThread.runThread));

                    // Cleared before the thread starts, so runThread begins with the flag false.
                    BiThread.stop = false;
                    thread.Start();

                    // updateStatus with threadStatus false enables these controls again.
                    start_Button.Enabled = false;
                    stop_Button.Enabled = true;
                    printer_ComboBox.Enabled = false;                    
                    printingPreferences_Button.Enabled = false;                    
                    input_Dir_Button.Enabled = false;
                    input_Dir_TextBox.Enabled = false;
                    output_Dir_Button.Enabled = false;
                    output_Dir_TextBox.Enabled = false;
                    proc_Dir_Button.Enabled = false;
                    proc_Dir_TextBox.Enabled = false;
                    failed_Dir_Button.Enabled = false;
                    failed_Dir_TextBox.Enabled = false;
                    log_File_Button.Enabled = false;
                    log_File_TextBox.Enabled = false;
                    profile_ComboBox.Enabled = false;                    
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Start button: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);                
            }
        }

        /// <summary>
        /// Only raises the worker's stop flag and logs the request. The button stays disabled and
        /// labelled "Stopping" until updateStatus runs: a call with threadStatus true restores the
        /// "Stop" label, while a call with false keeps Stop disabled.
        /// </summary>
        private void stop_Button_Click( object sender, System.EventArgs e )
        {
            try
            {
                // The Enabled check makes repeated clicks, or the call from FormClosing after a
                // manual stop, do nothing.
                if (BiThread != null && stop_Button.Enabled == true)
                {
                    stop_Button.Enabled = false;
                    stop_Button.Text = "Stopping";
                    createLogFile("Printing stopping...");
                    BiThread.stop = true;                    
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Stop button: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);                
            }
        }
                
        /// <summary>
        /// Writes one timestamped line, "MM/dd/yy HH:mm:ss, " followed by the message, to the event
        /// box and, when szLogFile is set, to that file. Called from another thread, it reruns
        /// itself on the box's thread through Invoke and returns that result, so the caller waits
        /// until the line is written. It returns false only when the file write throws, after
        /// showing a message.
        /// </summary>
        public bool createLogFile(string log)
        {            
            string ds = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";

            if (result_RichTextBox.InvokeRequired)
            {
                return (bool)result_RichTextBox.Invoke(new Func<bool>(()=>createLogFile(log)));
            }
            else
            {
                result_RichTextBox.AppendText(ds + log);
                result_RichTextBox.ScrollToCaret();
                result_RichTextBox.AppendText(Environment.NewLine);

                try
                {
                    if (szLogFile != "")
                    {
                        // A missing folder or denied access throws, which shows a message and
                        // makes the method return false. The line is already in the event box by
                        // then.
                        if (!System.IO.File.Exists(szLogFile))
                        {
                            System.IO.File.WriteAllText(szLogFile, ds + log + Environment.NewLine);
                        }
                        else
                        {
                            System.IO.File.AppendAllText(szLogFile, ds + log + Environment.NewLine);
                        }
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show("Log file error: " + e.Message, "Auto-print C# Sample");
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Shows both counters and, depending on threadStatus, locks the settings while a run is
        /// active or unlocks them afterwards. From another thread it reruns itself through Invoke,
        /// which waits for the UI thread, and returns.
        /// </summary>
        public void updateStatus(int convCount, int failedCount, bool threadStatus)
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new MethodInvoker(() => updateStatus(convCount, failedCount, threadStatus)));
                return;
            }

            converted_Count_Label.Text = convCount.ToString();
            failed_Converted_Count_Label.Text = failedCount.ToString();

            if (threadStatus)
            {
                start_Button.Enabled = false;

                printer_ComboBox.Enabled = false;
               
                printingPreferences_Button.Enabled = false;
               
                input_Dir_Button.Enabled = false;
                input_Dir_TextBox.Enabled = false;
                output_Dir_Button.Enabled = false;
                output_Dir_TextBox.Enabled = false;
                proc_Dir_Button.Enabled = false;
                proc_Dir_TextBox.Enabled = false;
                failed_Dir_Button.Enabled = false;
                failed_Dir_TextBox.Enabled = false;
                log_File_Button.Enabled = false;
                log_File_TextBox.Enabled = false;
                profile_ComboBox.Enabled = false;

                stop_Button.Text = "Stop";
                stop_Button.Enabled = true;
            }
            else
            {
                start_Button.Enabled = true;
                printer_ComboBox.Enabled = true;
                
                printingPreferences_Button.Enabled = true;
                
                input_Dir_Button.Enabled = true;
                input_Dir_TextBox.Enabled = true;
                output_Dir_Button.Enabled = true;
                output_Dir_TextBox.Enabled = true;
                proc_Dir_Button.Enabled = true;
                proc_Dir_TextBox.Enabled = true;
                failed_Dir_Button.Enabled = true;
                failed_Dir_TextBox.Enabled = true;
                log_File_Button.Enabled = true;
                log_File_TextBox.Enabled = true;
                // The profile list stays disabled on 64-bit systems, where setProfileList fills it
                // with a single explanatory entry.
                if (this.Is64Bit() == false)
                {
                    profile_ComboBox.Enabled = true;
                }
                
                stop_Button.Enabled = false;
            }
        }

        /// <summary>
        /// Creates szProcDir when it is missing and replaces it with the absolute path, so later
        /// log lines and the worker use the full form. A failure is shown, logged and returned as
        /// false. createFailedDirectory and createOutputDirectory follow the same steps for their
        /// own fields.
        /// </summary>
        public bool createProcDirectory()
        {
            if (!Directory.Exists(szProcDir))
            {
                try
                {
                    DirectoryInfo INFdir = Directory.CreateDirectory(szProcDir);
                    szProcDir = INFdir.FullName; 
                    // The appended separator only affects how the path appears in the log.
                    createLogFile("Successfully created Processed directory: " + szProcDir + "\\");
                    return true;
                }
                catch (Exception e)
                {
                    MessageBox.Show("Created Processed directory exception: " + e.Message, "Auto-print C# Sample");
                    createLogFile("Created Processed directory exception: " + e.Message); 
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Same steps as createProcDirectory, applied to szFailedDir.
        /// </summary>
        public bool createFailedDirectory()
        {
            if (!Directory.Exists(szFailedDir))
            {
                try
                {
                    DirectoryInfo INFdir = Directory.CreateDirectory(szFailedDir);
                    szFailedDir = INFdir.FullName; 
                    createLogFile("Successfully created Failed directory: " + szFailedDir + "\\");
                    return true;
                }
                catch (Exception e)
                {
                    MessageBox.Show("Created Failed directory exception: " + e.Message, "Auto-print C# Sample");
                    createLogFile("Created Failed directory exception: " + e.Message);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Same steps as createProcDirectory, applied to szOutPutDir.
        /// </summary>
        public bool createOutputDirectory()
        {
            if (!Directory.Exists(szOutPutDir))
            {
                try
                {
                    DirectoryInfo INFdir = Directory.CreateDirectory(szOutPutDir);
                    szOutPutDir = INFdir.FullName;
                    createLogFile("Successfully created Converted (Output) directory: " + szOutPutDir + "\\");
                    return true;
                }
                catch (Exception e)
                {
                    MessageBox.Show("Created Converted (Output) directory exception: " + e.Message, "Auto-print C# Sample");
                    createLogFile("Created Converted (Output) directory exception: " + e.Message);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Works from szLogFile, expanded from the text box by the start check, and records the
        /// created folder in szLogDir.
        /// </summary>
        public bool createLogDirectory()
        {
            if (!Directory.Exists(Path.GetDirectoryName(szLogFile)))
            {
                try
                {
                    DirectoryInfo INFdir = Directory.CreateDirectory(Path.GetDirectoryName(szLogFile));
                    // szLogDir receives the absolute folder, while the log line shows the folder
                    // as derived from the typed path.
                    szLogDir = INFdir.FullName;
                    createLogFile("Successfully created Log directory: " + Path.GetDirectoryName(szLogFile) + "\\");
                    return true;
                }
                catch (Exception e)
                {
                    MessageBox.Show("Created Log directory exception: " + e.Message, "Auto-print C# Sample");
                    createLogFile("Created Log directory exception: " + e.Message);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Scans the explicit and inherited access rules of szPath twice: first against a combined
        /// rights mask, then for Read alone. Each pass needs at least one matching Allow rule and
        /// no matching Deny rule. Failing either pass, or any exception, shows and logs a message
        /// and returns false; a null descriptor or rule collection returns false silently.
        /// </summary>
        private Boolean CheckAccesRules(string szPath)
        {
            bool hasReadAccess = false;
            bool hasReadDeny = false;

            try
            {
                DirectorySecurity ds = StandIns.DirectoryAccess.GetAccessControl(szPath);

                if (ds == null)
                    return false;

                // look through the access rules for this directory to see if current user has the right
                // permissions - we should really only care about folders where the user was explicitly granted
                // or explicitly denied rights
                AuthorizationRuleCollection dsAccessRules = ds.GetAccessRules(true, true, typeof(SecurityIdentifier));

                if (dsAccessRules == null)
                    return false;

                foreach (FileSystemAccessRule ar in dsAccessRules)
                {
                    if ((FileSystemRights.Read | FileSystemRights.ListDirectory | FileSystemRights.Write) == (FileSystemRights.Read | FileSystemRights.ListDirectory | FileSystemRights.Write & ar.FileSystemRights))
                    {
                        if (ar.AccessControlType == AccessControlType.Allow)
                            hasReadAccess = true;
                        else if (ar.AccessControlType == AccessControlType.Deny)
                            hasReadDeny = true;
                    }
                }

                // Example: one matching Allow rule plus one matching Deny rule sets both flags, so
                // the folder is rejected. A single deny outweighs any number of allows.
                if (!hasReadAccess || hasReadDeny)
                {
                    MessageBox.Show("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.", "Auto-print C# Sample - Inaccessible folder.");
                    createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                    return false;
                }
                else
                {
                    Boolean hasReadAccess2 = false;
                    Boolean hasReadDeny2 = false;

                    DirectorySecurity ds2 = StandIns.DirectoryAccess.GetAccessControl(szPath);

                    if (ds2 == null)
                        return false;

                    // look through the access rules for this directory to see if current user has the right
                    // permissions - we should really only care about folders where the user was explicitly granted
                    // or explicitly denied rights
                    AuthorizationRuleCollection dsAccessRules2 = ds2.GetAccessRules(true, true, typeof(SecurityIdentifier));

                    if (dsAccessRules2 == null)
                        return false;

                    foreach (FileSystemAccessRule ar2 in dsAccessRules2)
                    {
                        if (FileSystemRights.Read == (FileSystemRights.Read & ar2.FileSystemRights))
                        {
                            if (ar2.AccessControlType == AccessControlType.Allow)
                                hasReadAccess2 = true;
                            else if (ar2.AccessControlType == AccessControlType.Deny)
                                hasReadDeny2 = true;
                        }
                    }

                    if (!hasReadAccess2 || hasReadDeny2)
                    {
                        MessageBox.Show("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.", "Auto-print C# Sample - Inaccessible folder.");
                        createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                        return false;
                    }
                    else
                    {                            
                        return true;
                    }
                }
            }
            catch (Exception)
            {
                MessageBox.Show("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.", "Auto-print C# Sample - Inaccessible folder.");
                createLogFile("The specified directory " + szPath + "\\ is not accessible for this user. Please contact the system administrator.");
                return false; 
            }
        }

        /// <summary>
        /// Validates in a fixed order and stops at the first failure: printer support, the log
        /// file, then the Processed, Converted, Failed and Input folders. The log comes first so
        /// that every later createLogFile call also reaches the file, and a failed write blocks the
        /// start. Missing Processed, Converted and Failed folders are created; a missing Input
        /// folder is only logged.
        /// </summary>
        private Boolean CheckStartCondition()
        {                        
            //Check printer
            try
            {
                if( !BiAutoPrint.BIAPIsSupportedPrinter(m_szActualPrn))
                {
                    MessageBox.Show("The selected Black Ice Printer cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required. The Auto-print SDK Release version can be used with any Black Ice Printer Driver."
                                    ,"Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Information);                    
                    return false;
                }
            }
            catch (Exception ex1)
            {
                MessageBox.Show("Error: Supported Printer: " + ex1.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);                
                return false;
            }

            //Create Log file, directory
            try
            {
                // The log path is expanded here rather than in start_Button_Click and is taken
                // from the text box, so it replaces whatever szLogFile held.
                szLogFile = Environment.ExpandEnvironmentVariables(log_File_TextBox.Text.Replace("<<", "%").Replace(">>", "%"));
                // This local hides the szLogDir field; createLogDirectory derives the folder from
                // szLogFile instead.
                string szLogDir = Path.GetDirectoryName(szLogFile);

                if (!Directory.Exists(szLogDir))
                {
                    if (!this.createLogDirectory())
                        return false;
                }

                // The check runs after any creation, so a folder the program just made must still
                // pass CheckAccesRules.
                if (!CheckAccesRules(szLogDir))
                    return false;

                string logFileName = Path.GetFileName(szLogFile);
                string logFileExtension = Path.GetExtension(szLogFile);
                // Problems with the file name are written straight to the event box rather than
                // through createLogFile, which would try to write to the file just rejected.
                if (logFileName.Length < 1)
                {
                    MessageBox.Show("The specified log file is not valid.", "Auto-print C# Sample");
                    string ds = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";
                    result_RichTextBox.AppendText(ds + "The specified log file is not valid.");
                    result_RichTextBox.ScrollToCaret();
                    result_RichTextBox.AppendText(Environment.NewLine);
                    return false;
                }
                else if (!logFileExtension.Equals(".txt"))
                {
                    // Equals here is ordinal and case-sensitive, so "log.TXT" and "log.log" are
                    // both refused, even though the browse dialog also offers *.log.
                    MessageBox.Show("The specified log file extension is incorrect, please use txt extension.", "Auto-print C# Sample");
                    string ds = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", ";
                    result_RichTextBox.AppendText(ds + "The specified log file extension is incorrect, please use txt extension.");
                    result_RichTextBox.ScrollToCaret();
                    result_RichTextBox.AppendText(Environment.NewLine);
                    return false;
                }

                // The two header lines double as a write test: if the file cannot be written,
                // createLogFile returns false and Start is refused.
                if (!this.createLogFile("Auto-print C# Sample " + VERSION_STR))
                {
                    return false;
                }
                else if (!this.createLogFile("Log file: " + szLogFile))
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Log file exception: " + ex.Message, "Auto-print C# Sample");
                return false;
            }

            //Create Proc, output, failed directories
            try
            {
                if (!Directory.Exists(szProcDir))
                {
                    if (!this.createProcDirectory())
                        return false;
                }

                if (!CheckAccesRules(szProcDir))
                    return false;

                if (!this.createLogFile("Processed directory: " + szProcDir + "\\"))
                {
                    return false;
                }

                // An empty output path is accepted. Nothing is created, and the log records the
                // output directory stored in the printer's settings instead.
                if (szOutPutDir != string.Empty)
                {
                    if (!Directory.Exists(szOutPutDir))
                    {
                        if (!this.createOutputDirectory())
                            return false;
                    }

                    if (!CheckAccesRules(szOutPutDir))
                        return false;

                    if (!this.createLogFile("Converted (Output) directory: " + Path.GetDirectoryName(szOutPutDir + "\\") + "\\"))
                    {
                        return false;
                    }
                }
                else
                {
                    Int32 iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrn);
                    // The printer's setting is logged as stored, without expanding <<NAME>>
                    // markers.
                    createLogFile("Converted (Output) directory: " + BiDevmode.GetOutputDirectory(iInstanceBD) + "\\");
                    BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                }

                if (!Directory.Exists(szFailedDir))
                {
                    if (!this.createFailedDirectory())
                        return false;
                }

                if (!CheckAccesRules(szFailedDir))
                    return false;

                if (!this.createLogFile("Failed converted directory: " + szFailedDir + "\\"))
                {
                    return false;
                }

                // Unlike the other folders, the input folder must already exist and is never
                // created.
                if (!Directory.Exists(szInputDir))
                {
                    this.createLogFile("The specified directory : " + szInputDir + "\\ is not exists.");
                    return false;
                }

                if (!CheckAccesRules(szInputDir))
                    return false;

                else if (!this.createLogFile("Input directory: " + szInputDir + "\\"))
                {                    
                    return false;
                }

                return true;

            }
            catch (Exception ex2)
            {
                MessageBox.Show("Error: CheckStartCondition: " + ex2.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);                
                return false;
            }
        }

        // Start the Windows print spooler driver page
        private void printingPreferences_Button_Click( object sender, System.EventArgs e )
        {
            // Snapshots both the printer's stored output directory and the box, each expanded,
            // before opening the dialog. The box is refreshed from the printer afterwards only if
            // the two were equal, meaning it still showed the printer's own setting. Any failure
            // is reported as a possible spooler problem.
            try
            {
                Int32 iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrn);
                string szOldOutputPath = BiDevmode.GetOutputDirectory(iInstanceBD);
                BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                // Markers are expanded on both sides, so "<<TEMP>>\x" in one and the expanded path
                // in the other still compare equal. The comparison is case-sensitive, so "C:\Out"
                // and "C:\out" count as different.
                szOldOutputPath = Environment.ExpandEnvironmentVariables(szOldOutputPath.Replace("<<", "%").Replace(">>", "%"));
                String szCurrentOutPutPath = Environment.ExpandEnvironmentVariables(output_Dir_TextBox.Text.Replace("<<", "%").Replace(">>", "%"));

                PrinterSettings ps = new PrinterSettings();
                ps.PrinterName = printer_ComboBox.Text;

                // The dialog edits and saves the printer's stored settings, which is why they are
                // read again below.
                OpenPrinterPreferencesDialog(ps);

                // Example: both "C:\out" and changed in the dialog to "C:\new" puts "C:\new" in
                // the box, while a box holding "D:\mine" is kept.
                if (szCurrentOutPutPath.Equals(szOldOutputPath))
                {
                    Int32 iInstanceBD2 = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrn);
                    string szOutputDirPath = BiDevmode.GetOutputDirectory(iInstanceBD2);
                    BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD2);
                    szOutputDirPath = Environment.ExpandEnvironmentVariables(szOutputDirPath.Replace("<<", "%").Replace(">>", "%"));
                    // Setting the text fires checkTextField, which copies the new value into
                    // szOutPutDir when all boxes are filled.
                    output_Dir_TextBox.Text = szOutputDirPath;
                }
            }
            catch
            {
                MessageBox.Show("Error loading printer settings.\nPlease check if the Print Spooler service is running.", "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Shows the driver's preferences dialog for the named printer, seeded from a loaded
        /// settings instance. The edited buffer is saved back only when DocumentProperties returns
        /// 1, the IDOK result, so cancelling leaves the stored settings unchanged.
        /// </summary>
        private void OpenPrinterPreferencesDialog( PrinterSettings printerSettings )
        {
            Int32 iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(printerSettings.PrinterName);

            IntPtr deviceMode = IntPtr.Zero;
            try
            {
                //Get the size of DEVMODE
                int sizeOfDevMode = DocumentProperties( this.Handle, IntPtr.Zero, printerSettings.PrinterName, IntPtr.Zero, (IntPtr)iInstanceBD, 0 ); 

                //Allocate the DEVMODE buffer
                deviceMode = Marshal.AllocHGlobal( sizeOfDevMode );

                //Invoke the preferences dialog - DM_OUT_BUFFER | DM_IN_PROMPT | DM_IN_BUFFER
                if( DocumentProperties( this.Handle, IntPtr.Zero, printerSettings.PrinterName, deviceMode, (IntPtr)iInstanceBD, ( 2 | 12 ) ) == 1 )
                {
                    BiDevmode.SaveBlackIceDEVMODE(printerSettings.PrinterName, (Int32)deviceMode);
                }
            }
            finally
            {
                // The instance and the unmanaged buffer are freed whether or not the dialog was
                // confirmed, and when a call above throws.
                BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);                        
                // FreeHGlobal does nothing for IntPtr.Zero, the value left if AllocHGlobal was
                // never reached.
                Marshal.FreeHGlobal(deviceMode);
            }
        }

        /// <summary>
        /// Opens the current log file through the shell helper. A missing file, for instance before
        /// the first Start has written it, only shows a message.
        /// </summary>
        private void viewLog_Button_Click(object sender, EventArgs e)
        {
            if (File.Exists(szLogFile))
            {
                StandIns.Shell.Start(szLogFile);
            }
            else
            {
                MessageBox.Show("The log file could not be found!", "Auto-print C# Sample");
            }
        }

        /// <summary>
        /// Opens the help address through the shell helper; a failure to launch is reported in a
        /// message instead of propagating.
        /// </summary>
        private void help_pictureBox_Click( object sender, EventArgs e )
        {
            try
            {
                StandIns.Shell.Start( ONLINE_HELP );
            }
            catch( Exception )
            {
                MessageBox.Show( "Error opening web page.", "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning );
            }
        }

        /// <summary>
        /// Rebuilds the profile combo for m_szActualPrn. Outside 64-bit systems, index 0 is "Use
        /// current printer settings" and the profiles follow in driver order, so a printer with two
        /// profiles gives three entries and profile i sits at index i + 1. On 64-bit systems the
        /// combo is disabled and holds one explanatory entry. Index 0 is selected either way, and
        /// an exception closes the form.
        /// </summary>
        public void setProfileList()
        {
            try
            {
                profile_ComboBox.Items.Clear();

                if (Is64Bit())
                {
                    profile_ComboBox.Enabled = false;
                    profile_ComboBox.Items.Add("32-bit samples cannot load profiles from 64-bit Printers.");
                }
                else
                {
                    profile_ComboBox.Items.Add("Use current printer settings");

                    Int32 iNumberOfProfiles = BiDevmode.GetNumberOfProfiles(m_szActualPrn);
                    // The unsigned counter and the signed count are compared as long values, so a
                    // count of zero or less adds nothing.
                    for (UInt32 i = 0; i < iNumberOfProfiles; i++)
                    {
                        String szProfileName = BiDevmode.GetProfileName(m_szActualPrn, i);
                        profile_ComboBox.Items.Add(szProfileName);
                    }
                }

                if (profile_ComboBox.Items.Count > 0)
                {
                    profile_ComboBox.SelectedIndex = 0;
                }

                
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Set ProfileList: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
            }
        }

        /// <summary>
        /// With backup false and a real profile chosen (index above 0), it stores the printer's
        /// current settings as a temporary profile, then applies and saves the chosen profile;
        /// index 0 changes nothing. With backup true, it applies the temporary profile, deletes it
        /// and saves, returning the printer to the settings captured by the earlier call.
        /// </summary>
        public void applyProfileName(Boolean backup)
        {            
            try
            {
                if (!backup)
                {                    
                    if (profile_ComboBox.SelectedIndex > 0)
                    {
                        Int32 iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrn);

                        BiDevmode.CreateProfile(m_szActualPrn, "Auto Print C# Sample TempProfile", "", iInstanceBD); 
                        BiDevmode.SaveBlackIceDEVMODE(m_szActualPrn, iInstanceBD);
                        BiDevmode.ApplyProfile(m_szActualPrn, profile_ComboBox.Text, iInstanceBD); // change to default profile setting
                        BiDevmode.SaveBlackIceDEVMODE(m_szActualPrn, iInstanceBD);

                        BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                    }
                }
                else
                {
                    Int32 iInstanceBD = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrn);

                    BiDevmode.ApplyProfile(m_szActualPrn, "Auto Print C# Sample TempProfile", iInstanceBD); // back to last settings

                    BiDevmode.DeleteProfile(m_szActualPrn, "Auto Print C# Sample TempProfile");
                    BiDevmode.SaveBlackIceDEVMODE(m_szActualPrn, iInstanceBD);
                    BiDevmode.ReleaseBlackIceDEVMODE(iInstanceBD);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Apply Profile Name: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
            }

        }

        /// <summary>
        /// All five path boxes share checkTextField, so the state of Start follows every keystroke
        /// and every programmatic assignment.
        /// </summary>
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

        private void log_File_TextBox_TextChanged(object sender, EventArgs e)
        {
            checkTextField();
        }

        /// <summary>
        /// Marks each box as filled when it holds more than two characters. With all five filled,
        /// it enables Start and View Log and copies the raw texts into the path fields, unexpanded
        /// and not made absolute. Otherwise both buttons are disabled and the fields keep their
        /// previous values. Stop is disabled in both cases.
        /// </summary>
        private void checkTextField()
        {
            try
            {
                if (input_Dir_TextBox.Text.Length > 2)
                {
                    isInputText = true;
                }else
                {
                    isInputText = false;
                }

                if (output_Dir_TextBox.Text.Length > 2)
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

                if (log_File_TextBox.Text.Length > 2)
                {
                    isLogText = true;

                }
                else
                {
                    isLogText = false;
                }

                if (isInputText && isOutputText && isProcText && isFailedText && isLogText)
                {
                    start_Button.Enabled = true;
                    viewLog_Button.Enabled = true;
                    stop_Button.Enabled = false;
              
                    szInputDir = input_Dir_TextBox.Text;
                    szOutPutDir = output_Dir_TextBox.Text;
                    szProcDir = proc_Dir_TextBox.Text;
                    szFailedDir = failed_Dir_TextBox.Text;
                    szLogFile = log_File_TextBox.Text;

                }
                else
                {
                    start_Button.Enabled = false;
                    viewLog_Button.Enabled = false;
                    stop_Button.Enabled = false;
                }
                
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Check Text Field: " + ex.Message, "Auto-print C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
            }
        }

        /// <summary>
        /// Returns false only for a 32-bit process on 32-bit Windows, where PROCESSOR_ARCHITECTURE
        /// is "x86" and PROCESSOR_ARCHITEW6432 is absent. A 32-bit process under WOW64 sees "x86"
        /// plus "AMD64" in the second variable and gets true, as does a native process reporting
        /// "AMD64". The result therefore describes the operating system.
        /// </summary>
        public bool Is64Bit()
        {
            var NETPlatform = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");
            var Wow6432 = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432");
           
            if (NETPlatform == "x86" && Wow6432 == null)
            {
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// Sequential layout with automatic character set, so the fields line up with the native
        /// printer-defaults structure that OpenPrinter takes by reference.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        private struct PRINTER_DEFAULTS
        {
            public string pDataType;
            public IntPtr pDevMode;
            public UInt32 DesiredAccess;
        }

        /// <summary>
        /// Field order follows the native level-2 printer information record, with its strings
        /// marshalled as ANSI pointers.
        /// </summary>
        struct PRINTER_INFO_2A
        {
            // Use this member to pass a pointer to the name of the server that manages the printer
            [MarshalAs(UnmanagedType.LPStr)]
            public String  pServerName;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pPrinterName;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pShareName;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pPortName;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pDriverName;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pComment;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pLocation;
            public IntPtr pDevMode;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pSepFile;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pPrintProcessor;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pDatatype;
            [MarshalAs(UnmanagedType.LPStr)]
            public String pParameters;
            public IntPtr pSecurityDescriptor;

            // Attributes flags
            public Int32 Attributes;
            public Int32 Priority;
            public Int32 DefaultPriority;
            public Int32 StartTime;
            public Int32 UntilTime;
            public Int32 Status;
            public Int32 cJobs;
            public Int32 AveragePPM;
        };
    }
}
