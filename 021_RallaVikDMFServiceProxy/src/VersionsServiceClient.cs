/*
 * Instance wrapper for the versions service. Each operation sends its stored Path together with
 * the file arguments through the shared VersionsService proxy and returns the XML element it gets
 * back. Timeout and Server are copied from the server object when the instance is constructed.
 */
using System.Xml.XPath;
using System.Xml;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;


namespace RallaVik.DMF.ServiceProxy
{
     public class VersionsServiceClient
     {
       
         public string Path { get; set; }
         public int Timeout { get; set; }
       
         public Server Server { get; private set; }


         /// <summary>
         /// Timeout is read from server, so server must not be null.
         /// </summary>
         public VersionsServiceClient(string servicePath, RallaVik.DMF.ServiceTypes.Server server) { Path = servicePath; Timeout = server.timeout; Server = server; }

         public void CheckReady() { }


         /// <summary>
         /// The result is assigned inside the lambda and returned after RunOnChannel; it stays null
         /// if the proxy returns null.
         /// </summary>
         public XmlElement DeleteAllVersions(string fileName)
         {
             XmlElement result = null;

             ServiceClient.VersionsService.RunOnChannel(proxy => {
                 result = proxy.DeleteAllVersions(Path, fileName);
             });

             return result;
         }

         public XmlElement DeleteVersion(string fileName, string fileVersion)
         {
             XmlElement result = null;

             ServiceClient.VersionsService.RunOnChannel(proxy => {
                 result = proxy.DeleteVersion(Path, fileName, fileVersion);
             });

             return result;
         }

         /// <summary>
         /// Passes the web URL, list ID and unique ID along with the file name, so the service can
         /// identify the item beyond its file name.
         /// </summary>
         public XmlElement GetVersions(string fileName, string weburl, string listid, string uniqueid)
         {
             XmlElement result = null;

             ServiceClient.VersionsService.RunOnChannel(proxy => {
                 result = proxy.GetVersions(Path, fileName, weburl, listid, uniqueid);
             });

             return result;
         }

         public XmlElement RestoreVersion(string fileName, string fileVersion)
         {
             XmlElement result = null;

             ServiceClient.VersionsService.RunOnChannel(proxy => {
                 result = proxy.RestoreVersion(Path, fileName, fileVersion);
             });

             return result;
         }
     }
}
