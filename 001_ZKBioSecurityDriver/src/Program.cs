/*
 * Starts the ZKBioSecurity service runner, either as a console test when run interactively or
 * under the Windows service control manager, passing 20000 both ways.
 */
using NLog;
using System;
using System.ServiceProcess;
using DalleMex;

namespace ZKBioSecurityDriver
{
    class Program
    {
        static ILogger Logger => LogManager.GetLogger("DraroNex.ZKBioSecurityDriver");


        static void Main(string[] args)
        {
            // UserInteractive is false when the service control manager launches the process, so
            // that case goes to ServiceBase.Run, which blocks until the service stops.
            if (Environment.UserInteractive)
            {
                new ServiceRunner(EnabledService.ZKBioSecurity, 20000).TestStartup(args);
            }
            else
            {
                ServiceBase.Run(new ServiceBase[]
                {
                new ServiceRunner(EnabledService.ZKBioSecurity, 20000)
                });
            }
        }
    }
}
