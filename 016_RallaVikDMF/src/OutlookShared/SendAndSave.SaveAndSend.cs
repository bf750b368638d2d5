using System;
using System.Threading.Tasks;
using DMFOutlookCore;
using DMFUtilities;
using Microsoft.Office.Interop.Outlook;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.OutlookShared
{
    public sealed partial class SendAndSave
    {
        /// <summary>Keeps the add-in's items and explorer and the session's Sent Items folder.</summary>
        private void InitializeProperties(IOutlookItems outlookItems, IOutlookExplorer outlookMefExplorer)
        {
            _outlookItems = outlookItems;
            _outlookMefExplorer = outlookMefExplorer;
            _nameSpace = _application.GetNamespace("MAPI");
            _sentFolder = _nameSpace.GetDefaultFolder(OlDefaultFolders.olFolderSentMail);
            _entryId = _outlookItem.EntryID ?? string.Empty;
            _saveOnSendOperation = SaveOnSendOperation.Save;
        }

        /// <summary>
        /// Saves the mail, then sends it: an outgoing rule that matches files it instead of the dialog (the send goes
        /// ahead); otherwise the save dialog asks where to save it, and a cancelled dialog stops the send.
        /// From Outlook's ItemSend (fromItemSend) the send itself is Outlook's: it goes ahead unless this returns cancelled.
        /// </summary>
        internal async Task<(bool cancelled, bool outgoingRuleMatch)> SendAndSaveItemAsync(bool fromItemSend)
        {
            _sendAndSave = !fromItemSend;
            bool outgoingRuleMatch = await HasPersonalOutgoingRuleMatchAsync(_outlookItem.Item) || await HasCorporateRuleMatchAsync(_outlookItem.Item);
            if (outgoingRuleMatch)
            {
                _saveOnSendOperation = SaveOnSendOperation.ProcessOutgoingRule;
                if (!fromItemSend)
                    SendEmailItem(true);
                return (true, true);
            }

            await SaveAsync();
            if (!_complete)
            {
                _saveOnSendOperation = SaveOnSendOperation.Cancel;
                return (true, false);
            }

            if (!fromItemSend)
                SendEmailItem(false);
            return (false, false);
        }

        /// <summary>Saves the mail where the user chooses in the save dialog; no location chosen, nothing saved.</summary>
        public async Task SaveAsync()
        {
            _complete = false;
            _outlookItem.Save();
            SetFormattedEmailFileName();
            SaveDialog saveDialog = ShowSaveDialog(_formattedFileName, null);
            if (string.IsNullOrEmpty(saveDialog.ListFullURL))
                return;

            _listName = saveDialog.ListName;
            ListFullUrl = saveDialog.ListFullURL;
            _urlDisplayName = saveDialog.UrlDisplayName;
            _webAppUrl = saveDialog.Server?.path?.OriginalString.Trim('/');
            string fileName = string.IsNullOrEmpty(saveDialog.FileName) ? _formattedFileName : saveDialog.FileName;
            saveDialog.Close();
            await SaveToAsync(fileName, saveDialog.Server);
        }

        /// <summary>Uploads the mail to ListFullUrl (the location already chosen) as fileName.</summary>
        internal async Task SaveToAsync(string fileName, ServiceTypes.Server server)
        {
            using (var explorer = new clsOutlookExplorer())
            {
                await explorer.SaveEmailObjectAsync(_application, _outlookItem.Item, _outlookItems, _currentUser, false, fileName, _mvTag, false,
                    PredictiveEmailFilingCondition.To.ToString(), server, _outlookMefExplorer);
                _complete = explorer.lfu != null && explorer.lfu.UploadFileInfos.Count > 0 && !explorer.saveCancelled && !explorer.error;
            }
        }

        public void Dispose()
        {
            _outlookItem?.Dispose();
            _outlookItem = null;
        }
    }
}
