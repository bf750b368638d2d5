/*
 * Builds the licence request data sent for a SharePoint tenant and user, marked for Json.NET
 * serialization. CreateAsync resolves the tenant id from a web URL and fails on an empty id. It
 * then reads the current user's login name and passes both to the public constructor, which fills
 * in the fixed product code and the local version strings.
 */
using RallaVik.SharePoint.WebServices.DMF;
using Microsoft.SharePoint.Client;
using RallaVik.SharePoint.WebServices.Core;
using Newtonsoft.Json;
using System;
using System.Reflection;
using System.Threading.Tasks;

namespace RallaVik.DMF.LocalService.Licensing
{
    [JsonObject]
    class LicenceRequest
    {
        public Guid TenantId { get; set; }
        public string UserId { get; set; }
        public string ProductCode { get; set; }
        public string ProductVersion { get; set; }
        public string OSVersion { get; set; }
        public string MSOVersion { get; set; }

        /// <summary>
        /// Kept private, so code outside the class must supply a tenant id and user through the
        /// public constructor or CreateAsync.
        /// </summary>
        private LicenceRequest()
        {

        }

        public LicenceRequest(Guid tenantId, string userLoginName)
        {
            TenantId = tenantId;
            UserId = userLoginName;
            ProductCode = "DMF";
            ProductVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
            OSVersion = System.Environment.OSVersion.Version.ToString();
            MSOVersion = LicenceRequest.GetMsoVersion();
        }

        public static async Task<LicenceRequest> CreateAsync(string webUrl)
        {
            Guid tenantId = await SPOUtility.GetTenantIdAsync(webUrl);
            // An empty Guid means no tenant was resolved for the URL, so no request is built.
            if (tenantId == Guid.Empty)
            {
                throw new ArgumentException("webUrl");
            }
            string userLoginName = await GetUserLoginNameAsync(webUrl).ConfigureAwait(false);
            return new LicenceRequest(tenantId, userLoginName);
        }

        private static async Task<string> GetUserLoginNameAsync(string webUrl)
        {
            using (miveRenClientContext context = new miveRenClientContext(webUrl, false))
            {
                // Only the web's CurrentUser is requested, and it can be read only after
                // ExecuteQueryAsync has run.
                context.Load(context.Web, x => x.CurrentUser);
                await context.ExecuteQueryAsync().ConfigureAwait(false);

                return context.Web.CurrentUser.LoginName;
            }
        }

        /// <summary>
        /// Tries the ProgIDs in a fixed order (Outlook, Word, Excel, PowerPoint) and returns the
        /// version of the assembly holding the first type found; returns null when none is
        /// registered, so MSOVersion may be null.
        /// </summary>
        private static string GetMsoVersion()
        {
            Type t1;
            if ((t1 = Type.GetTypeFromProgID("Outlook.Application")) != null)
            {
                return t1.Assembly.GetName().Version.ToString();
            }
            else if ((t1 = Type.GetTypeFromProgID("Word.Application")) != null)
            {
                return t1.Assembly.GetName().Version.ToString();
            }
            else if ((t1 = Type.GetTypeFromProgID("Excel.Application")) != null)
            {
                return t1.Assembly.GetName().Version.ToString();
            }
            else if ((t1 = Type.GetTypeFromProgID("PowerPoint.Application")) != null)
            {
                return t1.Assembly.GetName().Version.ToString();
            }

            return null;
        }
    }
}
