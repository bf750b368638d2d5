// Stand-in for System.Windows.ShutdownMode (PresentationFramework, absent in Mono): set by DMFApplication on the Application it creates; see the .csproj.
namespace System.Windows
{
    public enum ShutdownMode
    {
        OnLastWindowClose = 0,
        OnMainWindowClose = 1,
        OnExplicitShutdown = 2
    }
}
