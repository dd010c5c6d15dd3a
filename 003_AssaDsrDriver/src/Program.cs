/*
 * Starts a ServiceRunner for EnabledService.AssaDsr with the value 28000, either directly or under
 * the Windows service control manager.
 */
using NLog;
using System;
using System.ServiceProcess;
using DalleMex;

namespace AssaDsrDriver
{
    static class Program
    {
        static ILogger Logger => LogManager.GetLogger("DraroNex.AssaDSRDriver");

        static void Main(string[] args)
        {
            // UserInteractive is true when launched from a console or debugger.
            if (Environment.UserInteractive)
            {
                ServiceRunner servicesToRun = new ServiceRunner(EnabledService.AssaDsr,28000);
                servicesToRun.TestStartup(args); //调试用
            }
            else
            {
                ServiceRunner servicesToRun;
                servicesToRun = new ServiceRunner(EnabledService.AssaDsr,28000);
                // Blocks until the service control manager stops the service.
                ServiceBase.Run(servicesToRun);
            }
        }
    }
}
