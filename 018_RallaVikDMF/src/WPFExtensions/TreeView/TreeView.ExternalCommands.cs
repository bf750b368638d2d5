namespace RallaVik.DMF.WPFExtensions.TreeView;

using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;

using RallaVik.DMF.Extensibility.Commands;
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;

/// <summary>
/// Plug-in tree commands (IExternalTreeCommandDefinition exports): those the node's type and the
/// tree's mode allow are added to the context menu each time it opens. The menu items target
/// the tree, so the plug-in's CommandCanExecute / CommandExecuted get this IDMFTreeView as
/// args.Source.
/// </summary>
public partial class TreeView
{
    private readonly List<CommandBinding> _externalCommandBindings = new List<CommandBinding>();
    private bool _externalCommandsImported;

    [ImportMany]
    private IEnumerable<Lazy<IExternalTreeCommandDefinition, IDictionary<string, object>>>? ExternalTreeCommands { get; set; }

    private IEnumerable<IExternalTreeCommandDefinition> SupportedExternalTreeCommands =>
        ExternalTreeCommands == null
            ? Enumerable.Empty<IExternalTreeCommandDefinition>()
            : ExtensibilityUtility.GetSupportedImports<IExternalTreeCommandDefinition>(ExternalTreeCommands);

    private void AddExternalTreeCommands(TreeItemVM item)
    {
        if (!_externalCommandsImported)
        {
            ExtensibilityUtility.SatisfyImportsOnce(this);
            _externalCommandsImported = true;
        }

        foreach (var menuItem in TreeViewContextMenu.Items.OfType<MenuItem>().Where(m => m.Tag is IExternalTreeCommandDefinition).ToList())
        {
            TreeViewContextMenu.Items.Remove(menuItem);
        }

        foreach (var binding in _externalCommandBindings)
        {
            CommandBindings.Remove(binding);
        }

        _externalCommandBindings.Clear();

        foreach (var definition in SupportedExternalTreeCommands)
        {
            var menuItem = CreateExternalMenuItem(definition, item);
            if (menuItem != null)
            {
                InsertExternalMenuItem(definition, menuItem);
            }
        }
    }

    /// <summary>Null when neither the definition's command nor any of its children is offered for the node.</summary>
    private MenuItem? CreateExternalMenuItem(IExternalTreeCommandDefinition definition, TreeItemVM item)
    {
        var children = (definition.Children ?? Enumerable.Empty<IExternalTreeCommandDefinition>())
            .Select(child => CreateExternalMenuItem(child, item))
            .Where(child => child != null)
            .ToList();

        var command = definition.Command;
        var shown = command != null && ExternalTreeCommandRule.IsShownFor(command.AvailableInModes, command.SupportedItemTypes, CurrentMode, item.BaseItemType);
        if (!shown && !children.Any())
        {
            return null;
        }

        var menuItem = new MenuItem { Tag = definition, Header = command?.Text, Icon = definition.Icon };
        if (shown && children.Count == 0)
        {
            menuItem.Command = command;
            menuItem.CommandTarget = this;
            var binding = new CommandBinding(command, definition.CommandExecuted, definition.CommandCanExecute);
            CommandBindings.Add(binding);
            _externalCommandBindings.Add(binding);
        }

        foreach (var child in children)
        {
            menuItem.Items.Add(child);
        }

        return menuItem;
    }

    /// <summary>Placed before or after the built-in item named by InsertAt (or InsertBefore); at the end otherwise.</summary>
    private void InsertExternalMenuItem(IExternalTreeCommandDefinition definition, MenuItem menuItem)
    {
        var anchorName = !string.IsNullOrEmpty(definition.InsertAt) ? definition.InsertAt : definition.InsertBefore;
        var anchor = TreeViewContextMenu.Items.OfType<MenuItem>()
            .FirstOrDefault(m => !string.IsNullOrEmpty(anchorName) && (m.Name == "Menu" + anchorName || (m.Command as RoutedCommand)?.Name == anchorName));
        if (anchor == null)
        {
            TreeViewContextMenu.Items.Add(menuItem);
            return;
        }

        var index = TreeViewContextMenu.Items.IndexOf(anchor);
        var after = !string.IsNullOrEmpty(definition.InsertAt) && definition.InsertPosition == Extensibility.InsertPosition.After;
        TreeViewContextMenu.Items.Insert(after ? index + 1 : index, menuItem);
    }
}
