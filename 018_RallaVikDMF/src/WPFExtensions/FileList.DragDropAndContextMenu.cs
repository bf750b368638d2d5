/*
 * Handles dragging, dropping, double-click and context-menu building for the file list. A
 * left-button press records _dragStartPoint. A mouse move past the system minimum distance over a
 * selected row then fills _dragObject and starts DoDragDrop, and mouse-up clears both fields, so
 * these handlers share that state. A drop resolves the row under the pointer with
 * VisualFolderSearch, then sends the data by format either to a background DMF transfer or to an
 * uploader prepared for that target. LoadContextMenuItems rebuilds the menu's external entries for
 * the current selection and adds a CommandBinding on the control for each entry.
 */
namespace RallaVik.DMF.WPFExtensions
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Input;
    using System.Windows.Interop;
    using System.Windows.Media;
    using System.Windows.Media.Media3D;
    using FileOperations;
    using RallaVik.DMF.FileOperations;
    using Extensibility;
    using Extensibility.Commands;
    using RallaVik.DMF.WPFExtensions.Utilities;
    using Outlook;
    using Types;
    using Utilities;
    using Windows;
    using Workers;
    using Forms = System.Windows.Forms;
    using System.ComponentModel.Composition;
    using System.Reflection;
    using System.Windows.Data;

    /// <summary>Interaction logic for FileList.xaml</summary>
    public sealed partial class FileList : IDMFFileList
    {
        #region Event Handlers

        #region Drop/Drag
        /// <summary>
        /// Succeeds only when the current item filter is an SPListFilter that is not a search or
        /// recent-files filter. A null ItemData or a null filter fails the type test, so the result
        /// is false with a null filter.
        /// </summary>
        private bool IsSupportedDragDropFilter(out SPListFilter filter)
        {
            var it = ItemData?.CurrentItemFilter;

            if (it is SearchFilter || it is RecentFilesItemFilter)
            {
                filter = null;
                return false;
            }

            if (!(it is SPListFilter spFilter))
            {
                filter = null;
                return false;
            }

            filter = spFilter;
            return true;
        }
        /// <summary>
        /// Checks run in a fixed order. A selection spanning several folders is refused first. A
        /// move back into the items' own folder is then allowed only onto a folder or document-set
        /// row. Dragged links are refused, and otherwise the configured copy/move mode decides the
        /// effect.
        /// </summary>
        private DragDropEffects GetDragDropEffectsForListViewItemDrag(DragEventArgs e, string fileListLocation)
        {
            var moveMode = GetMoveMode();
            var listViewItemsFromDataObject = DragDropUtilities.GetListViewItemsFromDataObject(e.Data);

            var copyEffect = moveMode == FileCopyMover.MoveModeEnum.copy
                                          ? DragDropEffects.Copy
                                          : DragDropEffects.Move;

            if (CommandExecutionUtility.AreFileListItemsSelectedFromDifferentFolders(listViewItemsFromDataObject))
            {
                return DragDropEffects.None;
            }

            // The trailing slash is trimmed so a container path of "/sites/a/Docs/" matches a list
            // location of "/sites/a/Docs", compared case-insensitively. Checking only the first
            // item is enough because the step above already rejected selections from different
            // folders.
            if (moveMode == FileCopyMover.MoveModeEnum.move
               && listViewItemsFromDataObject.Any()
               && !string.IsNullOrEmpty(fileListLocation)
               && fileListLocation.Equals(listViewItemsFromDataObject.First().ContainerPath.TrimEnd(new[] { '/' }),
                                          StringComparison.OrdinalIgnoreCase))
            {
                // Example: in move mode, dragging a file within its own folder onto a plain file
                // row gives None, and onto a subfolder row gives Move.
                return SetDragDropEffectsForDropLocation(e.OriginalSource as DependencyObject);
            }

            if (listViewItemsFromDataObject.Any(i => i.IsLink))
            {
                return DragDropEffects.None;
            }

            return copyEffect;
        }

        /// <summary>
        /// Returns Move only when the element under the pointer belongs to a row whose content is a
        /// folder or document-set SPFileItem. Empty space, or a row holding any other item type,
        /// gives None.
        /// </summary>
        private static DragDropEffects SetDragDropEffectsForDropLocation(DependencyObject source)
        {
            var fileItem = VisualFolderSearch(source);
            if (fileItem == null)
            {
                return DragDropEffects.None;
            }
            if (fileItem.IsFolder || fileItem.IsDocSet)
            {
                return DragDropEffects.Move;
            }
            return DragDropEffects.None;
        }

        private void HandleDoubleClick(object sender, MouseButtonEventArgs args)
        {
            try
            {
                // Marked handled first, so the double-click stops here even when one of the early
                // returns below is taken.
                args.Handled = true;
                var listViewItem = sender as ListViewItem;
                if (listViewItem == null) return;
                var fileListItem = listViewItem.Content as FileListItem;
                if (fileListItem == null) return;
                var isFolder = (fileListItem as SPFileItem)?.IsFolder ?? false;
                // Proceeds when opening is not disabled, when the item is a folder or a
                // folder/document-set search result, or when this list sits inside an
                // InsertDialog. With DisableOpen set, double-clicking a plain file in an ordinary
                // list does nothing.
                if (!DisableOpen || isFolder || HasFolderOrDocumentSetContentType(fileListItem) || VisualHelper.TryGetParent<InsertDialog>(this, out _))
                {
                    if (isFolder)
                    {
                        // Folders navigate before the open-command check, so folder navigation
                        // works even when the menu has no enabled open command.
                        OpenFolder(sender, fileListItem as SPFileItem);
                        return;
                    }

                    var openCommand = GetItemCommandByName(Commands.ListItemCommands.OpenCommand.Name);
                    // The open command is looked up among the context menu's entries. If it is
                    // absent or explicitly disabled, a double-click on a non-folder item is
                    // ignored.
                    if (openCommand == null || openCommand.ExplicitlyDisabled) return;

                    if (HasFolderOrDocumentSetContentType(fileListItem))
                    {
                        // Such search results open their containing location instead of raising
                        // ItemDoubleClick; the handler is called with null event args.
                        openLocationBinding_Executed(sender, null);
                        return;
                    }

                    var eventArgs = new RoutedEventArgs(ItemDoubleClick, fileListItem);
                    RaiseEvent(eventArgs);
                }
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Error handling double click. {e}");
            }
        }

        /// <summary>
        /// Scans only the top-level entries of FileItemMenu, skipping non-MenuItems and commands
        /// that are not IDMFCommand. Submenus are not searched, the first entry whose command Name
        /// matches wins, and null is returned when none matches.
        /// </summary>
        private IDMFCommand GetItemCommandByName(string name)
        {
            foreach (var item in FileItemMenu.Items)
            {
                if (!(item is MenuItem menuItem)) continue;
                if (!(menuItem.Command is IDMFCommand dmfCommand)) continue;
                if (dmfCommand.Name == name) return dmfCommand;
            }

            return null;
        }

        /// <summary>
        /// A OneNote notebook is raised as FilesOpen with a one-item list. Every other item,
        /// including a null one, is raised as FolderNavigation for the parent container to handle.
        /// </summary>
        private void OpenFolder(object sender, SPFileItem fileListItem)
        {
            if (fileListItem != null && fileListItem.IsOneNoteNotebook)
            {
                var args = new RoutedEventArgs(FilesOpen, new List<FileListItem> { fileListItem });
                RaiseEvent(args);
                return;
            }

            var folderArgs = new RoutedEventArgs(FolderNavigation, fileListItem);
            RaiseEvent(folderArgs);
        }

        /// <summary>
        /// True only for an SPSearchResultItem with a non-empty ContentTypeId that starts with one
        /// of the listed prefixes. Upper-casing the id first makes a lower-case "0x" prefix match
        /// too.
        /// </summary>
        private static bool HasFolderOrDocumentSetContentType(FileListItem currentItem) => currentItem is SPSearchResultItem &&
              !string.IsNullOrEmpty((currentItem as SPSearchResultItem).ContentTypeId) &&
              ((currentItem as SPSearchResultItem).ContentTypeId.ToUpperInvariant().StartsWith("0X0120D520") ||
               (currentItem as SPSearchResultItem).ContentTypeId.ToUpperInvariant().StartsWith("0X0120"));

        /// <summary>
        /// Loads the full item behind a SlimListItem as soon as the pointer enters its row. An
        /// exception escaping an async void method is rethrown on the dispatcher, so it is logged
        /// here instead.
        /// </summary>
        private async void FileListItemOnMouseEnter(object sender, MouseEventArgs e)
        {
            try
            {
                var item = (sender as FrameworkElement)?.DataContext as SlimListItem;
                if (item == null) return;
                await item.GetActualItemAsync();
            }
            catch (Exception e2)
            {
                DMFUtilities.Trace.WriteError(e2);
            }
        }

        /// <summary>
        /// Resets the drag state so a later mouse move without a new press cannot start a drag. A
        /// default Point is the "no start point" value tested in FilesListView_MouseMove.
        /// </summary>
        private void FilesListView_MouseUp(object sender, MouseButtonEventArgs e)
        {
            _dragStartPoint = new Point();
            _dragObject = null;
        }
        /// <summary>
        /// Escape cancels the drag. The drop happens only when every mouse button and modifier key
        /// is released, since KeyStates must be None. For example, releasing the mouse while still
        /// holding Ctrl keeps the drag going until Ctrl is released.
        /// </summary>
        private void FilesListView_QueryContinueDrag(object sender, QueryContinueDragEventArgs e)
        {
            if (e.EscapePressed)
            {
                e.Action = DragAction.Cancel;
            }
            else if (e.KeyStates == DragDropKeyStates.None)
            {
                e.Action = DragAction.Drop;
            }
            else
            {
                e.Action = DragAction.Continue;
            }
        }
        /// <summary>
        /// Guards run cheapest first: no start point, button released, wrong sender, drag already
        /// running, and movement below the threshold. Only then are selected rows hit-tested and
        /// drag data built.
        /// </summary>
        private void FilesListView_MouseMove(object sender, MouseEventArgs e)
        {
            try
            {
                if (_dragStartPoint == new Point())
                {
                    //start point for drag is not set because the mouse down happened not originally on the list view item
                    //e.g. scroll bar, empty space below the list view items, column headers
                    _dragObject = null;
                    return;
                }

                if (e.LeftButton != MouseButtonState.Pressed)
                {
                    //user's left button is not pressed anymore
                    _dragObject = null;
                    return;
                }

                // Any early exit here also clears _dragObject, so a stale drag object never blocks
                // the next drag.
                if (!(sender is ListView listView))
                {
                    _dragObject = null;
                    return;
                }

                if (_dragObject != null)
                {
                    //user is already dragging
                    return;
                }

                // Both points are relative to this control, matching how the start point is
                // captured on mouse-down, so the delta is consistent. Example: if the system
                // minimum is 4 pixels each way, a move of 3 right and 2 down is ignored, while 5
                // right starts the drag.
                var visualDragMousePoint = e.GetPosition(this);
                var dragDelta = _dragStartPoint - visualDragMousePoint;
                if (Math.Abs(dragDelta.X) <= SystemParameters.MinimumHorizontalDragDistance &&
                    Math.Abs(dragDelta.Y) <= SystemParameters.MinimumVerticalDragDistance)
                {
                    //mouse not moved above minimum
                    return;
                }

                DMFUtilities.Trace.WriteInformation(@"Mouse moved more than minimum, drag started.");

                // The start point is converted to screen coordinates before being passed with each
                // selected row's ListViewItem to VisualHelper.IsPointWithinBounds.
                var screenDragPoint = PointToScreen(_dragStartPoint);

                //get the list view items that are currently selected
                //selected items do not include the list view item mouse-downed on
                //if mouse down starts drag on non-selected item, selected items list does not include that list view item
                var selectedItems = listView.SelectedItems.OfType<FileListItem>().ToList();
                //check if any of the selected items are under the mouse point
                var isSelectedItemUnderMouse = selectedItems.Any(i =>
                                                                 {
                                                                     // A selected item with no matching ListViewItem
                                                                     // found under the list view counts as not under the
                                                                     // mouse.
                                                                     return VisualHelper.TryGetChildWhere<ListViewItem>(listView,
                                                                            c => c.DataContext == i,
                                                                            out var listViewItem) &&
                                                                            VisualHelper.IsPointWithinBounds(screenDragPoint, listViewItem);
                                                                 });
                if (!isSelectedItemUnderMouse)
                {
                    //when selection didn't change, only consider dragging items that are selected
                    //- one or more selected items are under the mouse point
                    return;
                }

                // The selection is reduced to drag-compatible items, and a null or empty result
                // ends the attempt without starting a drag.
                var dragDropSelection = DragDropUtilities.GetDragDropCompatibleSelectedItems(selectedItems);
                if (dragDropSelection == null || !dragDropSelection.Any())
                {
                    DMFUtilities.Trace.WriteInformation(
                        @"No drag-compatible items in selection");
                    return;
                }

                // _dragObject is set before DoDragDrop, which blocks until the drag ends. Mouse
                // moves seen while it is set return at the "already dragging" check, and the field
                // is cleared by mouse-up or by the next move with the button released.
                _dragObject = DragDropUtilities.CreateDragDropData(dragDropSelection);
                DragDrop.DoDragDrop(listView, _dragObject, DragDropEffects.All);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteWarning($"Exception in mouse move. Drag may not fire. {ex}");
            }
        }

        /// <summary>
        /// Runs as a preview handler, before the list view reacts to the press. A press on a scroll
        /// bar or any element inside one stores the empty point, so dragging a scroll thumb can
        /// never start a file drag.
        /// </summary>
        private void FilesListView_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (!(sender is DMFListView listView))
            {
                return;
            }

            var isSrollBar = e.OriginalSource is ScrollBar ||
                             e.OriginalSource is DependencyObject dependencyObject &&
                             VisualHelper.TryGetParent<ScrollBar>(dependencyObject, out _);
            _dragStartPoint = !isSrollBar ? e.GetPosition(this) : new Point();

            // After the list view takes focus, MouseAction is raised with this control as the
            // source so containers can react to clicks inside the list.
            listView.Focus();
            var eventArgs = new RoutedEventArgs(MouseAction, this);
            //bubble the event up to the parent container
            RaiseEvent(eventArgs);
        }

        /// <summary>
        /// When the data context is replaced, the previous one is disposed if it implements
        /// IDisposable. The new one is left untouched.
        /// </summary>
        private void FileList_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            (e.OldValue as IDisposable)?.Dispose();
        }
        #endregion
        #region Listview Context Menu
        /// <summary>
        /// Only blocks the menu. When ContextMenuEnabled is true the event stays unhandled and the
        /// menu opens normally.
        /// </summary>
        private void FileList_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            var contextMenu = FileItemMenu;
            if (contextMenu == null)
            {
                return;
            }
            if (!ContextMenuEnabled)
            {
                //if context menu is disabled, don't open and do nothing
                contextMenu.IsOpen = false;
                e.Handled = true;
                return;
            }
        }

        /// <summary>
        /// Rebuilds the context menu for the current selection. Earlier external entries are
        /// removed first so repeated openings do not stack copies. Definition-based commands are
        /// added next, then each selected item's own commands, and each added entry also gets a
        /// CommandBinding on this control.
        /// </summary>
        private void LoadContextMenuItems()
        {
            try
            {
                FileItemMenu.Items.RemoveExternalCommands<IExternalItemCommand>();

                var selectedItems = SelectedItems;

                if (selectedItems == null) return;

                AddExternalCommands(selectedItems);

                foreach (var selectedItem in selectedItems)
                {
                    var commandDefinitions = new List<IExternalItemCommandDefinition>();
                    // A selected item that returns null commands contributes nothing but is still
                    // checked against the other items' commands below.
                    var itemCommands = selectedItem.GetCommands();

                    if (itemCommands != null) commandDefinitions.AddRange(itemCommands);

                    foreach (var cmd in commandDefinitions)
                    {
                        // Starts true, so with a single selection every command of that item
                        // qualifies.
                        var isSameCommand = true;
                        var mnuItem = new Controls.mvMenuItem { Header = cmd.Command.Text, Command = cmd.Command, Icon = cmd.Icon };

                        // InsertBefore takes precedence over InsertAt as the header text of the
                        // anchor entry.
                        var position = (!string.IsNullOrEmpty(cmd.InsertBefore)) ? cmd.InsertBefore : cmd.InsertAt;

                        if (!string.IsNullOrEmpty(position))
                        {
                            // The index defaults to Count, meaning the end, when no header
                            // matches. The loop does not stop early, so with duplicate headers the
                            // last match becomes the anchor.
                            var index = FileItemMenu.Items.Count;
                            for (var i = 0; i < FileItemMenu.Items.Count; i++)
                            {
                                if (FileItemMenu.Items[i] is Controls.mvMenuItem item && item.Header != null && item.Header.ToString() == position)
                                {
                                    index = i;
                                }
                            }

                            // Each other selected item overwrites the flag, so the last one
                            // checked decides. The exception is an item returning null commands,
                            // which stops the loop with false.
                            foreach (var si in selectedItems)
                            {
                                if (si == selectedItem) continue;
                                var commandDefinitionList = si.GetCommands();
                                if (commandDefinitionList == null)
                                {
                                    isSameCommand = false;
                                    break;
                                }
                                isSameCommand = commandDefinitionList.Any(d => d.Command == cmd.Command);
                            }

                            // The After path does not consult isSameCommand. Example: with 5
                            // entries and the anchor at index 4, 5 >= 5 appends; a missing anchor
                            // (index 5) also appends.
                            if (cmd.InsertPosition == InsertPosition.After)
                            {
                                if (index + 1 >= FileItemMenu.Items.Count)
                                    FileItemMenu.Items.Add(mnuItem);
                                else
                                    FileItemMenu.Items.Insert(index + 1, mnuItem);
                            }
                            else
                            {
                                // Inserts only when the command is shared and the entry just above
                                // the anchor is not already the same command. Example: two
                                // selected items both offer X before "Delete" at index 3. The
                                // first pass inserts X at 3, and the second pass finds Delete at 4
                                // with X above it, so it skips.
                                if (isSameCommand && (index == 0 || (FileItemMenu.Items.GetItemAt(index - 1) as MenuItem)?.Command != mnuItem.Command))
                                    FileItemMenu.Items.Insert(index, mnuItem);
                            }

                        }
                        else
                        {
                            // Without an anchor, the entry is appended only if every other
                            // selected item with a non-null command list contains the same
                            // definition. An item with null commands does not block it.
                            foreach (var si in selectedItems)
                            {
                                if (si != selectedItem)
                                {
                                    var commandDefinitions1 = si.GetCommands();
                                    if (commandDefinitions1 != null && !commandDefinitions1.Contains(cmd))
                                    {
                                        isSameCommand = false;
                                        break;
                                    }
                                }
                            }

                            if (isSameCommand)
                                FileItemMenu.Items.Add(mnuItem);
                        }

                        // The binding is added even when the menu entry above was skipped.
                        var commandBinding = new CommandBinding(cmd.Command, cmd.CommandExecuted, cmd.CommandCanExecute);
                        CommandBindings.Add(commandBinding);
                    }
                }

                // Brings the first entry into view only when it is a Fluent.MenuItem; other entry
                // types are left as they are.
                if (FileItemMenu.Items.Count > 0)
                {
                    // bring the top item into the view.
                    (FileItemMenu.Items[0] as Fluent.MenuItem)?.BringIntoView();
                }
            }
            catch (Exception e)
            {
                DMFUtilities.Trace.WriteError($"Error on context menu opening. {e}");
            }
        }

        /// <summary>
        /// Obsolete external commands come first, then SupportedExternalCommands, which are added
        /// only when ExternalCommands is set. Each qualifying command gets a bound menu entry, a
        /// CommandBinding wrapped with the load and permission checks, and recursively built child
        /// entries.
        /// </summary>
        private void AddExternalCommands(List<FileListItem> selectedItems)
        {
            var allCommands = GetObsoleteExternalCommands();
            if (ExternalCommands != null)
            {
                allCommands.AddRange(SupportedExternalCommands);
            }

            foreach (var cmd in allCommands)
            {
                // Counts the selected items whose BaseItemType is one of the command's supported
                // type flags.
                var selectedTypesCount = selectedItems.Where(x => cmd.Command.SupportedItemTypes.HasFlag(x.BaseItemType)).Count();
                // Example: three selected items, two documents and one folder, with a command
                // supporting only documents. The count is 2, not 3, and the type is not All, so
                // the command is hidden. With nothing selected the middle clause fails, so the
                // command shows only when it does not require a selection.
                if (((cmd.Command.SupportedItemTypes == ItemTypes.All || selectedTypesCount == selectedItems.Count)
                    && ((selectedItems.Count == 1) || (selectedItems.Count > 1 && cmd.Command.SupportsMultipleSelection)))
                    || (selectedItems.Count == 0 && !cmd.Command.RequiresItemSelection))
                {
                    var mnuItem = CreateMenuItem(cmd);

                    var items = FileItemMenu.Items;
                    // The runtime property lookup on the definition's concrete type must find
                    // InsertParent and the value must be non-empty. Only then does the entry go
                    // into that submenu instead of the top level.
                    if (cmd.GetType().GetRuntimeProperty(@"InsertParent") != null && !string.IsNullOrEmpty(cmd.InsertParent))
                    {
                        items = items.FindSubMenuItems(cmd.InsertParent);
                    }

                    items.InsertNewItemCommandMenuItem(cmd, mnuItem);

                    // The lambda captures cmd, so each binding checks its own definition through
                    // HandleExternalCommandCanExecute.
                    var commandBinding = new CommandBinding(cmd.Command, cmd.CommandExecuted,
                        (sender, e) => HandleExternalCommandCanExecute(sender, e, cmd));
                    CommandBindings.Add(commandBinding);

                    if (cmd.Children != null && cmd.Children.Any())
                    {
                        AddChildMenuItems(mnuItem, cmd, selectedItems);
                    }
                }
            }
        }

        /// <summary>
        /// Disables the command when the selected items are not yet loaded, or when any selected
        /// item lacks the generic permission for a non-empty required mask. Otherwise it defers to
        /// the definition's own handler, and any exception also yields false.
        /// </summary>
        private void HandleExternalCommandCanExecute(object sender, CanExecuteRoutedEventArgs e,
            IExternalItemCommandDefinition cmd)
        {
            try
            {
                if (!EnsureSelectedItemsAreLoaded())
                {
                    e.CanExecute = false;
                    return;
                }

                if (cmd.Command.RequiredPermissions != BasePermissions.EmptyMask)
                {
                    foreach (var item in FilesListView.SelectedItems.OfType<FileListItem>().ToList())
                    {
                        if (!item.GenericPermission(cmd.Command))
                        {
                            e.CanExecute = false;
                            return;
                        }
                    }
                }

                cmd.CommandCanExecute(sender, e);
            }
            catch (Exception exc)
            {
                DMFUtilities.Trace.WriteError($@"Can Execute '{nameof(HandleExternalCommandCanExecute)}' failed: {exc}");
                e.CanExecute = false;
            }
        }

        /// <summary>
        /// Unlike the entries built with copied values elsewhere, these bind one-way. The header
        /// follows the command's Text, a path-less binding supplies the command object itself, and
        /// the icon follows the definition's Icon, so later changes can reach the menu through
        /// property notifications.
        /// </summary>
        private static Controls.mvMenuItem CreateMenuItem(IExternalItemCommandDefinition cmd)
        {
            var mnuItem = new Controls.mvMenuItem();

            var headerBinding = new Binding("Text")
            {
                Source = cmd.Command,
                Mode = BindingMode.OneWay
            };
            mnuItem.SetBinding(Controls.mvMenuItem.HeaderProperty, headerBinding);

            var commandBinding = new Binding
            {
                Source = cmd.Command,
                Mode = BindingMode.OneWay
            };
            mnuItem.SetBinding(Controls.mvMenuItem.CommandProperty, commandBinding);

            var iconBinding = new Binding("Icon")
            {
                Source = cmd,
                Mode = BindingMode.OneWay
            };
            mnuItem.SetBinding(Controls.mvMenuItem.IconProperty, iconBinding);
            return mnuItem;
        }

        /// <summary>
        /// Applies the same visibility rule as AddExternalCommands to each child definition and
        /// recurses through nested children. The anchor index is looked up among FileItemMenu's
        /// top-level entries but applied to currentItem's own entries.
        /// </summary>
        private void AddChildMenuItems(MenuItem currentItem, IExternalItemCommandDefinition currentCommandDef, List<FileListItem> selectedItems)
        {
            foreach (var cmd in currentCommandDef.Children)
            {
                var selectedTypeCount = selectedItems.Where(x => cmd.Command.SupportedItemTypes.HasFlag(x.BaseItemType)).Count();
                if (((cmd.Command.SupportedItemTypes == ItemTypes.All || selectedTypeCount == selectedItems.Count) &&
                     ((selectedItems.Count == 1) || (selectedItems.Count > 1 && cmd.Command.SupportsMultipleSelection)))
                    || (selectedItems.Count == 0 && !cmd.Command.RequiresItemSelection))
                {
                    var mnuItem = new Controls.mvMenuItem { Header = cmd.Command.Text, Command = cmd.Command, Icon = cmd.Icon };

                    var position = (!string.IsNullOrEmpty(cmd.InsertBefore)) ? cmd.InsertBefore : cmd.InsertAt;

                    if (!string.IsNullOrEmpty(position))
                    {
                        var index = FileItemMenu.Items.Count;
                        for (var i = 0; i < FileItemMenu.Items.Count; i++)
                        {
                            if (FileItemMenu.Items[i] is Controls.mvMenuItem item && item.Header != null && item.Header.ToString() == position)
                            {
                                index = i;
                            }
                        }

                        if (cmd.InsertPosition == InsertPosition.After)
                        {
                            // Example: anchor at top-level index 6 with a submenu of 2 entries.
                            // Since 7 >= 2, the entry is appended.
                            if (index + 1 == FileItemMenu.Items.Count || index + 1 >= currentItem.Items.Count)
                                currentItem.Items.Add(mnuItem);
                            else
                                currentItem.Items.Insert(index + 1, mnuItem);
                        }
                        else
                        {
                            // Math.Min keeps the position inside the submenu. With the anchor at 6
                            // and 2 submenu entries, the entry is inserted at 2, the end.
                            if (index == 0 || (FileItemMenu.Items.GetItemAt(index - 1) as MenuItem)?.Command != mnuItem.Command)
                                currentItem.Items.Insert(Math.Min(index, currentItem.Items.Count), mnuItem);
                        }
                    }
                    else
                    {
                        // No anchor appends to the submenu, with no check across the other
                        // selected items.
                        currentItem.Items.Add(mnuItem);
                    }

                    // Child bindings use the definition's own CanExecute directly, so the load and
                    // permission checks of HandleExternalCommandCanExecute do not apply to them.
                    var commandBinding = new CommandBinding(cmd.Command, cmd.CommandExecuted, cmd.CommandCanExecute);
                    CommandBindings.Add(commandBinding);

                    if (cmd.Children != null && cmd.Children.Any())
                    {
                        AddChildMenuItems(mnuItem, cmd, selectedItems);
                    }
                }
            }
        }

        /// <summary>
        /// Separator visibility is recalculated on every opening because the entries around them
        /// may have changed since the last one.
        /// </summary>
        private void FileItemMenu_OnOpened(object sender, RoutedEventArgs e)
        {
            (sender as ContextMenu)?.SetSeparatorVisibilities();
        }
        #endregion
        /// <summary>
        /// Climbs from the hit element to the nearest row container, either a GridViewRowPresenter
        /// or a DMFListViewItem. Visual and Visual3D nodes use the visual parent and any other
        /// element uses the logical parent. Returns the row's content when it is an SPFileItem, and
        /// null for other content or when the root is reached.
        /// </summary>
        public static SPFileItem VisualFolderSearch(DependencyObject source)
        {
            while (source != null && !(source is GridViewRowPresenter) && !(source is DMFListViewItem))
            {
                source = source is Visual || source is Visual3D ? VisualTreeHelper.GetParent(source) : LogicalTreeHelper.GetParent(source);
            }

            if (source is GridViewRowPresenter rowPresenter)
            {
                return rowPresenter.Content as SPFileItem;
            }

            if (source is DMFListViewItem listViewItem)
            {
                return listViewItem.Content as SPFileItem;
            }

            return null;
        }

        /// <summary>
        /// Runs on the main thread before touching the visual tree. The drop target row may be null
        /// for empty space. The format checks run in a fixed order: DMF items, file-system entries,
        /// Outlook items, then raw file data. Data offering several formats is handled by the first
        /// match only, and unsupported data is just logged.
        /// </summary>
        private async void FilesListView_Drop(object sender, DragEventArgs args)
        {
            try
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                var currentDropLocation = VisualFolderSearch((DependencyObject)args.OriginalSource);
                // A drop rejected by BlockTeamsSharedLibraryRootSave shows a message and stops
                // before any format is examined.
                if (await BlockTeamsSharedLibraryRootSave(currentDropLocation))
                {
                    DMFUtilities.DMFMessageBox.ShowOk(Application.Current.Resources["_DMF_CannotSaveToLocation"].ToString(), Forms.MessageBoxIcon.Asterisk);
                    return;
                }

                if (DragDropUtilities.DataFormats.IsSupportedDmsItemFormat(args.Data))
                {
                    // The DMF-to-DMF transfer runs in a UIBackgroundWorker. This call is not
                    // awaited, so the handler returns while the transfer proceeds.
                    UIBackgroundWorker.ExecuteAsync(string.Empty, string.Empty, true, async (worker, e) =>
                    {
                        await HandleFileDropFromDmfAsync(worker, args.Data, currentDropLocation);
                    });
                    return;
                }
                if (DragDropUtilities.DataFormats.IsSupportedFileSystemFormat(args.Data))
                {
                    var uploader = await GetAndInitializeListFileUploaderAsync(currentDropLocation, true);
                    // The file-system branch prepares its uploader with true, while the Outlook
                    // and file-data branches below pass false.
                    await DragDropUtilities.UploadFilesOrFoldersFromSystemAsync(args.Data, uploader, this);
                    return;
                }

                if (DragDropUtilities.DataFormats.IsSupportedOutlookFormat(args.Data))
                {
                    var uploader = await GetAndInitializeListFileUploaderAsync(currentDropLocation, false);
                     // The Outlook upload also receives the current location, which is null when
                     // GetCurrentLocation is not set.
                     await DragDropUtilities.UploadDroppedOutlookFilesAsync(args.Data, uploader, GetCurrentLocation?.Invoke());
                    return;
                }
                if (DragDropUtilities.DataFormats.IsSupportedFileDataFormat(args.Data))
                {
                    var uploader = await GetAndInitializeListFileUploaderAsync(currentDropLocation, false);
                    await DragDropUtilities.UploadDroppedFileDataAsync(args.Data, uploader);
                    return;
                }

                DMFUtilities.Trace.WriteError(
                    $"{nameof(FilesListView_Drop)}. The object(s) dropped on the listview are not compatible with current {Application.Current.Resources["_DMF_BrandNameLong"]} functionality.");
            }
            catch (Exception e)
            {
                // Any failure during the drop is logged and a generic error box is shown instead
                // of letting the async void handler throw.
                DMFUtilities.Trace.WriteError(e);
                DMFUtilities.DMFMessageBox.ShowError();
            }
        }
        #endregion
    }
}
