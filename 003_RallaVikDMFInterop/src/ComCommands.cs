/*
 * Wraps external tree and item command objects in proxy classes and defines the event-argument
 * types that custom command handlers receive. CustomTreeCommandDefinition builds an
 * ExternalTreeCommandDefinition around a CustomTreeCommand's underlying object and passes in its
 * own private handlers. Those handlers turn WPF routed Executed and CanExecute calls into this
 * class's Executed and CanExecute events. Each event carries the right-clicked tree item, wrapped
 * as a TreeViewItem. Child definitions are handed down as their underlying objects, not as
 * wrappers.
 */
namespace RallaVik.DMF.Interop
{
    using System.Runtime.InteropServices;
    using System.Windows.Input;
    using RallaVik.DMF.Interop.Types;
    using RallaVik.DMF.WPFExtensions.Commands;
    using RallaVik.DMF.WPFExtensions.Models;
    using RallaVik.DMF.WPFExtensions.TreeView;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using Image = System.Windows.Controls.Image;
    using TreeView = RallaVik.DMF.WPFExtensions.TreeView.TreeView;
    using TreeViewItem = RallaVik.DMF.Interop.Types.TreeViewItem;
    using TreeMode = RallaVik.DMF.Interop.Types.TreeMode;

    [ComVisible(false)]
    public class CustomTreeCommand : ProxyObject
    {
        /// <summary>
        /// Stack frame 1 is the method that called this constructor, so the type that declares the
        /// calling code is passed to ExternalTreeCommand. The TreeItemType value is cast by its
        /// numeric value to the extensibility TreeItemTypes enum, so both enums must use the same
        /// underlying values.
        /// </summary>
        public CustomTreeCommand(string text, string name, SPBasePermissions requiredPermissions, bool supportsMultipleSelection, TreeMode availableInModes, TreeItemType supportedItemTypes)
            : base(new ExternalTreeCommand(text, name, new StackFrame(1).GetMethod().DeclaringType, requiredPermissions, availableInModes, (RallaVik.DMF.Extensibility.TreeItemTypes)supportedItemTypes))
        {
        }

        /// <summary>
        /// Wraps a default ExternalTreeCommand; any settings must come from elsewhere.
        /// </summary>
        public CustomTreeCommand()
            : base(new ExternalTreeCommand())
        {
        }

        /// <summary>
        /// Gives internal code the wrapped command as its concrete type, so a definition can pass
        /// it to ExternalTreeCommandDefinition.
        /// </summary>
        internal ExternalTreeCommand Object
        {
            get
            {
                return base.Unwrap<ExternalTreeCommand>();
            }
        }
    }

    public class CustomTreeCommandEventArgs
    {
        public TreeViewItem SourceItem { get; private set; }

        public CustomTreeCommandEventArgs(TreeViewItem sourceitem)
        {
            SourceItem = sourceitem;
        }
    }

    public class CustomTreeCanExecuteCommandEventArgs
    {
        public TreeViewItem SourceItem { get; private set; }

        /// <summary>
        /// Holds the original routed arguments, so a handler can set CanExecute on them directly.
        /// </summary>
        public CanExecuteRoutedEventArgs BaseArgs { get; private set; }

        public CustomTreeCanExecuteCommandEventArgs(TreeViewItem sourceitem, CanExecuteRoutedEventArgs args)
        {
            SourceItem = sourceitem;
            BaseArgs = args;
        }
    }

    [ComVisible(false)]
    public class CustomTreeCommandDefinition : ProxyObject
    {
        public delegate void CustomTreeCommandCanExecuteEventHandler(CustomTreeCanExecuteCommandEventArgs args);

        public delegate void CustomTreeCommandExecutedEventHandler(CustomTreeCommandEventArgs args);

        public event CustomTreeCommandDefinition.CustomTreeCommandExecutedEventHandler Executed;
        public event CustomTreeCommandDefinition.CustomTreeCommandCanExecuteEventHandler CanExecute;
        public Image Icon { get; private set; }
        /// <summary>
        /// Calls WrapObject on every read to present the definition's underlying command as a
        /// CustomTreeCommand.
        /// </summary>
        public CustomTreeCommand Command
        {
            get
            {
                return RallaVik.DMF.Interop.ProxyObject.WrapObject<CustomTreeCommand>(this.Object.Command);
            }
        }
        /// <summary>
        /// The base receives null, and the wrapped object is set right after it, because the new
        /// definition is stored through the base Object setter.
        /// </summary>
        public CustomTreeCommandDefinition()
            : base(null)
        {
            base.Object = new ExternalTreeCommandDefinition();
        }
        /// <summary>
        /// Passes its own CommandExecuted and CommandCanExecute as callbacks, so the external
        /// definition's routed events reach this instance's events. ConvertAll turns each child
        /// definition into its underlying object; a null list is passed on as null.
        /// </summary>
        public CustomTreeCommandDefinition(CustomTreeCommand cmd, string insertbefore = "", Image icon = null, List<CustomTreeCommandDefinition> childcommands = null)
            : base(null)
        {
            if (childcommands != null)
            {
                base.Object = new ExternalTreeCommandDefinition(cmd.Object, CommandExecuted, CommandCanExecute, insertbefore, icon, childcommands.ConvertAll(x => x.Object));
                return;
            }
            base.Object = new ExternalTreeCommandDefinition(cmd.Object, CommandExecuted, CommandCanExecute, insertbefore, icon, null);
        }
        /// <summary>
        /// Same as the overload above, except that the position is given as insertPosition relative
        /// to the command named by insertAt, and an empty string is passed as the final argument.
        /// </summary>
        public CustomTreeCommandDefinition(CustomTreeCommand cmd, string insertAt = "", RallaVik.DMF.Extensibility.InsertPosition insertPosition = RallaVik.DMF.Extensibility.InsertPosition.Before, Image icon = null, List<CustomTreeCommandDefinition> childcommands = null)
            : base(null)
        {
            if (childcommands != null)
            {
                base.Object = new ExternalTreeCommandDefinition(cmd.Object, CommandExecuted, CommandCanExecute, insertAt, insertPosition, icon, childcommands.ConvertAll(x => x.Object), "");
                return;
            }
            base.Object = new ExternalTreeCommandDefinition(cmd.Object, CommandExecuted, CommandCanExecute, insertAt, insertPosition, icon, null, "");
        }
        protected ExternalTreeCommandDefinition Object
        {
            get
            {
                return base.Unwrap<ExternalTreeCommandDefinition>();
            }
        }
        /// <summary>
        /// Exposes the underlying definition as a plain object to other code in this assembly.
        /// </summary>
        internal object ProxyObject
        {
            get
            {
                return this.Object;
            }
        }
        /// <summary>
        /// The event is raised only when there is a subscriber. args.Source is cast with as, so a
        /// source that is not a TreeView gives a null SourceItem.
        /// </summary>
        private void CommandExecuted(object sender, ExecutedRoutedEventArgs args)
        {
            if (this.Executed != null)
            {
                this.Executed(new CustomTreeCommandEventArgs(this.GetSelectedItem(args.Source as TreeView)));
            }
        }
        /// <summary>
        /// With no subscriber, the routed CanExecute arguments are left untouched.
        /// </summary>
        private void CommandCanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            if (this.CanExecute != null)
            {
                this.CanExecute(new CustomTreeCanExecuteCommandEventArgs(this.GetSelectedItem(args.Source as TreeView), args));
            }
        }
        /// <summary>
        /// If the source is not a TreeView, sourcetree is null and there is no item.
        /// </summary>
        internal TreeViewItem GetSelectedItem(TreeView sourcetree)
        {
            TreeItemVM sourceModel = null;
            // Returns null when there is no tree or no item was right-clicked.
            if (sourcetree == null || !sourcetree.TryGetRightClickItem(out sourceModel))
            {
                return null;
            }
            // Wraps the right-clicked view model, then records that model and its tree on the
            // wrapper so handlers can get back to them.
            var item = RallaVik.DMF.Interop.ProxyObject.WrapObject<TreeViewItem>(sourceModel);
            item.SourceModel = sourceModel;
            item.SourceTree = sourcetree;
            return item;
        }
    }

    [ComVisible(false)]
    public class CustomCommand : ProxyObject
    {
        /// <summary>
        /// Uses the same caller lookup as CustomTreeCommand. ListItemType is cast by value to
        /// ItemTypes, and supportsMultipleSelection is passed on to ExternalItemCommand.
        /// </summary>
        public CustomCommand(string text, string name, SPBasePermissions requiredPermissions, bool supportsMultipleSelection, ListItemType supportedItemTypes)
            : base(new ExternalItemCommand(text, name, new StackFrame(1).GetMethod().DeclaringType, requiredPermissions, supportsMultipleSelection, (RallaVik.DMF.Extensibility.ItemTypes)supportedItemTypes))
        {
        }

        public CustomCommand()
            : base(new ExternalItemCommand())
        {
        }

        internal ExternalItemCommand Object
        {
            get
            {
                return base.Unwrap<ExternalItemCommand>();
            }
        }
    }

    public class CustomCommandEventArgs
    {
        /// <summary>
        /// The list items the item command acts on, together with the original routed arguments.
        /// </summary>
        public FileListItems SourceItems { get; private set; }

        public ExecutedRoutedEventArgs BaseArgs { get; private set; }

        internal CustomCommandEventArgs(FileListItems sourceitems, ExecutedRoutedEventArgs args)
        {
            SourceItems = sourceitems;
            BaseArgs = args;
        }
    }

    public class CustomCanExecuteCommandEventArgs
    {
        public FileListItems SourceItems { get; private set; }

        public CanExecuteRoutedEventArgs BaseArgs { get; private set; }

        internal CustomCanExecuteCommandEventArgs(FileListItems sourceitems, CanExecuteRoutedEventArgs args)
        {
            SourceItems = sourceitems;
            BaseArgs = args;
        }
    }
}
