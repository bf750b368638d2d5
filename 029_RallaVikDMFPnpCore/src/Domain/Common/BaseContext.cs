#region Ignore Resharper

// ReSharper disable InconsistentNaming

#endregion

using System;
using System.IO;
using System.Text;
using System.Reflection;
using System.Collections.Generic;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Components;
using RallaVik.DMF.PnpCore.Domain.Data;
using RallaVik.DMF.PnpCore.Domain.Discrepancy;
using RallaVik.DMF.PnpCore.Domain.PnP;
using RallaVik.DMF.PnpCore.Domain.SP;
using RallaVik.DMF.PnpCore.Domain.UI;
using RallaVik.DMF.PnpCore.Helpers;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
	/// <summary>
	/// Shared state and services for provisioning against one SharePoint item: CSOM and HTTP
	/// helpers built from the injected factories, the loaded master data, SharePoint version and
	/// current-user facts, and an in-memory diagnostic log that can be appended to a daily file.
	/// Only derived classes can assign MasterData, since its setter is protected.
	/// </summary>
	public abstract class BaseContext
	{
		/// <summary>
		/// Every Get_..._Component method and CheckUIOptionForDiscrepancies dereference this, so it
		/// must be assigned before they run; while it is null they throw NullReferenceException.
		/// </summary>
		public MasterData MasterData { get; protected set; }

		protected readonly IClientContextFactory ClientContextFactory;
		/// <summary>
		/// Wraps the client context factory; LoadBase and ValidateEssentialUserPermissions make
		/// their SharePoint calls through it.
		/// </summary>
		protected readonly CsomHelper CsomHelper;

		protected readonly IHttpClientFactory HttpClientFactory;
		protected readonly HttpClientHelper HttpClientHelper;

		public readonly bool Standalone;
		public readonly string StandaloneLicenceDirectory;

		public readonly string HostApplication_Name;
		public readonly string HostApplication_Version;
		public readonly string PnP_Version;

		/// <summary>
		/// The target item; its site URL and web application URL feed the version lookup, the user
		/// lookup, the tenant-admin check and the site-column load in
		/// CheckUIOptionForDiscrepancies.
		/// </summary>
		public readonly SpItem SpItem;

		/// <summary>
		/// The built-in and custom file path data are only stored here, for derived classes.
		/// </summary>
		protected readonly FilePathData BuiltIn_FilePathData;
		protected readonly FilePathData CustomFilePathData;

		/// <summary>
		/// Keeps the enum's default value until LoadBase succeeds; the tenant-admin check reads it,
		/// so LoadBase must set it first.
		/// </summary>
		public SpVersionType SharePointVersion { get; private set; }

		// Represents the user starting RallaVik DMF / Message
		// The currentUser might be member or a builtIn group, Everyone or Everyone except external users.
		public bool Has_CurrentUser()
		{
			// False before LoadBase runs, and also after LoadBase if the user lookup failed,
			// because that failure is only logged.
			return (this.CurrentUser != null);
		}
		public SpUser CurrentUser { get; private set; }

		/// <summary>
		/// Stays false unless the site is SharePoint Online and the admin-site access check returns
		/// true.
		/// </summary>
		public bool IsTenantAdministrator { get; private set; }

		/// <summary>
		/// Used as a plain string prefix of the log file name, so it must end with a path
		/// separator.
		/// </summary>
		private readonly string _diagnosticsDirectory;
		/// <summary>
		/// Collects messages for the lifetime of this context; nothing in this class clears it, so
		/// each write to file includes everything appended so far.
		/// </summary>
		private readonly StringBuilder _diagnosticLog; 

		/// <summary>
		/// Only stores its arguments and wraps the two factories in helpers; no SharePoint call
		/// happens until LoadBase.
		/// </summary>
		public BaseContext(bool standalone, string standaloneLicenceDirectory, string hostApplication_Name, string hostApplication_Version, string pnp_Version,
				              SpItem spItem,
				              FilePathData builtIn_FilePathData, FilePathData custom_FilePathData,
						      string diagnosticsDirectory, IClientContextFactory clientContextFactory, IHttpClientFactory httpClientFactory)
		{
			this.Standalone        = standalone;
			this.StandaloneLicenceDirectory = standaloneLicenceDirectory;

			this.HostApplication_Name    = hostApplication_Name;
			this.HostApplication_Version = hostApplication_Version;
			this.PnP_Version             = pnp_Version;

			this.SpItem = spItem;

			this.BuiltIn_FilePathData = builtIn_FilePathData;
			this.CustomFilePathData   = custom_FilePathData;

			this._diagnosticsDirectory = diagnosticsDirectory;

			this.ClientContextFactory  = clientContextFactory;
			this.CsomHelper            = new CsomHelper(clientContextFactory);
			this.HttpClientFactory     = httpClientFactory;
			this.HttpClientHelper      = new HttpClientHelper(httpClientFactory);
			this._diagnosticLog        = new StringBuilder();
		}

		/// <summary>
		/// Load base starting information
		/// </summary>
		public void LoadBase()
		{
			// The version lookup runs first because the tenant-admin check reads
			// SharePointVersion. A failure there, or a null SpItem, aborts LoadBase. Failures of
			// the user lookup and of the admin check are caught and written to the diagnostic log,
			// leaving CurrentUser null or IsTenantAdministrator false.
			try
			{
				// First, establish the type of version
				this.SharePointVersion = SharePointHelper.GetSharePointVersion(this.CsomHelper, this.SpItem.GetSiteUrl());
				try
				{
					// Get currentUser for this context
					this.CurrentUser       = SharePointHelper.GetCurrentUser(this.CsomHelper, this.SpItem.WebApplicationUrl);
				}
				catch (Exception ex)
				{
					// GetCurrentMethod().Name gives "LoadBase" here, so the log line names the
					// method, the web application URL and the suppressed message.
					this.DiagnosticsAppendLine(MethodInfo.GetCurrentMethod().Name + "(webApplicationUrl='" + this.SpItem.WebApplicationUrl + "') suppressed error: " + ex.Message);
				}

				try
				{
					// Check whether currentUser is a tenant administrator
					this.IsTenantAdministrator = false;
					if (this.SharePointVersion == SpVersionType.SPOnline)
					{
						// The check runs against the tenant admin site derived from the web
						// application URL, not against the item's own site.
						this.IsTenantAdministrator = this.CsomHelper.HasOffice365TenantAccess(SharePointHelper.GetOffice365SharePointAdminUrl(this.SpItem.WebApplicationUrl));
					}
				}
				catch (Exception ex)
				{
					this.DiagnosticsAppendLine(MethodInfo.GetCurrentMethod().Name + "(webApplicationUrl='" + this.SpItem.WebApplicationUrl + "') suppressed error: " + ex.Message);
				}
			}
			catch (Exception exception)
			{
				// The original exception is kept as InnerException, and its message is appended to
				// the method name.
				throw new ApplicationException("BaseContext.LoadBase failed. " + exception.Message, exception);
			}
		}


		#region "Get XXXX_Component"
		/// <summary>
		/// Each Get_..._Component method below works the same way: it looks up the package
		/// component's Key in MasterData and throws ApplicationException naming the source XML file
		/// when the key is absent, so a bad key fails before any Get call. They are virtual, so a
		/// derived context can override the lookup.
		/// </summary>
		protected virtual ComponentSiteListsDeleteContentTypes Get_DeleteContentTypes_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsDeleteContentTypes(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_DeleteContentTypes.xml file.");
			}

			return this.MasterData.GetSiteListsDeleteContentTypes(packageComponent.Key);
		}

		protected virtual ComponentSiteListsDeleteViews Get_DeleteViews_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsDeleteViews(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_DeleteViews.xml file.");
			}

			return this.MasterData.GetSiteListsDeleteViews(packageComponent.Key);
		}


		protected virtual ComponentDeleteSiteLists Get_DeleteSiteList_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsDeleteSiteLists(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the Sites.xml file.");
			}

			return this.MasterData.GetDeleteSiteLists(packageComponent.Key);
		}


		protected virtual ComponentFindSiteList Get_FindSiteList_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsFindSiteList(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the FindSiteLists.xml file.");
			}

			return this.MasterData.GetFindSiteList(packageComponent.Key);
		}


		protected virtual ComponentSiteListsCalculatedColumns Get_CalculatedColumns_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsCalculatedColumns(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_CalculatedColumns.xml file.");
			}

			return this.MasterData.GetSiteListsCalculatedColumns(packageComponent.Key);
		}


		protected virtual ComponentSiteListsColumnDefaultValues Get_ColumnDefaultValues_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsColummnDefaultValues(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_ColumnDefaultValues.xml file.");
			}

			return this.MasterData.GetSiteListsColumnDefaultValues(packageComponent.Key);
		}


		protected virtual ComponentSiteListsContentTypesAddColumns Get_AddColumns_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsContentTypesAddColumns(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_ContentTypes_AddColumns.xml file.");
			}

			return this.MasterData.GetSiteListsContentTypesAddColumns(packageComponent.Key);
		}


		protected virtual ComponentSiteListsContentTypesHideColumns Get_HideColumns_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsContentTypesHideColumns(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_ContentTypes_HideColumns.xml file.");
			}

			return this.MasterData.GetSiteListsContentTypesHideColumns(packageComponent.Key);
		}

		protected virtual ComponentSiteListsContentTypesRequiredColumns Get_RequiredColumns_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsContentTypesRequiredColumns(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_ContentTypes_RequiredColumns.xml file.");
			}

			return this.MasterData.GetSiteListsContentTypesRequiredColumns(packageComponent.Key);
		}

		protected virtual ComponentSearchConfigurations Get_SearchConfigurations_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSearchConfigurations(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SearchConfigurations.xml file.");
			}

			return this.MasterData.GetSearchConfigurations(packageComponent.Key);
		}

		protected virtual ComponentSiteCollections Get_SiteCollections_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteCollections(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteCollections.xml file.");
			}

			return this.MasterData.GetSiteCollections(packageComponent.Key);
		}


		protected virtual ComponentSiteColumns GetSiteColumnsComponent(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteColumns(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteColumns.xml file.");
			}

			return this.MasterData.GetSiteColumns(packageComponent.Key);
		}


		protected virtual ComponentSiteContentTypesAdditionalSettings Get_SiteContentTypes_AdditionalSettings_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteContentTypesAdditionalSettings(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteContentTypes_AdditionalSettings.xml file.");
			}

			return this.MasterData.GetSiteContentTypesAdditionalSettings(packageComponent.Key);
		}

		protected virtual ComponentSiteContentTypes Get_SiteContentTypes_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteContentTypes(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteContentTypes.xml file.");
			}

			return this.MasterData.GetSiteContentTypes(packageComponent.Key);
		}

		protected virtual ComponentSiteCollectionFeatures Get_SiteCollectionFeatures_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteCollectionFeatures(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteCollectionFeatures.xml file.");
			}

			return this.MasterData.GetSiteCollectionFeatures(packageComponent.Key);
		}


		protected virtual ComponentSiteLists GetSiteListsComponent(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteLists(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists.xml file.");
			}

			return this.MasterData.GetSiteLists(packageComponent.Key);
		}

		/// <summary>
		/// Accepts exactly one LISTS component that expands to exactly one SiteList; two
		/// components, or a component with zero or several lists, throws ApplicationException. An
		/// empty argument is not checked here, and indexing [0] then throws
		/// ArgumentOutOfRangeException; CheckUIOptionForDiscrepancies calls it only when the list
		/// is non-empty.
		/// </summary>
		protected virtual SiteList GetSiteList(List<ComponentSiteLists> siteLists_ComponentList)
		{
			if (siteLists_ComponentList.Count > 1)
			{
				throw new ApplicationException("We do not support multiple components of type site list.");
			}

			ComponentSiteLists siteLists_Component = siteLists_ComponentList[0];
			List<SiteList>     siteLists           = siteLists_Component.ToObjects();

			if (siteLists.Count == 0)
			{
				throw new ApplicationException("SiteList component with '" + siteLists_Component.Key + "' key contains no site lists.");
			}

			if (siteLists.Count > 1)
			{
				throw new ApplicationException("SiteList component with '" + siteLists_Component.Key + "' key contains multiple site lists.");
			}

			return siteLists[0];
		}

		protected virtual ComponentSiteListContents Get_SiteListContents_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListContents(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteListContents.xml file.");
			}

			return this.MasterData.GetSiteListContents(packageComponent.Key);
		}

		protected virtual ComponentSiteListItems Get_SiteListItems_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListItems(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteListItems.xml file.");
			}

			return this.MasterData.GetSiteListItems(packageComponent.Key);
		}

		protected virtual ComponentSiteListsAdditionalSettings Get_SiteLists_AdditionalSettings_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSiteListsAdditionalSettings(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the SiteLists_AdditionalSettings.xml file.");
			}

			return this.MasterData.GetSiteListsAdditionalSettings(packageComponent.Key);
		}

		protected virtual ComponentSites Get_Sites_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsSites(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the Sites.xml file.");
			}

			return this.MasterData.GetSites(packageComponent.Key);
		}



		protected virtual ComponentTermSets GetTermSetsComponent(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsTermSets(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the TermSets.xml file.");
			}

			return this.MasterData.GetTermSets(packageComponent.Key);
		}


		/// <summary>
		/// Same rules as GetSiteList, applied to term sets: one component that expands to exactly
		/// one term group. An empty argument fails at [0].
		/// </summary>
		protected virtual TermGroup GetTermGroup(List<ComponentTermSets> termSets_ComponentList)
		{
			if (termSets_ComponentList.Count > 1)
			{
				throw new ApplicationException("We do not support multiple components of type termset.");
			}

			ComponentTermSets termSets_Component = termSets_ComponentList[0];
			List<TermGroup> termGroups           = termSets_Component.ToObjects();

			if (termGroups.Count == 0)
			{
				throw new ApplicationException("TermSet component with '" + termSets_Component.Key + "' key contains no term groups.");
			}

			if (termGroups.Count > 1)
			{
				throw new ApplicationException("TermSet component with '" + termSets_Component.Key + "' key contains multiple term groups.");
			}

			return termGroups[0];
		}

		protected virtual ComponentTeams Get_Teams_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsTeams(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the Teams.xml file.");
			}

			return this.MasterData.GetTeams(packageComponent.Key);
		}

		protected virtual ComponentChannels Get_Channels_Component(PackageComponent packageComponent)
		{
			if (!this.MasterData.ContainsChannels(packageComponent.Key))
			{
				throw new ApplicationException("There is no component with '" + packageComponent.Key + "' key in the Channels.xml file.");
			}

			return this.MasterData.GetChannels(packageComponent.Key);
		}
		#endregion


		/// <summary>
		/// Returns Not_Applicable for web-application scope, or when the option has no LISTS or
		/// SITECOLUMNS components. Otherwise it resolves the option's site columns and single site
		/// list from MasterData, loads the existing site columns of the item's site into
		/// existingData, and lets DiscrepancyContext compare the two.
		/// </summary>
		public DiscrepancyResult CheckUIOptionForDiscrepancies(UIMenu menuItem, string packageKey, string optionKey, ExistingData existingData)
		{
			if (menuItem.SpScope == SpScope.WebApplication)
			{
				return new DiscrepancyResult(DiscrepancyResultType.Not_Applicable);
			}

			PackageOption packageOption = this.MasterData.GetPackageOption(packageKey, optionKey);

			List<ComponentSiteColumns> siteColumns_ComponentList = new List<ComponentSiteColumns>();
			List<ComponentSiteLists>   siteLists_ComponentList   = new List<ComponentSiteLists>();

			foreach (PackageComponent packageComponent in packageOption.PackageComponents)
			{
				// Component types other than these two uppercase strings are ignored. Each
				// matching component's key is looked up at once, so an unknown key throws
				// ApplicationException here.
				switch (packageComponent.GetComponentType())
				{
					case "LISTS":
						siteLists_ComponentList.Add(this.GetSiteListsComponent(packageComponent));
						break;

					case "SITECOLUMNS":
						siteColumns_ComponentList.Add(this.GetSiteColumnsComponent(packageComponent));
						break;
				}
			}

			if ((siteLists_ComponentList.Count == 0) &&
			            (siteColumns_ComponentList.Count == 0))
			{
				return new DiscrepancyResult(DiscrepancyResultType.Not_Applicable);
			}

			// Columns from all SITECOLUMNS components go into one flat list: two components with 3
			// and 2 columns give 5 entries, and duplicates across components are kept.
			List<SiteColumn> siteColumns = new List<SiteColumn>();
			if (siteColumns_ComponentList.Count > 0)
			{
				foreach (ComponentSiteColumns siteColumns_Component in siteColumns_ComponentList)
				{
					siteColumns.AddRange(siteColumns_Component.ToObjects());
				}
			}

			// Stays null when the option has only site-column components, and DiscrepancyContext
			// then receives null.
			SiteList siteList = null;
			if (siteLists_ComponentList.Count > 0)
			{
				siteList = this.GetSiteList(siteLists_ComponentList);
			}

			// Runs only after the package side is fully resolved, so a missing key or a multi-list
			// option throws before existingData is touched.
			existingData.LoadSiteColumns(this.SpItem.GetSiteUrl(), this);

			DiscrepancyContext discrepancyContext = new DiscrepancyContext(packageOption, siteColumns, siteList);
			return discrepancyContext.ExecuteDiscrepancyCheck(existingData);
		}

		public void WriteDiagnosticMessagesToFile(string operationName)
		{
			// Any failure while writing, such as a missing directory or a locked file, is
			// swallowed, so flushing the log never throws to the caller.
			try
			{
				DateTime dateTime   = DateTime.Now;
				// The entry header is local time in the current culture's short date and time
				// formats, followed by a colon.
				string   timeOfDate = dateTime.ToShortDateString() + " " + dateTime.ToShortTimeString() + ":";

				// The yyyyMMdd part gives one file per local day, and every call adds another
				// entry to it; the directory is joined with no separator in between.
				string fileName = $"{_diagnosticsDirectory}DiagnosticLog_{dateTime:yyyyMMdd}.txt";

				// File.AppendText creates the file when it does not exist and otherwise appends to
				// its end.
				using (StreamWriter streamWriter = File.AppendText(fileName))
				{
					streamWriter.WriteLine(timeOfDate);
					streamWriter.WriteLine("Package Processor Operation: " + operationName);
					this.DiagnosticsAddMajorDivider();
					streamWriter.WriteLine(this._diagnosticLog.ToString());
				}
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Appends without a line break, so the next message continues on the same line. The
		/// Indented variants prefix two spaces, and the Line variants end with a line break.
		/// </summary>
		public void DiagnosticsAppend(string message)
		{
			this._diagnosticLog.Append(message);
		}

		public void DiagnosticsAppendIndented(string message)
		{
			this._diagnosticLog.Append("  " + message);
		}

		public void DiagnosticsAppendLine(string message)
		{
			this._diagnosticLog.AppendLine(message);
		}

		public void DiagnosticsAppendLineIndented(string message)
		{
			this._diagnosticLog.AppendLine("  " + message);
		}

		public void DiagnosticsAddMajorDivider()
		{
			this.DiagnosticsAppendLine("==============================================");
		}

		public void DiagnosticsAddMinorDivider()
		{
			this.DiagnosticsAppendLine("----------------------------------------------");
		}

		public void DiagnosticsAddException(Exception ex)
		{
			// Logs the full ex.ToString() text, which includes the stack trace and inner
			// exceptions, between minor dividers. Any failure, such as a null ex, is swallowed,
			// and the lines appended before it stay in the log.
			try
			{
				DiagnosticsAddMinorDivider();
				DiagnosticsAppendLine("Exception");
				DiagnosticsAppendLine(ex.ToString());
				DiagnosticsAddMinorDivider();
			}
			catch (Exception)
			{
			}
		}

		protected void ValidateEssentialUserPermissions(string webApplicationUrl)
		{
			// Requires the Open permission on the given web application URL; without it a
			// ResponseWarningException is thrown whose message names that URL.
			if (!this.CsomHelper.HasEffectivePermission(webApplicationUrl, Microsoft.SharePoint.Client.PermissionKind.Open))
			{
				throw new ResponseWarningException("The current user does not have Read access to the home (root) site collection '" + webApplicationUrl + "'.\n\nThis permission is required in order to use RallaVik DMF / Message generally.");
			}
		}
	}
}
