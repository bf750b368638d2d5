/*
 * Supplies the button descriptors for the Backstage view. Each property builds a
 * BackstageButtonData once, with its command, a localized label and tooltip from application
 * resources, an image pack URI and usually a key tip, and caches it in a shared dictionary under a
 * fixed key. Items gathers these cached buttons into a read-only list the first time the class is
 * used. WhatsNewButtonVisibility instead reads a setting on every call. Because Items is built
 * during type initialization, Application.Current and its resources must be loaded before any
 * member is touched.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.ViewModel;

namespace RallaVik.DMF.WPFExtensions.Ribbon.ViewModel
{
    internal static class BackstageModel
    {
        public static BackstageButtonData ManageOffline
        {
            get
            {
                // GetOrAdd runs the factory only when the key is absent, so resources are read on
                // the first get and later gets return the same instance; under a race the factory
                // may run twice, but only one result is stored.
                return s_items.GetOrAdd(
                    "ManageOffline",
                    (key) =>
                    {
                        // The resource indexer returns null for a missing key, so ToString throws
                        // here and the button cannot be built.
                        var manageOfflineFilesText = Application.Current.Resources["_DMF_ManageOfflineFiles"].ToString();
                        var manageOfflineFilesHelp = Application.Current.Resources["_DMF_ManageOfflineFilesHelp"].ToString();
                        // The label comes from DMFLanguageCentre, while the tooltip texts come
                        // from application resources.
                        return new BackstageButtonData
                               {
                                   Name = BackstageCommands.ManageOfflineFilesCommand.Name,
                                   Label = DMFUtilities.DMFLanguageCentre._DMF_ManageOfflineFiles(),
                                   LargeImage = new Uri("pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/SyncTool_64x64.png"),
                                   ToolTipTitle = manageOfflineFilesText,
                                   ToolTipDescription = manageOfflineFilesHelp,
                                   Command = BackstageCommands.ManageOfflineFilesCommand
                               };
                    });
            }
        }

        public static BackstageButtonData HelpSupportHelp
        {
            get
            {
                return s_items.GetOrAdd(
                    "HelpSupportHelp",
                    (key) =>
                    {
                        // For brand text X and help text Y, the title is "X Y"; the tooltip puts
                        // the get-help text before the brand text.
                        string title = $"{Application.Current.Resources["_DMF_BrandNameLong"].ToString()} {Application.Current.Resources["_DMF__Help"].ToString()}";
                        string tooltip = $"{Application.Current.Resources["_DMF_GetHelpUsing"].ToString()} {Application.Current.Resources["_DMF_BrandNameLong"].ToString()}";
                        // KeyTip H is the letter shown for keyboard access to this button.
                        return new BackstageButtonData
                               {
                                   Name = BackstageCommands.HelpSupport.Name,
                                   Label = Application.Current.Resources["_DMF__Help"].ToString(),
                                   LargeImage = new Uri("pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/Help_64x64.png"),
                                   ToolTipTitle = title,
                                   ToolTipDescription = tooltip,
                                   Command = BackstageCommands.HelpSupport,
                                   KeyTip = "H"
                               };
                    });
            }
        }

        public static BackstageButtonData HelpFeedbackForm
        {
            get
            {
                return s_items.GetOrAdd(
                    "HelpFeedbackForm",
                    (key) =>
                    {
                        // string.Format turns a missing resource into an empty string instead of
                        // throwing, unlike the ToString calls in the other builders; the Label
                        // line below still calls ToString.
                        string title = string.Format("{0} {1}",
                                                     Application.Current.Resources["_DMF_BrandNameLong"],
                                                     Application.Current.Resources["_DMF_Feedback"]);
                        string tooltip = string.Format("{0} {1}",
                                                       Application.Current.Resources["_DMF_ProvideFeedback"],
                                                       Application.Current.Resources["_DMF_BrandNameLong"]);
                        return new BackstageButtonData
                               {
                                   Name = BackstageCommands.FeedbackForm.Name,
                                   Label = Application.Current.Resources["_DMF_Feedback"].ToString(),
                                   LargeImage =
                                       new Uri(
                                       "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/OfficeFeedbackIcon_64x64.png"),
                                   ToolTipTitle = title,
                                   ToolTipDescription = tooltip,
                                   Command = BackstageCommands.FeedbackForm,
                                   KeyTip = "F"
                               };
                    });
            }
        }

        /// <summary>
        /// Built and cached like the other buttons; whether it is shown is decided separately by
        /// WhatsNewButtonVisibility.
        /// </summary>
        public static BackstageButtonData HelpWhatsNew
        {
            get
            {
                return s_items.GetOrAdd(
                    "HelpWhatsNew",
                    (key) =>
                    {
                        string title = Application.Current.Resources["_DMF_WhatsNew"].ToString();
                        string tooltip = Application.Current.Resources["_DMF_OpenWhatsNew"].ToString();
                        return new BackstageButtonData
                               {
                                   Name = BackstageCommands.WhatsNew.Name,
                                   Label = Application.Current.Resources["_DMF_WhatsNew"].ToString(),
                                   LargeImage =
                                       new Uri("pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/WhatsNewRecentUpdates_64x64.png"),
                                   ToolTipTitle = title,
                                   ToolTipDescription = tooltip,
                                   Command = BackstageCommands.WhatsNew,
                                   KeyTip = "N"
                               };
                    });
            }
        }

        /// <summary>
        /// Not cached: the ShowWhatsNewButton setting is read on every get, so a change appears the
        /// next time this property is read.
        /// </summary>
        public static Visibility WhatsNewButtonVisibility
        {
            get
            {
                if (!DMFUtilities.DMFSettings.Current.ShowWhatsNewButton.Value)
                {
                    return Visibility.Collapsed;
                }

                return Visibility.Visible;
            }
        }

        public static BackstageButtonData HelpToolsOptions
        {
            get
            {
                return s_items.GetOrAdd(
                    "HelpToolsOptions",
                    (key) =>
                    {
                        // Replace removes every ampersand from the options text, both for the
                        // title here and for the label below.
                        var title = DMFUtilities.DMFLanguageCentre._Options().Replace("&", "");
                        var tooltip = Application.Current.Resources["_DMF_OptionDescription"].ToString();
                        return new BackstageButtonData
                               {
                                   Name = BackstageCommands.Options.Name,
                                   Label = DMFUtilities.DMFLanguageCentre._Options().Replace("&", ""),
                                   LargeImage = new Uri("pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/ApplicationOptionsDialog_64x64.png"),
                                   ToolTipTitle = title,
                                   ToolTipDescription = tooltip,
                                   Command = BackstageCommands.Options,
                                   KeyTip = "O"
                               };
                    });
            }
        }

        public static BackstageButtonData HelpToolsViewTraceFiles
        {
            get
            {
                return s_items.GetOrAdd(
                    "HelpToolsViewTraceFiles",
                    (key) =>
                    {
                        // The tooltip title uses the view-trace-files text, while the label uses
                        // the shorter tracing text.
                        string title = Application.Current.Resources["_DMF_ViewTraceFiles"].ToString();
                        var tooltip = Application.Current.Resources["_DMF_ViewTraceDescription"].ToString();
                        return new BackstageButtonData
                               {
                                   Name = BackstageCommands.ViewTraceFiles.Name,
                                   Label = Application.Current.Resources["_DMF_Tracing"].ToString(),
                                   LargeImage = new Uri("pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/OutlookDataFileOpen_64x64.png"),
                                   ToolTipTitle = title,
                                   ToolTipDescription = tooltip,
                                   Command = BackstageCommands.ViewTraceFiles,
                                   KeyTip = "V"
                               };
                    });
            }
        }

        /// <summary>
        /// Each button that sets a KeyTip uses a different letter (H, F, N, O, V, C); ManageOffline
        /// sets none.
        /// </summary>
        public static BackstageButtonData HelpToolsClearTraceFiles
        {
            get
            {
                return s_items.GetOrAdd(
                    "HelpToolsClearTraceFiles",
                    (key) =>
                    {
                        string title = Application.Current.Resources["_DMF_ClearTraceFiles"].ToString();
                        var tooltip = Application.Current.Resources["_DMF_DeleteTraceDescription"].ToString();
                        return new BackstageButtonData
                               {
                                   Name = BackstageCommands.ClearTraceFiles.Name,
                                   Label = Application.Current.Resources["_DMF_Cleanup"].ToString(),
                                   LargeImage = new Uri("pack://application:,,,/RallaVik.DMF.WPFExtensions;component/Resources/Images/EmptyFolder_64x64.png"),
                                   ToolTipTitle = title,
                                   ToolTipDescription = tooltip,
                                   Command = BackstageCommands.ClearTraceFiles,
                                   KeyTip = "C"
                               };
                    });
            }
        }

        /// <summary>
        /// Keys compare ignoring case, so "ManageOffline" and "manageoffline" name the same entry.
        /// This field must stay above Items: static initializers run in text order, and Items reads
        /// the button properties, which would hit a null dictionary and fail type initialization if
        /// this were declared later. Items holds the buttons in a fixed order that differs from the
        /// property order, and it is built only once, so later changes to resources do not rebuild
        /// it.
        /// </summary>
        private static ConcurrentDictionary<string, BackstageButtonData> s_items = new ConcurrentDictionary<string, BackstageButtonData>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// The collection of Backstage buttons
        /// </summary>
        public static ReadOnlyCollection<BackstageButtonData> Items { get; } = new List<BackstageButtonData>
                                                                               {
                                                                                   HelpSupportHelp,
                                                                                   HelpFeedbackForm,
                                                                                   HelpToolsOptions,
                                                                                   ManageOffline,
                                                                                   HelpToolsViewTraceFiles,
                                                                                   HelpToolsClearTraceFiles,
                                                                                   HelpWhatsNew
                                                                               }.AsReadOnly();

    }
}
