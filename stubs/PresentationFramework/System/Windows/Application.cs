// Stand-in for System.Windows.Application (PresentationFramework, absent in Mono): the application object whose resources
// hold the _DMF_* strings (DMFApplication.InitialiseStrings) for the view-models that read Application.Current.Resources[...].
// Only the members those paths call, and the pack: URI scheme: no windows, no message loop; see the .csproj.
using System.Windows.Threading;

namespace System.Windows
{
    public class Application : DispatcherObject
    {
        /// <summary>As in WPF, the application type makes pack: URIs known (PackUriHelper registers the scheme), which the plug-ins name their icons with.</summary>
        static Application()
        {
            _ = IO.Packaging.PackUriHelper.UriSchemePack;
        }

        /// <summary>The first application created in this domain (WPF allows one).</summary>
        public Application()
        {
            lock (typeof(Application))
            {
                if (Current != null)
                {
                    throw new InvalidOperationException("Cannot create more than one System.Windows.Application instance in the same AppDomain.");
                }

                Current = this;
            }
        }

        public static Application Current { get; private set; }

        public ResourceDictionary Resources { get; set; } = new ResourceDictionary();

        public ShutdownMode ShutdownMode { get; set; }
    }
}
