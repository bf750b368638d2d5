using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.Controls;

namespace RallaVik.DMF.WPFExtensions.Windows.Dialogs
{
    /// <summary>Picks one (or, if allowed, several) items of a list view.</summary>
    public partial class ListItemSelectionDialog : ChildWindow, IDisposable
    {
        public ListItemSelectionDialog(string listUrl, string viewTitle, bool allowMultipleSelection)
        {
            InitializeComponent();
            SelectionControl.ItemSelectionMode = allowMultipleSelection ? SelectionMode.Extended : SelectionMode.Single;
            AddHandler(ListItemSelectionControl.OkClickEvent, new RoutedEventHandler((s, e) => DialogResult = true));
            AddHandler(ListItemSelectionControl.CancelClickEvent, new RoutedEventHandler((s, e) => DialogResult = false));
            Loaded += (s, e) => SelectionControl.NavigateToLocation(listUrl, viewTitle);
        }

        public IList<IDMFFileListItem> SelectedItems => SelectionControl.SelectedItems;

        public void Dispose() => SelectionControl.Dispose();
    }
}
