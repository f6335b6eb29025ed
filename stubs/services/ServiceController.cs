// STAND-IN for System.ServiceProcess.ServiceController (the service manager's client), which Mono
// does not implement. The service's own name is Running while its process runs and Stopped after
// Stop(), which sends the process SIGTERM: mono-service turns that into OnStop. "Spooler" is
// Running while the CUPS scheduler answers on this machine. Status keeps the value it first read
// until Refresh(); WaitForStatus refreshes it on each poll.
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
        ServiceControllerStatus? status;

        public ServiceController(string name)
        {
            this.name = name;
        }

        public ServiceControllerStatus Status
        {
            get
            {
                if (status == null)
                    status = Query();
                return status.Value;
            }
        }

        public void Refresh()
        {
            status = null;
        }

        ServiceControllerStatus Query()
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

        public void WaitForStatus(ServiceControllerStatus status)
        {
            for (Refresh(); Status != status; Refresh())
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
