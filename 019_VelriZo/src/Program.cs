/*
 * Opens a document from a path given on the command line, either read-only or read-write, and sets
 * the process exit code to 0 on success or 1 on failure. Main installs the shared open-file helper
 * first. With -openactivex it opens the document through the SharePoint.OpenDocuments COM control,
 * and otherwise through that helper.
 */
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace VelriZo
{
	/// <summary>
	/// Utility for opening files specified by a DMF.FileLink Url.<br />
	/// Main purpose is to launch Office/OpenOffice to open files as read/write rather than read-only
	/// since Internet Explorer cannot open SharePoint/DMF files read-write.
	/// </summary>
	class Program
	{
		static async Task Main(string[] args)
		{
			OpenFileHelper.Current = new LorneLor.OpenFileHelper();
			try
			{
				// With no arguments, args[0] throws, and the catch below turns that into exit code
				// 1.
				Trace.WriteInformation("File Launcher with parameter: " + args[0]);

				var path = args[0];
				var readOnly = args.Any(x => x.Equals("-readonly", StringComparison.InvariantCultureIgnoreCase));
				if (args.Any(x => x.Equals("-openactivex", StringComparison.InvariantCultureIgnoreCase)))
				{
					Environment.ExitCode = OpenWithActiveX(path, readOnly) ? 0 : 1;
					return;
				}

				await OpenFileAsync(path, readOnly);
				Environment.ExitCode = 0;
			}
			catch (Exception exc)
			{
				Trace.WriteError($"Failed to open file. {exc}");
				Environment.ExitCode = 1;
			}
		}

		public static Task OpenFileAsync(string path, bool readOnly)
		{
			path = UrlUtility.ConvertProtocolHandlerUriToUrl(path);
			// The document opens read-write only when the -readonly flag is absent and the
			// read-only-by-default setting is off.
			if (!readOnly && !DMFSettings.Current.OpenDocsAsReadOnlyByDefault.Value)
			{
				return OpenFileHelper.Current.OpenAsync(path);
			}
			return OpenFileHelper.Current.OpenReadOnlyAsync(path);
		}

		private static bool OpenWithActiveX(string path, bool readOnly)
		{
			try
			{
				var controlType = Type.GetTypeFromProgID("SharePoint.OpenDocuments");
				if (controlType == null)
				{
					Trace.WriteWarning("Could not find ActiveX Control \"SharePoint.OpenDocuments\"");
					return false;
				}
				// The UNC path is used only for the existence check; the control receives the
				// original path.
				var uncPath = FileHelper.EnsureUncPathAndCookies(path);
				if (!System.IO.File.Exists(uncPath))
				{
					Trace.WriteWarning("Couldn't determine whether '" + uncPath + "' exists. Open with ActiveX control might not succeed.");
				}
				var openDocuments = Activator.CreateInstance(controlType);
				var result = controlType.InvokeMember(
						readOnly ? "ViewDocument" : "EditDocument",
						System.Reflection.BindingFlags.InvokeMethod,
						null,
						openDocuments,
						new object[] { path });
				// A non-bool result from the control counts as failure.
				return result is bool ? (bool) result : false;
			}
			catch (Exception exc)
			{
				Trace.WriteError($"Failed to open file. {exc}");
				// Rethrowing lets Main log the error again and set exit code 1.
				throw;
			}
		}
	}
}
