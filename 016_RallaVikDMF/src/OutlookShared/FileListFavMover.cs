/*
 * Bundles the inputs for moving selected list-view items: a target MAPI folder, the selection, the
 * source library title and server, and a parent window handle. FileListFavMover holds them as
 * read-only Arguments.
 */
using System;
using System.Windows.Forms;




using System.Security.Cryptography;
using System.Web;
using IO = System.IO;
using System.Xml.XPath;

namespace RallaVik.DMF.OutlookShared
{
    using Outlook = Microsoft.Office.Interop.Outlook;
    public class FileListFavMover
    {
        public FileListFavMover()
        {
        }

        public FileListFavMover(MoverArguments args)
        {
            Arguments = args;
        }

        /// <summary>
        /// Only the argument constructor sets this; after the parameterless one it stays null.
        /// </summary>
        public MoverArguments Arguments { get; }

        public class MoverArguments
        {
            public Outlook.MAPIFolder folderObject { get; set; }
            public ListView.SelectedListViewItemCollection selectedItems { get; set; }
            public string sourceLibraryTitle { get; set; }
            public string sourceServer { get; set; }
            public IntPtr parentHandle { get; set; }
            public ListView ListView { get; set; }
            /// <summary>
            /// Runs the delegate on the thread that owns ListView, which UI work from other threads
            /// needs. The five-argument constructor leaves ListView null, so it must be assigned
            /// before this is called.
            /// </summary>
            public object Invoke(Delegate method)
            {
                return ListView.Invoke(method);
            }
                
            public MoverArguments() { }
            public MoverArguments(Outlook.MAPIFolder folder,
                    ListView.SelectedListViewItemCollection items,
                    string sourcelibrarytitle,
                    string sourceserver,
                    IntPtr parenthandle)
            {
                folderObject = folder;
                selectedItems = items;
                sourceLibraryTitle = sourcelibrarytitle;
                sourceServer = sourceserver;
                parentHandle = parenthandle;
            }
        }
    }
}
