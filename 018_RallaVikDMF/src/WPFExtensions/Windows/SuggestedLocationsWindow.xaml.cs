/*
 * Dialog that lets the user pick a storage location from a list built from one saved location plus
 * a dictionary of suggestions. The constructors fill that list, localise the captions and make the
 * window its own DataContext. When the window loads, it pre-checks a radio button.
 * rbLocation_Checked then tracks the current choice in chosenListFullUrl. The caller reads the
 * outcome from ChosenListFullUrl, ContinueSaving and ShowThisLocation after the window closes. OK
 * sets ContinueSaving, Cancel restores the URL passed in as chosenLocation, and the Show Location
 * button or the S key sets ShowThisLocation.
 */
using RallaVik.DMF.Extensibility.PEF;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Xml;

namespace RallaVik.DMF.WPFExtensions.Windows
{
    /// <summary>
    /// Interaction logic for SuggestedLocationsWindow.xaml
    /// </summary>
    public partial class SuggestedLocationsWindow : ChildWindow, IDisposable
    {
        /// <summary>
        /// Backing list exposed through SuggestedLocations. When a saved location is given, it
        /// comes first, followed by the suggestions in dictionary order.
        /// </summary>
        private List<SuggestedLocation> locations;
        /// <summary>
        /// Starts as the saved location and is overwritten each time a radio button becomes
        /// checked. Cancel resets it to originalUrl.
        /// </summary>
        private string chosenListFullUrl;
        /// <summary>
        /// Holds the chosenLocation constructor argument and is only read back on Cancel.
        /// </summary>
        private string originalUrl = string.Empty;
        private bool showThisLocation;
        private bool isSavedLocationEnabled;
        /// <summary>
        /// Set to true only by the OK command. Every other way of closing leaves it as it was.
        /// </summary>
        private bool continueSaving;

        public bool ContinueSaving
        {
            get { return continueSaving; }
            set { continueSaving = value; }
        }

        /// <summary>
        /// There are cases where we don't want to show the savedLocation, particulary during check-in 
        /// </summary>
        public bool IsSavedLocationHidden
        {
            get { return isSavedLocationEnabled; }
            set { isSavedLocationEnabled = value; }
        }
        /// <summary>
        /// Whether the user has selected to only show this email's current location.
        /// </summary>
        public bool ShowThisLocation
        {
            get
            {
                return showThisLocation;
            }
            set
            {
                showThisLocation = value;
            }
        }

        public string ChosenListFullUrl
        {
            get { return chosenListFullUrl; }
        }

        public IList<SuggestedLocation> SuggestedLocations
        {
            get { return locations; }
        }

        /// <summary>
        /// Binds the FormCommands.OK and FormCommands.Cancel routed commands to this window's
        /// handlers, so any control inside that raises them reaches okBinding_Executed or
        /// cancelBinding_Executed.
        /// </summary>
        public SuggestedLocationsWindow()
        {
            InitializeComponent();
            WindowHelper.InitializePlacement(this);

            var okBinding = new CommandBinding();
            okBinding.Executed += new ExecutedRoutedEventHandler(okBinding_Executed);
            okBinding.Command = FormCommands.OK;

            var cancelBinding = new CommandBinding();
            cancelBinding.Executed += new ExecutedRoutedEventHandler(cancelBinding_Executed);
            cancelBinding.Command = FormCommands.Cancel;

            this.CommandBindings.Add(okBinding);
            this.CommandBindings.Add(cancelBinding);

        }

        /// <summary>
        /// Chains to the list-building constructor, then parses TrackingTagXML. Malformed XML
        /// therefore makes construction throw.
        /// </summary>
        public SuggestedLocationsWindow(IOutlookData outlookData, string currentLocation) : this(outlookData.SavedLocation, outlookData.UrlDisplayName, outlookData.SuggestedLocations, currentLocation)
        {
            XmlDocument data = new XmlDocument();
            data.LoadXml(outlookData.TrackingTagXML);

            // A customlocationdescription attribute on the root element replaces the default label
            // text and reveals the help image. Without the attribute, the image keeps its XAML
            // visibility.
            if (data.DocumentElement?.Attributes.GetNamedItem("customlocationdescription") != null)
            {
                string customLocationDescription = data.DocumentElement.Attributes.GetNamedItem("customlocationdescription").Value;
                this.lblChooseLocation.Text = customLocationDescription;
                this.imgLocationHelp.Visibility = Visibility.Visible;

            }
        }

        public SuggestedLocationsWindow(string savedLocation, string savedUrlDisplayName, IDictionary<string, string> suggestedLocations, string chosenLocation)
            : this()
        {
            locations = new List<SuggestedLocation>();
            this.chosenListFullUrl = savedLocation;
            this.originalUrl = chosenLocation;
            this.Title = DMFUtilities.DMFLanguageCentre._SuggestedLocations();
            this.lblChooseLocation.Text = DMFUtilities.DMFLanguageCentre._EmailsRecentlyFiled() + ":";
            this.imgLocationHelp.ToolTip = DMFUtilities.DMFLanguageCentre._GetHelp();
            this.buttonShowLocation.Content = DMFUtilities.DMFLanguageCentre._ShowLocation();
            // Every '&' is removed from the caption, so a text such as "&Save" becomes "Save".
            this.buttonOK.Content = DMFUtilities.DMFLanguageCentre.P93_Save().Replace("&", "");
            this.buttonCancel.Content = DMFUtilities.DMFLanguageCentre.P81_Cancel();

            // An empty saved location adds no entry, so the list then holds only suggestions and
            // may be empty.
            if (string.IsNullOrEmpty(savedLocation))
            {
                this.isSavedLocationEnabled = false;
            }
            else
            {
                this.isSavedLocationEnabled = true;

                SuggestedLocation saveLoc = new SuggestedLocation();
                saveLoc.Url = savedLocation;
                saveLoc.IsPredefinedSaveLocation = true;

                // Note : if the savedUrlDisplayName isn't supplied, we will display the url.
                saveLoc.UrlDisplayName = string.IsNullOrEmpty(savedUrlDisplayName) ? savedLocation : savedUrlDisplayName;

                locations.Add(saveLoc);
            }

            // Keys are URLs and values are display names. Keys are unique within the dictionary,
            // but a suggestion can still repeat the saved location's URL and then appears twice.
            if (suggestedLocations != null && suggestedLocations.Count > 0)
            {
                foreach (var suggestedLocation in suggestedLocations)
                {
                    var sugLoc = new SuggestedLocation();
                    sugLoc.Url = suggestedLocation.Key;
                    sugLoc.IsPredefinedSaveLocation = false;

                    // Note : if the savedUrlDisplayName isn't supplied, we will display the url.
                    sugLoc.UrlDisplayName = string.IsNullOrEmpty(suggestedLocation.Value) ? suggestedLocation.Key : suggestedLocation.Value;

                    locations.Add(sugLoc);
                }
            }

            this.KeyDown += new KeyEventHandler(SuggestedLocationsWindow_KeyDown);
            this.Loaded += new RoutedEventHandler(SuggestedLocationsWindow_Loaded);
            // Using the window as DataContext lets the XAML bind straight to SuggestedLocations
            // and the other public properties.
            this.DataContext = this;
        }

        /// <summary>
        /// Selects the current SharePoint location if there is a match in the suggestions
        /// Otherwise, pre-selects the first option (which is the "saved location" by default).
        /// </summary>
        private void SuggestedLocationsWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // Item containers are first looked up here, at Loaded. If either helper throws, the
            // exception is logged as a warning and no radio button is pre-checked.
            try
            {
                // Select match first
                if (SelectMatchingSuggestion(this.chosenListFullUrl))
                    return;

                // Fallback: pick first location if no match found
                SelectFirstSuggestion();
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning(ex.ToString());
            }
        }

        /// <summary>
        /// Tries to select the RadioButton that matches the given url.
        /// Returns true if a match is selected.
        /// </summary>
        private bool SelectMatchingSuggestion(string url)
        {
            // The argument is only tested for being blank. The comparison below is made against
            // the chosenListFullUrl field.
            if (string.IsNullOrWhiteSpace(url))
                return false;

            // Look through the item lists holding the locations
            foreach (var child in rbLocations.Children.OfType<ItemsControl>())
            {
                // Only ItemsControls that are direct children of rbLocations are searched. Empty
                // ones are skipped.
                if (child.Items.Count == 0)
                    continue;

                foreach (var item in child.Items)
                {
                    // Matching ignores case, so "Docs/Inbox" matches "docs/INBOX". Entries with an
                    // empty Url never match.
                    if (item is SuggestedLocation suggestion &&
                        !string.IsNullOrEmpty(suggestion.Url) &&
                        suggestion.Url.Equals(this.chosenListFullUrl, StringComparison.OrdinalIgnoreCase))
                    {
                        var container = child.ItemContainerGenerator.ContainerFromItem(item);
                        // A missing container means the item has not been generated yet, so the
                        // search moves on to the next item.
                        if (container == null)
                            continue;

                        var radioPanel = VisualTreeHelper.GetChild(container, 0) as RadioButton;
                        // If the container's first visual child is not a RadioButton, the rest of
                        // this ItemsControl is skipped and the search continues with the next one.
                        if (radioPanel == null)
                            break;

                        radioPanel.IsChecked = true;
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Selects the first available RadioButton – typically the default location.
        /// </summary>
        private void SelectFirstSuggestion()
        {
            // The loop does not stop at the first hit. The first item of every non-empty
            // ItemsControl gets checked in turn, and each check raises its Checked event.
            foreach (var child in rbLocations.Children.OfType<ItemsControl>())
            {
                if (child.Items.Count == 0)
                    continue;

                var container = child.ItemContainerGenerator.ContainerFromItem(child.Items[0]);
                if (container == null)
                    continue;

                var radioPanel = VisualTreeHelper.GetChild(container, 0) as RadioButton;
                if (radioPanel != null)
                    radioPanel.IsChecked = true;
            }
        }

        /// <summary>
        /// Let's the add-in know that the user wants to display this email's saved location.
        /// </summary>
        private void buttonShowLocation_Click(object sender, RoutedEventArgs e)
        {
            // Closes without touching continueSaving or chosenListFullUrl, so the caller sees
            // whichever location was selected last.
            showThisLocation = true;
            this.Close();
        }

        /// <summary>
        /// Re-route the {s} key to click the 'Show Location' button.
        /// </summary>
        private void SuggestedLocationsWindow_KeyDown(object sender, KeyEventArgs e)
        {
            // Only e.Key is compared, so S triggers Show Location whatever modifier keys are held.
            if (e.Key == Key.S)
            {
                showThisLocation = true;
                this.Close();
            }
        }

        private void okBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // Clears a Show Location flag that may have been set earlier, so OK always reports a
            // save and never a show.
            showThisLocation = false;
            continueSaving = true;
            this.Close();
        }

        private void cancelBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // Reset the original url
            this.chosenListFullUrl = originalUrl;
            this.Close();
        }

        private void rbLocation_Checked(object sender, RoutedEventArgs e)
        {
            RadioButton selectedRadioButton = sender as RadioButton;
            if (selectedRadioButton != null)
            {
                // IsChecked is nullable. Only an explicit true updates the chosen URL, while
                // unchecked and indeterminate states are ignored.
                if (selectedRadioButton.IsChecked.HasValue)
                {
                    if (selectedRadioButton.IsChecked.Value)
                    {
                        var text = (selectedRadioButton.Content as TextBlock)?.Text;

                        // The URL comes from the TextBlock's Tag. When the visible text equals the
                        // localised None label, the previous URL is kept. If the content is not a
                        // TextBlock, the text is null, so the URL becomes null too.
                        this.chosenListFullUrl = text != DMFUtilities.DMFLanguageCentre._None()
                            ? (selectedRadioButton.Content as TextBlock)?.Tag.ToString()
                            : chosenListFullUrl;
                    }
                }
            }
        }

        /// <summary>
        /// Clears the command bindings, so OK and Cancel no longer reach their handlers, and
        /// detaches the Loaded handler.
        /// </summary>
        public void Dispose()
        {
            CommandBindings.Clear();
            Loaded -= SuggestedLocationsWindow_Loaded;
        }

        private void imgLocationHelp_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Opens the help window modally, so this dialog waits until the help window is closed.
            SuggestedLocationsHelpWindow historyWindow = new SuggestedLocationsHelpWindow();
            historyWindow.ShowDialog();
        }
    }
}
