using System.ServiceProcess;

namespace AutoPrintService
{
    static class Program
    {
        /// <summary>
        /// The service's start: the service manager (here mono-service) runs the service from it.
        /// </summary>
        static void Main()
        {
            ServiceBase.Run(new AutoPrintService());
        }
    }
}
