/*
 * Dialog shown while saving a file that already exists at the destination. It lists files with the
 * same hash, files with the same ID value, and search-matched locations. The main constructor
 * fills the three lists and shows each warning only when its list has entries. OK and Cancel both
 * copy the "use for remaining files" checkbox into Reuse before setting DialogResult, so the
 * checkbox state can be read after the dialog ends whichever button was used.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DMFUtilities;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for fileduplicateprompt.xaml
    /// </summary>
    public partial class FileDuplicatePrompt : ChildWindow
    {
        /// <summary>
        /// Builds the window without filling any list, so the panels keep their XAML visibility.
        /// </summary>
        public FileDuplicatePrompt()
        {
            InitializeComponent();
            RallaVik.DMF.WPFExtensions.Utilities.WindowHelper.InitializePlacement(this);
        }

        /// <summary>
        /// Holds the checkbox state recorded by the OK or Cancel handler; false until one of them
        /// runs.
        /// </summary>
        public bool Reuse { get; set; }

        /// <summary>		
        /// Creates the prompt for a file that has duplicates.		
        /// </summary>		
        /// <param name="duplicates">List of DuplicateLocations.</param>		
        /// <param name="filesremaining">Number of files remaining to save.</param>		
        /// <param name="file">Full path of file</param>
        /// <param name="hashDuplicates">FileHashes of duplicates in destination</param>
        /// <param name="IDDuplicates">Duplicate IDs in destination</param>
        public FileDuplicatePrompt(List<DMFUtilities.DuplicateLocation> duplicates, int filesremaining, string file, DMFUtilities.FileDuplicates hashDuplicates, DMFUtilities.IDDuplicates IDDuplicates)
        {
            InitializeComponent();
            RallaVik.DMF.WPFExtensions.Utilities.WindowHelper.InitializePlacement(this);


            // The title comes from the application-wide resource dictionary rather than from this
            // window's XAML.
            this.Title = Application.Current.Resources["_DMF_BrandAndProductName"].ToString();

            //Check the duplicates
            if (hashDuplicates != null)
            {
                DuplicateHashWarning.Text = DMFUtilities.DMFLanguageCentre._DestinationHashDuplicates();
                // The warning starts hidden and becomes visible only once the list holds at least
                // one file. The list itself is made visible inside the loop, so with no files it
                // keeps its XAML visibility.
                DuplicateHashWarning.Visibility = Visibility.Hidden;
                foreach (var filepath in hashDuplicates.Files)
                {
                    HashDuplicateFiles.Visibility = Visibility.Visible;
                    HashDuplicateFiles.Items.Add(filepath);
                }

                if (HashDuplicateFiles.Items.Count > 0)
                {
                    DuplicateHashWarning.Visibility = Visibility.Visible;
                }
            }
            else
            {
                HashDuplicateFiles.Visibility = Visibility.Hidden;
                DuplicateHashWarning.Visibility = Visibility.Hidden;
            }

            if (IDDuplicates != null)
            {

                DuplicateIDWarning.Text = DMFUtilities.DMFLanguageCentre._DestinationIDDuplicates(IDDuplicates.IDField);
                IDWarningPanel.Visibility = Visibility.Hidden;

                // Files already listed as hash duplicates are skipped, so each file appears in one
                // list only. For example, hash {a} and ID {a, b} lists just b. The panel check
                // runs on every iteration and shows the panel after the first added entry.
                foreach (var filepath in IDDuplicates.Files)
                {
                    //Show only files that are not already listed as hash duplicates
                    if(hashDuplicates ==null || !hashDuplicates.Files.Contains(filepath))
                    {
                        IDDuplicateFiles.Items.Add(filepath);
                    }

                    

                    if (IDDuplicateFiles.Items.Count > 0)
                    {
                        IDWarningPanel.Visibility = Visibility.Visible;
                    }
                }
            }
            else
            {
                IDWarningPanel.Visibility = Visibility.Hidden;
                DuplicateIDWarning.Visibility = Visibility.Hidden;
            }

            //Show search match warning
            if (duplicates.Count > 0)
            {
                foreach (var duplicate in duplicates)
                {
                    // Displays "ListPath (FileName)" but keeps only ListPath in Tag, which the
                    // double-click handler reads.
                    DuplicateLocations.Items.Add(new ListBoxItem { Content = duplicate.ListPath + " (" + duplicate.FileName + ")", Tag = duplicate.ListPath });
                }

                DuplicateLocations.MouseDoubleClick += DuplicateLocations_MouseDoubleClick;
                SearchDuplicatePanel.Visibility = Visibility.Visible;
            }
            else
            {
                SearchDuplicatePanel.Visibility = Visibility.Hidden;
            }

            //Show Filename duplicates warning
            FileName.Text = file;

            DuplicateFileWarning.Text = DMFUtilities.DMFLanguageCentre._HashDuplicateFiles();

            // Zero or a negative count hides the checkbox; otherwise its label includes the number
            // of remaining files.
            if (filesremaining < 1)
            {
                UseForRemainingFiles.Visibility = Visibility.Hidden;
            }
            else
            {
                UseForRemainingFiles.Content = DMFUtilities.DMFLanguageCentre._OverwriteFilesReuse(filesremaining.ToString());
                UseForRemainingFiles.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Opens the double-clicked location with the shell. Nothing happens when there is no
        /// selected item or the item has no Tag.
        /// </summary>
        void DuplicateLocations_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var duplicateList = sender as ListBox;
            var selectedItem = duplicateList?.SelectedItem as ListBoxItem;
            if (selectedItem?.Tag != null)
            {
                // Entries are shown as "path (file name)" and keep the path in their Tag,
                // which is trimmed and opened with the shell.
                var path = selectedItem.Tag.ToString();
                Process.Start(path.Trim());
            }
        }

        private void Window_Initialized(object sender, EventArgs e)
        {
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Both buttons record the checkbox first, so Reuse reflects it whether the answer was
            // yes or no.
            this.Reuse = (bool)this.UseForRemainingFiles.IsChecked;
            this.DialogResult = false;
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            this.Reuse = (bool)this.UseForRemainingFiles.IsChecked;
            this.DialogResult = true;
        }
    }
}
