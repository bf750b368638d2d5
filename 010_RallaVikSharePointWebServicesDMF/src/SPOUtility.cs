using RallaVik.SharePoint.WebServices.Core;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace RallaVik.SharePoint.WebServices.DMF
{
	/// <summary>
	///  Provides useful methods in determining information about a Sharepoint Online path
	/// </summary>
	public static class SPOUtility
	{

        /// <summary>
        /// Attempts to get the Azure Active Directory Tenant Id for a given tenant
        /// </summary>
        /// <param name="tenantUrl">the url of the tenant</param>
        /// <returns>the tenant id or empty guid if the tenant is not found</returns>
        public static async Task<Guid> GetTenantIdAsync(string tenantUrl)
        {
            // TenantExistsAsync treats Guid.Empty from this call as no tenant.
            return await AadProvider.GetTenantIdAsync(tenantUrl);
        }

		// <summary>
		//  Fixes a Uri that contains ' characters by replacing them with 2x ' characters.
		// </summary>
		// <param name="uri"> Uri to escape.</param>
		// <returns> The new escaped Uri.</returns>
		public static string EscapeReservedUriCharacters(string uri)
		{
			if (!String.IsNullOrEmpty(uri))
			{
				// Quotes are doubled before escaping, because escaping may turn a quote into a
				// percent sequence that Replace would no longer find.
				return Uri.EscapeDataString(uri.Replace("'", "''"));
			}
			// Null and empty input comes back unchanged.
			return uri;
		}

		// <summary>
		//  Fixes non-ASCII or non-printable chars like ÿ.
		// </summary>
		// <param name="uri"> Uri to escape.</param>
		// <returns> Uri with escaped non-ASCII and/or non-printable chars.</returns>
		public static string EncodeNonAsciiPrintableCharacters(string uri)
		{
			// Matches every char outside space through tilde. For example, ÿ becomes %C3%BF, its
			// UTF-8 bytes. A null uri throws from Matches.
			var nonAsciiPrintable = new Regex("[^\x20-\x7E]");

			string encodedUri = uri;
			foreach (Match match in nonAsciiPrintable.Matches(uri))
			{
				// Replace swaps every occurrence at once, so later matches of the same char find
				// nothing left. The percent signs it adds are printable ASCII and are never
				// matched again.
				encodedUri = encodedUri.Replace(match.Value, Uri.EscapeDataString(match.Value));
			}

			return encodedUri;
		}


		/// <summary>
		///  Returns the host name of the passed url (eg. http://www.contoso.com/someLib/someDocument.docx, returns http://www.contoso.com)
		/// </summary>
		/// <param name="path"> The full url.</param>
		/// <returns> The scheme and the authority of the passed url.</returns>
		public static string GetSchemeAndAuthority(string path) => new Uri(path).GetLeftPart(UriPartial.Authority);

		/// <summary>
		/// Gets a value if the path is determined to be a SharePoint Online instance.
		/// </summary>
		/// <param name="path">The path to check.</param>
		/// <returns>
		/// True if it is a SharePoint Online instance.
		/// </returns>
		public static bool IsSharePointOnline(string path) => UrlUtility.IsSharePointOnline(path);


		/// <summary>
		/// OneDrive URLs in Cloud
		/// </summary>
		private static ReadOnlyDictionary<string, AzureCloudInstance> OneDriveAuthorities { get; } =
			new ReadOnlyDictionary<string, AzureCloudInstance>(UrlUtility.SPOAuthorities.ToDictionary(x => $"-my.{x.Key}", y => y.Value));


		/// <summary>
		/// Gets a value if the path is determined to be a OneDrive URL.
		/// </summary>
		/// <param name="path">The path to check.</param>
		/// <returns>True if it is a OneDrive instance.</returns>
		public static bool IsOneDrive(string path) => IsOneDrive(path, out _);


		/// <summary>
		/// Gets a value if the path is determined to be a OneDrive URL.
		/// </summary>
		/// <param name="path">The path to check.</param>
		/// <param name="cloudInstance">The determined cloud instance.</param>
		/// <returns>True if it is a OneDrive instance.</returns>
		public static bool IsOneDrive(string path, out AzureCloudInstance cloudInstance)
		{
			// A relative or unparsable path is not OneDrive and reports the default AzureCloud
			// instance.
			if (!Uri.TryCreate(path, UriKind.Absolute, out Uri uri))
			{
				cloudInstance = AzureCloudInstance.AzureCloud;
				return false;
			}

			return IsOneDrive(uri, out cloudInstance);
		}


		/// <summary>
		/// Gets a value if the path is determined to be a OneDrive URL.
		/// </summary>
		/// <param name="path">The path to check.</param>
		/// <returns>True if it is a OneDrive instance.</returns>
		public static bool IsOneDrive(Uri path) => IsOneDrive(path, out _);


		/// <summary>
		/// Gets a value if the path is determined to be a OneDrive URL.
		/// </summary>
		/// <param name="path">The path to check.</param>
		/// <param name="cloudInstance">The determined cloud instance.</param>
		/// <returns>True if it is a OneDrive instance.</returns>
		public static bool IsOneDrive(Uri path, out AzureCloudInstance cloudInstance)
		{
			// This default remains when no key matches.
			cloudInstance = AzureCloudInstance.AzureCloud;

			// Only scheme and authority are compared, so a matching suffix in the path never
			// counts. A non-default port stays in the authority and defeats the suffix match.
			var authority = path.GetLeftPart(UriPartial.Authority);

			// SingleOrDefault throws if two keys match the same authority, so no key may be a
			// suffix of another.
			var matchedKeys = OneDriveAuthorities.Keys.SingleOrDefault(x => authority.EndsWith(x, StringComparison.OrdinalIgnoreCase));

			// No match yields null, which counts as not OneDrive.
			var isOneDrive = !string.IsNullOrWhiteSpace(matchedKeys);

			if (isOneDrive)
			{
				cloudInstance = OneDriveAuthorities[matchedKeys];
			}

			return isOneDrive;
		}

		// <summary>
		// Returns a value that indicates whether a tenant exists at the specified path.
		// </summary>
		// <param name="path">path</param>
		// <returns>true, if a tenant exists at the given path. false, otherwise.</returns>
		public static async Task<bool> TenantExistsAsync(string path) =>
			await GetTenantIdAsync(path) != Guid.Empty;
	}
}
