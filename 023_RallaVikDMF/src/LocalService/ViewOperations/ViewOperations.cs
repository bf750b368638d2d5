/*
 * Reads and edits list views and lists the fields a view can show, each call opening its own
 * client context for the given web URL. SaveViewAsync loads the named source view. It then either
 * rewrites that view in place through UpdateViewAsync or copies it into a new personal view
 * through CreateViewAsync. Both paths rebuild the query ordering and the scope from the
 * FilterInfo. The save, rename, delete and filtered-view methods catch every exception, trace it
 * and report failure as false or an empty list, while GetAvailableViewFieldsAsync lets exceptions
 * reach the caller.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.SharePoint.Client;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Utilities;
using RallaVik.SharePoint.WebServices.Core;
using System;

namespace RallaVik.DMF.LocalService.ViewOperations
{
	public static class ViewOperations
	{
		/// <summary>
		/// Loads every field of the list in one round trip and returns them sorted by display name;
		/// server errors are not caught here.
		/// </summary>
		public static async Task<List<ViewFieldInfo>> GetAvailableViewFieldsAsync(string webUrl, Guid listId)
		{
			using (var context = new miveRenClientContext(webUrl))
			{
				var list = context.Web.Lists.GetById(listId);
				
				var fields = list.Fields;
				context.Load(fields);
				await context.ExecuteQueryAsync();

				return fields
					.AsEnumerable()
					.Select(f => new ViewFieldInfo()
					{
						DisplayName = GetViewFieldDisplayName(f.Title, f.SchemaXml),
						InternalName = f.InternalName
					}).OrderBy(x => x.DisplayName).ToList();
			}
		}

		/// <summary>
		/// Appends the schema's AuthoringInfo attribute to the title, so title "Created" with
		/// AuthoringInfo "(x)" becomes "Created (x)". A missing or empty attribute keeps the plain
		/// title, and so does schema XML that fails to parse, which is also traced.
		/// </summary>
		private static string GetViewFieldDisplayName(string title, string schemaXml)
		{
			try
			{
				var doc = System.Xml.Linq.XDocument.Parse(schemaXml);
				var attribute = doc.Root?.Attribute("AuthoringInfo");
				if (attribute != null && !string.IsNullOrEmpty(attribute.Value))
				{
					return title + " " + attribute.Value;
				}

				return title;
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError($"Exception occurred while trying to get view field display name. Title: '{title}'. SchemaXml: '{schemaXml}': {ex}");
				return title;
			}
		}

		/// <summary>
		/// Saves the view;
		/// Updates the current view when both names are equal, otherwise creates a new personal view based on the current one.
		/// </summary>
		/// <param name="newViewName">Name of the view to save</param>
		/// <param name="currentViewName">Parameter used to extract columns, filters and other data</param>
		public static async Task<bool> SaveViewAsync(string newViewName, string currentViewName, FilterInfo filterInfo, string[] columns, Guid listId)
		{
			try
			{
				// Chooses which view properties are requested: the 365 branch also loads ViewType2
				// and AssociatedContentTypeId, which CreateViewAsync reads only on that same
				// branch.
				bool is363Server = ServiceUtils.Is365Server(filterInfo.WebUrl);
				using (var context = new miveRenClientContext(filterInfo.WebUrl))
				{
					var list = context.Web.Lists.GetById(listId);

					var currentViews = list.Views;
					context.Load(currentViews);

					// The view is looked up by title and nothing runs until ExecuteQueryAsync, so
					// a failing lookup surfaces there and ends in the catch, returning false.
					var selectedView = currentViews.GetByTitle(currentViewName);

					if (is363Server)
					{

						context.Load(selectedView, 
							c => c.ViewQuery,
							c => c.RowLimit,
							c => c.ViewType,
							c => c.ViewType2, 
							c => c.Scope,
							c => c.ViewFields, 
							c => c.AssociatedContentTypeId, 
							c => c.Paged, 
							c => c.BaseViewId, 
							c => c.ViewData
							);
					}
					else
					{
						context.Load(selectedView,
							c => c.ViewQuery,
							c => c.RowLimit,
							c => c.ViewType,
							c => c.Scope,
							c => c.ViewFields,
							c => c.Paged,
							c => c.BaseViewId,
							c => c.ViewData
							);
					}
					await context.ExecuteQueryAsync();

					// Pass the current FilterInfo and existent query from SharePoint
					if (currentViewName.Equals(newViewName, StringComparison.Ordinal))
					{
						// The names match ordinally, so the comparison is case-sensitive and the
						// existing view is overwritten; a name differing only in case goes to
						// CreateViewAsync instead.
						await UpdateViewAsync(currentViewName, filterInfo, columns, selectedView, context);
						return true;
					}

					await CreateViewAsync(newViewName, filterInfo, columns, selectedView, is363Server, currentViews, context);
					return true;
				}
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError($"Failed to save view with name '{newViewName}' based on current view '{currentViewName}' using web url '{filterInfo.WebUrl}': {ex}");
				return false;
			}
		}

		/// <summary>
		/// Renames in one round trip without loading the view first; any server error, such as from
		/// the title lookup, is traced and returned as false.
		/// </summary>
		public static async Task<bool> RenameViewAsync(string newViewName, string currentViewName, string webUrl, Guid listId)
		{
			try
			{
				using (var context = new miveRenClientContext(webUrl))
				{
					var list = context.Web.Lists.GetById(listId);
					var currentViews = list.Views;
					var selectedView = currentViews.GetByTitle(currentViewName);
					selectedView.Title = newViewName;
					//SharePoint API requires to call Update after setting the view title even if other changes are not performed.
					selectedView.Update();
					await context.ExecuteQueryAsync();
					return true;
				}
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError($"Failed to rename view with name '{currentViewName}' to new name '{newViewName}' using web url '{webUrl}': {ex}");
				return false;
			}
		}

		/// <summary>
		/// Deletes the view found by title in a single round trip; any failure is traced and
		/// returned as false.
		/// </summary>
		public static async Task<bool> DeleteViewAsync(string viewName, string webUrl, Guid listId)
		{
			try
			{
				using (var context = new miveRenClientContext(webUrl))
				{
					var listFromId = context.Web.Lists.GetById(listId);
					var views = listFromId.Views;
					var selectedView = views.GetByTitle(viewName);

					selectedView.DeleteObject();
					await context.ExecuteQueryAsync();

					return true;
				}
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError($"Failed to delete view with name '{viewName}' using web url '{webUrl}': {ex}");
				return false;
			}
		}

		/// <summary>
		/// Returns only visible views whose CAML query text contains "Where". This is a plain
		/// case-sensitive substring test on the query string.
		/// </summary>
		public static async Task<List<ViewInfo>> GetFilteredViewsAsync(string webUrl, Guid listId)
		{
			try
			{
				using (var context = new miveRenClientContext(webUrl))
				{
					var list = context.Web.Lists.GetById(listId);
					var views = list.Views;
					context.Load(views);
					await context.ExecuteQueryAsync();

					return views.Where(x => !x.Hidden && x.ViewQuery.Contains("Where")).Select(view => new ViewInfo
					{
						Id = view.Id,
						Title = view.Title,
						ViewQuery = view.ViewQuery
					}).ToList();
				}
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError($"Failed to get filtered views from '{listId}' using web url '{webUrl}': {ex}");
				return new List<ViewInfo>();
			}
		}

		/// <summary>
		/// Creates the copy in two round trips. First the view is added with properties taken from
		/// the loaded source view. Then it is fetched again by its new title so that Scope can be
		/// set and saved.
		/// </summary>
		private static async Task CreateViewAsync(string newViewName, FilterInfo filterInfo, string[] columns, View selectedView, bool is363Server, ViewCollection currentViews, ClientRuntimeContext context)
		{
			//available only in SP2013
			Enum.TryParse(selectedView.ViewType, true, out ViewType viewKind);
			// If ViewType does not parse, TryParse leaves viewKind at the enum's default value.
			// BaseViewId is a string converted to int, and a non-numeric value throws, making
			// SaveViewAsync return false.
			var newViewParams = new ViewCreationInformation
			{
				Title = newViewName,
				PersonalView = true,
				ViewTypeKind = viewKind,
				RowLimit = selectedView.RowLimit,
				Query = ViewQueryHelper.UpdateOrCreateSimpleViewQuery(selectedView.ViewQuery, filterInfo.OrderBy, filterInfo.SortAscending),
				ViewFields = columns,
				Paged = selectedView.Paged,
				baseViewId = Convert.ToInt32(selectedView.BaseViewId),
				ViewData = selectedView.ViewData
			};
			// AssociatedContentTypeId and ViewType2 were loaded only on the 365 path, so they are
			// read only there.
			if (is363Server)
			{
				newViewParams.AssociatedContentTypeId = selectedView.AssociatedContentTypeId;
				newViewParams.ViewType2 = selectedView.ViewType2;
			}

			currentViews.Add(newViewParams);
			await context.ExecuteQueryAsync();
			var newView = currentViews.GetByTitle(newViewName);
			// Scope comes from the filter's navigation-term and flat-view flags together with the
			// source view's scope.
			newView.Scope = ViewQueryHelper.GetCurrentViewScopeFromFilter(filterInfo.HasNavigationTerm, filterInfo.IsFlatView, selectedView.Scope);
			newView.Update();
			await context.ExecuteQueryAsync();
		}

		/// <summary>
		/// Overwrites the loaded view in place and saves it in one round trip. Its fields are
		/// replaced by the given columns, and the query ordering and scope are recomputed from the
		/// filter. The title passed in equals the current one, so the title stays as it was.
		/// </summary>
		private static async Task UpdateViewAsync(string newViewName, FilterInfo filter, IEnumerable<string> columns, View selectedView, ClientRuntimeContext context)
		{
			selectedView.Title = newViewName;
			UpdateViewFields(selectedView.ViewFields, columns);
			selectedView.ViewQuery = ViewQueryHelper.UpdateOrCreateSimpleViewQuery(selectedView.ViewQuery, filter.OrderBy, filter.SortAscending);
			selectedView.Scope = ViewQueryHelper.GetCurrentViewScopeFromFilter(filter.HasNavigationTerm, filter.IsFlatView, selectedView.Scope);
			selectedView.Update();
			await context.ExecuteQueryAsync();
		}

		/// <summary>
		/// Clears all view fields before adding the columns in order, so the view ends up with
		/// exactly the given columns; an empty sequence leaves it with no fields.
		/// </summary>
		private static void UpdateViewFields(ViewFieldCollection selectedViewViewFields, IEnumerable<string> columns)
		{
			selectedViewViewFields.RemoveAll();
			foreach (var column in columns)
			{
				selectedViewViewFields.Add(column);
			}
		}
	}
}
