/*
 * Adds to the provider contract a read-only server path, plus a settable context path and
 * argument.
 */
namespace rallavik.adp.interop
{
    public interface IAdpClientProvider : IAdpProvider
    {
        string ServerPath { get; }
        string ContextServerPath { get; set; }
        string Argument { get; set; }
    }
}
