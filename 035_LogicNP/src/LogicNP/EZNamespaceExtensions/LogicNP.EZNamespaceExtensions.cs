/*
 * Defines drawing-event data that carries a shell menu item, a fixed set of shell verb names, and
 * a decoder for a stream with a small header. The decoder reads and inverts a flag byte, skips two
 * more header bytes and reads the rest of the stream. When the flag calls for it, the decoder
 * takes the DES IV and key from the payload's first 16 bytes and decrypts the remainder. If those
 * key bytes are all zero, it uses the executing assembly's public key token as the key instead.
 */
namespace LogicNP.EZNamespaceExtensions
{
    using System.Windows.Forms;
    using System.Drawing;

    public class NSEDrawItemEventArgs : DrawItemEventArgs
    {
        private ShellMenuItem menuItem;
        /// <summary>
        /// The base index is fixed at -1, so handlers identify the item through MenuItem rather
        /// than an index.
        /// </summary>
        internal NSEDrawItemEventArgs(ShellMenuItem menuItem, Graphics graphics, Font font, Rectangle bounds, DrawItemState state) 
            : base(graphics, font, bounds, -1, state) 
        {
            this.menuItem = menuItem;
        }
        
        public ShellMenuItem MenuItem
        {
            get
            {
                return menuItem;
            }
        }
    }
}

namespace NativeInterop
{
    using System;
	using System.Globalization;
	using System.Reflection;
	using System.Runtime.CompilerServices;
	using System.Security.Cryptography;
	using System.IO;

	class LicenseDecoder
	{
        /// <summary>
        /// Returns the 8 token bytes, or null when the name has no token, the token is "null", or
        /// any step throws.
        /// </summary>
        static byte[] GetAssemblyToken(Assembly assembly)
		{
			try
			{
				string s = assembly.FullName;

				int i = s.IndexOf("PublicKeyToken=");
				if (i < 0) i = s.IndexOf("publickeytoken=");
				if (i < 0) return null;

				// 15 is the length of "PublicKeyToken=", so i now points at the token's first hex
				// digit.
				i += 15;

				if (s[i] == 'n' || s[i] == 'N') return null;

				string tokenText = s.Substring(i, 16);

				Int64 token = Int64.Parse(tokenText, System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite | System.Globalization.NumberStyles.AllowHexSpecifier);

				byte[] token_bytes = BitConverter.GetBytes(token);
				// On a little-endian machine GetBytes puts the low byte first, so reversing puts
				// the bytes in the order the hex text lists them; text beginning "0123" gives
				// 0x01, 0x23 first.
				Array.Reverse(token_bytes);

				return token_bytes;
			}
			catch { }

			return null;
		}

        /// <summary>
        /// Reads from the current position to the end of the stream, so the stream must report its
        /// Length.
        /// </summary>
        internal static byte[] DecryptStream(long reserved, Stream stream)
        {
            byte flags = (byte)stream.ReadByte();
            // The flag byte is stored bitwise-complemented.
            flags = (byte)~flags;

            for (int i = 1; i < 3; i++)
            {
                int b = stream.ReadByte();
            }

            byte[] encd = new byte[(stream.Length - stream.Position)];

            int j = stream.Read(encd, 0, encd.Length);

            if ((flags & 2) != 0)
            {
                DESCryptoServiceProvider des = new DESCryptoServiceProvider();

                byte[] IV = new byte[8];
                System.Buffer.BlockCopy(encd, 0, IV, 0, 8);
                des.IV = IV;

                byte[] key = new byte[8];
                System.Buffer.BlockCopy(encd, 8, key, 0, 8);
                
                bool allZero = true;

                foreach (byte tryByte in key)
                {
                    if (tryByte != 0)
                    {
                        allZero = false;
                        break;
                    }
                }

                if (allZero)
                {
                    // zap the key if it's all 0's - default to assembly token...

                    key = LicenseDecoder.GetAssemblyToken(Assembly.GetExecutingAssembly());
                }

                des.Key = key;

                // Decryption starts at offset 16, after the IV and key, and the plaintext replaces
                // the buffer.
                encd = des.CreateDecryptor().TransformFinalBlock(encd, 16, encd.Length - 16);
            }

            return encd;
        }
	}
}

namespace LogicNP.EZNamespaceExtensions
{
    public class StandardVerbs
    {
        public const string Explore = "Explore";
        
        public const string Open = "open";
        
        public const string Properties = "properties";
        
        public const string Cut = "cut";
        
        public const string Copy = "copy";
        
        public const string Paste = "paste";
        
        public const string Rename = "rename";

        public const string Delete = "delete";
        
        /// <summary>
        /// The internal constructor stops code outside the assembly from creating instances, so
        /// callers use only the constants.
        /// </summary>
        internal StandardVerbs()
        {
        }
    }
}
