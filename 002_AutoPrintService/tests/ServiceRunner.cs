using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace TestSupport
{
    /// <summary>
    /// Runs a copy of the service program under mono-service, as the README starts it, with its
    /// own .ini beside it and folders of its own.
    /// </summary>
    public sealed class ServiceRunner : IDisposable
    {
        public readonly string Root;
        public readonly string LogFile;
        Process process;

        public ServiceRunner()
        {
            Root = Path.Combine(Path.GetTempPath(), "svc-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(Path.Combine(Root, "Monitored"));
            LogFile = Path.Combine(Root, "service.txt");
            // The printer stand-in's folder: a fresh copy of the sample printers.
            Directory.CreateDirectory(Path.Combine(Root, "printers"));
            foreach (string f in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "printers")))
                File.Copy(f, Path.Combine(Root, "printers", Path.GetFileName(f)));
        }

        public string Folder(string name) { return Path.Combine(Root, name); }

        public void Drop(string name, string text = null)
        {
            File.WriteAllText(Path.Combine(Root, "Monitored", name), text ?? "content of " + name);
        }

        /// <summary>Starts the service with the .ini lines given; the folder keys point into Root.</summary>
        public void Start(string iniName, string section, string settings)
        {
            string bin = Path.Combine(Root, "bin");
            Run("cp", "-a \"" + AppDomain.CurrentDomain.BaseDirectory + "\" \"" + bin + "\"");
            File.WriteAllText(Path.Combine(bin, iniName), "[" + section + "]\nlogfile=" + LogFile + "\nStartup Delay=0\n" + settings
                .Replace("{root}", Root) + "\n");
            ProcessStartInfo start = new ProcessStartInfo("mono-service", "--no-daemon -l:\"" + Path.Combine(Root, "lock") + "\" -d:/ \"" + Path.Combine(bin, "AutoPrintService.exe") + "\"");
            start.UseShellExecute = false;
            start.EnvironmentVariables["BLACKICE_PRINTERS"] = Path.Combine(Root, "printers");
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            process = Process.Start(start);
        }

        public string Log { get { return File.Exists(LogFile) ? File.ReadAllText(LogFile) : ""; } }

        public void WaitFor(Func<bool> done, int seconds = 40)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (!done())
            {
                if (DateTime.Now > end)
                    throw new TimeoutException("The service did not get there in time. Its log:\n" + Log);
                Thread.Sleep(200);
            }
        }

        /// <summary>The processor time the service has used so far, from /proc (user and system ticks).</summary>
        TimeSpan Cpu
        {
            get
            {
                string[] stat = File.ReadAllText("/proc/" + process.Id + "/stat").Split(')')[1].Split(' ');
                return TimeSpan.FromSeconds((long.Parse(stat[12]) + long.Parse(stat[13])) / 100.0);
            }
        }

        /// <summary>Whether the service keeps a processor busy for more than half of two seconds.</summary>
        public bool KeepsAProcessorBusy()
        {
            TimeSpan before = Cpu;
            Thread.Sleep(2000);
            return Cpu - before >= TimeSpan.FromSeconds(1);
        }

        /// <summary>Starts the service while the CUPS scheduler, its spooler, is stopped, and starts
        /// the scheduler again once the service logs that it waits for it.</summary>
        public void StartWithoutSpooler(Action start)
        {
            Run("pkill", "-x cupsd");
            try
            {
                start();
                WaitFor(() => Log.Contains("Spooler service is not running."));
            }
            finally
            {
                Run("cupsd", "");
            }
        }

        public int Count(string folder) { return Directory.Exists(Folder(folder)) ? Directory.GetFiles(Folder(folder)).Length : 0; }

        public bool Exited(int seconds)
        {
            return process.WaitForExit(seconds * 1000);
        }

        /// <summary>Stops the service as the service manager does: SIGTERM, then OnStop.</summary>
        public void Stop()
        {
            Run("kill", "-TERM " + process.Id);
        }

        static void Run(string file, string args)
        {
            using (Process p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false }))
                p.WaitForExit();
        }

        public void Dispose()
        {
            if (!process.HasExited)
            {
                process.Kill();
                process.WaitForExit();
            }
        }
    }
}
