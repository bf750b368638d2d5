/*
 * Builds metadata prompting controls for whichever location is bound to the Location dependency
 * property. Setting Location asynchronously creates a prompter for it, raises PrompterInitialized,
 * and replaces Content with PrompterControls on the prompter's view model. It then pushes
 * ShowContentTypeSelection into that view model and finally raises LocationChanged. Later
 * ShowContentTypeSelection changes are copied into the current view model whenever prompter
 * controls exist.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.Controls.ListItemMetadata;
using Microsoft.VisualStudio.Threading;

namespace RallaVik.DMF.Interop.Controls
{
    public delegate void PrompterInitializedEventHandler(object sender, Extensibility.Profiling.IMetadataPrompter e);

    public class ListItemMetadataControl : UserControl
    {
        /// <summary>
        /// Null whenever Content is not a PrompterControls, including before the first location is
        /// set and after Content has been cleared.
        /// </summary>
        private PrompterControls PrompterControls => Content as PrompterControls;

        /// <summary>
        /// Null until a prompter has been created and shown for the current Location.
        /// </summary>
        public Extensibility.Profiling.IMetadataPrompter MetadataPrompter => PrompterControls?.MetadataPrompter;

        public event EventHandler LocationChanged;
        public event PrompterInitializedEventHandler PrompterInitialized;

        public Extensibility.ISPLocation Location
        {
            get => (Extensibility.ISPLocation) GetValue(LocationProperty);
            set => SetValue(LocationProperty, value);
        }

        public bool ShowContentTypeSelection
        {
            get => (bool) GetValue(ShowContentTypeSelectionProperty);
            set => SetValue(ShowContentTypeSelectionProperty, value);
        }

        #region Location Property

        /// <summary>
        /// Defaults to null; each change of value starts InitPrompterControlsAsync through the
        /// callback.
        /// </summary>
        public static readonly DependencyProperty LocationProperty = DependencyProperty.Register(
            nameof(Location),
            typeof(Extensibility.ISPLocation),
            typeof(ListItemMetadataControl),
            new FrameworkPropertyMetadata(null, OnLocationPropertyChanged));

        /// <summary>
        /// The method is async void because WPF property-changed callbacks return void.
        /// LocationChanged is raised only after initialization has finished, so listeners see the
        /// new Content.
        /// </summary>
        private static async void OnLocationPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var metadataControl = d as ListItemMetadataControl;

            if (metadataControl == null)
            {
                return;
            }

            await metadataControl.InitPrompterControlsAsync();
            metadataControl.OnLocationChanged(EventArgs.Empty);
        }

        #endregion

        #region PrompterViewModel Property

        /// <summary>
        /// Defaults to true, so content type selection is shown unless a caller turns it off.
        /// </summary>
        public static readonly DependencyProperty ShowContentTypeSelectionProperty = DependencyProperty.Register(
            nameof(ShowContentTypeSelection),
            typeof(bool),
            typeof(ListItemMetadataControl),
            new FrameworkPropertyMetadata(true, OnPrompterViewModelPropertyChanged));


        private static void OnPrompterViewModelPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var metadataControl = d as ListItemMetadataControl;

            // Before any prompter controls exist, the value is only stored;
            // InitPrompterControlsAsync copies it into the view model later.
            if (metadataControl == null
                || metadataControl.PrompterControls == null)
            {
                return;
            }

            metadataControl.PrompterControls.ViewModel
               .ShowContentTypeSelection = metadataControl.ShowContentTypeSelection;
        }

        private async Task InitPrompterControlsAsync()
        {
            // In the designer, or with no location, the content is cleared, so setting Location to
            // null removes any earlier prompter controls.
            if (DesignerProperties.GetIsInDesignMode(this)
                || Location == null)
            {
                Content = null;
                return;
            }

            // The captured value lets the code detect a Location change made during the await.
            var location = Location;
            var prompter = await ListItemMetadataPrompter.CreateAsync(location);
            // If Location changed while the prompter was being created, this result is dropped
            // because the newer change runs its own initialization. For example, set A and then B:
            // if A's prompter finishes after B was set, it is discarded.
            if (!ReferenceEquals(location, Location))
            {
                return;
            }

            PrompterInitialized?.Invoke(this, prompter);
            Content = new PrompterControls(prompter.ViewModel);

            // The change handler reads the current property value and ignores its event args, so
            // empty args are enough to apply ShowContentTypeSelection to the new view model.
            OnPrompterViewModelPropertyChanged(this, new DependencyPropertyChangedEventArgs());
        }


        #endregion

        protected virtual void OnLocationChanged(EventArgs e)
        {
            LocationChanged?.Invoke(this, e);
        }
    }
}
