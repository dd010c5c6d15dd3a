/*
 * Runs the web video driver as a console test run with its arguments when launched interactively,
 * and otherwise as a Windows service.
 */
using NLog;
using System;
using DalleMex;

namespace VideoDriver
{
    internal class Program
    {
        private static ILogger Logger
        {
            get => LogManager.GetLogger("DraroNex.WebVideoDriver");
        }

        private static void Main(string[] args)
        {
            // UserInteractive is false under the service control manager, so only a console or
            // debugger launch takes this path.
            if (Environment.UserInteractive)
            {
                var manager = new ServiceRunner(
                    EnabledService.WebVideoDriver,
                    30300);
                manager.TestStartup(args);
                return;
            }

            var serviceManager = new ServiceRunner(
                EnabledService.WebVideoDriver,
                30300);
            // ServiceBase.Run blocks, handing the runner to the service control manager until the
            // service stops.
            System.ServiceProcess.ServiceBase.Run(
                new System.ServiceProcess.ServiceBase[]
                {
                    serviceManager
                }
            );
        }
    }
}
