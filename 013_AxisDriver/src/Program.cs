/*
 * Builds a ServiceRunner for the Axis service with the value 26000, then runs it directly when
 * interactive or through the Windows service host otherwise.
 */
using System;
using DalleMex;

namespace AxisDriver
{
	class Program
	{
		static NLog.ILogger Logger => NLog.LogManager.GetLogger("DraroNex.AxisDriver");

		static void Main(string[] args)
		{
			// UserInteractive is false when the service control manager launches the process, so
			// only that case uses ServiceBase.Run.
			if (Environment.UserInteractive)
			{
				var runner = new ServiceRunner(EnabledService.Axis, 26000);
				runner.TestStartup(args);
			}
			else
			{
				var runner = new ServiceRunner(EnabledService.Axis, 26000);
				System.ServiceProcess.ServiceBase.Run(runner);
			}
		}
	}
}
