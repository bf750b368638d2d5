/*
 * Adapts a PowerPoint presentation wrapper to the IDmfOfficeFile contract, delegating format
 * lookup, UDN service detection and metadata removal; focusing does nothing here.
 */
using rallavik.office.utilities;


namespace RallaVik.DMF.Office
{
  class DmfPowerPointPresentation : PowerPointPresentation, IDmfOfficeFile
  {
    public void SetFocus()
    {
      
    }

    public int GetFileFormat( string name )
    {
      return ppGetFileFormat( name );
    }

    public bool IsUdnEnabled()
    {
      return UdnAutomationClient.ServiceExists( Application );
    }

    public void RemoveDocumentInformation()
    {
      // ppRDIAll asks PowerPoint to strip every category of document information in one call.
      File.RemoveDocumentInformation( Microsoft.Office.Interop.PowerPoint.PpRemoveDocInfoType.ppRDIAll );
    }
  }
}
