/*
 * Top-level "Merge Files" entry registered through the DMF extension attribute, acting as a parent
 * whose Children are the merge, add-to-merge and clear commands. It reports itself enabled only
 * when routed from a file list that has a selection collection.
 */
using RallaVik.DMF.CommandExtensions.Internal;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.Interop;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace RallaVik.DMF.CommandExtensions.MergeFiles.FileListCommands
{
    [DMFExtension(typeof(IExternalItemCommandDefinition), Name = "Merge Files", RequiresLicence = false, Version = "1.0.0.0")]
    public class MergeCommand : RoutedUICommand, IExternalItemCommand
    {
        public Image Icon { get; }

        public MergeCommand()
            : base(System.Windows.Application.Current.Resources["_DMF_Merge"].ToString(), 
                  nameof(MergeCommand), typeof(MergeCommand))
        {
            // Passes one file name per display scale, the base image plus its @2x, @3x and @4x
            // variants, all from the MergeFiles/Images folder.
            Icon = CommonCommandUtility.GetDpiAwareIcon("MergeFiles/Images", "NewBlankWebSite.png", "NewBlankWebSite@2x.png", "NewBlankWebSite@3x.png", "NewBlankWebSite@4x.png");
        }

        public IEnumerable<IExternalItemCommandDefinition> Children => s_children;

        public IExternalItemCommand Command => this;

        public CanExecuteRoutedEventHandler CommandCanExecute =>
            OnCommandCanExecute;

        public ExecutedRoutedEventHandler CommandExecuted =>
            OnCommandExecuted;

        public bool ExplicitlyDisabled => false;

        public string InsertAt => null;

        public string InsertBefore => "Paste";

        public string InsertParent => null;

        public InsertPosition InsertPosition => InsertPosition.After;

        public BasePermissions RequiredPermissions => BasePermissions.Open;

        public bool RequiresItemSelection => true;

        public ItemTypes SupportedItemTypes => ItemTypes.Default | ItemTypes.Lite | ItemTypes.Recent | ItemTypes.Search;

        public bool SupportsMultipleSelection => true;


        private static void OnCommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // A source that is not an IDMFFileList and a list whose SelectedItems is null both
                // give false; an empty but non-null selection still gives true.
                if ((args.Source as IDMFFileList)?.SelectedItems == null)
                {
                    args.CanExecute = false;
                    return;
                }

                args.CanExecute = true;
            }
            catch (Exception e)
            {
                Logging.LogError(e);
            }

        }

        private static void OnCommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
        }

        #region Child Commands

        /// <summary>
        /// Built once by the static initializer and returned as the same instance from Children on
        /// every read. Each child constructor reads Application.Current.Resources, so the WPF
        /// application and its resources must already exist when MergeCommand is first touched.
        /// </summary>
        private static readonly List<IExternalItemCommandDefinition> s_children = new List<IExternalItemCommandDefinition>
         {
             new MergeFileCommand(),
             new AddToMergeCommand(),
             new ClearMergeFileCommand()
         };
        #endregion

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
