/*
 * Holds the outcome of resolving a UI menu: either a menu item, which counts as success, or an
 * error message taken from an exception. Around that it keeps the menu context, the current user,
 * a tenant-administrator flag, hub sites, custom solution details and configuration zip files.
 * Success is never stored; it is read from whether a menu item is present.
 */
using System;
using RallaVik.Solutions.Provisioning.Shared.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Domain.SP;
using System.Collections.Generic;
using RallaVik.DMF.PnpCore.Domain.MV;

namespace RallaVik.DMF.PnpCore.Domain.Response
{
    public class UIMenuResponse
    {
        public bool HasCurrentUser() { return CurrentUser != null; }
        public RallaVik.DMF.PnpCore.Domain.SP.SpUser CurrentUser { get; private set; }
        public bool? IsTenantAdministrator { get; private set; }

        public string ErrorMessage { get; private set; }
        public UIMenuContext MenuContext { get; private set; }
        public UIMenu MenuItem { get; private set; }
        /// <summary>
        /// The exception constructors never set MenuItem, so a response built from an exception
        /// always reports failure.
        /// </summary>
        public bool Successful { get { return MenuItem != null; } }
        public List<RallaVik.Solutions.Provisioning.Shared.Domain.SP.SpHubSite> SpHubSites { get; set; }

        public string CustomSolutionDetails { get; set; }

        /// <summary>
        /// Starts as an empty list, unlike SpHubSites, which stays null until it is assigned.
        /// </summary>
        public List<ConfigurationZipFile> ConfigurationZipFiles { get; set; } = new List<ConfigurationZipFile>();
        /// <summary>
        /// The public context constructors chain to this one before they set their own member.
        /// </summary>
        private UIMenuResponse(UIMenuContext menuContext)
        {
            MenuContext = menuContext;
        }
        public UIMenuResponse(UIMenuContext menuContext, UIMenu menuItem) : this(menuContext)
        {
            MenuItem = menuItem;
        }
        public UIMenuResponse(UIMenuContext menuContext, Exception ex) : this(menuContext)
        {
            ErrorMessage = ex.Message;
        }
        /// <summary>
        /// Sets only the error message; MenuContext, MenuItem and CurrentUser stay null.
        /// </summary>
        public UIMenuResponse(Exception ex)
        {
            ErrorMessage = ex.Message;
        }
        /// <summary>
        /// A null list and an empty list both give false.
        /// </summary>
        public bool HasHubSites()
        {
            if (SpHubSites != null)
            {
                if (SpHubSites.Count > 0)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Uses the context's fallback title when no menu item is set, for example after the
        /// context-and-exception constructor.
        /// </summary>
        public string GetTitle()
        {
            if (!Successful)
            {
                return MenuContext.FallbackTitle;
            }
            return MenuItem.Title;
        }
        /// <summary>
        /// Sets no MenuContext or ErrorMessage, and Successful follows from whether menuItem is
        /// null.
        /// </summary>
        public UIMenuResponse(UIMenu menuItem, RallaVik.DMF.PnpCore.Domain.SP.SpUser currentUser, bool isTenantAdministrator, string customSolutionDetails)
        {
            IsTenantAdministrator = isTenantAdministrator;
            CurrentUser = currentUser;
            MenuItem = menuItem;
            CustomSolutionDetails = customSolutionDetails;
        }
    }
}
