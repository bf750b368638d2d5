/*
 * Carries session state between an IServiceClient and raw WCF HTTP messages. Before each request
 * it writes the client's cookies for the remote address and its Authorization header onto the HTTP
 * request property, and it returns that address as correlation state. After each reply it stores
 * any Set-Cookie header in the same container under that address.
 */
using System;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Dispatcher;

namespace RallaVik.SharePoint.WebServices.Core
{
    public class miveRenClientBaseMessageInspector : IClientMessageInspector
    {
        private IServiceClient Client { get; }

        public miveRenClientBaseMessageInspector(IServiceClient client)
        {
            Client = client;
        }

        public void AfterReceiveReply(ref Message reply, object correlationState)
        {
            if (reply.Properties.TryGetValue(HttpResponseMessageProperty.Name, out object responseProp))
            {
                var httpResponse = responseProp as HttpResponseMessageProperty;
                if (!string.IsNullOrEmpty(httpResponse.Headers["Set-Cookie"]))
                {
                    if (Client.CookieContainer != null)
                    {
                        // correlationState is the Uri that BeforeSendRequest returned for this
                        // call, so cookies are filed under the address they were sent to; without
                        // a container the header is ignored.
                        Client.CookieContainer.SetCookies((Uri)correlationState, httpResponse.Headers["Set-Cookie"]);
                    }
                }
            }
        }

        public object BeforeSendRequest(ref Message request, IClientChannel channel)
        {
            if (request.Properties.TryGetValue(HttpRequestMessageProperty.Name, out object requestProp))
            {
                var httpRequest = requestProp as HttpRequestMessageProperty;
                SetRequestCookies(channel, httpRequest);
                SetAuthorizationHeader(httpRequest);
            }
            else
            {
                var requestMessage = new HttpRequestMessageProperty();
                SetRequestCookies(channel, requestMessage);
                SetAuthorizationHeader(requestMessage);
                // A message without an HTTP request property gets a new one, filled in the same
                // way and attached so its headers are sent.
                request.Properties.Add(HttpRequestMessageProperty.Name, requestMessage);
            }

            return channel.RemoteAddress.Uri;
        }

        private void SetRequestCookies(IClientChannel channel, HttpRequestMessageProperty httpRequestMessage)
        {
            if (Client.CookieContainer != null)
            {
                // Replaces any Cookie header already on the request with the container's cookies
                // for this address.
                httpRequestMessage.Headers["Cookie"] = Client.CookieContainer.GetCookieHeader(channel.RemoteAddress.Uri);
            }
        }

        private void SetAuthorizationHeader(HttpRequestMessageProperty httpRequestMessage)
        {
            if (!string.IsNullOrWhiteSpace(Client.AuthorizationHeader))
            {
                httpRequestMessage.Headers[HttpRequestHeader.Authorization] = Client.AuthorizationHeader;
            }
        }
    }
}
