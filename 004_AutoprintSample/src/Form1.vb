' Drives a folder-watching conversion sample from one form. Load reads saved settings from an ini
' file, fills the printer list with printers that BiAutoPrint accepts, and loads that printer's
' output directory and profiles through the BiDevmode object. Start expands and validates each
' folder and the log file, then hands the paths to a BiThreads worker on its own thread. The
' worker and the UI share the thStop flag and report back through createLogFile and updateStatus,
' which marshal onto the UI thread. Closing writes the settings back to the ini, waits for the
' worker to end, then uninitializes BiAutoPrint.
Imports System
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO
Imports System.Diagnostics
Imports System.Text
Imports System.Drawing.Printing

''' <summary>
''' Summary description for Form1.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Shown by the About box and written as the first log line of CheckStartCondition.
    ''' </summary>
    Public Const VERSION_STR As String = "14.8.2.376"
    Public Const COPYYEAR As String = "2017"

#Region "Declaration"
    'Add a global constant for WM_DEVMODECHANGE
    Private Const WM_DEVMODECHANGE As Integer = &H1B

    'Global DEVMODE object
    Dim BiDevmode As BLACKICEDEVMODELib.BlackIceDEVMODE
    ''' <summary>
    ''' Both COM objects are created in the constructor, before Load runs. Every printer, profile
    ''' and output-directory call in this form goes through one of them.
    ''' </summary>
    Dim BiAutoPrint As BIAUTOPRINTLib.BiAutoPrint
    Private m_bSaveAsWasEnabled As Boolean
    ''' <summary>
    ''' Name of the printer that every BiAutoPrint and BiDevmode call targets. Load sets it from the
    ''' ini or the default printer, and it is overwritten whenever the printer combo selection
    ''' changes.
    ''' </summary>
    Private m_szActualPrinter As String

    ''' <summary>
    ''' Load picks this path from one of two places, but FormClosing always resets it to the
    ''' ApplicationData copy before writing, so saved settings always land there.
    ''' </summary>
    Private m_szIniFile As String

    ''' <summary>
    ''' Filled by Main with the process arguments before the form is shown.
    ''' </summary>
    Public m_CommandLine As String()
    ''' <summary>
    ''' When True, the input-folder button also sends its path errors to the log file, not just to a
    ''' message box.
    ''' </summary>
    Private m_bUsedLog As Boolean = False
    Private m_strParams() As String


    ''' <summary>
    ''' Working copies of the paths the worker receives. Browse buttons store DirectoryInfo.FullName
    ''' here, checkTextField copies raw text box values, and Start expands environment variables in
    ''' them in place.
    ''' </summary>
    Private szProcDir As String = String.Empty
    Private szOutPutDir As String = String.Empty
    Private szFailedDir As String = String.Empty
    Private szLogDir As String = String.Empty
    Private szLogFile As String = String.Empty
    Private szInputDir As String = String.Empty
    ''' <summary>
    ''' Cleared only when BiAutoPrint fails to initialize, so FormClosing skips both ini writes and
    ''' BIAPUnInitialize in that case.
    ''' </summary>
    Private initializeOk As Boolean = True
    ''' <summary>
    ''' Each flag records whether its text box holds more than two characters; checkTextField needs
    ''' all five True to enable Start.
    ''' </summary>
    Private isInputText As Boolean = False
    Private isOutputText As Boolean = False
    Private isProcText As Boolean = False
    Private isFailedText As Boolean = False
    Private isLogText As Boolean = False

    ''' <summary>
    ''' Worker state object built on each Start. The UI sets its th* path fields before the thread
    ''' starts and sets thStop to ask it to finish.
    ''' </summary>
    Private BiThread As BiThreads
    ''' <summary>
    ''' Kept so FormClosing can tell whether a run is still active and wait for it.
    ''' </summary>
    Private workerThread As Thread

#End Region

#Region "Win32 API declarations"

    ''' <summary>
    ''' Sequential layout, so the fields marshal in declaration order. Each pointer member is a
    ''' 4-byte Integer, which matches the native layout only in a 32-bit process.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class PRINTER_INFO_2
        Public pServerName As Integer
        Public pPrinterName As Integer
        Public pShareName As Integer
        Public pPortName As Integer
        Public pDriverName As Integer
        Public pComment As Integer
        Public pLocation As Integer

        Public pDevMode As Integer
        Public pSepFile As Integer
        Public pPrintProcessor As Integer
        Public pDatatype As Integer
        Public pParameters As Integer
        Public pSecurityDescriptor As Integer
        Public Attributes As Integer
        Public Priority As Integer
        Public DefaultPriority As Integer
        Public StartTime As Integer
        Public UntilTime As Integer
        Public Status As Integer
        Public cJobs As Integer
        Public AveragePPM As Integer
    End Class

    ''' <summary>
    ''' A class with sequential layout passed ByVal marshals as a pointer to this block.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class PrinterDefaults
        Public pDataType As Integer
        Public pDevMode As Integer
        Public permissions As Integer
    End Class

#End Region

#Region "Imports"
    ''' <summary>
    ''' Returns the number of characters copied, not counting the terminator, or 0 when the key is
    ''' missing and the default is empty. Strings marshal as ANSI.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias _
    "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
      ByVal lpKeyName As String, ByVal lpDefault As String, _
      ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer,
      ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ANSI counterpart used by FormClosing; it creates the section and key when they are absent.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "kernel32" Alias _
        "WritePrivateProfileStringA" (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, ByVal lpKeyValue As String, _
        ByVal lpFileName As String) As Integer

    Declare Function CreateDCA Lib "gdi32.dll" (ByVal lpszDriver As String, ByVal lpszDevice As String, _
        ByVal lpszOutput As String, ByVal lpInitData As IntPtr) As IntPtr
    Declare Function DeleteDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean
    ''' <summary>
    ''' Wide-character entry point. With a zero output pointer and fMode 0 it returns the DEVMODE
    ''' size in bytes; OpenPrinterPropertiesDialog uses it that way before showing the dialog.
    ''' </summary>
    Declare Function DocumentPropertiesW Lib "winspool.drv" (ByVal hwnd As IntPtr, ByVal hPrinter As IntPtr, _
    <MarshalAs(UnmanagedType.LPWStr)> ByVal pDeviceName As String, ByVal pDevModeOutput As IntPtr, _
    ByVal pDevModeInput As IntPtr, ByVal fMode As Int32) As Int32

    ''' <summary>
    ''' Auto picks the Unicode or ANSI entry point to match the platform's string marshalling.
    ''' </summary>
    Declare Auto Function OpenPrinter Lib "winspool.drv" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As PrinterDefaults) As Integer
    Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Integer
    Declare Auto Function GetPrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr, ByVal Level As Integer, _
         ByVal pPrinter As IntPtr, ByVal cbBuf As Integer, ByRef pcbNeeded As Integer) As Boolean

#End Region

#Region "Class Global Constants"
    ' access rights
    Private Const PRINTER_ACCESS_USE As Integer = &H8

#End Region

    ''' <summary>
    ''' A failure to create either COM object ends the process with exit code 1 through
    ''' Environment.Exit, so the form is never shown without both objects.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Try
            BiAutoPrint = New BIAUTOPRINTLib.BiAutoPrint()
        Catch
            MessageBox.Show("The BiAutoPrint SDK ActiveX Control 32-bit is not registered on computer.", "AutoPrint VB.NET Sample", _
                MessageBoxButtons.OK, MessageBoxIcon.[Error])
            Environment.Exit(1)
        End Try
        Try
            BiDevmode = New BLACKICEDEVMODELib.BlackIceDEVMODE()
        Catch
            MessageBox.Show("The BlackIceDEVMODE ActiveX Control 32-bit is not registered on computer.", "AutoPrint VB.NET Sample", _
                MessageBoxButtons.OK, MessageBoxIcon.[Error])
            Environment.Exit(1)
        End Try
    End Sub

#Region "Normal User Code"
    Private Sub menuItem4_Click(sender As Object, e As EventArgs) Handles menuItem4.Click, MenuItem2.Click
        Dim frm As New AboutForm()
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Loads state in a fixed order: BiAutoPrint init, ini location, printer, the folder and log
    ''' paths, profile list, then tooltips. Selecting the printer fires SelectedIndexChanged, which
    ''' fills the output box from the printer, and the ini value read afterwards replaces it. Early
    ''' returns after the printer checks leave the form open with the later settings unread.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A capacity of 259 lets GetPrivateProfileString copy at most 258 characters plus the
        ' terminator; a longer ini value is cut to 258.
        Dim RetVal As New StringBuilder(259)
        Dim PrinterName As String = ""
        Dim RetChars As Integer
        Try
            ' On failure initializeOk is cleared, so FormClosing neither calls BIAPUnInitialize
            ' nor saves settings.
            If Not BiAutoPrint.BIAPInitialize() Then

                Dim szErrorStr As String = BiAutoPrint.BIAPGetErrorString(BiAutoPrint.BIAPLastError)

                MessageBox.Show("Error initializing BiAutoPrint32.ocx." + vbCrLf + szErrorStr, "Auto-print VB.NET Sample", _
                     MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                initializeOk = False
                Close()
                Return
            End If
        Catch ex As Exception

            initializeOk = False
            MessageBox.Show("The sample cannot find the BiAutoPrint32.dll. Please make sure that the file name is BiAutoPrint32.dll and it’s located in the sample executable file’s directory.", "Auto-print VB.NET Sample", _
                                  MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Return
        End Try

        Try
            Dim installedPrinter As String

            ' Check the Name of The ini File 
            If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Auto-print SDK\Auto Print VB.NET Sample.ini") = True Then
                ' An ApplicationData copy, written by FormClosing, wins over an ini next to the
                ' executable, so the executable's copy is read only until the first clean close.
                m_szIniFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Auto-print SDK\Auto Print VB.NET Sample.ini"
            Else
                m_szIniFile = Application.StartupPath + "\Auto Print VB.NET Sample.ini"
            End If

            ' Find printer name from the ini

            Dim SectionName As String = "Printer Settings"
            Dim KeyName As String = "Printer Name"
            Dim DefaultValue As String = ""

            ' Read into RetVal; RetChars is the number of characters copied, so the Substring
            ' below keeps exactly the value and drops nothing else.
            RetChars = GetPrivateProfileString(SectionName, KeyName, _
               DefaultValue, RetVal, RetVal.Capacity, m_szIniFile)

            ' if found a record for the Printer App 
            If RetChars > 0 Then
                PrinterName = RetVal.ToString.Substring(0, RetChars)
            End If

            ' The saved name is used only if BiAutoPrint still supports it. Otherwise the system
            ' default printer is taken, and an empty default name ends Load after showing
            ' BiAutoPrint's last error string.
            If RetChars > 0 And CheckPrinter(PrinterName) Then
                m_szActualPrinter = PrinterName
            Else
                m_szActualPrinter = BiAutoPrint.BIAPGetDefaultPrinter
                If m_szActualPrinter.Length = 0 Then
                    MessageBox.Show(BiAutoPrint.BIAPGetErrorString(BiAutoPrint.BIAPLastError), "Auto-print VB.NET Sample", _
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
            End If

            ' Only installed printers that BIAPIsBlackIcePrinter accepts reach the combo, so an
            ' empty combo means no usable driver and the form closes.
            For index As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
                installedPrinter = PrinterSettings.InstalledPrinters(index)
                If (BiAutoPrint.BIAPIsBlackIcePrinter(installedPrinter)) Then
                    printer_ComboBox.Items.Add(installedPrinter)
                End If
            Next index

            If printer_ComboBox.Items.Count = 0 Then
                MessageBox.Show("No Black Ice Printer Drivers detected! Auto-print sample cannot convert documents without an installed Black Ice Printer Driver. Please install a Black Ice Printer Driver and run the sample again.", "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
                Return
            End If
            ' Setting SelectedItem or SelectedIndex raises SelectedIndexChanged, which overwrites
            ' m_szActualPrinter with the combo text. When the chosen printer is missing, item 0 is
            ' selected, and the CheckPrinter call below tests that printer instead.
            If printer_ComboBox.Items.Contains(m_szActualPrinter) Then
                printer_ComboBox.SelectedItem = m_szActualPrinter
            Else
                printer_ComboBox.SelectedIndex = 0
            End If

            If Not CheckPrinter(m_szActualPrinter) Then
                MessageBox.Show("The Auto-print can not use the [" + m_szActualPrinter + "] printer.", "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' Each AutoPrint key is read the same way. A missing key leaves both the text box and
            ' its sz field untouched, so the initial empty values remain.
            Dim RetValLog As New System.Text.StringBuilder(259)
            SectionName = "AutoPrint"
            KeyName = "logfile"
            DefaultValue = ""
            RetChars = GetPrivateProfileString(SectionName, KeyName, _
                DefaultValue, RetValLog, RetValLog.Capacity, m_szIniFile)

            ' if found a record for the Log File 
            If RetChars > 0 Then
                log_File_TextBox.Text = RetValLog.ToString.Substring(0, RetChars)

                szLogFile = log_File_TextBox.Text

            End If

            ' if found a record for the Input Directory 
            Dim RetValInput As New System.Text.StringBuilder(259)
            SectionName = "AutoPrint"
            KeyName = "Input Directory"
            DefaultValue = ""
            RetChars = GetPrivateProfileString(SectionName, KeyName, _
                DefaultValue, RetValInput, RetValInput.Capacity, m_szIniFile)

            If RetChars > 0 Then
                input_Dir_TextBox.Text = RetValInput.ToString.Substring(0, RetChars)

                szInputDir = input_Dir_TextBox.Text

            End If


            ' if found a record for the Output Directory 
            Dim RetValOutput As New System.Text.StringBuilder(259)
            SectionName = "AutoPrint"
            KeyName = "Converted Directory"
            DefaultValue = ""
            RetChars = GetPrivateProfileString(SectionName, KeyName, _
                DefaultValue, RetValOutput, RetValOutput.Capacity, m_szIniFile)

            ' Replaces the output directory that the printer selection just loaded from the driver
            ' settings.
            If RetChars > 0 Then
                output_Dir_TextBox.Text = RetValOutput.ToString.Substring(0, RetChars)
                szOutPutDir = output_Dir_TextBox.Text

            End If

            ' if found a record for the Processed Directory 

            Dim RetValProcessed As New System.Text.StringBuilder(259)
            SectionName = "AutoPrint"
            KeyName = "Processed Directory"
            DefaultValue = ""
            RetChars = GetPrivateProfileString(SectionName, KeyName, _
                DefaultValue, RetValProcessed, RetValProcessed.Capacity, m_szIniFile)

            If RetChars > 0 Then
                proc_Dir_TextBox.Text = RetValProcessed.ToString.Substring(0, RetChars)
                szProcDir = proc_Dir_TextBox.Text


            End If

            ' if found a record for the Failed Directory 

            Dim RetValFailed As New System.Text.StringBuilder(259)
            SectionName = "AutoPrint"
            KeyName = "Failed Directory"
            DefaultValue = ""
            RetChars = GetPrivateProfileString(SectionName, KeyName, _
                DefaultValue, RetValFailed, RetValFailed.Capacity, m_szIniFile)

            If RetChars > 0 Then
                failed_Dir_TextBox.Text = RetValFailed.ToString.Substring(0, RetChars)
                szFailedDir = failed_Dir_TextBox.Text

            End If
            ' Rebuilt after the printer is settled, so the saved profile name below is matched
            ' against that printer's profiles.
            setProfileList()
            ' if found a record for the Profile 
            Dim RetValProfile As New System.Text.StringBuilder(259)
            SectionName = "AutoPrint"
            KeyName = "Profile"
            DefaultValue = ""
            RetChars = GetPrivateProfileString(SectionName, KeyName, _
                DefaultValue, RetValProfile, RetValProfile.Capacity, m_szIniFile)

            If RetChars > 0 Then
                ' FindStringExact picks the first item equal to the saved text, ignoring case. No
                ' match falls back to item 0.
                Dim idx As Integer = profile_ComboBox.FindStringExact(RetValProfile.ToString())
                If idx > -1 Then
                    profile_ComboBox.SelectedIndex = idx
                Else
                    profile_ComboBox.SelectedIndex = 0
                End If

            End If

            Dim ToolTip1 As New ToolTip()

            ' Delays are in milliseconds: popups close after 5 s, appear after 1 s and reappear
            ' 0.1 s after moving to another control.
            ToolTip1.AutoPopDelay = 5000
            ToolTip1.InitialDelay = 1000
            ToolTip1.ReshowDelay = 100
            ToolTip1.ShowAlways = True

            ' Set up the ToolTip text for the Object.
            ToolTip1.SetToolTip(Me.printer_ComboBox, "Select the Black Ice Printer Driver to convert documents.")
            ToolTip1.SetToolTip(Me.input_Dir_Button, "Select the input folder with the documents you would like to convert.")
            ToolTip1.SetToolTip(Me.output_Dir_Button, "Select the converted (Output) folder to place the successfully converted document.")
            ToolTip1.SetToolTip(Me.proc_Dir_Button, "Select the processed folder. The converted source documents will be moved into this folder.")
            ToolTip1.SetToolTip(Me.failed_Dir_Button, "Select the Failed folder. The files which cannot be converted will be moved into this directory.")
            ToolTip1.SetToolTip(Me.log_File_Button, "Specify the log file with full path. The sample logs every printed filename with path, printing date/time, elapsing time and every occurring warnings and errors during the printing.")
            ToolTip1.SetToolTip(Me.start_Button, "Start the conversion.")
            ToolTip1.SetToolTip(Me.stop_Button, "Stop the conversion.")
            ToolTip1.SetToolTip(Me.converted_Count_Label, "Successfully converted documents.")
            ToolTip1.SetToolTip(Me.failed_Converted_Count_Label, "Documents cannot be converted.")
            ' enable start button
            If input_Dir_TextBox.Text.Length > 2 And output_Dir_TextBox.Text.Length > 2 And _
                failed_Dir_TextBox.Text.Length > 2 And proc_Dir_TextBox.Text.Length > 2 And log_File_TextBox.Text.Length > 2 Then
                ' The same five-field rule as checkTextField. The TextChanged events fired above
                ' have already applied it, so this only confirms the result.
                start_Button.Enabled = True
                viewLog_Button.Enabled = True

            End If
        Catch ex As Exception
            MessageBox.Show("Error: Load form: " + ex.Message, "Auto-print VB.NET Sample", _
                      MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Return
        End Try
    End Sub


    ''' <summary>
    ''' Thin wrapper so Load can test both the ini printer and the final selection with one call.
    ''' </summary>
    Private Function CheckPrinter(PrinterName As String) As Boolean
        Return BiAutoPrint.BIAPIsSupportedPrinter(PrinterName)
    End Function

    ''' <summary>
    ''' Keeps m_szActualPrinter, the output box and the profile list in step with the combo. A
    ''' printer that BiAutoPrint rejects clears and disables the profile list instead. Any exception
    ''' closes the form.
    ''' </summary>
    Private Sub printer_ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles printer_ComboBox.SelectedIndexChanged
        Try
            Dim PrinterProfileHandleTEMP As Integer
            m_szActualPrinter = Me.printer_ComboBox.Text

            If BiAutoPrint.BIAPIsSupportedPrinter(m_szActualPrinter) Then
                ' The handle is loaded, read twice and released within this block, so no DEVMODE
                ' handle outlives the event.
                PrinterProfileHandleTEMP = BiDevmode.LoadBlackIceDEVMODE(Me.m_szActualPrinter)
                Me.output_Dir_TextBox.Text = BiDevmode.GetOutputDirectory(PrinterProfileHandleTEMP)
                szOutPutDir = BiDevmode.GetOutputDirectory(PrinterProfileHandleTEMP)
                BiDevmode.ReleaseBlackIceDEVMODE(PrinterProfileHandleTEMP)
                profile_ComboBox.Enabled = True
                setProfileList()
            Else
                MessageBox.Show("The selected Black Ice Printer cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required. The Auto-print SDK Release version can be used with any Black Ice Printer Driver.", "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                profile_ComboBox.Items.Clear()
                profile_ComboBox.Enabled = False

            End If
        Catch objException As Exception
            MessageBox.Show("Error: Select Printer: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Entry point. ShowDialog runs the form's message loop modally, so Main returns only after the
    ''' form has closed.
    ''' </summary>
    <STAThread()> _
    Overloads Shared Sub Main(CmdArgs As String())
        Dim isnew As Boolean = False
        ' A named system-wide mutex; isnew is False when another process already created it, and
        ' this instance then exits without showing the form.
        Dim Mutvar As New Mutex(False, "AUTOPRINT_VBNET_MUTEX", isnew)
        If Not isnew Then
            MessageBox.Show("The Auto-print sample is already running.", "Auto-print VB.NET Sample", _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Application.EnableVisualStyles()
        Dim myForm = New Autoprint_Sample.Form1
        myForm.m_CommandLine = CmdArgs
        myForm.ShowDialog()
        ' Keeps the mutex reachable until the form has closed, so a second launch during the
        ' session still sees it as existing.
        GC.KeepAlive(Mutvar)

    End Sub

    ''' <summary>
    ''' Picking an input folder also derives the other paths from it. For C:\In the processed folder
    ''' becomes C:\In\Processed, the failed folder C:\In\Failed, and the log C:\In\Auto-print VB.NET
    ''' Sample logfile.txt.
    ''' </summary>
    Private Sub input_Dir_Button_Click(sender As Object, e As EventArgs) Handles input_Dir_Button.Click
        Try
            Dim objFolderBrowserDialog As New FolderBrowserDialog()
            objFolderBrowserDialog.SelectedPath = input_Dir_TextBox.Text
            If objFolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                ' The folder must pass the write and read ACL checks before any text box changes;
                ' a rejected folder leaves all fields as they were.
                If CheckAccesRules(objFolderBrowserDialog.SelectedPath) Then
                    input_Dir_TextBox.Text = objFolderBrowserDialog.SelectedPath
                    ' Each text assignment raises TextChanged and checkTextField, which may copy
                    ' raw text into the sz fields. The FullName assignments below run later and
                    ' win.
                    proc_Dir_TextBox.Text = input_Dir_TextBox.Text & "\Processed"
                    failed_Dir_TextBox.Text = input_Dir_TextBox.Text & "\Failed"
                    log_File_TextBox.Text = Path.Combine(input_Dir_TextBox.Text, "Auto-print VB.NET Sample logfile.txt")
                    Try
                        ' DirectoryInfo needs no existing folder, so the Processed and Failed
                        ' subfolders may be missing; CheckStartCondition creates them at Start.
                        Dim directoryInput As DirectoryInfo = New DirectoryInfo(input_Dir_TextBox.Text)
                        szInputDir = directoryInput.FullName
                        szLogFile = log_File_TextBox.Text

                        Dim directoryProc As DirectoryInfo = New DirectoryInfo(proc_Dir_TextBox.Text)
                        szProcDir = directoryProc.FullName
                        Dim directoryFailed As DirectoryInfo = New DirectoryInfo(failed_Dir_TextBox.Text)
                        szFailedDir = directoryFailed.FullName
                        start_Button.Enabled = True
                        viewLog_Button.Enabled = True
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Auto-print VB.NET Sample", _
                  MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        ' m_bUsedLog decides whether the DirectoryInfo error also goes to the log
                        ' file.
                        If m_bUsedLog = True Then
                            createLogFile(ex.Message)
                        End If
                    End Try
                End If
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Input folder browse button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for the failed, processed and output folders: the dialog starts at the current
    ''' text, and only a folder that passes CheckAccesRules updates the text box and the sz field.
    ''' </summary>
    Private Sub failed_Dir_Button_Click(sender As Object, e As EventArgs) Handles failed_Dir_Button.Click
        Try
            Dim objFolderBrowserDialog As New FolderBrowserDialog()
            objFolderBrowserDialog.SelectedPath = failed_Dir_TextBox.Text
            If objFolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                If CheckAccesRules(objFolderBrowserDialog.SelectedPath) Then
                    failed_Dir_TextBox.Text = objFolderBrowserDialog.SelectedPath
                    Dim directoryfailed As DirectoryInfo = New DirectoryInfo(failed_Dir_TextBox.Text)
                    szFailedDir = directoryfailed.FullName

                End If
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Failed folder browse button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub proc_Dir_Button_Click(sender As Object, e As EventArgs) Handles proc_Dir_Button.Click
        Try
            Dim objFolderBrowserDialog As New FolderBrowserDialog()
            objFolderBrowserDialog.SelectedPath = proc_Dir_TextBox.Text
            If objFolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                If CheckAccesRules(objFolderBrowserDialog.SelectedPath) Then
                    proc_Dir_TextBox.Text = objFolderBrowserDialog.SelectedPath
                    Dim directoryproc As DirectoryInfo = New DirectoryInfo(proc_Dir_TextBox.Text)
                    szProcDir = directoryproc.FullName

                End If
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Processed folder browse button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub output_Dir_Button_Click(sender As Object, e As EventArgs) Handles output_Dir_Button.Click
        Try
            Dim objFolderBrowserDialog As New FolderBrowserDialog()
            objFolderBrowserDialog.SelectedPath = output_Dir_TextBox.Text
            If objFolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                If CheckAccesRules(objFolderBrowserDialog.SelectedPath) Then
                    output_Dir_TextBox.Text = objFolderBrowserDialog.SelectedPath
                    Dim directoryOutput As DirectoryInfo = New DirectoryInfo(output_Dir_TextBox.Text)
                    szOutPutDir = directoryOutput.FullName

                End If
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Converted (Output) folder browse button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Only the log file's folder is ACL-checked, because the file may not exist yet.
    ''' </summary>
    Private Sub log_File_Button_Click(sender As Object, e As EventArgs) Handles log_File_Button.Click
        Dim objSaveFileDialog As New SaveFileDialog()

        ' An empty or invalid text box can make the path helpers throw; the empty Catch lets the
        ' dialog open with its defaults instead of failing.
        Try
            objSaveFileDialog.Filter = "Log Files (*.log;*.txt)|*.log;*.txt"
            objSaveFileDialog.DefaultExt = "txt"
            objSaveFileDialog.InitialDirectory = Path.GetDirectoryName(log_File_TextBox.Text)
            objSaveFileDialog.FileName = Path.GetFileName(log_File_TextBox.Text)
            objSaveFileDialog.RestoreDirectory = True
        Catch

        End Try

        Try
            If objSaveFileDialog.ShowDialog() = DialogResult.OK Then
                ' GetDirectoryName of the chosen file gives the folder that CheckAccesRules tests.
                If CheckAccesRules(Path.GetDirectoryName(objSaveFileDialog.FileName)) Then
                    log_File_TextBox.Text = objSaveFileDialog.FileName
                    szLogDir = Path.GetDirectoryName(log_File_TextBox.Text)
                    szLogFile = log_File_TextBox.Text
                End If
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Log file browse button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Expands the paths, validates everything through CheckStartCondition, starts the worker, and
    ''' locks every setting control until updateStatus unlocks them. A failed check leaves the
    ''' controls as they were.
    ''' </summary>
    Private Sub start_Button_Click(sender As Object, e As EventArgs) Handles start_Button.Click
        Try

            ' Double angle brackets let environment variables be written without percent signs.
            ' For example, <<TEMP>>\Out becomes %TEMP%\Out, and ExpandEnvironmentVariables then
            ' gives the full temp path followed by \Out.
            szOutPutDir = Environment.ExpandEnvironmentVariables(szOutPutDir.Replace("<<", "%").Replace(">>", "%"))
            szInputDir = Environment.ExpandEnvironmentVariables(szInputDir.Replace("<<", "%").Replace(">>", "%"))
            szProcDir = Environment.ExpandEnvironmentVariables(szProcDir.Replace("<<", "%").Replace(">>", "%"))
            szFailedDir = Environment.ExpandEnvironmentVariables(szFailedDir.Replace("<<", "%").Replace(">>", "%"))

            ' Can create the log, processed, failed and output folders, and writes the first log
            ' lines, before the worker exists.
            If CheckStartCondition() Then

                ' All th* fields and thStop are set before Start, so the worker never sees an
                ' unset path.
                BiThread = New BiThreads(Me)
                BiThread.thInput = szInputDir
                ' Appending a backslash and taking the directory name yields a path without a
                ' trailing separator. For example, C:\Out becomes C:\Out\ and then C:\Out again.
                BiThread.thOutput = System.IO.Path.GetDirectoryName(szOutPutDir + "\")
                BiThread.thFailed = szFailedDir
                BiThread.thProc = szProcDir
                BiThread.thPrinter = m_szActualPrinter
                BiThread.thLog = szLogFile
                workerThread = New Thread(New ThreadStart(AddressOf BiThread.runThread))
                BiThread.thStop = False
                workerThread.Start()
                ' start button
                start_Button.Enabled = False
                ' stop button
                stop_Button.Enabled = True
                ' component 
                printer_ComboBox.Enabled = False

                ' Same controls that updateStatus toggles; both lists need to change together when
                ' a control is added.
                printingPreferences_Button.Enabled = False
                input_Dir_TextBox.Enabled = False
                input_Dir_Button.Enabled = False
                output_Dir_Button.Enabled = False
                output_Dir_TextBox.Enabled = False
                proc_Dir_Button.Enabled = False
                proc_Dir_TextBox.Enabled = False
                failed_Dir_Button.Enabled = False
                failed_Dir_TextBox.Enabled = False
                log_File_Button.Enabled = False
                log_File_TextBox.Enabled = False
                profile_ComboBox.Enabled = False

            End If

        Catch objException As Exception
            MessageBox.Show("Error: Start button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Only requests a stop by setting thStop; the worker finishes on its own and reports through
    ''' updateStatus. Disabling the button first makes repeat clicks, including the one from
    ''' FormClosing, do nothing.
    ''' </summary>
    Private Sub stop_Button_Click(sender As Object, e As EventArgs) Handles stop_Button.Click
        Try
            If Not IsNothing(BiThread) And stop_Button.Enabled = True Then
                stop_Button.Enabled = False
                stop_Button.Text = "Stopping"
                createLogFile("Printing stopping...")
                BiThread.thStop = True

            End If
        Catch objException As Exception
            MessageBox.Show("Error: Stop button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one timestamped line to the results box and to the log file. It returns False only
    ''' when the file write throws, and callers such as CheckStartCondition then refuse to start. An
    ''' empty szLogFile means on-screen logging only.
    ''' </summary>
    Public Function createLogFile(log As String) As Boolean
        Dim dttm As String
        ' Month/day/two-digit year with 24-hour time, followed by a comma and a space, e.g.
        ' 01/02/03 13:04:05, then the message.
        dttm = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", "


        ' Called from the worker thread too, so the call is marshalled to the UI thread. Invoke
        ' waits until it finishes and hands back the inner result.
        If result_RichTextBox.InvokeRequired Then
            ' Invoke returns Object, and the Boolean result from the UI-thread call is converted
            ' back when it is returned here.
            Return result_RichTextBox.Invoke(New createLogFileInvoker(AddressOf createLogFile), New Object() {log})
        Else

            ' The newline is appended after scrolling, so each entry begins on a fresh line.
            result_RichTextBox.AppendText(dttm + log)
            result_RichTextBox.ScrollToCaret()
            result_RichTextBox.AppendText(Environment.NewLine)

            Try

                ' WriteAllText creates the file on the first write and AppendAllText adds later
                ' lines; both put the same text on disk.
                If szLogFile <> "" Then
                    If Not File.Exists(szLogFile) Then
                        File.WriteAllText(szLogFile, dttm + log + Environment.NewLine)
                    Else
                        File.AppendAllText(szLogFile, dttm + log + Environment.NewLine
                        )
                    End If
                End If

            Catch objException As Exception
                ' The failure is shown and reported as False; the on-screen line has already been
                ' written at this point.
                MessageBox.Show("Log file error: " + objException.Message, "Auto-print VB.NET Sample", _
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Called from the worker, so it re-enters itself on the UI thread and returns. threadStatus
    ''' True means a run is active: the counters update, the settings lock and Stop is enabled.
    ''' False restores the idle state.
    ''' </summary>
    Public Sub updateStatus(convCount As Integer, failedCount As Integer, threadStatus As Boolean)
        If InvokeRequired Then
            Invoke(New updateStatusInvoker(AddressOf updateStatus), New Object() {convCount, failedCount, threadStatus})
            Exit Sub
        End If

        converted_Count_Label.Text = convCount.ToString()
        failed_Converted_Count_Label.Text = failedCount.ToString()

        ' The Stop caption resets here because stop_Button_Click changed it to Stopping.
        If threadStatus Then
            start_Button.Enabled = False

            printer_ComboBox.Enabled = False
            printingPreferences_Button.Enabled = False
            input_Dir_Button.Enabled = False
            input_Dir_TextBox.Enabled = False
            output_Dir_Button.Enabled = False
            output_Dir_TextBox.Enabled = False
            proc_Dir_Button.Enabled = False
            proc_Dir_TextBox.Enabled = False
            failed_Dir_Button.Enabled = False
            failed_Dir_TextBox.Enabled = False
            log_File_Button.Enabled = False
            log_File_TextBox.Enabled = False
            profile_ComboBox.Enabled = False
            stop_Button.Text = "Stop"
            stop_Button.Enabled = True
        Else
            start_Button.Enabled = True
            printer_ComboBox.Enabled = True
            printingPreferences_Button.Enabled = True
            input_Dir_Button.Enabled = True
            input_Dir_TextBox.Enabled = True
            output_Dir_Button.Enabled = True
            output_Dir_TextBox.Enabled = True
            proc_Dir_Button.Enabled = True
            proc_Dir_TextBox.Enabled = True
            failed_Dir_Button.Enabled = True
            failed_Dir_TextBox.Enabled = True
            log_File_Button.Enabled = True
            log_File_TextBox.Enabled = True
            ' Under a 32-bit process on 64-bit Windows the profile list stays disabled, matching
            ' setProfileList.
            If Is64Bit() = False Then
                profile_ComboBox.Enabled = True
            End If
            stop_Button.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the folder already exists. Otherwise it creates the folder, and nested
    ''' levels are created too. It then replaces szProcDir with the absolute FullName, so a relative
    ''' path resolves against the current directory. A failure is shown, logged and reported as
    ''' False.
    ''' </summary>
    Public Function createProcDirectory() As Boolean
        If Not System.IO.Directory.Exists(szProcDir) Then
            Try

                Dim directoryproc As DirectoryInfo = Directory.CreateDirectory(szProcDir)
                szProcDir = directoryproc.FullName
                createLogFile("Successfully created Processed directory: " & szProcDir & "\")
                Return True
            Catch objException As Exception
                MessageBox.Show("Created Processed directory exception: " + objException.Message, "Auto-print VB.NET Sample", _
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                createLogFile("Created Processed directory exception: " + objException.Message)
                Return False
            End Try
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same contract as createProcDirectory, for szFailedDir.
    ''' </summary>
    Public Function createFailedDirectory() As Boolean
        If Not System.IO.Directory.Exists(szFailedDir) Then
            Try

                Dim directoryFailed As DirectoryInfo = Directory.CreateDirectory(szFailedDir)
                szFailedDir = directoryFailed.FullName
                createLogFile("Successfully created Failed directory: " & szFailedDir & "\")
                Return True
            Catch objException As Exception
                MessageBox.Show("Created Failed directory exception: " + objException.Message, "Auto-print VB.NET Sample", _
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                createLogFile("Created Failed directory exception: " + objException.Message)
                Return False
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same contract for szOutPutDir; its error box has no icon.
    ''' </summary>
    Public Function createOutputDirectory() As Boolean
        If Not System.IO.Directory.Exists(szOutPutDir) Then
            Try

                Dim directoryOutput As DirectoryInfo = Directory.CreateDirectory(szOutPutDir)
                szOutPutDir = directoryOutput.FullName
                createLogFile("Successfully created Converted (Output) directory: " & szOutPutDir & "\")
                Return True
            Catch objException As Exception
                MessageBox.Show("Created Converted (Output) directory exception: " + objException.Message, "Auto-print VB.NET Sample")
                createLogFile("Created Converted (Output) directory exception: " + objException.Message)
                Return False
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Creates the folder part of szLogFile and records it in szLogDir. The success line is written
    ''' after the folder exists, so createLogFile can then create the file inside it.
    ''' </summary>
    Public Function createLogDirectory() As Boolean
        ' For a bare name such as log.txt the folder part is empty, Directory.Exists returns
        ' False, and CreateDirectory throws. The result is False.
        If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(szLogFile)) Then
            Try

                Dim directoryLog As DirectoryInfo = Directory.CreateDirectory(System.IO.Path.GetDirectoryName(szLogFile))
                szLogDir = directoryLog.FullName
                createLogFile("Successfully created Log directory: " & Path.GetDirectoryName(szLogFile) & "\")
                Return True
            Catch objException As Exception
                MessageBox.Show("Created Converted Log directory exception: " + objException.Message, "Auto-print VB.NET Sample")
                createLogFile("Created Converted Log directory exception: " + objException.Message)
                Return False
            End Try
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Two passes over the directory's ACL, first for write and then for read. Each counts rules
    ''' for any SecurityIdentifier, not only the current user's. A right is granted only when some
    ''' Allow rule holds it and no Deny rule holds it, and every failure shows a message and logs
    ''' it.
    ''' </summary>
    Private Function CheckAccesRules(szPath As String) As Boolean
        Dim canWrite = False
        Dim writeDenied = False
        Try
            ' A Nothing result stops the check with False and no message.
            Dim directorySecurity = StandIns.DirectoryAccess.GetAccessControl(szPath)

            ' get access rules where the identity being specified is of type SecurityIdentifier
            If directorySecurity Is Nothing Then

                Return False
            End If

            ' True, True includes both explicit and inherited rules, with identities given as
            ' SecurityIdentifier.
            Dim rules = directorySecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            If rules Is Nothing Then
                Return False
            End If
            For Each rule As System.Security.AccessControl.FileSystemAccessRule In rules
                ' FileSystemRights.Write combines several bits, so a rule counts only when it
                ' holds all of them. A rule such as FullControl qualifies; one granting only
                ' AppendData does not.
                If (rule.FileSystemRights And FileSystemRights.Write) = FileSystemRights.Write Then

                    If rule.AccessControlType = AccessControlType.Allow Then

                        canWrite = True

                    ElseIf rule.AccessControlType = AccessControlType.Deny Then

                        writeDenied = True

                    End If

                End If
            Next

            ' Any single Deny rule carrying the full Write bits rejects the folder, even when an
            ' Allow rule grants write.
            If Not canWrite OrElse writeDenied Then

                MessageBox.Show("The specified directory " + szPath + "\ is not accessible for this user. Please contact the system administrator.", "Auto-print C# Sample - Inaccessible folder.", MessageBoxButtons.OK, _
                      MessageBoxIcon.Exclamation)
                createLogFile("The specified directory " + szPath + "\ is not accessible for this user. Please contact the system administrator.")
                Return False
            End If
            ' The read pass fetches the ACL again and applies the same rule to the combined Read
            ' bits.
            Dim canRead = False
            Dim readDenied = False
            Dim directorySecurity2 = StandIns.DirectoryAccess.GetAccessControl(szPath)

            ' get access rules where the identity being specified is of type SecurityIdentifier
            If directorySecurity2 Is Nothing Then

                Return False
            End If

            Dim rules2 = directorySecurity2.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            If rules2 Is Nothing Then
                Return False
            End If
            For Each rule As System.Security.AccessControl.FileSystemAccessRule In rules2
                If (rule.FileSystemRights And FileSystemRights.Read) = FileSystemRights.Read Then
                    If rule.AccessControlType = AccessControlType.Allow Then

                        canRead = True

                    ElseIf rule.AccessControlType = AccessControlType.Deny Then

                        readDenied = True

                    End If

                End If
            Next
            If Not canRead OrElse readDenied Then

                MessageBox.Show("The specified directory " + szPath + "\ is not accessible for this user. Please contact the system administrator.", "Auto-print VB.NET Sample - Inaccessible folder.", MessageBoxButtons.OK, _
                      MessageBoxIcon.Exclamation)
                createLogFile("The specified directory " + szPath + "\ is not accessible for this user. Please contact the system administrator.")
                Return False
            End If
            Return True

        Catch objException As Exception
            ' Any exception, for example a missing folder, ends up here and is reported as an
            ' inaccessible folder.
            MessageBox.Show("The specified directory " + szPath + "\ is not accessible for this user. Please contact the system administrator.", "Auto-print VB.NET Sample - Inaccessible folder.", MessageBoxButtons.OK, _
                      MessageBoxIcon.Exclamation)
            createLogFile("The specified directory " + szPath + "\ is not accessible for this user. Please contact the system administrator.")
            Return False
        End Try
    End Function

    'End ACL check

    Private Function CheckStartCondition() As Boolean
        ' Checks in order: printer, log file, processed, failed, output, then input folder. Each
        ' may create its folder, must pass CheckAccesRules, and is logged. The first failure
        ' returns False, so later folders are not touched. The input folder is never created.
        If Not BiAutoPrint.BIAPIsSupportedPrinter(m_szActualPrinter) Then
            MessageBox.Show("The selected Black Ice Printer cannot be used with Auto-print SDK Demo. For using the Auto-print SDK Demo, Black Ice Printer Driver version 14.16 or higher is required. The Auto-print SDK Release version can be used with any Black Ice Printer Driver.", "Auto-print VB.NET Sample", _
                MessageBoxButtons.OK, MessageBoxIcon.Information)

            Return False
        End If

        Try
            ' This local hides the field of the same name. createLogDirectory and the log file
            ' button set the field.
            Dim szLogDir As String

            ' The log path is re-read from the text box and expanded here, so edits typed since
            ' the last browse take effect.
            szLogFile = Environment.ExpandEnvironmentVariables(log_File_TextBox.Text.Replace("<<", "%").Replace(">>", "%"))
            szLogDir = System.IO.Path.GetDirectoryName(szLogFile)

            ' createLogDirectory returns False when the folder cannot be made, so the run does not
            ' start.
            If Not System.IO.Directory.Exists(szLogDir) Then
                If Not createLogDirectory() Then
                    Return False
                End If
            End If

            If Not CheckAccesRules(szLogDir) Then
                Return False
            End If

            Dim szFileName As String
            Dim szExt As String

            szFileName = Path.GetFileName(szLogFile)
            szExt = Path.GetExtension(szLogFile)

            ' A path ending in a separator has an empty file name. That error, like the extension
            ' one below, goes only to the results box and not to the log file.
            If Not szFileName.Length >= 1 Then
                MessageBox.Show("The specified log file is not valid.", "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                Dim dttm As String
                dttm = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", "

                result_RichTextBox.AppendText(dttm + "The specified log file is not valid.")
                result_RichTextBox.ScrollToCaret()
                result_RichTextBox.AppendText(Environment.NewLine)

                Return False
            End If

            ' The comparison is ordinal and case-sensitive, so log.txt passes while log.TXT and
            ' log.log are rejected.
            If Not szExt.Equals(".txt") Then
                MessageBox.Show("The specified log file extension is incorrect, please use txt extension.", "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                Dim dttm As String
                dttm = DateTime.Now.ToString("MM/dd/yy HH:mm:ss") + ", "

                result_RichTextBox.AppendText(dttm + "The specified log file extension is incorrect, please use txt extension.")
                result_RichTextBox.ScrollToCaret()
                result_RichTextBox.AppendText(Environment.NewLine)

                Return False
            End If


            ' The first write also creates the log file. Any write failure stops the run from
            ' starting.
            If Not createLogFile("Auto-print VB.NET Sample " & VERSION_STR) Then
                Return False
            End If

            If Not createLogFile("Log file: " & szLogFile
                ) Then
                Return False
            End If

        Catch objException As Exception
            MessageBox.Show("Log file exception: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try


        Try


            If Not System.IO.Directory.Exists(szProcDir) Then
                If Not createProcDirectory() Then
                    Return False
                End If
            End If

            If Not CheckAccesRules(szProcDir) Then
                Return False
            End If


            If Not createLogFile("Processed directory: " & szProcDir & "\") Then
                Return False
            End If

            If Not System.IO.Directory.Exists(szFailedDir) Then
                If Not createFailedDirectory() Then
                    Return False
                End If
            End If

            If Not CheckAccesRules(szFailedDir) Then
                Return False
            End If

            If Not createLogFile("Failed converted directory: " & szFailedDir & "\") Then
                Return False
            End If


            ' An empty output path lets the printer's own output directory apply. In that case the
            ' printer value is only logged, and szOutPutDir stays empty for the worker.
            If Not (szOutPutDir = String.Empty) Then
                If Not System.IO.Directory.Exists(szOutPutDir) Then
                    If Not createOutputDirectory() Then
                        Return False

                    End If

                End If
                If Not CheckAccesRules(szOutPutDir) Then
                    Return False
                End If

                If Not createLogFile("Converted (Output) directory: " & System.IO.Path.GetDirectoryName(szOutPutDir + "\") + "\") Then
                    Return False
                End If

            Else
                ' The DEVMODE handle is loaded only to read the output directory for the log line
                ' and is released right after.
                Dim PrinterProfileHandleTEMP As Integer
                PrinterProfileHandleTEMP = BiDevmode.LoadBlackIceDEVMODE(Me.m_szActualPrinter)
                createLogFile("Converted (Output) directory: " & BiDevmode.GetOutputDirectory(PrinterProfileHandleTEMP) + "\")
                BiDevmode.ReleaseBlackIceDEVMODE(PrinterProfileHandleTEMP)
            End If

            ' The input folder must already exist; unlike the other folders it is not created.
            If Not System.IO.Directory.Exists(szInputDir) Then
                createLogFile("The specified directory : " & szInputDir & "\ is not exists.")
                Return False

            End If

            If Not CheckAccesRules(szInputDir) Then
                Return False
            End If

            If Not createLogFile("Input directory: " & szInputDir & "\") Then
                Return False
            End If

            Return True
        Catch objException As Exception
            MessageBox.Show("Error: CheckStartCondition: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every setting to the ApplicationData ini, creating its folder first. It then stops an
    ''' active worker and waits for it before uninitializing BiAutoPrint. With initializeOk False
    ''' the whole method does nothing.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            If initializeOk = True Then
                If Not System.IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Auto-print SDK") Then
                    IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Auto-print SDK")
                End If
                ' Always the ApplicationData copy, so the next Load finds it first.
                m_szIniFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Auto-print SDK\Auto Print VB.NET Sample.ini"

                ' save the Printer Name to ini

                Dim SectionName As String = "Printer Settings"
                Dim KeyName As String = "Printer Name"
                WritePrivateProfileString(SectionName, KeyName, _
                  printer_ComboBox.Text, m_szIniFile)

                'Savelogfile
                SectionName = "AutoPrint"
                KeyName = "logfile"
                WritePrivateProfileString(SectionName, KeyName, _
                  log_File_TextBox.Text, m_szIniFile)

                'Save Input Directory
                SectionName = "AutoPrint"
                KeyName = "Input Directory"
                WritePrivateProfileString(SectionName, KeyName, _
                  input_Dir_TextBox.Text, m_szIniFile)


                SectionName = "AutoPrint"
                KeyName = "Converted Directory"
                WritePrivateProfileString(SectionName, KeyName, _
                  output_Dir_TextBox.Text, m_szIniFile)

                SectionName = "AutoPrint"
                KeyName = "Processed Directory"
                WritePrivateProfileString(SectionName, KeyName, _
                  proc_Dir_TextBox.Text, m_szIniFile)

                SectionName = "AutoPrint"
                KeyName = "Failed Directory"
                WritePrivateProfileString(SectionName, KeyName, _
                  failed_Dir_TextBox.Text, m_szIniFile)

                SectionName = "AutoPrint"
                KeyName = "Profile"
                WritePrivateProfileString(SectionName, KeyName, _
                  profile_ComboBox.Text, m_szIniFile)

                ' Raises the stop flag through the Stop handler, which does nothing if Stop is
                ' already disabled.
                If Not IsNothing(workerThread) AndAlso workerThread.IsAlive Then
                    stop_Button_Click(Nothing, Nothing)
                    ' The worker calls Invoke on the UI thread through createLogFile and
                    ' updateStatus, and Invoke waits for the UI. Pumping messages here lets those
                    ' calls finish; a plain blocking wait would leave the worker stuck.
                    While (workerThread.IsAlive)
                        Application.DoEvents()
                    End While
                End If
                ' Pairs the BIAPInitialize call in Load. It runs only when that call succeeded,
                ' and after the worker has ended.
                BiAutoPrint.BIAPUnInitialize()
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Form Closing: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Opens the driver's properties dialog for the selected printer. The output text box follows
    ''' the driver's output directory only when it matched that directory before the dialog, so a
    ''' custom output folder typed by the user is kept.
    ''' </summary>
    Private Sub printingPreferences_Button_Click(sender As Object, e As EventArgs) Handles printingPreferences_Button.Click
        Try

            Dim PrinterProfileHandleTEMP As Integer
            PrinterProfileHandleTEMP = BiDevmode.LoadBlackIceDEVMODE(Me.m_szActualPrinter)
            Dim szOutput As String = BiDevmode.GetOutputDirectory(PrinterProfileHandleTEMP)
            BiDevmode.ReleaseBlackIceDEVMODE(PrinterProfileHandleTEMP)
            ' Both sides are expanded the same way before comparing, so <<TEMP>>\Out and
            ' %TEMP%\Out count as equal.
            szOutput = Environment.ExpandEnvironmentVariables(szOutput.Replace("<<", "%").Replace(">>", "%"))
            Dim Origszoutput = Environment.ExpandEnvironmentVariables(output_Dir_TextBox.Text.Replace("<<", "%").Replace(">>", "%"))
            Dim objPrinterSettings As New PrinterSettings()
            objPrinterSettings.PrinterName = Me.printer_ComboBox.Text
            OpenPrinterPropertiesDialog(objPrinterSettings)
            ' Equals is ordinal and case-sensitive, so paths differing only in letter case count
            ' as a custom folder and are left alone.
            If Origszoutput.Equals(szOutput) Then
                PrinterProfileHandleTEMP = BiDevmode.LoadBlackIceDEVMODE(Me.m_szActualPrinter)
                Dim newszOutput As String = BiDevmode.GetOutputDirectory(PrinterProfileHandleTEMP)
                BiDevmode.ReleaseBlackIceDEVMODE(PrinterProfileHandleTEMP)
                newszOutput = Environment.ExpandEnvironmentVariables(newszOutput.Replace("<<", "%").Replace(">>", "%"))
                output_Dir_TextBox.Text = newszOutput
            End If
        Catch
            MessageBox.Show("Error loading printer settings." + vbCrLf + "Please check if the Print Spooler service is running.", "Auto-print VB.NET Sample", _
                 MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Uses two DocumentPropertiesW calls. The first, with fMode 0, returns the size to allocate;
    ''' the second, with 14, shows the dialog with the loaded settings as input and writes the
    ''' result into the buffer. The input flags are DM_IN_BUFFER and DM_IN_PROMPT, and the output
    ''' flag is DM_OUT_BUFFER.
    ''' </summary>
    Private Sub OpenPrinterPropertiesDialog(objPrinterSettings As PrinterSettings)
        Dim PrinterProfileHandle As Integer
        ' The handle from LoadBlackIceDEVMODE is passed as the input DEVMODE and is released in
        ' the Finally block.
        PrinterProfileHandle = BiDevmode.LoadBlackIceDEVMODE(objPrinterSettings.PrinterName)

        Dim hDevMode As IntPtr = IntPtr.Zero
        Try
            ' Allocate memory for a DEVMODE structure
            hDevMode = Marshal.AllocHGlobal(DocumentPropertiesW(Me.Handle, IntPtr.Zero, objPrinterSettings.PrinterName, IntPtr.Zero, CType(PrinterProfileHandle, IntPtr), 0))

            ' Show the printer properties dialog and save the modified DEVMODE.
            If DocumentPropertiesW(Me.Handle, IntPtr.Zero, objPrinterSettings.PrinterName, hDevMode, CType(PrinterProfileHandle, IntPtr), 14) = 1 Then
                ' A return value of 1 is IDOK, so the settings are saved only when the dialog was
                ' confirmed. Cancel leaves the printer unchanged.
                BiDevmode.SaveBlackIceDEVMODE(objPrinterSettings.PrinterName, CInt(hDevMode))
            End If
        Finally
            ' Free the allocated DEVMODE, also when a call above throws.
            Marshal.FreeHGlobal(hDevMode)
            ' Released after the buffer is freed, whether or not the dialog was confirmed or a
            ' call threw.
            BiDevmode.ReleaseBlackIceDEVMODE(PrinterProfileHandle)
        End Try
    End Sub


    ''' <summary>
    ''' Opens the current szLogFile only when it exists, otherwise shows a message.
    ''' </summary>
    Private Sub viewLog_Button_Click(sender As Object, e As EventArgs) Handles viewLog_Button.Click
        Try
            If File.Exists(szLogFile) = True Then
                StandIns.Shell.Start(szLogFile)
            Else
                MessageBox.Show("The log file could not be found!", "Auto-print VB.NET Sample", _
                      MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch objException As Exception

            MessageBox.Show("Error: View Log button: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try
    End Sub

    Private Sub help_pictureBox_Click(sender As Object, e As EventArgs) Handles help_pictureBox.Click
        Try
            StandIns.Shell.Start("http://help.example/Help/Tools/Auto-print%20SDK/webhelp/Auto-print_VB_NET_Sample.htm")
        Catch
            MessageBox.Show("Error opening web page.", "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Item 0 is always a fixed entry, and profile n of the printer sits at combo index n+1. For
    ''' example, 3 profiles give 4 items. Under a 32-bit process on 64-bit Windows the list holds
    ''' one disabled notice instead. Any exception closes the form.
    ''' </summary>
    Public Sub setProfileList()
        Try
            profile_ComboBox.Items.Clear()
            If (Is64Bit()) Then
                profile_ComboBox.Enabled = False
                profile_ComboBox.Items.Add("32-bit samples cannot load profiles from 64-bit Printers.")
            Else
                profile_ComboBox.Items.Add("Use current printer settings")
                Dim numberOfProfiles As Integer
                numberOfProfiles = BiDevmode.GetNumberOfProfiles(m_szActualPrinter)
                If numberOfProfiles > 0 Then
                    ' Guarded by numberOfProfiles > 0, so the UInteger upper bound
                    ' numberOfProfiles - 1 cannot go below zero.
                    For index As UInteger = 0 To numberOfProfiles - 1
                        Dim profileName As String
                        profileName = BiDevmode.GetProfileName(m_szActualPrinter, index)
                        profile_ComboBox.Items.Add(profileName)
                    Next
                End If
            End If
            ' Selecting index 0 means Use current printer settings, or the notice item on 64-bit.
            If profile_ComboBox.Items.Count > 0 Then
                profile_ComboBox.SelectedIndex = 0
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Set Profile List: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' False applies the selected profile to the printer after saving the current settings as a
    ''' temporary profile. True restores the printer from that temporary profile and deletes it. A
    ''' True call relies on an earlier False call having created the temporary profile.
    ''' </summary>
    Public Sub applyProfileName(backup As Boolean)
        Try
            If (backup = False) Then
                If profile_ComboBox.SelectedIndex > 0 Then
                    Dim handle As Integer
                    handle = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrinter)
                    ' The current DEVMODE is captured as the temporary profile and saved before
                    ' the chosen profile overwrites it, so the True branch can restore it.
                    BiDevmode.CreateProfile(m_szActualPrinter, "Auto Print VB.NET Sample TempProfile", "", handle)
                    BiDevmode.SaveBlackIceDEVMODE(m_szActualPrinter, handle)
                    BiDevmode.ApplyProfile(m_szActualPrinter, profile_ComboBox.Text, handle)
                    BiDevmode.SaveBlackIceDEVMODE(m_szActualPrinter, handle)
                    BiDevmode.ReleaseBlackIceDEVMODE(handle)
                End If
            Else
                ' The order matters. The temporary profile is applied to the handle before it is
                ' deleted, and the handle is saved afterwards, so the printer gets the restored
                ' settings.
                Dim handle As Integer
                handle = BiDevmode.LoadBlackIceDEVMODE(m_szActualPrinter)
                BiDevmode.ApplyProfile(m_szActualPrinter, "Auto Print VB.NET Sample TempProfile", handle)
                BiDevmode.DeleteProfile(m_szActualPrinter, "Auto Print VB.NET Sample TempProfile")
                BiDevmode.SaveBlackIceDEVMODE(m_szActualPrinter, handle)
                BiDevmode.ReleaseBlackIceDEVMODE(handle)
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Apply Profile Name: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' All five path text boxes share checkTextField, so any edit re-evaluates whether Start can be
    ''' enabled.
    ''' </summary>
    Private Sub input_Dir_TextBox_TextChanged(sender As Object, e As EventArgs) Handles input_Dir_TextBox.TextChanged
        checkTextField()
    End Sub

    Private Sub output_Dir_TextBox_TextChanged(sender As Object, e As EventArgs) Handles output_Dir_TextBox.TextChanged
        checkTextField()
    End Sub

    Private Sub proc_Dir_TextBox_TextChanged(sender As Object, e As EventArgs) Handles proc_Dir_TextBox.TextChanged
        checkTextField()
    End Sub

    Private Sub failed_Dir_TextBox_TextChanged(sender As Object, e As EventArgs) Handles failed_Dir_TextBox.TextChanged
        checkTextField()
    End Sub

    Private Sub log_File_TextBox_TextChanged(sender As Object, e As EventArgs) Handles log_File_TextBox.TextChanged
        checkTextField()
    End Sub

    ''' <summary>
    ''' A field counts as filled when it has more than two characters. For example, C: with 2 fails
    ''' and C:\ with 3 passes. When all five pass, the raw text is copied into the sz fields;
    ''' otherwise Start and View Log are disabled. Stop is disabled in both cases.
    ''' </summary>
    Private Sub checkTextField()
        Try
            If input_Dir_TextBox.Text.Length > 2 Then
                isInputText = True
            Else
                isInputText = False
            End If
            If output_Dir_TextBox.Text.Length > 2 Then
                isOutputText = True
            Else
                isOutputText = False
            End If
            If proc_Dir_TextBox.Text.Length > 2 Then
                isProcText = True
            Else
                isProcText = False
            End If
            If failed_Dir_TextBox.Text.Length > 2 Then
                isFailedText = True
            Else
                isFailedText = False
            End If
            If log_File_TextBox.Text.Length > 2 Then
                isLogText = True
            Else
                isLogText = False
            End If

            If isInputText = True And isOutputText = True And isProcText = True And isFailedText = True And isLogText = True Then
                start_Button.Enabled = True
                viewLog_Button.Enabled = True
                stop_Button.Enabled = False
                ' These raw values can still contain <<...>> markers or relative paths;
                ' start_Button_Click and CheckStartCondition expand and resolve them later.
                szInputDir = input_Dir_TextBox.Text
                szOutPutDir = output_Dir_TextBox.Text
                szProcDir = proc_Dir_TextBox.Text
                szFailedDir = failed_Dir_TextBox.Text
                szLogFile = log_File_TextBox.Text
            Else
                start_Button.Enabled = False
                viewLog_Button.Enabled = False
                stop_Button.Enabled = False
            End If
        Catch objException As Exception
            MessageBox.Show("Error: Check Text Field: " + objException.Message, "Auto-print VB.NET Sample", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' PROCESSOR_ARCHITEW6432 is set only for a 32-bit process running on 64-bit Windows, so True
    ''' means that combination. A 64-bit process, which does not get the variable, returns False.
    ''' </summary>
    Private Function Is64Bit() As Boolean
        If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432")) Then
            Return True
        End If
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Delegate types that Invoke uses to re-enter createLogFile and updateStatus on the UI thread;
    ''' their signatures must match those methods.
    ''' </summary>
    Private Delegate Function createLogFileInvoker(log As String) As Boolean
    Private Delegate Sub updateStatusInvoker(convCount As Integer, failedCount As Integer, threadStatus As Boolean)

End Class
