/*
 * String keys naming the properties an operation can carry. They cover the solution's option and
 * package keys, a session switch, target location and file, settings for site collections, sites
 * and teams, and document set settings. Every key is upper case except Operation, so comparisons
 * that respect case must match that spelling.
 */
namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Operation
{
    public struct OperationProperties
    {
        public const string Operation = "Operation";

        /// <summary>
        /// This key pair matches the OptionKey and PackageKey members of the request interfaces and
        /// of Solution.
        /// </summary>
        public const string OptionKey = "OPTIONKEY";
        public const string PackageKey = "PACKAGEKEY";

        public const string SessionEnabled = "SESSIONENABLED";

        public const string Url = "URL";
        public const string FilePath = "FILEPATH";
        public const string Name = "NAME";

        /// <summary>
        /// Keys for site collection, site and team settings; the list-valued ones (Administrators,
        /// Owners, Members) correspond to string arrays on the request interfaces.
        /// </summary>
        public const string Administrators = "ADMINISTRATORS";
        public const string TimezoneId = "TIMEZONEID";
        public const string Storage = "STORAGE";
        public const string SiteTemplate = "SITETEMPLATE";
        public const string Repair = "REPAIR";
        public const string IncludeList = "INCLUDELIST";
        public const string Description = "DESCRIPTION";
        public const string Title = "TITLE";
        public const string LanguageId = "LANGUAGEID";
        public const string DisplayName = "DISPLAYNAME";
        public const string MailNickName = "MAILNICKNAME";
        public const string Visibility = "VISIBILITY";
        public const string MailEnabled = "MAILENABLED";
        public const string SecurityEnabled = "SECURITYENABLED";
        public const string HubSiteUrl = "HUBSITEURL";
        public const string Owners = "OWNERS";
        public const string Members = "MEMBERS";

        /// <summary>
        /// Keys used only by document sets, which also use Name and Url above.
        /// </summary>
        public const string ParentContentTypeId = "PARENTCONTENTTYPEID";
        public const string Components = "COMPONENTS";
    }
}
