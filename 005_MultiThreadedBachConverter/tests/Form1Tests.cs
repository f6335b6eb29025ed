/*
 * Drives the three-row converter form in-process. Each test opens a fresh form against copied
 * printer files, a new root folder and no saved settings file. It then edits grid cells, calls the
 * form's handlers through FormDriver and pumps messages until a row's worker thread has finished.
 * Configure gives a row its own In, Out, Failed and Processed folders with small input files, and
 * ClickCell stands in for a click on a cell. Done treats a row as finished only when its thread
 * has ended and its status reads Stopped. Assertions then look at the folders, the grid cells, the
 * on-form log and the log file.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Multi_Threaded_Bach_Converter;
using TestSupport;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MultiThreadedBachConverter.Tests
{
    public class Form1Tests : IDisposable
    {
        /// <summary>
        /// Column indexes of the grid, as used by Cell and Configure; they must match the form's
        /// column order.
        /// </summary>
        const int Input = 1, Converted = 2, Failed = 3, Processed = 4, Printer = 5, Profile = 6, ConvCount = 7, FailedCount = 8, Status = 9, Setting = 10;
        readonly string printers, root, log;
        Form1 form;

        static string AppIni
        {
            // The form's saved settings file; deleting it before and after each test makes
            // start-up fall back to defaults.
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Auto-print SDK", "Multi-Threaded Converter C# Sample.ini"); }
        }

        public Form1Tests()
        {
            printers = FormDriver.NewPrinters();
            // Cleared because the settings-dialog test sets it to x86, and an environment variable
            // outlives a single test in the process.
            Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", null);
            File.Delete(AppIni);
            root = FormDriver.NewFolder();
            log = Path.Combine(root, "log.txt");
            FormDriver.Start();
        }

        public void Dispose()
        {
            // A test may already have closed the form, so it is closed and disposed only if still
            // open.
            if (form != null && !form.IsDisposed)
            {
                form.Close();
                form.Dispose();
            }
            File.Delete(AppIni);
        }

        void Open()
        {
            form = new Form1();
            form.Show();
            FormDriver.Pump();
            // The log path is set after Show and Pump, so it overrides any value the form loads at
            // start-up.
            FormDriver.Get<TextBox>(form, "log_File_TextBox").Text = log;
        }

        DataGridViewRow Row(int row) { return form.listThread.Rows[row]; }
        /// <summary>
        /// Cell calls ToString on the value, so reading a cell that holds no value throws.
        /// </summary>
        string Cell(int row, int column) { return Row(row).Cells[column].Value.ToString(); }
        string Log { get { return FormDriver.Get<RichTextBox>(form, "logRichTextBox").Text; } }

        /// <summary>Gives the row its own folders and printer, with files in its input folder.</summary>
        string Configure(int row, string printer, params string[] files)
        {
            // Each row gets folders under root/row<n>, for example root/row1/In for row 1, so rows
            // never share input or output.
            string dir = Path.Combine(root, "row" + row);
            Row(row).Cells[Input].Value = Path.Combine(dir, "In");
            Row(row).Cells[Converted].Value = Path.Combine(dir, "Out");
            Row(row).Cells[Failed].Value = Path.Combine(dir, "Failed");
            Row(row).Cells[Processed].Value = Path.Combine(dir, "Processed");
            Row(row).Cells[Printer].Value = printer;
            Directory.CreateDirectory(Path.Combine(dir, "In"));
            foreach (string f in files)
                File.WriteAllText(Path.Combine(dir, "In", f), "content of " + f);
            return dir;
        }

        void ClickCell(int row, int column)
        {
            FormDriver.Call(form, "listThread_CellContentClick", form.listThread, new DataGridViewCellEventArgs(column, row));
        }

        bool Done(int row)
        {
            // Thread fields count from 1 while rows count from 0, so row 0's worker is thread1. A
            // row never started has a null thread and is not done.
            Thread t = FormDriver.Get<Thread>(form, "thread" + (row + 1));
            return t != null && !t.IsAlive && Cell(row, Status) == "Stopped";
        }

        [Fact]
        public void StartUpFillsThreeRowsFromTheIniElseWithTheDefaultPrinter()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(AppIni));
            // Only section 2 is written, and it fills the second row, so sections count from 1.
            // The rows without a section show BlackIce_TIFF and no input folder.
            File.WriteAllText(AppIni, "[Printer Settings 2]\nPrinter Name=BlackIce_PDF\nInput Directory=" + root + "\n");
            Open();

            Assert.Equal(3, form.listThread.Rows.Count);
            Assert.Equal(new[] { "BlackIce_TIFF", "BlackIce_PDF", "BlackIce_TIFF" }, Enumerable.Range(0, 3).Select(r => Cell(r, Printer)).ToArray());
            Assert.Equal("Not Selected", Cell(0, Input));
            Assert.Equal(root, Cell(1, Input));
            Assert.Equal("Stopped", Cell(2, Status));
        }

        [Fact]
        public void SettingsDialogListsSupportedPrintersAndProfilesAndSavesIntoTheRow()
        {
            // Set before Open, so it is already in place when the form and its dialog start.
            Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", "x86");
            Open();
            string input = Path.Combine(root, "In");
            Directory.CreateDirectory(input);
            string[] listed = null, profiles = null;
            FormDriver.OnModal = f =>
            {
                if (!(f is Settings))
                    return false;
                listed = FormDriver.Get<ComboBox>(f, "printer_ComboBox").Items.Cast<string>().ToArray();
                FormDriver.Get<ComboBox>(f, "printer_ComboBox").SelectedItem = "BlackIce_PDF";
                // The selection moves to BlackIce_PDF and back, and the profile list is read only
                // once it rests on BlackIce_TIFF; index 1 of that list is Merged PDF.
                FormDriver.Get<ComboBox>(f, "printer_ComboBox").SelectedItem = "BlackIce_TIFF";
                profiles = ((Settings)f).profile_ComboBox.Items.Cast<string>().ToArray();
                ((Settings)f).profile_ComboBox.SelectedIndex = 1;
                FormDriver.Get<TextBox>(f, "input_Dir_TextBox").Text = input;
                FormDriver.Get<TextBox>(f, "conv_Dir_TextBox").Text = Path.Combine(root, "Out");
                FormDriver.Get<TextBox>(f, "proc_Dir_TextBox").Text = Path.Combine(root, "Processed");
                FormDriver.Get<TextBox>(f, "failed_Dir_TextBox").Text = Path.Combine(root, "Failed");
                // Saving from the dialog writes its values into row 0 and creates the Processed
                // and Failed folders, as the asserts below show.
                FormDriver.Call(f, "saveButton_Click", null, EventArgs.Empty);
                return true;
            };
            ClickCell(0, Setting);

            Assert.Equal(new[] { "BlackIce_PDF", "BlackIce_TIFF" }, listed.OrderBy(p => p).ToArray());
            Assert.Equal(new[] { "Use current printer settings", "Merged PDF" }, profiles);
            Assert.Equal(input, Cell(0, Input));
            Assert.Equal("Merged PDF", Cell(0, Profile));
            Assert.Equal(Path.Combine(root, "Out"), Cell(0, Converted));
            Assert.True(Directory.Exists(Path.Combine(root, "Processed")));
            Assert.True(Directory.Exists(Path.Combine(root, "Failed")));
            // No message box may have come up along the way.
            Assert.Empty(FormDriver.Dialogs);
        }

        [Fact]
        public void TwoRowsConvertTheirOwnFoldersOnTheirOwnPrintersAtOnce()
        {
            Open();
            // Row 0 prints two files on BlackIce_TIFF and row 1 prints three on BlackIce_PDF, so
            // counts and extensions tell the rows apart.
            string tiff = Configure(0, "BlackIce_TIFF", "a.doc", "b.doc");
            string pdf = Configure(1, "BlackIce_PDF", "c.doc", "d.doc", "e.doc");
            ClickCell(0, Status);
            ClickCell(1, Status);
            // Both rows show Running right after their clicks, before any pumping, so both are
            // started before either is waited on.
            Assert.Equal("Running", Cell(0, Status));
            Assert.Equal("Running", Cell(1, Status));
            FormDriver.PumpUntil(() => Done(0) && Done(1));

            Assert.Equal(new[] { "a.tif", "b.tif" }, Directory.GetFiles(Path.Combine(tiff, "Out")).Select(Path.GetFileName).OrderBy(n => n).ToArray());
            Assert.Equal(new[] { "c.pdf", "d.pdf", "e.pdf" }, Directory.GetFiles(Path.Combine(pdf, "Out")).Select(Path.GetFileName).OrderBy(n => n).ToArray());
            Assert.Equal(2, Directory.GetFiles(Path.Combine(tiff, "Processed")).Length);
            Assert.Equal(3, Directory.GetFiles(Path.Combine(pdf, "Processed")).Length);
            Assert.Equal("2", Cell(0, ConvCount));
            Assert.Equal("3", Cell(1, ConvCount));
            string logged = File.ReadAllText(log);
            Assert.Contains("BlackIce_TIFF: Printing was successful. Output file: ", logged);
            Assert.Contains("BlackIce_PDF: Printing was successful. Output file: ", logged);
            Assert.Contains("BlackIce_PDF: Finished printing", Log);
        }

        [Fact]
        public void AFileRemovedBeforeTheWorkerReachesItIsLoggedAndTheRowGoesOn()
        {
            Open();
            string dir = Configure(0, "BlackIce_TIFF", "a.doc", "b.doc");
            // While the row logs the start of the first file, the other one is taken away.
            string removed = null;
            // The handler runs on each change of the on-form log. Once the first start line
            // appears, it deletes the one input file the log does not yet name, and the removed
            // guard keeps it from firing again.
            FormDriver.Get<RichTextBox>(form, "logRichTextBox").TextChanged += (s, e) =>
            {
                if (removed == null && Log.Contains("Printing was started, "))
                {
                    removed = Directory.GetFiles(Path.Combine(dir, "In")).First(f => !Log.Contains(f));
                    File.Delete(removed);
                }
            };
            ClickCell(0, Status);
            FormDriver.PumpUntil(() => Done(0));

            Assert.Contains("Error printing: " + removed + " not found.", Log);
            Assert.Contains("BlackIce_TIFF: Finished printing", Log);
            // Only the file still present is converted: the count is 1 and the row still finishes.
            Assert.Equal("1", Cell(0, ConvCount));
        }

        [Fact]
        public void ClickingARunningRowStopsItAfterTheFileInHand()
        {
            Open();
            string dir = Configure(0, "BlackIce_TIFF", "a.doc", "b.doc", "c.doc");
            ClickCell(0, Status);
            // The second click comes at once, while the first file is in hand. The row shows
            // Stopping, finishes that file and leaves the other two in In.
            ClickCell(0, Status);
            Assert.Equal("Stopping", Cell(0, Status));
            FormDriver.PumpUntil(() => Done(0));

            Assert.Single(Directory.GetFiles(Path.Combine(dir, "Processed")));
            Assert.Equal(2, Directory.GetFiles(Path.Combine(dir, "In")).Length);
            Assert.Equal("1", Cell(0, ConvCount));
        }

        [Fact]
        public void HelpHandsTheHelpPageToTheSystemsOpener()
        {
            string opened = FormDriver.RecordingOpener();
            Open();
            FormDriver.Call(form, "help_pictureBox_Click", null, EventArgs.Empty);
            Assert.Equal(Form1.ONLINE_HELP, FormDriver.Opened(opened));
            Assert.Empty(FormDriver.Dialogs);
        }

        [Fact]
        public void ClosingSavesTheRowsAndTheLogFileAndTheNextStartRestoresThem()
        {
            Open();
            Configure(2, "BlackIce_PDF");
            Row(2).Cells[Profile].Value = "Merged PDF";
            // Closing the form saves the rows and the log path to the settings file that the next
            // Open reads back.
            form.Close();

            Open();
            Assert.Equal(Path.Combine(root, "row2", "In"), Cell(2, Input));
            Assert.Equal("BlackIce_PDF", Cell(2, Printer));
            Assert.Equal("Merged PDF", Cell(2, Profile));
            Assert.Equal(Path.Combine(root, "row2", "Failed"), Cell(2, Failed));
            Assert.Contains("logfile=" + log, File.ReadAllText(AppIni));
        }

        [Fact]
        public void ARowWithoutInputFolderOrWithABadLogFileDoesNotStart()
        {
            Open();
            ClickCell(0, Status);
            // A row whose input folder is unset refuses to start with a message box and stays
            // Stopped.
            Assert.Contains(FormDriver.Dialogs, d => d.Contains("Please select the input directory to be processed."));
            Assert.Equal("Stopped", Cell(0, Status));

            Configure(0, "BlackIce_TIFF", "a.doc");
            // With a .csv log file the row reports a wrong extension in the on-form log instead,
            // and again stays Stopped.
            FormDriver.Get<TextBox>(form, "log_File_TextBox").Text = Path.Combine(root, "log.csv");
            ClickCell(0, Status);
            Assert.Contains("The specified log file extension is incorrect", Log);
            Assert.Equal("Stopped", Cell(0, Status));
        }

        [Fact]
        public void AFailedPrintGoesToFailedAndTheRowProfileIsAppliedAndRestored()
        {
            Open();
            string dir = Configure(0, "BlackIce_TIFF", "a.doc", "b.doc");
            Row(0).Cells[Profile].Value = "Merged PDF";
            // The folder is made before starting, so it already stands where Merged.pdf would be
            // written.
            Directory.CreateDirectory(Path.Combine(dir, "Out", "Merged.pdf"));
            ClickCell(0, Status);
            FormDriver.PumpUntil(() => Done(0));

            // The profile names one merged output file; a folder in its place makes every print fail.
            Assert.Equal(2, Directory.GetFiles(Path.Combine(dir, "Failed")).Length);
            Assert.Equal("2", Cell(0, FailedCount));
            Assert.Contains("Error printing: ", File.ReadAllText(log));
            string printer = File.ReadAllText(Path.Combine(printers, "BlackIce_TIFF.ini"));
            // Only the printer file's text before its first [Profile section is checked:
            // FileExtension=tif there shows the settings are back, and no TempProfile name may be
            // left anywhere in the file.
            Assert.Contains("FileExtension=tif", printer.Split(new[] { "[Profile" }, StringSplitOptions.None)[0]);
            Assert.DoesNotContain("TempProfile", printer);
        }
    }
}
