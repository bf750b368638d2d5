using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// A CredentialPrompt implementation for Windows Vista and later that uses the
    /// CredUI.dll library found in Windows Vista and later.
    /// </summary>
    /// <remarks>
    /// PROTOTYPE: MV2526 - Managed code replacement for CredUIPromptForCredentialsWrapper
    /// </remarks>
    internal class CredentialPromptV6
    {
        /// <summary>
        /// Shows the system credential dialog and returns true only when the dialog call reports
        /// success; on any other outcome userName stays empty and password is a fresh empty
        /// SecureString.
        /// </summary>
        public static bool PromptForCredentials(
            string captionText,
            string messageText,
            ref string userName,
            ref SecureString password)
        {
            bool save = false;
            uint authPackage = 0;
            IntPtr outCredBuffer;
            uint outCredSize;

            // These are character counts, passed by reference so the unpack call can rewrite them;
            // they also size the builders below.
            int MaxUserNameLength = 100;
            int MaxDomainNameLength = 100;
            int MaxPasswordLength = 100;

            CREDUI_FLAGS flags = CREDUI_FLAGS.CREDUIWIN_GENERIC;

            CREDUI_INFO credui = default(CREDUI_INFO);
            credui.cbSize = Marshal.SizeOf(credui);
            // The captionText argument is not used; the dialog caption is always empty.
            credui.pszCaptionText = string.Empty;
            credui.pszMessageText = messageText;

            StringBuilder userNameBuilder = new StringBuilder(MaxUserNameLength);
            StringBuilder domainNameBuilder = new StringBuilder(MaxDomainNameLength);
            StringBuilder passwordBuilder = new StringBuilder(MaxPasswordLength);

            // Outputs are reset before the prompt so a cancelled dialog never hands back the
            // caller's previous values.
            userName = string.Empty;
            password = new SecureString();

            // Zero means the user confirmed the dialog; any other return, including a cancel,
            // makes result false.
            bool result = (CredUIPromptForWindowsCredentials(
                ref credui,
                0,
                ref authPackage,
                IntPtr.Zero,
                0,
                out outCredBuffer,
                out outCredSize,
                ref save,
                flags) == 0) ? true : false;

            if (result)
            {
                // Flag value 1 asks for the password to be unpacked as plain text into the
                // builder; if unpacking fails, result is still returned true with empty outputs.
                if (CredUnPackAuthenticationBuffer(
                    1,
                    outCredBuffer,
                    outCredSize,
                    userNameBuilder,
                    ref MaxUserNameLength,
                    domainNameBuilder,
                    ref MaxDomainNameLength,
                    passwordBuilder,
                    ref MaxPasswordLength))
                {
                    // Domain name is not interesting

                    userName = userNameBuilder.ToString();
                    // The password is copied into a SecureString, but the plain text stays in the
                    // StringBuilder until it is collected.
                    password = passwordBuilder.ToSecureString();
                }
            }
            return result;
        }

        #region P/Invoke Structures and Methods

        [Flags]
        private enum CREDUI_FLAGS
        {
            CREDUIWIN_GENERIC = 0x1,
            CREDUIWIN_CHECKBOX = 0x2,
            CREDUIWIN_AUTHPACKAGE_ONLY = 0x10,
            CREDUIWIN_IN_CRED_ONLY = 0x20,
            CREDUIWIN_ENUMERATE_ADMINS = 0x100,
            CREDUIWIN_ENUMERATE_CURRENT_USER = 0x200,
            CREDUIWIN_SECURE_PROMPT = 0x1000,
            CREDUIWIN_PACK_32_WOW = 0x10000000
        }

        /// <summary>
        /// Field order and Unicode strings must match the native structure, since cbSize is
        /// computed from this layout.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct CREDUI_INFO
        {
            public int cbSize;
            public IntPtr hwndParent;
            public string pszMessageText;
            public string pszCaptionText;
            public IntPtr hbmBanner;
        }

        [DllImport("credui.dll", CharSet = CharSet.Unicode)]
        private static extern uint CredUIPromptForWindowsCredentials(
            ref CREDUI_INFO notUsedHere,
            int authError,
            ref uint authPackage,
            IntPtr InAuthBuffer,
            uint InAuthBufferSize,
            out IntPtr refOutAuthBuffer,
            out uint refOutAuthBufferSize,
            ref bool fSave,
            CREDUI_FLAGS flags);

        [DllImport("credui.dll", CharSet = CharSet.Unicode)]
        private static extern bool CredUnPackAuthenticationBuffer(
            int dwFlags,
            IntPtr pAuthBuffer,
            uint cbAuthBuffer,
            StringBuilder pszUserName,
            ref int pcchMaxUserName,
            StringBuilder pszDomainName,
            ref int pcchMaxDomainame,
            StringBuilder pszPassword,
            ref int pcchMaxPassword);

        #endregion
    }
}
