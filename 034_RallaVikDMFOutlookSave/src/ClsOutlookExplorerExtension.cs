using System.Collections.Generic;
using System.ComponentModel.Composition;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.WPFExtensions.Outlook
{
    public class SaveAttachment : ISaveAttachment
    {        
        public SaveAttachment()
        {            
            // Starts empty rather than null, so callers can read or add entries without a null
            // check.
            FileLocationsToSave = new Dictionary<string, string>();
        }
        public bool Cancel { get; set; }
        public Dictionary<string, string> FileLocationsToSave { get; set; }
    }


    /// <summary>
    /// MEF discovers this class through the export; without the attribute the host finds no
    /// IOutlookExplorer and cannot ask for save locations.
    /// </summary>
    [Export(typeof(IOutlookExplorer))]
    public class ClsOutlookExplorerExtension : IOutlookExplorer
    {        
        /// <summary>
        /// The files the uploader saves for one mail (paramsXml: its "parameters"): the complete message, at its temporary
        /// location (the user options' default, SaveCompleteMessage). Cancel stays false.
        /// </summary>
        public ISaveAttachment GetFileLocationsToSave(string paramsXml, object olNamespace)
        {            
            var result = new SaveAttachment();
            var location = (string)System.Xml.Linq.XElement.Parse(paramsXml).Attribute("emailTemporaryLocation");
            if (!string.IsNullOrEmpty(location)) result.FileLocationsToSave[location] = OutlookFileType.Email.ToString();
            return result;
        }        
    }
}
