using DMFUtilities;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.FileOperations;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.TreeView;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using Trace = DMFUtilities.Trace;

namespace RallaVik.DMF.ProtocolHandler
{
    /// <summary>
    /// Protocol handler app.
    /// To be invoked from links in format: dmf:///path_to_folder
    /// </summary>
    public partial class App : Application
    {
        private const string FarmIdQueryStringParam = "farmid=";

        // A link is passed to this handler in the following format: dmf:///url
        // we strip the protocol and execute /open {url} using the shell to open
        // the desired location in DMF Explorer.
        private async void App_Startup(object sender, StartupEventArgs e)
        {
            string path = e.Args[0];
            string farmIdSuffix = string.Empty;
            Server? server = null;
            // The count includes this process, so this is true only when no other handler instance
            // is running; otherwise folder links are not forwarded to DMF Explorer.
            var allowLocationOpen = Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length <= 1;

            try
            {
                DMFApplication.Initialise();
                Trace.WriteInformation($"Protocol handler launched with path parameter: {path}");

                path = UrlUtility.ConvertProtocolHandlerUriToUrl(path);

                var farmId = Guid.Empty;
                var farmIdPos = path.IndexOf(FarmIdQueryStringParam, StringComparison.OrdinalIgnoreCase);
                if (farmIdPos > 0)
                {
                    // Everything after "farmid=" must parse as a GUID, so farmid has to be the
                    // last parameter; otherwise new Guid throws and the catch block takes over.
                    var farmIdStr = path.Substring(farmIdPos + FarmIdQueryStringParam.Length);
                    farmId = new Guid(farmIdStr);
                    farmIdSuffix = FarmIdQueryStringParam + farmId.ToString();
                    // Drops the character just before "farmid=", assumed to be '?', and everything
                    // after it, so "…/Docs?farmid=<guid>" becomes "…/Docs".
                    path = path.Substring(0, farmIdPos - 1);  //remove '?' and parameters
                }

                //note: added path parameter, because path may not stem from the actual server - link from email may direct to a camtasia document that (wrongly?) points to share point link of an entirely different user
                //as long as the path exists, this should be fine
                if (!TryGetServerForUrl(path, farmId, out server))
                {
                    Trace.WriteError($"Server is null for url {path}. Cannot open file or folder.");
                    DMFMessageBox.ShowError(DMFLanguageCentre._GenericError());
                    return;
                }

                if (FilePropertiesHelper.IsDocRedirectionUrl(path))
                {
                    path = FilePropertiesHelper.ResolveRedirectionLink(path, server);
                }

                path = FilePropertiesHelper.GetActualOrLinkedUrl(path, string.Empty, server);
                //ACU 5243 - handle share point odim redirection url
                path = FilePropertiesHelper.ResolveRedirectionLink(path, server);

                // Version history urls are handled before the folder check and never reach the
                // read-only setting below.
                if (UrlUtility.IsSharePointFileHistoryUrl(path))
                {
                    await OpenFileVersionAsync(path, server);
                    return;
                }

                if (PathIsFolder(path))
                {
                    if (!TryOpenPathWithDmfExplorer(path, farmIdSuffix, server, allowLocationOpen))
                    {
                        Trace.WriteError($"Could not navigate to folder location \"{path}\".");
                        DMFMessageBox.ShowError(DMFLanguageCentre._GenericError());
                    }
                }
                else
                {
                    if (DMFSettings.Current.OpenDocsAsReadOnlyByDefault.Value)
                    {
                        await OpenFileHelper.Current.OpenReadOnlyAsync(path);
                        AddFileToRecents(path, server);
                    }
                    else
                    {
                        await OpenFileHelper.Current.OpenAsync(path);
                        AddFileToRecents(path, server);
                    }
                }
            }
            catch (Exception ex)
            {
                // server may still be null and path only partly converted if the failure happened
                // before the server lookup.
                Trace.WriteInformation($"RallaVik DMF ProtocolHandler - Failed to open file.{ex}");
                // Just trying to open file locally failed 
                if (!TryOpenPathWithDmfExplorer(path, farmIdSuffix, server, allowLocationOpen))
                {
                    OpenPathWithProcessStartMethod(path);
                }
            }
            finally
            {
                // Runs on every path, including the early return, so the windowless app always
                // exits.
                Shutdown();
            }
        }

        private static async Task OpenFileVersionAsync(string path, Server server)
        {
            if (FileHelper.IsSupportedPdfType(path))
            {
                await FileHelper.DownloadAndOpenFileVersion(string.Empty, path, path, string.Empty, false);
            }
            else
            {
                FileHelper.OpenOfficeDocumentReadOnly(path);
            }

            // Recents store the regular document url, not the version history url.
            path = UrlUtility.ConvertSharePointFileHistoryUrlToRegularUrl(path);
            AddFileToRecents(path, server);
        }

        public static bool HasDmfInstance(out Process? dmfInstance)
        {
            var processes = Process.GetProcessesByName("LorneLorExplorer");

            //limit to processes running on the same session
            foreach (var process in processes)
            {
                // Explorer instances in other sessions on the same machine are ignored; the first
                // one in this session is used.
                if (process.SessionId == Process.GetCurrentProcess().SessionId)
                {
                    dmfInstance = process;
                    return true;
                }
            }

            dmfInstance = null;
            return false;
        }

        private static bool TryGetServerForUrl(string path, Guid farmId, out Server? server)
        {
            //first try to find a full match
            var fullMatchServer = ServerCollection.Current[DMFStringProcessing.GetPathAuthority(path)];
            if (fullMatchServer != null)
            {
                server = fullMatchServer;
                return true;
            }

            //legacy way, inefficient and flawed
            try
            {
                //we are not aware of the actual server used (search order may not be correct) - try out each server until successfully navigated
                foreach (var s in ServerCollection.Current.GetServers())
                {
                    //first try to find by farm id
                    if (s.FarmId == farmId)
                    {
                        // With an empty farmId, the first server whose FarmId is also empty
                        // matches here, before any path check.
                        server = s;
                        return true;
                    }

                    //farm id unknown - retaining old way
                    if (farmId == Guid.Empty || s.FarmId == Guid.Empty)
                    {
                        //friendlier url
                        //we expect that there is a good chance that the path exists on the correct server - or none at all - instead of a wild mix
                        if (WebAppVM.PathExists(s.path.OriginalString, path.Substring(0, path.LastIndexOf("/", StringComparison.Ordinal))))
                        {
                            // Reached when the parent of path, the text before its last '/',
                            // exists on this server. A path without '/' makes Substring throw,
                            // which ends the search in the warning below.
                            server = s;
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception from one server ends the whole search; later servers are not tried.
                Trace.WriteWarning($"Exception occurred while trying to find corresponding server for protocol handler link: {ex}");
            }

            server = null;
            return false;
        }

        private static bool PathIsFolder(string path)
        {
            //folder assumption: last part of path does not contain a file extension
            //files always have a file extension - file names (not extension!) may contain dots if they lack file extension
            //this may not be foolproof
            var lastSlashPos = path.LastIndexOf('/');
            var lastDotPos = path.LastIndexOf('.');

            // A folder when the last segment has no dot, so ".../Docs/Reports" is a folder and
            // ".../Docs/a.docx" a file; a last segment such as "v1.2" counts as a file.
            return lastDotPos < 0 || lastDotPos < lastSlashPos;
        }

        private static bool TryOpenPathWithDmfExplorer(string path, string farmIdSuffix, Server? server, bool allowLocationOpen)
        {
            try
            {
                // Trim removes leading and trailing slashes before conversion.
                var url = UnicodeURLConverter.ConvertUnicodeURL(path.Trim('/'));
                url = string.IsNullOrWhiteSpace(farmIdSuffix) ? url : $"{url}?{farmIdSuffix}";

                //optional check if path is actual folder
                if (!FilePropertiesHelper.IsPathValidFolderOrList(path, server))
                {
                    //server may be null - may work if relative path
                    //access denied is not interpreted - Open will attempt to navigate to the next valid folder
                    if (server != null && server.IsLiteServer && FilePropertiesHelper.IsDocRedirectionUrl(path))
                    {
                        OpenPathWithProcessStartMethod(path);
                        return true;
                    }

                    Trace.WriteWarning("Folder path may not be valid. Attempting to call DMF to navigate to (or close to) the location.");
                }

                // Reports success without opening anything, so while another handler instance runs
                // the caller shows no error.
                if (!allowLocationOpen)
                {
                    //no additional action required
                    return true;
                }

                if (HasDmfInstance(out var dmfProcess))
                {
                    // The message below has the form "processId|sessionId|url", e.g. "4120|1|"
                    // followed by the url with its farmid query.
                    Trace.WriteInformation($"Opening path in DMFExplorer instance {dmfProcess!.Id}");
                    //attempts to tunnel into DMF Explorer process - may this process may find and open a new window (because we pass on the process id, which will send the message to every process in current session)
                    NamedPipeListener<string>.SendMessage($"{dmfProcess!.Id}{'|'}{dmfProcess.SessionId}{'|'}{url}");
                    return true;
                }

                Trace.WriteInformation("DMFExplorer instance not found.  Attempting to open path in a new DMFExplorer window");
                //no instance running - spawn new process
                var dmfExplorerPath = Path.Combine(ReflectionHelper.GetAssemblyPath(), "LorneLorExplorer.exe");
                // Quotes inside the url become %22 so it stays a single quoted argument.
                Process.Start(dmfExplorerPath, "\"" + url.Replace("\"", "%22") + "\"");
                return true;
            }
            catch (Exception ex)
            {
                Trace.WriteInformation($"Failed to open file or path. Trying path with Process.Start method. {ex}");
                return false;
            }
        }

        private static void OpenPathWithProcessStartMethod(string path)
        {
            try
            {
                var target = UnicodeURLConverter.ConvertUnicodeURL(path.Trim('/'));
                // Only http and https targets are handed to the shell.
                if (!IsWebUrl(target))
                {
                    Trace.WriteError($"Not opening path with Process.Start method, it is not an http or https url: {target}");
                    return;
                }

                var url = "\"" + target + "\"";
                Trace.WriteInformation("Trying path with Process.Start method. OpenUrl:" + url);
                var process = new Process
                {
                    StartInfo = { FileName = target, UseShellExecute = true }
                };
                process.Start();
                return;
            }
            catch (Exception ex)
            {
                Trace.WriteError($"Failed to open with process.Start Method. {ex}");
            }
        }

        private static bool IsWebUrl(string url)
        {
            // Uri reports the scheme in lowercase, so the exact comparison also matches "HTTPS"
            // input.
            return Uri.TryCreate(url, UriKind.Absolute, out var uri)
                   && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
        }

        private static void AddFileToRecents(string path, Server? server)
        {
            try
            {
                // A null server throws here and is only logged as a warning; the file has already
                // been opened.
                RecentFileHelper.AddRecentFile(new Types.RecentFileItem(path, Types.AccessTypes.DocumentLibrary, server!.path.OriginalString, string.Empty));
            }
            catch (Exception ex)
            {
                Trace.WriteWarning($"Failed to add protocol handler file to recents. {ex}");
            }
        }
    }
}
