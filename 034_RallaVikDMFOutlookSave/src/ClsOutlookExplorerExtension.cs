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
        public ISaveAttachment GetFileLocationsToSave(string paramsXml, object olNamespace)
        {            
            // Every call returns a fresh result: Cancel stays false and no locations are proposed.
            return new SaveAttachment();                        
        }        
    }
}
