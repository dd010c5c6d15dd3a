/*
 * Runs the MilestoneDriver ServiceRunner directly with the arguments when interactive, otherwise
 * hands it to the Windows service control manager.
 */
namespace MilestoneDriver
{
	using System;
	using System.ServiceProcess;
	using DalleMex;

	internal static class Program
	{
		private static void Main(String[] args)
		{
			// ServiceBase.Run needs a process started by the service control manager, so console
			// launches take the direct test path.
			if (Environment.UserInteractive)
			{
				new ServiceRunner(EnabledService.MilestoneDriver, 30302).TestStartup(args);
			}
			else
			{
				var Service = new ServiceRunner(EnabledService.MilestoneDriver, 30302);
				ServiceBase.Run(new ServiceBase[] { Service });
			}
		}
	}
}
