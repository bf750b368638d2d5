/*
 * Lets the user maintain the outgoing save-on-send rules, which the user options store as one
 * serialized string. The options constructor deserializes that string and copies the rules into an
 * ObservableCollection that the list view is bound to. The add, edit, remove and move handlers
 * change that collection or the rule objects in it; add and edit open SaveOnSendRuleEditWindow as
 * a modal dialog. Clicking a column header sorts only the view, so the move handlers and OK first
 * call commitViewOrder to copy the shown order into the collection. OK writes the collection back
 * through the rules object into the options, while Cancel just closes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls.Primitives;

using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Collections.ObjectModel;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.WPFExtensions.Utilities;
using System.Windows.Markup;
using System.Runtime.CompilerServices;
using DMFUtilities;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for RulesWindow.xaml
    /// </summary>
    public partial class RulesWindow : Windows.ChildWindow
    {
        /// <summary>
        /// Its SaveOnSendRules value is read in the options constructor and overwritten on OK.
        /// </summary>
        private UserOptions userOptionsObject;
        /// <summary>
        /// Serialized rules text as read from the options; it is used only for deserializing.
        /// </summary>
        private string xmlFromReg;
        /// <summary>
        /// Rules container; on OK its Rules list is replaced from collectionRules and it serializes
        /// itself.
        /// </summary>
        private IWorkflowRules rulesObject;
        /// <summary>
        /// Holds the real rule order; because the list view is bound to it, inserts, removes and
        /// moves show at once.
        /// </summary>
        ObservableCollection<IWorkflowRule> collectionRules;

        /// <summary>
        /// Header that currently sorts the view, or null when the view is in collection order;
        /// _CurAdorner is the arrow drawn on it and is only meaningful while _CurSortCol is set.
        /// </summary>
        System.Windows.Controls.GridViewColumnHeader _CurSortCol;
        SortAdorner _CurAdorner;


        /// <summary>
        /// Gets or sets the enable check box box tool tip.
        /// </summary>
        public string toolTipEnableCheckBox { get; set; }


        /// <summary>
        /// Gets or sets the text button up down.
        /// </summary>
        public string toolTipButtonUpDown { get; set; }

        /// <summary>
        /// Gets or sets the rule priority textbox.
        /// </summary>
        public string textBoxRulePriority { get; set; }


        #region MethodsPrivate
        /// <summary>
        /// Sets the control text according to the language chosen by the user
        /// </summary>
        private void setLanguageText()
        {
            Header1.Content = DMFLanguageCentre._Name();
            Header4.Content = DMFLanguageCentre._SavePath();
            labelAdd.Content = DMFLanguageCentre._Add();
            labelEdit.Content = DMFLanguageCentre._Edit();
            labelRemove.Content = DMFLanguageCentre._Remove();
            this.toolTipEnableCheckBox = DMFLanguageCentre._SaveOnSendToolTipRuleEnabled();
            this.toolTipButtonUpDown = DMFLanguageCentre._SaveOnSendToolTipMove();
            this.textBoxRulePriority = DMFLanguageCentre._SaveOnSendRuleApplyInOrderShown();
            buttonOK.Content = DMFLanguageCentre.P80_OKAccept();
            Cancel.Content = DMFLanguageCentre.P81_Cancel();
            labelMoveUp.Content = DMFLanguageCentre._MoveUp();
            labelMoveDown.Content = DMFLanguageCentre._MoveDown();
            this.Title = DMFLanguageCentre._SentEmailRules();
        }

        /// <summary>
        /// Makes the sorted order shown the list order and clears the column sort.
        /// </summary>
        private void commitViewOrder()
        {
            // Nothing needs committing when no column sort is active.
            if (_CurSortCol == null) return;
            // Take a snapshot of the sorted view before clearing the sort descriptions, because
            // clearing them returns Items to collection order.
            List<IWorkflowRule> shown = listviewDMFWorkflowRules.Items.Cast<IWorkflowRule>().ToList();
            AdornerLayer.GetAdornerLayer(_CurSortCol).Remove(_CurAdorner);
            listviewDMFWorkflowRules.Items.SortDescriptions.Clear();
            _CurSortCol = null;
            // Moves each shown item to its shown position, so after step i positions 0..i match
            // the view; for example, a view of [C,A,B] over [A,B,C] gives Move(2,0) → [C,A,B],
            // after which A and B are already in place.
            for (int i = 0; i < shown.Count; i++)
                collectionRules.Move(collectionRules.IndexOf(shown[i]), i);
        }

        #endregion
        /// <summary>
        /// Builds only the UI; the list stays unbound until the options constructor, which chains
        /// to this one first, sets ItemsSource.
        /// </summary>
        public RulesWindow()
        {
            InitializeComponent();
            RallaVik.DMF.WPFExtensions.Utilities.WindowHelper.InitializePlacement(this);
            setLanguageText();
        }
        public RulesWindow(UserOptions useroptions)
            : this()
        {
            userOptionsObject = useroptions;
            xmlFromReg = userOptionsObject.SaveOnSendRules.Value;
            // An empty stored value means no rules yet, so the code starts from a new container
            // instead of deserializing.
            if (userOptionsObject.SaveOnSendRules.Value == "") //no rules set 
            {

                rulesObject = new OutgoingWorkflowRules();

            }
            else //we have some rules.
            {
                rulesObject = new OutgoingWorkflowRules();
                // Deserialization runs on a new instance, and its return value becomes the rules
                // object.
                rulesObject = rulesObject.DeserializeWorkflowRules(xmlFromReg);
            }

            // Copies the rules into an ObservableCollection so the list view tracks changes;
            // rulesObject.Rules itself stays as it is until OK.
            collectionRules = new ObservableCollection<IWorkflowRule>(rulesObject.Rules);
            listviewDMFWorkflowRules.ItemsSource = collectionRules;

            // Each label's access key moves focus to its button.
            labelAdd.Target = buttonAdd;
            labelRemove.Target = buttonRemove;
            labelEdit.Target = buttonEdit;

        }

        #region EventHandlers

        private void SortClick(object sender, RoutedEventArgs e)
        {
            // The header's Tag carries the property path to sort by.
            System.Windows.Controls.GridViewColumnHeader column = (sender as System.Windows.Controls.GridViewColumnHeader);
            string sortBy = column.Tag as string;
            // Drops any previous sort and arrow so that only one column sorts at a time.
            if (_CurSortCol != null)
            {
                AdornerLayer.GetAdornerLayer(_CurSortCol).Remove(_CurAdorner);
                listviewDMFWorkflowRules.Items.SortDescriptions.Clear();
            }

            // Clicking the same column while its arrow points ascending switches to descending;
            // any other click, including one on a different column, sorts ascending.
            ListSortDirection newDir = ListSortDirection.Ascending;
            if (_CurSortCol == column && _CurAdorner.Direction == newDir)
                newDir = ListSortDirection.Descending;

            _CurSortCol = column;
            _CurAdorner = new SortAdorner(_CurSortCol, newDir);
            AdornerLayer.GetAdornerLayer(_CurSortCol).Add(_CurAdorner);
            // Only the view is sorted; collectionRules keeps its order until commitViewOrder.
            listviewDMFWorkflowRules.Items.SortDescriptions.Add(new SortDescription(sortBy, newDir));
        }




        private void buttonAdd_Click(object sender, RoutedEventArgs e)
        {
            IWorkflowRule newRule = new OutgoingWorkflowRule();
            newRule.RuleEnabled = true;
            // Passing true unlocks the rule-type combo, which RulesWindow does only when adding.
            Window child = new SaveOnSendRuleEditWindow((OutgoingWorkflowRule)newRule, true);
            WindowHelper.SetDialogOwner(this, child);
            child.ShowDialog();
            bool? result = child.DialogResult;
            // The new rule is appended only when the dialog returns true; a null or false result
            // discards it.
            if (result == true)
            {
                collectionRules.Add(newRule);
            }
        }
        private void listviewDMFWorkflowRules_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Delete and Return reuse the remove and edit handlers, passing the key event as the
            // routed args.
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
            // There are three cases: with nothing selected a warning is shown, with one selected
            // the user is asked by rule name, and with several selected by count.
            int itemsSelectedCount = listviewDMFWorkflowRules.SelectedItems.Count;
            if (itemsSelectedCount <= 0)
            {
                //No item from listview is selected. Show a 'Please Select' message and return

                DMFMessageBox.ShowMessage(DMFLanguageCentre._ValidatePleaseSelectARule());
                return;
            }
            else if (itemsSelectedCount == 1) //1 thing is selected
            {
                IWorkflowRule selectedRule = (IWorkflowRule)listviewDMFWorkflowRules.SelectedItem;
                if (DMFMessageBox.ShowYesNo(DMFLanguageCentre._ConfirmRemoveRule(selectedRule.Name)) == System.Windows.Forms.DialogResult.Yes)
                {
                    collectionRules.Remove(selectedRule);
                }
            }
            else //Multiple things are selected
            {
                if (DMFMessageBox.ShowYesNo(DMFLanguageCentre._ConfirmRemoveRules(itemsSelectedCount.ToString())) == System.Windows.Forms.DialogResult.Yes)
                {
                    List<IWorkflowRule> selectedRules = new List<IWorkflowRule>();
                    //Need to move into another place, since enumeration expects no changes in collection during the iteration
                    foreach (IWorkflowRule selectedRule in listviewDMFWorkflowRules.SelectedItems)
                    {
                        selectedRules.Add(selectedRule);

                    }
                    // Removing a rule also drops it from SelectedItems, which is why the loop runs
                    // over the copy.
                    foreach (IWorkflowRule rule in selectedRules)
                    {
                        collectionRules.Remove(rule);
                    }
                }
            }
        }
        private void buttonEdit_Click(object sender, RoutedEventArgs e)
        {
            // Exactly one selected rule is required; a multiple selection gets the same prompt as
            // an empty one.
            if (listviewDMFWorkflowRules.SelectedItems.Count != 1)
            {
                DMFMessageBox.ShowMessage(DMFLanguageCentre._ValidatePleaseSelectARule());
                return;
            }
            IWorkflowRule selectedRule = (IWorkflowRule)listviewDMFWorkflowRules.SelectedItem;
            if (selectedRule == null)
            {
                DMFMessageBox.ShowMessage(DMFLanguageCentre._ValidatePleaseSelectARule());
                return;
            }
            // Passing false locks the rule type. On OK the dialog updates this rule object, which
            // is already in collectionRules.
            Window child = new SaveOnSendRuleEditWindow((OutgoingWorkflowRule)selectedRule, false);
            WindowHelper.SetDialogOwner(this, child);
            child.ShowDialog();
            // The result is read but not used, because an accepted edit has already changed the
            // rule in place.
            bool? result = child.DialogResult;
        }


        private void buttonMoveRuleDown_Click(object sender, RoutedEventArgs e)
        {
            // Commits any column sort first so the index below matches what the user sees.
            commitViewOrder();
            IWorkflowRule selectedRule = listviewDMFWorkflowRules.SelectedItem as IWorkflowRule;
            if (selectedRule == null) return;
            int index = collectionRules.IndexOf(selectedRule);

            // The last rule cannot move down.
            if (index + 1 >= collectionRules.Count)
                return;

            // The rule is inserted two slots down before the original is removed; for example,
            // index 1 in [A,B,C] gives [A,B,C,B] after the insert and [A,C,B] after RemoveAt(1).
            this.collectionRules.Insert(index + 2, selectedRule);
            this.collectionRules.RemoveAt(index);
            // Selects the moved rule again so that repeated clicks keep moving the same rule.
            listviewDMFWorkflowRules.SelectedItem = selectedRule;

        }

        private void buttonMoveRuleUp_Click(object sender, RoutedEventArgs e)
        {
            commitViewOrder();
            IWorkflowRule selectedRule = listviewDMFWorkflowRules.SelectedItem as IWorkflowRule;
            if (selectedRule == null) return;
            int index = collectionRules.IndexOf(selectedRule);

            // The first rule cannot move up.
            if (index == 0) return;

            // The rule is removed and then inserted one slot earlier; for example, index 2 in
            // [A,B,C] gives [A,B] and then [A,C,B].
            this.collectionRules.RemoveAt(index);
            this.collectionRules.Insert(index - 1, selectedRule);

            listviewDMFWorkflowRules.SelectedItem = selectedRule;

        }


        private void buttonOK_Click(object sender, RoutedEventArgs e)
        {
            // Commits the sort so that the saved order matches the shown order.
            commitViewOrder();
            this.rulesObject.Rules = collectionRules.ToList<IWorkflowRule>();
            // The rules object serializes itself, and the text replaces the options value read in
            // the constructor.
            this.userOptionsObject.SaveOnSendRules.Value = this.rulesObject.SerializeWorkflowRulesToString(this.rulesObject);
            this.Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Nothing is written to the options, so added, removed and reordered rules are not
            // stored.
            this.Close();
        }
        private void listviewDMFWorkflowRules_DoubleClick(object sender, RoutedEventArgs e)
        {
            this.buttonEdit_Click(sender, e);
        }

        private void selectAllOnKeyboardFocus(object sender, System.EventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }

        private void listViewSelectionChanged(object sender, System.EventArgs e)
        {
            // Edit and Remove are enabled whenever anything is selected; Edit still rejects a
            // multiple selection itself.
            if (listviewDMFWorkflowRules.SelectedItems.Count > 0)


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
    }
}
