/*
 * Edits the user's save-on-send rules, which are held as serialized XML in
 * UserOptions.SaveOnSendRules. The constructor deserializes them into an ObservableCollection
 * bound to the list view, and the buttons add, edit, remove and reorder rules in that collection.
 * OK writes the collection back as XML. Column header clicks sort only the view, so every handler
 * that depends on position first calls commitViewOrder to make the shown order the collection
 * order. Cancel closes without writing to the user options.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Collections.ObjectModel;
using System.ComponentModel;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Utilities;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.Outlook.Rules;

namespace RallaVik.DMF.WPFExtensions
{
	public partial class SaveOnSendRulesWindow : ChildWindow
	{
		#region Private Member Variables

		private UserOptions userOptionsObject;
		private string xmlFromReg;
		/// <summary>
		/// Holds the rules as loaded; OK replaces its Rules with the contents of collectionRules
		/// before serializing.
		/// </summary>
		private IWorkflowRules rulesObject;
		private ObservableCollection<IWorkflowRule> collectionRules;

		/// <summary>
		/// _CurSortCol is null when no column sort is applied to the view.
		/// </summary>
		GridViewColumnHeader _CurSortCol = null;
		SortAdorner _CurAdorner = null;
		#endregion

		#region Public Properties
		public string toolTipEnableCheckBox { get; set; }
		public string toolTipButtonUpDown { get; set; }
		public string textBoxRulePriority { get; set; }

		#endregion

		#region Constructors
		/// <summary>
		/// Chained by the UserOptions constructor, so controls and localized text exist before any
		/// rules are loaded.
		/// </summary>
		public SaveOnSendRulesWindow()
		{
			InitializeComponent();
			Utilities.WindowHelper.InitializePlacement(this);
			setLanguageText();
		}

		private void setLanguageText()
		{
			Header1.Content = DMFUtilities.DMFLanguageCentre._Name();
			Header2.Content = DMFUtilities.DMFLanguageCentre._Keywords();
			Header3.Content = DMFUtilities.DMFLanguageCentre._RuleType();
			Header4.Content = DMFUtilities.DMFLanguageCentre._SavePath();
			labelAdd.Content = DMFUtilities.DMFLanguageCentre._Add();
			labelEdit.Content = DMFUtilities.DMFLanguageCentre._Edit();
			labelRemove.Content = DMFUtilities.DMFLanguageCentre._Remove();
			toolTipEnableCheckBox = DMFUtilities.DMFLanguageCentre._SaveOnSendToolTipRuleEnabled();
			toolTipButtonUpDown = DMFUtilities.DMFLanguageCentre._SaveOnSendToolTipMove();
			textBoxRulePriority = DMFUtilities.DMFLanguageCentre._SaveOnSendRuleApplyInOrderShown();
			labelMoveUp.Content = DMFUtilities.DMFLanguageCentre._MoveUp();
			labelMoveDown.Content = DMFUtilities.DMFLanguageCentre._MoveDown();
		}
		public SaveOnSendRulesWindow(UserOptions useroptionobject) : this()
		{
			userOptionsObject = useroptionobject;
			xmlFromReg = userOptionsObject.SaveOnSendRules.Value;
			// An empty stored value means there are no rules yet, so an empty rule set is used
			// instead of deserializing.
			if (userOptionsObject.SaveOnSendRules.Value == "")
			{
				rulesObject = new OutgoingWorkflowRules();
			}
			else
			{
				rulesObject = new OutgoingWorkflowRules();
				rulesObject = rulesObject.DeserializeWorkflowRules(xmlFromReg);
			}

			collectionRules = new ObservableCollection<IWorkflowRule>(rulesObject.Rules);
			listviewSaveOnSendRules.ItemsSource = collectionRules;

			// Pointing each label at its button lets the label's access key give focus to that
			// button.
			labelAdd.Target = buttonAdd;
			labelRemove.Target = buttonRemove;
			labelEdit.Target = buttonEdit;
		}
		#endregion
		#region Methods

		/// <summary>
		/// Clicking the header that is already sorted ascending switches it to descending. Any
		/// other click sorts ascending. This sorts only the view; OK and the move buttons first
		/// make the order shown the order of collectionRules.
		/// </summary>
		void SortClick(object sender, RoutedEventArgs e)
		{
			GridViewColumnHeader column = (sender as GridViewColumnHeader);
			string sortBy = column.Tag as string;

			// Remove arrow from previously sorted header
			if (_CurSortCol != null)
			{
				AdornerLayer.GetAdornerLayer(_CurSortCol).Remove(_CurAdorner);
				listviewSaveOnSendRules.Items.SortDescriptions.Clear();
			}

			ListSortDirection sortDirection = ListSortDirection.Ascending;
			if (_CurSortCol == column && _CurAdorner.Direction == sortDirection)
				sortDirection = ListSortDirection.Descending;

			_CurSortCol = column;
			_CurAdorner = new SortAdorner(_CurSortCol, sortDirection);
			AdornerLayer.GetAdornerLayer(_CurSortCol).Add(_CurAdorner);
			listviewSaveOnSendRules.Items.SortDescriptions.Add(
					  new SortDescription(sortBy, sortDirection));

		}

		/// <summary>
		/// Makes the sorted order shown the list order and clears the column sort.
		/// </summary>
		private void commitViewOrder()
		{
			if (_CurSortCol == null) return;
			// The shown order must be captured before the sort is cleared, because clearing makes
			// the view follow the collection again. Example: collection A,B,C shown as C,A,B. At
			// i=0, C moves from 2 to 0, giving C,A,B, and the later moves leave A and B in place.
			var shown = listviewSaveOnSendRules.Items.Cast<IWorkflowRule>().ToList();
			AdornerLayer.GetAdornerLayer(_CurSortCol).Remove(_CurAdorner);
			listviewSaveOnSendRules.Items.SortDescriptions.Clear();
			_CurSortCol = null;
			for (int i = 0; i < shown.Count; i++)
				collectionRules.Move(collectionRules.IndexOf(shown[i]), i);
		}
		#endregion
		#region Private Methods

		private void buttonAdd_Click(object sender, RoutedEventArgs e)
		{
			OutgoingWorkflowRule workrule = new OutgoingWorkflowRule();
			// The new rule is added only when the editor closes with a true DialogResult;
			// otherwise it is discarded.
			Window win = new SaveOnSendRuleEditWindow(workrule, true);
			WindowHelper.SetDialogOwner(this, win);
			win.ShowDialog();
			if(((bool?)win.DialogResult).GetValueOrDefault())
			{
				collectionRules.Add(workrule);
			}
		}

		private void listviewSaveOnSendRules_KeyDown(object sender, KeyEventArgs e)
		{
			// Delete and Return are tested separately and route to the same handlers as the
			// buttons, including their confirmations and selection checks.
			if (e.Key == Key.Delete)
			{
				buttonRemove_Click(sender, e);
			}
			if (e.Key == Key.Return)
			{
				buttonEdit_Click(sender, e);
			}
		}

		private void buttonRemove_Click(object sender, RoutedEventArgs e)
		{
			int itemSelected = listviewSaveOnSendRules.SelectedItems.Count;
			if (itemSelected > 0)
			{
				if (itemSelected == 1)
				{
					OutgoingWorkflowRule selectedItem = new OutgoingWorkflowRule();
					selectedItem = (OutgoingWorkflowRule)listviewSaveOnSendRules.SelectedItem;
					if ((DMFUtilities.DMFMessageBox.ShowYesNo(DMFUtilities.DMFLanguageCentre._ConfirmRemoveRule(selectedItem.Name)) == System.Windows.Forms.DialogResult.Yes))
					{
						collectionRules.Remove(selectedItem);
					}
				}
				else
				{
					if ((DMFUtilities.DMFMessageBox.ShowYesNo(DMFUtilities.DMFLanguageCentre._ConfirmRemoveRules(itemSelected.ToString())) == System.Windows.Forms.DialogResult.Yes))
					{
						// Selected rules are copied first because removing them from
						// collectionRules also changes SelectedItems, which is being enumerated.
						System.Collections.Generic.List<OutgoingWorkflowRule> selectedItems = new System.Collections.Generic.List<OutgoingWorkflowRule>();
						foreach (OutgoingWorkflowRule rule in listviewSaveOnSendRules.SelectedItems)
						{
							selectedItems.Add(rule);
						}
						foreach (OutgoingWorkflowRule item in selectedItems)
						{
							collectionRules.Remove(item);
						}
					}
				}
			}
			else
			{
				DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidatePleaseSelectARule());
			}
		}

		private void buttonEdit_Click(object sender, RoutedEventArgs e)
		{
			// Exactly one rule must be selected; with none or several, the user is asked to select
			// a rule.
			if (listviewSaveOnSendRules.SelectedItems.Count == 1)
			{

				var selectedRule = (OutgoingWorkflowRule)listviewSaveOnSendRules.SelectedItem;
				if (selectedRule == null)
				{
					DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidatePleaseSelectARule());
				}
				else
				{
					// The rule object in the collection is handed to the editor, and no result is
					// checked afterwards.
					Window win = new SaveOnSendRuleEditWindow(selectedRule, false);
					WindowHelper.SetDialogOwner(this, win);
					win.ShowDialog();
				}
			}
			else
			{
				DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidatePleaseSelectARule());
			}
		}

		private void buttonMoveRuleDown_Click(object sender, RoutedEventArgs e)
		{
			commitViewOrder();
			var rule = listviewSaveOnSendRules.SelectedItem as OutgoingWorkflowRule;
			if (rule == null) return;
			var prio = collectionRules.IndexOf(rule);
			// The last rule is left where it is. Otherwise, inserting two places on and then
			// removing the old slot moves the rule one down: for A,B,C with A at 0, inserting at 2
			// gives A,B,A,C and RemoveAt(0) gives B,A,C.
			if (prio + 1 >= collectionRules.Count) return;
			collectionRules.Insert(prio + 2, rule);
			collectionRules.RemoveAt(prio);
			// Reselects the moved rule so repeated clicks keep moving the same one.
			listviewSaveOnSendRules.SelectedItem = rule;
		}

		private void buttonMoveRuleUp_Click(object sender, RoutedEventArgs e)
		{
			commitViewOrder();
			var rule = listviewSaveOnSendRules.SelectedItem as OutgoingWorkflowRule;
			if (rule == null) return;
			var prio = collectionRules.IndexOf(rule);
			// The first rule stays put. Otherwise, removing at prio and inserting at prio-1 swaps
			// the rule with its predecessor, so moving B in A,B,C gives B,A,C.
			if (prio == 0) return;
			collectionRules.RemoveAt(prio);
			collectionRules.Insert(prio - 1, rule);
			listviewSaveOnSendRules.SelectedItem = rule;
		}

		private void buttonOK_Click(object sender, RoutedEventArgs e)
		{
			// The shown order becomes the saved order, since rules are serialized in collection
			// order.
			commitViewOrder();
			this.rulesObject.Rules = collectionRules.ToList();
			userOptionsObject.SaveOnSendRules.Value = rulesObject.SerializeWorkflowRulesToString(rulesObject);
			Close();
		}

		private void Cancel_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}

		private void listviewSaveOnSendRules_DoubleClick(object sender, RoutedEventArgs e)
		{
			buttonEdit_Click(sender, e);
		}

		private void selectAllOnKeyboardFocus(object sender, EventArgs e)
		{
			((TextBox)sender).SelectAll();
		}

		private void listViewSelectionChanged(object sender, EventArgs e)
		{
			// Edit and Remove are enabled whenever anything is selected; Edit with several rules
			// selected still shows the select-a-rule message.
			if (listviewSaveOnSendRules.SelectedItems.Count > 0)
			{
				this.buttonEdit.IsEnabled = true;
				this.buttonRemove.IsEnabled = true;
			}
			else
			{
				this.buttonEdit.IsEnabled = false;
				this.buttonRemove.IsEnabled = false;
			}

		}
		#endregion

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{

		}
	}
}
