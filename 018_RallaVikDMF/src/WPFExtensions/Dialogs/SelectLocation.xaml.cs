using System;
using System.Windows;
using System.Windows.Input;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.TreeView;
using RallaVik.DMF.WPFExtensions.Models;
using System.Windows.Controls;
using TreeViewItem = System.Windows.Controls.TreeViewItem;
using RallaVik.DMF.WPFExtensions.Utilities;
using DMFUtilities;
using DataGridCell = System.Windows.Controls.DataGridCell;
using DataGridColumn = System.Windows.Controls.DataGridColumn;
using DataGridRow = System.Windows.Controls.DataGridRow;

namespace RallaVik.DMF.WPFExtensions.Dialogs;

/// <summary>
/// Interaction logic for SelectLocation.xaml
/// </summary>
public partial class SelectLocation : ChildWindow
{

    #region Properties
    /// <summary>
    /// Gets or sets the selected location.
    /// </summary>
    /// <value>
    /// The selected location.
    /// </value>
    public TreeItemVM SelectedLocation { get; set; }
    /// <summary>
    /// Gets or sets a value indicating whether only libraries can be selected
    /// </summary>
    /// <value>
    /// <c>true</c> if only libraries can be selected; otherwise, <c>false</c>.
    /// </value>
    public bool AllowOnlyLibrariesToBeSelected { get; set; }
    /// <summary>
    /// OK reads its selection from whichever tab is showing, so each tab keeps its own selected
    /// node.
    /// </summary>
    public System.Windows.Controls.TreeView SelectedTreeView => BrowseTabItem.IsSelected ? DMFTreeView.miveRenTreeView : DMFTreeViewFavorites.miveRenTreeView;
    #endregion


    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="SelectLocation"/> class.
    /// </summary>
    public SelectLocation()
    {
        Initialize();
        RegisterOkBinding();
        RegisterCancelBinding();
    }

    /// <summary>
    /// Chains to the parameterless constructor, so the default OK rule is registered before
    /// navigation.
    /// </summary>
    public SelectLocation(string initialPath) : this()
    {
        NavigateToInitialPath(initialPath);
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="SelectLocation"/> class.
    /// </summary>
    public SelectLocation(CanExecuteRoutedEventHandler okBindingCanExecute, string initialPath = "")
    {
        // This constructor does not chain. The caller's CanExecute handler replaces
        // OkBinding_CanExecute, so AllowOnlyLibrariesToBeSelected is never consulted here.
        Initialize();
        var okBinding = new CommandBinding();
        okBinding.CanExecute += okBindingCanExecute;
        okBinding.Executed += OkBinding_Executed;
        okBinding.Command = FormCommands.OK;
        CommandBindings.Add(okBinding);
        RegisterCancelBinding();
        NavigateToInitialPath(initialPath);
    }

    private void Initialize()
    {
        // Must run first, because the following lines use the named XAML elements.
        InitializeComponent();
        WindowHelper.InitializePlacement(this);
        DMFTreeView.ActiveTreeOwner = ActiveTreeOwner.Other;
        // The indexer gives null for a missing resource key, so ToString would throw here.
        Title = Application.Current.
         Resources["_DMF_SelectLocation"].ToString();
        BrowseTabItem.Header = Application.Current.
            Resources["_DMF__Browse"].ToString();
        FavoritesTabItem.Header = Application.Current.
            Resources["_DMF__FavoritesGroup"].ToString();
    }

    private void NavigateToInitialPath(string initialPath)
    {
        // A null or empty path skips navigation, and the browse tree keeps its default mode.
        if (!string.IsNullOrEmpty(initialPath))
        {
            DMFTreeView.SetMode(TreeMode.SharePoint, initialPath);
        }
    }

    /// <summary>
    /// Registers the ok binding.
    /// </summary>
    private void RegisterOkBinding()
    {
        var okBinding = new CommandBinding();
        okBinding.CanExecute += OkBinding_CanExecute;
        okBinding.Executed += OkBinding_Executed;
        okBinding.Command = FormCommands.OK;
        CommandBindings.Add(okBinding);
    }
    /// <summary>
    /// Registers the cancel binding.
    /// </summary>
    private void RegisterCancelBinding()
    {
        var cancelBinding = new CommandBinding();
        cancelBinding.Executed += CancelBinding_Executed;
        cancelBinding.Command = FormCommands.Cancel;
        CommandBindings.Add(cancelBinding);
    }
    #endregion

    #region Command Bindings Event Handlers

    /// <summary>
    /// Handles the Executed event of the CancelBinding control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="ExecutedRoutedEventArgs"/> instance containing the event data.</param>
    private void CancelBinding_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        // Cancel leaves SelectedLocation null, which is how the caller tells cancel apart from OK.
        SelectedLocation = null;
        Hide();
    }

    /// <summary>
    /// Handles the Executed event of the OkBinding control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="ExecutedRoutedEventArgs"/> instance containing the event data.</param>
    private void OkBinding_Executed(object sender, ExecutedRoutedEventArgs e)
    {
        SelectedLocation = (TreeItemVM)SelectedTreeView.SelectedItem;
        Hide();
    }

    /// <summary>
    /// Handles the CanExecute event of the OkBinding control.
    /// </summary>
    /// <param name="sender">The source of the event.</param>
    /// <param name="e">The <see cref="CanExecuteRoutedEventArgs"/> instance containing the event data.</param>
    private void OkBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
    {
        try
        {
            if (AllowOnlyLibrariesToBeSelected)
            {
                // Libraries-only mode accepts just ListVM; a null selection fails the type test.
                e.CanExecute = SelectedTreeView.SelectedItem is ListVM;
            }
            else
            {
                if (SelectedTreeView.SelectedItem != null)
                {
                    // Only lists, folders and document sets count as destinations; any other node
                    // type disables OK.
                    if (SelectedTreeView.SelectedItem is ListVM ||
                        SelectedTreeView.SelectedItem is FolderVM ||
                        SelectedTreeView.SelectedItem is DocumentSetVM)
                    {
                        e.CanExecute = true;
                    }
                    else
                    {
                        e.CanExecute = false;
                    }
                }
                else
                {
                    e.CanExecute = false;
                }
            }

        }
        catch (Exception ex)
        {
            // CanExecute is requeried often, so a failure is logged and disables OK instead of
            // propagating.
            Trace.WriteError(
                $"Exception occurred in SelectLocation: OkBinding_CanExecute: {ex} ");
            e.CanExecute = false;
        }
    }
    #endregion

    /// <summary>
    /// This is an async void handler, so errors are caught here because no caller can observe them.
    /// </summary>
    private async void TabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        try
        {
            await DMFApplication.JoinableTaskFactory.
                SwitchToMainThreadAsync();
            var tabControl = sender as System.Windows.Controls.TabControl;
            if (tabControl == null)
                return;
            // Index 1 is the favourites tab.
            if (tabControl.SelectedIndex == 1)
            {
                // A collapsed tree means favourites have not been loaded yet. They load once, on
                // the first visit, and the Visible state skips this on later visits.
                if (DMFTreeViewFavorites.Visibility == Visibility.Collapsed)
                {
                    DMFTreeViewFavorites.SetMode(TreeMode.Favourites);
                    DMFTreeViewFavorites.ActiveTreeOwner = ActiveTreeOwner.Other;
                    DMFTreeViewFavorites.Visibility = Visibility.Visible;
                    // The spinner shows only until the favourites tree is first made visible.
                    CircularProgressSpinner.Visibility = Visibility.Hidden;
                }
            }
        }
        catch (Exception exc)
        {
            Trace.WriteError(exc);
        }
    }
}
