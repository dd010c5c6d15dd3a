// DraroTia.cs
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
namespace DraroTia
{
	class Program
	{		
		static string _logFileName = string.Empty;
		
		static StreamWriter logWriter = null;
		
		static void Main(string[] args)
		{
			try
			{
				// A relative folder is cut off the full names of its files, so it is made full first.
				args[0] = Path.GetFullPath(args[0]);
				// The trailing separator keeps that prefix length exact; "C:\data" becomes
				// "C:\data\" (8 chars), so "C:\data\a.txt" yields "a.txt".
				string sourceDirectory = args[0].EndsWith(Path.DirectorySeparatorChar.ToString()) ? args[0] : args[0] + Path.DirectorySeparatorChar;
				string zipFile = args[1];	
				
				_logFileName = zipFile.Replace(".zip",".log");
										
				using (FileStream zipToOpen = new FileStream(zipFile, FileMode.Create))
				{
					DirectoryInfo di = new DirectoryInfo(sourceDirectory);
					DirectoryInfo[] directories = di.GetDirectories("*.*", SearchOption.AllDirectories);
					FileInfo[] files = di.GetFiles("*.*", SearchOption.AllDirectories);
					
					using (ZipArchive archive = new ZipArchive(zipToOpen, ZipArchiveMode.Create))
					{
						//Directories
						foreach (DirectoryInfo directory in directories)
						{
							// A trailing slash marks a folder entry, so empty folders are
							// kept.
							archive.CreateEntry(directory.FullName.Remove(0,sourceDirectory.Length) + "/");
						}
						//Files
						foreach (FileInfo file in files)
						{
							// Stripping the source prefix gives a relative entry name, so the
							// archive holds no drive or root path.
							string zipEntryName = file.FullName.Remove(0,sourceDirectory.Length);					
							try
							{
								archive.CreateEntryFromFile(file.FullName, zipEntryName);						
								Console.WriteLine("Archived : " + file.FullName);
							}
							catch (Exception e)
							{
								WriteLogFile(file.FullName);
								Console.WriteLine("Could Not zip : " + zipEntryName);
							}
						}
					}
				}
					
				// Flushes and closes the log, if one was opened.
				if(logWriter != null)
				{
					logWriter.Close();
					logWriter.Dispose();
				}
			}
			catch (Exception e)
			{
				Console.WriteLine("ERROR");
				Console.WriteLine(e.StackTrace);
			}
		}	
		
		static void WriteLogFile(string s)
		{
			try
			{
				if(logWriter == null)
				{
					// The log is opened on the first failure, so a run where every file is added
					// creates no log.
					logWriter = new StreamWriter(_logFileName);
				}
				
				logWriter.WriteLine(s);
			}
			catch
			{
			}
		}
	}
}
