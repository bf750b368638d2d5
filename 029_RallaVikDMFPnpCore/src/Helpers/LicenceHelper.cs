/*
 * Reads every .xml file in a directory, takes the code attribute of each product element, and
 * returns one Licence per distinct code. GetLicences drives the scan and, when a context is
 * supplied, writes a diagnostics line per file listing the codes found or the failure message.
 * TryGetContentsofLicenceFile reads each file as UTF-8 after checking that it exists. If the file
 * is missing or the read throws, it waits two seconds and tries once more. A file that cannot be
 * read is logged and skipped, but malformed XML or any other exception aborts the whole call.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Licences;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class LicenceHelper
    {
        /// <summary>
        /// Get the distinct licences from the licence files in the licence directory.
        /// </summary>
        /// <returns></returns>
        public static List<Licence> GetLicences(string licenceDirectory, BaseContext context)
        {
            try
            {
                // Keyed on the licence code so that a code seen in several files, or several times
                // in one file, is kept only once, as its first occurrence.
                var licences = new Dictionary<string, Licence>();

                var licenceFiles = Directory.GetFiles(licenceDirectory, "*.xml");
                context?.DiagnosticsAppendLineIndented($"Number of Licence Files: {licenceFiles.Length}");

                foreach (var licenceFilePath in licenceFiles)
                {
                    // The file name, the codes and the line end are appended separately so that
                    // each file shows on one diagnostics line, for example "Licence File: a.xml: X
                    // Y".
                    context?.DiagnosticsAppendIndented("Licence File: " + Path.GetFileName(licenceFilePath) + ":");

                    var (success, message) = TryGetContentsofLicenceFile(licenceFilePath, out var xml);

                    if (success)
                    {
                        // A parse failure here is not caught per file; it reaches the outer catch
                        // and ends the scan for all remaining files.
                        var doc = XDocument.Parse(xml);

                        // Get the licence code for each product.
                        foreach (var attr in doc.Descendants("product").Attributes("code"))
                        {
                            var licence = new Licence(attr.Value);
                            context?.DiagnosticsAppend(" " + licence.Code);

                            if (!licences.ContainsKey(licence.Code))
                            {
                                licences.Add(licence.Code, licence);
                            }
                        }

                        context?.DiagnosticsAppendLine(string.Empty);
                    }
                    else
                    {
                        context?.DiagnosticsAppendLine(message);
                    }

                }

                return licences.Values.ToList();
            }
            catch (Exception ex)
            {
                // The new exception carries the directory and the original message text only.
                throw new ApplicationException("LicenceHelper.GetLicences(licenceDirectory:'" + licenceDirectory + "') failed. " + ex.Message);
            }
        }

        /// <summary>
        /// On any failure, contents is set to null and the message explains why. With retry true
        /// there are at most two attempts, because the recursive call passes false.
        /// </summary>
        private static (bool, string) TryGetContentsofLicenceFile(string licenceFilePath, out string contents, bool retry = true)
        {
            try
            {
                // Just in case the file no longer exists.
                var (licenceFileExists, licenceFileExistsErrorMessage) = TryLicenceFileExists(licenceFilePath);

                if (licenceFileExists)
                {
                    var fi = new FileInfo(licenceFilePath);
                    var fileSize = fi.Length;
                    // 0x7fffffff is int.MaxValue; a larger file cannot fit the int-sized buffer or
                    // survive the cast below.
                    if (fileSize > 0x7fffffff)
                    {
                        contents = null;
                        return (false, "Unable to read the licence file '" + licenceFilePath + "' as its file size of '" + fileSize + "' bytes is too large.");
                    }

                    var intFileSize = (int)fileSize;
                    var buffer = new byte[intFileSize];
                    var numBytesRead = 0;
                    // Note that the FileShare setting is set to allow for other processes to also
                    // concurrently read from the licence file.
                    using (var licenceFile = new FileStream(licenceFilePath, FileMode.Open, FileAccess.Read, FileShare.Read | FileShare.Write | FileShare.Delete))
                    {
                        var totalNumBytesRead = 0;
                        var bytesToRead = intFileSize;
                        // Read may return fewer bytes than requested, so the loop keeps going from
                        // the current offset. For example, for a 10-byte file, a first read of 6
                        // leaves 4 bytes to read at offset 6. A return of 0 means end of stream.
                        while (bytesToRead > 0)
                        {
                            var n = licenceFile.Read(buffer, numBytesRead, bytesToRead);

                            // If not data read from Stream.
                            if (n <= 0)
                            {
                                break;
                            }
                            else
                            {
                                totalNumBytesRead += n;
                                numBytesRead += n;
                                bytesToRead = intFileSize - totalNumBytesRead;
                            }
                        }
                    }

                    // If the file shrank after its length was taken, the loop stops early and this
                    // check reports the short read.
                    if (numBytesRead != intFileSize)
                    {
                        contents = null;
                        return (false, "Failed to read all the bytes from the file '" + licenceFilePath + "'.");
                    }

                    contents = System.Text.Encoding.UTF8.GetString(buffer);

                    return (true, string.Empty);
                }
                else
                {
                    // Covers a file that disappeared between the directory listing and the read,
                    // giving it two seconds to reappear.
                    if (retry)
                    {
                        // Let's give things a couple of seconds to settle.
                        Thread.Sleep(2000);

                        // Just in case something happen when we tried to read in the contents from the licence file.
                        return TryGetContentsofLicenceFile(licenceFilePath, out contents, retry: false);
                    }

                    contents = null;
                    return (false, licenceFileExistsErrorMessage);
                }
            }
            catch (Exception ex)
            {
                // Lets give it a rest!
                Thread.Sleep(2000);

                // The two-second wait above happens on both attempts, including just before the
                // final failure is returned.
                if (retry)
                {
                    // Just in case something happen when we tried to read in the contents from the licence file.
                    return TryGetContentsofLicenceFile(licenceFilePath, out contents, retry: false);
                }
                contents = null;
                return (false, "Failed to read in content of file '" + licenceFilePath + "'. " + ex.Message);
            }
        }

        private static (bool, string) TryLicenceFileExists(string licenceFilePath)
        {
            if (File.Exists(licenceFilePath))
            {
                return (true, string.Empty);
            }
            return (false, "The '" + licenceFilePath + "' file no longer exists.");
        }
    }
}
