/*
 * Runs the mail-printing executable under mono and checks the files it leaves. Each test gets its
 * own temporary output folder with a copy of the printer settings. Run passes that folder through
 * the environment, reads the fixed-size result record from standard output and splits it into a
 * code and a message. Print fills in the common arguments, and Out and Read build and read paths
 * under the test's folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

namespace BiPrintEmail.Tests
{
    /// <summary>Runs the helper as its callers do: the .exe with its six arguments.</summary>
    public class EmailPrinterTests
    {
        const string Body = "1", BodyOnly = "2", AttachmentsOnly = "4", Merge = "17", OwnFolder = "257";
        readonly string bin = AppDomain.CurrentDomain.BaseDirectory;
        readonly string output, printers;

        public EmailPrinterTests()
        {
            // xUnit makes a new instance for each test, so each test writes under its own temp
            // folder, named from eight hex digits of a new GUID.
            output = Path.Combine(Path.GetTempPath(), "mail-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            printers = Path.Combine(output, "printers");
            Directory.CreateDirectory(printers);
            // The settings files are copied, so a test that rewrites one, as the preview test
            // does, leaves the build folder's files as they were.
            foreach (string f in Directory.GetFiles(Path.Combine(bin, "printers")))
                File.Copy(f, Path.Combine(printers, Path.GetFileName(f)));
        }

        class Result
        {
            public int ExitCode, Code;
            public string Message;
        }

        Result Run(string keys, params string[] args)
        {
            // Each argument is quoted so that paths with spaces stay whole; an empty target still
            // arrives as an empty argument.
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(bin, "BiPrintEmail.exe") + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")));
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            // The helper reads its printer files from this test's copy. MONO_IOMAP lets
            // Windows-style paths resolve under mono, and SMIME_KEYS is empty when no key folder
            // is given.
            start.EnvironmentVariables["BLACKICE_PRINTERS"] = printers;
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["SMIME_KEYS"] = keys ?? "";
            using (Process p = Process.Start(start))
            using (MemoryStream record = new MemoryStream())
            {
                // Standard output is drained before WaitForExit: waiting first could hang once the
                // child filled the pipe and blocked on its write.
                p.StandardOutput.BaseStream.CopyTo(record);
                p.WaitForExit();
                byte[] bytes = record.ToArray();
                // The record must be exactly 2052 bytes: a four-byte integer code, then 2048 bytes
                // (1024 UTF-16 characters) of NUL-padded message.
                Assert.Equal(2052, bytes.Length);
                string text = Encoding.Unicode.GetString(bytes, 4, 2048);
                // The message is cut at the first NUL, so OK comes back as two characters; with no
                // NUL in the 1024 characters, Substring would throw.
                return new Result { ExitCode = p.ExitCode, Code = BitConverter.ToInt32(bytes, 0), Message = text.Substring(0, text.IndexOf('\0')) };
            }
        }

        Result Print(string mail, string target, string flags, string mode)
        {
            return Run(null, Path.Combine(bin, "data", mail), target, "BlackIce_TIFF", flags, mode, "x");
        }

        string Out(params string[] parts) { return Path.Combine(new[] { output }.Concat(parts).ToArray()); }
        string Read(params string[] parts) { return File.ReadAllText(Out(parts)); }

        [Fact]
        public void PrintsBodyAndAttachmentsIntoTheNamesOfEachModeAndFlag()
        {
            // Mode 6 names the body file after the target plus the printer's extension, mail.tif,
            // and each attachment after its own name, so report.tif and figures.tif sit beside it.
            Result ok = Print("html_attachments.eml", Out("mail"), Body, "6");
            Assert.Equal(0, ok.ExitCode);
            Assert.Equal(0, ok.Code);
            Assert.Equal("OK", ok.Message);
            Assert.Contains("<b>attached</b>", Read("mail.tif"));
            Assert.DoesNotContain("Sales went up.", Read("mail.tif"));
            Assert.Equal("Sales went up.", Read("report.tif"));
            Assert.Equal("month,sales\njan,10\n", Read("figures.tif"));

            // Mode 2 writes the whole output name as given; attachments take its extension.
            Directory.CreateDirectory(Out("pdf"));
            Print("html_attachments.eml", Out("pdf", "body.pdf"), BodyOnly, "2");
            // One expected name needs no sorting; the later checks sort because Directory.GetFiles
            // gives no fixed order.
            Assert.Equal(new[] { "body.pdf" }, Directory.GetFiles(Out("pdf")).Select(Path.GetFileName).ToArray());
            File.Delete(Out("pdf", "body.pdf"));
            Print("html_attachments.eml", Out("pdf", "body.pdf"), AttachmentsOnly, "2");
            Assert.Equal(new[] { "figures.pdf", "report.pdf" }, Directory.GetFiles(Out("pdf")).Select(Path.GetFileName).OrderBy(n => n).ToArray());

            // Merge appends the attachments to the body's file.
            Assert.Equal(0, Print("html_attachments.eml", Out("merged"), Merge, "6").ExitCode);
            string merged = Read("merged.tif");
            // Order is checked by position: the body's markup must come before the attachment's
            // text.
            Assert.True(merged.IndexOf("<b>attached</b>") < merged.IndexOf("Sales went up.") && merged.Contains("jan,10"));

            // Own folder: the output path becomes a folder holding the body and each attachment.
            Assert.Equal(0, Print("html_attachments.eml", Out("own"), OwnFolder, "6").ExitCode);
            Assert.Equal(new[] { "figures.tif", "html_attachments.tif", "report.tif" }, Directory.GetFiles(Out("own")).Select(Path.GetFileName).OrderBy(n => n).ToArray());

            // Mode 1 saves into a folder, mode 10 and 14 append everything to the one file named.
            Directory.CreateDirectory(Out("dir"));
            Assert.Equal(0, Print("html_attachments.eml", Out("dir"), BodyOnly, "1").ExitCode);
            Assert.True(File.Exists(Out("dir", "html_attachments.tif")));
            Assert.Equal(0, Print("html_attachments.eml", Out("all.pdf"), Body, "10").ExitCode);
            Assert.Contains("jan,10", Read("all.pdf"));
            Assert.Contains("<b>attached</b>", Read("all.pdf"));
        }

        [Fact]
        public void AttachmentsOfOneNameArePrintedEach()
        {
            // Both attachments are named note, so the second becomes note(1) and neither
            // overwrites the other.
            Assert.Equal(0, Print("same_names.eml", Out("notes"), AttachmentsOnly, "6").ExitCode);
            Assert.Equal("First note.", Read("note.tif"));
            Assert.Equal("Second note.", Read("note(1).tif"));
        }

        [Fact]
        public void PreviewModePrintsIntoThePrintersOwnFolder()
        {
            // The printer file's placeholder output folder is replaced with this test's preview
            // folder, so mode 0 with an empty target writes where the test looks.
            File.WriteAllText(Path.Combine(printers, "BlackIce_TIFF.ini"), File.ReadAllText(Path.Combine(printers, "BlackIce_TIFF.ini")).Replace(@"<<HOME>>\BlackIceOutput", Out("preview")));
            Directory.CreateDirectory(Out("preview"));
            Assert.Equal(0, Print("text_only.eml", "", BodyOnly, "0").ExitCode);
            Assert.True(File.Exists(Out("preview", "text_only.tif")));
        }

        [Fact]
        public void TextBodyBecomesHtmlAndSignaturesAreRemoved()
        {
            Print("text_only.eml", Out("text"), Body, "6");
            // The text body is HTML-escaped, with < turned into &lt; and & into &amp;, and set in
            // a pre block.
            Assert.Contains("<pre>Prices &lt; 10 &amp; rising.", Read("text.tif"));
            Assert.Contains("text/html", Read("text.tif"));

            Assert.Equal(0, Print("signed.eml", Out("signed"), Body, "6").ExitCode);
            Assert.Contains("<pre>Signed words.", Read("signed.tif"));
            Assert.DoesNotContain("pkcs7-signature", Read("signed.tif"));
        }

        [Fact]
        public void EncryptedMailIsDecryptedWithAKeyElseRefusedWith134()
        {
            string mail = Path.Combine(bin, "data", "encrypted.eml");
            // With SMIME_KEYS empty there is no key: 134 comes back as both exit status and record
            // code, and no output file is made.
            Result refused = Run(null, mail, Out("secret"), "BlackIce_TIFF", Body, "6", "x");
            Assert.Equal(134, refused.ExitCode);
            Assert.Equal(134, refused.Code);
            Assert.False(File.Exists(Out("secret.tif")));

            Result ok = Run(Path.Combine(bin, "data", "keys"), mail, Out("secret"), "BlackIce_TIFF", Body, "6", "x");
            Assert.Equal(0, ok.ExitCode);
            Assert.Contains("Secret words.", Read("secret.tif"));
        }

        [Fact]
        public void OutlookMessagePrintsItsBodyAndAttachment()
        {
            Assert.Equal(0, Print("outlook.msg", Out("outlook"), Body, "6").ExitCode);
            Assert.Contains("Hello from Outlook.", Read("outlook.tif"));
            Assert.Equal("Attached notes.", Read("notes.tif"));
        }

        [Fact]
        public void ErrorsGiveTheirCodes()
        {
            Result few = Run(null, "a", "b", "c");
            Assert.Equal(160, few.ExitCode);
            Assert.Equal("Invalid arguments number counter. One or more parameter(s) is missing.", few.Message);

            Result missing = Print("missing.eml", Out("x"), Body, "6");
            Assert.Equal(133, missing.ExitCode);
            Assert.Equal(133, missing.Code);

            // The printer cannot write into a folder that does not exist: its own error code.
            Result failed = Print("text_only.eml", Out("none", "x.pdf"), Body, "2");
            // Exit status 4 and record code 135 differ here, so the printer's own error is found
            // only in the record.
            Assert.Equal(4, failed.ExitCode);
            Assert.Equal(135, failed.Code);
            Assert.Contains("The output file cannot be written.", failed.Message);
        }
    }
}
