/*
 * Adds a file-list command that copies the selected items into the merge list. When run, it
 * downloads the selection into the temp folder through LocalFileUtility, appends the results to
 * the list held by MergeFilesCache and saves that list back. The cache is read before the download
 * and written after it, so files already queued are kept and new ones go at the end. The
 * fixed-value properties describe where the command is placed and when it is available. The
 * explicit IDMFCommand members forward to the RoutedUICommand's own Name, Text and InputGestures.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using RallaVik.DMF.CommandExtensions.MergeFiles.ExtensionCache;
using RallaVik.DMF.CommandExtensions.MergeFiles.Internal;
using RallaVik.DMF.CommandExtensions.MergeFiles.Model;
using System.Linq;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.FileListCommands
{
    public class AddToMergeCommand : RoutedUICommand, IExternalItemCommand
    {
        /// <summary>
        /// The display text comes from the application resource _DMF_AddFilesToMerge, and the
        /// second argument is the routed command name that IDMFCommand.Name returns.
        /// </summary>
        public AddToMergeCommand() : 
            base(
                Application.Current.Resources["_DMF_AddFilesToMerge"].ToString(), 
                "AddToMergeCommand", 
                typeof(AddToMergeCommand))
        {
        }
        public Image Icon
        {
            get { return null; }
        }

        public IEnumerable<IExternalItemCommandDefinition> Children
        {
            // Each read returns a new empty list, so the command has no child entries.
            get { return new List<IExternalItemCommandDefinition>(); }
        }

        public string InsertParent
        {
            get { return null; }
        }

        public IExternalItemCommand Command
        {
            get { return this; }
        }

        public CanExecuteRoutedEventHandler CommandCanExecute
        {
            get { return OnCommandCanExecute; }
        }

        public ExecutedRoutedEventHandler CommandExecuted
        {
            get { return OnCommandExecuted; }
        }

        public bool ExplicitlyDisabled
        {
            get { return false; }
        }

        public string InsertAt
        {
            get { return null; }
        }

        public string InsertBefore
        {
            get { return null; }
        }

        public InsertPosition InsertPosition
        {
            get { return InsertPosition.After; }
        }

        public BasePermissions RequiredPermissions
        {
            get { return BasePermissions.Open; }
        }

        public bool RequiresItemSelection
        {
            get { return true; }
        }

        public ItemTypes SupportedItemTypes
        {
            get { return ItemTypes.Default | ItemTypes.Lite | ItemTypes.Recent | ItemTypes.Search; }
        }

        public bool SupportsMultipleSelection
        {
            get { return true; }
        }

        private static void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            // The command is always enabled, and OnCommandExecuted handles an empty selection
            // itself.
            args.CanExecute = true;
        }

        /// <summary>
        /// This is async void because it is an event handler, so nothing awaits it and every
        /// exception is caught and logged here.
        /// </summary>
        private static async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            var fileList = args.Source as IDMFFileList;
            try
            {
                // A source that is not an IDMFFileList, a null selection or an empty selection
                // ends the handler without reading or writing the cache.
                if (fileList?.SelectedItems == null ||
                        !fileList.SelectedItems.Any())
                {
                    return;
                }
                var existingFiles = await MergeFilesCache.GetLocalFilesAsync();
                var localFiles = await LocalFileUtility.CreateLocalFilesAsync(fileList.SelectedItems.ToList());
                // A failed download gives an empty list, so the saved list stays the same as
                // before.
                existingFiles.AddRange(localFiles);
                await MergeFilesCache.SaveLocalFilesAsync(existingFiles);
            }
            catch (Exception ex)
            {
                Logging.LogError($"Failed to execute {nameof(AddToMergeCommand)}: {ex}");
            }
        }

        string IDMFCommand.Name => Name;

        string IDMFCommand.Text
        {
            get { return Text; }
            set { Text = value; }
        }

        InputGestureCollection IDMFCommand.InputGestures => InputGestures;
    }
}
