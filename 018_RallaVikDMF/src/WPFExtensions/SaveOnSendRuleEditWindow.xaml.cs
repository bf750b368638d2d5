/*
 * Modal dialog that edits one outgoing rule through a scratch copy. The constructor copies the
 * caller's rule into backupRule and makes that copy the DataContext, so the form works on the
 * copy. OK validates the fields and checks the save path with the server. It then writes the combo
 * values into the copy, copies it back onto the caller's rule and sets DialogResult to true.
 * Cancel sets DialogResult to false and leaves the caller's rule as it was. The test button runs
 * the same server lookup as validation but also reports success.
 */
using System;
using System.Linq;
using System.Windows;

using System.Windows.Controls;
using RallaVik.DMF.Outlook.Rules;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.WPFExtensions.Utilities;
using System.Diagnostics;
using System.Windows.Markup;
using System.Runtime.CompilerServices;
using DMFUtilities;


namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Interaction logic for SaveOnSendRuleEditWindow.xaml
    /// </summary>
    /// 
    public partial class SaveOnSendRuleEditWindow : Windows.ChildWindow
    {
        /// <summary>
        /// The caller's rule, which is written only on OK.
        /// </summary>
        private OutgoingWorkflowRule newRule;
        /// <summary>
        /// Scratch copy that the form edits; it is created when the field is declared so that the
        /// constructor can fill it with UpdateValues.
        /// </summary>
        private OutgoingWorkflowRule backupRule = new OutgoingWorkflowRule();

        public SaveOnSendRuleEditWindow()
        {
            InitializeComponent();
            RallaVik.DMF.WPFExtensions.Utilities.WindowHelper.InitializePlacement(this);
        }

        public SaveOnSendRuleEditWindow(OutgoingWorkflowRule _serverRule, bool enableTypeBox) : this()
        {

            this.newRule = _serverRule;
            // UpdateValues copies the caller's rule into the scratch copy before the form is bound
            // to that copy.
            this.backupRule.UpdateValues(newRule);
            this.DataContext = this.backupRule;


            // Lists every OutgoingRuleType value and preselects the rule's current type.
            this.cboRuleType.ItemsSource = Enum.GetValues(typeof(OutgoingRuleType))
            .Cast<OutgoingRuleType>()
            .ToList();
            this.cboRuleType.SelectedItem = newRule.RuleType;
          

            // RulesWindow passes true when adding and false when editing, so the type of an
            // existing rule stays fixed.
            cboRuleType.IsEnabled = enableTypeBox;

            // Only a non-empty stored property replaces the combo text.
            if (!string.IsNullOrEmpty(newRule.AddressProperty))
            {
                cboAddressProperty.Text = newRule.AddressProperty;
            }
            // Must run after the type is selected, because setLabelText reads
            // cboRuleType.SelectedValue.
            setLanguageText();
        }

        #region Methods
        private void setLanguageText()
        {
            setLabelText();
            labelRuleName.Content = DMFLanguageCentre._Name();
            labelRuleMatch.Content = DMFLanguageCentre._Keywords();
            labelSavePath.Content = DMFLanguageCentre._SavePath();
            labelRuleType.Content = DMFLanguageCentre._TypeOfRule();
            labelRuleAddressProperty.Content = DMFLanguageCentre._AddressRuleProperty();
            // Clearing first keeps repeated calls from adding the choices twice; the first two
            // choices are localized, while CC and BCC are fixed text.
            cboAddressProperty.Items.Clear();
            cboAddressProperty.Items.Add(DMFLanguageCentre._ToProperty());
            cboAddressProperty.Items.Add(DMFLanguageCentre._From());
            cboAddressProperty.Items.Add("CC");
            cboAddressProperty.Items.Add("BCC");
        }

        /// <summary>
        /// Checks the name, then the keywords, then the save path, and stops at the first failure
        /// with its message; the last check contacts the server.
        /// </summary>
        private bool validateRule()
        {

            //some defensive programming

            if (txtRuleName.Text == "")
            {
                DMFMessageBox.ShowMessage(DMFLanguageCentre._ValidateEnterName());
                return false;
            }

            if (txtRuleMatch.Text == "")
            {
                DMFMessageBox.ShowMessage(DMFLanguageCentre._ValidateEnterKeyWord());
                return false;
            }

            if (txtRuleSavePath.Text == "")
            {

                DMFMessageBox.ShowMessage(DMFLanguageCentre._ValidateEnterSavePath());
                return false;
            }

            if (!validateSavePath())
                return false;

            return true;
        }
        #endregion
        #region EventHandlersd
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }

        private void buttonOK_Click(object sender, RoutedEventArgs e)
        {


            // If validation fails, the dialog stays open with the user's edits kept.
            if (!validateRule())
                return;

            // The type and address property are taken from the combos here and put into the copy.
            backupRule.RuleType = (OutgoingRuleType)cboRuleType.SelectedItem;
            backupRule.AddressProperty = cboAddressProperty.Text;
            newRule.RuleEnabled = true;
            // Copies the finished scratch copy onto the caller's rule, which is already in
            // RulesWindow's collection when editing.
            newRule.UpdateValues(backupRule);
           
            // RulesWindow adds a new rule only when this is true.
            this.DialogResult = true;
            this.Close();
        }

        private void setLabelText()
        {
            // Picks the example text by rule type; only the fallback branch also changes the match
            // label.
            if ((OutgoingRuleType)cboRuleType.SelectedValue == OutgoingRuleType.Address)
            {
                txtblockExamples.Text = DMFLanguageCentre._SaveOnSendAddressRuleExample();
            }
            else if ((OutgoingRuleType)cboRuleType.SelectedValue == OutgoingRuleType.Content)
            {
                txtblockExamples.Text = DMFLanguageCentre._SaveOnSEndContentRuleExample();
            }
            else
            {
                labelRuleMatch.Content = "Insert match description for new rule type";
                txtblockExamples.Text = "Insert Examples for new rule type";
            }
        }


        /// <summary>
        /// Routed-event overload so that XAML can trigger the same refresh.
        /// </summary>
        private void setLabelText(object sender, RoutedEventArgs e)
        {
            setLabelText();
        }

        //test button for save path validation.
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            cmdTestConnection_Click(sender, e);
        }

        private void cmdTestConnection_Click(object sender, EventArgs e)
        {
            testSavePath();
        }


        private bool testSavePath()
        {
            string url = txtRuleSavePath.Text;
            try
            {
                System.Xml.XmlNode listDetails = new RallaVik.DMF.ServiceProxy.DMFServiceClient(url, ServerCollection.Current[new Uri(url).GetLeftPart(UriPartial.Authority)]).GetListDetailsFromURL(url, true);
                System.Xml.XmlNode canSaveAttribute = listDetails.SelectSingleNode("//list").Attributes["cansave"];
                // A cansave value of "false" shows the inaccessible message and "true" reports
                // success and returns true; any other value shows the not-found message.
                if (canSaveAttribute.Value.Equals("false"))
                    DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidateSaveOnSendInaccessible());
                else if (canSaveAttribute.Value.Equals("true"))
                {
                    DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidateSaveOnSendSuccessful());
                    return true;
                }
                else
                    DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidateSaveOnSendDoesNotExist());
                return false;
            }
            catch (Exception ex)
            {
                // Any exception, such as a malformed URL rejected by the Uri constructor or a
                // reply without the list node or the cansave attribute, is logged and reported as
                // a path that does not exist.
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidateSaveOnSendDoesNotExist());
                return false;
            }
        }

        /// <summary>
        /// Same lookup as testSavePath but silent on success, so OK closes without an extra
        /// message; every other outcome shows a message and returns false.
        /// </summary>
        private bool validateSavePath()
        {
            string url = txtRuleSavePath.Text;
            try
            {
                System.Xml.XmlNode listDetails = new RallaVik.DMF.ServiceProxy.DMFServiceClient(url, ServerCollection.Current[new Uri(url).GetLeftPart(UriPartial.Authority)]).GetListDetailsFromURL(url, true);
                System.Xml.XmlNode canSaveAttribute = listDetails.SelectSingleNode("//list").Attributes["cansave"];
                if (canSaveAttribute.Value.Equals("false"))
                    DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidateSaveOnSendInaccessible());
                else if (canSaveAttribute.Value.Equals("true"))
                    return true;
                else
                    DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidateSaveOnSendDoesNotExist());
                return false;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                DMFUtilities.DMFMessageBox.ShowMessage(DMFUtilities.DMFLanguageCentre._ValidateSaveOnSendDoesNotExist());
                return false;
            }
        }


        #endregion

        /// <summary>
        /// Selects all the text when a box gets keyboard focus, so typing replaces it.
        /// </summary>
        private void selectAllOnKeyboardFocus(object sender, System.EventArgs e)
        {
             ((TextBox)sender).SelectAll();
        }
    }       
    
    
}
