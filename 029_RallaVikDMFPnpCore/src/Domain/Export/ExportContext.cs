/*
 * Exports a SharePoint site's provisioning template and related CSOM schema into a folder named by
 * a timestamp, then zips that folder next to it. The constructor sets the timestamp and paths.
 * Load must run next to fill the base context, the template definition and the root site URL, and
 * only then can Execute run. Execute runs the PnP export and then the CSOM export. Both write
 * their outcome to one shared log buffer and catch their own failures, so a broken step leaves a
 * logged gap instead of stopping the run. The log is written to disk before zipping, so the
 * package carries it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml;
using RallaVik.DMF.PnpCore.CrossAppDomains.Models;
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.DMF.PnpCore.Domain.Export
{
    /// <summary>
    /// Builds on BaseContext, whose LoadBase, SpItem, CsomHelper, HttpClientHelper, CurrentUser and
    /// SharePointVersion this class reads. One instance serves one export, because the timestamp
    /// and the log buffer are fixed per instance.
    /// </summary>
    public class ExportContext : BaseContext
    {
        private readonly string _exportDirectory;
        /// <summary>
        /// Set once per instance from local time in yyyyMMdd_HHmmss form. It names the files
        /// folder, the zip, both log copies and every CSOM file, so two instances started in the
        /// same second against the same export directory produce the same names.
        /// </summary>
        private readonly string _exportDateTimeString;
        /// <summary>
        /// A subfolder of the export directory, named by the timestamp. Everything in it is zipped,
        /// while the zip and the first log copy sit one level up, so the archive never contains
        /// itself.
        /// </summary>
        private readonly string _exportFilesDirectory;
        /// <summary>
        /// Handler flags as an int, copied into the template definition in Load. The PnP fallback
        /// overwrites the definition's copy, not this field.
        /// </summary>
        private readonly int _handlersToProcess;

        /// <summary>
        /// The one log buffer shared by every step. It is written to disk at the end of Execute and
        /// embedded in the exception message if Execute fails.
        /// </summary>
        private readonly StringBuilder _exportLog;

        /// <summary>
        /// Null until Load runs; Execute and the PnP steps depend on it.
        /// </summary>
        private ExportTemplateDefinition ExportTemplateDefinition { get; set; }
        /// <summary>
        /// Null until Load resolves it. Lists come from the item's own site URL, but calculated
        /// columns, site columns, content types and root properties all come from this URL.
        /// </summary>
        private string RootSiteUrl { get; set; }

        #region ctor / Load

        /// <summary>
        /// Only stores values and fixes the timestamp. Nothing reaches SharePoint or the disk here;
        /// the directories are created later, in Execute.
        /// </summary>
        public ExportContext(bool standalone, string standaloneLicenceDirectory, string hostApplication_Name, string hostApplication_Version, string pnp_Version,
            string exportDirectory, int handlersToProcess, 
            SpItem spItem, FilePathData builtIn_FilePathData, FilePathData custom_FilePathData, string diagnosticsDirectory, IClientContextFactory clientContextFactory, IHttpClientFactory httpClientFactory) :
            base (standalone, standaloneLicenceDirectory, hostApplication_Name, hostApplication_Version, pnp_Version,  spItem, builtIn_FilePathData, custom_FilePathData, diagnosticsDirectory, clientContextFactory, httpClientFactory)
        {
            _exportDirectory = exportDirectory;

            _exportDateTimeString = DateTime.Now.ToString("yyyyMMdd_HHmmss");
            _exportFilesDirectory = Path.Combine(_exportDirectory, _exportDateTimeString);

            _handlersToProcess = handlersToProcess;

            _exportLog = new StringBuilder();
        }

        /// <summary>
        /// Must run before Execute. Because the configuration header is logged here, the log always
        /// opens with this block, ahead of the sections Execute writes.
        /// </summary>
        public void Load()
        {
            LoadBase();

            // The definition receives the original handler value. TryGetTemplate may overwrite it
            // later, so the "Handlers To Process" line logged below shows the value requested, not
            // necessarily the one used.
            ExportTemplateDefinition = new ExportTemplateDefinition(SpItem.GetSiteUrl(), _exportDirectory, _exportFilesDirectory, _exportDateTimeString, _handlersToProcess);

            LogAppendLine("Export Configuration");
            LogAddMajorDivider();

            LogAppendLine($"Date: {_exportDateTimeString}");

            LogAppendLine($"Host Applicaton Name: {HostApplication_Name}");
            LogAppendLine($"Host Applicaton Version: {HostApplication_Version}");
            LogAppendLine($"PnP Version: {PnP_Version}");

            // With no current user the line is still written, with an empty name.
            LogAppendLine($"Current User: {CurrentUser?.LoginName}");

            // Get Root Web of Tenancy
            RootSiteUrl = SharePointHelper.GetRootWebUrl(HttpClientHelper, SpItem.GetSiteUrl());
            // RootSiteUrl is resolved above, outside any try, so a failure there escapes Load. The
            // admin check here is optional: any exception is swallowed and its log line is simply
            // left out.
            try
            {
                var isSiteCollectionAdministrator = CsomHelper.IsSiteCollectionAdministrator(RootSiteUrl);
                LogAppendLine($"Is Site Collection Administrator: {isSiteCollectionAdministrator}");
            }
            catch (Exception)
            {
            }

            LogAppendLine($"SharePoint Version: {SharePointHelper.SpVersionTypeToString(SharePointVersion)}");

            LogAppendLine($"Site Url: {ExportTemplateDefinition.FullWebUrl}");
            LogAppendLine($"Export Directory: {ExportTemplateDefinition.ExportDirectory}");
            LogAppendLine($"Export Files Directory: {ExportTemplateDefinition.ExportFilesDirectory}");
            LogAppendLine($"Handlers To Process: {ExportTemplateDefinition.HandlersToProcess}");
        }
        #endregion

        #region Execute

        /// <summary>
        /// Expects Load to have run. Each export phase catches its own errors, so only failures in
        /// creating the directories, writing the logs or zipping reach the catch below.
        /// </summary>
        public void Execute(PnpClient pnpClient)
        {
            try
            {
                // Both directories exist before any step writes into the files directory.
                IOHelper.EnsureDirectoryExists(_exportDirectory);
                IOHelper.EnsureDirectoryExists(_exportFilesDirectory);

                LogAppendLine("Root Site Url: " + RootSiteUrl);
                LogAddMajorDivider();

                ExecutePnpExport(pnpClient);

                LogAddMajorDivider();

                ExecuteCsomExport();

                LogAddMajorDivider();

                // The log goes to the export directory and again into the files directory. The
                // second copy is the one inside the zip, so it must be written before the archive
                // is created; anything logged after this point is missing from both copies.
                var logFileName = Path.Combine(_exportDirectory, "Export_" + _exportDateTimeString + "_Log.txt");
                File.WriteAllText(logFileName, _exportLog.ToString());

                var exportFilesLogFileName = Path.Combine(_exportFilesDirectory, "Export_" + _exportDateTimeString + "_Log.txt");
                File.WriteAllText(exportFilesLogFileName, _exportLog.ToString());

                // ZIP Package definition
                var zipPackageFile = new FileInfo(Path.Combine(_exportDirectory, "Export_" + _exportDateTimeString + ".zip"));
                // CreateFromDirectory throws if the zip file already exists, so a rerun in the
                // same second against the same directory fails here and is wrapped below.
                ZipFile.CreateFromDirectory(_exportFilesDirectory, zipPackageFile.FullName);

            }
            catch (Exception ex)
            {
                // The whole log so far is folded into the message, so the caller sees every step
                // that ran before the failure.
                throw new ProvisioningException($"{nameof(ExportContext)}.{MethodBase.GetCurrentMethod()?.Name} failed. {ex.Message}. {_exportLog}");
            }
        }

        #region ExecutePnPExport / ExecuteCsomExport

        /// <summary>
        /// First repairs the flagged calculated site columns on the root site, then asks PnP for
        /// the template. Every error ends up in the log and none propagate. If both GetTemplate
        /// attempts fail, the method ends without a summary line, leaving the details
        /// TryGetTemplate logged.
        /// </summary>
        private void ExecutePnpExport(PnpClient pnpClient)
        {
            try
            {
                LogAppendLine("Starting PnP Export");
                LogAddMinorDivider();


                LogAppendLineIndented("Attempting to Load Calculated Site Columns");
                // Calculated columns are read from the root site, not from the item's site.
                var calculatedFields = CsomHelper.GetCalculatedFields(RootSiteUrl, this);
                LogAppendLineIndented($"Calculated Site Columns Loaded: {calculatedFields.Count}");

                // Only columns for which IsCandidateForFormulaFix returns true are passed on. When
                // there are none, the fix step is skipped entirely.
                var calculatedSiteColumnsToFix = calculatedFields.Where(calculated_Site_Column => calculated_Site_Column.IsCandidateForFormulaFix()).ToList();
                if (calculatedSiteColumnsToFix.Any())
                {
                    LogAppendLineIndented($"Total number of Invalid Calculated Site Columns Detected: {calculatedSiteColumnsToFix.Count}");

                    // Starts as null so the finally block has a value even if the fix throws
                    // before setting the out parameter. Appending a null string to a StringBuilder
                    // adds nothing.
                    string exportLog = null;

                    try
                    {
                        // The fix runs before GetTemplate, so the template reads the columns after
                        // any repair. A failed fix is logged and the export carries on.
                        CsomHelper.FixCalculatedSiteColumns(calculatedSiteColumnsToFix, RootSiteUrl, out exportLog, this);
                    }
                    catch (Exception ex)
                    {
                        LogAppendLineIndented($"Fix Calculated Site Columns failed. {ex.Message}");
                    }
                    finally
                    {
                        // Runs whether or not the fix threw, so any log text the helper produced
                        // is kept.
                        LogAppend(exportLog);
                    }

                    LogAppendLineIndented("Finished trying to fix the invalid Calculated Site Columns");
                }
                else
                {
                    LogAppendLineIndented("No Invalid Calculated Site Columns Detected");
                }


                if (TryGetTemplate(pnpClient))
                {
                    LogAddMinorDivider();
                    LogAppendLine("PnP Export Successful");
                    return;
                }
                
            }
            catch (Exception ex)
            {
                LogAddMinorDivider();
                LogAppendLine("PnP Export failed");
                LogAppendLine(ex.Message);
            }
        }

        /// <summary>
        /// Tries a full export with the handlers set in Load. If that throws, it retries with only
        /// features, lists and content types, and returns false only when both attempts throw. The
        /// full exception text, stack included, is logged for each failure.
        /// </summary>
        private bool TryGetTemplate(PnpClient pnpClient)
        {
            LogAppendLineIndented("Try PnP GetTemplate");

            try
            {
                pnpClient.GetTemplate(ExportTemplateDefinition);

                LogAppendLineIndented("PnP definition exported to: " + ExportTemplateDefinition.ExportFilesDirectory);
                return true;
            }
            catch (Exception ex)
            {
                LogAppendLineIndented("PnP Get Template Export failed");
                LogAppendLineIndented(ex.ToString());
            }

            LogAppendLineIndented("Try 'Cutdown' PnP GetTemplate (excluding the site columns)");

            try
            {
                // Overwrites HandlersToProcess on the shared definition, so it stays at the
                // cutdown set for the rest of this instance's life.
                var handlers = Handlers.Features | Handlers.Lists | Handlers.ContentTypes;
                ExportTemplateDefinition.HandlersToProcess = (int) handlers;

                // Uses the same definition, so the output goes to the same files directory as the
                // first attempt.
                pnpClient.GetTemplate(ExportTemplateDefinition);

                LogAppendLineIndented("PnP cutdown definition exported to: " + ExportTemplateDefinition.ExportFilesDirectory);
                return true;
            }
            catch (Exception ex)
            {
                LogAppendLineIndented("Cutdown PnP Get Template Export failed");
                LogAppendLineIndented(ex.ToString());
            }

            return false;
        }


        /// <summary>
        /// Lists are exported for each of the three accepted scopes. Site columns, content types
        /// and root site properties are exported only when the item is at site collection scope.
        /// Each group is split into named categories, and each category is written as its own XML
        /// file wrapped as a template; a category whose XML will not parse is written as text
        /// instead. Each section has its own try, so one failing section does not stop the next.
        /// </summary>
        private void ExecuteCsomExport()
        {
            try
            {
                LogAppendLine("Starting CSOM Export");
                LogAddMinorDivider();

                // NOTE, we want to export site columns from SiteCollection scope only.

                switch (SpItem.ItemSpScope)
                {
                    // SiteCollection, Site and SubSite share this branch. Any other scope throws,
                    // but that throw is caught by this method's own catch and logged as a CSOM
                    // export failure.
                    case SpScope.SiteCollection:
                    case SpScope.Site:
                    case SpScope.SubSite:

                        try
                        {
                            // Lists come from the item's own site URL, unlike the root-site reads
                            // further down.
                            LogAppendLine("Try to export Lists");

                            // Get All Lists Available

                            var lists = CsomHelper.GetLists(SpItem.GetSiteUrl());
                            LogAppendLineIndented($"Lists Loaded: {lists.Count}");

                            // split between RallaVik and Not_RallaVik
                            var rallaVik_Lists = lists.Where(f => f.IsRallaVik()).ToList();
                            // The two filters are complements of each other, so each list falls
                            // into one of the two groups.
                            var not_RallaVik_Lists = lists.Where(f => !f.IsRallaVik()).ToList();

                            // All four keys are always present, so a file is written even for an
                            // empty category; with no lists, that file is built from the wrappers
                            // alone.
                            var listsToExport = new Dictionary<string, List<CsomListBase>>
                            {
                                {"RallaVik_Libraries", rallaVik_Lists.Where(l => l.IsDocumentLibrary()).ToList()},
                                {"RallaVik_Lists", rallaVik_Lists.Where(l => !l.IsDocumentLibrary()).ToList()},
                                {"Non_RallaVik_Libraries", not_RallaVik_Lists.Where(l => l.IsDocumentLibrary()).ToList()},
                                {"Non_RallaVik_Lists", not_RallaVik_Lists.Where(l => !l.IsDocumentLibrary()).ToList()}
                            };

                            foreach (var sublist in listsToExport)
                            {
                                var sb = new StringBuilder();

                                foreach (var entry in sublist.Value)
                                {
                                    // The SchemaXml strings are joined line by line without
                                    // parsing. Validity is checked only once the whole category
                                    // has been wrapped.
                                    sb.AppendLine(entry.SchemaXml);
                                }

                                var newXml = sb.ToString();
                                var withSiteListsWrapper = newXml.AddSiteListsWrapperXml();
                                var withOuterWrapper = withSiteListsWrapper.AddTemplateWrapperXml("unknown", "unknown");

                                // NOTE, we want to write the export to an xml file
                                try
                                {
                                    var templateDocument = new XmlDocument();
                                    // LoadXml rejects malformed schema. The catch then writes the
                                    // raw text to a .txt file with the parser message on its first
                                    // line. For example, the key RallaVik_Lists gives
                                    // Export_CSOM_<stamp>_Lists_RallaVik_Lists.xml, or .txt on
                                    // failure.
                                    templateDocument.LoadXml(withOuterWrapper);
                                    var listExportFileName = "Export_CSOM_" + _exportDateTimeString + "_Lists_" + sublist.Key + ".xml";
                                    templateDocument.Save(Path.Combine(_exportFilesDirectory, listExportFileName));

                                    LogAppendLineIndented("Lists exported to: " + listExportFileName);
                                }
                                catch (Exception exception)
                                {
                                    LogAppendLineIndented("Failed to write Lists to xml file for '" + sublist.Key + "' category");
                                    LogAppendLineIndented(exception.Message);

                                    var errorExport = new StringBuilder();
                                    errorExport.AppendLine("Xml Error: " + exception.Message);
                                    errorExport.Append(withOuterWrapper);

                                    // also output file (.txt) containing text to help diagnose why the xml is invalid
                                    try
                                    {
                                        // Differs from the .xml name only in its extension, so the
                                        // diagnostic file sits beside where the XML would have
                                        // gone.
                                        var errorListExportFileName = "Export_CSOM_" + _exportDateTimeString + "_Lists_" + sublist.Key + ".txt";
                                        File.WriteAllText(Path.Combine(_exportFilesDirectory, errorListExportFileName), errorExport.ToString());
                                        LogAppendLineIndented("Lists exported to: " + errorListExportFileName);
                                    }
                                    catch (Exception exception2)
                                    {
                                        LogAppendLineIndented("Failed to write Lists to text file for '" + sublist.Key + "' category");
                                        LogAppendLineIndented(exception2.Message);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure while reading the lists lands here and skips every list
                            // category, but execution continues to the site collection sections.
                            LogAppendLineIndented("Failed to export Lists");
                            LogAppendLineIndented(ex.Message);
                        }

                        // Lists were exported for all three scopes. The sections below run only at
                        // site collection scope, and they read from the root site URL.
                        if (SpItem.IsItemScope(SpScope.SiteCollection))
                        {
                            try
                            {
                                LogAddMinorDivider();

                                // Fields are read from RootSiteUrl, so the site columns reflect
                                // the root site rather than the item's site.
                                LogAppendLine("Try to export site columns");
                                // Get All Site Columns Available
                                var fields = CsomHelper.GetFields(RootSiteUrl, this);
                                LogAppendLineIndented($"Site Columns Loaded: {fields.Count}");

                                // split between RallaVik, Sealed, NotSealed-Hidden, NotSealed-NotHidden
                                var rallaVik_fields = fields.Where(f => f.IsRallaVik()).ToList();
                                var not_RallaVik_fields = fields.Where(f => !f.IsRallaVik()).ToList();

                                // RallaVik fields go into one file whatever their sealed or hidden
                                // state. The rest are split first by sealed, so Sealed also holds
                                // hidden sealed fields, and then by hidden.
                                var fieldsToExport = new Dictionary<string, List<CsomField>>
                                {
                                    {"RallaVik", rallaVik_fields},
                                    {"Sealed", not_RallaVik_fields.Where(f=>f.IsSealed()).ToList()},
                                    {"Not_Sealed_Hidden", not_RallaVik_fields.Where(f=> !f.IsSealed() && f.IsHidden()).ToList()},
                                    {"Not_Sealed_Not_Hidden", not_RallaVik_fields.Where(f=> !f.IsSealed() && !f.IsHidden()).ToList()}
                                };

                                foreach (var subfield in fieldsToExport)
                                {
                                    var sb = new StringBuilder();

                                    foreach (var entry in subfield.Value)
                                    {
                                        sb.AppendLine(entry.SchemaXml);
                                    }

                                    var newXml = sb.ToString();
                                    // Follows the same wrap, parse and save pattern as the lists,
                                    // using a site-columns wrapper and _SiteColumns_ in the file
                                    // names. A parse failure produces a .txt file in the same way.
                                    var withWrapper1 = newXml.AddSiteColumnsWrapperXml();
                                    var withWrapper2 = withWrapper1.AddTemplateWrapperXml("unknown", "unknown");

                                    // NOTE, we want to write the export to an xml file
                                    try
                                    {
                                        var templateDocument = new XmlDocument();
                                        templateDocument.LoadXml(withWrapper2);
                                        var fieldExportFileName = "Export_CSOM_" + _exportDateTimeString + "_SiteColumns_" + subfield.Key + ".xml";
                                        templateDocument.Save(Path.Combine(_exportFilesDirectory, fieldExportFileName));

                                        LogAppendLineIndented("Site columns exported to: " + fieldExportFileName);
                                    }
                                    catch (Exception exception)
                                    {
                                        LogAppendLineIndented("Failed to write site columns to xml file for '" + subfield.Key + "' category");
                                        LogAppendLineIndented(exception.Message);

                                        var errorExport = new StringBuilder();
                                        errorExport.AppendLine("Xml Error: " + exception.Message);
                                        errorExport.Append(withWrapper2);

                                        // also output file (.txt) containing text to help diagnose why the xml is invalid
                                        try
                                        {
                                            var errorFieldExportFileName = "Export_CSOM_" + _exportDateTimeString + "_SiteColumns_" + subfield.Key + ".txt";
                                            File.WriteAllText(Path.Combine(_exportFilesDirectory, errorFieldExportFileName), errorExport.ToString());

                                            LogAppendLineIndented("Site columns exported to: " + errorFieldExportFileName);
                                        }
                                        catch (Exception exception2)
                                        {
                                            LogAppendLineIndented("Failed to write site columns to text file for '" + subfield.Key + "' category");
                                            LogAppendLineIndented(exception2.Message);
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                LogAppendLineIndented("Failed to export site columns");
                                LogAppendLineIndented(ex.Message);
                            }

                            try
                            {
                                LogAddMinorDivider();

                                // Content types also come from the root site.
                                // GetAvailableContentTypes is called without the context argument
                                // that the field reads pass.
                                LogAppendLine("Try to export content types");
                                // Get All Available Content Types
                                var availableContentTypes = CsomHelper.GetAvailableContentTypes(RootSiteUrl);
                                LogAppendLineIndented($"Content Types Loaded: {availableContentTypes.Count}");

                                // split between RallaVik and Non_RallaVik

                                var rallaVik_ContentTypes = availableContentTypes.Where(ct => ct.IsRallaVik()).ToList();
                                var not_RallaVik_ContentTypes = availableContentTypes.Where(ct => !ct.IsRallaVik()).ToList();

                                // Only two categories here, and both are always written, as with
                                // the lists. The file names use the singular _ContentType_.
                                var contentTypesToExport = new Dictionary<string, List<CsomContentType>>();
                                contentTypesToExport.Add("RallaVik", rallaVik_ContentTypes);
                                contentTypesToExport.Add("Non_RallaVik", not_RallaVik_ContentTypes);

                                foreach (var subContentType in contentTypesToExport)
                                {
                                    var sb = new StringBuilder();

                                    foreach (var entry in subContentType.Value)
                                    {
                                        sb.AppendLine(entry.SchemaXml);
                                    }

                                    var newXml = sb.ToString();
                                    var withWrapper1 = newXml.AddSiteContentTypesWrapperXml();
                                    var withWrapper2 = withWrapper1.AddTemplateWrapperXml("unknown", "unknown");

                                    // NOTE, we want to write the export to an xml file
                                    try
                                    {
                                        var templateDocument = new XmlDocument();
                                        templateDocument.LoadXml(withWrapper2);
                                        var contentTypeExportFileName = "Export_CSOM_" + _exportDateTimeString + "_ContentType_" + subContentType.Key + ".xml";
                                        templateDocument.Save(Path.Combine(_exportFilesDirectory, contentTypeExportFileName));

                                        LogAppendLineIndented("Content types exported to: " + contentTypeExportFileName);
                                    }
                                    catch (Exception exception)
                                    {
                                        LogAppendLineIndented("Failed to write content types to xml file for '" + subContentType.Key + "' category");
                                        LogAppendLineIndented(exception.Message);

                                        var errorExport = new StringBuilder();
                                        errorExport.AppendLine("Xml Error: " + exception.Message);
                                        errorExport.Append(withWrapper2);

                                        // also output file (.txt) containing text to help diagnose why the xml is invalid
                                        try
                                        {
                                            // This is a separate variable from the one in the try
                                            // block, scoped to this catch, and it carries the .txt
                                            // extension.
                                            var contentTypeExportFileName = "Export_CSOM_" + _exportDateTimeString + "_ContentType_" + subContentType.Key + ".txt";
                                            File.WriteAllText(Path.Combine(_exportFilesDirectory, contentTypeExportFileName), errorExport.ToString());

                                            LogAppendLineIndented("Content types exported to: " + contentTypeExportFileName);
                                        }
                                        catch (Exception exception2)
                                        {
                                            LogAppendLineIndented("Failed to write content types to text file for '" + subContentType.Key + "' category");
                                            LogAppendLineIndented(exception2.Message);
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                LogAppendLineIndented("Failed to export content types");
                                LogAppendLineIndented(ex.Message);
                            }
                            
                            try
                            {
                                LogAddMinorDivider();

                                LogAppendLine("Try to export root site properties");
                                // The second argument is true only when the version is SharePoint
                                // Online. The result is a string written to a text file as it is,
                                // without wrapping or XML parsing.
                                var props = CsomHelper.GetWebProperties(RootSiteUrl, SharePointVersion == SpVersionType.SPOnline);

                                LogAppendLineIndented("Root Site Loaded: " + RootSiteUrl);
                                
                                try
                                {
                                    // Unlike the other sections, this writes a single text file
                                    // with no category split.
                                    var fieldExportFileName = "Export_CSOM_" + _exportDateTimeString + "_RootSiteProperies.txt";

                                    File.WriteAllText(Path.Combine(_exportFilesDirectory, fieldExportFileName), props);
                                    LogAppendLineIndented("Root Site Properties exported to: " + fieldExportFileName);
                                }
                                catch (Exception exception2)
                                {
                                    LogAppendLineIndented("Failed to write root site properties to file");
                                    LogAppendLineIndented(exception2.Message);
                                }
                            }
                            catch (Exception ex)
                            {
                                LogAppendLineIndented("Failed to export root site properites");
                                // This catch logs the full exception text, while the catches for
                                // the list, column and content type sections log only the message.
                                LogAppendLineIndented(ex.ToString());
                            }
                        }
                        
                        // Reached after all sections for the three accepted scopes, even when
                        // every section logged a failure. The success line below is written in
                        // that case too.
                        break;

                    default:
                        throw new ProvisioningException($"Unsupported SpItem.ItemSpScope of '{SpItem.ItemSpScope}' encountered");
                }


                LogAddMinorDivider();

                LogAppendLine("CSOM Export Successful");
                return;
                
            }
            catch (Exception ex)
            {
                // Reached by the unsupported-scope throw and by anything thrown outside the
                // section try blocks, such as the scope check.
                LogAddMinorDivider();

                LogAppendLine("CSOM Export failed");
                LogAppendLine(ex.Message);
            }
        }

        #endregion

        #endregion

        #region LogAppend / LogAddLine / 

        /// <summary>
        /// Appends without a newline. It is used for the fix helper's log text, which is taken as
        /// it is.
        /// </summary>
        private void LogAppend(string message)
        {
            _exportLog.Append(message);
        }
        private void LogAppendLine(string message)
        {
            _exportLog.AppendLine(message);
        }

        /// <summary>
        /// Indents by two spaces to mark detail lines under the unindented headings.
        /// </summary>
        private void LogAppendLineIndented(string message)
        {
            _exportLog.AppendLine("  " + message);
        }

        /// <summary>
        /// Major dividers frame the configuration block and each export phase; minor dividers
        /// separate the steps inside a phase.
        /// </summary>
        private void LogAddMajorDivider()
        {
            LogAppendLine("==============================================");
        }

        private void LogAddMinorDivider()
        {
            LogAppendLine("----------------------------------------------");
        }



        #endregion
    }
}
