/*
 * Stores and reads typed values on an Outlook mail item as named MAPI string properties. On write
 * a value is serialized to JSON, UTF-8 encoded and Base64 encoded, and a read reverses those
 * steps. Both directions build the property name through GetSchemaName, so a value can be read
 * back only under the exact header name it was written with.
 */
namespace RallaVik.DMF.OutlookShared.MAPI
{
	using System;
	using System.Text;

	using Microsoft.Office.Interop.Outlook;

	using Newtonsoft.Json;

	using DMFUtilities;

	public static class InternetHeaderExtensions
	{
		#region Constants

		private const string SchemaPrefix = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/";

		#endregion

		#region Public Methods and Operators

		/// <summary>
		/// Returns false and leaves the default value when the property is missing, when reading it
		/// throws, when it is null, or when decoding or deserializing fails; errors are logged, not
		/// thrown.
		/// </summary>
		public static bool TryGetInternetHeader<T>(this MailItem mailItem, string headerName, out T headerValue)
		{
			headerValue = default(T);

			try
			{
				var accessor = mailItem.PropertyAccessor;

				var schemaName = GetSchemaName(headerName);
				dynamic propValue = null;
				try
				{
					propValue = accessor.GetProperty(schemaName);
				}
				catch
				{
					return false;
				}
				if (propValue != null)
				{
					byte[] bytes = Convert.FromBase64String(propValue);
					var stringValue = Encoding.UTF8.GetString(bytes);
					headerValue = JsonConvert.DeserializeObject<T>(stringValue);

					return true;
				}
			}
			catch (System.Exception ex)
			{
				//don't let Outlook get hung up on reading
				Trace.WriteError(ex);
			}
			
			return false;
		}

		public static void SetInternetHeader<T>(this MailItem mailItem, string headerName, T headerValue)
		{
			var serialized = JsonConvert.SerializeObject(headerValue);
			var bytes = Encoding.UTF8.GetBytes(serialized);
			var encoded = System.Convert.ToBase64String(bytes);

			var accessor = mailItem.PropertyAccessor;
			var schemaName = GetSchemaName(headerName);
			accessor.SetProperty(schemaName, encoded);
			// Save writes the changed property to the item itself, so each call persists at once.
			mailItem.Save();
		}

		#endregion

		#region Methods

		private static string GetSchemaName(string headerName)
		{
			return SchemaPrefix + headerName;
		}

		#endregion
	}
}
