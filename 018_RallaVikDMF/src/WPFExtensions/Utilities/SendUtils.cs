using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Microsoft.Office.Interop.Outlook;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Sends SharePoint files and locations by e-mail through Outlook (Send Link / Send File of the
    /// Outlook add-in): as links in the body or as downloaded attachments.
    /// </summary>
    public static class SendUtils
    {
        public enum SendType { Link, Attachment }

        public static string GetAbsoluteUriForTreeItem(TreeItemVM item) =>
            Uri.TryCreate(item?.Path, UriKind.Absolute, out var uri) ? uri.AbsoluteUri : item?.Path;

        /// <summary>Puts the link at the start of the mail's body: after its &lt;body&gt; tag, or first when there is none.</summary>
        public static void InsertLinkIntoEmail(MailItem mail, string absoluteUri, string name)
        {
            var html = mail.HTMLBody ?? string.Empty;
            var body = System.Text.RegularExpressions.Regex.Match(html, "<body[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            var at = body.Success ? body.Index + body.Length : 0;
            mail.HTMLBody = html.Insert(at, Link(absoluteUri, name) + "<br/>");
        }

        /// <summary>
        /// Puts the items into mail (a new one, shown to the user, when null) as links or attachments;
        /// the mail is sent when sendNow.
        /// </summary>
        public static async Task SendItemsAsync(Application outlook, List<FileListItem> items, SendType sendType, bool sendNow, MailItem mail)
        {
            var newMail = mail == null;
            mail ??= (MailItem)outlook.CreateItem(OlItemType.olMailItem);
            items = items?.Select(i => i.GetActualItem()).ToList() ?? new List<FileListItem>();
            if (newMail) mail.Subject = string.Join(", ", items.Select(i => i.FileName));
            if (sendType == SendType.Link)
            {
                mail.HTMLBody = string.Join("<br/>", items.Select(i => Link(i.FullFilePath, i.FileName))) + "<br/>" + mail.HTMLBody;
            }
            else
            {
                var folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                var job = Guid.NewGuid();
                foreach (var item in items)
                {
                    var localPath = Path.Combine(folder, item.FileName);
                    await item.Download(localPath, job);
                    mail.Attachments.Add(localPath);
                }
            }

            if (sendNow) mail.Send();
            else if (newMail) mail.Display();
        }

        private static string Link(string url, string name) =>
            $"<a href=\"{WebUtility.HtmlEncode(url)}\">{WebUtility.HtmlEncode(name)}</a>";
    }
}
