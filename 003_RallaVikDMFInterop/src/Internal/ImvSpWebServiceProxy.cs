/*
 * Describes a SOAP client wrapper that runs web method calls and holds its relative path and
 * timeout.
 */
using System;
using System.Web.Services.Protocols;

namespace RallaVik.DMF.Interop.Internal
{
    internal interface ImvSpWebServiceProxy
    {
        object InvokeWebMethod(Func<object> func);

        SoapHttpClientProtocol Service { get; set; }

        String ServiceRelativePath { get; set; }

        int Timeout { get; set; }
    }
}
