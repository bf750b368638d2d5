/*
 * Wraps calls to the local service for one web URL and list. It first looks up the list's email
 * content type, then asks the service to standardize an email file using it.
 * TryGetEmailContentTypeAsync must succeed before TryStandardizeEmailAsync is called, because the
 * content type it stores is what the second call sends.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    internal class Standardizer
    {
        internal string WebUrl { get; set; }
        internal ContentType FileContentType { get; set; }
        internal Guid ListId { get; set; }
        internal string FilePath { get; set; }

        private ContentTypeData _emailContentTypeInfo;

        internal Standardizer(string webUrl, Guid listId)
        {
            WebUrl = webUrl;
            ListId = listId;
        }
        /// <summary>
        /// Returns true only when the OutlookFormat setting is neither null nor empty; the value
        /// comes back through the out parameter in either case.
        /// </summary>
        internal static bool IsConfiguredEmailFileFormatSupported(
            out string configuredEmailFileNameFormat)
        {
            configuredEmailFileNameFormat = DMFUtilities.DMFSettings.Current.OutlookFormat.Value;
            return !string.IsNullOrEmpty(configuredEmailFileNameFormat);
        }

        /// <summary>
        /// Returns false when the service finds no email content type for the list, leaving any
        /// content type stored earlier in place.
        /// </summary>
        internal async Task<bool> TryGetEmailContentTypeAsync()
        {
            ContentTypeData contentTypeInfo = null;

            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(
                async proxy =>
                {
                    contentTypeInfo = await proxy.GetEmailContentTypeFromListAsync(
                        WebUrl, ListId);
                });

            //If no email content type found for the list, the return value will be null
            if (contentTypeInfo == null)
            {
                return false;
            }

            _emailContentTypeInfo = contentTypeInfo;
            return true;
        }

        internal async Task<bool> TryStandardizeEmailAsync(string emailPath)
        {
            bool result = false;

            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(
                async proxy =>
                {
                    result = await proxy.StandardizeEmailAsync(WebUrl, ListId, emailPath,
                        _emailContentTypeInfo);
                });

            return result;
        }
    }
}
