using RallaVik.DMF.WPFExtensions.Interfaces;
using RallaVik.DMF.WPFExtensions.Models;
using System;
using System.Collections;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.Commands;
using System.Windows.Input;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using System.Windows.Data;
using System.Windows.Media;
using System.ServiceModel;
using System.Windows.Threading;
using System.ComponentModel.Composition;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.FileOperations;
using System.IO;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Types;
using System.Threading.Tasks;
using Microsoft.VisualStudio.Threading;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
	public partial class TreeView :
		IRetriable,
		IDMFTreeView
	{
		#region Tree drag and drop handling

		private bool IsValidDrop(object sender, DragEventArgs e)
		{
			// do not allow drop 
			// 1)  if empty item was selected 
			// 2)  or license doesn't support dmf editions
			if (((TreeViewItem)sender).Header == null ||
				 ((TreeViewItem)sender).Header != null &&
				 !IsSelectedItemLicensed(((TreeViewItem)sender).Header as TreeItemVM))
			{
				e.Effects = DragDropEffects.None;
				e.Handled = true;
				return false;
			}

			var format = RallaVik.DMF.WPFExtensions.Utilities.DragDropUtilities.DataFormats;
			var isDmfFormat = format.IsSupportedFormat(e.Data);
			// Only a DMF-owned tree rejects foreign formats; other owners pass every format
			// through to the drop handler.
			if (ActiveTreeOwner == ActiveTreeOwner.DMF && !isDmfFormat)
			{
				e.Effects = DragDropEffects.None;
				e.Handled = true;
				return false;
			}

			return true;
		}

		/// <summary>
		/// async void: any exception must be caught here, since no caller can observe it.
		/// </summary>
		private async void TreeView_Drop(object sender, DragEventArgs e)
		{
			try
			{
				await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
				// An Outlook-owned tree returns without marking the event handled, so other drop
				// handlers can still process it.
				if (ActiveTreeOwner == ActiveTreeOwner.Outlook)
				{
					return;
				}
				e.Handled = true;
				await HandleTreeDropAsync(sender, e);
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError(ex);
			}
		}

		/// <summary>
		/// Handles a file drop event on a tree.
		/// </summary>
		/// <see ref="https://msdn.microsoft.com/en-us/library/windows/desktop/ee872308(v=vs.85).aspx"/>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private async Task HandleTreeDropAsync(object sender, DragEventArgs e)
		{
			try
			{
				DMFApplication.Current.EnsureSynchronizationContext();
				// Effects stays None unless the favourite-move branch sets Move.
				e.Effects = DragDropEffects.None;

				//---------------------
				// Get the target treeItem
				//---------------------
				var senderTreeViewItem = sender as TreeViewItem;
				if (senderTreeViewItem == null) return;
				var droppedOnData = senderTreeViewItem.Header;

				//---------------------
				//Make sure we have a good target folder
				//---------------------
				TreeItemVM droppedOnItem = droppedOnData as TreeItemVM;
				if (droppedOnItem == null) return;

				//---------------------
				// Get the dropped data as DataObject
				//---------------------
				IDataObject droppedData = e.Data;
				if (droppedData == null) return;

				//---------------------
				// Block dropping direct into document library root
				//---------------------
				bool isTeamsSharedLibraryRoot = await BlockTeamsSharedLibraryRootSave(droppedOnItem);
				if (isTeamsSharedLibraryRoot)
				{
					DMFUtilities.DMFMessageBox.ShowOk(System.Windows.Application.Current.Resources["_DMF_CannotSaveToLocation"].ToString(), System.Windows.Forms.MessageBoxIcon.Asterisk);
					return;
				}

				//The source of the drag event was from the SharePoint tree but doesn't have the FileListItem details
				//This is likely moving a FavouritesGroup but, at the time of writing, could be any drag within the tree.
				if (IsSupportedMoveFavDrop(droppedOnItem, droppedData))
				{
					//copy node
					_target = droppedOnItem;
					// Only the target is recorded and Move reported here; nothing in the tree
					// changes yet. _target is read later by addChild.
					e.Effects = DragDropEffects.Move;
					return;
				}

				//---------------------
				// Copy or move dropped items within the tree
				//---------------------
				if (IsSupportedCopyOrMoveDrop(droppedOnItem, droppedData))
				{
					// Abort if more than XX files are dropped
					await HandleCopyOrMoveDropAsync(droppedOnItem, droppedData);
					return;
				}

				//---------------------
				// Upload Dropped Folders and Files
				//---------------------	
				if (IsSupportedFileDrop(droppedOnItem, droppedData))
				{
					await HandleSystemFileOrFolderDropAsync(droppedOnItem, droppedData);
					return;
				}

				//---------------------
				// Retry with Outlook file dragged and dropped on tree
				//---------------------
				if (IsSupportedOutlookDrop(droppedOnItem, droppedData))
				{
					await HandleOutlookDropAsync(droppedOnItem, droppedData);
					return;
				}

				//---------------------
				// Upload dropped file data without a file objects 
				// i.e. Attachments dragged from Outlook Expess
				//---------------------
				if (IsSupportedFileDataDrop(droppedOnItem, droppedData))
				{
					await HandleFileDataDropAsync(droppedOnItem, droppedData);
				}
			}
			catch (Exception ex)
			{
				// log it, but don't stop the world.
				DMFUtilities.Trace.WriteError(ex);
				DMFUtilities.DMFMessageBox.ShowError();
			}
		}

		/// <summary>
		/// Returns false without calling the service for non-list targets or when the setting is
		/// off.
		/// </summary>
		public async Task<bool> BlockTeamsSharedLibraryRootSave(TreeItemVM droppedOnItem)
		{
			var libraryVm = droppedOnItem as ListVM;
			if (libraryVm == null)
			{
				return false;
			}

			var blockSavingToTeamsSharedLibraryRoot = DMFUtilities.DMFSettings.Current.PreventSavingToTeamsSharedLibraryRoot.Value;
			if (!blockSavingToTeamsSharedLibraryRoot)
			{
				return false;
			}

			bool isTeamsSharedLibraryRoot = false;

			await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async proxy =>
			{
				isTeamsSharedLibraryRoot = await proxy.IsLocationTeamsSharedLibraryRoot(
												libraryVm.WebUrl, libraryVm.Path,
												libraryVm.ID,
												libraryVm.Path);
			});

			return isTeamsSharedLibraryRoot;
		}

		private bool IsSupportedMoveFavDrop(TreeItemVM treeItemVm, IDataObject droppedData)
		{
			var supportedModes = new[] { TreeMode.Favourites, TreeMode.AddFavourite };
			if (!IsSupportedTreeDropMode(CurrentMode, supportedModes, treeItemVm))
				return false;

			// The type test is on the drop target, not the dragged data. The data must carry one
			// of the four view-model type-name formats below.
			var draggingFavGroup = treeItemVm is FavouriteGroupVM;
			var favFormats = new[]
			{
				"RallaVik.DMF.WPFExtensions.Models.FavouriteGroupVM",
				"RallaVik.DMF.WPFExtensions.Models.ListVM",
				"RallaVik.DMF.WPFExtensions.Models.FolderVM",
				"RallaVik.DMF.WPFExtensions.Models.WebVM"
			};
			return draggingFavGroup && favFormats.Any(f => droppedData.GetDataPresent(f));
		}

		private bool IsSupportedCopyOrMoveDrop(TreeItemVM treeItemVm, IDataObject droppedData)
		{
			var supportedModes = new[] { TreeMode.Favourites, TreeMode.SharePoint };
			if (!IsSupportedTreeDropMode(CurrentMode, supportedModes, treeItemVm))
				return false;

			return DragDropUtilities.DataFormats.IsSupportedDmsItemFormat(droppedData);
		}

		private static bool IsSupportedTreeDropMode(TreeMode mode, IList<TreeMode> supportedModes, TreeItemVM treeItemVm)
		{
			// The mode must be listed and the target item must accept drops.
			return supportedModes.Any(m => m == mode) && treeItemVm.SupportsDrop;
		}

		private bool IsSupportedFileDropMode(TreeItemVM treeItemVm)
		{
			// Recents accepts uploads but not tree copy/move or favourite moves.
			var supportedModes = new[] { TreeMode.SharePoint, TreeMode.Favourites, TreeMode.Recents };
			return IsSupportedTreeDropMode(CurrentMode, supportedModes, treeItemVm);
		}

		private bool IsSupportedFileDrop(TreeItemVM treeItemVm, IDataObject droppedData)
		{
			if (!IsSupportedFileDropMode(treeItemVm))
				return false;

			return DragDropUtilities.DataFormats.IsSupportedFileSystemFormat(droppedData);
		}

		private bool IsSupportedOutlookDrop(TreeItemVM treeItemVm, IDataObject droppedData)
		{
			if (!IsSupportedFileDropMode(treeItemVm))
				return false;

			return DragDropUtilities.DataFormats.IsSupportedOutlookFormat(droppedData);
		}

		private bool IsSupportedFileDataDrop(TreeItemVM treeItemVm, IDataObject droppedData)
		{
			if (!IsSupportedFileDropMode(treeItemVm))
				return false;

			return DragDropUtilities.DataFormats.IsSupportedFileDataFormat(droppedData);
		}

		private async Task HandleCopyOrMoveDropAsync(
			TreeItemVM treeItemVm,
			IDataObject droppedData)
		{
			try
			{
				var moveMode = RallaVik.DMF.FileOperations.FileCopyMover.MoveModeEnum.move;
				// Ctrl is read when this runs, which is after the awaited Teams-root service call,
				// not when the drag started. Without Ctrl the items are moved.
				if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
				{
					// user is holding ctrl, so just copy
					moveMode = RallaVik.DMF.FileOperations.FileCopyMover.MoveModeEnum.copy;
				}

				var droppedItems = DragDropUtilities.GetListViewItemsFromDataObject(droppedData);
				// Nothing is moved when the count is over the bulk limit.
				if (DMFUtilities.FileUtils.IsMaximumBulkFileCountExceeded(droppedItems.Count))
				{
					return;
				}

				// move items
				await MoveFilesAsync(treeItemVm, droppedItems, moveMode);
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError("Drop action failed. " + ex.ToString());
				DMFUtilities.DMFMessageBox.ShowError();
			}
		}

		private async Task HandleSystemFileOrFolderDropAsync(
			TreeItemVM treeItemVm,
			IDataObject droppedData)
		{
			// A null uploader is passed on unchanged for targets that are neither a list nor a
			// folder.
			var listFileUploader = GetListFileUploader(treeItemVm);
			await DragDropUtilities.UploadFilesOrFoldersFromSystemAsync(droppedData, listFileUploader, this);
			treeItemVm.Select();
		}

		private async Task HandleOutlookDropAsync(
			TreeItemVM treeItemVm,
			IDataObject droppedData)
		{
			var listFileUploader = GetListFileUploader(treeItemVm);
			await DragDropUtilities.UploadDroppedOutlookFilesAsync(droppedData, listFileUploader, treeItemVm);
			treeItemVm.Select();
		}

		private async Task HandleFileDataDropAsync(
			TreeItemVM treeItemVm,
			IDataObject droppedData)
		{
			var listFileUploader = GetListFileUploader(treeItemVm);
			await DragDropUtilities.UploadDroppedFileDataAsync(droppedData, listFileUploader);
			treeItemVm.Select();
		}

		/// <summary>
		/// droppedItems must hold at least one item. The source server comes from the first item
		/// alone, so every item is treated as coming from that item's web app.
		/// </summary>
		public async Task MoveFilesAsync(TreeItemVM treeItemVM, IList<FileListItem> droppedItems, FileCopyMover.MoveModeEnum mode)
		{
			DMFApplication.Current.EnsureSynchronizationContext();

			// A snapshot, so later changes to the caller's list do not affect this move.
			var itemsToMove = droppedItems.ToList();

			await DispatcherUtility.Invoke(async () =>
			{
				var fcm = await FileCopyMover.CreateAsync(treeItemVM,
									  itemsToMove,
									  mode,
									  null,
									  DMFUtilities.ServerCollection.Current[itemsToMove[0].WebAppURL],  // source server
									  DMFUtilities.ServerCollection.Current[treeItemVM.WebAppUrl]);   // destination server

				// The handler is attached before MoveAsync starts, so a completion raised during
				// the move is not missed.
				fcm.CopyMoveCompleted += new FileCopyMover.CopyMoveCompleteEventHandler(Fcm_CopyMoveCompleted);
				await fcm.MoveAsync();
				treeItemVM.Select();
			});
		}

		/// <summary>
		/// The list name is resolved in this order: the folder's ListName, the list's DisplayText,
		/// the parent ListVM's name, then a service lookup by path reading the "name" attribute.
		/// Returns null for targets that are neither a list nor a folder.
		/// </summary>
		private ListFileUploader GetListFileUploader(TreeItemVM treeItemVM)
		{
			ListFileUploader lfu;
			var list = treeItemVM as ListVM;
			if (list != null)
			{
				lfu = new RallaVik.DMF.FileOperations.ListFileUploader(list.Path, list.ListName, list.Server as RallaVik.DMF.ServiceTypes.Server);
			}
			else
			{
				var folder = treeItemVM as FolderVM;
				if (folder != null)
				{
					var listName = folder.Folder?.ListName
										?? folder.List?.DisplayText;
					if (string.IsNullOrWhiteSpace(listName))
					{
						var client = new DMFServiceClient(folder.WebUrl, folder.Server as RallaVik.DMF.ServiceTypes.Server);
						if (folder.TryGetParentListVm(out var listVm))
						{
							listName = listVm.Name;
						}
						else
						{
							listName = client.GetListNameFromURL(folder.Path).FirstChild.Attributes["name"].Value;
						}
					}
					lfu = new RallaVik.DMF.FileOperations.ListFileUploader(folder.Path, listName, folder.Server as RallaVik.DMF.ServiceTypes.Server);
				}
				else
				{
					return null;
				}
			}

			// Every uploader gets the completion handler, which refreshes the tree and then
			// disposes the uploader.
			lfu.DeleteLocalFilesOnComplete();
			lfu.uploadCompleted += new ListFileUploader.UploadCompleteEventHandler(ListUploader_UploadCompleted);

			return lfu;
		}

		private async void Fcm_CopyMoveCompleted(object sender, FileCopyMover.CopyMoveCompleteArgs e)
		{
			try
			{
				// The refresh touches the tree, so it runs on the main thread.
				await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
				await RefreshThisNode();
				RefreshFilelistItems(e.UploadedGuids);
			}

			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError("Refresh failed after a drag and drop move to the DMF treeview - "
																			+ ex.ToString());
			}
		}

		public async void ListUploader_UploadCompleted(object sender, ListFileUploader.UploadCompleteEventArgs e)
		{
			try
			{
				var sourceUploader = sender as ListFileUploader;
				// The sender may not be the uploader itself, so the one carried in the event args
				// is used instead.
				var uploader = sourceUploader ?? e.Lfu;
				if (uploader == null)
				{
					return;
				}

				// New folders need the whole node reloaded. Otherwise only the uploaded items are
				// refreshed in the file list.
				if (uploader.NewFoldersCreated)
				{
					await RefreshThisNode();
				}
				else if (uploader.UploadedGuids != null && uploader.UploadedGuids.Any())
				{
					RefreshFilelistItems(uploader.UploadedGuids.ToList());
				}

				uploader.Dispose();

			}

			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError(string.Format(
					 "Refresh failed after a drag and drop upload to the DMF treeview - {0}", ex));
			}
		}

		private void RefreshFilelistItems(IEnumerable<Guid> uploadedGuids)
		{
			if (uploadedGuids != null)
			{
				// The uploaded IDs travel as the routed event's source.
				var ev = new RoutedEventArgs(RefreshFilelist, uploadedGuids);
				this.RaiseEvent(ev);
			}
		}

		/// <summary>
		/// Despite the copy, this is a move. A serialized copy goes into _target, the original is
		/// removed from the group in _sourcesParentTreeItem, and only then are favourites saved,
		/// published and synced. _sourcesParentTreeItem must hold a FavouriteGroupVM header.
		/// </summary>
		private void CopyItem(TreeItemVM sourceItem, TreeItemVM targetItem)
		{
			DMFUtilities.DMFLanguageCentre._FavoriteMoveCheck();
			if ((sourceItem as FavouriteGroupVM) != null)
			{
				DMFUtilities.DMFLanguageCentre._MoveFavouritesGroup();
			}
			// Nothing changes unless the user answers Yes.
			if (System.Windows.MessageBox.Show(DMFUtilities.DMFLanguageCentre._FavoriteMoveCheck(), "", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
			{
				// copy 
				try
				{
					addChild(sourceItem, targetItem);
					TreeItemVM sourceToRemove = sourceItem;
					((FavouriteGroupVM)_sourcesParentTreeItem.Header).Children.Remove(sourceToRemove);
					_sourceTreeItem = null;
					_sourcesParentTreeItem = null;
					LocalServiceClient.LocalServiceNoCallback.RunOnChannel
									 (proxy => proxy.UpdateFavorites((FavouriteRootVM)this.DataContext, false));
					LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.OnPublishFavouriteUpdates());
					RallaVik.DMF.WPFExtensions.Utilities.FavouriteUtils.SyncOutlookMapiFavorites();
				}
				catch (Exception ex)
				{
					DMFUtilities.Trace.WriteError("Could not move Favorite. " + ex.ToString());
				}
			}
		}

		public void addChild(TreeItemVM sourceItem, TreeItemVM targetItem)
		{
			((FavouriteGroupVM)this._target).Children.Add((TreeItemVM)DMFUtilities.Serializer.CopyObject(sourceItem));
		}

		/// <summary>
		/// Returns the nearest ancestor of the given type. The child itself is never returned; null
		/// when child is null or no ancestor matches.
		/// </summary>
		private static TObject FindVisualParent<TObject>(UIElement child) where TObject : UIElement
		{
			if (child == null) return null;

			var parentAsUiElement = VisualTreeHelper.GetParent(child) as UIElement;

			while (parentAsUiElement != null)
			{
				var objParent = parentAsUiElement as TObject;
				if (objParent != null)
					return objParent;

				parentAsUiElement = VisualTreeHelper.GetParent(parentAsUiElement) as UIElement;
			}

			return null;
		}

		/// <summary>
		/// Returns null, after logging, when the parent is missing or its header is not a
		/// FavouriteGroupVM.
		/// </summary>
		private static FavouriteGroupVM TryGetParentNode(TreeItemVM treeItemVM)
		{
			try
			{
				return (FavouriteGroupVM)(TreeUtils.TryFindParent<TreeViewItem>(treeItemVM.currentTreeItem).Header);
			}
			catch (Exception e)
			{
				DMFUtilities.Trace.WriteError("Failed to get parent node for tree node with name: '" + treeItemVM.Name + "': " + e);
				return null;
			}
		}
		#endregion

		/// <summary>
		/// Sets right click item if a right mouse button is used on the specified node
		/// and RightClick flag property, otherwise clears the right click item
		/// and RightClick flag property
		/// </summary>
		private void SetRightClickItemFromMouseEvent(TreeItemVM item, MouseButtonEventArgs e)
		{
			// Any button other than right, or a null item, clears the right-click state.
			if (item == null ||
				 e.ChangedButton != MouseButton.Right)
			{
				ClearRightClickItem();
			}
			else
			{
				SetRightClickAndItem(item, true);
			}
		}

		/// <summary>
		/// Asynchronously clears right click item by first switching to the main thread
		/// </summary>
		/// <returns></returns>
		public async Task ClearRightClickItemAsync()
		{
			await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
			ClearRightClickItem();
		}

		/// <summary>
		/// Clears right click item and RightClick flag property
		/// </summary>
		public void ClearRightClickItem()
		{
			SetRightClickAndItem(null, false);
		}

		/// <summary>
		/// Sets right click item and RightClick flag property
		/// </summary>
		/// <param name="item"></param>
		/// <param name="rightClick"></param>
		private void SetRightClickAndItem(TreeItemVM item, bool rightClick)
		{
			RightClick = rightClick;
			RightClickTargetTreeItem = item;

			if (TreeViewContextMenu == null ||
				 item == null)
			{
				return;
			}

			// If tag is set to same item, then clear it first
			// to ensure menu opening event fires when right 
			// clicking in tree, closing menu, and right clicking
			// on same node again
			if (TreeViewContextMenu.Tag == item)
			{
				TreeViewContextMenu.Tag = null;
			}
			TreeViewContextMenu.Tag = item;
		}

		/// <summary>
		/// Attempts to get the Right Click Item from the right clicked treeviewitem otherwise
		/// attempts to get the Right Click Item from the selected treeview item, if the Right Click Item
		/// is still null returns false.
		/// </summary>
		/// <param name="item">The Right Click Item, may be null</param>
		/// <returns>True if RightClickTargetTreeItem is not null, otherwise false.</returns>
		public bool TryGetRightClickItem(out TreeItemVM item)
		{
			// Falls back to the selected item. The warning is logged only when a right click was
			// flagged but no target was recorded.
			if (RightClickTargetTreeItem != null)
			{
				item = RightClickTargetTreeItem;
				return true;
			}
			else if (this.RightClick)
			{
				DMFUtilities.Trace.WriteWarning("RightClickTargetTreeItem is null. Attempting to get Right Click Item from treeview selected item.");
			}

			if (SelectedItem is TreeItemVM treeItem)
			{
				item = treeItem;
				return true;
			}
			else
			{
				item = null;
				return false;
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Saving runs first because it reads DataContext, which is set to null further down. The
		/// _disposing flag makes a second call return at once, before any save or unsubscribe.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			try
			{
				// Reentrancy quard
				if (_disposing)
					return;

				_disposing = true;

				// Tell the local service to save the tree configurations
				if (CurrentMode == TreeMode.Recents)
				{
					Models.RecentRootVM recentTree = this.DataContext as Models.RecentRootVM;
					// recentTree is null when DataContext is not a RecentRootVM.
					LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.SaveRecentTree(recentTree));
				}
				else if (CurrentMode == TreeMode.SharePoint)
				{
					LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.SaveSharePointTree(serverVM, true, true));
				}
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError("Exception in saving TreeView on dispose. " + ex.ToString());
			}

			// Clean Up Background Worker
			if (CacheWorker != null)
			{
				// Handlers are detached before Dispose so the worker no longer references this
				// control.
				CacheWorker.DoWork -= CacheWorker_DoWork;
				CacheWorker.RunWorkerCompleted -= CacheWorker_RunWorkerCompleted;
				CacheWorker.Dispose();
				CacheWorker = null;
			}

			ClearRightClickItem();
			SelectedTreeViewItem = null;
			if (miveRenTreeView != null)
			{
				miveRenTreeView.Loaded -= miveRenTreeView_Loaded;
				miveRenTreeView.LayoutUpdated -= miveRenTreeView_LayoutUpdated;
				miveRenTreeView.PreviewMouseDown -= miveRenTreeView_PreviewMouseDown;
				miveRenTreeView.MouseDown -= TreeView_MouseDown;
				miveRenTreeView.MouseUp -= TreeView_MouseUp;
				miveRenTreeView.PreviewKeyDown -= MvTreeView_PreviewKeyDown;
				miveRenTreeView.KeyUp -= MvTreeView_KeyUp;
				miveRenTreeView.RequestBringIntoView -= miveRenTreeView_RequestBringIntoView;
				TreeGrid.DragOver -= TreeGrid_DragOver;
			}
			if (TreeGrid != null)
			{
				TreeGrid.DragOver -= TreeView_DragOver;
			}

			// Turn off service event handlers
			ServiceEvents.LocalService.FavoritesUpdated -= OnFavoritesUpdated;
			ServiceEvents.LocalService.RecentSearchAdded -= OnRecentSearchAdded;
			ServiceEvents.LocalService.RecentLocationAdded -= OnRecentLocationAdded;
			ServiceEvents.LocalService.RecentLocationDeleted -= OnRecentLocationDeleted;
			ServiceEvents.LocalService.RecentSearchDeleted -= OnRecentSearchDeleted;
			ServiceEvents.LocalService.CommandExecuted -= OnCommandExecuted;
			ServiceEvents.RegistryService.ServersUpdated -= OnServersUpdated;
			ServiceEvents.RegistryService.UserOptionsChanged -= OnUserOptionsChanged;

			this.CommandBindings?.Clear();

			var serversVm = this.DataContext as ServersVM;
			if (serversVm != null)
			{
				if (serversVm.WebApps != null)
				{
					// WebApps are disposed and cleared before DataContext is dropped, and only
					// when the context is a ServersVM.
					foreach (WebAppVM webApp in serversVm.WebApps)
					{
						if (webApp != null)
						{
							webApp.Dispose();
						}
					}

					serversVm.WebApps.Clear();
				}
			}

			this.DataContext = null;

			// Remove context menu event handlers
			this.ContextMenuOpening -= TreeView_ContextMenuOpening;
			this.ContextMenuClosing -= TreeView_ContextMenuClosing;

			TreeViewContextMenu?.Dispose();

			// Fixes memory leak where every item created in the data tree are tracked individually by
			// binding. WPF seems to maintain a bi-directional link between every item created in the 
			// data template and the individual binding that WPF manages internally, which means 
			// every item keeps the main data object alive long after ref counting would have otherwise 
			// freed it. Clearing out the data tree binding allows the ItemsPanel and ItemsSource
			// to be bound again when new data is passed.
			if (miveRenTreeView != null)
			{
				miveRenTreeView.ItemsPanel = null;
				ItemsControlExtensions.DetachAndClearItems(miveRenTreeView);
				BindingOperations.ClearAllBindings(this);
				BindingOperations.ClearAllBindings(miveRenTreeView);
			}

			this.ClearValue(TreeView.SelectedItemsFilterDescriptionProp);
			this.ClearValue(TreeView.RightClickTargetTreeItemProperty);
		}

		/// <summary>
		/// Not supported because SPTreeView does
		/// not wrap backend operations that call remote
		/// services
		/// </summary>
		public void Retry()
		{
			// Always throws; this tree has no operation to retry.
			throw new NotSupportedException();
		}

		/// <summary>
		/// This method will execute the void method parameter.
		/// SPTreeView never retries the method, instead it just
		/// makes the call on the object that was wrapped by the method.
		/// </summary>
		/// <param name="VoidExecutioner"></param>
		public void Retry(Action VoidExecutioner)
		{
			// Runs the action once with no retry; its exceptions reach the caller.
			VoidExecutioner.Invoke();
		}

		async void IDMFTreeView.RefreshSelectedItem()
		{
			await RefreshThisNode();
		}

		Extensibility.TreeModes IDMFTreeView.Mode
		{
			get
			{
				// This cast relies on Extensibility.TreeModes and TreeMode keeping the same
				// underlying values; SetMode below casts the other way.
				return (Extensibility.TreeModes)CurrentMode;
			}
		}

		void IDMFTreeView.SetMode(Extensibility.TreeModes mode, string navigateLocation)
		{
			// Passes false as the third argument on every call made through the interface.
			SetMode((TreeMode)mode, navigateLocation, false);
		}

		System.Windows.Controls.TreeView IDMFTreeView.TreeView
		{
			get
			{
				return this.miveRenTreeView;
			}
		}

		private void TreeViewContextMenu_OnOpened(object sender, RoutedEventArgs e)
		{
			// Highlighting set here is cleared in OnClosed. Both read RightClickTargetTreeItem, so
			// it should not change while the menu is open.
			if (RightClickTargetTreeItem != null)
			{
				RightClickTargetTreeItem.ShowRightClickHighlighting = true;
			}
			MenuItemUtility.SetSeparatorVisibilities(sender as ContextMenu);
		}

		private void TreeViewContextMenu_OnClosed(object sender, RoutedEventArgs e)
		{
			if (RightClickTargetTreeItem != null)
			{
				RightClickTargetTreeItem.ShowRightClickHighlighting = false;
			}
		}

		/// <summary>
		/// Only an IFolderVMContainer selection gets the new URL and a tree save; any other
		/// selection leaves everything unchanged.
		/// </summary>
		public void HandleFolderUrlChanged(string fromUrl, string toUrl)
		{
			try
			{
				// Notify IFolderVMContainer objects passing in old and new URLs so they can update their display as needed.
				if (SelectedItem is IFolderVMContainer folderVmContainer)
				{
					folderVmContainer.HandleFolderUrlChange(fromUrl, toUrl);
				}
				else
				{
					return;
				}

				SaveTree();
			}
			catch (Exception ex)
			{
				DMFUtilities.Trace.WriteError(ex);
			}

		}
	}
}
