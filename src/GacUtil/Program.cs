/*
 * Reads a verb and an assembly file from a two-argument command line, loads that file with
 * reflection and passes it to FusionInstall, which does the cache work. Exit code is 0 on success,
 * 1 on bad arguments, a missing file or an exception, and otherwise the nonzero result from
 * Fusion.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace GacUtil
{
	public class Program
	{
		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		static int Main(string[] args)
		{
			Command command = Command.Unknown;
			//if you want to more generalize, adjust the next line
			if(args.Length == 2)
			{
				// Matching is case-sensitive, so "Install" or "/I" leave the command Unknown.
				switch(args[0])
				{
					case "install":
					case "/i":
					case "-i":
						command = Command.Install;
						break;
					case "uninstall":
					case "/u":
					case "-u":
						command = Command.Uninstall;
						break;
				}//end switch
			}
			// This check runs even after an unknown verb, so both the message and the help can
			// print.
			if(args.Length == 2 && !File.Exists(args[1]))
			{
				Console.WriteLine("File Not Found : " + args[1]);
				command = Command.Unknown;
			}
			if(command == Command.Unknown)
			{
				ShowHelp();
				// Bad arguments and missing files exit with 1, so callers can tell them from
				// success.
				return 1;
			}

			Assembly assembly = GetAssembly(args[1]);

			int hr = 0; // default to success
			try
			{
				if(command == Command.Install)//install assembly
				{
					// Install works from the loaded file's full path.
					hr = FusionInstall.AddAssemblyToCache(assembly.Location);
				}
				else if(command == Command.Uninstall)//uninstall assembly
				{
					// Uninstall passes only the simple name, e.g. "myDll" for myDll.dll, with no
					// version or key.
					hr = FusionInstall.RemoveAssemblyFromCache(assembly.GetName().Name);
				}
			}
			catch(Exception ex)
			{
				Console.WriteLine(ex.Message);
				return 1;
			}
			if(hr != 0)
			{
				Console.WriteLine("Install or Uninstall Fail!!");
				// The Fusion result becomes the process exit code.
				return hr;
			}
			return 0;
		}


		private static Assembly GetAssembly(string fileName)
		{
			try
			{
				// On failure this prints the message and returns null, so the use of the result in
				// Main throws inside its try and exits with 1.
				return Assembly.LoadFrom(fileName);
			}
			catch(Exception ex)
			{
				Console.WriteLine(ex.Message);
				return null;
			}

		}

		private static void ShowHelp()
		{
			Console.WriteLine("Usage: gacutil.exe <commands> [ <options> ]");
			Console.WriteLine("Commands:");
			Console.WriteLine("install\t <assembly_path>");
			Console.WriteLine("/i\t <assembly_path>");
			Console.WriteLine("-i\t <assembly_path>");
			Console.WriteLine("Installs an assembly into the global assembly cache.");
			Console.WriteLine("<assembly_path> is the name of the file that contains the assembly manifest\nExample: gacutil.exe install myDll.dll");
			Console.WriteLine();
			Console.WriteLine("uninstall<assembly_path>");
			Console.WriteLine("/u\t <assembly_path>");
			Console.WriteLine("-u\t <assembly_path>");
			Console.WriteLine("Uninstalls an assembly from the global assembly cache.");
			Console.WriteLine("<assembly_path> is the name of the file that contains the assembly manifest\nExample: gacutil.exe uninstall myDll.dll");
			Console.WriteLine();
		}

	}// class
}//namespace
