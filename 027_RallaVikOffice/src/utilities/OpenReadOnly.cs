/*
 * Opens an Office document read-only by running the command the registry lists for that file
 * type's OpenAsReadOnly verb. GetCommand maps the extension to a class key, follows its CurVer
 * value under HKEY_CLASSES_ROOT and reads the verb's command line. GetApplicationCommand cuts the
 * executable out of that line, and GetArguments turns the rest into arguments with the path
 * inserted. An unknown extension or a missing registry key or value throws
 * InvalidOperationException before any process starts.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace rallavik.office.utilities
{
    /// <summary>
    /// Utility class to Open a file with the "Read-Only" command, without opening a new Application.
    /// </summary>
    public class OpenReadOnly
    {
        #region Ctors

        #endregion Ctors

        #region Public Methods

        /// <summary>
        /// Open a file with the "Read-Only" command, without opening a new Application.
        /// </summary>
        /// <param name="path"></param>
        public static void OpenInExistingApplication(string path)
        {
            string command = GetCommand(path);
            string applicationCommand = GetApplicationCommand(command);
            string arguments = GetArguments(path, command, applicationCommand);

            Process.Start(applicationCommand, arguments);
        }

        #endregion Public Methods

        #region Private Static Methods

        private static string GetCommand(string path)
        {
            string command = string.Empty;

            // Get CurVer for the appropriate MS Office class.
            if (IsWordFile(Path.GetExtension(path)))
            {
                command = GetValue(@"Word.Document\CurVer");
            }
            else if (IsExcelFile(Path.GetExtension(path)))
            {
                command = GetValue(@"Excel.Sheet\CurVer");
            }
            else if (IsPowerPointFile(Path.GetExtension(path)))
            {
                command = GetValue(@"PowerPoint.Slide\CurVer");
            }
            else
            {
                // Extensions outside the three lists end here, including a path with no extension.
                throw new InvalidOperationException($"{path} is not an office file.");
            }

            // The CurVer value names the versioned class key, and the verb's command line is that
            // key's default value.
            return GetValue(@"" + command + @"\shell\OpenAsReadOnly\command");
        }

        private static string GetApplicationCommand(string command)
        {
            // Example: "C:\Apps\app.exe" /r "%1" yields C:\Apps\app.exe, the text between the
            // first two quotes.
            if (command.StartsWith("\""))
            {
                return command.Substring(1, command.IndexOf('"', 1) - 1);
            }
            else
            {
                // Unquoted example: C:\Apps\app.exe /r %1 splits at the last backslash, keeps the
                // tail up to its first space and returns C:\Apps\app.exe. If the tail has no
                // space, Substring throws.
                int index = command.LastIndexOf('\\');
                string path = command.Substring(0, index + 1);
                string part = command.Substring(index + 1);
                string execute = part.Substring(0, part.IndexOf(" "));

                return path + execute;
            }
        }

        private static string GetArguments(string path, string command, string applicationCommand)
        {
            // In the quoted example, removing the executable leaves "" /r "%1". Trimming the
            // leading quotes gives /r "%1", and the path then replaces %1.
            string commandArguments = command.Replace(applicationCommand, "");
            commandArguments = commandArguments.TrimStart(new Char[] { '"' });

            if (commandArguments.Contains(@"%1"))
            {
                return commandArguments.Replace(@"%1", path);
            }
            else
            {
                return $"{commandArguments} \"{path}\"";
            }
        }

        /// <summary>
        /// Get value from HKEY_CLASSES_ROOT registry key location.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        private static string GetValue(string key)
        {
            using (RegistryKey regKey = Registry.ClassesRoot.OpenSubKey(key))
            {
                if (regKey == null)
                {
                    throw new InvalidOperationException($"HKEY_CLASSES_ROOT\\{key} not found.");
                }

                // An empty name reads the key's default value. A missing key and a missing default
                // value both throw.
                object value = regKey.GetValue(@"");

                if (value == null)
                {
                    throw new InvalidOperationException($"HKEY_CLASSES_ROOT\\{key} not found.");
                }

                return value.ToString();
            }
        }

        private static bool IsWordFile(string type)
        {
            type = type.TrimStart(new Char[] { '.' });

            // The format puts $|^ between the names, giving ^doc$|^dot$|... so the whole extension
            // must match one name. The input is lowercased first, so .DOCX matches.
            string pattern = string.Format("^doc{0}dot{0}docx{0}docm{0}dotx{0}dotm$", "$|^");
            return Regex.IsMatch(type.ToLower(), pattern);
        }

        private static bool IsExcelFile(string type)
        {
            type = type.TrimStart(new Char[] { '.' });

            string pattern = string.Format("^xls{0}xlt{0}xla{0}xlsx{0}xlsm{0}xlsb{0}xltx{0}xltm{0}xlam$", "$|^");
            return Regex.IsMatch(type.ToLower(), pattern);
        }

        private static bool IsPowerPointFile(string type)
        {
            type = type.TrimStart(new Char[] { '.' });

            string pattern = string.Format("^ppt{0}pot{0}pps{0}pptx{0}pptm{0}potx{0}potm{0}ppsx{0}ppsm{0}ppam$", "$|^");
            return Regex.IsMatch(type.ToLower(), pattern);
        }

        #endregion Private Static Methods
    }
}
