using System;
using System.ServiceProcess;

namespace DalleMex
{
    /// <summary>
    /// Start of the drivers that no numbered program hosts (Torus, ILoq, Zenitel, Alocity), in the style of
    /// the driver programs: the first argument names the driver as in EnabledService and DriverNumberEnum,
    /// e.g. `mono-service DalleMex.exe Torus` runs ServiceRunner(EnabledService.Torus, 5678).
    /// </summary>
    internal static class Program
    {
        private static void Main(string[] args)
        {
            var runner = new ServiceRunner((EnabledService)Enum.Parse(typeof(EnabledService), args[0], true),
                (int)Enum.Parse(typeof(DriverNumberEnum), args[0], true));
            if (Environment.UserInteractive)
            {
                runner.TestStartup(args);
            }
            else
            {
                ServiceBase.Run(runner);
            }
        }
    }
}
