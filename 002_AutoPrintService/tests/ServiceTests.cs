/*
 * Runs a copy of the built service program as a separate process through ServiceRunner and checks
 * what it leaves on disk. Each test writes an .ini naming four folders under a fresh root and a
 * printer, then drops files into Monitored. It then polls the Processed, Failed and Converted
 * folders and the log. The cases cover files present at start or dropped later, a repeated name, a
 * start before the print scheduler runs, a file deleted on arrival, a profile, a failed print and
 * bad settings.
 */
using System.IO;
using TestSupport;
using Xunit;

namespace AutoPrintService.Tests
{
    public class ServiceTests
    {
        const string Ini = "Auto Print Service C# Sample.ini";
        /// <summary>
        /// Start replaces {root} with the runner's temporary root, so each service watches and
        /// fills only its own folders.
        /// </summary>
        const string Folders = "\nMonitored Directory={root}/Monitored\nProcessed Directory={root}/Processed\nFailed Directory={root}/Failed\nConverted Directory={root}/Converted";

        static void Start(ServiceRunner service, string printer, string more = "")
        {
            // The more argument adds keys such as Profile to the service section, before the
            // separate [Printer Settings] section.
            service.Start(Ini, "AutoPrint Service", Folders + more + "\n[Printer Settings]\nPrinter Name=" + printer);
        }

        [Fact]
        public void PrintsFilesPresentAtStartAndDroppedLaterThenStopsOnRequest()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                service.Drop("first.doc");
                Start(service, "BlackIce_TIFF");
                // A file reaches Processed only after its print, so waiting on the count waits for
                // printing.
                service.WaitFor(() => service.Count("Processed") == 1);
                service.Drop("second.txt");
                service.WaitFor(() => service.Count("Processed") == 2);

                Assert.Equal("content of second.txt", File.ReadAllText(Path.Combine(service.Folder("Converted"), "second.tif")));
                Assert.True(File.Exists(Path.Combine(service.Folder("Converted"), "first.tif")));
                Assert.Empty(Directory.GetFiles(service.Folder("Monitored")));
                Assert.Contains("Printing was started, " + Path.Combine(service.Folder("Monitored"), "second.txt"), service.Log);
                Assert.Contains("Printing was successful. Output file: ", service.Log);

                // A name dropped again once its first copy is processed is printed under a numbered name.
                service.Drop("second.txt");
                // The repeated second.txt must be moved under the numbered name, leaving the first
                // copy untouched.
                service.WaitFor(() => File.Exists(Path.Combine(service.Folder("Processed"), "second(1).txt")));

                service.Stop();
                Assert.True(service.Exited(20));
                // After SIGTERM the process must exit within 20 seconds, with the stopped line
                // last in the log.
                Assert.EndsWith("Auto-print Service C# Sample stopped\n", service.Log);
            }
        }

        [Fact]
        public void StartWaitsForTheSpoolerAndGoesOnOnceItRuns()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                service.Drop("first.doc");
                // The scheduler is killed before start and restarted once the service logs its
                // absence, and the file present at start must still be printed.
                service.StartWithoutSpooler(() => Start(service, "BlackIce_TIFF"));
                service.WaitFor(() => service.Count("Processed") == 1);
            }
        }

        [Fact]
        public void AFileDeletedRightAfterItArrivesIsPassedOver()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                Start(service, "BlackIce_TIFF");
                service.WaitFor(() => service.Log.Contains("Auto-print Service C# Sample started"));
                service.Drop("gone.tmp.doc");
                // Deleting the file at once means the watcher may report a file that is gone, and
                // later.doc shows the service still works afterwards.
                File.Delete(Path.Combine(service.Folder("Monitored"), "gone.tmp.doc"));
                service.Drop("later.doc");
                service.WaitFor(() => service.Count("Processed") == 1);
                // The watcher's handler for the deleted file has returned.
                Assert.False(service.KeepsAProcessorBusy());
            }
        }

        [Fact]
        public void AppliesTheConfiguredProfileAroundTheBatchAndRestoresThePrinter()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                service.Drop("a.doc");
                service.Drop("b.doc");
                Start(service, "BlackIce_TIFF", "\nProfile=Merged PDF");
                // Waiting also for the log's waiting line makes sure the batch, and the restoring
                // of the printer, has finished before the printer file is read.
                service.WaitFor(() => service.Count("Processed") == 2 && service.Log.Contains("waiting..."));

                Assert.Equal("content of a.doccontent of b.doc".Length, new FileInfo(Path.Combine(service.Folder("Converted"), "Merged.pdf")).Length);
                string printer = File.ReadAllText(Path.Combine(service.Folder("printers"), "BlackIce_TIFF.ini"));
                Assert.Contains("FileExtension=tif", printer.Split(new[] { "[Profile" }, System.StringSplitOptions.None)[0]);
                Assert.DoesNotContain("TempProfile", printer);
            }
        }

        [Fact]
        public void AFailedPrintGoesToFailed()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                service.Drop("bad.doc");
                // A folder sitting where bad.tif would go is expected to make the print fail and
                // send the file to Failed.
                Directory.CreateDirectory(Path.Combine(service.Folder("Converted"), "bad.tif"));
                Start(service, "BlackIce_TIFF");
                service.WaitFor(() => service.Count("Failed") == 1);

                Assert.Contains("Error printing: " + Path.Combine(service.Folder("Monitored"), "bad.doc"), service.Log);
                Assert.Equal(0, service.Count("Processed"));
            }
        }

        [Fact]
        public void AMissingSettingOrAnUnsupportedPrinterStopsTheServiceWithItsReason()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                // Without the folder keys the service must stop by itself, naming the missing
                // Monitored Directory in its log.
                service.Start(Ini, "AutoPrint Service", "\n[Printer Settings]\nPrinter Name=BlackIce_TIFF");
                Assert.True(service.Exited(30));
                Assert.Contains("Error reading Monitored Directory from ", service.Log);
                Assert.EndsWith("Auto-print Service C# Sample stopped\n", service.Log);
            }
            using (ServiceRunner service = new ServiceRunner())
            {
                // An unsupported printer name must likewise stop the service, with the name quoted
                // in the log.
                Start(service, "BlackIce_Old");
                Assert.True(service.Exited(30));
                Assert.Contains("\"BlackIce_Old\" cannot be used with Auto-print SDK Demo", service.Log);
            }
        }
    }
}
