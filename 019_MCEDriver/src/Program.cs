/*
 * Runs the driver in two ways: when run interactively it calls TestStartup with the command-line
 * arguments; otherwise it hands a new MCEDriver to the service control manager through
 * ServiceBase.Run.
 */
using System;
using System.ServiceProcess;

namespace MCEDriver
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            if (Environment.UserInteractive)
            {
                var driver = new MCEDriver();

                driver.TestStartup(args);
            }
            else
            {
                ServiceBase[] ServicesToRun;

                ServicesToRun = new ServiceBase[] { new MCEDriver() };

                ServiceBase.Run(ServicesToRun);
            }
        }
    }
}
