/*
 * Converts between SecureString and plain character data, wiping each temporary buffer it creates
 * once the conversion finishes or fails.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;

namespace RallaVik.SharePoint.WebServices.Core
{
    public static class StringExtensions
    {
        //
        // decrypt string
        //
        public static string ToUnsecureString(this SecureString str)
        {
            if (str == null) { throw new ArgumentNullException("str"); }

            IntPtr bstr = IntPtr.Zero;
            try
            {
                bstr = Marshal.SecureStringToGlobalAllocUnicode(str);
                // The returned string is an ordinary managed string; only the unmanaged copy is
                // zeroed and freed in the finally block.
                return Marshal.PtrToStringUni(bstr);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(bstr);
            }
        }

        //
        // encrypt string
        //
        public static SecureString ToSecureString(this StringBuilder builder)
        {
            if (builder == null) { throw new ArgumentNullException("builder"); }

            char[] chars = new char[builder.Length];
            var ss = new SecureString();

            try
            {
                builder.CopyTo(0, chars, 0, chars.Length);

                foreach (char c in chars)
                {
                    ss.AppendChar(c);
                }

                // Read-only blocks later appends; an empty builder yields an empty read-only
                // SecureString.
                ss.MakeReadOnly();

                return ss;
            }
            finally
            {
                // The temporary array is cleared whether or not copying succeeds, while the
                // builder keeps its characters.
                Array.Clear(chars, 0, chars.Length);
            }
        }
    }
}
