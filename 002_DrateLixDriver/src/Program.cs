/*
 * Chooses how to start the ADR service runner (built with 22000) from whether the process is
 * interactive. Both branches log a startup message, then either run a test startup with the
 * command-line arguments or hand the runner to the service host.
 */
using System;
using log4net;
using System.Reflection;
using System.ServiceProcess;
using LibConfig;
using DalleMex;

namespace DrateLixDriver
{
   internal static class Program
   {
      /// <summary>
      /// The main entry point for the application.
      /// </summary>
      static void Main(string[] args)
      {
         // UserInteractive is false when the Windows service control manager starts the process,
         // which selects the service branch.
         if (Environment.UserInteractive)
         {
            var serviceRunner = new DalleMex.ServiceRunner(EnabledService.ADR, 22000);
            LogManager.GetLogger("Startup").Debug("Start Log4Net");

            serviceRunner.TestStartup(args);
            return;
         }
         else
         {
            var serviceRunner = new DalleMex.ServiceRunner(EnabledService.ADR, 22000);
            LogManager.GetLogger("Startup").Debug("Start Log4Net");

            ServiceBase.Run(new ServiceBase[] { serviceRunner });
         }
      }
      private static readonly log4net.ILog Log4NetLogger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
   }

}
