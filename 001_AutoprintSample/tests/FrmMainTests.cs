/*
 * Drives the main sample form end to end through FormDriver. Each test gets its own copy of the
 * printer files, a temporary root with an In folder and a deleted settings .ini, and the driver's
 * timer that closes modal boxes. The test then opens frmMain, fills its five path boxes, calls
 * private handlers by name and pumps messages until the worker thread ends. Assertions read the
 * moved files, the count labels, the log file, the result box and the texts of closed boxes. Tests
 * run one at a time because they share process-wide environment variables, PATH and the .ini.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Autoprint_Sample;
using TestSupport;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AutoprintSample.Tests
{
    public class FrmMainTests : IDisposable
    {
        /// <summary>
        /// Every test gets a fresh temporary root holding In, Out and log.txt, and a fresh printers
        /// folder, so no two tests share files.
        /// </summary>
        readonly string printers, root, input, output, log;
        frmMain form;

        /// <summary>
        /// The form is expected to write this file on close and read it on open. It is deleted
        /// before and after each test so every test starts from defaults.
        /// </summary>
        static string AppIni
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Auto-print SDK", "Auto Print C# Sample.ini"); }
        }

        public FrmMainTests()
        {
            printers = FormDriver.NewPrinters();
            // With the variable cleared, the form is expected to take its 64-bit path, which
            // disables the profile box with a notice. The profile test sets it to x86 instead.
            Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", null);
            File.Delete(AppIni);
            root = FormDriver.NewFolder();
            input = Path.Combine(root, "In");
            output = Path.Combine(root, "Out");
            log = Path.Combine(root, "log.txt");
            Directory.CreateDirectory(input);
            // Clears the recorded dialog texts and OnModal and starts the 100 ms timer, so a
            // message box raised by a handler is closed instead of blocking the test.
            FormDriver.Start();
        }

        public void Dispose()
        {
            // A test may already have closed and disposed the form, so only a live one is closed
            // here.
            if (form != null && !form.IsDisposed)
            {
                form.Close();
                form.Dispose();
            }
            File.Delete(AppIni);
        }

        void Open()
        {
            form = new frmMain(new string[0]);
            form.Show();
            // Gives the form about 300 ms to handle the messages queued by Show before any control
            // is read.
            FormDriver.Pump();
        }

        /// <summary>
        /// The controls are non-public fields, so they are read by reflection; a misspelt name
        /// makes GetField return null and the read throw.
        /// </summary>
        T Ctl<T>(string name) { return FormDriver.Get<T>(form, name); }
        TextBox Box(string name) { return Ctl<TextBox>(name); }
        string Log { get { return form.result_RichTextBox.Text; } }

        /// <summary>
        /// Processed and Failed sit inside the input folder. The optional logFile lets a test
        /// supply a log path with another extension.
        /// </summary>
        void SetPaths(string logFile = null)
        {
            Box("input_Dir_TextBox").Text = input;
            Box("output_Dir_TextBox").Text = output;
            Box("proc_Dir_TextBox").Text = Path.Combine(input, "Processed");
            Box("failed_Dir_TextBox").Text = Path.Combine(input, "Failed");
            Box("log_File_TextBox").Text = logFile ?? log;
        }

        /// <summary>
        /// Each file's content names it, so a converted copy can be traced back: two.txt holds
        /// "content of two.txt".
        /// </summary>
        void Input(params string[] names)
        {
            foreach (string n in names)
                File.WriteAllText(Path.Combine(input, n), "content of " + n);
        }

        void Click(string handler)
        {
            // The handler is invoked with a null sender on the test thread, so a modal box it
            // opens is closed by the driver's timer.
            FormDriver.Call(form, handler, null, EventArgs.Empty);
        }

        void RunToEnd()
        {
            Click("start_Button_Click");
            // The run is over when the thread field is still null, meaning nothing started, or the
            // thread has ended. Messages keep being pumped meanwhile so the form stays responsive.
            FormDriver.PumpUntil(() => { Thread t = FormDriver.Get<Thread>(form, "thread"); return t == null || !t.IsAlive; });
            // A further pump lets the form handle messages still queued when the thread ended
            // before the assertions read the controls.
            FormDriver.Pump();
        }

        [Fact]
        public void StartUpListsTheSupportedVirtualPrintersAndTheirOutputFolder()
        {
            // The list must hold only the supported virtual printers, leaving out Office_Printer.
            // It must select the TIFF one and show its output folder with <<HOME>> unexpanded.
            Open();
            ComboBox printersBox = Ctl<ComboBox>("printer_ComboBox");
            string[] listed = printersBox.Items.Cast<string>().ToArray();
            Assert.Contains("BlackIce_TIFF", listed);
            Assert.Contains("BlackIce_PDF", listed);
            Assert.DoesNotContain("Office_Printer", listed);
            Assert.Equal("BlackIce_TIFF", printersBox.Text);
            Assert.Equal(@"<<HOME>>\BlackIceOutput", Box("output_Dir_TextBox").Text);
            ComboBox profiles = Ctl<ComboBox>("profile_ComboBox");
            Assert.Equal("32-bit samples cannot load profiles from 64-bit Printers.", profiles.Text);
            Assert.False(profiles.Enabled);
        }

        [Fact]
        public void StartAndViewLogUnlockOnlyWhenAllFivePathsHoldText()
        {
            // Enabling follows the box texts directly, without pumping. Emptying one box, here
            // Failed, disables both buttons again.
            Open();
            SetPaths();
            Assert.True(Ctl<Button>("start_Button").Enabled);
            Assert.True(Ctl<Button>("viewLog_Button").Enabled);
            Box("failed_Dir_TextBox").Text = "";
            Assert.False(Ctl<Button>("start_Button").Enabled);
            Assert.False(Ctl<Button>("viewLog_Button").Enabled);
        }

        [Fact]
        public void StartConvertsEachFileMovesItCountsAndLogs()
        {
            // Three inputs with different extensions must each become a .tif of the same base name
            // in Out, with the input bytes passed through. All three must end in Processed and
            // leave In empty.
            Input("one.doc", "two.txt", "three.pdf");
            Open();
            SetPaths();
            RunToEnd();

            foreach (string name in new[] { "one", "two", "three" })
                Assert.True(File.Exists(Path.Combine(output, name + ".tif")), name);
            Assert.Equal("content of two.txt", File.ReadAllText(Path.Combine(output, "two.tif")));
            Assert.Equal(3, Directory.GetFiles(Path.Combine(input, "Processed")).Length);
            Assert.Empty(Directory.GetFiles(input));
            Assert.Equal("3", form.converted_Count_Label.Text);
            Assert.Equal("0", form.failed_Converted_Count_Label.Text);
            string logged = File.ReadAllText(log);
            // Counts success lines in the log file, one expected per input.
            Assert.Equal(3, logged.Split('\n').Count(l => l.Contains("Printing was successful. Output file: ")));
            Assert.Contains("Finished printing", logged);
            Assert.Contains("Finished printing", Log);
            Assert.True(Ctl<Button>("start_Button").Enabled);
            Assert.Empty(FormDriver.Dialogs);
        }

        [Fact]
        public void AFileRemovedBeforeTheWorkerReachesItIsLoggedAndTheRunGoesOn()
        {
            Input("a.doc", "b.doc");
            Open();
            SetPaths();
            // While the worker logs the start of the first file, the other one is taken away.
            string removed = null;
            // The handler runs on every change to the result box. The removed variable makes it
            // fire once, and it deletes the file whose path is not yet logged, so the file in hand
            // stays.
            form.result_RichTextBox.TextChanged += (s, e) =>
            {
                if (removed == null && Log.Contains("Printing was started, "))
                {
                    removed = Directory.GetFiles(input).First(f => !Log.Contains(f));
                    File.Delete(removed);
                }
            };
            RunToEnd();

            // The missing file must be logged as not found while the run carries on: one
            // converted, finished logged and Start enabled again.
            Assert.Contains("Error printing: " + removed + " not found.", Log);
            Assert.Contains("Finished printing", Log);
            Assert.Equal("1", form.converted_Count_Label.Text);
            Assert.True(Ctl<Button>("start_Button").Enabled);
        }

        [Fact]
        public void StopEndsTheRunAfterTheFileInHand()
        {
            Input("a.doc", "b.doc", "c.doc");
            Open();
            SetPaths();
            Click("start_Button_Click");
            // Stop follows Start with no pumping in between, so the worker is expected to finish
            // only the file it holds: one in Processed and two left in In.
            Click("stop_Button_Click");
            // The thread field is read without a null check because Start has just set it.
            FormDriver.PumpUntil(() => !FormDriver.Get<Thread>(form, "thread").IsAlive);
            FormDriver.Pump();

            Assert.Single(Directory.GetFiles(Path.Combine(input, "Processed")));
            Assert.Equal(2, Directory.GetFiles(input).Length);
            Assert.Equal("1", form.converted_Count_Label.Text);
            Assert.Contains("Printing stopping...", Log);
        }

        [Fact]
        public void ProfileIsAppliedAroundEachFileAndThePrinterSettingsRestored()
        {
            // Marking the process as x86 lets the form list the printer's profiles: the
            // current-settings entry and one named profile.
            Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", "x86");
            Input("a.doc", "b.doc");
            Open();
            ComboBox profiles = Ctl<ComboBox>("profile_ComboBox");
            Assert.Equal(new[] { "Use current printer settings", "Merged PDF" }, profiles.Items.Cast<string>().ToArray());
            profiles.SelectedIndex = 1;
            SetPaths();
            RunToEnd();

            // The profile merges every document into one multipage file named by the profile.
            string merged = Path.Combine(output, "Merged.pdf");
            // "content of a.doc" and "content of b.doc" are 16 characters each, so a 32-byte
            // Merged.pdf shows both documents merged into the file the profile names.
            Assert.Equal("content of a.doccontent of b.doc".Length, new FileInfo(merged).Length);
            Assert.Equal(2, Directory.GetFiles(Path.Combine(input, "Processed")).Length);
            string printer = File.ReadAllText(Path.Combine(printers, "BlackIce_TIFF.ini"));
            // The printer file's text before its first [Profile section must be back to
            // FileExtension=tif, with no TempProfile left, so the settings were restored after the
            // run.
            Assert.Contains("FileExtension=tif", printer.Split(new[] { "[Profile" }, StringSplitOptions.None)[0]);
            Assert.DoesNotContain("TempProfile", printer);
        }

        [Fact]
        public void PrintingPreferencesOutputFolderFollowsOnlyThePrintersOwn()
        {
            Open();
            // From the default box the button must fill in the printer's folder, with HOME
            // expanded and joined by a backslash. Once the box holds a user path, pressing it
            // again must leave that path alone.
            Click("printingPreferences_Button_Click");
            Assert.Equal(Environment.GetEnvironmentVariable("HOME") + @"\BlackIceOutput", Box("output_Dir_TextBox").Text);

            Box("output_Dir_TextBox").Text = output;
            Click("printingPreferences_Button_Click");
            Assert.Equal(output, Box("output_Dir_TextBox").Text);
            Assert.Empty(FormDriver.Dialogs);
        }

        [Fact]
        public void ViewLogWarnsWhenTheLogFileIsMissing()
        {
            Open();
            SetPaths();
            // With no log file written, viewing it must raise a warning box, which the driver
            // closes and records.
            Click("viewLog_Button_Click");
            FormDriver.Pump();
            Assert.Contains(FormDriver.Dialogs, d => d.Contains("The log file could not be found!"));
        }

        [Fact]
        public void ViewLogHandsTheLogFileToTheSystemsOpener()
        {
            // A recording xdg-open placed first on PATH writes what the form asked to open into a
            // file, and Opened waits up to 10 seconds for that file.
            string opened = FormDriver.RecordingOpener();
            File.WriteAllText(log, "logged");
            Open();
            SetPaths();
            Click("viewLog_Button_Click");
            Assert.Equal(log, FormDriver.Opened(opened));
            Assert.True(form.Visible);
            Assert.Empty(FormDriver.Dialogs);
        }

        [Fact]
        public void HelpHandsTheHelpPageToTheSystemsOpener()
        {
            string opened = FormDriver.RecordingOpener();
            Open();
            // The help click must pass ONLINE_HELP to the opener unchanged.
            Click("help_pictureBox_Click");
            Assert.Equal(frmMain.ONLINE_HELP, FormDriver.Opened(opened));
            Assert.Empty(FormDriver.Dialogs);
        }

        [Fact]
        public void AboutShowsVersionAndCopyrightYear()
        {
            Open();
            Click("menuItem4_Click");
            // The driver's record joins the box title and every control text, so the version and
            // year are found in the label's text.
            string about = Assert.Single(FormDriver.Dialogs);
            Assert.Contains(frmMain.VERSION_STR, about);
            Assert.Contains(frmMain.COPYYEAR, about);
        }

        [Fact]
        public void ClosingSavesTheSettingsAndTheNextStartRestoresThem()
        {
            Open();
            ComboBox printersBox = Ctl<ComboBox>("printer_ComboBox");
            printersBox.SelectedItem = "BlackIce_PDF";
            SetPaths();
            form.Close();
            Assert.True(File.Exists(AppIni));

            // A second form reads the saved file back. The test's form field now points to it, so
            // Dispose closes this one.
            Open();
            Assert.Equal("BlackIce_PDF", Ctl<ComboBox>("printer_ComboBox").Text);
            Assert.Equal(input, Box("input_Dir_TextBox").Text);
            Assert.Equal(output, Box("output_Dir_TextBox").Text);
            Assert.Equal(log, Box("log_File_TextBox").Text);
            Assert.True(Ctl<Button>("start_Button").Enabled);
        }

        [Fact]
        public void MovingNeverOverwritesButNumbersTheName()
        {
            string dest = Path.Combine(root, "dest");
            Directory.CreateDirectory(dest);
            File.WriteAllText(Path.Combine(dest, "report.doc"), "old");
            File.WriteAllText(Path.Combine(dest, "report(1).doc"), "older");
            Input("report.doc");

            // MoveTo is called directly on an instance built with a null argument, with no form
            // involved.
            new BiThreads(null).MoveTo(Path.Combine(input, "report.doc"), dest);

            // report.doc and report(1).doc are taken, so the file lands on report(2).doc and the
            // old files stay untouched.
            Assert.Equal("content of report.doc", File.ReadAllText(Path.Combine(dest, "report(2).doc")));
            Assert.Equal("old", File.ReadAllText(Path.Combine(dest, "report.doc")));
        }

        [Fact]
        public void AFailedPrintGoesToFailedAndIsCounted()
        {
            Input("bad.doc", "good.doc");
            // A folder sitting where bad.tif would go is expected to make that print fail, while
            // good.doc still converts.
            Directory.CreateDirectory(Path.Combine(output, "bad.tif"));
            Open();
            SetPaths();
            RunToEnd();

            Assert.True(File.Exists(Path.Combine(input, "Failed", "bad.doc")));
            Assert.True(File.Exists(Path.Combine(input, "Processed", "good.doc")));
            Assert.Equal("1", form.converted_Count_Label.Text);
            Assert.Equal("1", form.failed_Converted_Count_Label.Text);
            Assert.Contains("Error printing: ", File.ReadAllText(log));
        }

        [Fact]
        public void StartIsRefusedForALogThatIsNotTxtAndForAMissingInputFolder()
        {
            Input("a.doc");
            Open();
            SetPaths(Path.Combine(root, "log.csv"));
            Click("start_Button_Click");
            Assert.Contains("The specified log file extension is incorrect", Log);
            // A null thread field shows no worker was started.
            Assert.Null(FormDriver.Get<Thread>(form, "thread"));

            SetPaths();
            Box("input_Dir_TextBox").Text = Path.Combine(root, "Missing");
            Click("start_Button_Click");
            Assert.Contains("is not exists.", Log);
            Assert.Null(FormDriver.Get<Thread>(form, "thread"));
            // The refused start must leave the input file where it was.
            Assert.True(File.Exists(Path.Combine(input, "a.doc")));
        }
    }
}
