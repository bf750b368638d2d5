/*
 * Adapts a PowerPoint presentation wrapper to IDmfOfficeFile by handing each operation to the base
 * wrapper, the UDN automation client or the PowerPoint object model.
 */
using RallaVik.DMF.Extensibility;
using rallavik.office.utilities;
using Microsoft.Office.Interop.PowerPoint;

using currentLib = rallavik.office.utilities;
using class1 = rallavik.office.utilities.PowerPointPresentation;


namespace RallaVik.DMF.Office
{
    class DmfPowerPointPresentation : PowerPointPresentation, IDmfOfficeFile
    {
       /// <summary>
       /// Focus requests do nothing for presentations, unlike the Word document, which activates
       /// its window.
       /// </summary>
       public void SetFocus()
        {
            
        }

        /// <summary>
        /// Returns the fileformat coresponding to the input file
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public int GetFileFormat(string name)
        {

            // Format lookup is handed to the static helper on the base presentation class, reached
            // through the class1 alias.
            return class1.ppGetFileFormat(name);
        }
        public bool IsUdnEnabled()
        {
            // UDN support is decided from the host PowerPoint Application.
            return RallaVik.DMF.Office.UdnAutomationClient.ServiceExists(base.Application);
        }
        public void RemoveDocumentInformation()
        {
            // ppRDIAll removes every kind of document information in one call.
            File.RemoveDocumentInformation(PpRemoveDocInfoType.ppRDIAll);
        }



    }


}
