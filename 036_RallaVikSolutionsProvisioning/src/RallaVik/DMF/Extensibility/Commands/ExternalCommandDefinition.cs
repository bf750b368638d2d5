using System;
using System.Runtime.InteropServices;
using System.Windows.Controls;
using System.Windows.Input;
using System.Collections.Generic;
using RallaVik.DMF.Extensibility;
using RallaVik.Solutions.Provisioning.Domain;
using RallaVik.Solutions.Provisioning.Interfaces;

#if CONTRACT_COPIES // built once: IExternalTreeCommandDefinition in 018's Extensibility, the factories in 037
namespace RallaVik.DMF.Extensibility.Commands
{
    [ComVisible(true), Guid("DE853B0A-DD0B-448C-B699-F94BC10D6996")]
    public interface IExternalTreeCommandDefinition
    {
        IExternalTreeCommand Command { get; }
        ExecutedRoutedEventHandler CommandExecuted { get; }
        CanExecuteRoutedEventHandler CommandCanExecute { get; }
        /// <summary>
        /// InsertBefore, InsertAt, InsertParent and InsertPosition together place the command
        /// relative to existing tree commands.
        /// </summary>
        String InsertBefore { get; }
        String InsertAt { get; }
        InsertPosition InsertPosition { get; }
        Image Icon { get; }
        /// <summary>
        /// Child definitions nest under this one, making a tree of commands.
        /// </summary>
        IEnumerable<IExternalTreeCommandDefinition> Children { get; }
        String InsertParent { get; }
    }

}
#endif

namespace RallaVik.Solutions.Provisioning.Domain
{
    public enum PolicySettingValue
    {
        /// <summary>
        /// This is the first member, so it is the default value (0) of the enum. An unset or unread
        /// policy therefore reads as this state rather than as Enabled or Disabled.
        /// </summary>
        RegistryKey_NameEntryMissing_or_Invalid,
        Enabled,
        Disabled
    }

    /// <summary>
    /// These const names serve as keys for policy settings. Renaming a value changes which setting
    /// is looked up.
    /// </summary>
    public struct MIVEREN_PolicySettings
    {
        public const string AddWebApplication = "AddWebApplication";
        public const string AddSiteCollection = "AddSiteCollection";
        public const string AddSite = "AddSite";
        public const string AddLibrary = "AddLibrary";
        public const string AddFromTemplate = "AddFromTemplate";
        public const string ExportConfiguration = "ExportConfiguration";
        public const string NewSiteCollection = "NewSiteCollection";
        public const string NewSite = "NewSite";
        public const string NewLibrary = "NewLibrary";
        public const string NewTeam = "NewTeam";
        public const string NewChannel = "NewChannel";
    }

    public struct DMF_UserOptions
    {
        public const string DisplayCreateDocLibButton = "DisplayCreateDocLibButton";
    }

}

#if CONTRACT_COPIES
namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true), Guid("9339648D-154C-4493-8A0F-BCD31BF5C02C")]
    public interface IClientContextFactory
    {
        /// <summary>
        /// The factory creates a ClientContext for the given URL. Disposing the returned context is
        /// left to the caller.
        /// </summary>
        Microsoft.SharePoint.Client.ClientContext CreateClient(String url);
    }

    [ComVisible(true), Guid("3093BFEC-F746-425A-A7D0-3832C4F83F2B")]
    public interface IHttpClientFactory
    {
        /// <summary>
        /// There are separate clients for the cloud API and for SharePoint, each built for the URL
        /// it is given.
        /// </summary>
        System.Net.Http.HttpClient CreateGraphClient(String url);
        System.Net.Http.HttpClient CreateSharePointClient(String url);
    }
}
#endif
