/*
 * Turns a parsed set of operation arguments into a domain object and sends it to the provisioning
 * client. ProcessOperation picks one builder per OperationType. Each builder first reads the
 * required OPTIONKEY and PACKAGEKEY through GetSolution, then its own arguments, and it throws
 * ArgumentException before any client call when a required value is missing, blank or out of
 * range. Argument names are passed in upper case to match the keys OperationArguments stores. The
 * client's result is returned unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Utilities.Domain;
using RallaVik.Solutions.Provisioning.Utilities.Domain.Operation;

namespace RallaVik.Solutions.Provisioning.Utilities.Helpers
{
    public static class OperationHelper
    {
        public static string GetFilePath(OperationArguments arguments)
        {
            // The value is required, so a missing or blank FILEPATH throws; otherwise it comes
            // back trimmed.
            return arguments.GetStringProperty("FILEPATH", true);
        }


        public static Solution GetSolution(OperationArguments arguments)
        {
            // Both keys are required, and every builder calls this first, so a missing key fails
            // an operation before any of its other arguments are read.
            var optionKey = arguments.GetStringProperty("OPTIONKEY", true);
            var packageKey = arguments.GetStringProperty("PACKAGEKEY", true);

            return new Solution(optionKey, packageKey);
        }


        public static IResult ProcessOperation(IProvisioningClient provisioningClient, OperationArguments arguments)
        {
            // Each case hands the whole argument set to its builder. Any OperationType value not
            // listed reaches the default case and throws ArgumentException.
            switch (arguments.OperationType)
            {
                case OperationType.AddToLibrary:
                    return AddToLibrary(provisioningClient, arguments);

                case OperationType.AddToSite:
                    return AddToSite(provisioningClient, arguments);

                case OperationType.AddToSiteCollection:
                    return AddToSiteCollection(provisioningClient, arguments);

                case OperationType.CreateLibrary:
                    return CreateLibrary(provisioningClient, arguments);

                case OperationType.CreateSite:
                    return CreateSite(provisioningClient, arguments);

                case OperationType.CreateSiteCollection:
                    return CreateSiteCollection(provisioningClient, arguments);

                case OperationType.CreateTeam:
                    return CreateTeam(provisioningClient, arguments);

                case OperationType.CreateChannel:
                    return CreateChannel(provisioningClient, arguments);

                case OperationType.CreateDocumentSet:
                    return CreateDocumentSet(provisioningClient, arguments);

                default:
                    throw new ArgumentException($"Unknown Operation Type '{arguments.OperationType}' encountered.");
            }
        }


        /// <summary>
        /// This overload skips argument parsing and passes an already built document set straight
        /// to the client.
        /// </summary>
        public static IResult ProcessOperation(IProvisioningClient provisioningClient, IDocumentSet documentSet)
        {
            return provisioningClient.CreateDocumentSet(documentSet);
        }


        #region Operations

        /// <summary>
        /// Only the keys and URL are needed here; the library request goes to the client's
        /// AddToList method.
        /// </summary>
        public static IResult AddToLibrary(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);

            var addToLibrary = new AddToLibrary
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url
            };

            return client.AddToList(addToLibrary);
        }


        public static IResult AddToSite(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);

            var addToSite = new AddToSite
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url
            };

            return client.AddToSite(addToSite);
        }


        public static IResult AddToSiteCollection(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);
            // REPAIR is optional. When it is absent or blank the null becomes false through
            // GetValueOrDefault, while "true" or "1" sets it.
            var repair = arguments.GetNullableBooleanProperty("REPAIR", false);

            var addToSiteCollection = new AddToSiteCollection
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url,
                Repair = repair.GetValueOrDefault()
            };

            return client.AddToSiteCollection(addToSiteCollection);
        }


        public static IResult CreateLibrary(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);
            var name = arguments.GetStringProperty("NAME", true);
            // DESCRIPTION is optional: it stays null when absent, and a blank value arrives as an
            // empty string.
            var description = arguments.GetStringProperty("DESCRIPTION", false);

            var library = new Library
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url,
                Name = name,
                Description = description
            };
            return client.CreateList(library);
        }


        public static IResult CreateSite(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);
            // The value is required and range-checked to 1024 to 10266, so the .Value read below
            // never meets null and the uint cast never sees a negative number; for example "999"
            // throws here.
            var languageId = arguments.GetNullableIntegerProperty("LANGUAGEID", true, 1024, 10266);
            var title = arguments.GetStringProperty("TITLE", true);
            var description = arguments.GetStringProperty("DESCRIPTION", false);

            var site = new Site()
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url,
                LanguageId = (uint)languageId.Value,
                Title = title,
                Description = description
            };

            return client.CreateSite(site);
        }


        public static IResult CreateSiteCollection(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);
            var siteTemplate = arguments.GetStringProperty("SITETEMPLATE", true);
            // These three numbers are required and range-checked, so the .Value reads and uint
            // casts below cannot meet null or a negative. For example STORAGE "250" throws because
            // the maximum is 200, and TIMEZONEID "1" throws because the minimum is 2.
            var timezoneId = arguments.GetNullableIntegerProperty("TIMEZONEID", true, 2, 84);
            var languageId = arguments.GetNullableIntegerProperty("LANGUAGEID", true, 1024, 10266);
            var storage = arguments.GetNullableIntegerProperty("STORAGE", true, 1, 200);
            // Unlike in CreateSite, TITLE is optional here, so Title may be null.
            var title = arguments.GetStringProperty("TITLE", false);
            var hubSiteUrl = arguments.GetStringProperty("HUBSITEURL", false);
            var administrators = arguments.GetStringProperty("ADMINISTRATORS", false);
            var includeList = arguments.GetNullableBooleanProperty("INCLUDELIST", false);

            // HubSite is always created, with a null Url when HUBSITEURL is absent. ConvertToUsers
            // turns a missing ADMINISTRATORS into an empty array and "a; b;;" into two entries,
            // and IncludeList defaults to false.
            var siteCollection = new SiteCollection()
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url,
                SiteTemplate = siteTemplate,
                TimezoneId = (uint)timezoneId.Value,
                LanguageId = (uint)languageId.Value,
                StorageInGigabytes = (uint)storage.Value,
                Title = title,
                HubSite = new HubSite() {Url = hubSiteUrl},
                Administrators = UserHelper.ConvertToUsers(administrators),
                IncludeList = includeList.GetValueOrDefault()
            };

            return client.CreateSiteCollection(siteCollection);
        }


        public static IResult CreateTeam(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);
            var displayName = arguments.GetStringProperty("DISPLAYNAME", true);
            var mailNickname = arguments.GetStringProperty("MAILNICKNAME", true);
            // VISIBILITY is required, but its text is passed through without checking which value
            // it holds.
            var visibility = arguments.GetStringProperty("VISIBILITY", true);
            var description = arguments.GetStringProperty("DESCRIPTION", false);
            // These two flags are optional and are resolved to different defaults in the
            // initializer below.
            var mailEnabled = arguments.GetNullableBooleanProperty("MAILENABLED", false);
            var securityEnabled = arguments.GetNullableBooleanProperty("SECURITYENABLED", false);
            var hubSiteUrl = arguments.GetStringProperty("HUBSITEURL", false);
            var owners = arguments.GetStringProperty("OWNERS", false);
            var members = arguments.GetStringProperty("MEMBERS", false);

            // MAILNICKNAME is required, so the Replace call never runs on null; "Sales Team"
            // becomes "SalesTeam". MailEnabled is true unless given as false, SecurityEnabled is
            // false unless given as true, and Owners and Members are empty arrays when absent.
            var team = new Team()
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url,
                DisplayName = displayName,
                MailNickname = mailNickname.Replace(" ", string.Empty),
                Description = description,
                Visibility = visibility,
                MailEnabled = mailEnabled.GetValueOrDefault(true),
                SecurityEnabled = securityEnabled.GetValueOrDefault(),
                HubSite = new HubSite() { Url = hubSiteUrl },
                Owners = UserHelper.ConvertToUsers(owners),
                Members = UserHelper.ConvertToUsers(members)
            };

            return client.CreateTeam(team);
        }


        public static IResult CreateChannel(IProvisioningClient client, OperationArguments arguments)
        {
            // This follows the CreateLibrary pattern, with DISPLAYNAME in place of NAME and the
            // call going to CreateChannel.
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);
            var displayName = arguments.GetStringProperty("DISPLAYNAME", true);
            var description = arguments.GetStringProperty("DESCRIPTION", false);

            var channel = new Channel()
            {
                OptionKey = solution.OptionKey,
                PackageKey = solution.PackageKey,
                Url = url,
                DisplayName = displayName,
                Description = description
            };

            return client.CreateChannel(channel);
        }


        public static IResult CreateDocumentSet(IProvisioningClient client, OperationArguments arguments)
        {
            var solution = GetSolution(arguments);
            var url = arguments.GetStringProperty("URL", true);
            var name = arguments.GetStringProperty("NAME", true);
            var parentContentTypeId = arguments.GetStringProperty("PARENTCONTENTTYPEID", true);
            // FILEPATH is optional here, unlike GetFilePath. When it is blank an empty DocumentSet
            // is used and ColumnValues stays null; otherwise the column values come from the XML
            // file, and a missing file throws FileNotFoundException.
            var filePath = arguments.GetStringProperty("FILEPATH", false);
            var componentString = arguments.GetStringProperty("COMPONENTS", false);

            var documentSet = string.IsNullOrWhiteSpace(filePath)
                ? (IDocumentSet) new DocumentSet()
                : XmlFileHelper.ReadDocumentSetXmlFile(filePath);

            // Every property except ColumnValues is set here, whichever branch created the object.
            documentSet.OptionKey = solution.OptionKey;
            documentSet.PackageKey = solution.PackageKey;
            documentSet.Url = url;
            documentSet.Name = name;
            documentSet.ParentContentTypeId = parentContentTypeId;
            // Components always come from the COMPONENTS list, never from the XML file.
            documentSet.Components = GetDocumentSetComponents(componentString);

            return client.CreateDocumentSet(documentSet);
        }


        /// <summary>
        /// Splits on semicolons, trims each key and drops empty ones, keeping duplicates and their
        /// order; " A; B ;;A " gives components A, B and A, each with ComponentType None. Null or
        /// blank input gives an empty array, never null.
        /// </summary>
        public static IPackageComponent[] GetDocumentSetComponents(string components)
        {
            if (string.IsNullOrWhiteSpace(components))
            {
                return Array.Empty<IPackageComponent>();
            }

            var list = new List<IPackageComponent>();
            foreach (var componentKey in components.Split(';')
                .Select(token => token.Trim())
                .Where(token => token.Length>0))
            {
                list.Add(new DocumentSetComponent
                {
                    ComponentType = ProvisionedComponentType.None,
                    Key = componentKey
                });
            }

            return list.ToArray();
        }
        #endregion
    }
}
