using System;
using System.Web.Services.Protocols;
using RallaVik.SharePoint.WebServices.Core;

namespace RallaVik.DMF.Interop.Internal
{
    /// <summary>
    /// The SOAP client behind WebServiceBase: 030's pooled, authenticated web service call, with the client, its relative
    /// path and timeout open to the wrapper.
    /// </summary>
    internal class miveRenWebServiceProxy<T> : mvSPwebService<T>, ImvSpWebServiceProxy where T : SoapHttpClientProtocol, IServiceClient, new()
    {
        public miveRenWebServiceProxy(string serverPath) : base(serverPath)
        {
        }

        public object InvokeWebMethod(Func<object> func) => invokeWebMethod(func);

        public T Service
        {
            get => service;
            set => service = value;
        }

        SoapHttpClientProtocol ImvSpWebServiceProxy.Service
        {
            get => service;
            set => service = (T)value;
        }

        public string ServiceRelativePath
        {
            get => serviceRelPath;
            set => serviceRelPath = value;
        }
    }
}
