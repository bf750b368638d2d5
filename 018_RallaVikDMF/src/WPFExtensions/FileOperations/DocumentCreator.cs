using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.CreateNewDocument
{
    /// <summary>
    /// The "new document from an Office template" menu: one item per Word, Excel or PowerPoint template in the user's
    /// Office templates folder. A click starts a new document from the template (the shell's "new" verb).
    /// </summary>
    public class DocumentCreator
    {
        private static readonly string[] s_templateExtensions = { ".dotx", ".dotm", ".dot", ".xltx", ".xltm", ".xlt", ".potx", ".potm", ".pot" };

        public event RoutedEventHandler MenuItemOnClick;

        public mvMenuItem CreateMenuItems()
        {
            var menu = new mvMenuItem { Header = "Office Template" };
            var folder = new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates"));
            var templates = folder.Exists ? folder.GetFiles().Where(f => s_templateExtensions.Contains(f.Extension, StringComparer.OrdinalIgnoreCase)) : Enumerable.Empty<FileInfo>();
            foreach (var template in templates.OrderBy(f => f.Name))
            {
                var item = new mvMenuItemDocumentTemplate(template, template.Name);
                item.Click += Item_Click;
                menu.Items.Add(item);
            }
            menu.IsEnabled = menu.Items.Count > 0;
            return menu;
        }

        private void Item_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Process.Start(new ProcessStartInfo(((mvMenuItemDocumentTemplate)sender).DocumentTemplate.FullName) { Verb = "new", UseShellExecute = true });
                MenuItemOnClick?.Invoke(sender, e);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.DMFMessageBox.ShowError();
            }
        }
    }
}
