using System;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Xml;
using RallaVik.DMF.Interop;
using RallaVik.DMF.ServiceProxy;

namespace DMF.Tests.Interop
{
    /// <summary>Wraps a DMF object the way the API's own members do (ProxyObject.WrapObject), for tests.</summary>
    internal sealed class Wrapper : ProxyObject
    {
        private Wrapper() : base(null) { }

        public static T Wrap<T>(object value) where T : ProxyObject, new() => WrapObject<T>(value);
    }

    /// <summary>IDMFService as far as list details, the site's locale and a file's versions go (same name and namespace on the wire).</summary>
    [ServiceContract(Name = "IDMFService", Namespace = "http://rallavik.com.au/localservices")]
    public interface IVersionDataService
    {
        [OperationContract]
        void CheckReady();

        [OperationContract]
        XmlElement GetListDetailsFromURL(string listUrl, bool useCache);

        [OperationContract]
        int getLocalId(string url);

        [OperationContract]
        XmlElement GetVersionData(string fileurl);
    }

    /// <summary>
    /// The local service for an upload and a version read: the upload jobs of UploadJobServiceStandIn on PipeDMFServiceAsyncProxy, and on
    /// PipeDMFServiceProxy the version history of each file uploaded through it (one version, 1.0, of the file's size); other files fault.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class VersionDataServiceStandIn : IVersionDataService, IDisposable
    {
        public readonly UploadJobServiceStandIn Uploads = new UploadJobServiceStandIn();
        private readonly ServiceHost _host;

        public VersionDataServiceStandIn()
        {
            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(IVersionDataService), LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"),
                LocalServiceChannel.GetAddress("PipeDMFServiceProxy"));
            _host.Open();
        }

        public void CheckReady() { }

        public XmlElement GetListDetailsFromURL(string listUrl, bool useCache) => null;

        public int getLocalId(string url) => 1033;

        public XmlElement GetVersionData(string fileurl)
        {
            var job = Uploads.Created.FirstOrDefault(j => j.UploadUrl == fileurl);
            if (job == null)
                throw new FaultException("No such file: " + fileurl);

            var document = new XmlDocument();
            document.LoadXml("<results xmlns='http://schemas.microsoft.com/sharepoint/soap/'><list id='{0B3C5E6A-1F2D-4C3B-9A8E-7D6C5B4A3921}'/>"
                + "<versioning enabled='1'/><result version='@1.0' createdRaw='2026-01-02T03:04:05Z' createdBy='i:0#.f|membership|test' "
                + "createdByName='Test User' comments='Uploaded'/></results>");
            var result = (XmlElement)document.DocumentElement.LastChild;
            result.SetAttribute("url", fileurl);
            result.SetAttribute("size", new FileInfo(job.SourceUrlOrPath).Length.ToString());
            return document.DocumentElement;
        }

        public void Dispose()
        {
            _host.Abort();
            Uploads.Dispose();
        }
    }
}
