/*
 * Loads one embedded resource in the static constructor, decodes it with
 * LicenseDecoder.DecryptStream into resourceData, and serves strings from it. GetString takes a
 * byte offset, not an ordinal, and reads a length-prefixed UTF-16 string there.
 */
namespace NativeInterop {
	using System;
	using System.Reflection;
	using System.IO;
	
	internal class LicenseKeyStore {
		internal static readonly byte[] resourceData;
		
		static LicenseKeyStore ()
		{
			if ((resourceData == null)) {
				string resourceName = System.Text.Encoding.UTF8.GetString (System.Convert.FromBase64String("TG9naWNOUC5FWk5hbWVzcGFjZUV4dGVuc2lvbnMk"));
				Stream stream = Assembly.GetExecutingAssembly ().GetManifestResourceStream (resourceName);
				resourceData = LicenseDecoder.DecryptStream (97L, stream);
			}
		}
		
		internal static string GetString (int index)
		{
			int stringLength = 0;
			// The top bits of the first byte choose the prefix: top bit clear gives a one-byte
			// length, bits 10 give a 14-bit length over two bytes, bits 11 give a 30-bit length
			// over four. Bytes 0x81 0x04 mean 260 bytes, which is 130 characters, starting two
			// bytes on.
			if ((0 == (resourceData[index] & 0x80)))
			{
				stringLength = resourceData[index];
				index = (index + 1);
			}
			else
			{
				if ((0 == (resourceData[index] & 0x40)))
				{
					stringLength = ((resourceData[index] & ~0x80) << 8);
					stringLength = (stringLength | resourceData[(index+1)]);
					index = (index + 2);
				}
				else
				{
					stringLength = ((resourceData[index] & ~0xC0) << 24);
					stringLength = (stringLength | (resourceData[(index+1)] << 16));
					stringLength = (stringLength | (resourceData[(index+2)] << 8));
					stringLength = (stringLength | resourceData[(index+3)]);
					index = (index + 4);
				}
			}
			if ((stringLength < 1)) {
				return string.Empty;
			}
			string resourceString = System.Text.Encoding.Unicode.GetString (resourceData, index, stringLength);
			return string.Intern (resourceString);
		}
	}
}
