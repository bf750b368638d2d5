/*
 * Collects starting field values in a case-insensitive table, then shows a properties window for
 * the list that holds Path and keeps the metadata prompter if the user confirms. ShowDialogAsync
 * copies Values into a dictionary, resolves the server, location and cached list client for Path,
 * builds the window, then applies Title and the owner handle before showing it. MetadataPrompter
 * is cleared at the start of every call, so afterwards it is non-null only when the dialog was
 * confirmed.
 */
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.FileOperations;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceProxy.Cache;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions;
using RallaVik.SharePoint.Types;
using System;
using System.Collections;
using System.ComponentModel;
using System.Linq;
using System.Windows.Interop;

namespace RallaVik.DMF.Interop
{
    public class DMFItemPropertiesDialog
    {
        public string Title { get; set; }
        public string Path { get; }
        public Hashtable Values { get; }
        public IMetadataPrompter MetadataPrompter { get; private set; }

        public DMFItemPropertiesDialog(string path)
        {
            Path = path;
            // Keys ignore case, so setting "title" and then "Title" writes one entry.
            Values = new Hashtable(StringComparer.OrdinalIgnoreCase);
        }

        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ShowDialog()
        {
            // Both synchronous overloads always throw; callers must use ShowDialogAsync.
            throw new NotImplementedException("ShowDialog is obsolete. Use ShowDialogAsync.");
        }

        [Obsolete]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ShowDialog(IntPtr ownerHandle)
        {
            throw new NotImplementedException("ShowDialog is obsolete. Use ShowDialogAsync.");
        }

        public async System.Threading.Tasks.Task ShowDialogAsync()
        {
            await ShowDialogAsync(IntPtr.Zero);
        }

        public async System.Threading.Tasks.Task ShowDialogAsync(IntPtr ownerHandle)
        {
            MetadataPrompter = null;

            // Each key and value is cast to string, so a non-string entry throws
            // InvalidCastException here.
            var values = Values?.Cast<DictionaryEntry>().ToDictionary(de => (string)de.Key, de => (string)de.Value, StringComparer.OrdinalIgnoreCase);
            var dmfServer = DMFUtilities.ServerCollection.Current[Path];
            var dmfLocation = SPLocation.FromPath(Path);
            // The list client comes from a cache keyed by the location's list path.
            var listSPClient = ListContextCache.Get(dmfLocation.ListPath).ListCache.GetList(dmfLocation.ListTitle, dmfLocation.ListPath, dmfServer, dmfLocation.ListPath);
            var listsProxy = new ListsServiceClient(Path, dmfServer);

            var window = await FilePropertiesHelper.CreatePropertiesDialogAsync(listSPClient, listsProxy, dmfServer, values);

            if (!string.IsNullOrEmpty(Title))
            {
                window.Title = Title;
            }

            // IntPtr.Zero, which the parameterless overload passes, leaves the window without an
            // owner.
            if (ownerHandle != IntPtr.Zero)
            {
                new WindowInteropHelper(window).Owner = ownerHandle;
            }

            MetadataPrompter = FilePropertiesHelper.ShowPropertiesDialog(window) ? window.PropertyDiscovery.metadataPrompter : null;
        }
    }
}
