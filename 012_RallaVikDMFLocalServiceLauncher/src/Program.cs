/*
 * Starts the local service executable that sits beside this launcher by handing its path to
 * explorer.exe, and shows a warning dialog with the exception message if the file is missing or
 * starting fails.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace RallaVik.DMF.LocalServiceLauncher
{
	internal static class Program
	{
		[STAThread]
		private static void Main()
		{
			try
			{
				string path = Path.Combine((AppDomain.CurrentDomain.SetupInformation.ApplicationBase), "RallaVik.DMF.LocalService.exe");
				// When WINDIR is unset, the path becomes just "explorer.exe".
				string fileName = Path.Combine((Environment.GetEnvironmentVariable("WINDIR") ?? String.Empty), "explorer.exe");

				if (File.Exists(path) == false)
				{
					// This carries the default message, which the dialog below shows.
					throw new FileNotFoundException();
				}

				Process.Start(new ProcessStartInfo(fileName, path) { UseShellExecute = true });
			}
			catch (Exception ioException)
			{
				MessageBox.Show("Failed to launch local service." + Environment.NewLine + Environment.NewLine + ioException.Message, "RallaVik DMS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}
	}
}
