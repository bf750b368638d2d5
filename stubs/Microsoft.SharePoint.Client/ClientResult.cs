// Stand-in for Microsoft.SharePoint.Client.ClientResult<T> (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client
{
    public class ClientResult<T> : System.IDisposable
    {
        public ClientResult()
        {
        }

        public ClientResult(T value)
        {
            Value = value;
        }

        public T Value { get; }

        public void Dispose() => (Value as System.IDisposable)?.Dispose();
    }
}
