using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Response;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.Solutions.Provisioning.Domain;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Internal;
using RallaVik.Solutions.Provisioning.View;

namespace RallaVik.Solutions.Provisioning.ViewModel
{
    /// <summary>
    /// A dialog over one menu: on load it lists the options that can work on the selected item;
    /// OK provisions the selected options (with the details the dialog adds) and closes with true.
    /// </summary>
    public abstract class MenuViewModel : ViewModelBase
    {
        private string _menuTitle;
        private bool _inProgress;
        private RelayCommand _okCommand;

        protected MenuViewModel(UIMenuContext menuContext, IDMFTreeViewItem item)
        {
            MenuContext = menuContext;
            SpItem = BusinessProcessor.ToSpItem(item);
            MenuTitle = menuContext.FallbackTitle;
            Log.DeleteTempLog();
        }

        public UIMenuContext MenuContext { get; }
        public SpItem SpItem { get; }
        public UIMenuResponse MenuResponse { get; private set; }
        public ObservableCollection<FeatureViewModel> Features { get; } = new ObservableCollection<FeatureViewModel>();

        public string MenuTitle { get => _menuTitle; set { _menuTitle = value; OnPropertyChanged(nameof(MenuTitle)); } }

        public bool InProgress { get => _inProgress; set { _inProgress = value; OnPropertyChanged(nameof(InProgress)); OnPropertyChanged(nameof(CanOK)); } }

        public bool CanOK => !InProgress;

        /// <summary>The first result's URL (the created site, list, team or channel).</summary>
        protected string CreatedUrl { get; private set; }

        /// <summary>
        /// Reads the menu for the item; a failed response shows the error dialog and closes the window.
        /// </summary>
        public async Task LoadAsync(ChildWindow window)
        {
            InProgress = true;
            Status = "Loading";
            MenuResponse = await Task.Run(() => BusinessProcessor.GetMenuResponse(MenuContext, SpItem));
            InProgress = false;
            Status = string.Empty;
            if (!MenuResponse.Successful)
            {
                window.HandleMenuResponseError(MenuResponse);
                window.Close();
                return;
            }

            MenuTitle = MenuResponse.GetTitle();
            foreach (var feature in ModelReferenceData.ToObservableCollection(MenuResponse.MenuItem))
                Features.Add(feature);
            if (Features.Count == 1)
                Features[0].IsSelected = true;
        }

        /// <summary>The details of the item to create, added to each option's parameters.</summary>
        protected virtual void AddParameters(PackageParameters parameters)
        {
        }

        public ICommand OKCommand => _okCommand ?? (_okCommand = new RelayCommand(x => OKAsync(Window.GetWindow(x as DependencyObject)).GetAwaiter()));

        private async Task OKAsync(Window window)
        {
            List<FeatureViewModel> selected = Features.Where(feature => feature.IsSelected).ToList();
            if (selected.Count == 0)
                return;
            try
            {
                InProgress = true;
                Progress = 0;
                Total = selected.Count;
                foreach (FeatureViewModel feature in selected)
                {
                    Status = feature.Title;
                    IResult result = await BusinessProcessor.ExecutePackageOptionAsync(MenuResponse.MenuItem, feature.PackageKey, feature.Key, SpItem,
                        feature.IncludeList, false, AddParameters);
                    if (!result.Successful)
                        throw new ProvisioningFailedException(result.Message);
                    CreatedUrl = CreatedUrl ?? result.ResultComponents?.FirstOrDefault()?.Url;
                    Progress++;
                }

                InProgress = false;
                OnCreated(CreatedUrl);
                if (window.IsVisible)
                    window.DialogResult = true;
            }
            catch (Exception ex)
            {
                InProgress = false;
                HandleException(ex, window);
            }
        }

        protected virtual void OnCreated(string url)
        {
        }

        private class ProvisioningFailedException : Exception
        {
            public ProvisioningFailedException(string message) : base(message)
            {
            }
        }
    }

    public class FeaturesViewModel : MenuViewModel
    {
        public FeaturesViewModel(UIMenuContext menuContext, IDMFTreeViewItem item) : base(menuContext, item)
        {
        }
    }

    /// <summary>A new site (sub-web) under the selected site.</summary>
    public class SiteViewModel : MenuViewModel
    {
        public SiteViewModel(UIMenuContext menuContext, IDMFTreeViewItem item) : base(menuContext, item)
        {
        }

        public string SiteUrl { get; set; }
        public string SiteTitle { get; set; }
        public string UrlSegment { get; set; }
        public string Description { get; set; }

        protected override void AddParameters(PackageParameters parameters) => parameters.Add(new DMF.PnpCore.Domain.Common.GenericSite(null, Description, null, SiteTitle, UrlSegment));
    }

    /// <summary>A new library in the selected site.</summary>
    public class LibraryViewModel : MenuViewModel
    {
        public LibraryViewModel(UIMenuContext menuContext, IDMFTreeViewItem item) : base(menuContext, item)
        {
        }

        public string SiteUrl { get; set; }
        public string LibraryTitle { get; set; }
        public string UrlSegment { get; set; }
        public string Description { get; set; }

        protected override void AddParameters(PackageParameters parameters) => parameters.Add(new DMF.PnpCore.Domain.Common.GenericSiteList(Description, null, LibraryTitle, UrlSegment));
    }

    /// <summary>A new SharePoint Online site collection, owned by the signed-in user, joined to the hub site when one was selected.</summary>
    public class SiteCollectionViewModel : MenuViewModel
    {
        private readonly string _hubSiteUrl;

        public SiteCollectionViewModel(UIMenuContext menuContext, IDMFTreeViewItem item, string hubSiteUrl) : base(menuContext, item)
        {
            _hubSiteUrl = hubSiteUrl;
        }

        public string WebAppUrl { get; set; }
        public string Title { get; set; }
        public string UrlSegment { get; set; }
        public int TimeZoneId { get; set; }
        public uint LanguageId { get; set; } = 1033;
        public string CreatedSiteCollectionUrl { get; private set; }

        protected override void AddParameters(PackageParameters parameters) =>
            parameters.Add(new DMF.PnpCore.Domain.Common.GenericSiteCollection(Title, null, MenuResponse.CurrentUser, new List<SpUser>(), UrlSegment,
                _hubSiteUrl == WebAppUrl ? null : _hubSiteUrl, TimeZoneId, LanguageId, 0));

        protected override void OnCreated(string url) => CreatedSiteCollectionUrl = url;
    }

    /// <summary>A new Microsoft Team (with its site collection), owned by the signed-in user.</summary>
    public class TeamsViewModel : MenuViewModel
    {
        private readonly string _hubSiteUrl;

        public TeamsViewModel(UIMenuContext menuContext, IDMFTreeViewItem item, string hubSiteUrl) : base(menuContext, item)
        {
            _hubSiteUrl = hubSiteUrl;
        }

        public string WebAppUrl { get; set; }
        public string DisplayName { get; set; }
        public string MailNickname { get; set; }
        public string Description { get; set; }
        public bool IsPrivate { get; set; }
        public string CreatedTeamUrl { get; private set; }

        protected override void AddParameters(PackageParameters parameters) =>
            parameters.Add(new Shared.Domain.TM.TmTeam(null, null, WebAppUrl, DisplayName, MailNickname, Description, IsPrivate ? "Private" : "Public", true, false,
                _hubSiteUrl == WebAppUrl ? null : _hubSiteUrl, new[] { MenuResponse.CurrentUser?.DecodedLoginName }, null));

        protected override void OnCreated(string url) => CreatedTeamUrl = url;
    }

    /// <summary>A new channel in the Team of the selected site collection.</summary>
    public class ChannelsViewModel : MenuViewModel
    {
        public ChannelsViewModel(UIMenuContext menuContext, IDMFTreeViewItem item) : base(menuContext, item)
        {
        }

        public string SiteCollectionUrl { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string CreatedChannelUrl { get; private set; }

        protected override void AddParameters(PackageParameters parameters) =>
            parameters.Add(new Shared.Domain.TM.TmChannel(DisplayName, Description, null, null, SiteCollectionUrl));

        protected override void OnCreated(string url) => CreatedChannelUrl = url;
    }
}
