/*
 * Shows the compliance state of one SharePoint file item (hold, record and exemption status, plus
 * its retention policy stages) and lets the user change it. Setting Item asks for a load, but the
 * load waits until the control's first Loaded event, which then runs any pending request. A load
 * fetches fresh compliance data, sets each action button's text and style from that data and from
 * the item's flags, fills the stages list, then sets the DataContext. Each action calls a service
 * and shows any error it returns; on success it sets HasChanges and reloads so the buttons show
 * the new state.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using static RallaVik.DMF.WPFExtensions.Commands.ListItemCommands;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.WebServices.DMF.DMF;
using DMFUtilities;

namespace RallaVik.DMF.WPFExtensions.Compliance
{
    /// <summary>
    /// Interaction logic for RetentionData.xaml
    /// </summary>
    public partial class RetentionData : UserControl
    {
        /// <summary>
        /// Set by the first Loaded event and never reset, so later Loaded events do nothing.
        /// </summary>
        private bool _loaded;
        /// <summary>
        /// Records that Item was assigned before the control loaded, so the Loaded handler can run
        /// that one deferred load.
        /// </summary>
        private bool _loadDataOnLoaded;
        /// <summary>
        /// Replaced on every load; the click handlers read its flags, so they depend on a load
        /// having completed.
        /// </summary>
        private FileComplianceData _complianceData;
        private SPFileItem _item;

        /// <summary>
        /// The path to the list containing the file
        /// </summary>
        private string ListPath => Item?.ListUrl ?? string.Empty;

        /// <summary>
        /// The path of the item
        /// </summary>
        private string FilePath => Item?.FullFilePath ?? string.Empty;

        /// <summary>
        /// The file item to get the compliance data for.
        /// </summary>
        public SPFileItem Item
        {
            get => _item;
            set
            {
                _item = value;
                // Reloads on every assignment, even of the same item; a null item gives an empty
                // ListPath, so the load returns early.
                LoadDataForItem();
            }
        }

        /// <summary>
        /// All policy stages for the item.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<RetentionPolicyStage> AllPolicyStages { get; private set; }

        /// <summary>
        /// Returns true if the user has made any changes to the item to update the details pane.
        /// </summary>
        public bool HasChanges { get; private set; }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public RetentionData()
        {
            // Must run before the text assignments below, because it creates the named elements
            // they write to.
            InitializeComponent();

            btnCancel.Content = DMFLanguageCentre.P81_Cancel();
            hdrAction.Header = DMFLanguageCentre._ComplianceRetentionAction();
            hdrEvent.Header = DMFLanguageCentre._ComplianceRetentionEvent();
            hdrOccurrence.Header = DMFLanguageCentre._ComplianceRetentionOccurrence();
            hdrRecurrence.Header = DMFLanguageCentre._ComplianceRetentionRecurrence();
            lblContentType.Text = DMFLanguageCentre.ComplianceContentType();
            lblExemption.Text = DMFLanguageCentre._ComplianceExemption();
            lblFolderPath.Text = DMFLanguageCentre._ComplianceFolderPath();
            lblHoldStatus.Text = DMFLanguageCentre._ComplianceHoldStatus();
            lblName.Text = DMFLanguageCentre._ComplianceName();
            lblRecordStatus.Text = DMFLanguageCentre._ComplianceRecordStatus();
            Stages.Text = DMFLanguageCentre._ComplianceRetentionStages();
            btnCancel.Content = DMFLanguageCentre.P163_Close();
        }

        //Set call delayed
        private void RetentionData_Loaded(object sender, RoutedEventArgs e)
        {
            if (_loaded)
            {
                return;
            }

            _loaded = true;
            
            // No Item was assigned before loading, so there is nothing to fetch yet.
            if (!_loadDataOnLoaded)
            {
                return;
            }

            // The flag is cleared first; because _loaded is now true, LoadDataForItem fetches
            // immediately instead of setting the flag again.
            _loadDataOnLoaded = false;
            LoadDataForItem();
        }

        #region Compliance methods

        /// <summary>
        /// Remove or add an exemption on the file which will remove it from the Holds, Retention and Check In Policies.
        /// </summary>
        private void Exempt_Click(object sender, RoutedEventArgs e)
        {
            // The service address is taken from the server collection entry keyed by the item's
            // web application URL.
            DMFServiceClient proxy = new DMFServiceClient(ListPath, ServerCollection.Current[Item.WebAppURL]);

            // The exemption state from the last load decides the call: an exempt file has its
            // exemption removed, any other file gets one added. A null or empty result means
            // success.
            string error = _complianceData.ComplianceDetails.complianceDetails.isExempt ?
                proxy.RemoveExemption(FilePath) :
                proxy.AddExemption(FilePath);

            if (!string.IsNullOrEmpty(error))
            {
                DMFMessageBox.ShowError(error);
                return;
            }

            HasChanges = true;
            // Reloading fetches the compliance data again, so isExempt and the button text follow
            // the server's new state.
            LoadDataForItem();
        }

        /// <summary>
        /// Decalre or undeclare in place record.
        /// </summary>
        private void Declare_Click(object sender, RoutedEventArgs e)
        {
            // Toggles against isRecord from the last load: a record is undeclared, anything else
            // is declared.
            DeclareOrUnDeclareAsRecord(declareAsRecord: !_complianceData.ComplianceDetails.complianceDetails.isRecord);
        }

        /// <summary>
        /// Show hold dialog for file path
        /// </summary>
        private void Hold_Click(object sender, RoutedEventArgs e)
        {
            HoldItemWindow holdItemWindow = new HoldItemWindow(filePath: FilePath, serverUrl: ListPath, dmfServicesUrl: ServerCollection.Current[Item.WebAppURL]);

            WindowHelper.SetDialogOwner(dependencyObject: this, window: holdItemWindow);
            holdItemWindow.ShowDialog();

            // HasChanges is only ever raised here, never cleared; the reload below runs even if
            // the dialog changed nothing.
            if (holdItemWindow.HasChanges)
            {
                HasChanges = true;
            }

            LoadDataForItem();
        }

        /// <summary>
        /// Declare or undeclare an in place record.
        /// </summary>
        private void DeclareOrUnDeclareAsRecord(bool declareAsRecord)
        {
            string errors = string.Empty;

            if (declareAsRecord)
            {
                // Uses the local service channel rather than DMFServiceClient; the lambda writes
                // the returned error text into the captured variable.
                ServiceClient.LocalServiceProxy.RunOnChannel(proxy => { errors = proxy.DeclareRecord(Item.SitePath, Item.FullFilePath); });
            }
            else
            {
                ServiceClient.LocalServiceProxy.RunOnChannel(proxy => { errors = proxy.UnDeclareRecord(Item.SitePath, Item.FullFilePath); });
            }

            if (!string.IsNullOrEmpty(errors))
            {
                DMFMessageBox.ShowError(errors);
                return;
            }

            // The local flags are updated only after success, because SetIsRecordButtonStyle reads
            // them on the reload below. For example, a declare sets CanDeclare false and
            // IsInPlaceRecord true, which leads to the undeclare state if the server allows it.
            Item.CanDeclare = !declareAsRecord;
            Item.IsInPlaceRecord = declareAsRecord;
            HasChanges = true;
            LoadDataForItem();
        }

        #endregion Compliance methods

        /// <summary>
        /// Loads data for an item.
        /// </summary>
        private void LoadDataForItem()
        {
            // prevent loading content if the load event has not fired
            if (!_loaded)
            {
                // Only the flag is kept, not the item; the deferred load reads whichever Item is
                // current when Loaded fires.
                _loadDataOnLoaded = true;
                return;
            }

            // An empty path covers both a null Item and an item with no list URL; the earlier
            // DataContext and buttons stay as they were.
            if (string.IsNullOrEmpty(ListPath))
            {
                return;
            }

            _complianceData = new FileComplianceData(Item.SitePath, FilePath);

            // Every style method reads _complianceData, so these calls must follow its creation;
            // DataContext is set last.
            SetHoldButtonStyle();
            SetIsRecordButtonStyle();
            SetExceptButtonStyle();
            SetStagesStyle();

            DataContext = _complianceData;
        }

        /// <summary>
        /// Sets the hold button content and style.
        /// </summary>
        private void SetHoldButtonStyle()
        {
            DMFServiceClient proxy = new DMFServiceClient(ListPath, ServerCollection.Current[Item.WebAppURL]);

            // All three conditions must hold: the item can be held, the service returns a non-null
            // holds result, and the hold function is not disabled. This calls the service on every
            // load.
            if (Item.CanHold && proxy.GetAvailableHolds(FilePath) != null && !DMFRegistryInterface.IsFunctionDisabled(HoldCommand.Name))
            {
                btnHold.Content = DMFLanguageCentre._ComplianceHoldButton();
                btnHold.Style = (Style)FindResource("LinkButton");
            }
            else
            {
                btnHold.Content = DMFLanguageCentre._ComplianceDisabledHoldButton();
                btnHold.Style = (Style)FindResource("DisabledLinkButton");
            }
        }

        /// <summary>
        /// Sets the declare (Un)record button content and style.
        /// </summary>
        private void SetIsRecordButtonStyle()
        {
            // In place record that can be undeclared
            if (Item.IsInPlaceRecord
                && _complianceData.ComplianceDetails?.complianceDetails?.canUndeclare == true
                && !DMFRegistryInterface.IsFunctionDisabled(UnDeclareRecordCommand.Name))
            {
                // The undeclare state takes priority; returning here skips the declare checks
                // below.
                btnDeclare.Content = DMFLanguageCentre._ComplianceUnRecordButton();
                btnDeclare.Style = (Style)FindResource("LinkButton");
                return;
            }

            //Can declare an in place record
            if (Item.CanDeclare && !DMFRegistryInterface.IsFunctionDisabled(DeclareRecordCommand.Name))
            {
                // Reached for items that are not undeclarable records; declaring requires
                // CanDeclare and a declare function that is not disabled.
                btnDeclare.Content = DMFLanguageCentre._ComplianceRecordButton();
                btnDeclare.Style = (Style)FindResource("LinkButton");
            }
            else
            {
                btnDeclare.Content = DMFLanguageCentre._ComplianceDisabledRecordButton();
                btnDeclare.Style = (Style)FindResource("DisabledLinkButton");
            }
        }

        /// <summary>
        /// Sets the remove or add exemption button content and style.
        /// </summary>
        private void SetExceptButtonStyle()
        {
            // Removing an exemption needs both isExempt and canExempt; an exempt file with
            // canExempt false falls through to the disabled text. Null details also give the
            // disabled state.
            if (_complianceData.ComplianceDetails?.complianceDetails?.isExempt == true && _complianceData.ComplianceDetails.complianceDetails.canExempt)
            {
                btnExempt.Content = DMFLanguageCentre._ComplianceRemoveExemption();
                btnExempt.Style = (Style)FindResource("LinkButton");
            }
            else if (_complianceData.ComplianceDetails?.complianceDetails?.canExempt == true)
            {
                btnExempt.Content = DMFLanguageCentre._ComplianceExemptButton();
                btnExempt.Style = (Style)FindResource("LinkButton");
            }
            else
            {
                btnExempt.Content = DMFLanguageCentre._ComplianceCannotExempt();
                btnExempt.Style = (Style)FindResource("DisabledLinkButton");
            }
        }

        /// <summary>
        /// Sets the retention stages.
        /// </summary>
        private void SetStagesStyle()
        {
            List<RetentionPolicyStage> stages = _complianceData.GetRetentionPolicyStages();
            AllPolicyStages = new System.Collections.ObjectModel.ObservableCollection<RetentionPolicyStage>(stages);
            // The list view is bound directly to the new collection, which is rebuilt on each
            // load.
            lvStages.ItemsSource = AllPolicyStages;

            //show / hide controls.
            Visibility listVisible = Visibility.Visible;
            Visibility noPoliciesVisible = Visibility.Collapsed;
            // With no stages, the list is collapsed and the NoPolicies element is shown instead.
            if (!stages.Any())
            {
                listVisible = Visibility.Collapsed;
                noPoliciesVisible = Visibility.Visible;
            }

            lvStages.Visibility = listVisible;
            NoPolicies.Visibility = noPoliciesVisible;
        }
    }
}
