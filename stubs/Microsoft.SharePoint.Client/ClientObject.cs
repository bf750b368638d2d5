// Stand-in for Microsoft.SharePoint.Client.ClientObject (SharePoint CSOM, not served here).
// Objects of the stand-in live in the in-memory model (InMemoryFarm); changes apply at once and
// ExecuteQuery reports the failures a server would have reported.
using System.Collections;

namespace Microsoft.SharePoint.Client
{
    public class ClientObject
    {
        public ClientObject(ClientRuntimeContext context)
        {
            Context = context;
        }

        public ClientRuntimeContext Context { get; internal set; }

        /// <summary>Null until loaded; true after loading an object the server does not hold.</summary>
        public bool? ServerObjectIsNull { get; internal set; }

        /// <summary>True for an object that stands for nothing on the server.</summary>
        internal bool Missing { get; set; }

        /// <summary>The collection that holds this object, so that DeleteObject can remove it.</summary>
        internal IList Parent { get; set; }

        internal virtual void Loaded()
        {
            ServerObjectIsNull = Missing;
        }

        /// <summary>Called by Load with the properties asked for.</summary>
        internal virtual void Loaded(System.Linq.Expressions.LambdaExpression[] retrievals) => Loaded();

        /// <summary>The stand-in's objects hold every property.</summary>
        public bool IsPropertyAvailable(string propertyName) => true;

        public bool IsObjectPropertyInstantiated(string propertyName) => true;

        public void RefreshLoad()
        {
        }

        internal void RemoveFromParent()
        {
            Parent?.Remove(this);
            Parent = null;
        }
    }
}
