using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Windows;

namespace RallaVik.DMF.WPFExtensions.Models
{
    public enum FavouriteOperation
    {
        Add,
        Move,
        Rename,
        CreateGroup
    }

    /// <summary>
    /// Dialog that adds a location to the favourites, moves or renames a favourite, or creates a
    /// group: the name, and (to add, move or create) the group to put it in. OK applies the change
    /// through the local service.
    /// </summary>
    public class AddFavourite : ChildWindow, IDisposable
    {
        private readonly TreeItemVM _item;
        private readonly TextBox _nameBox;
        private readonly System.Windows.Controls.TreeView _groups;
        private FavouriteRootVM _root;

        public AddFavourite(TreeItemVM item)
        {
            _item = item;
            Title = DMFApplication.Current.GetStringResource("_DMF_BrandNameLong");
            SizeToContent = SizeToContent.WidthAndHeight;
            _nameBox = new TextBox { Text = item.Name, MinWidth = 300, Margin = new Thickness(8) };
            _groups = new System.Windows.Controls.TreeView { Height = 250, Margin = new Thickness(8) };
            var ok = new Button { Content = DMFApplication.Current.GetStringResource("_DMF_OK"), IsDefault = true, MinWidth = 75, Margin = new Thickness(4) };
            var cancel = new Button { Content = DMFApplication.Current.GetStringResource("_DMF_Cancel"), IsCancel = true, MinWidth = 75, Margin = new Thickness(4) };
            ok.Click += async (s, e) => await ApplyAsync();
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            buttons.Children.Add(ok);
            buttons.Children.Add(cancel);
            var panel = new StackPanel();
            panel.Children.Add(_nameBox);
            panel.Children.Add(_groups);
            panel.Children.Add(buttons);
            Content = panel;
            Loaded += (s, e) => LoadGroups();
        }

        public FavouriteOperation FavouriteOperation { get; set; }

        /// <summary>The group to put the item in; when null the user picks it (the top group by default).</summary>
        public TreeItemVM TargetGroup { get; set; }

        private void LoadGroups()
        {
            _groups.Visibility = FavouriteOperation == FavouriteOperation.Rename ? Visibility.Collapsed : Visibility.Visible;
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => _root = proxy.GetFavorites(false));
            _root ??= new FavouriteRootVM();
            _groups.ItemsSource = new[] { _root };
            _groups.ItemTemplate = new HierarchicalDataTemplate(typeof(TreeItemVM))
            {
                ItemsSource = new System.Windows.Data.Binding(nameof(TreeItemVM.Children)),
                VisualTree = new FrameworkElementFactory(typeof(TextBlock)) { }
            };
            _groups.ItemTemplate.VisualTree.SetBinding(TextBlock.TextProperty, new System.Windows.Data.Binding(nameof(TreeItemVM.Name)));
        }

        private async System.Threading.Tasks.Task ApplyAsync()
        {
            var name = _nameBox.Text?.Trim();
            if (string.IsNullOrEmpty(name))
            {
                return;
            }

            var group = TargetGroup ?? _groups.SelectedItem as TreeItemVM ?? _root;
            if (group is not FavouriteGroupVM && group is not FavouriteRootVM)
            {
                group = _root;
            }

            var done = false;
            await LocalServiceClient.LocalServiceNoCallback.RunOnChannelAsync(async proxy =>
            {
                switch (FavouriteOperation)
                {
                    case FavouriteOperation.Rename:
                        var (member, parentGroup) = FavouriteGroupVM.GetFavoriteAndGroupFromNode(_item);
                        done = await proxy.RenameFavoriteItemOrGroupAsync(parentGroup ?? (TreeItemVM)_root, member ?? _item, name);
                        break;
                    case FavouriteOperation.Move:
                        var (moved, oldGroup) = FavouriteGroupVM.GetFavoriteAndGroupFromNode(_item);
                        done = await proxy.RemoveFavoriteItemOrGroupAsync(oldGroup ?? (TreeItemVM)_root, moved ?? _item)
                               && await proxy.AddFavoriteItemOrGroupAsync(group, moved ?? _item);
                        break;
                    default:
                        var toAdd = FavouriteOperation == FavouriteOperation.CreateGroup ? new FavouriteGroupVM(name, false) : (TreeItemVM)_item.Clone();
                        toAdd.Name = name;
                        toAdd.ID = toAdd.ID == Guid.Empty ? Guid.NewGuid() : toAdd.ID;
                        done = await proxy.AddFavoriteItemOrGroupAsync(group, toAdd);
                        break;
                }
            });

            if (done)
            {
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.OnPublishFavouriteUpdates());
            }

            DialogResult = done;
        }

        public void Dispose()
        {
            _groups.ItemsSource = null;
        }
    }
}
