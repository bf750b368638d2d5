// Stand-in for Microsoft.SharePoint.Client.WebRequestExecutor (SharePoint CSOM, not served here):
// one HTTP request to the server, raised through ClientRuntimeContext.ExecutingWebRequest before it is sent.
using System.IO;
using System.Net;
using System.Text;

namespace Microsoft.SharePoint.Client
{
    public class WebRequestExecutor
    {
        private HttpWebResponse _response;

        public WebRequestExecutor(string requestUrl)
        {
            WebRequest = (HttpWebRequest)System.Net.WebRequest.Create(requestUrl);
            WebRequest.Method = "POST";
        }

        public HttpWebRequest WebRequest { get; }

        public string RequestContentType { get => WebRequest.ContentType; set => WebRequest.ContentType = value; }

        public WebHeaderCollection RequestHeaders => WebRequest.Headers;

        public HttpStatusCode StatusCode => _response.StatusCode;

        /// <summary>Sends the body and reads the response; a server that does not answer throws WebException as in CSOM.</summary>
        public virtual void Execute(string body)
        {
            byte[] data = Encoding.UTF8.GetBytes(body ?? string.Empty);
            WebRequest.ContentLength = data.Length;
            using (Stream stream = WebRequest.GetRequestStream())
            {
                stream.Write(data, 0, data.Length);
            }
            _response = (HttpWebResponse)WebRequest.GetResponse();
        }

        public virtual string ReadResponse()
        {
            using (_response)
            using (StreamReader reader = new StreamReader(_response.GetResponseStream()))
            {
                return reader.ReadToEnd();
            }
        }
    }
}
