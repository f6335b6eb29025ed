/*
 * Runs the print service through ServiceRunner and checks the folders and log it leaves. Start
 * writes the settings file: the folder keys, any extra lines, then a printer section listing each
 * name of a comma-separated pool. Tests drop files into the monitored folder before or after
 * start, then wait until the processed or failed counts reach their totals. The cases cover
 * pooling, spooler start-up, vanished files, profiles, failed prints and bad settings.
 */
using System.IO;
using System.Linq;
using TestSupport;
using Xunit;

namespace AutoPrintMultiThreadedService.Tests
{
    public class ServiceTests
    {
        const string Ini = "Auto Print Multi-Threaded Service C# Sample.ini";
        /// <summary>
        /// Each key starts with a newline, so the keys can be appended after other text.
        /// </summary>
        const string Folders = "\nMonitored Directory={root}/Monitored\nProcessed Directory={root}/Processed\nFailed Directory={root}/Failed\nConverted Directory={root}/Converted";

        static void Start(ServiceRunner service, string printers, string more = "")
        {
            string[] names = printers.Split(',');
            // For "BlackIce_TIFF,BlackIce_PDF" this builds Printer Name 1=BlackIce_TIFF and
            // Printer Name 2=BlackIce_PDF, and the count line reads Number of Printers=2.
            string list = string.Concat(names.Select((n, i) => "\nPrinter Name " + (i + 1) + "=" + n));
            // Extra lines go before the printer section, so a Profile line lands among the folder
            // keys.
            service.Start(Ini, "AutoPrint Multi-Threaded Service", Folders + more + "\n[Printer Settings]\nNumber of Printers=" + names.Length + list);
        }

        [Fact]
        public void EveryFileIsPrintedByAFreePrinterOfThePoolThenItStopsOnRequest()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                for (int i = 1; i <= 5; i++)
                    service.Drop("f" + i + ".doc");
                Start(service, "BlackIce_TIFF,BlackIce_PDF");
                // Five files and two printers: all five are already waiting when the service
                // starts.
                service.WaitFor(() => service.Count("Processed") == 5);
                // More files than printers: these print only if every printer went back to the pool.
                for (int i = 6; i <= 8; i++)
                    service.Drop("g" + i + ".doc");
                service.WaitFor(() => service.Count("Processed") == 8);

                string[] outputs = Directory.GetFiles(service.Folder("Converted")).Select(Path.GetExtension).ToArray();
                Assert.Equal(8, outputs.Length);
                // Both printers' extensions must appear, so each printer of the pool printed at
                // least once.
                Assert.Contains(".tif", outputs);
                Assert.Contains(".pdf", outputs);
                Assert.Contains("BlackIce_PDF: Printing was successful. Output file: ", service.Log);
                Assert.Contains("BlackIce_TIFF: Printing was successful. Output file: ", service.Log);

                service.Stop();
                // Stop has to end the process, with the stopped line written last to the log.
                Assert.True(service.Exited(20));
                Assert.EndsWith("Auto-print Multi-Threaded Service C# Sample stopped\n", service.Log);
            }
        }

        [Fact]
        public void StartWaitsForTheSpoolerAndGoesOnOnceItRuns()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                service.Drop("first.doc");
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
                service.WaitFor(() => service.Log.Contains("Auto-print Multi-Threaded Service C# Sample started"));
                // gone.tmp.doc is removed right after it arrives; later.doc still being processed,
                // as the only processed file, shows the service passed over it.
                service.Drop("gone.tmp.doc");
                File.Delete(Path.Combine(service.Folder("Monitored"), "gone.tmp.doc"));
                service.Drop("later.doc");
                service.WaitFor(() => service.Count("Processed") == 1);
                // The watcher's handler for the deleted file has returned.
                Assert.False(service.KeepsAProcessorBusy());
            }
        }

        [Fact]
        public void AppliesTheConfiguredProfileToEachJobAndRestoresThePrinter()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                service.Drop("a.doc");
                service.Drop("b.doc");
                Start(service, "BlackIce_TIFF", "\nProfile=Merged PDF");
                service.WaitFor(() => service.Count("Processed") == 2);

                // The merged file's length equals the two inputs' contents together, so both jobs
                // were appended into the one Merged.pdf the profile names.
                Assert.Equal("content of a.doccontent of b.doc".Length, new FileInfo(Path.Combine(service.Folder("Converted"), "Merged.pdf")).Length);
                string printer = File.ReadAllText(Path.Combine(service.Folder("printers"), "BlackIce_TIFF.ini"));
                // Before the first [Profile section the printer file must read tif again, and no
                // TempProfile may remain.
                Assert.Contains("FileExtension=tif", printer.Split(new[] { "[Profile" }, System.StringSplitOptions.None)[0]);
                Assert.DoesNotContain("TempProfile", printer);
            }
        }

        [Fact]
        public void AFailedPrintGoesToFailedAndThePrinterServesTheNextFile()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                service.Drop("bad.doc");
                service.Drop("good.doc");
                // A folder named bad.tif blocks that output, so bad.doc fails while good.doc on
                // the same printer still prints.
                Directory.CreateDirectory(Path.Combine(service.Folder("Converted"), "bad.tif"));
                Start(service, "BlackIce_TIFF");
                service.WaitFor(() => service.Count("Failed") == 1 && service.Count("Processed") == 1);

                Assert.Contains("BlackIce_TIFF: Error printing: " + Path.Combine(service.Folder("Monitored"), "bad.doc"), service.Log);
            }
        }

        [Fact]
        public void AMissingPrinterNameOrAnUnsupportedPrinterStopsTheServiceWithItsReason()
        {
            using (ServiceRunner service = new ServiceRunner())
            {
                // The count says two printers but only one name is given, so the service stops and
                // logs the missing name.
                service.Start(Ini, "AutoPrint Multi-Threaded Service", Folders + "\n[Printer Settings]\nNumber of Printers=2\nPrinter Name 1=BlackIce_TIFF");
                Assert.True(service.Exited(30));
                Assert.Contains("Error reading printer name 2 from ", service.Log);
                Assert.EndsWith("Auto-print Multi-Threaded Service C# Sample stopped\n", service.Log);
            }
            using (ServiceRunner service = new ServiceRunner())
            {
                Start(service, "BlackIce_PDF,BlackIce_Old");
                Assert.True(service.Exited(30));
                // An unsupported printer in the pool also stops the service, and the log names it.
                Assert.Contains("\"BlackIce_Old\" cannot be used with Auto-print SDK Demo", service.Log);
            }
        }
    }
}
