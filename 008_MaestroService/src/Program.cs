/*
 * Hands a single service instance to ServiceBase.Run, which blocks while the Service Control
 * Manager drives it.
 */
using System.ServiceProcess;

namespace MaestroService
{
    static class Program
    {
        static void Main()
        {
            var ServicesToRun = new ServiceBase[] { new MaestroService() };
            ServiceBase.Run(ServicesToRun);
        }
    }
}
