using System.ServiceProcess;

namespace Jaldanix.Vic.UpdateService
{
    internal static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main()
        {
            ServiceBase[] ServicesToRun = new ServiceBase[] { new UpdateService() };
            // Blocks until the service stops; it only works when launched by the service control
            // manager.
            ServiceBase.Run(ServicesToRun);
        }
    }
}
