/*
 * Static wrappers that send information, warning and error messages to the trace service, each
 * through one RunOnChannel call with no state kept between calls.
 */
namespace RallaVik.DMF.ServiceProxy
{
    public class Tracing
    {
        public static void WriteInformation(string msg)
        {
            ServiceClient.TraceService.RunOnChannel(proxy => {
                proxy.WriteInformation(msg);
            });
        }

        public static void WriteError(string msg)
        {
            ServiceClient.TraceService.RunOnChannel(proxy => {
                proxy.WriteError(msg);
            });
        }

        public static void WriteWarning(string msg)
        {
            ServiceClient.TraceService.RunOnChannel(proxy => {
                proxy.WriteWarning(msg);
            });
        }

    }
}
