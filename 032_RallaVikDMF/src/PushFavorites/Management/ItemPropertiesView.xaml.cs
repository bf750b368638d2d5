/*
 * Code-behind for the field editor. It asks the view model which fields the collection view may
 * show, reloads the view model whenever SelectedServer changes, and copies WPF validation errors
 * into the view model's ValidationErrors so that the Save command can react. The view model is
 * read from DataContext, so without one every field is hidden and a server change loads nothing.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using RallaVik.DMF.PushFavorites.Management.Model;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.PushFavorites.Management
{
    public partial class ItemPropertiesView : UserControl
    {
        public ItemPropertiesView()
        {
            InitializeComponent();
        }

        public ItemPropertiesViewModel ViewModel
        {
            get { return DataContext as ItemPropertiesViewModel; }
        }

        private void PropertiesCollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            Field field = e.Item as Field;

            // Only Field items are decided here; any other item keeps its default Accepted value.
            if (field != null)
                e.Accepted = ViewModel?.CanShowField(field) ?? false;
        }

        public static readonly DependencyProperty SelectedServerProperty = DependencyProperty.Register("SelectedServer",
            typeof(IServer), typeof(ItemPropertiesView), new UIPropertyMetadata(null, OnSelectedServerChanged));

        public IServer SelectedServer
        {
            get { return (IServer) GetValue(SelectedServerProperty); }
            set { SetValue(SelectedServerProperty, value); }
        }

        /// <summary>
        /// Property-changed callbacks can't return a task, hence async void. LoadAsync catches its
        /// own exceptions, so nothing escapes this handler.
        /// </summary>
        private static async void OnSelectedServerChanged(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            var loadTask = (property as ItemPropertiesView)?.ViewModel?.LoadAsync(args.NewValue as IServer);
            if (loadTask != null)
                await loadTask;
        }

        private void UserControl_ValidationError(object sender, ValidationErrorEventArgs e)
        {
            if (e.Action == ValidationErrorEventAction.Added)
                ViewModel.ValidationErrors.Add(e.Error);
            else
                ViewModel.ValidationErrors.Remove(e.Error);

            // Forces commands to re-run CanExecute, so Save becomes enabled or disabled as errors
            // are added and removed.
            CommandManager.InvalidateRequerySuggested();
        }
    }
}
