using RallaVik.DMF.Extensibility;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using RallaVik.DMF.Interop.Types;
using RallaVik.DMF.WPFExtensions;
using RallaVik.DMF.WPFExtensions.Commands;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Defines a custom command for RallaVik.DMF.
    /// </summary>
    [ComVisible(false)]
    public class CustomCommandDefinition : ProxyObject
    {
        /// <summary>
        /// Delegate to handle the custom comman executed event.
        /// </summary>
        /// <param name="args">The event arguments.</param>
        public delegate void CustomCommandExecutedEventHandler(CustomCommandEventArgs args);

        /// <summary>
        /// Delegate to handle the custom command can execute event.
        /// </summary>
        /// <param name="args">The event arguments.</param>
        public delegate void CustomCommandCanExecuteEventHandler(CustomCanExecuteCommandEventArgs args);

        /// <summary>
        /// The custom command has been executed.
        /// </summary>
        public event CustomCommandExecutedEventHandler Executed;

        /// <summary>
        /// Determines whether the custom command can be executed.
        /// </summary>
        public event CustomCommandCanExecuteEventHandler CanExecute;

        /// <summary>
        /// Gets the Image used to display the custom command.
        /// </summary>
        /// <value>
        /// The icon.
        /// </value>
        public Image Icon { get; private set; }

        /// <summary>
        /// Gets the RallaVik.DMF.Interop.CustomCommand.
        /// </summary>
        /// <value>
        /// The RallaVik.DMF.Interop.CustomCommand.
        /// </value>
        public CustomCommand Command
        {
            // The getter builds a new wrapper on each call, so two reads may not return the same
            // reference.
            get { return WrapObject<CustomCommand>((ExternalItemCommand)Object.Command); }
        }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomCommandDefinition class.
        /// </summary>
        public CustomCommandDefinition() : base(null) { base.Object = new ExternalItemCommandDefinition(); }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomCommandDefinition class.
        /// </summary>
        /// <param name="cmd">The RallaVik.DMF.Interop.CustomCommand used.</param>
        /// <param name="insertbefore">Specifies where in the file explorer ribbon the custom 
        /// command will be added before. Optional, if not specified the command is inserted 
        /// before the default RallaVik.DMF commands.</param>
        /// <param name="icon">Optional icon.</param>
        /// <param name="childcommands">Optional child commands.</param>
        public CustomCommandDefinition(CustomCommand cmd, 
            string insertbefore = "", Image icon = null, 
            List<CustomCommandDefinition> childcommands = null) : base(null)
        {
            // A null list chooses the overload without child commands; an empty list still goes
            // through the child-command overload.
            if (childcommands != null)
            {
                // The routed handlers are bound here, so the Executed and CanExecute events fire
                // only for definitions built with a command. The parameterless constructor wires
                // no handlers.
                base.Object = new ExternalItemCommandDefinition(cmd.Object,
                    new ExecutedRoutedEventHandler(CommandExecuted),
                    new CanExecuteRoutedEventHandler(CommandCanExecute),
                    insertbefore, icon,
                    childcommands.ConvertAll(x => x.Object));
            }
            else
            {
                base.Object = new ExternalItemCommandDefinition(cmd.Object,
                    new ExecutedRoutedEventHandler(CommandExecuted),
                    new CanExecuteRoutedEventHandler(CommandCanExecute),
                    insertbefore, icon);
            }
        }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomCommandDefinition class.
        /// </summary>
        /// <param name="cmd">The RallaVik.DMF.Interop.CustomCommand used.</param>
        /// <param name="insertAt">Specifies where in the file explorer ribbon the custom 
        /// command will be added before. Optional, if not specified the command is inserted 
        /// before the default RallaVik.DMF commands.</param>
        /// <param name="insertPosition">Specifies where the custom command will be inserted.</param>
        /// <param name="icon">Optional icon.</param>
        /// <param name="childcommands">Optional child commands.</param>
        /// <param name="insertParent">Specifies in which parent the current command is inserted.</param>
        public CustomCommandDefinition(CustomCommand cmd, 
            string insertAt = "",
            InsertPosition insertPosition = InsertPosition.Before,
            Image icon = null, 
            List<CustomCommandDefinition> childcommands = null, 
            string insertParent = "") : base(null)
        {
            // Same null split as the other constructor. Here the child list is passed explicitly
            // as null so that insertParent keeps its position.
            if (childcommands != null)
            {
                base.Object = new ExternalItemCommandDefinition(cmd.Object,
                    new ExecutedRoutedEventHandler(CommandExecuted),
                    new CanExecuteRoutedEventHandler(CommandCanExecute),
                    insertAt, insertPosition, icon,
                    childcommands.ConvertAll(x => x.Object), insertParent);
            }
            else
            {
                base.Object = new ExternalItemCommandDefinition(cmd.Object,
                    new ExecutedRoutedEventHandler(CommandExecuted),
                    new CanExecuteRoutedEventHandler(CommandCanExecute),
                    insertAt, insertPosition, icon, null, insertParent);
            }
        }

        /// <summary>
        /// Gets the internal object.
        /// </summary>
        /// <value>
        /// The internal object.
        /// </value>
        protected ExternalItemCommandDefinition Object
        {
            get
            {
                // Every wrapper reaches the underlying definition through Unwrap, so base.Object
                // must be set in the constructor before anything reads it.
                return Unwrap<ExternalItemCommandDefinition>();
            }
        }

        /// <summary>
        /// Exposes the wrapped definition as object so that other parts of the assembly can pass it
        /// on without depending on the protected typed property.
        /// </summary>
        internal object ProxyObject { get { return Object; } }

        /// <summary>
        /// When the command is raised from the list view itself, the selection comes from it.
        /// Otherwise the source is treated as a list item, and the items are null when the source
        /// is neither.
        /// </summary>
        private void CommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            FileListItems items = args.OriginalSource is DMFListView ?
                GetSelectedItems(args.OriginalSource as DMFListView) :
                GetSelectedItems(args.OriginalSource as DMFListViewItem);

            // The selection is computed even when nobody has subscribed.
            if (Executed != null)
                Executed(new CustomCommandEventArgs(items, args));
        }

        private void CommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            // Uses the same source resolution as CommandExecuted, so a handler may receive null
            // items.
            FileListItems items = args.OriginalSource is DMFListView ?
                GetSelectedItems(args.OriginalSource as DMFListView) :
                GetSelectedItems(args.OriginalSource as DMFListViewItem);

            if (CanExecute != null)
                CanExecute(new CustomCanExecuteCommandEventArgs(items, args));
        }

        /// <summary>
        /// Only a null item is guarded. If no FileList ancestor is found, TryFindParent returns
        /// null and reading SelectedItems throws.
        /// </summary>
        internal FileListItems GetSelectedItems(DMFListViewItem listViewItem)
        {
            if (listViewItem == null)
                return null;

            var flist = CustomFieldUtility.TryFindParent<FileList>(listViewItem);

            return new FileListItems(flist.SelectedItems.ConvertAll(x => WrapObject<SpFileListItem>(x)), flist);
        }

        internal FileListItems GetSelectedItems(DMFListView listView)
        {
            if (listView == null)
                return null;

            // The same ancestor rule applies as for the item overload: a missing FileList parent
            // is not guarded.
            var flist = CustomFieldUtility.TryFindParent<FileList>(listView);

            return new FileListItems(flist.SelectedItems.ConvertAll(x => WrapObject<SpFileListItem>(x)), flist);
        }
    }
}
