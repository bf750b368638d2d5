/*
 * Endpoint behavior whose one job is installing, on the client side, a message inspector bound to
 * the owning IServiceClient; the binding, dispatch and validation hooks do nothing.
 */
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class miveRenClientBaseEndpointBehavior : IEndpointBehavior
    {
        public IServiceClient Client { get; }

        public miveRenClientBaseEndpointBehavior(IServiceClient client)
        {
            Client = client;
        }

        public void AddBindingParameters(ServiceEndpoint serviceEndpoint, BindingParameterCollection bindingParameters)
        {
        }

        public void ApplyClientBehavior(ServiceEndpoint serviceEndpoint, ClientRuntime behavior)
        {
            // The inspector holds the client itself, so it reads the cookies and header current at
            // send time and not copies taken here.
            behavior.MessageInspectors.Add(new miveRenClientBaseMessageInspector(Client));
        }

        public void ApplyDispatchBehavior(ServiceEndpoint serviceEndpoint, EndpointDispatcher endpointDispatcher)
        {
        }

        public void Validate(ServiceEndpoint serviceEndpoint)
        {
        }
    }
}
