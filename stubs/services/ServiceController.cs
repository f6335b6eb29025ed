// STAND-IN for System.ServiceProcess.ServiceController (the service manager's client), which Mono
// does not implement. The service's own name is Running while its process runs and Stopped after
// Stop(), which sends the process SIGTERM: mono-service turns that into OnStop. "Spooler" is
// Running while the CUPS scheduler answers on this machine.
using System;
using System.Diagnostics;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Threading;

namespace AutoPrintService
{
    public class ServiceController
    {
        [DllImport("libc")]
        static extern int kill(int pid, int signal);

        const int SIGTERM = 15;
        static bool stopped;
        readonly string name;

        public ServiceController(string name)
        {
            this.name = name;
        }

        public ServiceControllerStatus Status
        {
            get
            {
                if (name != "Spooler")
                    return stopped ? ServiceControllerStatus.Stopped : ServiceControllerStatus.Running;
                try
                {
                    using (TcpClient cups = new TcpClient())
                        return cups.ConnectAsync("localhost", 631).Wait(1000) ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped;
                }
                catch (Exception)
                {
                    return ServiceControllerStatus.Stopped;
                }
            }
        }

        public void WaitForStatus(ServiceControllerStatus status)
        {
            while (Status != status)
                Thread.Sleep(250);
        }

        public void Stop()
        {
            stopped = true;
            kill(Process.GetCurrentProcess().Id, SIGTERM);
        }

        public void Close()
        {
        }
    }
}
