/*
 * Menu command that, after a Yes/No confirmation, wipes the whole temp directory and then writes
 * an empty merge file list back to the cache. It is one of the children MergeCommand exposes, is
 * always enabled, and reports the same placement, permission and item-type settings as the other
 * merge child commands.
 */
using RallaVik.DMF.CommandExtensions.MergeFiles.ExtensionCache;
using RallaVik.DMF.CommandExtensions.MergeFiles.Internal;
using RallaVik.DMF.CommandExtensions.MergeFiles.Model;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using RallaVik.DMF.Interop.Cache;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.FileListCommands
{
    public class ClearMergeFileCommand : RoutedUICommand, IExternalItemCommand
    {
        public ClearMergeFileCommand()
            : base(System.Windows.Application.Current.Resources["_DMF_P40_Clear"].ToString(), "ClearMergeFileCommand", typeof(ClearMergeFileCommand))
        {
        }

        public System.Windows.Controls.Image Icon { get { return null; } }
        
        public IEnumerable<IExternalItemCommandDefinition> Children
        {
            get { return new List<IExternalItemCommandDefinition>(); }
        }

        public string InsertParent { get { return null; } }

        public IExternalItemCommand Command => this;
        public CanExecuteRoutedEventHandler CommandCanExecute { get { return new CanExecuteRoutedEventHandler(OnCommandCanExecute); } }

        public ExecutedRoutedEventHandler CommandExecuted { get { return new ExecutedRoutedEventHandler(OnCommandExecuted); } }

        public bool ExplicitlyDisabled { get { return false; } }

        public string InsertAt { get { return null; } }

        public string InsertBefore { get { return null; } }

        public InsertPosition InsertPosition { get { return InsertPosition.After; } }

        public BasePermissions RequiredPermissions { get { return BasePermissions.Open; } }

        public bool RequiresItemSelection { get { return true; } }

        public ItemTypes SupportedItemTypes { get { return ItemTypes.Default | ItemTypes.Lite | ItemTypes.Recent | ItemTypes.Search; } }

        public bool SupportsMultipleSelection { get { return true; } }
        
        private static void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            args.CanExecute = true;
        }

        /// <summary>
        /// The handler delegate returns void, so this is async void; everything awaited sits inside
        /// the try, so failures end in the log instead of escaping to the dispatcher.
        /// </summary>
        private static async void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            try
            {
                bool result = System.Windows.MessageBox.Show(System.Windows.Application.Current.Resources["_DMF_MergeFilesConfirmDelete"].ToString(), System.Windows.Application.Current.Resources["_DMF_BrandNameLong"].ToString(), MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.Yes;

                // Any answer but Yes returns before anything is deleted.
                if (!result)
                    return;

                // Removes the cache file along with everything else under the temp directory; if
                // the directory does not exist, Directory.Delete throws DirectoryNotFoundException
                // and the empty list below is not written.
                Directory.Delete(FilePaths.TempDirectory,true);
                
                // Saving recreates the Cache folder and an empty cache file, so later loads read
                // an empty list from disk instead of taking the missing-file path.
                await MergeFilesCache.SaveLocalFilesAsync(new List<LocalFile>());
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }
        }

        #region IDMFCommand Implementation

        // ReSharper disable once InconsistentNaming
        string IDMFCommand.Name => Name;

        /// <summary>
        /// The explicit interface members forward to RoutedUICommand, so setting Text through
        /// IDMFCommand changes the text the base command itself shows.
        /// </summary>
        string IDMFCommand.Text { get => Text; set => Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => InputGestures;

        #endregion

        
    }
}
