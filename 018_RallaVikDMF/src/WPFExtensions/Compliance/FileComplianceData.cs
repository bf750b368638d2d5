/*
 * Fetches the compliance data for one file from the DMF web service and exposes it as display
 * strings and a list of retention policy stages. The constructor makes the service call once, with
 * a client built from the web URL and the server collection entry for that URL. Every property
 * after that reads from the stored ComplianceItem. Properties that read the nested
 * complianceDetails return an empty string when either the item or its details are null, so bound
 * text shows blank instead of failing.
 */
using System.Linq;
using DMFWebService = RallaVik.SharePoint.WebServices.DMF.DMF;

namespace RallaVik.DMF.WPFExtensions.Compliance
{
    public class FileComplianceData
    {
        public DMFWebService.ComplianceItem ComplianceDetails { get; set; }

        /// <summary>
        /// This is null when ComplianceDetails is null or its complianceDetails is null, and the
        /// status properties check it first.
        /// </summary>
        private DMFWebService.ComplianceData ComplianceData
        {
            get
            {
                return this.ComplianceDetails?.complianceDetails;
            }
        }

        public string FileName
        {
            get
            {
                return this.ComplianceDetails?.FileLeafRef ?? string.Empty;
            }
        }

        public string ContentType
        {
            get
            {
                return this.ComplianceDetails?.ContentType ?? string.Empty;
            }
        }

        public string FolderPath
        {
            get
            {
                return this.ComplianceData?.FolderPath ?? string.Empty;
            }
        }
        public string HoldStatusText
        {
            get
            {
                if (this.ComplianceData == null)
                    return string.Empty;                

                if (this.ComplianceData.isOnHold == false)
                    return DMFUtilities.DMFLanguageCentre.notOnHold();

                return DMFUtilities.DMFLanguageCentre.onHold();
            }
        }

        public string RecordStatusText
        {
            get
            {
                if (this.ComplianceData == null)
                    return string.Empty;                

                if (this.ComplianceData.isRecord == false)
                    return DMFUtilities.DMFLanguageCentre.isNotRecord();

                // This is reached only when the details exist and isRecord is true, so the result
                // is the localized record text, a space, then the declare date in short date form.
                return DMFUtilities.DMFLanguageCentre.isRecord() + " " + this.ComplianceDetails.complianceDetails.declareDate.ToShortDateString();
            }
        }

        public string ExemptStatusText
        {
            get
            {
                if (this.ComplianceData == null)
                    return string.Empty;                

                if (this.ComplianceData.isExempt == false)
                    return DMFUtilities.DMFLanguageCentre._ComplianceNotExempt();

                return DMFUtilities.DMFLanguageCentre._ComplianceExemptButton();
            }
        }

        public FileComplianceData(string webUrl, string fileUrl)
        {
            // The same webUrl is used both as the service address and as the key into
            // ServerCollection.Current.
            var client = new DMF.ServiceProxy.DMFServiceClient(webUrl, DMFUtilities.ServerCollection.Current[webUrl]);
            this.ComplianceDetails = client.GetComplianceData(fileUrl);
        }

        public System.Collections.Generic.List<DMFWebService.RetentionPolicyStage> GetRetentionPolicyStages()
        {
            if (this.ComplianceData != null)
            {
                // The stages are copied into a new list, so changes a caller makes to it do not
                // touch the stored data.
                return new System.Collections.Generic.List<DMFWebService.RetentionPolicyStage>(this.ComplianceData.RetentionPolicyStages.ToList());
            }
            // When there are no details, a warning is traced and an empty list is returned instead
            // of null; the URL part is empty if ComplianceDetails is null.
            DMFUtilities.Trace.WriteWarning($"No retention data for item. {this.ComplianceDetails?.URL}"); 
            return new System.Collections.Generic.List<DMFWebService.RetentionPolicyStage>();
            
        }
    }
}
