/*
 * WPF host that puts a people picker in front of a Field taken from DataContext. When the context
 * changes, it builds a new WebViewModel for the field's parent web and seeds it with the field's
 * current people. It then listens for selection changes and republishes them through the bindable
 * SelectedPeople property. Loaded and Unloaded attach and detach that listener so the view model
 * does not hold the control once it leaves the tree. The field's Value is not written here; the
 * selection leaves only through SelectedPeople.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.WPFExtensions.Controls.LookAhead.PersonOrGroup;
using RallaVik.DMF.PushFavorites.Management.Model;
using Field = RallaVik.DMF.PushFavorites.Management.Model.Field;
using RallaVik.SharePoint.Types;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.PushFavorites.Management.Controls
{
    /// <summary>
    /// Interaction logic for PeoplePickerHost.xaml
    /// </summary>
    public partial class PeoplePickerHost
    {
        /// <summary>
        /// Registered without metadata, so it reads null until the first selection change.
        /// </summary>
        public static readonly DependencyProperty SelectedPeopleProperty = DependencyProperty.Register(
            "SelectedPeople", typeof(IEnumerable<ISPPrincipal>), typeof(PeoplePickerHost));

        public IEnumerable<ISPPrincipal> SelectedPeople
        {
            get => (IEnumerable<ISPPrincipal>)GetValue(SelectedPeopleProperty);
            set => SetValue(SelectedPeopleProperty, value);
        }

        public Field? Field => DataContext as Field;

        public PeoplePickerHost()
        {
            InitializeComponent();

            DataContextChanged += this.PeoplePickerHost_DataContextChanged;
            this.Loaded += this.OnLoaded;
            this.Unloaded += this.OnUnloaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            if (PeoplePicker?.DataContext is WebViewModel viewModel)
            {
                // Removing before adding keeps repeated Loaded events from attaching the handler
                // twice. Removing an unattached handler does nothing.
                viewModel.SelectedItemsChanged -= this.SelectedItems_Changed;
                viewModel.SelectedItemsChanged += this.SelectedItems_Changed;
            }
        }

        private void OnUnloaded(object sender, RoutedEventArgs e)
        {
            if (PeoplePicker?.DataContext is WebViewModel viewModel)
            {
                viewModel.SelectedItemsChanged -= this.SelectedItems_Changed;
            }
        }

        private void PeoplePickerHost_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Detaches from the previous picker model before a new one replaces it.
            if (PeoplePicker.DataContext is WebViewModel oldModel)
            {
                oldModel.SelectedItemsChanged -= this.SelectedItems_Changed;
            }
            Field? dataContext = e.NewValue as Field;
            // A non-Field context returns here, leaving the old model in the picker but no longer
            // wired to SelectedPeople.
            if (dataContext == null) return;

            WebViewModel filterViewModel = new WebViewModel(dataContext.ParentList.ParentWebUrl, false, true);

            // A new list of clones is seeded into the picker. A Value that is null or not an IList
            // of that type starts the picker empty.
            List<miveRenPersonOrGroup>? old = (dataContext.Value as IList<miveRenPersonOrGroup>)?.Select(p => p.Clone())
                .ToList();
            if (old == null) old = new List<miveRenPersonOrGroup>();
            foreach (miveRenPersonOrGroup p in old)
            {
                filterViewModel.AddToSelectedItems(p);
            }

            // Attached only after seeding, so events raised by the initial entries do not reach
            // SelectedItems_Changed.
            filterViewModel.SelectedItemsChanged += this.SelectedItems_Changed;
            PeoplePicker.DataContext = filterViewModel;
        }

        private void SelectedItems_Changed(object? sender, System.EventArgs e)
        {
            // If the sender is not a PersonViewModelBase, SelectedPeople becomes an empty list
            // rather than null.
            SelectedPeople = (sender as PersonViewModelBase)?.SelectedUsers.ToList() ?? new List<miveRenPersonOrGroup>();
        }
    }
}
