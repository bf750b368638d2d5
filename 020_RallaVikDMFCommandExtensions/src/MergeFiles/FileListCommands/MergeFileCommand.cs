/*
 * Child merge command that opens the merge files window as a modal dialog owned by the process
 * main window, then refreshes the file list it was invoked from. It is always enabled; selection
 * and item-type limits come only from the properties it reports to the host. Errors while creating
 * or showing the window are logged and swallowed.
 */
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.CommandExtensions.MergeFiles.Model;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using MergeFilesWindow = RallaVik.DMF.CommandExtensions.MergeFiles.View.MergeFilesWindow;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.FileListCommands
{
    public class MergeFileCommand : RoutedUICommand, IExternalItemCommand
    {
        public MergeFileCommand()
            : base(System.Windows.Application.Current.Resources["_DMF_Merge"].ToString(), "MergeFileCommand", typeof(MergeFileCommand))
        {
        }

        public System.Windows.Controls.Image Icon { get { return null; } }

        public string InsertBefore { get { return null; } }
        #region IExternalItemCommandDefinition Implementation

        /// <summary>
        /// A fresh empty list on each read marks this command as a leaf with no submenu.
        /// </summary>
        public IEnumerable<IExternalItemCommandDefinition> Children { get { return new List<IExternalItemCommandDefinition>(); } }

        public IExternalItemCommand Command { get { return this; } }

        public CanExecuteRoutedEventHandler CommandCanExecute { get { return new CanExecuteRoutedEventHandler(OnCommandCanExecute); } }

        public ExecutedRoutedEventHandler CommandExecuted { get { return new ExecutedRoutedEventHandler(OnCommandExecuted); } }

        public bool ExplicitlyDisabled { get { return false; } }

        public string InsertAt { get { return null; } }

        public string InsertParent { get { return null; } }

        public InsertPosition InsertPosition { get { return InsertPosition.After; } }

        public BasePermissions RequiredPermissions { get { return BasePermissions.Open; } }

        public bool RequiresItemSelection { get { return true; } }

        public ItemTypes SupportedItemTypes { get { return ItemTypes.Default | ItemTypes.Lite | ItemTypes.Recent | ItemTypes.Search; } }

        public bool SupportsMultipleSelection { get { return true; } }

        #endregion IExternalItemCommandDefinition Implementation

        private static void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            args.CanExecute = true;
        }

        private static void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {

            // Captured before the dialog opens so the refresh at the end still has the list once
            // the window closes.
            var fileList = args.Source as IDMFFileList;

            try
            {
                var printCopiesWindow = new MergeFilesWindow();
                // ShowDialog blocks this handler until the window is closed, so the refresh below
                // runs only afterwards.
                WindowUtility.SetProcessMainWindowOwner(printCopiesWindow);
                printCopiesWindow.ShowDialog();
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }

            // Runs even when opening the window failed, since the catch above does not return; a
            // source that is not an IDMFFileList skips the refresh.
            if (fileList != null)
                fileList.RefreshFiles();

        }
        #region IDMFCommand Implementation

        // ReSharper disable once InconsistentNaming
        string IDMFCommand.Name => Name;

        /// <summary>
        /// Forwards to the RoutedUICommand members, so a Text set through IDMFCommand changes the
        /// base command's text.
        /// </summary>
        string IDMFCommand.Text { get => Text; set => Text = value; }

        InputGestureCollection IDMFCommand.InputGestures => InputGestures;

        #endregion
    }
}
