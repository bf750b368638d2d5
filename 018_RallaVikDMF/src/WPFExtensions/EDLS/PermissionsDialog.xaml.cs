/*
 * Shows and edits the permissions of one SharePoint item in a WPF window that hosts a Windows
 * Forms grid bound to a list of BoundPrincipalPermission rows. In live mode the window loads the
 * item's permissions through EdlsServiceClient when it loads and writes them back when it closes.
 * In deferred mode it edits a PrincipalPermissionCollection handed in by the caller and makes no
 * service call on close. All paths share Permissions, _boundPermissions and the PermissionsChanged
 * and InheritanceChanged flags. Setting InheritsPermissions recoerces the read-only and visibility
 * properties, and each grid binding or sort reapplies per-row locking.
 */
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.SharePointArtifacts;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF.EDLS;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;
using Application = System.Windows.Application;
using DataGridView = System.Windows.Forms.DataGridView;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;
using MenuItem = System.Windows.Controls.MenuItem;
using MessageBox = System.Windows.MessageBox;

namespace RallaVik.DMF.WPFExtensions.EDLS
{
	public partial class PermissionsDialog : RallaVik.DMF.WPFExtensions.Windows.ChildWindow
	{
		/// <summary>
		/// Stays false until InitPermissionsGrid has bound the grid, so the form cannot be used
		/// before permissions exist.
		/// </summary>
		public static readonly DependencyProperty FormEnabledProperty =
			DependencyProperty.Register(
				"FormEnabled", typeof(bool), typeof(PermissionsDialog),
				new PropertyMetadata(false));

		/// <summary>
		/// Kept in step with the people picker's selection by PeoplePicker_SelectedItemsChanged.
		/// </summary>
		public static readonly DependencyProperty AddEnabledProperty =
			DependencyProperty.Register(
				"AddEnabled", typeof(bool), typeof(PermissionsDialog),
				new PropertyMetadata(false));

		/// <summary>
		/// Recomputed on grid selection changes, after read-only rows have been deselected.
		/// </summary>
		public static readonly DependencyProperty RemoveEnabledProperty =
			DependencyProperty.Register(
				"RemoveEnabled", typeof(bool), typeof(PermissionsDialog),
				new PropertyMetadata(false));

		/// <summary>
		/// Null until the first load. Any change recoerces the read-only and three visibility
		/// properties, which all derive from it.
		/// </summary>
		public static readonly DependencyProperty InheritsPermissionsProperty =
			DependencyProperty.Register(
				"InheritsPermissions", typeof(bool?), typeof(PermissionsDialog),
				new PropertyMetadata(null, OnInheritsPermissionsPropertyChanged));

		/// <summary>
		/// Coercion ignores the base value: the result is true whenever Permissions says the user
		/// lacks EditListItems.
		/// </summary>
		public static readonly DependencyProperty ReadOnlyPermissionsProperty =
			DependencyProperty.Register(
				"ReadOnlyPermissions", typeof(bool), typeof(PermissionsDialog),
				new PropertyMetadata(true, null, OnCoerceReadOnlyPermissions));

		/// <summary>
		/// Visible only in live mode, when the item inherits and the user may edit, which lets them
		/// stop inheriting.
		/// </summary>
		public static readonly DependencyProperty InheritedPermissionsVisibilityProperty =
			DependencyProperty.Register(
				"InheritedPermissionsVisibility", typeof(Visibility), typeof(PermissionsDialog),
				new PropertyMetadata(Visibility.Collapsed, null, OnCoerceInheritedPermissionsVisibility));

		/// <summary>
		/// Always visible in deferred mode; in live mode only for unique permissions the user may
		/// edit.
		/// </summary>
		public static readonly DependencyProperty UniquePermissionsVisibilityProperty =
			DependencyProperty.Register(
				"UniquePermissionsVisibility", typeof(Visibility), typeof(PermissionsDialog),
				new PropertyMetadata(Visibility.Collapsed, null, OnCoerceUniquePermissionsVisibility));

		/// <summary>
		/// Copies UniquePermissionsVisibility in live mode and collapses in deferred mode, so it
		/// must be coerced after that property.
		/// </summary>
		public static readonly DependencyProperty DeferredVisibilityProperty =
			DependencyProperty.Register(
				"DeferredVisibility", typeof(Visibility), typeof(PermissionsDialog),
				new PropertyMetadata(Visibility.Collapsed, null, OnCoerceDeferredVisibility));

		/// <summary>
		/// Site URL used for service calls and the people picker; in deferred mode it is the folder
		/// URL.
		/// </summary>
		readonly string _webUrl;
		/// <summary>
		/// File URL in live mode, folder URL in deferred mode.
		/// </summary>
		readonly string _itemUrl;
		/// <summary>
		/// When true, InitPermissionsGrid replaces all loaded entries with the single private
		/// entry.
		/// </summary>
		readonly bool _privatePermissions;
		readonly System.Windows.Forms.DataGridViewTextBoxColumn _nameColumn;
		readonly DataGridViewCheckBoxComboBoxColumn _permissionLevelColumn;
		/// <summary>
		/// Grid data source; removing a grid row removes its item here, and CommitBoundPermissions
		/// turns it back into Permissions.Items.
		/// </summary>
		ExtendedBindingList<BoundPrincipalPermission> _boundPermissions;
		readonly bool _isFolderOrDocSet;

		public Server Server { get; }

		/// <summary>
		/// In live mode this is null until UpdatePermissions succeeds.
		/// </summary>
		internal PrincipalPermissionCollection Permissions { get; private set; }

		public bool FormEnabled
		{
			get => (bool)GetValue(FormEnabledProperty);
			set => SetValue(FormEnabledProperty, value);
		}

		public bool AddEnabled
		{
			get => (bool)GetValue(AddEnabledProperty);
			set => SetValue(AddEnabledProperty, value);
		}

		public bool RemoveEnabled
		{
			get => (bool)GetValue(RemoveEnabledProperty);
			set => SetValue(RemoveEnabledProperty, value);
		}

		public bool? InheritsPermissions
		{
			get => (bool?)GetValue(InheritsPermissionsProperty);
			set => SetValue(InheritsPermissionsProperty, value);
		}

		public bool ReadOnlyPermissions
		{
			get => (bool)GetValue(ReadOnlyPermissionsProperty);
			set => SetValue(ReadOnlyPermissionsProperty, value);
		}

		public Visibility InheritedPermissionsVisibility
		{
			get => (Visibility)GetValue(InheritedPermissionsVisibilityProperty);
			set => SetValue(InheritedPermissionsVisibilityProperty, value);
		}

		public Visibility UniquePermissionsVisibility
		{
			get => (Visibility)GetValue(UniquePermissionsVisibilityProperty);
			set => SetValue(UniquePermissionsVisibilityProperty, value);
		}

		public Visibility DeferredVisibility
		{
			get => (Visibility)GetValue(DeferredVisibilityProperty);
			set => SetValue(DeferredVisibilityProperty, value);
		}

		public string FileName { get; }

		/// <summary>
		/// Set by adds, removals, cell edits and MakePrivate; in live mode it decides whether
		/// closing writes to the service.
		/// </summary>
		public bool PermissionsChanged { get; private set; }
		/// <summary>
		/// Reflects only the latest inherit or stop-inheriting click, compared with the state just
		/// before it.
		/// </summary>
		public bool InheritanceChanged { get; private set; }

		public bool IsDeferred { get; }

		/// <summary>
		/// Live-mode constructor: permissions are fetched on load and saved on close.
		/// </summary>
		public PermissionsDialog(
			string webUrl, string fileUrl, bool isFolderOrDocSet, Server server) : this(webUrl, server)
		{
			_isFolderOrDocSet = isFolderOrDocSet;
			// An empty or null file URL is rejected.
			_itemUrl = !string.IsNullOrEmpty(fileUrl) ? fileUrl : throw new ArgumentNullException(nameof(fileUrl));
			FileName = UrlUtility.GetLeafName(fileUrl);

			Title = $@"{FileName} {DMFLanguageCentre._EDLSPermissions()}";
		}

		/// <summary>
		/// Deferred-mode constructor: edits the given collection and never saves it to the service
		/// itself.
		/// </summary>
		public PermissionsDialog(
			string folderUrl,
			string fileName,
			bool privatePermissions,
			PrincipalPermissionCollection permissions,
			bool isFolderOrDocSet,
			Server server,
			string folderName = "") : this(folderUrl, server)
		{
			if (string.IsNullOrEmpty(folderUrl))
			{
				throw new ArgumentNullException(nameof(folderUrl));
			}

			_isFolderOrDocSet = isFolderOrDocSet;
			// The folder URL serves as both the site URL and the item URL.
			_itemUrl = folderUrl;
			IsDeferred = true;
			_privatePermissions = privatePermissions;
			Permissions = permissions;

			if (isFolderOrDocSet)
			{
				// A new folder without a name gets the localized new-folder label.
				FileName = string.IsNullOrEmpty(folderName) ? DMFLanguageCentre._NewFolder() : folderName;
			}
			else
			{
				// The file name arrives URL-encoded and is decoded for display.
				FileName = HttpUtility.UrlDecode(fileName);
			}

			Title = $@"{FileName} {DMFLanguageCentre._EDLSPermissions()}";
		}

		/// <summary>
		/// Shared setup that runs before either public constructor body; its false values for
		/// _privatePermissions and IsDeferred are overwritten afterwards by the deferred
		/// constructor.
		/// </summary>
		[SuppressMessage("ReSharper", "UnusedMember.Local")]
		PermissionsDialog(string webUrl, Server server)
		{
			InitializeComponent();

			WindowHelper.InitializePlacement(this);
			OkButton.Content = DMFLanguageCentre.P80_OKAccept();
			InheritTextBlock.Text = DMFLanguageCentre._EDLSInherit();
			StopInheritingTextBlock.Text = DMFLanguageCentre._EDLSStopInherit();
			AddButton.ToolTip = DMFLanguageCentre._Add();

			_privatePermissions = false;
			IsDeferred = false;
			_webUrl = !string.IsNullOrEmpty(webUrl) ? webUrl : throw new ArgumentNullException(nameof(webUrl));

			Server = server ?? throw new ArgumentNullException(nameof(server));

			PermissionsChanged = false;

			{
				var viewModel = new WebViewModel(webUrl, true, false);
				// Keeps AddEnabled tied to the picker's selection; the handler is removed in
				// PeoplePicker_OnUnloaded.
				viewModel.SelectedItemsChanged += PeoplePicker_SelectedItemsChanged;
				PeoplePicker.DataContext = viewModel;
			}

			// Fill weights 55 and 45 split the grid width roughly 55% name to 45% permissions.
			_nameColumn = new System.Windows.Forms.DataGridViewTextBoxColumn
			{
				HeaderText = DMFLanguageCentre._Name(),
				DataPropertyName = nameof(BoundPrincipalPermission.Name),
				AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
				ReadOnly = true,
				SortMode = DataGridViewColumnSortMode.Automatic,
				FillWeight = 55.0f,
			};

			// Binds the Levels string; its list of choices is supplied later by
			// InitPermissionsGrid.
			_permissionLevelColumn = new DataGridViewCheckBoxComboBoxColumn
			{
				HeaderText = DMFLanguageCentre._EDLSPermissions(),
				DataPropertyName = nameof(BoundPrincipalPermission.Levels),
				AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
				SortMode = DataGridViewColumnSortMode.Automatic,
				FillWeight = 45.0f,
			};

			PermissionsGrid.Columns.Add(_nameColumn);
			PermissionsGrid.Columns.Add(_permissionLevelColumn);
			PermissionsGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			PermissionsGrid.Refresh();
		}

		public bool HasChanges { get; private set; }

		/// <summary>
		/// Only rows that are not read-only are removed; because the grid is bound, each removal
		/// also drops the item from _boundPermissions.
		/// </summary>
		void RemoveSelectedRows()
		{
			var rowsToRemove =
				PermissionsGrid.SelectedRows
				.Cast<System.Windows.Forms.DataGridViewRow>()
				.Where(row => !row.ReadOnly)
				.ToList();

			// Nothing removable means PermissionsChanged stays untouched.
			if (!rowsToRemove.Any())
			{
				return;
			}

			foreach (var row in rowsToRemove)
			{
				PermissionsGrid.Rows.Remove(row);
			}

			PermissionsChanged = true;
		}

		void SetRowState()
		{
			// Deferred mode never locks individual rows.
			if (IsDeferred)
			{
				return;
			}

			// The same levels offered as choices in the permission column.
			var effectivePermissions = Permissions.GetEffectivePermissionLevels();

			foreach (var row in PermissionsGrid.Rows.Cast<System.Windows.Forms.DataGridViewRow>())
			{
				var (isReadOnly, style) = GetRowStateStyle(row, effectivePermissions);
				row.ReadOnly = isReadOnly;
				row.DefaultCellStyle.ForeColor = style;
			}
		}

		(bool IsReadonly, Color Color) GetRowStateStyle(
			DataGridViewRow row,
			IEnumerable<PermissionLevel> effectivePermissions)
		{
			// With inheritance or no edit right, every row is locked and grayed.
			if (Permissions.InheritsPermissions
				|| ReadOnlyPermissions)
			{
				return (true, Color.FromKnownColor(KnownColor.GrayText));
			}

			// A row is locked if it holds any level outside the effective set; e.g. levels {A, B}
			// against effective {B, C} leaves A after Except, so the row turns gray and read-only.
			if (row.DataBoundItem is BoundPrincipalPermission principal
					&& !string.IsNullOrEmpty(principal.Levels)
					&& principal.GetLevels().Except(effectivePermissions, new PermissionLevelComparer()).Any())
			{
				return (true, Color.FromKnownColor(KnownColor.GrayText));
			}
			else
			{
				return (false, Color.FromKnownColor(KnownColor.WindowText));
			}
		}

		static void OnInheritsPermissionsPropertyChanged(
			DependencyObject sender,
			DependencyPropertyChangedEventArgs e)
		{
			// Unique visibility is coerced before deferred visibility because the latter copies
			// the former.
			var control = (PermissionsDialog)sender;
			control.CoerceValue(ReadOnlyPermissionsProperty);
			control.CoerceValue(InheritedPermissionsVisibilityProperty);
			control.CoerceValue(UniquePermissionsVisibilityProperty);
			control.CoerceValue(DeferredVisibilityProperty);
		}

		/// <summary>
		/// Needs Permissions set, which holds because coercion runs from the InheritsPermissions
		/// change after loading.
		/// </summary>
		static object OnCoerceReadOnlyPermissions(
			DependencyObject sender,
			object baseValue) =>
			!((PermissionsDialog)sender)
			.Permissions
			.DoesUserHavePermissions(SPBasePermissions.EditListItems);

		static object OnCoerceInheritedPermissionsVisibility(
			DependencyObject sender,
			object baseValue) =>
			sender is PermissionsDialog dialog && !dialog.IsDeferred
			&& dialog.InheritsPermissions is true && !dialog.ReadOnlyPermissions
			? Visibility.Visible
			: Visibility.Collapsed;

		static object OnCoerceUniquePermissionsVisibility(
			DependencyObject sender,
			object baseValue) =>
			sender is PermissionsDialog dialog
			&& (dialog.IsDeferred
			|| (dialog.InheritsPermissions is false && !dialog.ReadOnlyPermissions))
			? Visibility.Visible
			: Visibility.Collapsed;

		static object OnCoerceDeferredVisibility(
			DependencyObject sender,
			object baseValue) =>
			sender is PermissionsDialog dialog && !dialog.IsDeferred
			? dialog.UniquePermissionsVisibility
			: Visibility.Collapsed;

		/// <summary>
		/// Fetches the collection and builds its binding list on a thread-pool thread, then assigns
		/// both after the await on the calling context before binding the grid. On failure the
		/// error is logged and shown, and the previous Permissions stays in place.
		/// </summary>
		async Task UpdatePermissions()
		{
			try
			{
				PrincipalPermissionCollection? permissions = null;
				ExtendedBindingList<BoundPrincipalPermission> boundPermissions = null!;

				await Task.Run(() =>
				{
					permissions = EdlsServiceClient.GetPermissions(_webUrl, _itemUrl);
					boundPermissions = BoundPrincipalPermission.CreateBindingList(permissions);
				});

				Permissions = permissions!;
				_boundPermissions = boundPermissions!;
				InitPermissionsGrid();
			}
			catch (Exception ex)
			{
				Trace.WriteError(ex);
				DMFMessageBox.ShowError(ex.Message);
			}
		}

		void InitPermissionsGrid()
		{
			// Must follow Permissions being set, since the coercions this triggers read
			// Permissions.
			InheritsPermissions = Permissions.InheritsPermissions;

			if (_privatePermissions)
			{
				MakePrivate();
			}

			if (!IsDeferred)
			{
				// The grid is locked as a whole only in live mode; deferred grids stay editable.
				PermissionsGrid.ReadOnly = Permissions.InheritsPermissions || ReadOnlyPermissions;
			}

			// Gives the combo column its choices before the rows are bound to it.
			_permissionLevelColumn.DataSource = Permissions.GetEffectivePermissionLevels();
			PermissionsGrid.DataSource = _boundPermissions;
			// Sorting raises the Sorted event, which reapplies row locking.
			PermissionsGrid.Sort(_nameColumn, ListSortDirection.Ascending);
			// Clearing the selection keeps Remove disabled until the user picks a row.
			PermissionsGrid.ClearSelection();

			FormEnabled = true;
		}

		/// <summary>
		/// Replaces every bound entry with the collection's private permission and marks the list
		/// changed.
		/// </summary>
		void MakePrivate()
		{
			_boundPermissions.Clear();

			var privatePermission = Permissions.GetPrivatePermissions();

			_boundPermissions.Add(new BoundPrincipalPermission(privatePermission));

			PermissionsChanged = true;
		}

		/// <summary>
		/// Adds each picked person not already listed as a User with the collection's default
		/// levels; only a real addition marks the list changed.
		/// </summary>
		void Add_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				if (PeoplePicker.ViewModel is not PersonViewModelBase viewModel)
				{
					return;
				}

				foreach (miveRenPersonOrGroup person in
					viewModel.SelectedItems)
				{
					// && binds tighter than ||, so a match is an equal Id that is not -1, or an
					// equal login name.
					if (_boundPermissions.Any(
						    x => x.Id != -1 && x.Id == person.Id
						         || x.LoginName == person.LoginName))
					{
						continue;
					}

					var permission = new PrincipalPermission
					{
						Id = person.Id,
						Name = person.DisplayName,
						LoginName = person.LoginName,
						Type = PrincipalType.User,

						Levels = Permissions.GetDefaultPermissionLevels().ToArray(),
					};

					var principalPermission = new BoundPrincipalPermission(permission);
					_boundPermissions.Add(principalPermission);
					PermissionsChanged = true;
				}
			}
			catch (Exception ex)
			{
				DMFMessageBox.ShowError(ex.ToString());
			}
		}

		void Remove_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				RemoveSelectedRows();
			}
			catch (Exception ex)
			{
				DMFMessageBox.ShowError(ex.ToString());
			}
		}

		void OK_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}

		/// <summary>
		/// Does nothing until both the collection and the bound list exist.
		/// </summary>
		internal void CommitBoundPermissions()
		{
			if (Permissions != null && _boundPermissions != null)
			{
				Permissions.Items = BoundPrincipalPermission.CreateList(_boundPermissions).ToArray();
			}
		}

		void PermissionsGrid_KeyDown(object sender, KeyEventArgs e)
		{
			try
			{
				// Delete follows the same read-only-aware removal as the Remove button.
				if (e.KeyCode == Keys.Delete)
				{
					RemoveSelectedRows();
				}
			}
			catch (Exception ex)
			{
				DMFMessageBox.ShowError(ex.ToString());
			}
		}

		void PeoplePicker_OnUnloaded(object? sender, RoutedEventArgs e)
		{
			if (PeoplePicker?.ViewModel is not PersonViewModelBase viewModel)
			{
				return;
			}

			// Undoes the subscription made in the shared constructor.
			viewModel.SelectedItemsChanged -= PeoplePicker_SelectedItemsChanged;
		}

		void PeoplePicker_SelectedItemsChanged(object? sender, EventArgs e)
		{
			AddEnabled = PeoplePicker.ViewModel?.HasSelectedItems ?? false;
		}

		void PermissionsGrid_SelectionChanged(object? sender, EventArgs e)
		{
			// Read-only rows can't stay selected, so they can never be removed or counted for
			// RemoveEnabled.
			foreach (System.Windows.Forms.DataGridViewRow row in PermissionsGrid.SelectedRows)
			{
				if (row.ReadOnly)
				{
					row.Selected = false;
				}
			}

			RemoveEnabled = PermissionsGrid.SelectedRows.Count > 0;
		}

		void PermissionsGrid_DataBindingComplete(object? sender, DataGridViewBindingCompleteEventArgs e)
		{
			SetRowState();
		}

		void PermissionsGrid_Sorted(object? sender, EventArgs e)
		{
			SetRowState();
		}

		void PermissionsGrid_CurrentCellDirtyStateChanged(object? sender, EventArgs e)
		{
			// Any edit start marks a change, even if the value ends up the same.
			PermissionsChanged = true;
		}

		async void InheritPermissions_Click(object sender, RoutedEventArgs e)
		{
			// Only an OK confirmation goes on; Cancel leaves everything untouched.
			if (MessageBox.Show(
				DMFLanguageCentre._EDLSWarning(),
				DMFLanguageCentre._EDLSPermissions(),
				MessageBoxButton.OKCancel,
				MessageBoxImage.Asterisk) != MessageBoxResult.OK)
			{
				return;
			}

			// Compared with the state before this click. Once the service call succeeds the item
			// inherits, even if reloading Permissions afterwards fails.
			var isInheriting = Permissions.InheritsPermissions;

			try
			{
				await Task.Run(
					() => EdlsServiceClient.SetPermissionsInheritance(
						_webUrl, _itemUrl, true, _isFolderOrDocSet));
				// E.g. a previously unique item gives false != true, so the flag becomes true.
				InheritanceChanged = isInheriting != true;
				await UpdatePermissions();
			}
			catch (Exception ex)
			{
				Trace.WriteError(ex);
				DMFMessageBox.ShowError(ex.Message);
			}
		}

		async void StopInheritingPermissions_Click(object sender, RoutedEventArgs e)
		{
			// Unlike inheriting, stopping needs no confirmation.
			var isInheriting = Permissions.InheritsPermissions;

			try
			{
				await Task.Run(
					() => EdlsServiceClient.SetPermissionsInheritance(
						_webUrl, _itemUrl, false, _isFolderOrDocSet));
				// True unless the item already had unique permissions before this click.
				InheritanceChanged = isInheriting != false;
				await UpdatePermissions();
			}
			catch (Exception ex)
			{
				Trace.WriteError(ex);
				DMFMessageBox.ShowError(ex.Message);
			}
		}

		void OfficeDialog_PreviewKeyDown(object? sender, System.Windows.Input.KeyEventArgs e)
		{
			if (e.Key != Key.Escape)
			{
				return;
			}

			// Marking the key handled stops it from being processed any further.
			e.Handled = true;

			DialogResult = false;

			Close();
		}

		async void PermissionsDialog_Loaded(object sender, RoutedEventArgs e)
		{
			// A deferred dialog with a supplied collection binds it locally; every other case,
			// including deferred with null, loads from the service.
			if (IsDeferred && Permissions != null)
			{
				_boundPermissions = BoundPrincipalPermission.CreateBindingList(Permissions);
				InitPermissionsGrid();
				return;
			}

			await UpdatePermissions();
		}

		void PermissionsGrid_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (e.Button != System.Windows.Forms.MouseButtons.Right)
			{
				return;
			}

			// Maps the click point to a grid cell.
			DataGridView.HitTestInfo hit = PermissionsGrid.HitTest(e.X, e.Y);

			// Clicks on headers or empty space open no menu.
			if (hit.Type != DataGridViewHitTestType.Cell
				|| hit.RowIndex == -1)
			{
				return;
			}

			var row = PermissionsGrid.Rows[hit.RowIndex];

			// A right-click outside the current selection selects just that row.
			if (PermissionsGrid.SelectedRows.OfType<DataGridViewRow>().FirstOrDefault(
				    x => x.Index == hit.RowIndex) == null)
			{
				PermissionsGrid.ClearSelection();
				row.Selected = true;
			}

			// Selecting a read-only row gets undone by the SelectionChanged handler, so such rows
			// never open the context menu.
			if (row.Selected)
			{
				if (FormsHost?.ContextMenu != null)
				{
					FormsHost.ContextMenu.IsOpen = true;
				}
			}
		}

		void PermissionsGrid_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
		{
			// Only the permission-level column is validated.
			if (PermissionsGrid.Columns[e.ColumnIndex] is not DataGridViewCheckBoxComboBoxColumn)
			{
				return;
			}

			// A non-empty level selection passes.
			if (!string.IsNullOrEmpty(Convert.ToString(e.FormattedValue)))
			{
				return;
			}

			var principal = (BoundPrincipalPermission)PermissionsGrid.Rows[e.RowIndex].DataBoundItem;
			MessageBox.Show(
				$"{DMFLanguageCentre._EDLSMustSelect()} {principal.Name}.",
				DMFLanguageCentre._EDLSPermissions(),
				MessageBoxButton.OK, MessageBoxImage.Warning);

			// Cancelling keeps the focus in the cell, and the drop-down reopens so a level can be
			// chosen.
			e.Cancel = true;

			(PermissionsGrid.EditingControl as CheckBoxComboBox)?.ShowDropDown();
		}

		void PermissionsDialog_OnClosing(object? sender, CancelEventArgs e)
		{
			try
			{
				// Ends any open cell edit so its value reaches the bound list before the flags are
				// read.
				PermissionsGrid.CurrentCell = null;

				HasChanges = PermissionsChanged || InheritanceChanged;
				// The dialog reports true whenever either flag is set.
				DialogResult = HasChanges;

				// Deferred mode leaves saving to the caller.
				if (IsDeferred)
				{
					return;
				}

				if (!PermissionsChanged)
				{
					return;
				}

				// The bound rows are copied into Permissions before they are sent.
				CommitBoundPermissions();
				EdlsServiceClient.SetPermissions(_webUrl, Permissions, _isFolderOrDocSet);
			}
			catch (Exception ex)
			{
				Trace.WriteError(ex);
				DMFMessageBox.ShowError(ex.Message);
				// A failed save reports no changes, but closing is not cancelled.
				HasChanges = false;
				DialogResult = false;
			}
		}
	}
}
